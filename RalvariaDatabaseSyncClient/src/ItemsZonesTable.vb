''' <summary>
''' Describes the items_zones table, which holds the on-hand and total counts for an item_id and
''' zone_id pair, a marker_json string limited to VARCHAR(255), and a created_locally flag.
''' </summary>
<DBTableVersion(iTableVersion:=2)>
Public Class ItemsZonesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "items_zones"
    End Function
    <DBTypeInteger>
    Public item_id As Integer
    <DBTypeInteger>
    Public zone_id As Integer
    <DBTypeInteger>
    Public on_hand As Integer
    <DBTypeInteger>
    Public total_count As Integer
    <DBTypeString>
    Public marker_json As String
    <DBTypeBoolean>
    Public created_locally As Boolean
End Class
