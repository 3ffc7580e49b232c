Namespace Utilities
    ' Column markers of the local tables: GenericTable.BuildCreateTableStatement reads the marker's
    ' name and its named arguments (iSize, iDefault, bDefault); the field's own type is not used.
    <AttributeUsage(AttributeTargets.Field)>
    Public Class DBTypePrimaryKey
        Inherits Attribute
    End Class
    <AttributeUsage(AttributeTargets.Field)>
    Public Class DBTypeDateTime
        Inherits Attribute
    End Class
    <AttributeUsage(AttributeTargets.Field)>
    Public Class DBTypeInteger
        Inherits Attribute
        Public iDefault As Integer
    End Class
    <AttributeUsage(AttributeTargets.Field)>
    Public Class DBTypeString
        Inherits Attribute
        Public iSize As Integer = 255
    End Class
    <AttributeUsage(AttributeTargets.Field)>
    Public Class DBTypeText
        Inherits Attribute
    End Class
    <AttributeUsage(AttributeTargets.Field)>
    Public Class DBTypeImage
        Inherits Attribute
    End Class
    <AttributeUsage(AttributeTargets.Field)>
    Public Class DBTypeDecimal
        Inherits Attribute
    End Class
    <AttributeUsage(AttributeTargets.Field)>
    Public Class DBTypeBoolean
        Inherits Attribute
        Public bDefault As Boolean
    End Class
    ''' <summary>
    ''' The table's schema version: a table whose version rises is dropped and created anew when the
    ''' database migrates.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class DBTableVersion
        Inherits Attribute
        Public iTableVersion As Integer
    End Class
End Namespace
