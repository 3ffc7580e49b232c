' Builds a user record from one directory search result: copies single-valued attributes, converts
' the binary GUID and SID, and collects group membership. The main constructor gathers direct
' groups from memberOf and the primary group, which it finds with a second search by SID. It then
' expands those groups through cLDAPService's recursive lookup into AllGroups, sorted by Cn. The
' password overload runs that constructor before storing the password. IsActive reads the
' account-control flags.
Imports System.DirectoryServices
Imports System.Security.Principal
Imports Ralvaria.Models

Public Class LDAPUser
    Public Property Cn As String
    Public Property SamAccountName As String
    Public Property UserPrincipalName As String
    Public Property Password As String
    Public Property Mail As String
    Public Property DistinguishedName As String
    Public Property UserAccountControl As Integer?
    Public Property DirectGroups As List(Of String)
    Public Property FirstName As String
    Public Property LastName As String
    ''' <summary>
    ''' Initialized here so GetUserGroups can append to it; the parameterless constructor leaves
    ''' DirectGroups as Nothing.
    ''' </summary>
    Public Property AllGroups As New List(Of LDAPGroup)
    Private Property Config As LDAPConfigData
    Public Property SID As String
    Public Property GUID As Guid

    Public Sub New()
    End Sub

    Public Sub New(result As SearchResult, config As LDAPConfigData)
        Me.Config = config

        ' Each attribute is read only when present, and only its first value is kept, so any extra
        ' values of a multi-valued attribute are dropped.
        If result.Properties.Contains("cn") Then
            Me.Cn = result.Properties("cn")(0).ToString()
        End If

        If result.Properties.Contains("samaccountname") Then
            Me.SamAccountName = result.Properties("samaccountname")(0).ToString()
        End If

        If result.Properties.Contains("userprincipalname") Then
            Me.UserPrincipalName = result.Properties("userprincipalname")(0).ToString()
        End If

        If result.Properties.Contains("mail") Then
            Me.Mail = result.Properties("mail")(0).ToString()
        End If

        If result.Properties.Contains("userAccountControl") Then
            ' When the attribute is absent, this stays Nothing, which IsActive treats as active.
            Me.UserAccountControl = Convert.ToInt32(result.Properties("userAccountControl")(0))
        End If

        If result.Properties.Contains("sn") Then
            Me.LastName = result.Properties("sn")(0).ToString()
        End If

        If result.Properties.Contains("givenName") Then
            Me.FirstName = result.Properties("givenName")(0).ToString()
        End If

        If result.Properties.Contains("objectGUID") AndAlso result.Properties("objectGUID").Count > 0 Then
            Me.GUID = New Guid(CType(result.Properties("objectGUID")(0), Byte()))
        End If

        If result.Properties.Contains("objectSid") AndAlso result.Properties("objectSid").Count > 0 Then
            ' TryCast lets a non-binary value fall back to its string form below instead of
            ' throwing.
            Dim sidBytes As Byte() = TryCast(result.Properties("objectSid")(0), Byte())
            If sidBytes IsNot Nothing Then
                Me.SID = New SecurityIdentifier(sidBytes, 0).Value
            Else
                Me.SID = result.Properties("objectSid")(0).ToString()
            End If
        End If

        ' SearchResult.Path is the ADsPath, so it may carry a provider and server prefix
        ' before the name. The distinguishedName attribute is used when it was loaded.
        If result.Properties.Contains("distinguishedName") AndAlso result.Properties("distinguishedName").Count > 0 Then
            Me.DistinguishedName = result.Properties("distinguishedName")(0).ToString()
        Else
            Me.DistinguishedName = result.Path
        End If

        Me.DirectGroups = New List(Of String)
        If result.Properties.Contains("memberOf") Then
            For Each g As Object In result.Properties("memberOf")
                Me.DirectGroups.Add(g.ToString())
            Next
        End If

        ' The primary group is not listed in memberOf, so it is rebuilt from the user's domain SID
        ' with primaryGroupID appended as the last part. For example, user SID S-1-5-21-1-2-3-1105
        ' and primaryGroupID 600 give S-1-5-21-1-2-3-600.
        If result.Properties.Contains("primaryGroupID") AndAlso result.Properties.Contains("objectSid") Then
            Dim primaryGroupId As Integer = CInt(result.Properties("primaryGroupID")(0))
            Dim userSidBytes As Byte() = CType(result.Properties("objectSid")(0), Byte())
            Dim userSid As New SecurityIdentifier(userSidBytes, 0)

            Dim domainSidString As String = userSid.AccountDomainSid.ToString()
            Dim primaryGroupSidString As String = domainSidString & "-" & primaryGroupId
            Dim primaryGroupSid As New SecurityIdentifier(primaryGroupSidString)

            ' Both Using blocks dispose the entry and searcher even if FindOne throws.
            Using rootEntry As DirectoryEntry = cLDAPService.GetDirectory(config, "", "")
            Using ds As New DirectorySearcher(rootEntry)
                ds.Filter = $"(objectSid={primaryGroupSid.Value})"
                ds.PropertiesToLoad.Add("distinguishedName")
                Dim groupResult As SearchResult = ds.FindOne()
                ' If no group matches the SID, nothing is added and expansion proceeds with the
                ' memberOf groups alone.
                If groupResult IsNot Nothing AndAlso groupResult.Properties.Contains("distinguishedName") Then
                    Me.DirectGroups.Add(groupResult.Properties("distinguishedName")(0).ToString())
                End If
            End Using
            End Using
        End If
        ' This runs after the primary group is added, so that group's parents are expanded too.
        GetUserGroups(config, Nothing)
    End Sub


    Private Sub GetUserGroups(ByVal config As LDAPConfigData, ByRef sErr As String)
        ' One set is shared across every direct group, so DNs already handled on an earlier branch
        ' are visible to later calls; the comparison ignores case.
        Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each directGroupDN As String In Me.DirectGroups
            cLDAPService.GetNestedGroupsRecursive(config, directGroupDN, Me.AllGroups, visited)
        Next

        ' Replaces the list with a new sorted copy once all branches have been collected.
        Me.AllGroups = Me.AllGroups.OrderBy(Function(g) g.Cn).ToList()
    End Sub

    Public Sub New(result As SearchResult, config As LDAPConfigData, password As String)
        ' All directory lookups finish before the password is stored.
        Me.New(result, config)
        Me.Password = password
    End Sub

    Public Function IsActive() As Boolean
        If Me.UserAccountControl.HasValue Then
            ' Bit value 2 set means disabled. For example, 514 And 2 gives 2, so the result is
            ' False; 512 And 2 gives 0, so the result is True.
            Return (Me.UserAccountControl.Value And 2) <> 2
        End If

        Return True

    End Function

End Class
