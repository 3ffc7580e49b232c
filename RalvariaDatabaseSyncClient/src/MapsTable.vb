''' <summary>
''' Describes the maps table. height, width and meters_per_pixel are DECIMAL columns written with no
''' precision or scale, ba_image is IMAGE on SQL Server or BLOB on SQLite, and description and
''' reference_points are TEXT.
''' </summary>
<DBTableVersion(iTableVersion:=1)>
Public Class MapsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "maps"
    End Function
    <DBTypeString>
    Public name As String
    <DBTypeText>
    Public description As String
    <DBTypeDecimal>
    Public height As Decimal
    <DBTypeDecimal>
    Public width As Decimal
    <DBTypeString>
    Public google_map_json As String
    <DBTypeText>
    Public reference_points As String
    <DBTypeString>
    Public clockwise_rotation_to_north_alignment As String
    <DBTypeDecimal>
    Public meters_per_pixel As Decimal
    <DBTypeImage>
    Public ba_image As Image
End Class
