' Stand-in for a mail server: a local SMTP sink on 127.0.0.1. It speaks the plain SMTP that
' System.Net.Mail sends (EHLO/HELO, AUTH LOGIN/PLAIN, MAIL, RCPT, DATA, RSET, NOOP, QUIT),
' accepts any login and keeps every message it receives in Messages.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class SinkMessage
    Public From As String = ""
    Public ReadOnly [To] As New List(Of String)
    Public Login As String = ""
    Public Data As String = ""
End Class

Public Class SmtpSinkServer
    Private ReadOnly m_listener As TcpListener
    Public ReadOnly Messages As New List(Of SinkMessage)
    Public Event MessageReceived(msg As SinkMessage)

    Public Sub New(Optional iPort As Integer = 0)
        m_listener = New TcpListener(IPAddress.Loopback, iPort)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        m_listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        m_listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim c = m_listener.AcceptTcpClient()
                Dim t As New Thread(Sub() Session(c)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Session(c As TcpClient)
        Using c
            Dim s = c.GetStream()
            Dim r As New IO.StreamReader(s, Text.Encoding.ASCII)
            Dim w As New IO.StreamWriter(s, Text.Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
            Dim msg As New SinkMessage
            Dim sLogin As String = ""
            w.WriteLine("220 localhost SMTP sink ready")
            Do
                Dim sLine = r.ReadLine()
                If sLine Is Nothing Then Exit Do
                Dim sVerb = sLine.Split(" "c)(0).ToUpperInvariant()
                Select Case sVerb
                    Case "EHLO"
                        w.WriteLine("250-localhost")
                        w.WriteLine("250 AUTH LOGIN PLAIN")
                    Case "HELO", "NOOP"
                        w.WriteLine("250 OK")
                    Case "AUTH"
                        Dim parts = sLine.Split(" "c)
                        If parts(1).ToUpperInvariant() = "PLAIN" Then
                            Dim sCred = If(parts.Length > 2, parts(2), AskLine(w, r, "334 "))
                            ' Here the authorization-identity and password fields of the PLAIN
                            ' string are dropped and the login is never checked, whereas a real
                            ' SMTP server verifies the credentials and answers 535 when they fail.
                            sLogin = Text.Encoding.UTF8.GetString(Convert.FromBase64String(sCred)).Split(ChrW(0))(1)
                        Else
                            sLogin = Text.Encoding.UTF8.GetString(Convert.FromBase64String(If(parts.Length > 2, parts(2), AskLine(w, r, "334 VXNlcm5hbWU6"))))
                            ' The password sent in answer to the second prompt is read and thrown
                            ' away, so every login gets 235 here.
                            AskLine(w, r, "334 UGFzc3dvcmQ6")
                        End If
                        w.WriteLine("235 Authentication successful")
                    Case "MAIL"
                        msg = New SinkMessage With {.From = Address(sLine), .Login = sLogin}
                        w.WriteLine("250 OK")
                    Case "RCPT"
                        ' RCPT is accepted here even before any MAIL, and it adds to an empty
                        ' message; a server that keeps RFC 5321 answers 503 to that bad sequence.
                        msg.To.Add(Address(sLine))
                        w.WriteLine("250 OK")
                    Case "DATA"
                        w.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim sb As New Text.StringBuilder
                        Do
                            Dim sData = r.ReadLine()
                            If sData Is Nothing OrElse sData = "." Then Exit Do
                            sb.AppendLine(If(sData.StartsWith(".."), sData.Substring(1), sData))
                        Loop
                        msg.Data = sb.ToString()
                        SyncLock Messages
                            Messages.Add(msg)
                        End SyncLock
                        RaiseEvent MessageReceived(msg)
                        w.WriteLine("250 OK queued")
                    Case "RSET"
                        msg = New SinkMessage
                        w.WriteLine("250 OK")
                    Case "QUIT"
                        w.WriteLine("221 Bye")
                        Exit Do
                    Case Else
                        w.WriteLine("502 Command not implemented")
                End Select
            Loop
        End Using
    End Sub

    Private Shared Function AskLine(w As IO.StreamWriter, r As IO.StreamReader, sPrompt As String) As String
        w.WriteLine(sPrompt)
        Return r.ReadLine()
    End Function

    Private Shared Function Address(sLine As String) As String
        Dim i = sLine.IndexOf("<"c)
        Return If(i < 0, sLine.Substring(sLine.IndexOf(":"c) + 1).Trim(), sLine.Substring(i + 1, sLine.IndexOf(">"c) - i - 1))
    End Function
End Class

Module Program
    ''' <summary>SmtpSink.exe Port: prints each message it receives.</summary>
    Sub Main(args As String())
        Dim srv As New SmtpSinkServer(Integer.Parse(args(0)))
        AddHandler srv.MessageReceived, Sub(m) Console.WriteLine("From " & m.From & " to " & String.Join(",", m.To) & vbCrLf & m.Data)
        srv.Start()
        Console.WriteLine("SMTP sink on 127.0.0.1:" & srv.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
