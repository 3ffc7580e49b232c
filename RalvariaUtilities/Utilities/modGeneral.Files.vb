Namespace Utilities
    Partial Public Module modGeneral
        ''' <summary>Writes (or with bAppend adds) sText to sFile as UTF-8; False with the reason in sErr on failure.</summary>
        Public Function SaveTextToFile(sText As String, sFile As String, ByRef sErr As String, bAppend As Boolean) As Boolean
            Try
                If bAppend Then
                    IO.File.AppendAllText(sFile, sText)
                Else
                    IO.File.WriteAllText(sFile, sText)
                End If
                Return True
            Catch ex As Exception
                sErr = ex.Message
                Return False
            End Try
        End Function
    End Module
End Namespace
