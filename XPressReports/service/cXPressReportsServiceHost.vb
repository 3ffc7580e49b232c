' Hosts this XPressReports object itself as a single WCF service instance: StartServiceHost opens
' it and StopServiceHost closes it. Startup attaches a JWT authorization manager when the shared
' JwtService exists and raises the throttling limits. It then takes a certificate from the local
' machine store, or falls back to the one passed in, adds one IXPressReports endpoint on localhost
' at the given port and opens the host. Both WriteLog overloads forward to m_Logger, which the
' logger constructor sets, and do nothing when it is Nothing.
Imports System.ServiceModel
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel.Description
Imports System.Security.Cryptography
Imports Ralvaria.Authentication
Imports Ralvaria.Utilities.Logging

''' <summary>
''' Single instance with ConcurrencyMode.Multiple means one object serves all calls concurrently on
''' several threads, so any state in the base class sees concurrent access. Passing Me to
''' ServiceHost requires this Single mode.
''' </summary>
<System.ComponentModel.DesignerCategory("code"), ServiceModel.ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, _
                                IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class cXPressReportsServiceHost
    Inherits XPressReports

    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal Logger As WriteLogDelegate)
        MyBase.New()
        m_Logger = Logger
    End Sub

    Private XPressReportsServiceHost As ServiceHost = Nothing
    Public Sub StopServiceHost()
        ' Only an opened host is closed and cleared; a host in any other state stays referenced.
        If XPressReportsServiceHost IsNot Nothing AndAlso XPressReportsServiceHost.State = CommunicationState.Opened Then
            XPressReportsServiceHost.Close()
            XPressReportsServiceHost = Nothing
        End If
    End Sub
    Public Sub WriteLog(sMsg As String, Optional eType As EventLogEntryType = EventLogEntryType.Information)
        If m_Logger IsNot Nothing Then
            ' Every EventLogEntryType other than Information, including Warning, is logged as Err.
            If eType = EventLogEntryType.Information Then
                m_Logger(sMsg, LOG_TYPE.Info, LOG_SOURCE.Reports)
            Else
                m_Logger(sMsg, LOG_TYPE.Err, LOG_SOURCE.Reports)
            End If
        End If
    End Sub
    Public Sub WriteLog(sMsg As String, iType As LOG_TYPE, iSource As LOG_SOURCE)
        If m_Logger IsNot Nothing Then
            m_Logger(sMsg, iType, iSource)
        End If
    End Sub
    ''' <summary>
    ''' Returns the opened host, or Nothing when opening throws, in which case the error is logged
    ''' and the unopened host stays in the field. An already opened previous host is closed first.
    ''' </summary>
    Public Function StartServiceHost(ByVal iSSLPort As Integer, cert As X509Certificate2, Optional ByVal bUseWindowsAuth As Boolean = False) As ServiceHost
        If XPressReportsServiceHost IsNot Nothing AndAlso XPressReportsServiceHost.State = CommunicationState.Opened Then XPressReportsServiceHost.Close()
        XPressReportsServiceHost = New ServiceHost(Me)

        ' Configure JWT ServiceAuthorizationManager
        Dim authBehavior As ServiceAuthorizationBehavior = Nothing
        Dim shouldAddBehavior As Boolean = False

        ' An existing behavior is reused so it is added to the collection only once.
        authBehavior = XPressReportsServiceHost.Description.Behaviors.Find(Of ServiceAuthorizationBehavior)()
        If authBehavior Is Nothing Then
            authBehavior = New ServiceAuthorizationBehavior()
            shouldAddBehavior = True
        End If

        ' Without JwtService no custom manager is set, and the host opens without JWT checks.
        If cAuthService.JwtService IsNot Nothing Then
            authBehavior.ServiceAuthorizationManager = New JwtServiceAuthorizationManager(cAuthService.JwtService, AddressOf WriteLog)
            WriteLog("JWT ServiceAuthorizationManager configured", LOG_TYPE.Info, LOG_SOURCE.Services)
        Else
            WriteLog("JwtService not available, JWT authorization will not be enabled", LOG_TYPE.Warn, LOG_SOURCE.Services)
        End If

        If shouldAddBehavior Then
            XPressReportsServiceHost.Description.Behaviors.Add(authBehavior)
        End If

        Dim throttle As ServiceThrottlingBehavior = XPressReportsServiceHost.Description.Behaviors.Find(Of ServiceThrottlingBehavior)()
        If throttle Is Nothing Then
            throttle = New ServiceThrottlingBehavior()
        End If
        ' Fixed limits applied whether the behavior was found or newly created.
        throttle.MaxConcurrentCalls = 150
        throttle.MaxConcurrentInstances = 2000
        throttle.MaxConcurrentSessions = 2000
        ' Added only when absent, since a behavior found above is edited in place.
        If XPressReportsServiceHost.Description.Behaviors.Find(Of ServiceThrottlingBehavior)() Is Nothing Then XPressReportsServiceHost.Description.Behaviors.Add(throttle)

        ' Always true, so certificate selection runs on every start.
        If True Then

            'BUG: Will only find certs that were rubber stamped by MS, Thawte or Verisign. Not self signed certs.
            ' FIX?: We can add untrusted certs to the certificate store and try this part again?.
            ' http://stackoverflow.com/questions/25723396/adding-self-signed-certificate-as-trusted-root-via-coding

            Dim findType As X509FindType = X509FindType.FindBySubjectName
            Dim findName As String = "XPressEntryService"
            Dim certStoreName As StoreName = StoreName.My
            Dim certStoreLoc As StoreLocation = StoreLocation.LocalMachine

            Dim store As X509Store = New X509Store(certStoreName, certStoreLoc)
            store.Open(OpenFlags.ReadOnly)
            ' Matches on subject name with validOnly False, so expired or untrusted certificates
            ' also match, and the first match replaces any certificate passed in.
            Dim coll As X509CertificateCollection = store.Certificates.Find(findType, findName, False)
            store.Close()

            ' With no store match the passed-in certificate, if any, is used instead.
            If coll.Count = 0 Then
                WriteLog("Certificate Not Found", EventLogEntryType.Information)
                If cert IsNot Nothing Then

                    WriteLog("Certificate CREATED: " & cert.Issuer & " Subject: " & cert.Subject & " Thumb: " & cert.Thumbprint, EventLogEntryType.Information)
                    certStoreName = StoreName.My
                    certStoreLoc = StoreLocation.LocalMachine
                    findType = X509FindType.FindByThumbprint
                    findName = cert.Thumbprint
                End If
            Else
                cert = coll(0)
            End If

            ' With neither a store match nor a passed certificate, no service certificate is set.
            If cert IsNot Nothing Then

                ' Use MMC find and look in personal certs for CN=XPressEntryService and you will find a cert issued
                ' for this service, which you can then copy/paste into Other People
                ' BUT BE AWARE - this will be regenerated EVERY time and you want it locked to this
                ' specific server computer.  So you will need to re-copy it each time the server is rebooted.

                XPressReportsServiceHost.Credentials.ServiceCertificate.Certificate = cert
                WriteLog("Certificate for XPressReports Service set to Issuer: " & cert.Issuer & " Subject: " & cert.Subject & " Thumb: " & cert.Thumbprint, EventLogEntryType.Information)


            End If
        End If
        Dim loBind As ServiceModel.Channels.Binding
        ' The binding depends on bUseWindowsAuth, and the single endpoint always uses host name
        ' localhost with the given port.
        loBind = XPressReports.BuildBinding(bUseWindowsAuth)
        XPressReportsServiceHost.AddServiceEndpoint(GetType(IXPressReports), loBind, XPressReports.BuildEndpointURL("localhost", iSSLPort))

        ' Attached before Open so faults during opening are caught; the handler only writes to the
        ' console when a debugger is attached.
        AddHandler XPressReportsServiceHost.Faulted, AddressOf XPressEntryServiceHost_Faulted
        Try
            XPressReportsServiceHost.Open()
            Dim liEndpointText As String = ""
            ' Lists every endpoint's address and binding name, one per line, for the startup log.
            For Each endpoint In XPressReportsServiceHost.Description.Endpoints
                liEndpointText &= String.Format("{0} ({1})", endpoint.Address.ToString, endpoint.Binding.Name) & vbCrLf
            Next
            WriteLog("The XPressReports API service is running and is listening on:" & vbCrLf & liEndpointText, EventLogEntryType.Information)

            Return XPressReportsServiceHost
        Catch e As Exception
            WriteLog("ERROR:" & vbCrLf & e.Message & "Press any key to stop the service.", EventLogEntryType.Error)
        End Try
        Return Nothing
    End Function


    Private Sub XPressEntryServiceHost_Faulted(ByVal sender As Object, ByVal e As EventArgs)
        If System.Diagnostics.Debugger.IsAttached Then
            Console.WriteLine("The XPressEntryService host has faulted when starting up.")
        End If
    End Sub

End Class
