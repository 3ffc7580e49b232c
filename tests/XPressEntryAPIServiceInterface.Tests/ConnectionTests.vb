''' <summary>Connecting through 002 to the running service: login token, subscribe, ping, status events, a wrong token.</summary>
<Collection("service")>
Public Class ConnectionTests
    Private ReadOnly m_svc As ServiceFixture

    Public Sub New(svc As ServiceFixture)
        m_svc = svc
    End Sub

    <Fact>
    Public Sub ConnectsSubscribesAndReportsConnected()
        Using api = m_svc.NewClient("guard-1")
            Dim statuses As New List(Of XPressEntry.modXPEDataTypes.CONNECTION_STATUS)
            AddHandler api.OnServiceStatusChanged, Sub(b, st, s) If b Then statuses.Add(st)
            Dim sErr As String = ""
            Assert.Equal(XPressEntry.modXPEDataTypes.CONNECTION_STATUS.SERVICE_CONNECTED, api.CheckServiceConnection(True, sErr))
            Assert.True(api.Subscribed)
            Assert.Equal("alice", api.GetLoggedInRole().username)
            ' The running check (as the guard client starts it) reports the service connected.
            api.StartRunningCheck()
            WaitFor(Function() statuses.Contains(XPressEntry.modXPEDataTypes.CONNECTION_STATUS.AUTHENTICATED))
            api.StopRunningCheck()
        End Using
    End Sub

    <Fact>
    Public Sub ReconnectsAfterTheServiceRestarts()
        Using api = m_svc.NewClient("guard-restart")
            Dim sErr As String = ""
            Assert.Equal(XPressEntry.modXPEDataTypes.CONNECTION_STATUS.SERVICE_CONNECTED, api.CheckServiceConnection(True, sErr))
            m_svc.RestartService()
            ' Under Mono the dead channel stays Opened (its first ping waits out the 30 s send timeout): the failed check drops it,
            ' the next one connects and subscribes.
            WaitFor(Function() api.CheckServiceConnection(True, sErr) = XPressEntry.modXPEDataTypes.CONNECTION_STATUS.SERVICE_CONNECTED, 60)
            Assert.True(api.Subscribed)
        End Using
    End Sub

    <Fact>
    Public Sub WrongTokenIsNotTakenAsALogin()
        Dim forged As New Ralvaria.Authentication.LoginResult With {.Success = True, .AccessToken = m_svc.Login.AccessToken.Substring(0, m_svc.Login.AccessToken.Length - 4) & "AAAA"}
        Using api = m_svc.NewClient("forged", forged)
            ' Mono's WCF never calls the host's JwtServiceAuthorizationManager, so the call itself goes through
            ' (README); the service reads no login from the forged token.
            Assert.Null(api.GetLoggedInRole())
        End Using
    End Sub

    <Fact>
    Public Sub NoTokenRefusesToConnect()
        Using api = m_svc.NewClient("no-token", New Ralvaria.Authentication.LoginResult)
            Assert.Throws(Of System.ServiceModel.Security.MessageSecurityException)(Function() api.GetXPEAPIClient(False))
            ' A second call is refused as well, not answered by the client the first call left half built.
            Assert.Throws(Of System.ServiceModel.Security.MessageSecurityException)(Function() api.GetXPEAPIClient(False))
        End Using
    End Sub
End Class
