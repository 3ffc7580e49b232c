' Carries a token check's outcome; when IsValid is false, JwtServiceAuthorizationManager denies
' access and logs ErrorMessage, otherwise turns these fields into claims.
Imports System.IdentityModel.Tokens.Jwt
Imports Ralvaria.Models


Public Class TokenValidationResult
    Public Property IsValid As Boolean
    Public Property ErrorMessage As String
    Public Property Claims As Dictionary(Of String, String)
    Public Property User As String
    Public Property Email As String
    Public Property Username As String
    Public Property ExpiresAt As DateTime?
    ''' <summary>
    ''' Added as the LoggedInUserRoleData message property unless that key already exists.
    ''' </summary>
    Public Property LoginInfo As LoggedInUserRoleData

End Class
