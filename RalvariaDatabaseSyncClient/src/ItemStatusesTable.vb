''' <summary>
''' Describes the item_statuses table: a name and an okay flag that is nullable and has no default.
''' </summary>
Public Class ItemStatusesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "item_statuses"
    End Function
    <DBTypeString>
    Public name As String
    <DBTypeBoolean>
    Public okay As Boolean
End Class
