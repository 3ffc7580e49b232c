Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher

<ServiceContract(Namespace:="http://ralvaria.com")>
Public Interface IProbe
    <OperationContract> Function Probe() As String
End Interface

''' <summary>
''' Answers whether the host's JWT authorization manager grants the call that reached it, and as whom.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class ProbeService
    Implements IProbe
    Public Manager As ServiceAuthorizationManager
    Public Function Probe() As String Implements IProbe.Probe
        Dim ctx = OperationContext.Current
        If Not Manager.CheckAccess(ctx) Then Return "denied"
        Return "granted " & CType(ctx.IncomingMessageProperties("LoggedInUserRoleData"), LoggedInUserRoleData).username
    End Function
End Class

<Collection("auth")>
Public Class WcfAuthorizationTests
    Private ReadOnly m_env As AuthEnvironment

    Public Sub New(env As AuthEnvironment)
        m_env = env
    End Sub

    <Fact>
    Public Sub AuthorizationManagerReadsTheClientsTokenHeader()
        ' On its own thread: Mono's ServiceHost.Open leaves an ambient transaction on the calling
        ' thread, and SQLite connections opened there afterwards fail.
        Task.Factory.StartNew(AddressOf HostAndCall, TaskCreationOptions.LongRunning).Wait()
    End Sub

    Private Sub HostAndCall()
        Dim address = $"net.tcp://127.0.0.1:{FreePort()}/probe"
        Dim svc As New ProbeService
        Using host As New ServiceHost(svc)
            host.AddServiceEndpoint(GetType(IProbe), New NetTcpBinding(SecurityMode.None), address)
            ' As the service host sets it up (014's cXPressReportsServiceHost does the same).
            host.Authorization.ServiceAuthorizationManager = New JwtServiceAuthorizationManager(cAuthService.JwtService)
            svc.Manager = host.Authorization.ServiceAuthorizationManager
            host.Open()
            Dim token As String = Nothing
            Dim factory As New ChannelFactory(Of IProbe)(New NetTcpBinding(SecurityMode.None), address)
            factory.Endpoint.Behaviors.Add(New JwtEndpointBehavior(Function() token))
            Dim channel = factory.CreateChannel()

            token = cAuthService.InitiateOAuthSession(New OAuthInitiateRequest With {.grant_type = "password", .username = "alice", .password = "admin-pw"}).AccessToken
            Assert.Equal("granted alice", channel.Probe())
            token = token.Substring(0, token.Length - 4) & "AAAA"
            Assert.Equal("denied", channel.Probe())
            token = Nothing
            ' Mono's WCF never calls the host's manager itself, so this call still reaches the service.
            Assert.Equal("denied", channel.Probe())
            factory.Close()
        End Using
    End Sub

End Class
