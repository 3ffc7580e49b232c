Imports System.IdentityModel.Tokens.Jwt
Imports Microsoft.IdentityModel.Tokens
Imports System.Security.Claims
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging

' Service for generating and validating internal JWT tokens (legacy authentication mode)
Public Class InternalJwtTokenService

    Private Const INTERNAL_ISSUER As String = "XPressEntryInternal"
    Private Const INTERNAL_AUDIENCE As String = "XPressEntryAPI"

    Private Shared _signingCertificate As X509Certificate2 = Nothing
    Private Shared _signingCredentials As SigningCredentials = Nothing
    Private Shared _validationParameters As TokenValidationParameters = Nothing
    Private Shared _initialized As Boolean = False
    Private Shared ReadOnly _initLock As New Object()

    ' Delegate for logging functionality
    Public Shared m_writeLogDelegate As Utilities.Logging.WriteLogDelegate = Nothing
    Private Shared m_db As cDb = Nothing

    ' Initialize the service with the internal signing certificate
    Public Shared Sub Initialize(certificate As X509Certificate2, wld As Utilities.Logging.WriteLogDelegate, db As cDb)
        SyncLock _initLock
            ' A second call returns here without error. Its certificate, delegate and db arguments
            ' are ignored, and the first ones stay in use.
            If _initialized Then Return

            If certificate Is Nothing Then
                Throw New ArgumentNullException(NameOf(certificate), "Signing certificate cannot be null")
            End If

            ' Signing with RsaSha256 needs the private key. Validation uses the public key of the
            ' same certificate.
            If Not certificate.HasPrivateKey Then
                Throw New InvalidOperationException("Certificate must have a private key for signing")
            End If

            m_writeLogDelegate = wld
            m_db = db

            _signingCertificate = certificate
            _signingCredentials = New SigningCredentials(New X509SecurityKey(certificate), SecurityAlgorithms.RsaSha256)

            ' Set up token validation parameters
            _validationParameters = New TokenValidationParameters() With {
                .ValidateIssuer = True,
                .ValidIssuer = INTERNAL_ISSUER,
                .ValidateAudience = True,
                .ValidAudience = INTERNAL_AUDIENCE,
                .ValidateLifetime = True,
                .ValidateIssuerSigningKey = True,
                .IssuerSigningKey = New X509SecurityKey(certificate),
                .ClockSkew = TimeSpan.FromMinutes(GetClockSkewMinutes())
            }

            ' Set only after every shared field is assigned. If anything above throws, including
            ' the settings read for clock skew, the service stays uninitialized and Initialize can
            ' be called again.
            _initialized = True
            m_writeLogDelegate?.Invoke($"Internal JWT Token Service initialized with certificate: {certificate.Subject}", LOG_TYPE.INFO, LOG_SOURCE.ENGINE_MAIN)
        End SyncLock
    End Sub

    ' Generate a signed JWT token for internal authentication
    Public Shared Function GenerateToken(loginInfo As LoggedInUserRoleData) As String
        If Not _initialized Then
            Throw New InvalidOperationException("InternalJwtTokenService must be initialized before generating tokens")
        End If

        If loginInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(loginInfo), "Login info cannot be null")
        End If

        Try
            ' One timestamp feeds NotBefore, IssuedAt, the iat claim and the expiry, so all four
            ' agree.
            Dim now = DateTime.UtcNow
            ' Read on every call, so a changed setting applies to the next token issued. With the
            ' default of 60, a token issued at 10:00 UTC expires at 11:00 UTC.
            Dim expiration = now.AddMinutes(GetAccessTokenExpirationMinutes())

            ' Build claims from login data
            Dim claims As New List(Of Claim) From {
                New Claim(JwtRegisteredClaimNames.Sub, If(loginInfo.user_id > 0, loginInfo.user_id.ToString(), "0")),
                New Claim(JwtRegisteredClaimNames.Jti, Guid.NewGuid().ToString()),
                New Claim(JwtRegisteredClaimNames.Iat, ToUnixEpochDate(now).ToString(), ClaimValueTypes.Integer64),
                New Claim("auth_type", "internal")
            }

            ' CRITICAL: Store the complete UserLoginData as a JSON claim to preserve roles and all user information
            ' This prevents data loss when the JWT is validated and reconstructed
            Dim userDataJson = JsonConvert.SerializeObject(loginInfo, New JsonSerializerSettings() With {
                .NullValueHandling = NullValueHandling.Include,
                .DateFormatHandling = DateFormatHandling.IsoDateFormat,
                .ReferenceLoopHandling = ReferenceLoopHandling.Ignore
            })
            ' The JSON copy is the one ValidateToken restores first. The per-field claims below
            ' carry the same data a second time, so each added public field grows the token twice.
            claims.Add(New Claim("user_data", userDataJson, "JSON"))

            ' Also keep individual claims for backwards compatibility and easier querying
            For Each fld In GetType(LoggedInUserRoleData).GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
                Try
                    Dim value = fld.GetValue(loginInfo)

                    If value IsNot Nothing Then
                        ' Convert value to string claim - handle all common types generically

                        Dim claimValue As String = ConvertToClaimValue(value, fld.FieldType)

                        claims.Add(New Claim(fld.Name, claimValue))
                    End If
                Catch ex As Exception
                    ' Skip fields that can't be serialized
                End Try
            Next

            ' Also add email claim if not already present (required by ClaimsBasedLoginService)
            If Not String.IsNullOrEmpty(loginInfo.username) AndAlso loginInfo.username.Contains("@") Then
                ' Added only when the username looks like an address, that is, when it contains
                ' "@".
                claims.Add(New Claim("email", loginInfo.username))
            End If

            ' Create token descriptor
            Dim tokenDescriptor As New SecurityTokenDescriptor() With {
                .Subject = New ClaimsIdentity(claims),
                .Expires = expiration,
                .NotBefore = now,
                .IssuedAt = now,
                .Issuer = INTERNAL_ISSUER,
                .Audience = INTERNAL_AUDIENCE,
                .SigningCredentials = _signingCredentials
            }

            ' Create and sign the token
            Dim tokenHandler As New JwtSecurityTokenHandler()
            Dim token = tokenHandler.CreateToken(tokenDescriptor)
            Dim tokenString = tokenHandler.WriteToken(token)

            Return tokenString
        Catch ex As Exception
            m_writeLogDelegate?.Invoke($"Error generating JWT token: {GetExceptionText(ex, 25)}", LOG_TYPE.ERR, LOG_SOURCE.ENGINE_MAIN)
            ' Rethrow after logging keeps the original exception and stack for the caller.
            Throw
        End Try
    End Function

    ' Generate a long-lived refresh token
    Public Shared Function GenerateRefreshToken(loginInfo As LoggedInUserRoleData) As String
        If Not _initialized Then
            Throw New InvalidOperationException("InternalJwtTokenService must be initialized before generating tokens")
        End If

        If loginInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(loginInfo), "Login info cannot be null")
        End If

        Try
            Dim now = DateTime.UtcNow
            Dim expiration = now.AddMinutes(GetRefreshTokenExpirationMinutes())

            ' Build minimal claims for refresh token (just identifies the user)
            Dim claims As New List(Of Claim) From {
                New Claim(JwtRegisteredClaimNames.Sub, If(loginInfo.user_id > 0, loginInfo.user_id.ToString(), "0")),
                New Claim(JwtRegisteredClaimNames.Jti, Guid.NewGuid().ToString()),
                New Claim(JwtRegisteredClaimNames.Iat, ToUnixEpochDate(now).ToString(), ClaimValueTypes.Integer64),
                New Claim("token_type", "refresh"),
                New Claim("username", If(loginInfo.username, ""))
            }

            ' Create token descriptor
            Dim tokenDescriptor As New SecurityTokenDescriptor() With {
                .Subject = New ClaimsIdentity(claims),
                .Expires = expiration,
                .NotBefore = now,
                .IssuedAt = now,
                .Issuer = INTERNAL_ISSUER,
                .Audience = INTERNAL_AUDIENCE,
                .SigningCredentials = _signingCredentials
            }

            ' Create and sign the token
            Dim tokenHandler As New JwtSecurityTokenHandler()
            Dim token = tokenHandler.CreateToken(tokenDescriptor)
            Dim tokenString = tokenHandler.WriteToken(token)

            Return tokenString
        Catch ex As Exception
            m_writeLogDelegate?.Invoke($"Error generating refresh token: {GetExceptionText(ex, 25)}", LOG_TYPE.ERR, LOG_SOURCE.ENGINE_MAIN)
            Throw
        End Try
    End Function

    ' Validate a refresh token and return the user information
    Public Shared Function ValidateRefreshToken(refreshToken As String) As TokenValidationResult
        If Not _initialized Then
            Throw New InvalidOperationException("InternalJwtTokenService must be initialized before validating tokens")
        End If

        ' The specific Catch blocks must stay ahead of the general Exception catch, because VB
        ' runs the first one that matches. A null or empty token string ends in the general catch
        ' as an invalid result, not a thrown exception.
        Try
            Dim tokenHandler As New JwtSecurityTokenHandler()
            Dim validatedPrincipal As ClaimsPrincipal = Nothing
            Dim validatedToken As SecurityToken = Nothing

            validatedPrincipal = tokenHandler.ValidateToken(refreshToken, _validationParameters, validatedToken)

            ' Verify it's a refresh token
            Dim tokenTypeClaim = validatedPrincipal.FindFirst("token_type")
            ' Access and refresh tokens share issuer, audience and signing key. Only this claim
            ' tells them apart, and GenerateToken never adds a token_type claim itself.
            If tokenTypeClaim Is Nothing OrElse tokenTypeClaim.Value <> "refresh" Then
                Return New TokenValidationResult() With {
                    .IsValid = False,
                    .ErrorMessage = "Token is not a refresh token"
                }
            End If

            ' Extract minimal claims
            Dim userId = validatedPrincipal.FindFirst(ClaimTypes.NameIdentifier)?.Value
            If String.IsNullOrEmpty(userId) Then
                userId = validatedPrincipal.FindFirst(JwtRegisteredClaimNames.Sub)?.Value
            End If
            Dim username = validatedPrincipal.FindFirst("username")?.Value

            Return New TokenValidationResult() With {
                .IsValid = True,
                .User = userId,
                .Username = username,
                .ExpiresAt = TryCast(validatedToken, JwtSecurityToken)?.ValidTo
            }
        Catch ex As SecurityTokenExpiredException
            Return New TokenValidationResult() With {
                .IsValid = False,
                .ErrorMessage = "Refresh token has expired"
            }
        Catch ex As Exception
            Return New TokenValidationResult() With {
                .IsValid = False,
                .ErrorMessage = $"Refresh token validation failed: {GetExceptionText(ex, 25)}"
            }
        End Try
    End Function

    ' Convert a value to its claim string representation (type-aware)
    Private Shared Function ConvertToClaimValue(value As Object, fieldType As Type) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        ' Handle specific types
        If fieldType Is GetType(Boolean) Then
            ' Boolean.ToString gives "True" or "False". Lower-casing matches JSON booleans, and
            ' Boolean.TryParse reads either case back.
            Return value.ToString().ToLower()
        ElseIf fieldType Is GetType(DateTime) OrElse fieldType Is GetType(Date) Then
            Dim dt = CDate(value)
            ' DateTime.MinValue becomes an empty string. ConvertFromClaimValue treats that as
            ' absent, so the field keeps its default on the way back. For example, 2024-05-01
            ' 08:30 UTC becomes "2024-05-01T08:30:00.0000000Z".
            Return If(dt > DateTime.MinValue, dt.ToString("o"), String.Empty) ' ISO 8601 format
        ElseIf fieldType Is GetType(Integer) Then
            Return value.ToString()
        ElseIf fieldType Is GetType(String) Then
            Return value.ToString()
        Else
            ' For other types, use the default string representation
            Return value.ToString()
        End If
    End Function

    ' Validate and decode an internal JWT token
    Public Shared Function ValidateToken(jwtToken As String) As TokenValidationResult
        If Not _initialized Then
            Throw New InvalidOperationException("InternalJwtTokenService must be initialized before validating tokens")
        End If

        Try
            Dim tokenHandler As New JwtSecurityTokenHandler()
            Dim validatedPrincipal As ClaimsPrincipal = Nothing
            Dim validatedToken As SecurityToken = Nothing

            validatedPrincipal = tokenHandler.ValidateToken(jwtToken, _validationParameters, validatedToken)

            ' A refresh token has the same issuer, audience and key; its token_type claim keeps it
            ' from standing in for an access token.
            If validatedPrincipal.FindFirst("token_type")?.Value = "refresh" Then
                Return New TokenValidationResult() With {
                    .IsValid = False,
                    .ErrorMessage = "Token is a refresh token"
                }
            End If

            ' Extract claims
            Dim claimsDict As New Dictionary(Of String, String)

            For Each claim In validatedPrincipal.Claims
                ' When several claims share a type, the first one wins and later ones are dropped
                ' from the dictionary.
                If Not claimsDict.ContainsKey(claim.Type) Then
                    claimsDict.Add(claim.Type, claim.Value)
                End If
            Next

            ' Get expiration from validated token
            Dim expiresAt As DateTime? = TryCast(validatedToken, JwtSecurityToken)?.ValidTo
            ' Extract user_data claim which contains the serialized UserLoginData
            ' CRITICAL: Restore ALL data including roles to prevent data loss
            Dim loginInfo As LoggedInUserRoleData = Nothing
            Dim userDataJson = validatedPrincipal.FindFirst("user_data")?.Value

            If Not String.IsNullOrEmpty(userDataJson) Then
                Try
                    loginInfo = JsonConvert.DeserializeObject(Of LoggedInUserRoleData)(userDataJson)
                Catch jsonEx As Exception
                    ' If deserialization fails, fall back to individual claims
                    ' This provides backwards compatibility with older JWTs
                    If m_writeLogDelegate IsNot Nothing Then
                        m_writeLogDelegate.Invoke($"Warning: Could not deserialize user_data JSON claim: {GetExceptionText(jsonEx, 25)}", LOG_TYPE.INFO, LOG_SOURCE.ENGINE_MAIN)
                    End If
                    loginInfo = Nothing
                End Try
            End If

            ' Fallback: If user_data claim missing or failed to deserialize, try to build from individual claims
            ' This lossy reconstruction is a last resort for backwards compatibility
            If loginInfo Is Nothing Then
                loginInfo = New LoggedInUserRoleData()

                For Each fld In GetType(LoggedInUserRoleData).GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
                    Try
                        Dim claimValue = validatedPrincipal.FindFirst(fld.Name)?.Value
                        If Not String.IsNullOrEmpty(claimValue) Then
                            Dim typedValue = ConvertFromClaimValue(claimValue, fld.FieldType)

                            If typedValue IsNot Nothing Then
                                fld.SetValue(loginInfo, typedValue)
                            End If
                        End If
                    Catch ex As Exception
                        ' Skip fields that cannot be set
                        If m_writeLogDelegate IsNot Nothing Then
                            m_writeLogDelegate.Invoke($"Warning: Could not restore field '{fld.Name}' from claim: {GetExceptionText(ex, 25)}", LOG_TYPE.INFO, LOG_SOURCE.ENGINE_MAIN)
                        End If
                    End Try
                Next
            End If

            Dim userId = validatedPrincipal.FindFirst(ClaimTypes.NameIdentifier)?.Value
            If String.IsNullOrEmpty(userId) Then
                userId = validatedPrincipal.FindFirst(JwtRegisteredClaimNames.Sub)?.Value
            End If
            ' Nothing when the token has no "username" claim. This is independent of
            ' LoggedInUserRoleData restored above.
            Dim username = validatedPrincipal.FindFirst("username")?.Value

            Return New TokenValidationResult() With {
                .IsValid = True,
                .Claims = claimsDict,
                .User = userId,
                .Username = username,
                .ExpiresAt = expiresAt,
                .LoginInfo = loginInfo
            }
        Catch ex As SecurityTokenExpiredException
            Return New TokenValidationResult() With {
                .IsValid = False,
                .ErrorMessage = "Token has expired"
            }
        Catch ex As SecurityTokenInvalidSignatureException
            Return New TokenValidationResult() With {
                .IsValid = False,
                .ErrorMessage = "Invalid token signature"
            }
        Catch ex As Exception
            Return New TokenValidationResult() With {
                .IsValid = False,
                .ErrorMessage = $"Token validation failed: {GetExceptionText(ex, 25)}"
            }
        End Try
    End Function

    ' Convert a claim string value back to its proper type
    Private Shared Function ConvertFromClaimValue(claimValue As String, targetType As Type) As Object
        If String.IsNullOrEmpty(claimValue) Then
            Return Nothing
        End If

        Try
            ' Handle specific types
            If targetType Is GetType(Boolean) Then
                Dim boolValue As Boolean = False
                If Boolean.TryParse(claimValue, boolValue) Then
                    Return boolValue
                End If
            ElseIf targetType Is GetType(DateTime) OrElse targetType Is GetType(Date) Then
                Dim dt As DateTime
                If DateTime.TryParse(claimValue, dt) Then
                    Return dt
                End If
            ElseIf targetType Is GetType(Integer) Then
                Dim intValue As Integer = 0
                If Integer.TryParse(claimValue, intValue) Then
                    Return intValue
                End If
            ElseIf targetType Is GetType(String) Then
                Return claimValue
            Else
                ' For other types, try a direct type conversion
                Return Convert.ChangeType(claimValue, targetType)
            End If
        Catch ex As Exception
            ' If conversion fails, return Nothing
            Return Nothing
        End Try

        ' Reached when a Boolean, DateTime or Integer parse fails, so the caller leaves the field
        ' unset.
        Return Nothing
    End Function

    ' Get the token expiration time in seconds (from settings for access token)
    Public Shared Function GetAccessTokenExpirationSeconds() As Integer
        ' Minutes times 60. The default of 60 minutes gives 3600 seconds.
        Return GetAccessTokenExpirationMinutes() * 60
    End Function

    ' Get the refresh token expiration time in seconds (from settings)
    Public Shared Function GetRefreshTokenExpirationSeconds() As Integer
        ' The default of 1440 minutes gives 86400 seconds.
        Return GetRefreshTokenExpirationMinutes() * 60
    End Function

    ' Get the access token expiration time in minutes from settings (private)
    Private Shared Function GetAccessTokenExpirationMinutes() As Integer
        Return NullToInteger(cSettingsHelper.GetOrInsertSetting(m_db, "access_token_expiration_minutes", CStr(60), "", Nothing, Nothing), 60)
    End Function

    ' Get the refresh token expiration time in minutes from settings (private)
    Private Shared Function GetRefreshTokenExpirationMinutes() As Integer
        Return NullToInteger(cSettingsHelper.GetOrInsertSetting(m_db, "refresh_token_expiration_minutes", CStr(1440), "", Nothing, Nothing), 1440) ' 24 hours = 1440 minutes
    End Function

    ' Get the clock skew allowance from settings
    Private Shared Function GetClockSkewMinutes() As Integer
        ' Read only once, inside Initialize, when the validation parameters are built. A changed
        ' clock_skew_minutes setting has no effect until the process starts again.
        Return NullToInteger(cSettingsHelper.GetOrInsertSetting(m_db, "clock_skew_minutes", CStr(5), "", Nothing, Nothing), 5)
    End Function

    ' Convert DateTime to Unix epoch seconds
    Private Shared Function ToUnixEpochDate(dateTime As DateTime) As Long
        ' Seconds since 1970-01-01 UTC. For example, 1970-01-01 00:01:40 UTC gives 100. A value of
        ' Unspecified kind is treated as local time by ToUniversalTime, and CLng rounds fractional
        ' seconds.
        Return CLng((dateTime.ToUniversalTime() - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
    End Function

    ' Check if the service is initialized
    Public Shared ReadOnly Property IsInitialized As Boolean
        Get
            Return _initialized
        End Get
    End Property

End Class
