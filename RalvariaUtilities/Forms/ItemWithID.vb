Namespace Forms
    ''' <summary>
    ''' A list or combo box entry: the text it shows and the id behind it.
    ''' </summary>
    Public Class ItemWithID
        Public Text As String = ""
        Public ID As Integer = -1

        Public Sub New(ByVal sText As String, ByVal iID As Integer)
            Text = sText
            ID = iID
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class
End Namespace
