Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' What the test fixtures share, linked into each test project that needs it: waiting for a condition, ports, running a
''' command, the repository's root and the XPressEntry application database the reports read.
''' </summary>
Public Module TestSupport
    Public Sub WaitFor(cond As Func(Of Boolean), Optional iSeconds As Integer = 30)
        Dim dtUntil As Date = DateTime.Now.AddSeconds(iSeconds)
        Do Until cond()
            If DateTime.Now > dtUntil Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Sub

    Public Function Listening(iPort As Integer) As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", iPort)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>Runs the command in sDir and answers what it printed; a command that fails throws with its error output.</summary>
    Public Function Run(sDir As String, sFile As String, sArgs As String) As String
        Using p = Process.Start(New ProcessStartInfo(sFile, sArgs) With {.WorkingDirectory = sDir, .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
            Dim out = p.StandardOutput.ReadToEndAsync()
            Dim sErr As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception($"{sFile} {sArgs}: {sErr}")
            Return out.Result
        End Using
    End Function

    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim iPort As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return iPort
    End Function

    Public Function FindRoot() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(d.FullName, "XPressEntry.sln"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function

    ''' <summary>The XPressEntry application database that the reports read, made in sDir: users, and badge_activities of
    ''' 004's schema; two users, one activity of today and one of 400 days ago.</summary>
    Public Function ApplicationDb(sDir As String) As String
        Dim sConn As String = "Data Source=" & Path.Combine(sDir, "app.db")
        Dim db As New Ralvaria.Utilities.cDb(sConn, Ralvaria.Utilities.DB_TYPES.Sqlite)
        db.ExecuteNonQuery("CREATE TABLE users (id INTEGER PRIMARY KEY, first_name TEXT, last_name TEXT)", Nothing)
        For Each sStmt In File.ReadAllText(Path.Combine(FindRoot(), "XPressEntry", "db", "xpressentry_schema.sqlite.sql")).Split(";"c).Where(Function(q) q.Trim() <> "")
            db.ExecuteNonQuery(sStmt, Nothing)
        Next
        db.ExecuteNonQuery("INSERT INTO users (first_name, last_name) VALUES ('Ada', 'Lovelace'), ('Alan', 'Turing')", Nothing)
        db.ExecuteNonQuery("INSERT INTO badge_activities (user_id, timestamp, message) VALUES (1, datetime('now', 'localtime'), 'Entry, Gate A'), (2, datetime('now', 'localtime', '-400 days'), 'Exit')", Nothing)
        Return sConn
    End Function
End Module
