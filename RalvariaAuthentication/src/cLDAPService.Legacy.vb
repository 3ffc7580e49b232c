' Checks a user's Active Directory login and role membership. It reads the first row of the shared
' AD configuration cache, loading it if empty, and binds with the service account to find the user
' by user principal name. It then binds again as the user to check the password. On success it
' fills the user's attributes and groups. It returns True only when the config finds the
' configured role group among those groups. Caught failures return False; only non-credential
' exceptions are logged.
Imports System.Data.Common
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Authentication
Imports Ralvaria.Encryption
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Public Class cLDAPService

    Shared Function Authenticate(sUserName As String, sPassword As String, ByRef sErr As String,
                                 ByRef user As LDAPUser, ByRef config As LDAPConfigData) As Boolean

        Try
            sUserName = sUserName.Trim
            sPassword = sPassword.Trim
            ' The shared cache is reloaded only when it is missing or has no rows; if loading
            ' still leaves no rows, the result is False with sErr untouched.
            If gdtADCache Is Nothing OrElse gdtADCache.Rows.Count = 0 Then LoadAdSearchByConfig()
            Dim dt As DataTable = gdtADCache
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                Return False
            End If

            Dim sDomain As String = dt.Rows(0)("domain").ToString
            Dim sBindUser As String = dt.Rows(0)("bindusername").ToString
            If dt.Rows(0)("username").ToString.ToLower().Contains("@") _
            Then sBindUser &= "@" & sDomain.ToLower
            Dim sBindPass As String = Cryptography.Decrypt(dt.Rows(0)("bindpassword").ToString)
            Using dir As New DirectoryEntry("LDAP://" & sDomain, sBindUser, sBindPass, AuthenticationTypes.Secure)
            Using Searcher As DirectorySearcher = New DirectorySearcher(dir)
            Searcher.Filter = "(userprincipalname=" & EscapeLdapFilterValue(sUserName) & ")"
            Searcher.PropertiesToLoad.Add("userprincipalname")
            Searcher.PropertiesToLoad.Add("givenName")
            Searcher.PropertiesToLoad.Add("objectGUID")
            Searcher.PropertiesToLoad.Add("mail")
            Searcher.PropertiesToLoad.Add("sn")
            Searcher.PropertiesToLoad.Add("memberof")
            Dim srchrslt As SearchResult = Searcher.FindOne
            If srchrslt Is Nothing Then
                sErr = "The user could not be found."
                ' Nothing in a Boolean function returns False, so an unknown user fails with this
                ' message in sErr.
                Return Nothing
            End If

            ' The empty-password check comes after the lookup, so an unknown user reports "could
            ' not be found" even without a password.
            If String.IsNullOrEmpty(sPassword) Then Return False
            Using userDir As New DirectoryEntry("LDAP://" & sDomain, sUserName, sPassword, AuthenticationTypes.Secure)
                ' DirectoryEntry binds lazily; reading NativeObject forces the bind, so wrong
                ' credentials throw here and land in the catch blocks.
                Dim oBound As Object = userDir.NativeObject
            End Using

            config = New LDAPConfigData(dt.Rows(0))
            Dim roleId As Integer
            ' If role_id is not a number, TryParse leaves roleId at 0.
            Int32.TryParse(dt.Rows(0)("role_id").ToString, roleId)

            user = New LDAPUser() With {.email = GetFirstValue(srchrslt, "mail"),
                     .guid = GetFirstValue(srchrslt, "objectGUID"),
                     .Firstname = GetFirstValue(srchrslt, "givenName"),
                     .LastName = GetFirstValue(srchrslt, "sn"),
                     .user_principal_name = GetFirstValue(srchrslt, "userprincipalname")}
            user.GroupList = GetGroupsForUser(user, config, sErr)
            ' GetGroupsForUser reports failure through sErr, and an empty group list fails too,
            ' since no role group could match.
            If Not String.IsNullOrEmpty(sErr) OrElse user.GroupList.Count = 0 Then
                Return False
            End If

            If config.HasRoleGroup(user, roleId) = True Then
                Return True
            End If
            End Using
            End Using
        Catch LdapEx As InvalidCredentialException
            Return False
        Catch ex As Exception
            LogMessage("An error occurred while " &
                       "attemting to fetch LDAP Info" &
                       GetExceptionText(ex))
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Each filter special character becomes a backslash and two hex digits, e.g. "a*b" becomes
    ''' "a\2ab", so a user name cannot add wildcards or clauses.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(sValue As String) As String
        Dim sb As New Text.StringBuilder()
        For Each ch As Char In sValue
            Select Case ch
                Case "\"c : sb.Append("\5c")
                Case "*"c : sb.Append("\2a")
                Case "("c : sb.Append("\28")
                Case ")"c : sb.Append("\29")
                Case ChrW(0) : sb.Append("\00")
                Case Else : sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the first value of a possibly multi-valued attribute, or Nothing when the result
    ''' lacks it.
    ''' </summary>
    Private Shared Function GetFirstValue(r As SearchResult, sName As String) As Object
        If r.Properties.Contains(sName) AndAlso r.Properties(sName).Count > 0 Then
            Return r.Properties(sName)(0)
        End If
        Return Nothing
    End Function
End Class
