''' <summary>
''' A group as an identity provider reports it.
''' </summary>
Public Class ExternalGroup
    Public Property Id As String
    Public Property DisplayName As String
    Public Property Description As String
End Class
