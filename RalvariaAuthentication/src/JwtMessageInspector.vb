Imports System.ServiceModel
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Channels

''' <summary>
''' Message Inspector that adds JWT token to SOAP headers
''' </summary>
Public Class JwtMessageInspector
    Implements IClientMessageInspector

    ''' <summary>
    ''' Called on every request, so a refreshed token is used without rebuilding the inspector.
    ''' </summary>
    Private ReadOnly _tokenProvider As Func(Of String)

    ''' <summary>
    ''' Creates a new JWT Message Inspector
    ''' </summary>
    ''' <param name="tokenProvider">Function that returns the JWT token to use for authentication</param>
    Public Sub New(tokenProvider As Func(Of String))
        _tokenProvider = tokenProvider
    End Sub

    Public Function BeforeSendRequest(ByRef request As Message, channel As IClientChannel) As Object Implements IClientMessageInspector.BeforeSendRequest
        Dim token As String = _tokenProvider()
        ' Without a token the request is sent unchanged, with neither header attached.
        If String.IsNullOrEmpty(token) Then
            Return Nothing
        End If

        Dim header = MessageHeader.CreateHeader("Authorization", "http://ralvaria.com/jwt", $"Bearer {token}")
        request.Headers.Add(header)

        ' Also add as HTTP header for REST calls
        Dim httpRequest = request.Properties
        Dim hrp As HttpRequestMessageProperty

        ' Reuse an existing HTTP property so headers already set on it survive; adding the
        ' name twice would fail.
        If httpRequest.ContainsKey(HttpRequestMessageProperty.Name) Then
            hrp = CType(httpRequest(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
        Else
            hrp = New HttpRequestMessageProperty()
            httpRequest.Add(HttpRequestMessageProperty.Name, hrp)
        End If

        hrp.Headers("Authorization") = $"Bearer {token}"

        ' No correlation state is passed, and AfterReceiveReply does nothing with it.
        Return Nothing
    End Function

    Public Sub AfterReceiveReply(ByRef reply As Message, correlationState As Object) Implements IClientMessageInspector.AfterReceiveReply

    End Sub
End Class
