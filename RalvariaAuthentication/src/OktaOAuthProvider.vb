Imports System.Net.Http
Imports Microsoft.IdentityModel.Protocols
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports Microsoft.IdentityModel.Tokens
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Utilities

''' <summary>
''' Okta OAuth 2.0 provider implementation
''' Uses standard Okta OIDC endpoints discovered dynamically
''' </summary>
Public Class OktaOAuthProvider
    Inherits BaseOAuthProvider

    Public Sub New(config As OAuthConfigData, Optional db As Ralvaria.Utilities.cDb = Nothing)
        MyBase.New(config, db)
    End Sub

    ''' <summary>
    ''' Okta does not send the client_secret with the token exchange
    ''' </summary>
    Protected Overrides Property IncludeClientSecretForTokens As Boolean = False

    ''' <summary>
    ''' Extracts the domain from an Okta authorization URL
    ''' </summary>
    ''' <param name="authorityUrl">The Okta authorization URL (e.g., https://dev-123456.okta.com/oauth2/default)</param>
    ''' <returns>The Okta domain (e.g., dev-123456.okta.com)</returns>
    Private Function ExtractOktaDomain(authorityUrl As String) As String
        Try
            Dim uri As New Uri(authorityUrl)
            Return uri.Authority
        Catch ex As Exception
            Return authorityUrl
        End Try
    End Function

    ''' <summary>
    ''' Parses the Link header from Okta API responses to extract the next page URL
    ''' </summary>
    ''' <param name="linkHeader">The Link header value from the HTTP response</param>
    ''' <param name="rel">The relation type to look for (e.g., "next", "last")</param>
    ''' <returns>The URL for the specified relation, or Nothing if not found</returns>
    Private Function ParseLinkHeader(linkHeader As String, rel As String) As String
        Try
            ' Okta Link header format: <https://example.com/api/v1/groups?after=xxx>; rel="next", <https://example.com/api/v1/groups>; rel="last"
            Dim links() As String = linkHeader.Split(","c)

            For Each link In links
                If link.Contains($"rel=""{rel}""") Then
                    Dim startIdx As Integer = link.IndexOf("<"c) + 1
                    Dim endIdx As Integer = link.IndexOf(">"c)

                    If startIdx > 0 AndAlso endIdx > startIdx Then
                        Return link.Substring(startIdx, endIdx - startIdx)
                    End If
                End If
            Next

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Validates an Okta access token
    ''' </summary>
    Public Overrides Async Function ValidateTokenAsync(accessToken As String) As Task(Of TokenValidationResult)
        Try
            ' Get OIDC configuration which contains Okta's validation keys
            Dim config = Await GetOIDCConfig()
            If config Is Nothing Then
                Return New TokenValidationResult() With {.IsValid = False, .ErrorMessage = "Failed to retrieve Okta OIDC configuration"}
            End If

            Dim validationParameters = New TokenValidationParameters() With {
                .ValidateIssuer = True,
                .ValidIssuer = Await GetIssuerFromDiscoveryURLAsync(),
                .ValidateAudience = True,
                .AudienceValidator = AddressOf ValidateAudience,
                .ValidateLifetime = True,
                .ValidateIssuerSigningKey = True,
                .IssuerSigningKeys = config.SigningKeys,
                .ClockSkew = TimeSpan.FromMinutes(2)
            }

            Return ValidateTokenWithParameters(accessToken, validationParameters)
        Catch ex As Exception
            Return New TokenValidationResult() With {.IsValid = False, .ErrorMessage = "Error validating Okta token: " & GetExceptionText(ex, 25)}
        End Try
    End Function

    ''' <summary>
    ''' Accepts this client's ID tokens, and access tokens for the default API only when their cid
    ''' claim names this client, so a token issued to another application does not validate here.
    ''' </summary>
    Private Function ValidateAudience(audiences As IEnumerable(Of String), securityToken As SecurityToken, validationParameters As TokenValidationParameters) As Boolean
        If audiences Is Nothing OrElse String.IsNullOrEmpty(_config.client_id) Then Return False
        If audiences.Contains(_config.client_id) Then Return True
        Dim jwt = TryCast(securityToken, System.IdentityModel.Tokens.Jwt.JwtSecurityToken)
        Return audiences.Contains("api://default") AndAlso jwt IsNot Nothing AndAlso jwt.Claims.Any(Function(c) c.Type = "cid" AndAlso c.Value = _config.client_id)
    End Function

    ''' <summary>
    ''' Gets the groups for a user from Okta
    ''' Uses Okta's REST API with SSWS authentication to query user's groups
    ''' </summary>
    Public Overrides Async Function GetUserGroupsAsync(userId As String, Optional accessToken As String = Nothing) As Task(Of UserGroupsResult)
        Dim result As New UserGroupsResult()

        Try
            ' Okta requires an API token (SSWS - Sign-in Session Web Service token)
            ' Get it from the client_secret field (soft coded in configuration)
            Dim oktaApiToken As String = _config.client_secret

            If String.IsNullOrEmpty(oktaApiToken) Then
                result.Success = False
                result.ErrorMessage = "API token not configured for Okta provider"
                Return result
            End If

            Dim oktaDomain As String = ExtractOktaDomain(_config.discovery_url)
            Dim apiUrl As String = $"https://{oktaDomain}/api/v1/users/{userId}/groups"

            Dim response = Await SendAuthorizedAsync(HttpMethod.Get, apiUrl, "SSWS " & oktaApiToken)
            Dim responseContent As String = Await response.Content.ReadAsStringAsync()

            If Not response.IsSuccessStatusCode Then
                result.Success = False
                result.ErrorMessage = $"Okta API error: {response.StatusCode} - {responseContent}"
                Return result
            End If

            ' Parse Okta response format
            Dim groupsArray As JArray = JArray.Parse(responseContent)
            Dim groups As New List(Of ExternalGroup)

            If groupsArray IsNot Nothing Then
                For Each group As JToken In groupsArray
                    groups.Add(New ExternalGroup() With {
                        .Id = If(group("id") IsNot Nothing, group("id").ToString(), ""),
                        .DisplayName = If(group("profile")?("name") IsNot Nothing, group("profile")("name").ToString(), ""),
                        .Description = If(group("profile")?("description") IsNot Nothing, group("profile")("description").ToString(), "")
                    })
                Next
            End If

            result.Success = True
            result.Groups = groups

        Catch ex As Exception
            result.Success = False
            result.ErrorMessage = $"Error retrieving user groups: {GetExceptionText(ex, 25)}"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Retrieves all groups in the organization from Okta
    ''' Uses the Okta API /groups endpoint (requires API token via soft-coded client_secret)
    ''' </summary>
    Public Overrides Async Function GetAllGroupsAsync(Optional groupIds As List(Of String) = Nothing, Optional searchFilter As String = Nothing, Optional accessToken As String = Nothing) As Task(Of AllGroupsResult)
        Try
            ' Okta requires an API token (SSWS - Sign-in Session Web Service token)
            ' Get it from the client_secret field (soft coded in configuration)
            Dim oktaApiToken As String = _config.client_secret

            If String.IsNullOrEmpty(oktaApiToken) Then
                Return New AllGroupsResult() With {.Success = False, .ErrorMessage = "API token not configured for Okta provider"}
            End If

            Dim oktaDomain As String = ExtractOktaDomain(_config.discovery_url)
            Dim allGroups As New List(Of ExternalGroup)

            ' Build URL with optional search filter
            Dim apiUrl As String

            ' If specific group IDs requested, fetch only those
            If groupIds IsNot Nothing AndAlso groupIds.Count > 0 Then
                For Each groupId In groupIds
                    Try
                        Dim groupUrl As String = $"https://{oktaDomain}/api/v1/groups/{groupId}"
                        Dim groupResponse = Await SendAuthorizedAsync(HttpMethod.Get, groupUrl, "SSWS " & oktaApiToken)
                        Dim groupContent As String = Await groupResponse.Content.ReadAsStringAsync()

                        If groupResponse.IsSuccessStatusCode Then
                            Dim group As JObject = JObject.Parse(groupContent)

                            allGroups.Add(New ExternalGroup() With {
                                .Id = group("id")?.ToString(),
                                .DisplayName = group("profile")?("name")?.ToString(),
                                .Description = group("profile")?("description")?.ToString()
                            })
                        End If
                    Catch ex As Exception
                        ' Skip groups that error or don't exist
                    End Try
                Next

                ' Return only requested groups
                Return New AllGroupsResult() With {.Success = True, .Groups = allGroups}
            End If

            ' Fetch all groups in organization
            apiUrl = $"https://{oktaDomain}/api/v1/groups"

            If Not String.IsNullOrEmpty(searchFilter) Then
                ' Okta uses Search API endpoint with q parameter for filtering
                apiUrl &= $"?q={Uri.EscapeDataString(searchFilter)}"
            End If

            Do While Not String.IsNullOrEmpty(apiUrl)
                Dim response = Await SendAuthorizedAsync(HttpMethod.Get, apiUrl, "SSWS " & oktaApiToken)
                Dim responseContent As String = Await response.Content.ReadAsStringAsync()

                If Not response.IsSuccessStatusCode Then
                    Return New AllGroupsResult() With {.Success = False, .ErrorMessage = $"Okta API error: {response.StatusCode} - {responseContent}"}
                End If

                ' Parse Okta response format
                Dim groupsResponse As JArray = JArray.Parse(responseContent)

                If groupsResponse IsNot Nothing Then
                    For Each group As JToken In groupsResponse
                        ' Okta returns groups directly as objects, not wrapped in "value"
                        Dim groupName As String = If(group("profile")?("name") IsNot Nothing, group("profile")("name").ToString(), "")

                        ' If search filter provided, do client-side filtering as well
                        If String.IsNullOrEmpty(searchFilter) OrElse groupName.IndexOf(searchFilter, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            allGroups.Add(New ExternalGroup() With {
                                .Id = If(group("id") IsNot Nothing, group("id").ToString(), ""),
                                .DisplayName = groupName,
                                .Description = If(group("profile")?("description") IsNot Nothing, group("profile")("description").ToString(), "")
                            })
                        End If
                    Next
                End If

                ' Check for pagination using Link header (Okta-specific)
                ' Okta uses RFC 5988 Link header with rel="next" for pagination
                apiUrl = Nothing
                If response.Headers.Contains("Link") Then
                    Dim linkHeader As String = String.Join(",", response.Headers.GetValues("Link"))
                    If Not String.IsNullOrEmpty(linkHeader) Then
                        apiUrl = ParseLinkHeader(linkHeader, "next")
                    End If
                End If
            Loop

            Return New AllGroupsResult() With {.Success = True, .Groups = allGroups}

        Catch ex As Exception
            Return New AllGroupsResult() With {.Success = False, .ErrorMessage = "Error retrieving groups: " & GetExceptionText(ex, 25)}
        End Try
    End Function

End Class
