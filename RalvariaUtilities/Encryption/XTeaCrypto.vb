' Encrypts and decrypts strings with XTEA. Text becomes bytes through code page 28591, one byte
' per character. Each 8-byte block is read as two big-endian words, run through 32 rounds with
' four key words and written back. Output is uppercase hex or the same single-byte string form,
' and decrypt must be told which form it gets.
Namespace Encryption
    Public Module XTeaCrypto
        ''' <summary>
        ''' XTEA (64-bit blocks, 128-bit key, 32 rounds) over text. The key is given as hex digits and
        ''' padded with zeros or cut to 16 bytes; the text is padded with zero bytes to whole blocks.
        ''' </summary>
        Public Class XTea
            Private Const DELTA As UInteger = &H9E3779B9UI

            Public Function encrypt(sData As String, sKeyHex As String, iLength As Integer, bHexOut As Boolean) As String
                Dim ba() As Byte = System.Text.Encoding.GetEncoding(28591).GetBytes(sData)
                ' iLength is a minimum: 5 characters with iLength 0 give 8 bytes, 10 characters
                ' give 16, and 5 characters with iLength 20 give 24. Empty text with iLength 0
                ' gives an empty result.
                Dim iLen As Integer = Math.Max(iLength, ba.Length)
                If iLen Mod 8 <> 0 Then iLen += 8 - iLen Mod 8
                ReDim Preserve ba(iLen - 1)
                Dim k() As UInteger = KeyWords(sKeyHex)
                For i As Integer = 0 To iLen - 1 Step 8
                    Dim v0 As UInteger = Word(ba, i), v1 As UInteger = Word(ba, i + 4), sum As UInteger = 0
                    For r As Integer = 1 To 32
                        ' Sums are done in Long and reduced mod 2^32 because VB checks integer
                        ' overflow by default, so UInteger addition would throw. The shifts stay
                        ' in UInteger, where bits shifted out are dropped.
                        v0 = CUInt((CLng(v0) + ((((v1 << 4) Xor (v1 >> 5)) + CLng(v1)) Mod &H100000000L Xor (CLng(sum) + k(CInt(sum And 3))) Mod &H100000000L)) Mod &H100000000L)
                        sum = CUInt((CLng(sum) + DELTA) Mod &H100000000L)
                        ' The first half picks the key word from sum's low two bits; this half
                        ' picks it from bits 11 and 12, after sum has advanced.
                        v1 = CUInt((CLng(v1) + ((((v0 << 4) Xor (v0 >> 5)) + CLng(v0)) Mod &H100000000L Xor (CLng(sum) + k(CInt((sum >> 11) And 3))) Mod &H100000000L)) Mod &H100000000L)
                    Next
                    PutWord(ba, i, v0)
                    PutWord(ba, i + 4, v1)
                Next
                If bHexOut Then Return BitConverter.ToString(ba).Replace("-", "")
                Return System.Text.Encoding.GetEncoding(28591).GetString(ba)
            End Function

            Public Function decrypt(sData As String, sKeyHex As String, bHexIn As Boolean) As String
                Dim ba() As Byte
                If bHexIn Then
                    ReDim ba(sData.Length \ 2 - 1)
                    For i As Integer = 0 To ba.Length - 1
                        ba(i) = Convert.ToByte(sData.Substring(i * 2, 2), 16)
                    Next
                Else
                    ba = System.Text.Encoding.GetEncoding(28591).GetBytes(sData)
                End If
                If ba.Length Mod 8 <> 0 Then Throw New ArgumentException("Encrypted data is not a whole number of blocks")
                Dim k() As UInteger = KeyWords(sKeyHex)
                For i As Integer = 0 To ba.Length - 1 Step 8
                    Dim v0 As UInteger = Word(ba, i), v1 As UInteger = Word(ba, i + 4)
                    ' Decryption starts from the sum that encryption ends with, 32 times DELTA mod
                    ' 2^32. It undoes the rounds in reverse order: v1 first, then sum back, then
                    ' v0.
                    Dim sum As UInteger = CUInt((CLng(DELTA) * 32) Mod &H100000000L)
                    For r As Integer = 1 To 32
                        v1 = CUInt((CLng(v1) - ((((v0 << 4) Xor (v0 >> 5)) + CLng(v0)) Mod &H100000000L Xor (CLng(sum) + k(CInt((sum >> 11) And 3))) Mod &H100000000L) + &H100000000L) Mod &H100000000L)
                        sum = CUInt((CLng(sum) - DELTA + &H100000000L) Mod &H100000000L)
                        v0 = CUInt((CLng(v0) - ((((v1 << 4) Xor (v1 >> 5)) + CLng(v1)) Mod &H100000000L Xor (CLng(sum) + k(CInt(sum And 3))) Mod &H100000000L) + &H100000000L) Mod &H100000000L)
                    Next
                    PutWord(ba, i, v0)
                    PutWord(ba, i + 4, v1)
                Next
                ' Trailing zero characters are removed, which strips the padding and also any that
                ' ended the original text.
                Return System.Text.Encoding.GetEncoding(28591).GetString(ba).TrimEnd(ChrW(0))
            End Function

            Private Shared Function KeyWords(sKeyHex As String) As UInteger()
                Dim baKey(15) As Byte
                ' Two hex digits make each byte. A shorter key leaves zero bytes, a longer one is
                ' cut at 16 bytes, and an odd last digit is ignored. Example: "0102" gives k(0) =
                ' &H01020000 and k(1) to k(3) = 0.
                For i As Integer = 0 To Math.Min(16, sKeyHex.Length \ 2) - 1
                    baKey(i) = Convert.ToByte(sKeyHex.Substring(i * 2, 2), 16)
                Next
                Return {Word(baKey, 0), Word(baKey, 4), Word(baKey, 8), Word(baKey, 12)}
            End Function

            Private Shared Function Word(ba() As Byte, i As Integer) As UInteger
                Return (CUInt(ba(i)) << 24) Or (CUInt(ba(i + 1)) << 16) Or (CUInt(ba(i + 2)) << 8) Or CUInt(ba(i + 3))
            End Function

            Private Shared Sub PutWord(ba() As Byte, i As Integer, v As UInteger)
                ba(i) = CByte(v >> 24) : ba(i + 1) = CByte((v >> 16) And &HFF) : ba(i + 2) = CByte((v >> 8) And &HFF) : ba(i + 3) = CByte(v And &HFF)
            End Sub
        End Class
    End Module
End Namespace
