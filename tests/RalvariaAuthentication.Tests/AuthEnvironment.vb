' Builds, once per test collection, the environment the authentication tests share, and tears it
' down. It creates a temp folder and a self-signed localhost certificate made with openssl and
' trusted for the run. It runs the OidcStub server over HTTPS on a free port and slapd through a
' script. It also builds a SQLite database from the auth schema, seeded with roles, a login, OAuth
' clients, providers and an LDAP config. Start keeps this order because the seed needs OidcUrl and
' LdapPort, and the closing cAuthService construction reads the seeded database. Tests reach it
' through AuthCollection and use Sql, Authorize and the public fields.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

''' <summary>
''' One environment for every test (cAuthService keeps its state in shared fields): a SQLite
''' database made from 010's schema, a certificate with a private key made with openssl, the OIDC
''' stand-in (stubs/OidcStub) and slapd with stubs/ldap, each on a free 127.0.0.1 port.
''' </summary>
Public Class AuthEnvironment
    Implements IDisposable

    ''' <summary>
    ''' Folder under which the schema, the OidcStub build and the ldap script are looked up.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    Public Const OktaClient As String = "okta-client", EntraClient As String = "entra-client", EntraTenant As String = "0d6c3f4e-5a7b-4c8d-9e0f-a1b2c3d4e5f6"
    Public Const ClientId As String = "6a1c0e7d-2f3b-4a5c-8d9e-0f1a2b3c4d5e", RevokedClientId As String = "7b2d1f8e-3a4c-4b6d-9e0f-1a2b3c4d5e6f"
    ''' <summary>
    ''' A fresh folder per environment holds the certificates, the database and slapd's data, and
    ''' Dispose deletes it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "auth-tests-" & Guid.NewGuid().ToString("N"))
    Public Db As cDb
    Public Cert As X509Certificate2
    Public OidcUrl As String
    Public LdapPort As Integer
    Private m_oidc As Process
    Private m_trustFile As String

    Public Sub New()
        ' A fixture whose constructor throws is never disposed by xUnit, so the catch cleans up
        ' before rethrowing.
        Try
            Start()
        Catch
            Dispose() ' stops whatever had started
            Throw
        End Try
    End Sub

    Private Sub Start()
        Directory.CreateDirectory(Dir)
        ' -nodes leaves the key unencrypted so the next command can read it. The random O= value
        ' gives each run its own subject, and localhost is both the CN and the DNS name.
        Run(Dir, "openssl", $"req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /CN=localhost/O={Guid.NewGuid():N} -addext subjectAltName=DNS:localhost")
        ' The PBE-SHA1-3DES and sha1 MAC options give a PFX that both X509Certificate2 here and
        ' Kestrel below load with the password test.
        Run(Dir, "openssl", "pkcs12 -export -out cert.pfx -inkey key.pem -in cert.pem -passout pass:test -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        Cert = New X509Certificate2(Path.Combine(Dir, "cert.pfx"), "test", X509KeyStorageFlags.Exportable)
        ' HttpClient on Mono checks the chain against Mono's store (and names, not addresses): trust the test certificate there
        ' for the run, under a file name (subject hash) of its own, so that other test runs keep theirs.
        Run(Dir, "cert-sync", "--user cert.pem")
        ' The trust file is named from openssl's subject hash plus .0, and Dispose deletes just
        ' this file.
        m_trustFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust", Run(Dir, "openssl", "x509 -hash -noout -in cert.pem").Trim() & ".0")
        Dim hash As String = Cert.GetCertHashString()
        ' Sets a process-wide check for WebRequest calls: a certificate passes if it has no policy
        ' errors or is exactly this test certificate by hash.
        ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) e = Security.SslPolicyErrors.None OrElse c.GetCertHashString() = hash

        Dim port As Integer = FreePort()
        OidcUrl = $"https://localhost:{port}"
        ' Takes whichever of the Debug and Release builds was written last; First throws if
        ' neither exists.
        Dim stub As String = {"Debug", "Release"}.Select(Function(c) Path.Combine(Root, "stubs", "OidcStub", "bin", c, "net10.0", "OidcStub.dll")).Where(AddressOf File.Exists).OrderByDescending(AddressOf File.GetLastWriteTimeUtc).First()
        ' Kestrel serves the same PFX, so the server's HTTPS certificate is the one trusted above.
        m_oidc = Process.Start(New ProcessStartInfo("dotnet", $"""{stub}"" --urls {OidcUrl} --Kestrel:Certificates:Default:Path={Path.Combine(Dir, "cert.pfx")} --Kestrel:Certificates:Default:Password=test --Logging:LogLevel:Default=Warning") With {.UseShellExecute = False})
        ' Start does not go on until a GET of /keys succeeds.
        WaitFor(Function() Get200(OidcUrl & "/keys"))

        LdapPort = FreePort()
        ' The script gets the port and a data folder under Dir, and Dispose later reads slapd.pid
        ' from that folder to stop it.
        Run(Dir, "bash", $"""{Path.Combine(Root, "stubs", "ldap", "start-slapd.sh")}"" {LdapPort} ""{Path.Combine(Dir, "ldap")}""")

        Db = New cDb("Data Source=" & Path.Combine(Dir, "auth.db"), DB_TYPES.Sqlite)
        ' The schema is split on every semicolon and run one statement at a time, so no statement
        ' or literal in it may contain a semicolon.
        For Each stmt In File.ReadAllText(Path.Combine(Root, "RalvariaAuthentication", "db", "auth_schema.sqlite.sql")).Split(";"c).Where(Function(q) q.Trim() <> "")
            Db.ExecuteNonQuery(stmt, Nothing)
        Next
        Seed()
        ' Constructing cAuthService sets up the shared state that the tests' shared calls use,
        ' from the seeded database and the certificate, which is why Seed must run first.
        Dim unused As New cAuthService(Nothing, "Data Source=" & Path.Combine(Dir, "auth.db"), DB_TYPES.Sqlite, Cert)
    End Sub

    Private Sub Seed()
        ' The $2a$ prefix BCrypt.Net produces is changed to $2y$ before the hash is stored.
        Dim admin As String = BCrypt.Net.BCrypt.HashPassword("admin-pw").Replace("$2a$", "$2y$")
        Sql("INSERT INTO client_settings(id, startup_page, enabled_pages) VALUES (1, 3, '1,2,3')")
        ' Role 1 is the admin role, and the OAuth and LDAP mappings below point directory groups
        ' at roles 1, 2 and 3.
        Sql("INSERT INTO roles(id, name, client_settings_id, is_admin, can_view_records, can_edit_records) VALUES (1, 'Admin', 1, 1, 1, 1), (2, 'Guard', 1, 0, 1, 0), (3, 'Editor', 1, 0, 1, 1)")
        Sql("INSERT INTO users(id, first_name, last_name) VALUES (1, 'Alice', 'Admin')")
        Sql("INSERT INTO logins(username, email, password, salt, encryption_method, role_id, user_id) VALUES ('alice', 'alice@xpe.test', @p, '', 1, 1, 1)", admin)
        Sql("INSERT INTO oauth_clients(id, name, secret, revoked, user_id) VALUES (@id, 'reports', @s, 0, 1)", New Guid(ClientId), BCrypt.Net.BCrypt.HashPassword("client-secret").Replace("$2a$", "$2y$"))
        Sql("INSERT INTO oauth_clients(id, name, secret, revoked) VALUES (@id, 'old', @s, 1)", New Guid(RevokedClientId), BCrypt.Net.BCrypt.HashPassword("client-secret"))
        ' Provider 1 is type 1, with its discovery document on the OIDC server, and its mappings
        ' send one group to role 1 and another to role 2.
        Sql("INSERT INTO oauth_providers(id, name, enabled, provider_type, discovery_url, client_id, client_secret, role_mappings) VALUES (1, 'Okta', 1, 1, @d, @c, 'okta-api-token', '{""00g-admins"":1,""00g-guards"":2}')",
            OidcUrl & "/oauth2/default/.well-known/openid-configuration", OktaClient)
        Sql("INSERT INTO oauth_providers(id, name, enabled, provider_type, discovery_url, client_id, client_secret, role_mappings) VALUES (2, 'Entra', 1, 2, @d, @c, 'entra-secret', '{""6f0d2c57-8a3e-4c51-9d0a-1b2c3d4e5f60"":2}')",
            $"{OidcUrl}/{EntraTenant}/v2.0/.well-known/openid-configuration", EntraClient)
        ' Provider 3 has no type or client and an unreachable URL; OAuthTests expect it to be
        ' listed with type -1 but not registered.
        Sql("INSERT INTO oauth_providers(id, name, enabled, discovery_url) VALUES (3, 'Not set up', 1, 'https://localhost:1/')")
        ' Both Entra URLs point at the OIDC server, so login and Graph group lookups stay on the
        ' test server.
        Sql("INSERT INTO settings(name, value) VALUES ('entra_login_url', @u), ('entra_graph_url', @u)", OidcUrl)
        ' The config binds as the directory admin on the slapd port chosen above, and maps two
        ' groups to roles 2 and 3.
        Sql("INSERT INTO ldap_configs(id, name, enabled, host, port, base_dn, username, password, group_mappings) VALUES (1, 'Test AD', 1, '127.0.0.1', @p, 'dc=xpe,dc=test', 'cn=admin,dc=xpe,dc=test', 'admin-pw', '{""a1b2c3d4-0002-4000-8000-000000000002"":2,""a1b2c3d4-0001-4000-8000-000000000001"":3}')", LdapPort)
    End Sub

    ''' <summary>Runs SQL with its values bound in order to the parameters it names.</summary>
    Public Function Sql(sSql As String, ParamArray values As Object()) As DataTable
        ' Names are taken once each, in order of first appearance, and only where @ follows
        ' whitespace, a comma, a bracket or =. Values bind by position, so VALUES (@id, 'reports',
        ' @s, ...) gives @id then @s. Values other than Guid and Integer bind as strings.
        Dim names = Text.RegularExpressions.Regex.Matches(sSql, "(?<=[\s,(=])@\w+").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Value).Distinct().ToList()
        Dim prms As New List(Of Common.DbParameter)
        For i = 0 To values.Length - 1
            prms.Add(Db.NewDbParameter(names(i), If(TypeOf values(i) Is Guid, DbType.Guid, If(TypeOf values(i) Is Integer, DbType.Int32, DbType.String)), values(i)))
        Next
        Dim sErr As String = ""
        ' SELECT statements return their table; other statements are asserted on sErr and return
        ' Nothing.
        If sSql.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then Return Db.GetDataTableBySQL(sSql, prms, Nothing, Nothing, sErr)
        Db.ExecuteNonQuery(sSql, prms, sErr)
        Assert.True(sErr = "", sErr)
        Return Nothing
    End Function

    ''' <summary>Follows the provider's sign-in page as a browser would, up to the redirect back to the callback.</summary>
    Public Function Authorize(authorizeUrl As String) As Uri
        Dim req = CType(WebRequest.Create(authorizeUrl), HttpWebRequest)
        ' Redirects are not followed, so the Location header of the redirect back to the callback,
        ' carrying the code and state, is returned instead of being loaded.
        req.AllowAutoRedirect = False
        Using resp = CType(req.GetResponse(), HttpWebResponse)
            Return New Uri(resp.Headers("Location"))
        End Using
    End Function

    Private Function Get200(url As String) As Boolean
        Try
            ' Any response counts as ready; WebRequest throws on error statuses and failed
            ' connections, and both cases give False.
            Using resp = WebRequest.Create(url).GetResponse()
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Kill can throw if the process never started or has already exited, and that is
            ' ignored so the rest of the cleanup still runs.
            m_oidc?.Kill()
        Catch
        End Try
        If m_trustFile IsNot Nothing Then File.Delete(m_trustFile)
        Dim pidFile = Path.Combine(Dir, "ldap", "slapd.pid")
        ' slapd is stopped through the pid it wrote under Dir, before Dir is deleted.
        If File.Exists(pidFile) Then Process.Start("kill", File.ReadAllText(pidFile).Trim()).WaitForExit()
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' Every class marked Collection("auth") shares one AuthEnvironment, created before the first such
''' test and disposed after the last.
''' </summary>
<CollectionDefinition("auth")>
Public Class AuthCollection
    Implements ICollectionFixture(Of AuthEnvironment)
End Class
