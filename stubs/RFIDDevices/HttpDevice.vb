' Shared HTTP plumbing of the HTTP device stand-ins (TagMaster reader, Freedom board): a listener on
' 127.0.0.1 at a free port, optional Basic authentication, and form / multipart body parsing.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public MustInherit Class HttpDevice
    Implements IDisposable

    Private ReadOnly m_Listener As New HttpListener
    Public ReadOnly Property Port As Integer
    ''' <summary>While False every request is answered with 503, as a device that stopped answering.</summary>
    Public Property Answering As Boolean = True
    Protected Property UserName As String = ""
    Protected Property Password As String = ""

    Protected Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        m_Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        m_Listener.Start()
        m_Listener.BeginGetContext(AddressOf OnContext, Nothing)
    End Sub

    ''' <summary>Host and port as the drivers take their address.</summary>
    Public ReadOnly Property Address As String
        Get
            Return "127.0.0.1:" & Port
        End Get
    End Property

    Private Sub OnContext(ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = m_Listener.EndGetContext(ar)
            m_Listener.BeginGetContext(AddressOf OnContext, Nothing)
        Catch
            Return
        End Try
        Dim iStatus As Integer = 200, sReply As String
        Try
            Dim sBody As String
            Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                sBody = r.ReadToEnd()
            End Using
            ' A device that has stopped answering sends no reply and leaves the caller to time
            ' out; this stub instead answers at once with status 503.
            If Not Answering Then
                iStatus = 503 : sReply = "Service Unavailable"
            ElseIf UserName <> "" AndAlso ctx.Request.Headers("Authorization") <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(UserName & ":" & Password)) Then
                iStatus = 401 : sReply = "Unauthorized"
                ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""device""")
            Else
                sReply = Handle(ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath.TrimStart("/"c), ctx.Request.QueryString, ctx.Request.ContentType, sBody)
            End If
        Catch ex As Exception
            iStatus = 500 : sReply = "Error: " & ex.Message
        End Try
        Try
            Dim ba = Encoding.UTF8.GetBytes(sReply)
            ctx.Response.StatusCode = iStatus
            ctx.Response.ContentLength64 = ba.Length
            ctx.Response.OutputStream.Write(ba, 0, ba.Length)
            ctx.Response.Close()
        Catch
        End Try
    End Sub

    ''' <summary>Answers one request; sPath has no leading slash.</summary>
    Protected MustOverride Function Handle(sMethod As String, sPath As String, query As Specialized.NameValueCollection, sContentType As String, sBody As String) As String

    ''' <summary>Name/value pairs of a urlencoded body, in order (a name may repeat).</summary>
    Protected Shared Function FormPairs(sBody As String) As List(Of KeyValuePair(Of String, String))
        Dim l As New List(Of KeyValuePair(Of String, String))
        For Each p In sBody.Split("&"c)
            If p = "" Then Continue For
            Dim i = p.IndexOf("="c)
            Dim sName = If(i < 0, p, p.Substring(0, i)), sValue = If(i < 0, "", p.Substring(i + 1))
            l.Add(New KeyValuePair(Of String, String)(WebUtility.UrlDecode(sName), WebUtility.UrlDecode(sValue)))
        Next
        Return l
    End Function

    ''' <summary>The parts of a multipart/form-data body by field name; text before the first boundary is skipped.</summary>
    Protected Shared Function MultipartFields(sContentType As String, sBody As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        Dim sBoundary = "--" & sContentType.Substring(sContentType.IndexOf("boundary=") + 9).Trim()
        Dim parts = sBody.Split({sBoundary}, StringSplitOptions.None)
        For i As Integer = 1 To parts.Length - 1
            Dim part = parts(i)
            Dim iHead = part.IndexOf(vbCrLf & vbCrLf)
            If iHead < 0 Then Continue For
            Dim sHead = part.Substring(0, iHead)
            Dim iName = sHead.IndexOf("name=""")
            If iName < 0 Then Continue For
            Dim sName = sHead.Substring(iName + 6, sHead.IndexOf(""""c, iName + 6) - iName - 6)
            Dim sValue = part.Substring(iHead + 4)
            If sValue.EndsWith(vbCrLf) Then sValue = sValue.Substring(0, sValue.Length - 2)
            d(sName) = sValue
        Next
        Return d
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Try
            m_Listener.Stop()
            m_Listener.Close()
        Catch
        End Try
    End Sub
End Class
