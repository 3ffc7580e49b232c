Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Microsoft.IdentityModel.Protocols
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect

''' <summary>
''' Password hashing and OIDC discovery helpers shared by the login paths.
''' </summary>
Public Class cAuthHelpers

    Private Const DISCOVERY_SUFFIX As String = "/.well-known/openid-configuration"

    ''' <summary>
    ''' The login columns of the logged-in user query, kept in 004's modLoggedInUser.
    ''' </summary>
    Public Shared Function SQL_USERS_LOGIN_FIELDS() As String
        Return XPressEntry.modLoggedInUser.SQL_USERS_LOGIN_FIELDS()
    End Function

    ''' <summary>
    ''' A new salt for the method: a bcrypt salt string, or 16 random bytes in Base64 for SHA1.
    ''' </summary>
    Public Shared Function CreateSalt(method As eXPEEncryptionMethod, Optional ByRef sErr As String = "") As String
        If method = eXPEEncryptionMethod.bcrypt Then Return BCrypt.Net.BCrypt.GenerateSalt()
        Dim bytes(15) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return Convert.ToBase64String(bytes)
    End Function

    ''' <summary>
    ''' bcrypt hashes the password with the salt; SHA1 gives the lower-case hex of SHA1(salt and password).
    ''' </summary>
    Public Shared Function GetCryptedPassword(sSalt As String, sPassword As String, method As eXPEEncryptionMethod) As String
        If method = eXPEEncryptionMethod.bcrypt Then Return BCrypt.Net.BCrypt.HashPassword(sPassword, sSalt)
        Using sha As SHA1 = SHA1.Create()
            Dim hash As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(sSalt & sPassword))
            Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    ''' <summary>
    ''' True when the password matches the stored hash. An unknown method never matches.
    ''' </summary>
    Public Shared Function VerifyPass(sPassword As String, sSalt As String, sHash As String, method As eXPEEncryptionMethod) As Boolean
        If String.IsNullOrEmpty(sHash) Then Return False
        Select Case method
            Case eXPEEncryptionMethod.bcrypt
                Try
                    ' PHP writes $2y$ hashes; BCrypt.Net reads the same hash as $2a$.
                    If sHash.StartsWith("$2y$") Then sHash = "$2a$" & sHash.Substring(4)
                    Return BCrypt.Net.BCrypt.Verify(sPassword, sHash)
                Catch ex As Exception
                    Return False
                End Try
            Case eXPEEncryptionMethod.SHA1
                Return String.Equals(GetCryptedPassword(sSalt, sPassword, method), sHash, StringComparison.OrdinalIgnoreCase)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The discovery document address: an issuer or authority address gets the well-known suffix.
    ''' </summary>
    Public Shared Function NormalizeDiscoveryUrl(sUrl As String) As String
        If String.IsNullOrWhiteSpace(sUrl) Then Return sUrl
        Dim s As String = sUrl.Trim().TrimEnd("/"c)
        If s.EndsWith(DISCOVERY_SUFFIX, StringComparison.OrdinalIgnoreCase) Then Return s
        Return s & DISCOVERY_SUFFIX
    End Function

    ''' <summary>
    ''' Fetches and parses the provider's OpenID Connect discovery document (and its signing keys).
    ''' </summary>
    Public Shared Async Function FetchOidcDiscoveryAsync(sDiscoveryUrl As String) As Task(Of OpenIdConnectConfiguration)
        Return Await OpenIdConnectConfigurationRetriever.GetAsync(NormalizeDiscoveryUrl(sDiscoveryUrl), New HttpDocumentRetriever(), CancellationToken.None)
    End Function

End Class
