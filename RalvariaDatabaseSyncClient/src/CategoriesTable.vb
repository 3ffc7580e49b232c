''' <summary>
''' Describes the categories table, which has two VARCHAR(255) columns, name and code.
''' </summary>
Public Class CategoriesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "categories"
    End Function
    <DBTypeString>
    Public name As String
    <DBTypeString>
    Public code As String
End Class
