Imports System.DirectoryServices
Imports System.Security.Authentication
Imports System.Text
Imports System.Web
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

''' <summary>
''' Every database call in this class goes through the shared m_db, so SetDB must run before
''' Authenticate, BuildLoginInfo or Sync.
''' </summary>
Public Class cLDAPService

    ''' <summary>
    ''' This is the admin level from GetRolePrivilegeLevel. GetHighestPrivilegeRoleId stops scanning
    ''' as soon as a role reaches it.
    ''' </summary>
    Private Const MAX_PRIVILEGE As Integer = 3
    Private Shared m_db As cDb

    Public Shared Sub SetDB(db As cDb)
        m_db = db
    End Sub

    Public Shared Function Connect(config As LDAPConfigData) As Boolean

        Dim entry As DirectoryEntry = cLDAPService.GetDirectory(config)

        Dim sErr As String = ""
        Return cLDAPService.ValidateConnection(entry, sErr)

    End Function

    ''' <summary>
    ''' DirectoryEntry does not contact the server until a property such as NativeObject is read.
    ''' Reading it is what proves the bind works.
    ''' </summary>
    Private Shared Function ValidateConnection(entry As DirectoryEntry, Optional ByRef sErr As String = "") As Boolean

        Dim bResult As Boolean = True

        Try
            ' The Using disposes the entry the caller passed in, so that entry cannot be reused
            ' after this call.
            Using (entry)
                Dim obj As Object = entry.NativeObject
            End Using
        Catch ex As Exception
            bResult = False
            sErr = "Exception in LDAP Connect: " & GetExceptionText(ex, 25)
            AddToDatabaseLog(sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVER)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Credentials are chosen in this order: explicit username and password, then the config's
    ''' service account, then none. A username with an empty password is treated as no credentials.
    ''' </summary>
    Public Shared Function GetDirectory(config As LDAPConfigData, Optional username As String = "", Optional password As String = "") As DirectoryEntry

        Dim ldapPath As String = cLDAPService.BuildLdapPath(config)
        Dim entry As DirectoryEntry
        If (Not String.IsNullOrEmpty(username) AndAlso Not String.IsNullOrEmpty(password)) Then
            entry = New DirectoryEntry(ldapPath, username, password)
        ElseIf (Not String.IsNullOrEmpty(config.username) AndAlso Not String.IsNullOrEmpty(config.password)) Then
            entry = New DirectoryEntry(ldapPath, config.username, config.password)
        Else
            entry = New DirectoryEntry(ldapPath)
        End If
        If (config.use_tls Or config.use_ssl) Then
            entry.AuthenticationType = entry.AuthenticationType Or AuthenticationTypes.SecureSocketsLayer
        End If

        Return entry

    End Function

    ''' <summary>
    ''' Servers are tried in list order. The first one where the user is found is the only one used,
    ''' so a wrong password there is not retried on later servers. Success needs a bind, a mapped
    ''' role with a positive id, and an active account.
    ''' </summary>
    Public Shared Function Authenticate(sUsername As String, sPassword As String, ByRef sErr As String, ByRef user As LDAPUser, ByRef config As LDAPConfigData) As Boolean

        Dim bResult As Boolean = False
        Dim drcLDAPConfigs As List(Of LDAPConfigData) = LoadLDAPConfigs(sErr)

        If (drcLDAPConfigs Is Nothing) Then
            Return False
        End If

        ' Try each configured LDAP server
        For Each cfg As LDAPConfigData In drcLDAPConfigs
            ' This lookup runs with the service credentials and does not check sPassword. The
            ' password is only carried on the LDAPUser for the bind in AuthenticateUser.
            user = FindLdapUser(cfg, sUsername, sPassword)
            If (Not user Is Nothing) Then
                config = cfg
                Exit For
            End If
        Next

        If (Not user Is Nothing) Then
            bResult = AuthenticateUser(config, user, sErr)
        Else
            ' This does not run when LoadLDAPConfigs failed, since that returns Nothing.
            sErr = "No LDAP user found with username: " & sUsername
            bResult = False
        End If

        ' An inactive account fails even when the bind and role mapping succeed.
        Return If(bResult AndAlso user.IsActive(), bResult, False)

    End Function

    Private Shared Function AuthenticateUser(config As LDAPConfigData, user As LDAPUser, ByRef sErr As String) As Boolean

        Dim bResult As Boolean = True

        Try

            If (String.IsNullOrEmpty(user.Password)) Then
                sErr = "Failed to bind to LDAP with provided credentials."
                Return False
            End If

            Dim dirEntry As DirectoryEntry
            ' The password check is this bind as the user's sAMAccountName.
            dirEntry = cLDAPService.GetDirectory(config, user.SamAccountName, user.Password)

            Dim sConnectErr As String = ""
            bResult = cLDAPService.ValidateConnection(dirEntry, sConnectErr)
            If (Not bResult) Then
                sErr = "Failed to bind to LDAP with provided credentials."
                Return False
            End If

            ' 1. Get the list of user's group DNs from the user object (normalized)
            Dim roleIds As List(Of Integer) = GetRolesFromUserGroups(config, user)

            ' 2. Search the roles table for any role that matches the user's group_dns
            Dim highestPrivilegeRoleId As Integer
            ' An empty list must be caught here because "IN ()" is not valid SQL.
            If (roleIds.Count() = 0) Then
                highestPrivilegeRoleId = -1
            Else
                Dim sSQL As String = "SELECT * FROM roles WHERE id IN (" & String.Join(",", roleIds) & ")"
                highestPrivilegeRoleId = cLDAPService.GetHighestPrivilegeRoleId(m_db.GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr))
            End If

            ' Both -1 results fail here: no mapped role, or no rows from the roles query.
            bResult = highestPrivilegeRoleId > 0

        Catch ex As Exception
            sErr = "Exception authenticating user: " & GetExceptionText(ex, 25)
            bResult = False
        End Try

        Return bResult

    End Function

    Private Shared Function BuildLdapPath(config As LDAPConfigData) As String

        Dim ldapPath As String = ""

        If (config.use_tls Or config.use_ssl) Then
            ldapPath = "LDAP://" & config.host & ":" & config.port & "/" & config.base_dn
        Else
            ldapPath = "LDAP://" & config.host & ":" & config.port & "/" & config.base_dn
        End If

        Return ldapPath

    End Function

    ''' <summary>
    ''' Returns Nothing when no enabled, undeleted config exists. On an exception it returns
    ''' Nothing, with sErr set.
    ''' </summary>
    Private Shared Function LoadLDAPConfigs(ByRef sErr As String) As List(Of LDAPConfigData)

        Dim lstResults As New List(Of LDAPConfigData)

        Try
            Dim drcConfigs As DataRowCollection = m_db.GetDataRowsBySQL("SELECT * FROM ldap_configs WHERE enabled = 1 AND deleted_at is null", Nothing, Nothing, sErr)
            If ((drcConfigs Is Nothing) OrElse (drcConfigs.Count = 0)) Then
                sErr = "No LDAP Configs found."
                Return Nothing
            End If

            ' Process each config row
            For Each drConfig As DataRow In drcConfigs
                Dim ldapConfig As New LDAPConfigData(drConfig)
                If (Not ldapConfig Is Nothing) Then lstResults.Add(ldapConfig)
            Next
        Catch ex As Exception
            sErr = "Exception loading LDAP Configs: " & GetExceptionText(ex, 25)
            Return Nothing
        End Try

        Return lstResults

    End Function

    ''' <summary>
    ''' Walks memberOf upward. The caller owns both collections, and this method adds to them.
    ''' processedGroups stops cycles and repeat visits when two paths lead to the same group.
    ''' </summary>
    Public Shared Sub GetNestedGroupsRecursive(config As LDAPConfigData, groupDN As String, allGroups As List(Of LDAPGroup), processedGroups As HashSet(Of String))

        ' Check if we've already processed this group to avoid infinite loops
        If processedGroups.Contains(groupDN) Then
            Exit Sub
        End If

        ' Mark this group as processed
        processedGroups.Add(groupDN)

        ' Get the group object
        Dim sTemp As String = ""
        ' The DN is already marked as processed, so a group that is missing or fails to load is
        ' skipped and never retried. The error text is discarded.
        Dim currentGroup As LDAPGroup = cLDAPService.GetGroupByDN(config, groupDN, sTemp)
        If currentGroup Is Nothing Then
            Exit Sub
        End If

        ' Add this group to our collection
        allGroups.Add(currentGroup)

        ' If this group has parent groups, recursively process them
        If currentGroup.MemberOf.Count() > 0 Then
            For Each parentGroupDN As String In currentGroup.MemberOf
                cLDAPService.GetNestedGroupsRecursive(config, parentGroupDN, allGroups, processedGroups)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the privilege level for a given RoleData object.
    ''' </summary>
    Private Shared Function GetRolePrivilegeLevel(rd As RoleData) As Integer
        Dim nReturn As Integer = 0
        ' Admin is checked first, so an is_admin role counts as 3 whatever its other flags are. A
        ' role with no flags counts as 0.
        If rd.is_admin Then
            nReturn = cLDAPService.MAX_PRIVILEGE ' Admin - highest privilege
        ElseIf rd.can_edit_records Then
            nReturn = 2 ' Edit records - high privilege
        ElseIf rd.can_view_records Then
            nReturn = 1 ' View records - low privilege
        End If
        Return nReturn
    End Function

    ''' <summary>
    ''' Returns the role id with the highest privilege from the given list of role IDs,
    ''' where privilege is determined by:
    '''     can_view_records < can_edit_records < is_admin
    ''' </summary>
    Private Shared Function GetHighestPrivilegeRoleId(drcRoles As DataRowCollection) As Integer

        ' Validate inputs
        If drcRoles Is Nothing OrElse drcRoles.Count = 0 Then
            ' An empty or missing row set gives -1, the same value callers use for "no mapped
            ' role".
            Return -1
        End If

        ' Track the best privilege we've seen so far
        Dim bestRoleId As Integer = -1
        Dim bestPrivilegeLevel As Integer = -1

        ' A strict greater-than means the first row at a given level wins ties. A level-0 role
        ' still beats the starting -1, so its id is returned.
        For Each drRole As DataRow In drcRoles
            Dim rd As New RoleData(drRole)
            Dim currLevel As Integer = GetRolePrivilegeLevel(rd)

            ' If is_admin is set, return immediately
            If currLevel = cLDAPService.MAX_PRIVILEGE Then
                Return rd.id
            End If

            ' Otherwise, update bestRoleId if this is a higher privilege
            If (currLevel > bestPrivilegeLevel) Then
                bestPrivilegeLevel = currLevel
                bestRoleId = rd.id
            End If
        Next

        Return bestRoleId

    End Function

    ''' <summary>
    ''' Builds a new UserData object from the LDAPUser, only if id is not positive.
    ''' </summary>
    Public Shared Function BuildUserInfo(user As LDAPUser, id As Integer, ByRef sErr As String) As UserData
        ' A positive id means the user already exists. In that case the result is Nothing and
        ' nothing is built.
        If (id > 0) Then
            BuildUserInfo = Nothing
        Else
            Dim oUser As New UserData
            oUser.last_name = user.LastName
            oUser.first_name = user.FirstName
            BuildUserInfo = oUser
        End If

    End Function

    ''' <summary>
    ''' Extracts all role IDs from the user's group memberships
    ''' by querying them against the roles table's group_dns array.
    ''' </summary>
    Private Shared Function GetRolesFromUserGroups(config As LDAPConfigData, user As LDAPUser) As List(Of Integer)
        ' Each role id appears at most once, even when several groups map to it. The result is
        ' empty when there are no mappings or no user.
        Dim lstResults As New List(Of Integer)

        ' Obtain the mapping from the config
        Dim roleGroupMappings As Dictionary(Of String, Integer) = config.GetGroupMappings()
        If roleGroupMappings Is Nothing OrElse roleGroupMappings.Count = 0 Then
            Return lstResults
        End If

        If user Is Nothing Then
            Return lstResults
        End If

        ' Single pass: Cover both direct and nested groups
        For Each group As LDAPGroup In user.AllGroups
            If (Not String.IsNullOrEmpty(group.GUID.ToString())) Then
                ' Keys are matched against the text of Guid.ToString(), so mapping keys must be
                ' stored in that same form.
                If (roleGroupMappings.ContainsKey(group.GUID.ToString())) Then
                    Dim roleId As Integer = roleGroupMappings(group.GUID.ToString())
                    If Not lstResults.Contains(roleId) Then
                        lstResults.Add(roleId)
                    End If
                End If
            End If
        Next

        Return lstResults

    End Function

    ''' <summary>
    ''' Builds a new LoginData record from the LDAP user's direct group membership.
    ''' </summary>
    Public Shared Function BuildLoginInfo(config As LDAPConfigData, user As LDAPUser, ByRef sErr As String, Optional bOverrideRole As Boolean = False) As LoginData

        ' This is the new approach: gather all matching roles and pick the best.
        Dim lstRoleIds As List(Of Integer) = GetRolesFromUserGroups(config, user)

        ' Once we have the array of matching role IDs, we select the best privilege option, default to user role if one is not found (-1, '')
        Dim highestPrivilegeRoleId As Integer = If(lstRoleIds.Count = 0, -1, GetHighestPrivilegeRoleId(m_db.GetDataRowsBySQL("SELECT * FROM roles WHERE id IN (" & String.Join(",", lstRoleIds) & ")", Nothing, Nothing, sErr)))

        ' An existing login keeps its role unless bOverrideRole is set. A new login gets the best
        ' mapped role, or -1.
        Dim oLogin As LoginData = Nothing

        ' Try to find an existing login matching email or username
        Dim drLogin As DataRow = Nothing
        Dim colParams As New List(Of System.Data.Common.DbParameter)
        colParams.Add(m_db.NewDbParameter("email", DbType.String, user.Mail))
        colParams.Add(m_db.NewDbParameter("username", DbType.String, user.UserPrincipalName))
        ' Matching on either email or UPN can select a login that was created some other way.
        Dim sSQL As String = "SELECT * FROM logins WHERE deleted_at IS NULL AND (email = @email OR username = @username)"
        Dim dtLogin As DataTable = m_db.GetDataTableBySQL(sSQL, colParams, Nothing, Nothing, sErr)
        ' Only the first matching row is used, and the query has no ORDER BY.
        If ((Not dtLogin Is Nothing) AndAlso (dtLogin.Rows.Count > 0)) Then drLogin = dtLogin.Rows(0)

        If (Not drLogin Is Nothing) Then
            ' Load the existing record (has primary keys populated)
            oLogin = New LoginData(drLogin)
            If (bOverrideRole) Then oLogin.role_id = highestPrivilegeRoleId
        Else
            ' Create a new record
            oLogin = New LoginData
            oLogin.username = user.UserPrincipalName
            oLogin.password = user.Password
            oLogin.email = user.Mail
            oLogin.role_id = highestPrivilegeRoleId
            oLogin.added_from = "LDAP"
            oLogin.approved_by = 1
            oLogin.new_password = user.Password
            oLogin.update_password = True
        End If

        ' Update ldap-specific info
        oLogin.ldap_config_id = config.id
        ' These are overwritten on every call, so a login found here is re-pointed to this config.
        ' Sync parses ldap_info back with New Guid, so it must stay in Guid text form.
        oLogin.ldap_info = user.GUID.ToString()

        Return oLogin

    End Function

    ''' <summary>
    ''' Returns Nothing both when no group matches and on error. sErr is set only on error.
    ''' </summary>
    Public Shared Function GetGroupByDN(config As LDAPConfigData, dn As String, ByRef sErr As String) As LDAPGroup

        Try

            Using rootEntry As DirectoryEntry = GetDirectory(config)
            Using searcher As New DirectorySearcher(rootEntry)
                ' Example: "CN=R&D (EU),OU=G" becomes "CN=R&D \28EU\29,OU=G" inside the filter.
                searcher.Filter = $"(&(objectClass=group)(distinguishedName={EscapeLdapFilterValue(dn)}))"
                searcher.PropertiesToLoad.Add("cn")
                searcher.PropertiesToLoad.Add("memberOf")
                searcher.PropertiesToLoad.Add("member")
                searcher.PropertiesToLoad.Add("distinguishedName")
                searcher.PropertiesToLoad.Add("objectGUID")

                Dim result As SearchResult = searcher.FindOne()
                If Not result Is Nothing Then
                    Return New LDAPGroup(result)
                End If
            End Using
            End Using
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Drops groups with neither members nor parent groups, and guards against null member lists.
    ''' The rest are sorted by cn.
    ''' </summary>
    Private Shared Function FilterAndSortGroups(groups As IEnumerable(Of LDAPGroup)) As List(Of LDAPGroup)

        Return _
            (From g In groups
             Where ((Not g.Member Is Nothing) AndAlso (g.Member.Any())) OrElse ((Not g.MemberOf Is Nothing) AndAlso g.MemberOf.Any())
             Order By g.Cn
             Select g).ToList()

    End Function

    ''' <summary>
    ''' Guid.ToByteArray stores the first three fields little-endian, which is the byte order of
    ''' objectGUID. Example: 00112233-4455-6677-8899-aabbccddeeff gives
    ''' \33\22\11\00\55\44\77\66\88\99\AA\BB\CC\DD\EE\FF.
    ''' </summary>
    Private Shared Function EscapeGuidForLdap(guidValue As Guid) As String

        ' Convert Guid to its byte representation
        Dim guidBytes As Byte() = guidValue.ToByteArray()
        Dim escapedGuid As New StringBuilder()
        For Each b As Byte In guidBytes
            escapedGuid.Append("\")
            escapedGuid.Append(b.ToString("X2")) ' Convert byte to two-digit hex
        Next

        Return escapedGuid.ToString()

    End Function

    ''' <summary>
    ''' Retrieves LDAP groups with efficient LDAP filtering and paging.
    ''' </summary>
    ''' <param name="config">The LDAP configuration data.</param>
    ''' <param name="sFilter">Filter for group names (optional).</param>
    ''' <returns>List of LDAPGroup objects.</returns>
    Public Shared Function GetDirectoryGroups(config As LDAPConfigData, Optional sFilter As String = "") As List(Of LDAPGroup)

        Dim results As New List(Of LDAPGroup)

        Try
            Using rootEntry As DirectoryEntry = GetDirectory(config)
                ' Binding first means a connection failure is thrown and logged here, before any
                ' search runs.
                Dim nativeEntry As Object = rootEntry.NativeObject ' Force connection to the LDAP server
                Using searcher As New DirectorySearcher(rootEntry)
                    ' Build the basic LDAP filter based on group name
                    Dim groupGuid As Guid = Nothing
                    ' Filter modes: empty gives all groups; a comma-separated list gives any of
                    ' its valid GUIDs; a single GUID gives that group; any other text is a
                    ' substring match on cn.
                    If (String.IsNullOrWhiteSpace(sFilter)) Then
                        searcher.Filter = "(objectClass=group)"
                    ElseIf (sFilter.Contains(",")) Then
                        ' Any comma selects list mode. A name containing a comma parses as no
                        ' GUID, so every group is returned.
                        Dim guidList As New List(Of String)
                        Dim parts As String() = sFilter.Split(","c)
                        For Each part As String In parts
                            Dim tmp As Guid
                            If Guid.TryParse(part.Trim(), tmp) Then
                                guidList.Add(part.Trim())
                            End If
                        Next

                        If guidList.Count > 0 Then
                            Dim guidFilterParts As New List(Of String)
                            For Each g As String In guidList
                                Dim escapedGuid As String = EscapeGuidForLdap(New Guid(g))
                                guidFilterParts.Add($"(objectGUID={escapedGuid})")
                            Next
                            searcher.Filter = $"(&(objectClass=group)(|{String.Join("", guidFilterParts)}))"
                        Else
                            ' If none of the provided GUIDs are valid, fall back to all groups.
                            searcher.Filter = "(objectClass=group)"
                        End If
                    ElseIf (Not Guid.TryParse(sFilter, groupGuid)) Then
                        ' Escape special characters in the filter value to avoid LDAP injection
                        Dim escapedFilter As String = EscapeLdapFilterValue(sFilter)
                        searcher.Filter = $"(&(objectClass=group)(cn=*{escapedFilter}*))"
                    Else
                        ' Single GUID provided
                        searcher.Filter = $"(&(objectClass=group)(objectGUID={EscapeGuidForLdap(groupGuid)}))"
                    End If

                    ' Set page size for efficient retrieval
                    searcher.PageSize = 1000 ' Adjust based on your needs and LDAP server limits

                    ' Specify properties to load
                    With searcher.PropertiesToLoad
                        .Add("cn")
                        .Add("member")
                        .Add("memberOf")
                        .Add("objectGUID")
                    End With

                    ' Perform the search
                    Using searchResults As SearchResultCollection = searcher.FindAll()

                    ' Results without cn are skipped. Filtering and sorting run only after every
                    ' page has been read.
                    For Each searchResult As SearchResult In searchResults
                        ' Ensure the result has the 'cn' property
                        If searchResult.Properties.Contains("cn") Then
                            Dim group As New LDAPGroup(searchResult)
                            If group IsNot Nothing Then
                                results.Add(group)
                            End If
                        End If
                    Next
                    End Using

                    results = FilterAndSortGroups(results)

                End Using
            End Using
        Catch ex As Exception
            ' On error the caller gets whatever was collected before the failure, often an empty
            ' list.
            AddToDatabaseLog("Error retrieving LDAP groups: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVER)
        End Try

        Return results

    End Function

    Private Shared Function EscapeLdapFilterValue(value As String) As String

        If (String.IsNullOrEmpty(value)) Then Return value
        ' Backslash must be replaced first. Otherwise the "\" in the later escapes would be
        ' escaped again, for example "*" would end up as "\5c2a" instead of "\2a".
        Return value _
            .Replace("\", "\5c") _
            .Replace("*", "\2a") _
            .Replace("(", "\28") _
            .Replace(")", "\29") _
            .Replace(vbNullChar, "\00")

    End Function

    ''' <summary>
    ''' Matches sAMAccountName, UPN or mail with no objectClass filter. FindOne takes the first hit
    ''' if several objects share the value. Errors are logged, and sErr is not set.
    ''' </summary>
    Private Shared Function FindLdapUser(config As LDAPConfigData, username As String, Optional password As String = "", Optional ByRef sErr As String = "") As LDAPUser

        Dim luser As LDAPUser = Nothing

        Try

            Dim ldapPath As String = cLDAPService.BuildLdapPath(config)

            Using rootEntry As DirectoryEntry = cLDAPService.GetDirectory(config)

            Using searcher As New DirectorySearcher(rootEntry)
                Dim escapedUsername As String = EscapeLdapFilterValue(username)
                ' Example: "jdoe" gives
                ' (|(sAMAccountName=jdoe)(userPrincipalName=jdoe)(mail=jdoe)).
                searcher.Filter = $"(|(sAMAccountName={escapedUsername})(userPrincipalName={escapedUsername})(mail={escapedUsername}))"
                searcher.PropertiesToLoad.Add("cn")
                searcher.PropertiesToLoad.Add("samaccountname")
                searcher.PropertiesToLoad.Add("userprincipalname")
                searcher.PropertiesToLoad.Add("mail")
                searcher.PropertiesToLoad.Add("memberOf")
                searcher.PropertiesToLoad.Add("sn")
                searcher.PropertiesToLoad.Add("givenName")
                searcher.PropertiesToLoad.Add("objectGUID")
                searcher.PropertiesToLoad.Add("objectSid")
                searcher.PropertiesToLoad.Add("primaryGroupID")
                searcher.PropertiesToLoad.Add("distinguishedName")
                Dim result As SearchResult = searcher.FindOne()
                If Not result Is Nothing Then
                    luser = New LDAPUser(result, config, password)
                End If
            End Using
            End Using
        Catch ex As Exception
            AddToDatabaseLog("Error finding LDAP user: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVER)
        End Try

        Return luser

    End Function

    ''' <summary>
    ''' Converts an ObjectGUID (provided as a string) into a string formatted for use in an LDAP filter.
    ''' Each byte of the GUID is prefixed by a backslash.
    ''' </summary>
    ''' <param name="objectGuid">The GUID as a string.</param>
    ''' <returns>A string formatted for an LDAP filter.</returns>
    Private Shared Function ConvertGuidToOctetString(objectGuid As String) As String

        ' A malformed ldap_info throws here. In Sync that is caught per login, and the login is
        ' skipped.
        Dim oGuid As New Guid(objectGuid)
        Dim byteArray As Byte() = oGuid.ToByteArray()
        Dim sb As New StringBuilder()

        ' For each byte, add a backslash and convert the byte to a two-digit hexadecimal value.
        For Each b As Byte In byteArray
            ' Lowercase hex gives the same filter as EscapeGuidForLdap. LDAP hex escapes are not
            ' case-sensitive.
            sb.AppendFormat("\{0:x2}", b)
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' The result reflects the connect check and then the last update written. A failed update can
    ''' be masked by a later successful one.
    ''' </summary>
    Public Shared Function Sync(api As XPressEntry.IXPressEntryAPI, config As LDAPConfigData) As Boolean

        Dim bReturn As Boolean = True
        Dim sErr As String = ""

        Try
            ' First, make sure we can connect still
            bReturn = Connect(config)
            If (bReturn = False) Then
                AddToDatabaseLog("Failed to connect to LDAP: " & config.Name, LOG_TYPE.ERROR, LOG_SOURCE.SERVER)
                Return False
            End If

            'Get rows that have an ldap_info set and match our config id
            Dim drcLogins As DataRowCollection = m_db.GetDataRowsBySQL("SELECT * FROM logins WHERE ldap_config_id = " & config.id & " AND ldap_info IS NOT NULL AND deleted_at is null", Nothing, Nothing, sErr)
            If ((drcLogins Is Nothing) OrElse (drcLogins.Count = 0)) Then
                Return True
            End If

            For Each drLogin As DataRow In drcLogins

                ' Start with the existing record
                Dim login As New LoginData(drLogin)

                Dim user As LDAPUser = Nothing
                Try

                    ' Attempt to find the user in LDAP by their objectGUID (from the 'ldap_info' field)
                    Using rootEntry As DirectoryEntry = GetDirectory(config)
                    Using searcher As New DirectorySearcher(rootEntry)
                        ' Use the objectGUID for the search filter, converted to an escaped octet string
                        searcher.Filter = $"(&(objectClass=user)(objectGUID={ConvertGuidToOctetString(login.ldap_info)}))"
                        searcher.PropertiesToLoad.Add("cn")
                        searcher.PropertiesToLoad.Add("samaccountname")
                        searcher.PropertiesToLoad.Add("userprincipalname")
                        searcher.PropertiesToLoad.Add("mail")
                        searcher.PropertiesToLoad.Add("memberOf")
                        searcher.PropertiesToLoad.Add("sn")
                        searcher.PropertiesToLoad.Add("givenName")
                        searcher.PropertiesToLoad.Add("objectGUID")
                        searcher.PropertiesToLoad.Add("objectSid")
                        searcher.PropertiesToLoad.Add("primaryGroupID")
                        searcher.PropertiesToLoad.Add("distinguishedName")
                        Dim result As SearchResult = searcher.FindOne()
                        If Not result Is Nothing Then
                            user = New LDAPUser(result, config)
                        End If
                    End Using
                    End Using
                Catch ex As Exception
                    AddToDatabaseLog("Failed to query LDAP for user with GUID: " & login.ldap_info & " for config: " & config.Name & vbNewLine & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVER)
                    ' A lookup error leaves the login untouched. Only a search that returns no
                    ' object revokes it.
                    Continue For
                End Try

                Dim bUpdate As Boolean = False
                Dim newlogin As LoginData
                Dim remove As Boolean = False

                ' Track final changes, update if changed
                If (user Is Nothing) Then

                    ' User no longer exists in LDAP, revoke their login
                    login.is_revoked = True
                    ' This write happens on every sync, even when the login is already revoked.
                    bReturn = api.UpdateOrCreateDataObject(login, sErr)

                Else

                    ' Get the latest info, allowing any login to change their role from LDAP group mapping
                    newlogin = BuildLoginInfo(config, user, sErr, True)

                    ' Check if we need to revoke the login (user is not active or config is disabled)
                    remove = ((Not user.IsActive()) OrElse (Not config.enabled) OrElse (login.ldap_info = newlogin.ldap_info AndAlso newlogin.role_id = -1))

                    ' Set update flag if changes are detected
                    If ((login.is_revoked <> remove) OrElse (login.role_id <> newlogin.role_id)) Then
                        ' This compares before -1 is replaced with the old role. A user who loses
                        ' every mapped role is therefore written as revoked but keeps the role id.
                        bUpdate = True
                    End If

                    ' Set the revoked status based on the above condition
                    login.is_revoked = remove
                    ' Keep the current role if the config role is nothing, so users can have role in another config but still be used
                    If newlogin.role_id <> -1 Then login.role_id = newlogin.role_id

                    ' Perform an update if there are changes
                    If (bUpdate) Then
                        bReturn = api.UpdateOrCreateDataObject(login, sErr)
                    End If

                End If

            Next
        Catch ex As Exception
            bReturn = False
            AddToDatabaseLog("Exception in LDAP Sync for config: " & config.Name & vbNewLine & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVER)
        End Try

        Return bReturn

    End Function

End Class
