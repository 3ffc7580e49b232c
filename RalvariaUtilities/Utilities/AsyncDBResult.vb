Namespace Utilities
    ''' <summary>The outcome of a database lookup: Success, the error text, and the object found.</summary>
    Public Class AsyncDBResult
        Public Success As Boolean
        Public ErrorMessage As String
        Public Result As Object
    End Class
End Namespace
