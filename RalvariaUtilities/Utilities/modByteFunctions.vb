Namespace Utilities
    ''' <summary>
    ''' Conversions between byte arrays, hex text and bit strings, as device data is exchanged. Hex text
    ''' is upper case; a spaced form puts one space between bytes.
    ''' </summary>
    Partial Public Module modByteFunctions
        Public Function StringToByteArrayASCII(sInput As String) As Byte()
            Return System.Text.Encoding.ASCII.GetBytes(sInput)
        End Function

        ''' <summary>The bytes as text, one character per byte; iLength -1 takes all bytes from iOffset.</summary>
        Public Function ByteArrayToString(ba() As Byte, iOffset As Integer, iLength As Integer) As String
            If iLength < 0 Then iLength = ba.Length - iOffset
            Return System.Text.Encoding.GetEncoding(28591).GetString(ba, iOffset, iLength)
        End Function

        ''' <summary>
        ''' iLength bytes from iOffset as hex; -1 for either means the whole array or from its start. bSpaced
        ''' separates the bytes with spaces.
        ''' </summary>
        Public Function ByteArrayToHexString(ba() As Byte, bSpaced As Boolean, iLength As Integer, iOffset As Integer) As String
            If iOffset < 0 Then iOffset = 0
            If iLength < 0 Then iLength = ba.Length - iOffset
            Return BitConverter.ToString(ba, iOffset, iLength).Replace("-", If(bSpaced, " ", ""))
        End Function

        ''' <summary>Hex text, spaces allowed, to bytes; "" gives an empty array.</summary>
        Public Function HexStringToByteArray(sHex As String) As Byte()
            sHex = sHex.Replace(" ", "").Trim()
            Dim ba(sHex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To ba.Length - 1
                ba(i) = Convert.ToByte(sHex.Substring(i * 2, 2), 16)
            Next
            Return ba
        End Function

        ''' <summary>Each character's code as two hex digits: "ab" gives "6162".</summary>
        Public Function strAsHexString(sInput As String) As String
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In sInput
                sb.Append((AscW(c) And &HFF).ToString("X2"))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Hex text to a bit string, four bits per digit: "A1" gives "10100001".</summary>
        Public Function HexStringToBinStr(sHex As String) As String
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In sHex.Replace(" ", "")
                sb.Append(Convert.ToString(Convert.ToInt32(c.ToString(), 16), 2).PadLeft(4, "0"c))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' A bit string to hex. A length that is not a whole number of digits is filled with zero bits on
        ''' the left (bPadLeft) or right; the hex is then zero-padded on the left to a multiple of
        ''' iDigitMultiple digits. bReverseBytes turns the byte order round and bSpaced puts spaces between
        ''' bytes. "1010101111001101" gives "ABCD"; "101" gives "05" with a multiple of 2.
        ''' </summary>
        Public Function BinaryStringToHexString(sBinary As String, iDigitMultiple As Integer, bReverseBytes As Boolean, bSpaced As Boolean, bPadLeft As Boolean) As String
            If sBinary.Length Mod 4 <> 0 Then
                Dim iPad As Integer = 4 - sBinary.Length Mod 4
                sBinary = If(bPadLeft, New String("0"c, iPad) & sBinary, sBinary & New String("0"c, iPad))
            End If
            Dim sb As New System.Text.StringBuilder
            For i As Integer = 0 To sBinary.Length - 1 Step 4
                sb.Append(Convert.ToInt32(sBinary.Substring(i, 4), 2).ToString("X"))
            Next
            Dim sHex As String = sb.ToString()
            If iDigitMultiple > 1 AndAlso sHex.Length Mod iDigitMultiple <> 0 Then sHex = sHex.PadLeft(sHex.Length + iDigitMultiple - sHex.Length Mod iDigitMultiple, "0"c)
            If Not bReverseBytes AndAlso Not bSpaced Then Return sHex
            Dim ba() As Byte = HexStringToByteArray(If(sHex.Length Mod 2 = 0, sHex, "0" & sHex))
            If bReverseBytes Then Array.Reverse(ba)
            Return ByteArrayToHexString(ba, bSpaced, -1, -1)
        End Function
    End Module
End Namespace
