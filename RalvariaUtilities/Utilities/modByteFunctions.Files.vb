Imports System.IO

Namespace Utilities
    Partial Public Module modByteFunctions
        ''' <summary>Writes the bytes to sFile, replacing a file that is there.</summary>
        Public Sub ByteArrayToFile(ByVal sFile As String, ByVal ba() As Byte)
            File.WriteAllBytes(sFile, ba)
        End Sub
    End Module
End Namespace
