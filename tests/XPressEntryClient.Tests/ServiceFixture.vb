Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The XPressEntry service stand-in (stubs/XPressEntryService) as its own process on net.tcp 29999 (the port the service
''' client connects to) and its /auth host on a free port, over a SQLite database with two logins, a handheld and a door.
''' 29999 is one port for every test project: a listener on 127.0.0.1:29989 holds it for this run (Mono keeps no file locks between processes), and a start that
''' finds it taken waits for it. The certificate has a
''' subject of its own each run, as cert-sync drops a new certificate whose subject one already in Mono's trust store has.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "xpe-client-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly AuthPort As Integer = FreePort()
    Public ReadOnly Db As cDb
    Public ReadOnly HandheldID As Integer
    Private ReadOnly m_lock As TcpListener
    Private m_service As Process
    Private ReadOnly m_trustFile As String

    Public Sub New()
        Directory.CreateDirectory(Dir)
        Run("openssl", $"req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /OU=XPressEntryClient.Tests/O={Guid.NewGuid():N}/CN=localhost -addext subjectAltName=DNS:localhost")
        Run("openssl", "pkcs12 -export -out cert.pfx -inkey key.pem -in cert.pem -passout pass:test -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        Run("cert-sync", "--user cert.pem")
        m_trustFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust", Run("openssl", "x509 -hash -noout -in cert.pem").Trim() & ".0")

        Dim sRoot = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(sRoot.FullName, "XPressEntry.sln"))
            sRoot = sRoot.Parent
        Loop
        Db = New cDb("Data Source=" & Path.Combine(Dir, "service.db"), DB_TYPES.Sqlite)
        For Each sFile In {"010_RalvariaAuthentication/db/auth_schema.sqlite.sql", "004_XPressEntry/db/xpressentry_schema.sqlite.sql"}
            For Each stmt In File.ReadAllText(Path.Combine(sRoot.FullName, sFile)).Split(";"c).Where(Function(q) q.Trim() <> "")
                Db.ExecuteNonQuery(stmt, Nothing)
            Next
        Next
        Dim sHash = BCrypt.Net.BCrypt.HashPassword("admin-pw").Replace("$2a$", "$2y$")
        Db.ExecuteNonQuery("INSERT INTO client_settings(id, startup_page, enabled_pages) VALUES (1, 4, '4;2')", Nothing)
        Db.ExecuteNonQuery("INSERT INTO roles(id, name, client_settings_id, is_admin, can_view_records) VALUES (1, 'Guard', 1, 0, 1)", Nothing)
        Db.ExecuteNonQuery("INSERT INTO users(id, first_name, last_name) VALUES (1, 'Alice', 'Guard')", Nothing)
        Db.ExecuteNonQuery("INSERT INTO logins(username, password, salt, encryption_method, role_id, user_id) VALUES ('alice', @p, '', 1, 1, 1), ('other', @p, '', 1, 1, 1)",
                           New List(Of Common.DbParameter) From {Db.NewDbParameter("@p", DbType.String, sHash)})
        Db.ExecuteNonQuery("INSERT INTO readers(name, guid, reader_type) VALUES ('HH-1', 'hh-1', 'handheld'), ('Door reader', 'dr-1', 'door')", Nothing)
        Db.ExecuteNonQuery("INSERT INTO doors(name) VALUES ('Front')", Nothing)
        HandheldID = NullToInteger(Db.GetDataTableBySQL("SELECT id FROM readers WHERE guid = 'hh-1'").Rows(0)(0))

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

        Dim exe = Path.Combine(sRoot.FullName, "stubs", "XPressEntryService", "bin", "Debug", "net48", "XPressEntryService.exe")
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

    Public Shared Sub WaitFor(cond As Func(Of Boolean), Optional iSeconds As Integer = 20)
        Dim dtUntil = DateTime.Now.AddSeconds(iSeconds)
        Do Until cond()
            If DateTime.Now > dtUntil Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Sub

    Private Shared Function Listening(iPort As Integer) As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", iPort)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Private Function Run(sFile As String, sArgs As String) As String
        Using p = Process.Start(New ProcessStartInfo(sFile, sArgs) With {.WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
            Dim out = p.StandardOutput.ReadToEndAsync()
            Dim err = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception($"{sFile} {sArgs}: {err}")
            Return out.Result
        End Using
    End Function

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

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
