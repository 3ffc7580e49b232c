' Stand-in for the Twilio REST API (not reachable here): only what the Twilio package sends for
' MessageResource.Create and MessageResource.Read, POST and GET /2010-04-01/Accounts/{Sid}/Messages.json
' (Basic auth with the account Sid and token, To/From/DateSent filters, Page/PageSize paging with
' next_page_uri). POST /Inbound (From, To, Body) plays a phone texting the account's number.
' TwilioEndpoint.PointTwilioAt is the setting that sends the Twilio package's calls here.
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public Class TwilioServer
    Private ReadOnly m_listener As New HttpListener
    Private ReadOnly m_sSid As String
    Private ReadOnly m_sToken As String
    Public ReadOnly Messages As New List(Of JObject)
    Public ReadOnly Property BaseUrl As String

    Public Sub New(sSid As String, sToken As String, Optional iPort As Integer = 0)
        If iPort = 0 Then
            Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
            l.Start()
            iPort = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
        End If
        BaseUrl = "http://127.0.0.1:" & iPort
        m_listener.Prefixes.Add(BaseUrl & "/")
        m_sSid = sSid
        m_sToken = sToken
    End Sub

    Public Sub Start()
        m_listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        m_listener.Close()
    End Sub

    Private Sub Serve()
        While m_listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = m_listener.GetContext()
            Catch
                Return
            End Try
            Dim iStatus As Integer = 200
            Dim jBody As JObject
            Try
                jBody = Handle(ctx.Request, iStatus)
            Catch ex As Exception
                iStatus = 500
                jBody = ErrorJson(500, 20500, ex.Message)
            End Try
            Dim b = Text.Encoding.UTF8.GetBytes(jBody.ToString())
            ctx.Response.StatusCode = iStatus
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.Close()
        End While
    End Sub

    Private Function Handle(req As HttpListenerRequest, ByRef iStatus As Integer) As JObject
        Dim sPath = req.Url.AbsolutePath
        Dim form = Web.HttpUtility.ParseQueryString(New IO.StreamReader(req.InputStream).ReadToEnd())
        ' Twilio has no such route: here an unauthenticated POST adds a message with direction
        ' inbound and status received, whereas Twilio records inbound texts only from the phone
        ' network.
        If sPath = "/Inbound" AndAlso req.HttpMethod = "POST" Then
            iStatus = 201
            Return AddMessage(form("From"), form("To"), form("Body"), "inbound", "received")
        End If
        Dim sMsgPath = "/2010-04-01/Accounts/" & m_sSid & "/Messages.json"
        If sPath <> sMsgPath Then
            iStatus = 404
            Return ErrorJson(404, 20404, "The requested resource " & sPath & " was not found")
        End If
        Dim sAuth = req.Headers("Authorization")
        If sAuth <> "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(m_sSid & ":" & m_sToken)) Then
            iStatus = 401
            Return ErrorJson(401, 20003, "Authenticate")
        End If
        If req.HttpMethod = "POST" Then
            For Each sField In {"To", "From"}
                If Not IsPhone(form(sField)) Then
                    iStatus = 400
                    ' Only the E.164 form is checked here; Twilio also rejects a From number that
                    ' the account does not own, and a message with no Body or media.
                    Return ErrorJson(400, If(sField = "To", 21211, 21212), "The '" & sField & "' number " & form(sField) & " is not a valid phone number.")
                End If
            Next
            iStatus = 201
            ' Here the message stays queued for good and its date_sent is set at once; on Twilio
            ' the status moves on to sent, delivered or failed, and date_sent stays empty until
            ' the message is sent.
            Return AddMessage(form("From"), form("To"), form("Body"), "outbound-api", "queued")
        End If
        Return ListPage(req.QueryString, sMsgPath)
    End Function

    ''' <summary>E.164: a plus and 8 to 15 digits.</summary>
    Private Shared Function IsPhone(s As String) As Boolean
        Return s IsNot Nothing AndAlso Text.RegularExpressions.Regex.IsMatch(s, "^\+[1-9][0-9]{7,14}$")
    End Function

    Public Function AddMessage(sFrom As String, sTo As String, sBody As String, sDirection As String, sStatus As String) As JObject
        Dim dt = DateTime.UtcNow
        Dim sSid = "SM" & Guid.NewGuid().ToString("N")
        Dim j As New JObject From {
            {"sid", sSid}, {"account_sid", m_sSid}, {"api_version", "2010-04-01"}, {"body", sBody},
            {"date_created", Rfc2822(dt)}, {"date_sent", Rfc2822(dt)}, {"date_updated", Rfc2822(dt)},
            {"direction", sDirection}, {"from", sFrom}, {"to", sTo}, {"status", sStatus},
            {"error_code", Nothing}, {"error_message", Nothing}, {"num_segments", CStr(Math.Max(1, (If(sBody, "").Length + 152) \ 153))},
            {"num_media", "0"}, {"price", Nothing}, {"price_unit", "USD"},
            {"uri", "/2010-04-01/Accounts/" & m_sSid & "/Messages/" & sSid & ".json"}}
        SyncLock Messages
            Messages.Add(j)
        End SyncLock
        Return j
    End Function

    Private Shared Function Rfc2822(dt As DateTime) As String
        Return dt.ToString("ddd, dd MMM yyyy HH:mm:ss +0000", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function SentAt(j As JObject) As DateTime
        Return DateTime.ParseExact(CStr(j("date_sent")).Replace(" +0000", ""), "ddd, dd MMM yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Newest first, like the real list; DateSent&gt; and DateSent&lt; are inclusive.</summary>
    Private Function ListPage(q As Specialized.NameValueCollection, sMsgPath As String) As JObject
        Dim lst As List(Of JObject)
        SyncLock Messages
            lst = Messages.ToList()
        End SyncLock
        Dim styles = Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal
        If q("To") IsNot Nothing Then lst = lst.Where(Function(m) CStr(m("to")) = q("To")).ToList()
        If q("From") IsNot Nothing Then lst = lst.Where(Function(m) CStr(m("from")) = q("From")).ToList()
        If q("DateSent>") IsNot Nothing Then
            Dim dtAfter = DateTime.Parse(q("DateSent>"), Globalization.CultureInfo.InvariantCulture, styles)
            lst = lst.Where(Function(m) SentAt(m) >= dtAfter).ToList()
        End If
        If q("DateSent<") IsNot Nothing Then
            Dim dtBefore = DateTime.Parse(q("DateSent<"), Globalization.CultureInfo.InvariantCulture, styles)
            lst = lst.Where(Function(m) SentAt(m) <= dtBefore).ToList()
        End If
        lst = lst.OrderByDescending(Function(m) SentAt(m)).ToList()
        Dim iSize = If(q("PageSize") Is Nothing, 50, Integer.Parse(q("PageSize")))
        Dim iPage = If(q("Page") Is Nothing, 0, Integer.Parse(q("Page")))
        Dim qOther As New List(Of String)
        For Each sKey As String In q.AllKeys
            If sKey <> "Page" AndAlso sKey <> "PageSize" AndAlso sKey <> "PageToken" Then qOther.Add(Uri.EscapeDataString(sKey) & "=" & Uri.EscapeDataString(q(sKey)))
        Next
        Dim fnUri = Function(p As Integer) sMsgPath & "?" & String.Join("&", qOther.Concat({"PageSize=" & iSize, "Page=" & p}))
        Return New JObject From {
            {"messages", New JArray(lst.Skip(iPage * iSize).Take(iSize))},
            {"page", iPage}, {"page_size", iSize}, {"start", iPage * iSize}, {"end", Math.Min(lst.Count, (iPage + 1) * iSize) - 1},
            {"uri", fnUri(iPage)}, {"first_page_uri", fnUri(0)},
            {"previous_page_uri", If(iPage > 0, fnUri(iPage - 1), Nothing)},
            {"next_page_uri", If((iPage + 1) * iSize < lst.Count, fnUri(iPage + 1), Nothing)}}
    End Function

    Private Shared Function ErrorJson(iStatus As Integer, iCode As Integer, sMessage As String) As JObject
        Return New JObject From {{"code", iCode}, {"message", sMessage}, {"more_info", ""}, {"status", iStatus}}
    End Function
End Class

Public Module TwilioEndpoint
    ''' <summary>
    ''' The setting: sBaseUrl (for example http://127.0.0.1:5055) takes the place of https://api.twilio.com
    ''' for every later call of the process-wide Twilio client under this account.
    ''' </summary>
    Public Sub PointTwilioAt(sBaseUrl As String, sSid As String, sToken As String)
        Twilio.TwilioClient.Init(sSid, sToken)
        Dim http As New Net.Http.HttpClient(New Redirect(New Uri(sBaseUrl)))
        Twilio.TwilioClient.SetRestClient(New Twilio.Clients.TwilioRestClient(sSid, sToken, httpClient:=New Twilio.Http.SystemNetHttpClient(http)))
    End Sub

    Private Class Redirect
        Inherits Net.Http.HttpClientHandler
        Private ReadOnly m_base As Uri
        Public Sub New(base As Uri)
            m_base = base
        End Sub
        Protected Overrides Function SendAsync(request As Net.Http.HttpRequestMessage, ct As CancellationToken) As Task(Of Net.Http.HttpResponseMessage)
            Dim b As New UriBuilder(request.RequestUri) With {.Scheme = m_base.Scheme, .Host = m_base.Host, .Port = m_base.Port}
            request.RequestUri = b.Uri
            Return MyBase.SendAsync(request, ct)
        End Function
    End Class
End Module

Module Program
    ''' <summary>TwilioStandIn.exe AccountSid AuthToken Port</summary>
    Sub Main(args As String())
        Dim srv As New TwilioServer(args(0), args(1), Integer.Parse(args(2)))
        srv.Start()
        Console.WriteLine("Twilio stand-in on " & srv.BaseUrl)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
