' Carries what IOAuthProvider.RefreshTokenAsync returns: a success flag, error text, and the
' issued tokens with their lifetime.
Imports System.IdentityModel.Tokens.Jwt

Public Class TokenExchangeResult
    Public Property Success As Boolean
    Public Property ErrorMessage As String
    Public Property AccessToken As String
    Public Property IdToken As String
    Public Property RefreshToken As String
    Public Property ExpiresIn As Integer
    Public Property TokenType As String
End Class
