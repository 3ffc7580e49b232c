Namespace Attributes

    ''' <summary>Marks a setting that a JSON export leaves out, with the reason.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class JsonExportIgnoreAttribute
        Inherits Attribute

        Public ReadOnly Property Reason As String

        Public Sub New(sReason As String)
            Reason = sReason
        End Sub
    End Class

End Namespace
