Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports Ralvaria.Authentication

''' <summary>
''' Keeps the client's tokens from its login (cInternalJWTAuth at https://host:authPort/auth), renews the access token
''' with the refresh token before it runs out, and hands the current token to each call through JwtMessageInspector.
''' </summary>
Public Class JwtTokenManager
    Private ReadOnly m_sHost As String
    Private ReadOnly m_iPort As Integer
    Private m_sAccessToken As String
    Private m_sRefreshToken As String
    Private m_dtAccessExpires As Date = Date.MaxValue
    Private m_dtRefreshExpires As Date = Date.MaxValue

    Public Sub New(sHost As String, iPort As Integer, res As Ralvaria.Authentication.LoginResult)
        m_sHost = sHost
        m_iPort = iPort
        UpdateTokens(res)
    End Sub

    Public ReadOnly Property HasToken As Boolean
        Get
            Return Not String.IsNullOrEmpty(m_sAccessToken)
        End Get
    End Property

    ''' <summary>True once the access token has run out (a refresh, when possible, comes first).</summary>
    Public ReadOnly Property IsAuthExpired As Boolean
        Get
            Return HasToken AndAlso DateTime.UtcNow >= m_dtAccessExpires
        End Get
    End Property

    ''' <summary>Renews the tokens when the access token ends within a minute and the refresh token is still good.</summary>
    Public Function RefreshIfNeeded() As Boolean
        If String.IsNullOrEmpty(m_sRefreshToken) OrElse DateTime.UtcNow.AddMinutes(1) < m_dtAccessExpires OrElse DateTime.UtcNow >= m_dtRefreshExpires Then Return False
        Dim res = cInternalJWTAuth.RefreshTokenAsync(m_sHost, m_sRefreshToken, m_iPort).Result
        If res Is Nothing OrElse Not res.Success Then Return False
        UpdateTokens(res)
        Return True
    End Function

    ''' <summary>Takes the tokens of a new login result; a result without a refresh token keeps the one held.</summary>
    Public Sub UpdateTokens(res As Ralvaria.Authentication.LoginResult)
        If res Is Nothing Then Return
        m_sAccessToken = res.AccessToken
        m_dtAccessExpires = If(res.ExpiresIn > 0, DateTime.UtcNow.AddSeconds(res.ExpiresIn), Date.MaxValue)
        If Not String.IsNullOrEmpty(res.RefreshToken) Then
            m_sRefreshToken = res.RefreshToken
            m_dtRefreshExpires = If(res.RefreshExpiresIn > 0, DateTime.UtcNow.AddSeconds(res.RefreshExpiresIn), Date.MaxValue)
        End If
    End Sub

    Public Function CreateBehavior() As IEndpointBehavior
        Return New JwtEndpointBehavior(Function() m_sAccessToken)
    End Function
End Class
