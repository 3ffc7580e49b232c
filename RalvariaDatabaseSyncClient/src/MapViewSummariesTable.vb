''' <summary>
''' Describes the map_view_summaries table. query_sql is an unsized TEXT column, is_hazard_condition
''' is a non-null flag that defaults to false, and color, child view and display order are integers.
''' </summary>
<DBTableVersion(iTableVersion:=4)>
Public Class MapViewSummariesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "map_view_summaries"
    End Function
    <DBTypeInteger>
    Public map_view_id As Integer
    <DBTypeString>
    Public name As String
    <DBTypeText>
    Public query_sql As String
    <DBTypeBoolean(bDefault:=False)>
    Public is_hazard_condition As Boolean
    <DBTypeInteger>
    Public color As Integer
    <DBTypeInteger>
    Public child_map_view_id As Integer
    <DBTypeInteger>
    Public display_order As Integer
End Class
