' Stand-in for a Protrac active-tag receiver on TCP port 10001 (the port 012's clsProtracRFID always
' uses). It answers command frames 55 len rid code [data] crc BB with AA len rid code crc 44 and pushes
' one tag frame (code 0x11) for every tag the caller presents. CRC-8: start FF, reflected polynomial
' 0x8C, over every byte before the CRC.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ProtracDevice
    Implements IDisposable

    Private ReadOnly m_Listener As TcpListener
    Private m_Client As TcpClient
    Private ReadOnly m_oLock As New Object
    Private m_bStop As Boolean
    Private ReadOnly m_bReaderId As Byte
    ''' <summary>While False the receiver ignores commands, as a receiver that stopped answering.</summary>
    Public Property Answering As Boolean = True
    Public ReadOnly Property PingsAnswered As Integer
        Get
            Return m_iPings
        End Get
    End Property
    Private m_iPings As Integer

    Public Sub New(sAddress As String, Optional bReaderId As Byte = 1, Optional iPort As Integer = 10001)
        m_bReaderId = bReaderId
        m_Listener = New TcpListener(IPAddress.Parse(sAddress), iPort)
        m_Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        m_Listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Connected As Boolean
        Get
            Return m_Client IsNot Nothing
        End Get
    End Property

    Private Sub Serve()
        Do Until m_bStop
            Dim c As TcpClient
            Try
                c = m_Listener.AcceptTcpClient()
            Catch
                Return
            End Try
            SyncLock m_oLock
                If m_Client IsNot Nothing Then m_Client.Close()
                m_Client = c
            End SyncLock
            Dim t As New Thread(Sub() ReadCommands(c)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub ReadCommands(c As TcpClient)
        Dim lBuf As New List(Of Byte)
        Dim ba(255) As Byte
        Try
            Dim ns = c.GetStream()
            Do
                Dim n = ns.Read(ba, 0, ba.Length)
                If n <= 0 Then Exit Do
                lBuf.AddRange(ba.Take(n))
                Do
                    Dim iStart = lBuf.IndexOf(&H55)
                    If iStart < 0 Then lBuf.Clear() : Exit Do
                    lBuf.RemoveRange(0, iStart)
                    If lBuf.Count < 2 OrElse lBuf.Count < lBuf(1) + 2 Then Exit Do
                    Dim baCmd = lBuf.Take(lBuf(1) + 2).ToArray()
                    lBuf.RemoveRange(0, baCmd.Length)
                    If baCmd(baCmd.Length - 1) = &HBB AndAlso Crc8(baCmd, baCmd.Length - 2) = baCmd(baCmd.Length - 2) AndAlso Answering Then
                        If baCmd(3) = &H10 Then m_iPings += 1
                        Send(Frame(baCmd(3), New Byte() {}))
                    End If
                Loop
            Loop
        Catch
        End Try
    End Sub

    ''' <summary>The receiver hears tag iTagId (24 bits) with this signal strength and sequence number.</summary>
    Public Sub PresentTag(iTagId As Integer, iRssi As Byte, iSequence As Byte, Optional iCustomerCode As Integer = &H2BD8)
        Dim data() As Byte = {iRssi, CByte(iCustomerCode >> 8), CByte(iCustomerCode And &HFF),
                              CByte((iTagId >> 16) And &HFF), CByte((iTagId >> 8) And &HFF), CByte(iTagId And &HFF),
                              iSequence, 0, 15, 6, 0}
        Send(Frame(&H11, data))
    End Sub

    Private Function Frame(bCode As Byte, data() As Byte) As Byte()
        Dim f(data.Length + 5) As Byte
        f(0) = &HAA
        f(1) = CByte(data.Length + 4)
        f(2) = m_bReaderId
        f(3) = bCode
        Array.Copy(data, 0, f, 4, data.Length)
        f(f.Length - 2) = Crc8(f, f.Length - 2)
        f(f.Length - 1) = &H44
        Return f
    End Function

    Private Sub Send(f() As Byte)
        SyncLock m_oLock
            If m_Client Is Nothing Then Return
            Try
                m_Client.GetStream().Write(f, 0, f.Length)
            Catch
            End Try
        End SyncLock
    End Sub

    Private Shared Function Crc8(ba() As Byte, iCount As Integer) As Byte
        Dim crc As Integer = &HFF
        For i As Integer = 0 To iCount - 1
            crc = crc Xor ba(i)
            For b As Integer = 1 To 8
                crc = If((crc And 1) <> 0, (crc >> 1) Xor &H8C, crc >> 1)
            Next
        Next
        Return CByte(crc)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_bStop = True
        m_Listener.Stop()
        SyncLock m_oLock
            If m_Client IsNot Nothing Then m_Client.Close()
            m_Client = Nothing
        End SyncLock
    End Sub
End Class
