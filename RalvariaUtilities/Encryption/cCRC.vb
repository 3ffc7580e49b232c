Namespace Encryption
    ''' <summary>
    ''' The 16-bit CRC kept in memory headers (CRC-16/CCITT: polynomial 0x1021, start 0xFFFF), stored
    ''' high byte first right after the bytes it covers.
    ''' </summary>
    Public Class cCRC
        ''' <summary>CRC of the first iLength bytes of ba, high byte first.</summary>
        Public Shared Function ReturnCRC(ba() As Byte, iLength As Integer) As Byte()
            Dim crc As Integer = &HFFFF
            For i As Integer = 0 To iLength - 1
                crc = crc Xor (CInt(ba(i)) << 8)
                For b As Integer = 0 To 7
                    If (crc And &H8000) <> 0 Then
                        crc = ((crc << 1) Xor &H1021) And &HFFFF
                    Else
                        crc = (crc << 1) And &HFFFF
                    End If
                Next
            Next
            Return New Byte() {CByte(crc >> 8), CByte(crc And &HFF)}
        End Function

        ''' <summary>Writes the CRC of the bytes before iOffset into ba(iOffset) and ba(iOffset + 1).</summary>
        Public Shared Sub InsertCRC(ba() As Byte, iOffset As Integer)
            Array.Copy(ReturnCRC(ba, iOffset), 0, ba, iOffset, 2)
        End Sub

        ''' <summary>True when ba(iOffset) and ba(iOffset + 1) hold the CRC of the bytes before them.</summary>
        Public Shared Function CheckCRC(ba() As Byte, iOffset As Integer) As Boolean
            If ba Is Nothing OrElse ba.Length < iOffset + 2 Then Return False
            Dim crc() As Byte = ReturnCRC(ba, iOffset)
            Return ba(iOffset) = crc(0) AndAlso ba(iOffset + 1) = crc(1)
        End Function
    End Class
End Namespace
