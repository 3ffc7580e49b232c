''' <summary>
''' Describes the client_settings table: name, activity columns and enabled reports are
''' VARCHAR(255), while the two muster dashboard lists use unsized TEXT columns.
''' </summary>
<DBTableVersion(iTableVersion:=1)>
Public Class ClientSettingsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "client_settings"
    End Function

    <DBTypeString(iSize:=255)>
    Public name As String

    <DBTypeString>
    Public activity_columns As String

    <DBTypeString>
    Public enabled_reports As String

    <DBTypeText>
    Public enabled_muster_dashboards As String

    <DBTypeText>
    Public enabled_muster_dashboard_columns As String
End Class
