' Runs the XPressEntry service executable under Mono with its auth host and reports host on free
' ports, then checks XPressReports in remote mode against it. The fixture builds the service's
' SQLite database from the authentication schema with one admin login. It then starts the process
' and waits for both hosts to listen before any test runs. The test builds the remote client, then
' reads the connection strings, the login token and report rows through the service.
Imports System.Net

''' <summary>
''' The XPressEntry service stand-in (stubs/XPressEntryService) run as its own process on free ports, as the service
''' starting the reports host; its database made from 010's schema with one login.
''' </summary>
Public Class ServiceStandInFixture
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "xpr_remote_tests_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly AuthPort As Integer = FreePort(), ReportsPort As Integer = FreePort()
    Private ReadOnly m_service As Process

    Public Sub New()
        Directory.CreateDirectory(Dir)
        Dim sRoot As String = FindRoot()
        Dim db As New cDb("Data Source=" & Path.Combine(Dir, "service.db"), DB_TYPES.Sqlite)
        For Each stmt In File.ReadAllText(Path.Combine(sRoot, "RalvariaAuthentication", "db", "auth_schema.sqlite.sql")).Split(";"c).Where(Function(q) q.Trim() <> "")
            db.ExecuteNonQuery(stmt, Nothing)
        Next
        db.ExecuteNonQuery("INSERT INTO roles(id, name, is_admin) VALUES (1, 'Admin', 1)", Nothing)
        db.ExecuteNonQuery("INSERT INTO users(id, first_name, last_name) VALUES (1, 'Alice', 'Admin')", Nothing)
        ' The stored hash takes the $2y$ prefix rather than the library's $2a$.
        db.ExecuteNonQuery("INSERT INTO logins(username, password, salt, encryption_method, role_id, user_id) VALUES ('alice', @p, '', 1, 1, 1)",
                           New List(Of Common.DbParameter) From {db.NewDbParameter("@p", DbType.String, BCrypt.Net.BCrypt.HashPassword("admin-pw").Replace("$2a$", "$2y$"))})
        Dim exe = Path.Combine(sRoot, "stubs", "XPressEntryService", "bin", "Debug", "net48", "XPressEntryService.exe")
        ' The service's own port is also a free one, so this run doesn't contend for a fixed port.
        Dim psi As New ProcessStartInfo("mono", $"""{exe}"" --db ""{Path.Combine(Dir, "service.db")}"" --port {FreePort()} --auth-port {AuthPort} --reports-port {ReportsPort} --reports-db ""{Path.Combine(Dir, "xpressreports.db")}""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        m_service = Process.Start(psi)
        ' Reading the redirected output keeps the pipe from filling and stalling the service.
        m_service.BeginOutputReadLine()
        WaitFor(Function() Listening(AuthPort) AndAlso Listening(ReportsPort), 60)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            m_service.Kill()
            ' Waiting for exit means the service no longer holds the database when the folder is
            ' removed.
            m_service.WaitForExit()
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class

Public Class RemoteModeTests
    Implements IClassFixture(Of ServiceStandInFixture)

    Private ReadOnly f As ServiceStandInFixture

    Public Sub New(fixture As ServiceStandInFixture)
        f = fixture
    End Sub

    ''' <summary>The desktop's remote mode (modGlobals): the remote constructor with the saved service settings.</summary>
    <Fact>
    Public Sub RemoteModeLogsInAtTheAuthHostAndReadsTheConnectionStringsThroughTheService()
        Dim client = ReportsServiceFixture.OnOwnThread(Function() New XPressReports.XPressReports("localhost", f.ReportsPort, f.AuthPort, "alice", "admin-pw", "XPressReports.exe", False, "XPressEntryService", Nothing, False))
        ' Both connection strings match the paths the fixture passed as --reports-db and --db.
        Assert.Equal("Data Source=" & Path.Combine(f.Dir, "xpressreports.db"), client.ConnectionString())
        Assert.Equal("Data Source=" & Path.Combine(f.Dir, "service.db"), client.ReturnConnectionStringFromAppDB())
        ' m_sToken is private, so reflection reads the token that the login stored.
        Dim sToken = CStr(GetType(XPressReports.XPressReports).GetField("m_sToken", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(client))
        ' A JWT has three parts split by dots.
        Assert.Equal(3, sToken.Split("."c).Length)
        Assert.Equal(2, client.GetDataTableBySQL("SELECT id FROM xpr_reports").Rows.Count)
        ' A wrong password stops the call with the error of the login (401), and nothing is read.
        Dim refused = ReportsServiceFixture.OnOwnThread(Function() New XPressReports.XPressReports("localhost", f.ReportsPort, f.AuthPort, "alice", "wrong-pw", "XPressReports.exe", False, "XPressEntryService", Nothing, False))
        ' Building the client with a wrong password doesn't fail; the failure shows only at the
        ' first call, as a WebException.
        Assert.Throws(Of Net.WebException)(Function() refused.ConnectionString())
    End Sub
End Class
