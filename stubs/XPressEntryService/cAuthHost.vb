' Stands in for the XPressEntry service's HTTPS authentication host (the service is not rebuilt): /auth/initiate,
' /auth/callback and /auth/poll answered by 010's real cAuthService, over TLS with the service certificate.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Ralvaria.Authentication

''' <summary>
''' Accepts TCP connections on a background thread and hands each one to a thread-pool item. That
''' item performs a TLS 1.2 handshake, reads the request line and headers byte by byte up to a blank
''' line, then reads exactly Content-Length body bytes. It routes on the path and writes one reply
''' with Connection: close before closing the client. An exception in that handling is written to
''' the console.
''' </summary>
Public Class cAuthHost
    Private ReadOnly m_listener As TcpListener
    Private ReadOnly m_cert As X509Certificate2

    Public Sub New(iPort As Integer, cert As X509Certificate2)
        m_cert = cert
        m_listener = New TcpListener(IPAddress.Any, iPort)
    End Sub

    Public Sub Start()
        m_listener.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim client = m_listener.AcceptTcpClient()
                                    ThreadPool.QueueUserWorkItem(Sub(o) Serve(client))
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using ssl As New SslStream(client.GetStream(), False)
                ssl.AuthenticateAsServer(m_cert, False, System.Security.Authentication.SslProtocols.Tls12, False)
                Dim sRequestLine = ReadLine(ssl)
                Dim iLength As Integer = 0
                Do
                    Dim h = ReadLine(ssl)
                    If h = "" Then Exit Do
                    If h.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then iLength = CInt(h.Substring(15).Trim())
                Loop
                Dim body(iLength - 1) As Byte
                Dim iRead = 0
                Do While iRead < iLength
                    iRead += ssl.Read(body, iRead, iLength - iRead)
                Loop
                Dim uri As New Uri("https://localhost" & sRequestLine.Split(" "c)(1))
                Dim q = Web.HttpUtility.ParseQueryString(uri.Query)
                Dim iStatus As Integer = 200, sType = "application/json", sReply As String
                Select Case uri.AbsolutePath
                    Case "/auth/initiate"
                        Dim res = cAuthService.InitiateOAuthSession(JsonConvert.DeserializeObject(Of OAuthInitiateRequest)(Encoding.UTF8.GetString(body)))
                        If Not res.Success Then iStatus = 401
                        sReply = JsonConvert.SerializeObject(res)
                    Case "/auth/callback"
                        cAuthService.OAuthCallback(q("code"), q("state"), q("error"), q("error_description"))
                        sType = "text/html"
                        sReply = "<html><body>Sign-in complete. You can close this window.</body></html>"
                    Case "/auth/poll"
                        sReply = JsonConvert.SerializeObject(cAuthService.PollOAuthStatus(q("state")))
                    Case Else
                        iStatus = 404
                        sReply = "{}"
                End Select
                Dim data = Encoding.UTF8.GetBytes(sReply)
                Dim head = Encoding.ASCII.GetBytes($"HTTP/1.1 {iStatus} {If(iStatus = 200, "OK", If(iStatus = 401, "Unauthorized", "Not Found"))}" & vbCrLf &
                                                   $"Content-Type: {sType}; charset=utf-8" & vbCrLf & $"Content-Length: {data.Length}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                ssl.Write(head, 0, head.Length)
                ssl.Write(data, 0, data.Length)
                ssl.Flush()
            End Using
        Catch ex As Exception
            Console.WriteLine("auth host: " & ex.Message)
        Finally
            client.Close()
        End Try
    End Sub

    Private Shared Function ReadLine(s As IO.Stream) As String
        Dim sb As New StringBuilder
        Do
            Dim b = s.ReadByte()
            If b < 0 OrElse b = 10 Then Exit Do
            If b <> 13 Then sb.Append(ChrW(b))
        Loop
        Return sb.ToString()
    End Function
End Class
