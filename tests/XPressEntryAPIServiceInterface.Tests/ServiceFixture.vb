Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The XPressEntry service stand-in (stubs/XPressEntryService) run as its own process on net.tcp 29999 (the port 002
''' connects to) and its /auth host on a free port, over a SQLite database made from 010's schema with one login, and
''' a certificate made with openssl that Mono's HttpClient is told to trust for the run (a subject of its own each run, as
''' cert-sync drops a new certificate whose subject one already in Mono's trust store has). 29999 is one port for every test project: the listener on
''' 127.0.0.1:29989 that tests/XPressEntryClient.Tests also takes holds it for this run (Mono keeps no file locks between processes).
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "xpe-api-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly AuthPort As Integer = FreePort()
    Public ReadOnly TwilioPort As Integer = FreePort()
    Public ReadOnly Db As cDb
    Public ReadOnly Login As Ralvaria.Authentication.LoginResult
    Public Shared ReadOnly TranslatorClient As New Guid("3c9e8d2a-5b4f-4e61-9a7d-2f1e0c3b4a59")
    Private m_service As Process
    Private ReadOnly m_psi As ProcessStartInfo
    Private ReadOnly m_lock As TcpListener
    Private ReadOnly m_trustFile As String

    Public Sub New()
        Directory.CreateDirectory(Dir)
        Run(Dir, "openssl", $"req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /OU=XPressEntryAPIServiceInterface.Tests/O={Guid.NewGuid():N}/CN=localhost -addext subjectAltName=DNS:localhost")
        Run(Dir, "openssl", "pkcs12 -export -out cert.pfx -inkey key.pem -in cert.pem -passout pass:test -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        Run(Dir, "cert-sync", "--user cert.pem")
        m_trustFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust", Run(Dir, "openssl", "x509 -hash -noout -in cert.pem").Trim() & ".0")

        Db = New cDb("Data Source=" & Path.Combine(Dir, "service.db"), DB_TYPES.Sqlite)
        For Each stmt In File.ReadAllText(Path.Combine(Root, "RalvariaAuthentication", "db", "auth_schema.sqlite.sql")).Split(";"c).Where(Function(q) q.Trim() <> "")
            Db.ExecuteNonQuery(stmt, Nothing)
        Next
        Db.ExecuteNonQuery("INSERT INTO client_settings(id, startup_page, enabled_pages) VALUES (1, 3, '1,2,3')", Nothing)
        Db.ExecuteNonQuery("INSERT INTO roles(id, name, client_settings_id, is_admin, can_view_records, can_edit_records) VALUES (1, 'Admin', 1, 1, 1, 1)", Nothing)
        Db.ExecuteNonQuery("INSERT INTO users(id, first_name, last_name) VALUES (1, 'Alice', 'Admin')", Nothing)
        Db.ExecuteNonQuery("INSERT INTO logins(username, email, password, salt, encryption_method, role_id, user_id) VALUES ('alice', 'alice@xpe.test', @p, '', 1, 1, 1)",
                           New List(Of Common.DbParameter) From {Db.NewDbParameter("@p", DbType.String, BCrypt.Net.BCrypt.HashPassword("admin-pw").Replace("$2a$", "$2y$"))})

        Db.ExecuteNonQuery("INSERT INTO oauth_clients(id, name, secret, revoked, user_id) VALUES (@id, 'translator', @s, 0, 1)",
                           New List(Of Common.DbParameter) From {Db.NewDbParameter("@id", DbType.Guid, TranslatorClient), Db.NewDbParameter("@s", DbType.String, BCrypt.Net.BCrypt.HashPassword("client-secret").Replace("$2a$", "$2y$"))})

        Dim exe = Path.Combine(Root, "stubs", "XPressEntryService", "bin", "Debug", "net48", "XPressEntryService.exe")
        Dim psi As New ProcessStartInfo("mono", $"""{exe}"" --db ""{Path.Combine(Dir, "service.db")}"" --auth-port {AuthPort} --cert ""{Path.Combine(Dir, "cert.pfx")}"" --cert-password test --twilio http://127.0.0.1:{TwilioPort}") With {.UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        m_psi = psi
        Dim dtUntil = DateTime.Now.AddMinutes(5)
        Do
            Try
                Dim l As New TcpListener(IPAddress.Loopback, 29989)
                l.Start()
                m_lock = l
            Catch ex As SocketException When DateTime.Now < dtUntil
                Thread.Sleep(500)
            End Try
        Loop While m_lock Is Nothing
        WaitFor(Function() Not Listening(29999), 300)
        m_service = Process.Start(psi)
        WaitFor(Function() Listening(29999) AndAlso Listening(AuthPort))
        Login = cInternalJWTAuth.LoginStandardAsync("localhost", "alice", "admin-pw", AuthPort).Result
        Assert.True(Login.Success, Login.ErrorMessage)
    End Sub

    ''' <summary>Stops the service and starts it again on the same database, as a service restart does.</summary>
    Public Sub RestartService()
        m_service.Kill()
        m_service.WaitForExit(5000)
        WaitFor(Function() Not Listening(29999))
        m_service = Process.Start(m_psi)
        WaitFor(Function() Listening(29999) AndAlso Listening(AuthPort))
    End Sub

    ''' <summary>A client of the service as the guard client makes one: 002's proxy with a login's tokens. It connects half a
    ''' second on, so that the sessions the last test closed are gone (Mono's listener loses a connection that comes in as one closes: README).</summary>
    Public Function NewClient(sName As String, Optional res As Ralvaria.Authentication.LoginResult = Nothing) As cXPressEntryAPIServiceInterface
        Thread.Sleep(500)
        Return New cXPressEntryAPIServiceInterface("127.0.0.1", If(res, Login), sName, False, "localhost", False, AuthPort)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            m_service.Kill()
            m_service.WaitForExit(5000)
        Catch
        End Try
        m_lock?.Stop()
        If m_trustFile IsNot Nothing Then File.Delete(m_trustFile)
    End Sub
End Class

<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
