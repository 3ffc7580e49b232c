' Tests the fixture's WCF host. A host started on a free port uses the fixture certificate,
' answers the remote client with both connection strings, and closes its port on stop. A port
' already held by another listener makes StartHost return Nothing and logs an error.
Imports System.Net.Sockets

Public Class ServiceHostTests
    Implements IClassFixture(Of ReportsServiceFixture)

    Private ReadOnly f As ReportsServiceFixture

    Public Sub New(fixture As ReportsServiceFixture)
        f = fixture
    End Sub

    <Fact>
    Public Sub StartServesTheReportsApiWithTheCertificateAndStopClosesThePort()
        Dim iPort As Integer = FreePort()
        Dim host = f.StartHost(iPort)
        Assert.NotNull(host)
        Assert.Equal(f.Cert.Thumbprint, host.Credentials.ServiceCertificate.Certificate.Thumbprint)
        Dim client = ReportsServiceFixture.RemoteClient(iPort)
        Assert.Equal(f.ReportsConn, client.ConnectionString())
        Assert.Equal(f.AppConn, client.ReturnConnectionStringFromAppDB())
        f.Host.StopServiceHost()
        Assert.Equal(ServiceModel.CommunicationState.Closed, host.State)
        ' With the host closed, nothing listens on the port, so connecting fails.
        Assert.Throws(Of SocketException)(Sub()
                                               Dim c As New TcpClient("127.0.0.1", iPort)
                                           End Sub)
    End Sub

    <Fact>
    Public Sub AHostThatCannotOpenIsLoggedAsAnError()
        ' Port 0 lets the system pick a free port, and the started listener keeps it taken so the
        ' host cannot bind it.
        Dim l As New TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Try
            Assert.Null(f.StartHost(CType(l.LocalEndpoint, Net.IPEndPoint).Port))
            ' The fixture's log callback prefixes each message with its type and ": ".
            Assert.Contains(f.Log, Function(s) s.StartsWith(LOG_TYPE.Err.ToString & ": ERROR:"))
        Finally
            l.Stop()
        End Try
    End Sub
End Class
