<Collection("auth")>
Public Class LdapTests
    Private ReadOnly m_env As AuthEnvironment

    Public Sub New(env As AuthEnvironment)
        m_env = env
    End Sub

    ''' <summary>
    ''' The group walk that LDAP login uses to find a user's nested groups, against slapd. (Connect,
    ''' the group list, the user bind and sync stop on Mono: see the README.)
    ''' </summary>
    <Fact>
    Public Sub GroupLookupWalksNestedGroups()
        Dim config As New LDAPConfigData(m_env.Sql("SELECT * FROM ldap_configs WHERE id = 1").Rows(0))
        Dim sErr As String = ""
        Dim guards = cLDAPService.GetGroupByDN(config, "cn=Door Guards,ou=groups,dc=xpe,dc=test", sErr)
        Assert.True(guards IsNot Nothing, sErr)
        Assert.Equal("Door Guards", guards.Cn)
        Assert.Equal({"cn=Site Staff,ou=groups,dc=xpe,dc=test"}, guards.MemberOf.ToArray())
        Assert.Null(cLDAPService.GetGroupByDN(config, "cn=Nobody,ou=groups,dc=xpe,dc=test", sErr))

        Dim all As New List(Of LDAPGroup)
        cLDAPService.GetNestedGroupsRecursive(config, "cn=Door Guards,ou=groups,dc=xpe,dc=test", all, New HashSet(Of String))
        Assert.Equal({"Door Guards", "Site Staff"}, all.Select(Function(g) g.Cn).ToArray())
    End Sub

End Class
