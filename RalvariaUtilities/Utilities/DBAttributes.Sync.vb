Namespace Utilities
    ''' <summary>
    ''' The table a data class is stored in, with the column that names a row and the column its
    ''' rows are ordered by.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class ParentTable
        Inherits Attribute
        Public ReadOnly TableName As String
        Public ReadOnly NameField As String
        Public ReadOnly OrderField As String
        Public Sub New(sTableName As String, sNameField As String, sOrderField As String)
            TableName = sTableName
            NameField = sNameField
            OrderField = sOrderField
        End Sub
    End Class

    ''' <summary>A field that is kept in memory only and not written back to its table.</summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
    Public Class FieldNotSynchronized
        Inherits Attribute
    End Class
End Namespace
