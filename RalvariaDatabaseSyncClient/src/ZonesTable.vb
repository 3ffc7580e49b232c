''' <summary>
''' Describes the zones table. The initial values of zone_outside, is_muster_point and
''' is_hazard_area set only the .NET fields; their attributes give no bDefault, so the columns get
''' no DEFAULT. map_id is a String field but becomes an INT column.
''' </summary>
<DBTableVersion(iTableVersion:=1)>
Public Class ZonesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "zones"
    End Function
    <DBTypeString>
    Public name As String
    <DBTypeString>
    Public polygon_color As String
    <DBTypeText>
    Public polygon_json As String
    <DBTypeInteger>
    Public map_id As String
    <DBTypeBoolean>
    Public zone_outside As Boolean = False
    <DBTypeBoolean>
    Public is_muster_point As Boolean = False
    <DBTypeBoolean>
    Public is_hazard_area As Boolean = True
    <DBTypeInteger>
    Public parent_zone_id As Integer
    <DBTypeInteger>
    Public zone_occupancy As Integer
End Class
