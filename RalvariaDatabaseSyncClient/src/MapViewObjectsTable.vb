''' <summary>
''' Describes the map_view_objects table: each row ties a record, given by record_type and
''' record_id, to a map view, with integer position, size and z_order. foreColor and backColor are
''' stored as INT columns, polygon_json is unsized TEXT, and child_map_view_id is another integer
''' map view id.
''' </summary>
<DBTableVersion(iTableVersion:=2)>
Public Class MapViewObjectsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "map_view_objects"
    End Function
    <DBTypeInteger>
    Public map_view_id As Integer
    <DBTypeInteger>
    Public record_type As Integer
    <DBTypeString>
    Public name As String
    <DBTypeBoolean>
    Public fixed_location As Boolean
    <DBTypeInteger>
    Public record_id As Integer
    <DBTypeBoolean>
    Public exclude_from_details As Boolean
    <DBTypeInteger>
    Public map_loc_x As Integer
    <DBTypeInteger>
    Public map_loc_y As Integer
    <DBTypeInteger>
    Public height As Integer
    <DBTypeInteger>
    Public width As Integer
    <DBTypeInteger>
    Public z_order As Integer
    <DBTypeInteger>
    Public foreColor As Integer
    <DBTypeInteger>
    Public backColor As Integer
    <DBTypeText>
    Public polygon_json As String
    <DBTypeInteger>
    Public child_map_view_id As Integer
End Class
