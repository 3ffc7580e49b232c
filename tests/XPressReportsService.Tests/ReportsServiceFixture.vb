Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' An application database (users, and badge_activities of 004's schema) and a reports database made by InitializeXPressReports from the
''' default scripts, served by one cXPressReportsServiceHost; a test certificate made with openssl and the SMTP sink.
''' </summary>
Public Class ReportsServiceFixture
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "xpr_service_tests_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly AppConn As String, ReportsConn As String
    Public ReadOnly Log As New List(Of String)
    Public ReadOnly Host As cXPressReportsServiceHost
    Public ReadOnly Cert As X509Certificate2
    Public ReadOnly Sink As New SmtpSink.SmtpSinkServer()

    Public Sub New()
        Directory.CreateDirectory(Dir)
        AppConn = ApplicationDb(Dir)
        ReportsConn = "Data Source=" & Path.Combine(Dir, "reports.db")
        Host = New cXPressReportsServiceHost(Sub(sMsg, t, s)
                                                 SyncLock Log
                                                     Log.Add(t.ToString & ": " & sMsg)
                                                 End SyncLock
                                             End Sub)
        Dim sScripts As String = GetApplicationExecutablePath()
        Assert.True(Host.InitializeXPressReports(ReportsConn, "Sqlite", AppConn, "Sqlite", True, False, sScripts & "DefaultXPressReports.sql", sScripts & "DefaultXPressReportsReportFiles.sql", "", ""))
        Run(Dir, "openssl", "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj /CN=XPressEntryService")
        Run(Dir, "openssl", "pkcs12 -export -out cert.pfx -inkey key.pem -in cert.pem -passout pass:test -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        Cert = New X509Certificate2(Path.Combine(Dir, "cert.pfx"), "test", X509KeyStorageFlags.Exportable)
        Sink.Start()
        Host.SmtpServer = "127.0.0.1"
        Host.SmtpPort = Sink.Port
    End Sub

    ''' <summary>
    ''' Mono's WCF (ServiceHost.Open, a channel factory's CreateChannel) leaves an ambient transaction on the calling
    ''' thread, which keeps that thread's later SQLite writes uncommitted: hosts and clients are made on a thread of their own.
    ''' </summary>
    Public Shared Function OnOwnThread(Of T)(fn As Func(Of T)) As T
        Dim r As T = Nothing
        Dim th As New Thread(Sub() r = fn())
        th.Start()
        th.Join()
        Return r
    End Function

    Public Function StartHost(iPort As Integer) As ServiceModel.ServiceHost
        Return OnOwnThread(Function() Host.StartServiceHost(iPort, Cert))
    End Function

    ''' <summary>A desktop's remote XPressReports on the service at iPort, without a login.</summary>
    Public Shared Function RemoteClient(iPort As Integer) As XPressReports.XPressReports
        Return OnOwnThread(Function() New XPressReports.XPressReports("127.0.0.1", iPort, 1, "", "", "Tests", False, "XPressEntryService", Nothing, False))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.StopServiceHost()
        Sink.Stop()
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class
