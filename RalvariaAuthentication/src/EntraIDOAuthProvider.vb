Imports System.Net.Http
Imports System.IdentityModel.Tokens.Jwt
Imports Microsoft.IdentityModel.Protocols
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports Microsoft.IdentityModel.Tokens
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Utilities

''' <summary>
''' Microsoft Entra ID (Azure AD) OAuth2/OIDC provider implementation
''' </summary>
Public Class EntraIDOAuthProvider
    Inherits BaseOAuthProvider

    Public Sub New(config As OAuthConfigData, Optional db As Utilities.cDb = Nothing)
        MyBase.New(config, db)
    End Sub

    ''' <summary>
    ''' Extract tenant ID from the issuer URL
    ''' Entra ID issuer format: https://login.microsoftonline.com/{tenant-id}/v2.0
    ''' Or: https://sts.windows.net/{tenant-id}/
    ''' </summary>
    Private Function ExtractTenantId(issuerUrl As String, ByRef sErr As String) As String
        Try
            ' Parse the URL and extract the tenant ID (usually the GUID part)
            Dim uri As New Uri(issuerUrl)
            Dim segments = uri.Segments

            ' Find the segment that looks like a GUID (tenant ID)
            For Each segment In segments
                Dim cleanSegment = segment.Trim("/"c)
                ' A segment counts as the tenant ID when it is 36 characters and contains a
                ' hyphen, the length of a hyphenated GUID. For "/{tenant}/v2.0" the segments
                ' are "/", "{tenant}/" and "v2.0", and only the middle one is trimmed to 36
                ' characters.
                If Not String.IsNullOrEmpty(cleanSegment) AndAlso cleanSegment.Length = 36 AndAlso cleanSegment.Contains("-") Then
                    Return cleanSegment
                End If
            Next

            ' If no GUID found, return the issuer URL as it is
            sErr = $"Could not extract tenant ID from issuer URL: {issuerUrl}"
            ' On fallback the whole issuer URL is returned, so the issuer strings built from
            ' it cannot match a normal tenant issuer and the token URL does not point at a
            ' tenant.
            Return issuerUrl
        Catch ex As Exception
            sErr = $"Error extracting tenant ID: {GetExceptionText(ex, 25)}"
            Return issuerUrl
        End Try
    End Function

    ''' <summary>
    ''' Validate Entra ID access token
    ''' </summary>
    Public Overrides Async Function ValidateTokenAsync(accessToken As String) As Task(Of TokenValidationResult)
        Dim result As New TokenValidationResult()

        Try
            ' Get OIDC configuration
            Dim oidcConfig As OpenIdConnectConfiguration = Await GetOIDCConfig()
            ' Without discovery metadata there are no signing keys, so validation stops here.
            If oidcConfig Is Nothing Then
                Return New TokenValidationResult() With {
                    .IsValid = False,
                    .ErrorMessage = "Failed to retrieve Entra ID OIDC configuration"
                }
            End If

            ' Extract tenant ID from issuer (the discovery URL may name the tenant by its domain)
            Dim tenantId As String = ExtractTenantId(oidcConfig.Issuer, result.ErrorMessage)

            ' Configure validation parameters
            Dim validationParameters As New TokenValidationParameters() With {
                .ValidateIssuer = True,
                .ValidIssuers = New List(Of String) From {
                    $"{LoginBaseUrl}/{tenantId}/v2.0",
                    $"https://sts.windows.net/{tenantId}/"
                },
                .ValidateAudience = True,
                .ValidAudiences = New List(Of String) From {
                    _config.client_id,
                    "00000003-0000-0000-c000-000000000000" ' Microsoft Graph
                },
                .AudienceValidator = AddressOf ValidateAudience,
                .ValidateLifetime = True,
                .ValidateIssuerSigningKey = True,
                .IssuerSigningKeys = New List(Of SecurityKey)(oidcConfig.SigningKeys),
                .ConfigurationManager = Nothing,
                .ClockSkew = TimeSpan.FromMinutes(2)
            }

            ' Signing keys are fixed to those in the fetched discovery document, because
            ' ConfigurationManager is Nothing. Lifetime checks allow 2 minutes of clock drift
            ' on exp and nbf.
            Return ValidateTokenWithParameters(accessToken, validationParameters)
        Catch ex As Exception
            Return New TokenValidationResult() With {
                .IsValid = False,
                .ErrorMessage = $"Error validating Entra ID token: {GetExceptionText(ex, 25)}"
            }
        End Try
    End Function

    ''' <summary>
    ''' Accepts tokens issued for this application, and Microsoft Graph tokens only when they were issued to this application
    ''' </summary>
    Private Function ValidateAudience(audiences As IEnumerable(Of String), securityToken As SecurityToken, validationParameters As TokenValidationParameters) As Boolean
        ' An empty client_id rejects every token, so a Graph token can never pass by matching
        ' an empty appid or azp.
        If audiences Is Nothing OrElse String.IsNullOrEmpty(_config.client_id) Then Return False
        For Each aud In audiences
            ' Because AudienceValidator is set, this delegate decides the audience check, and
            ' ValidAudiences is not used for the decision.
            If String.Equals(aud, _config.client_id, StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(aud, "00000003-0000-0000-c000-000000000000", StringComparison.OrdinalIgnoreCase) Then
                Dim jwt = TryCast(securityToken, JwtSecurityToken)
                ' A Graph-audience token is accepted only when its appid (v1 tokens) or azp
                ' (v2 tokens) claim names this client. Graph tokens issued to other
                ' applications are rejected.
                If jwt IsNot Nothing AndAlso jwt.Claims.Any(Function(c) (c.Type = "appid" OrElse c.Type = "azp") AndAlso String.Equals(c.Value, _config.client_id, StringComparison.OrdinalIgnoreCase)) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Get all groups that the authenticated user belongs to
    ''' Uses /transitiveMemberOf endpoint with Directory.Read.All permission
    ''' </summary>
    Public Overrides Async Function GetUserGroupsAsync(userId As String, Optional accessToken As String = Nothing) As Task(Of UserGroupsResult)
        Dim result As New UserGroupsResult()

        ' The accessToken argument is always replaced. Graph is called with the application's
        ' client-credentials token, not the user's token.
        Try
            ' Acquire access token for Microsoft Graph API using client credentials
            accessToken = Await AcquireGraphAccessTokenAsync()

            If String.IsNullOrEmpty(accessToken) Then
                result.Success = False
                result.ErrorMessage = "Failed to acquire access token for Microsoft Graph API using client credentials"
                Return result
            End If

            ' Use transitiveMemberOf endpoint to get all groups including nested memberships
            Dim graphUrl = $"{GraphBaseUrl}/v1.0/users/{userId}/transitiveMemberOf"

            Dim groupsList As New List(Of ExternalGroup)
            ' Graph returns the groups a page at a time; each page but the last names the next
            ' in @odata.nextLink.
            Dim nextLink As String = graphUrl
            While Not String.IsNullOrEmpty(nextLink)
                Dim response = Await SendAuthorizedAsync(HttpMethod.Get, nextLink, $"Bearer {accessToken}")
                Dim responseContent = Await response.Content.ReadAsStringAsync()

                If Not response.IsSuccessStatusCode Then
                    result.Success = False
                    result.ErrorMessage = $"Microsoft Graph API error: {response.StatusCode} - {responseContent}"
                    Return result
                End If

                ' Success is set before parsing, but any parse or cast error below reaches the
                ' catch, which sets it back to False.
                result.Success = True

                ' Parse the response
                Dim jsonResponse = JObject.Parse(responseContent)

                ' A missing "value" yields Nothing and an empty group list. A non-array "value"
                ' throws and is reported as an error.
                Dim groups = DirectCast(jsonResponse("value"), JArray)
                If groups IsNot Nothing Then
                    For Each group In groups
                        ' The transitiveMemberOf endpoint returns groups, but also directory roles
                        ' We filter to only include actual groups
                        Dim odataType = If(group("@odata.type") IsNot Nothing, group("@odata.type").ToString(), "")
                        ' transitiveMemberOf also returns directory roles and other object types.
                        ' Items without @odata.type become "" and are skipped.
                        If odataType.Contains("#microsoft.graph.group") Then
                            groupsList.Add(New ExternalGroup() With {
                                .Id = If(group("id") IsNot Nothing, group("id").ToString(), ""),
                                .DisplayName = If(group("displayName") IsNot Nothing, group("displayName").ToString(), ""),
                                .Description = If(group("description") IsNot Nothing, group("description").ToString(), "")
                            })
                        End If
                    Next
                End If
                nextLink = If(jsonResponse("@odata.nextLink") IsNot Nothing, jsonResponse("@odata.nextLink").ToString(), Nothing)
            End While

            result.Groups = groupsList
        Catch ex As Exception
            result.Success = False
            result.ErrorMessage = $"Error retrieving user groups: {GetExceptionText(ex, 25)}"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Get all groups, with support for filtering
    ''' Uses /groups endpoint with Group.Read.All permission
    ''' </summary>
    Public Overrides Async Function GetAllGroupsAsync(Optional groupIds As List(Of String) = Nothing, Optional searchFilter As String = Nothing, Optional accessToken As String = Nothing) As Task(Of AllGroupsResult)
        Dim result As New AllGroupsResult()

        Try
            ' Acquire access token for Microsoft Graph API using client credentials
            If String.IsNullOrEmpty(accessToken) Then
                accessToken = Await AcquireGraphAccessTokenAsync()
            End If

            ' The token is either the caller's non-empty token or one acquired just above.
            ' Empty here means acquisition failed.
            If String.IsNullOrEmpty(accessToken) Then
                Return New AllGroupsResult() With {
                    .Success = False,
                    .ErrorMessage = "Failed to acquire access token for Microsoft Graph API"
                }
            End If

            ' Microsoft Graph doesn't have a direct "get multiple groups by IDs" endpoint,
            ' so we need to either:
            ' 1. Use $filter with OR conditions (limited to ~20 filters)
            ' 2. Fetch all groups and filter client-side
            ' 3. Make batched individual requests

            Dim groupsList As New List(Of ExternalGroup)

            ' If specific group IDs are provided, fetch them individually (batched)
            If groupIds IsNot Nothing AndAlso groupIds.Count > 0 Then
                ' Process in batches of 20 requests
                For batchStart As Integer = 0 To groupIds.Count - 1 Step 20
                    ' Graph's $batch accepts at most 20 requests per call. For example, 45 IDs
                    ' give batches starting at 0, 20 and 40, sized 20, 20 and 5.
                    Dim batch = groupIds.Skip(batchStart).Take(20).ToList()

                    ' Use $batch endpoint for efficiency
                    Dim batchRequests As New JArray()
                    For i As Integer = 0 To batch.Count - 1
                        ' Request ids are indexes within the batch and repeat in every batch.
                        ' Responses are read without matching ids, so output order need not
                        ' follow groupIds.
                        batchRequests.Add(New JObject(
                            New JProperty("id", i.ToString()),
                            New JProperty("method", "GET"),
                            New JProperty("url", $"/groups/{batch(i)}")
                        ))
                    Next

                    Dim batchPayload As New JObject(
                        New JProperty("requests", batchRequests)
                    )

                    Dim batchUrl = GraphBaseUrl & "/v1.0/$batch"
                    Dim batchContent As New StringContent(batchPayload.ToString(), Text.Encoding.UTF8, "application/json")

                    Dim batchResponse = Await SendAuthorizedAsync(HttpMethod.Post, batchUrl, $"Bearer {accessToken}", batchContent)
                    Dim batchResponseContent = Await batchResponse.Content.ReadAsStringAsync()

                    ' A failed batch call fails the whole lookup, as a failed page does below.
                    ' Only items with status 200 are kept, so unknown or deleted IDs simply
                    ' drop out.
                    If Not batchResponse.IsSuccessStatusCode Then
                        Return New AllGroupsResult() With {
                            .Success = False,
                            .ErrorMessage = $"Microsoft Graph API error: {batchResponse.StatusCode} - {batchResponseContent}"
                        }
                    Else
                        Dim batchJson = JObject.Parse(batchResponseContent)
                        Dim responses = DirectCast(batchJson("responses"), JArray)

                        If responses IsNot Nothing Then
                            For Each resp In responses
                                ' A missing status counts as 0 and the item is skipped.
                                Dim statusCode = If(resp("status") IsNot Nothing, CInt(resp("status")), 0)
                                If statusCode = 200 Then
                                    Dim body = resp("body")
                                    If body IsNot Nothing Then
                                        groupsList.Add(New ExternalGroup() With {
                                            .Id = If(body("id") IsNot Nothing, body("id").ToString(), ""),
                                            .DisplayName = If(body("displayName") IsNot Nothing, body("displayName").ToString(), ""),
                                            .Description = If(body("description") IsNot Nothing, body("description").ToString(), "")
                                        })
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next

                ' Requesting by ID returns here, so searchFilter is ignored whenever groupIds
                ' is non-empty.
                Return New AllGroupsResult() With {
                    .Success = True,
                    .Groups = groupsList
                }
            End If

            ' Otherwise, fetch all groups with optional filter
            Dim graphUrl = GraphBaseUrl & "/v1.0/groups"

            ' Add filter if search term is provided
            If Not String.IsNullOrEmpty(searchFilter) Then
                ' Quotes are doubled for the OData string literal before percent-encoding, so
                ' the order matters. For example, "O'Neil" becomes "O''Neil" and then
                ' "O%27%27Neil".
                Dim encodedFilter = Uri.EscapeDataString(searchFilter.Replace("'", "''"))
                graphUrl &= $"?$filter=startswith(displayName,'{encodedFilter}')"
            End If

            ' Fetch all groups (with pagination handling)
            Dim nextLink As String = graphUrl
            ' The loop follows @odata.nextLink, an absolute URL carrying the continuation,
            ' until a page has none. A failed page discards the groups already collected.
            While Not String.IsNullOrEmpty(nextLink)
                Dim response = Await SendAuthorizedAsync(HttpMethod.Get, nextLink, $"Bearer {accessToken}")
                Dim responseContent = Await response.Content.ReadAsStringAsync()

                If Not response.IsSuccessStatusCode Then
                    Return New AllGroupsResult() With {
                        .Success = False,
                        .ErrorMessage = $"Microsoft Graph API error: {response.StatusCode} - {responseContent}"
                    }
                End If

                Dim jsonResponse = JObject.Parse(responseContent)
                Dim groups = DirectCast(jsonResponse("value"), JArray)

                If groups IsNot Nothing Then
                    For Each group In groups
                        Dim groupName = If(group("displayName") IsNot Nothing, group("displayName").ToString(), "")

                        ' Apply client-side filtering if search term was provided
                        If String.IsNullOrEmpty(searchFilter) OrElse groupName.IndexOf(searchFilter, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            groupsList.Add(New ExternalGroup() With {
                                .Id = If(group("id") IsNot Nothing, group("id").ToString(), ""),
                                .DisplayName = groupName,
                                .Description = If(group("description") IsNot Nothing, group("description").ToString(), "")
                            })
                        End If
                    Next
                End If

                ' Check for next page
                nextLink = If(jsonResponse("@odata.nextLink") IsNot Nothing, jsonResponse("@odata.nextLink").ToString(), Nothing)
            End While

            Return New AllGroupsResult() With {
                .Success = True,
                .Groups = groupsList
            }
        Catch ex As Exception
            Return New AllGroupsResult() With {
                .Success = False,
                .ErrorMessage = $"Error retrieving groups: {GetExceptionText(ex, 25)}"
            }
        End Try
    End Function


    ''' <summary>
    ''' Acquire an access token for Microsoft Graph API using client credentials flow
    ''' Requires Directory.Read.All and Group.Read.All permissions
    ''' </summary>
    Private Async Function AcquireGraphAccessTokenAsync() As Task(Of String)
        Try
            ' The tenant extraction message is discarded. Any failure in this method surfaces
            ' to callers only as Nothing.
            Dim sErr As String = ""
            ' Use client credentials flow to get an application token for Microsoft Graph
            Dim tokenUrl As String = $"{LoginBaseUrl}/{ExtractTenantId(Await GetIssuerFromDiscoveryURLAsync(), sErr)}/oauth2/v2.0/token"

            Dim tokenParams As New Dictionary(Of String, String) From {
                {"grant_type", "client_credentials"},
                {"client_id", _config.client_id},
                {"client_secret", _config.client_secret},
                {"scope", "https://graph.microsoft.com/.default"}
            }

            Dim tokenContent As New FormUrlEncodedContent(tokenParams)
            Dim response As HttpResponseMessage = Await _httpClient.PostAsync(tokenUrl, tokenContent)
            Dim responseContent = Await response.Content.ReadAsStringAsync()

            ' The response body is not kept. A rejected client secret and a network error look
            ' the same to callers.
            If Not response.IsSuccessStatusCode Then
                Return Nothing
            End If

            Dim jsonResponse = JObject.Parse(responseContent)
            Return If(jsonResponse("access_token") IsNot Nothing, jsonResponse("access_token").ToString(), Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
