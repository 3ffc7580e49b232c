''' <summary>
''' Describes the settings table of name and value strings. It is enabled on construction but
''' excluded from sync.
''' </summary>
Public Class SettingsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "settings"
    End Function
    Public Overrides Function IsSyncTable() As Boolean
        Return False
    End Function
    <DBTypeString>
    Public name As String
    <DBTypeString>
    Public value As String
    Public Sub New()
        IsEnabled = True
    End Sub
End Class
