Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The XPressEntry service stand-in (stubs/XPressEntryService) as its own process on net.tcp 29999 (the port the service
''' client connects to) and its /auth host on a free port, over a SQLite database with two logins.
''' 29999 is one port for every test project: a listener on 127.0.0.1:29989 holds it for this run (Mono keeps no file locks between processes), and a start that
''' finds it taken waits for it. The certificate has a
''' subject of its own each run, as cert-sync drops a new certificate whose subject one already in Mono's trust store has.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "xpe-client-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly AuthPort As Integer = FreePort()
    Public ReadOnly Db As cDb
    Private ReadOnly m_lock As TcpListener
    Private m_service As Process
    Private ReadOnly m_trustFile As String

    Public Sub New()
        Directory.CreateDirectory(Dir)
        Run(Dir, "openssl", $"req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /OU=XPressEntryClient.Tests/O={Guid.NewGuid():N}/CN=localhost -addext subjectAltName=DNS:localhost")
        Run(Dir, "openssl", "pkcs12 -export -out cert.pfx -inkey key.pem -in cert.pem -passout pass:test -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        Run(Dir, "cert-sync", "--user cert.pem")
        m_trustFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust", Run(Dir, "openssl", "x509 -hash -noout -in cert.pem").Trim() & ".0")

        Dim sRoot As String = FindRoot()
        Db = New cDb("Data Source=" & Path.Combine(Dir, "service.db"), DB_TYPES.Sqlite)
        For Each stmt In File.ReadAllText(Path.Combine(sRoot, "RalvariaAuthentication/db/auth_schema.sqlite.sql")).Split(";"c).Where(Function(q) q.Trim() <> "")
            Db.ExecuteNonQuery(stmt, Nothing)
        Next
        Dim sHash = BCrypt.Net.BCrypt.HashPassword("admin-pw").Replace("$2a$", "$2y$")
        Db.ExecuteNonQuery("INSERT INTO client_settings(id, startup_page, enabled_pages) VALUES (1, 4, '4;2')", Nothing)
        Db.ExecuteNonQuery("INSERT INTO roles(id, name, client_settings_id, is_admin, can_view_records) VALUES (1, 'Guard', 1, 0, 1)", Nothing)
        Db.ExecuteNonQuery("INSERT INTO users(id, first_name, last_name) VALUES (1, 'Alice', 'Guard')", Nothing)
        Db.ExecuteNonQuery("INSERT INTO logins(username, password, salt, encryption_method, role_id, user_id) VALUES ('alice', @p, '', 1, 1, 1), ('other', @p, '', 1, 1, 1)",
                           New List(Of Common.DbParameter) From {Db.NewDbParameter("@p", DbType.String, sHash)})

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

        Dim exe = Path.Combine(sRoot, "stubs", "XPressEntryService", "bin", "Debug", "net48", "XPressEntryService.exe")
        Dim psi As New ProcessStartInfo("mono", $"""{exe}"" --db ""{Path.Combine(Dir, "service.db")}"" --auth-port {AuthPort} --cert ""{Path.Combine(Dir, "cert.pfx")}"" --cert-password test") With {.UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        ' A service of another test project that took 29999 meanwhile ends this one at its start: wait and start again.
        Do
            WaitFor(Function() Not Listening(29999), 300)
            m_service = Process.Start(psi)
            WaitFor(Function() m_service.HasExited OrElse (Listening(29999) AndAlso Listening(AuthPort)))
            Thread.Sleep(1000)
        Loop While m_service.HasExited

        XPressEntryClient.My.Settings.ServiceHostName = "localhost"
        XPressEntryClient.My.Settings.AuthenticationPort = AuthPort
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If g_cXPEAPIService IsNot Nothing Then g_cXPEAPIService.CloseChannel()
            m_service.Kill()
            m_service.WaitForExit(5000)
        Catch
        End Try
        m_lock?.Stop()
        If m_trustFile IsNot Nothing Then File.Delete(m_trustFile)
        Try
            Directory.Delete(Dir, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
