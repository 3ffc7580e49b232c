' Stands in for the XPressEntry service program (not rebuilt). Starts the SQLite store, 010's cAuthService with its token
' service, the HTTPS /auth host and the net.tcp service host, then runs until it is stopped.
'   XPressEntryService.exe [--port 29999] [--auth-port 30001] [--db path.db] [--cert cert.pfx --cert-password pw]
'                          [--reports-port 29998] [--reports-db reports.db]  (014's reports service host, XPressEntryService.Reports.vb)
'                          [--twilio http://127.0.0.1:5055]  (the Twilio stand-in that DownloadSMSDataNow's Twilio calls go to)
' Without --cert it makes a certificate (openssl) next to the database.
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports Ralvaria.Authentication
Imports XPressEntry

Module Program
    Sub Main(args As String())
        ' Mono adds pool threads only slowly while the WCF, /auth and reports hosts hold them; the readers' requests wait for them.
        Threading.ThreadPool.SetMinThreads(32, 32)
        Dim opts As New Dictionary(Of String, String) From {{"port", "29999"}, {"auth-port", "30001"}, {"db", Path.Combine(Path.GetTempPath(), "xpressentry-service.db")}, {"cert", ""}, {"cert-password", ""}}
        For i = 0 To args.Length - 2 Step 2
            opts(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        Dim sRoot = FindRoot()
        Dim sConn = "Data Source=" & opts("db")
        Dim schemas = {"RalvariaAuthentication/db/auth_schema.sqlite.sql", "XPressEntry/db/xpressentry_schema.sqlite.sql", "RalvariaAlarms/db/alarms_schema.sqlite.sql"}
        XPressEntryService.m_store = New cDataStore(sConn, schemas.Select(Function(s) Path.Combine(sRoot, s)).Where(AddressOf File.Exists))
        XPressEntryService.LoadSettings()
        If opts.ContainsKey("twilio") Then XPressEntryService.m_sTwilioUrl = opts("twilio")

        If opts("cert") = "" Then
            Dim sDir = Path.GetDirectoryName(Path.GetFullPath(opts("db")))
            opts("cert") = Path.Combine(sDir, "xpressentry-service.pfx")
            opts("cert-password") = "xpressentry"
            If Not File.Exists(opts("cert")) Then
                Run("openssl", $"req -x509 -newkey rsa:2048 -nodes -keyout ""{sDir}/xpressentry-service.key"" -out ""{sDir}/xpressentry-service.pem"" -days 30 -subj /CN=localhost -addext subjectAltName=DNS:localhost")
                Run("openssl", $"pkcs12 -export -out ""{opts("cert")}"" -inkey ""{sDir}/xpressentry-service.key"" -in ""{sDir}/xpressentry-service.pem"" -passout pass:xpressentry -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
            End If
        End If
        Dim cert As New X509Certificate2(opts("cert"), opts("cert-password"), X509KeyStorageFlags.Exportable)

        Dim logger As Ralvaria.Utilities.Logging.WriteLogDelegate = Sub(sMsg, t, s) Console.WriteLine($"{t}: {sMsg}")
        Dim auth As New cAuthService(logger, sConn, DB_TYPES.Sqlite, cert)
        XPressEntryService.StartParts(logger)
        XPressEntryService.StartReports(logger, sConn, opts, cert)
        Dim authHost As New cAuthHost(CInt(opts("auth-port")), cert)
        authHost.Start()

        Dim binding As New NetTcpBinding(SecurityMode.Transport)
        binding.Security.Transport.ClientCredentialType = TcpClientCredentialType.None
        binding.MaxReceivedMessageSize = Integer.MaxValue
        Dim host As New ServiceHost(GetType(XPressEntryService), New Uri($"net.tcp://127.0.0.1:{opts("port")}/xpress_entry_api"))
        host.AddServiceEndpoint(GetType(IXPressEntryAPI), binding, "")
        host.Credentials.ServiceCertificate.Certificate = cert
        host.Authorization.ServiceAuthorizationManager = New JwtServiceAuthorizationManager(cAuthService.JwtService, logger)
        host.Open()
        Console.WriteLine($"XPressEntry service stand-in: net.tcp {opts("port")}, https /auth {opts("auth-port")}, store {opts("db")}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Sub Run(sFile As String, sArgs As String)
        Using p = Process.Start(New ProcessStartInfo(sFile, sArgs) With {.UseShellExecute = False, .RedirectStandardError = True})
            p.StandardError.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    Private Function FindRoot() As String
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until d.Parent Is Nothing OrElse File.Exists(Path.Combine(d.FullName, "XPressEntry.sln"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function
End Module
