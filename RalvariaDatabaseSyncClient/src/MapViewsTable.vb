''' <summary>
''' Describes the map_views table: a VARCHAR(255) name plus integer map_id and muster_site_id
''' columns.
''' </summary>
<DBTableVersion(iTableVersion:=1)>
Public Class MapViewsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "map_views"
    End Function
    <DBTypeString(iSize:=255)>
    Public name As String
    <DBTypeInteger>
    Public map_id As Integer
    <DBTypeInteger>
    Public muster_site_id As Integer
End Class
