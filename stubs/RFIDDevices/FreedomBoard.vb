' Stand-in for a Freedom access board (the HTTP routes 012's cFreedomRFIDObject calls): lck, time,
' random, relay_trigger (XTEA-encrypted with the board key), rbl / rbl4 page reads and wbl writes over
' its 1024 x 128-byte memory. Header: byte 0 badge size, bytes 5-8 badge count, badges from byte 16;
' activity records (status, 4 bytes of seconds, badge bytes) are written from the end of memory down.
Imports System.Globalization
Imports Ralvaria.Encryption.XTeaCrypto

Public Class FreedomBoard
    Inherits HttpDevice

    Public Const TotalBytes As Integer = 131072
    Private ReadOnly m_oLock As New Object
    Private ReadOnly m_baMem(TotalBytes - 1) As Byte
    Private m_iActivities As Integer
    Private ReadOnly m_sKey As String
    Private ReadOnly m_dtBoot As DateTime = DateTime.Now
    Private m_lEpochAtBoot As Long
    Private m_iRandom As Integer
    Private ReadOnly m_Rnd As New Random()
    ''' <summary>Relay commands carried out, e.g. "on=1" or "sec2=5".</summary>
    Public ReadOnly Property RelayCommands As New List(Of String)

    ''' <summary>A board with a key is locked: page writes and relay commands must be encrypted with it.</summary>
    Public Sub New(sKey As String)
        m_sKey = sKey
        For i As Integer = 0 To TotalBytes - 1
            m_baMem(i) = &HFF
        Next
    End Sub

    Public ReadOnly Property ActivityCount As Integer
        Get
            Return m_iActivities
        End Get
    End Property

    ''' <summary>A copy of the board's memory.</summary>
    Public Function Memory() As Byte()
        SyncLock m_oLock
            Return CType(m_baMem.Clone(), Byte())
        End SyncLock
    End Function

    ''' <summary>The badges in the board's access list, as hex.</summary>
    Public Function Badges() As List(Of String)
        SyncLock m_oLock
            Dim iSize As Integer = m_baMem(0), iCount As Integer = BitConverter.ToInt32(m_baMem, 5)
            Dim l As New List(Of String)
            For i As Integer = 0 To iCount - 1
                l.Add(BitConverter.ToString(m_baMem, 16 + i * iSize, iSize).Replace("-", ""))
            Next
            Return l
        End SyncLock
    End Function

    ''' <summary>A badge (raw hex) is presented at the board: an activity record is written, with the success bit when the badge is in the list.</summary>
    Public Sub PresentBadge(sRawHex As String)
        Dim bKnown As Boolean = Badges().Contains(sRawHex.ToUpper())
        SyncLock m_oLock
            Dim iSize As Integer = m_baMem(0)
            Dim rec(iSize + 4) As Byte
            rec(0) = If(bKnown, CByte(2), CByte(0))
            Array.Copy(BitConverter.GetBytes(CInt(BoardSeconds())), 0, rec, 1, 4)
            Dim baBadge = HexStringToByteArray(sRawHex.PadLeft(iSize * 2, "0"c))
            Array.Copy(baBadge, baBadge.Length - iSize, rec, 5, iSize)
            m_iActivities += 1
            Array.Copy(rec, 0, m_baMem, TotalBytes - m_iActivities * rec.Length, rec.Length)
        End SyncLock
    End Sub

    Private Function BoardSeconds() As Long
        Return m_lEpochAtBoot + CLng((DateTime.Now - m_dtBoot).TotalSeconds)
    End Function

    Protected Overrides Function Handle(sMethod As String, sPath As String, query As Specialized.NameValueCollection, sContentType As String, sBody As String) As String
        SyncLock m_oLock
            Dim sLock As String = If(m_sKey = "", "Not Locked", "Locked")
            Select Case sPath
                Case "lck"
                    Return "Success"
                Case "time"
                    If sMethod = "POST" Then
                        m_lEpochAtBoot = CLng(FormPairs(sBody).First(Function(kv) kv.Key = "t").Value)
                        Return sLock
                    End If
                    Return sLock & " " & CLng((DateTime.Now - m_dtBoot).TotalSeconds * 10) & " " & BoardSeconds()
                Case "random"
                    m_iRandom = m_Rnd.Next(1, 1000000)
                    Return m_iRandom.ToString(CultureInfo.InvariantCulture)
                Case "relay_trigger"
                    Dim lPairs = FormPairs(Decrypt(FormPairs(sBody).First(Function(kv) kv.Key = "auth").Value))
                    If m_iRandom = 0 OrElse Not lPairs.Any(Function(kv) kv.Key = "random" AndAlso kv.Value = m_iRandom.ToString()) Then Return "Invalid request"
                    m_iRandom = 0
                    RelayCommands.Add(lPairs.Last().Key & "=" & lPairs.Last().Value)
                    Return "True"
                Case "rbl"
                    If query("h") IsNot Nothing Then Return Hex(0, 16) & "num_act=" & m_iActivities & ";"
                    Return Hex(CInt(query("p")) * 128, 128)
                Case "rbl4"
                    Dim iPage As Integer = CInt(query("p"))
                    Return Hex(iPage * 128, (Math.Min(1024, iPage + 4) - iPage) * 128)
                Case "wbl"
                    For Each kv In FormPairs(sBody)
                        If kv.Key = "h" Then
                            Array.Copy(HexStringToByteArray(kv.Value), 0, m_baMem, 0, 16)
                        ElseIf kv.Key = "e" Then
                            For i As Integer = CInt(kv.Value) * 128 To Math.Min(TotalBytes, (CInt(kv.Value) + 2) * 128) - 1
                                m_baMem(i) = &HFF
                            Next
                        ElseIf kv.Key = "r" Then
                            m_iActivities = 0
                        ElseIf kv.Key.StartsWith("d") OrElse kv.Key.StartsWith("a") Then
                            If kv.Key.StartsWith("d") = (m_sKey <> "") Then Return "Error: page writes must be " & If(m_sKey = "", "plain", "encrypted")
                            Dim ba = HexStringToByteArray(If(kv.Key.StartsWith("a"), Decrypt(kv.Value), kv.Value))
                            Array.Copy(ba, 0, m_baMem, CInt(kv.Key.Substring(1)) * 128, 128)
                        End If
                    Next
                    Return "Success"
            End Select
            Return "Error: unknown request " & sPath
        End SyncLock
    End Function

    Private Function Decrypt(sHex As String) As String
        Dim sKeyHex As String = String.Concat(m_sKey.Select(Function(c) AscW(c).ToString("X2")))
        Return New XTea().decrypt(sHex, sKeyHex, True)
    End Function

    Private Function Hex(iStart As Integer, iCount As Integer) As String
        Return BitConverter.ToString(m_baMem, iStart, iCount).Replace("-", "")
    End Function
End Class
