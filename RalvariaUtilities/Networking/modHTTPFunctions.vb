Imports System.IO
Imports System.Net

Namespace Networking
    ''' <summary>
    ''' Plain HTTP requests to devices. A failed request does not throw: the reply text then starts with
    ''' "Error: ", which the callers look for.
    ''' </summary>
    Public Module modHTTPFunctions
        ''' <summary>GET sURL; iTimeoutMS of -1 keeps the default timeout, a user name adds Basic credentials.</summary>
        Public Function HttpGet(sURL As String, iTimeoutMS As Integer, sUserName As String, sPassword As String, sAccept As String) As String
            Try
                Dim request As HttpWebRequest = WebRequest.Create(sURL)
                If iTimeoutMS > 0 Then request.Timeout = iTimeoutMS
                If Not String.IsNullOrEmpty(sUserName) Then request.Credentials = New NetworkCredential(sUserName, sPassword)
                If Not String.IsNullOrEmpty(sAccept) Then request.Accept = sAccept
                Return ReadReply(request)
            Catch ex As Exception
                Return "Error: " & ex.Message
            End Try
        End Function

        ''' <summary>POSTs baData as a form body to sURL; iTimeoutMS of -1 keeps the default timeout.</summary>
        Public Function HttpPost(sURL As String, baData() As Byte, iTimeoutMS As Integer) As String
            Try
                Dim request As HttpWebRequest = WebRequest.Create(sURL)
                If iTimeoutMS > 0 Then request.Timeout = iTimeoutMS
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                request.ContentLength = baData.Length
                Using s As Stream = request.GetRequestStream()
                    s.Write(baData, 0, baData.Length)
                End Using
                Return ReadReply(request)
            Catch ex As Exception
                Return "Error: " & ex.Message
            End Try
        End Function

        Private Function ReadReply(request As HttpWebRequest) As String
            Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        End Function
    End Module
End Namespace
