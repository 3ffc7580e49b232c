Imports System.Collections.Generic
Imports System.ServiceModel
Imports Ralvaria.Authentication
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XPressEntry

''' <summary>Each app or object needs to create a serviceclass that implements its own version of the IClient interface</summary> 
<CallbackBehaviorAttribute(IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Partial Public Class cXPressEntryAPIServiceInterface
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryEventsCallbacks, IRalvariaRFIDCallbacks, IDisposable

    Private _XPressEntryAPIClient As XPressEntryAPIClient = Nothing ' Service client for connecting to XPressEntry API.
    Private m_bSubscribed As Boolean = False 'Set to true when the application has subscribed to the service
    Protected Friend m_sClientName As String = ""
    'Need to store these in case anything changes with the password, etc.
    Protected Friend m_sServiceHostName As String = "localhost"
    Protected Friend _username As String = ""
    Protected Friend _password As String = ""
    Protected Friend _validateCertificate As Boolean = False
    Protected Friend _certificateIdentitiy As String = "XPressEntryService"
    Protected Friend _tokenManager As JwtTokenManager = Nothing
    Protected Friend _authPort As Integer = 30001

    Private m_cCheckIfServiceIsAvailable As cCheckIfServiceIsAvailable = Nothing
    Protected m_iOpenTimeout As Integer = 15
    Private m_bForceClose As Boolean = False 'Set on a close if we are closing the channel to the server in order to flush out an error state.  Just slightly quieter exception handling.

    Public Event OnMessageToClients As IXPressEntryAPI.OnMessageToClientsEventHandler Implements IXPressEntryAPI.OnMessageToClients
    Public Event OnReaderStatusChanged As IXPressEntryAPI.OnReaderStatusChangedEventHandler Implements IXPressEntryAPI.OnReaderStatusChanged
    Public Event OnReaderSetupOccurred As IXPressEntryAPI.OnReaderSetupOccurredEventHandler Implements IXPressEntryAPI.OnReaderSetupOccurred
    Public Event OnHandheldSetupNumberDevicesChanged As IXPressEntryAPI.OnHandheldSetupNumberDevicesChangedEventHandler Implements IXPressEntryAPI.OnHandheldSetupNumberDevicesChanged
    Public Event OnReaderDoorChanged As IXPressEntryAPI.OnReaderDoorChangedEventHandler Implements IXPressEntryAPI.OnReaderDoorChanged
    Public Event OnReaderStreamConnected As IXPressEntryAPI.OnReaderStreamConnectedEventHandler Implements IXPressEntryAPI.OnReaderStreamConnected
    Public Event OnReaderStreamDisconnected As IXPressEntryAPI.OnReaderStreamDisconnectedEventHandler Implements IXPressEntryAPI.OnReaderStreamDisconnected
    Public Event OnServerLogActivity As IXPressEntryAPI.OnServerLogActivityEventHandler Implements IXPressEntryAPI.OnServerLogActivity
    Public Event OnServiceStatusChanged As IXPressEntryAPI.OnServiceStatusChangedEventHandler Implements IXPressEntryAPI.OnServiceStatusChanged
    Public Event OnUpdateUIActuateRelay As IXPressEntryAPI.OnUpdateUIActuateRelayEventHandler Implements IXPressEntryAPI.OnUpdateUIActuateRelay
    Public Event OnUpdateUiFromFreedomBoardUpdated As IXPressEntryAPI.OnUpdateUiFromFreedomBoardUpdatedEventHandler Implements IXPressEntryAPI.OnUpdateUiFromFreedomBoardUpdated
    Public Event OnUpdateUIFromRFIDReaderChanges As IXPressEntryAPI.OnUpdateUIFromRFIDReaderChangesEventHandler Implements IXPressEntryAPI.OnUpdateUIFromRFIDReaderChanges
    Public Event OnEventModified As IXPressEntryAPI.OnEventModifiedEventHandler Implements IXPressEntryAPI.OnEventModified
    Public Event OnRFIDMessage As IXPressEntryAPI.OnRFIDMessageEventHandler Implements IXPressEntryAPI.OnRFIDMessage

    Public Property OpenTimeout As Integer
        Set(value As Integer)
            m_iOpenTimeout = value
        End Set
        Get
            Return m_iOpenTimeout
        End Get
    End Property

    Public ReadOnly Property Subscribed As Boolean
        Get
            Return m_bSubscribed
        End Get
    End Property
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="sHostName">Hostname or IP address of the XPressEntry Service.</param>
    ''' <param name="res">Login result holding the tokens to authenticate with.</param>
    ''' <param name="sClientName">Name to reference this client instance by on the WCF service.</param>
    ''' <param name="bValidateServiceCert">True to validate the XPress Entry Service Certificate against the NetTCP connection.</param>
    ''' <param name="sCertificateIdentity">Default hostname on the certificate.</param>
    ''' <param name="bUseTimer">Flag designating whether to use the timer to trigger status changed events.</param>
    Public Sub New(ByVal sHostName As String, ByVal res As Ralvaria.Authentication.LoginResult, ByVal sClientName As String,
                   ByVal bValidateServiceCert As Boolean, ByVal sCertificateIdentity As String,
                   Optional bUseTimer As Boolean = True, Optional ByVal iAuthPort As Integer = 30001)
        m_sServiceHostName = sHostName
        m_sClientName = sClientName
        _certificateIdentitiy = sCertificateIdentity
        _validateCertificate = bValidateServiceCert
        _authPort = iAuthPort
        _tokenManager = New JwtTokenManager(sHostName, iAuthPort, res)
        If bUseTimer Then
            m_cCheckIfServiceIsAvailable = New cCheckIfServiceIsAvailable(Me)
        End If
    End Sub
    ''' <summary>Start the periodic running check that checks whether the service is available and updates the status accordingly.  This is on by default.</summary>
    Public Sub StartRunningCheck()
        m_cCheckIfServiceIsAvailable = New cCheckIfServiceIsAvailable(Me)
    End Sub
    ''' <summary>
    ''' Stop the periodic running check that checks whether the service is available and updates the status accordingly.
    ''' It's recomended to turn the timer off when not running on the client and instead of using a callbcak to update from connectivity;  handle all of this internally and update datasets as needed</summary>
    Public Sub StopRunningCheck()
        If m_cCheckIfServiceIsAvailable IsNot Nothing Then
            m_cCheckIfServiceIsAvailable.StopRunning()
            m_cCheckIfServiceIsAvailable = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Checks whether the service is up and running and can be subscribed to.
    ''' This function tests whether the service is avaqilable and communicating on the port specified without doing a subscribe.
    ''' This can be used by an elevated client or by OnUserLoggedIn to see
    ''' </summary>
    ''' <param name="sErr">Error string in case the service is not available</param>
    ''' <param name="bLoggingIn">True if checking if XPressEntry Service is running during login.</param>
    ''' <returns>CONNECTION_STATUS showing whether the service is available for connection on this computer.</returns>
    Public Function CheckServiceConnection(ByVal bLoggingIn As Boolean, ByRef sErr As String) As modXPEDataTypes.CONNECTION_STATUS
        Dim iRet As modXPEDataTypes.CONNECTION_STATUS = modXPEDataTypes.CONNECTION_STATUS.NO_CONNECTION
        Try
            If bLoggingIn Then
                _XPressEntryAPIInstance(False).SilentPing() 'This will try to open the connection but won't subscribe;  effectively just seeing if the service is available
            Else
                _XPressEntryAPIInstance(True).SilentPing()
            End If
            iRet = modXPEDataTypes.CONNECTION_STATUS.SERVICE_CONNECTED
        Catch ex As System.ServiceModel.EndpointNotFoundException
            sErr = "Service Not Running"
            iRet = modXPEDataTypes.CONNECTION_STATUS.SERVICE_NOT_RUNNING
        Catch ex As System.ServiceModel.Security.MessageSecurityException
            If ex.Message.Contains("Identity check failed for outgoing message. The expected DNS identity of the remote endpoint") Then
                sErr = "Service Certificate Setup Error: " + ex.Message
                iRet = modXPEDataTypes.CONNECTION_STATUS.BAD_CERTIFICATE
            Else
                If ex.InnerException IsNot Nothing Then
                    If ex.InnerException.Message = "Unauthorized" Then
                        sErr = "Login details are incorrect, expired, or revoked."
                        iRet = modXPEDataTypes.CONNECTION_STATUS.BAD_LOGIN
                    ElseIf ex.InnerException.Message = "Forbidden" Then
                        sErr = "Too many invalid login attempts.  Try again in 30 seconds"
                        iRet = modXPEDataTypes.CONNECTION_STATUS.FREEDOM_LOCKED_OUT
                    ElseIf ex.InnerException.Message = "Internal Server Error" Then
                        'This is here to correctly capture this as an internal server error vs getting turned into a bad login error here
                        'Maybe at some point change this to a switch to add granularity here.
                        sErr = "Service not connected to database"
                    ElseIf ex.InnerException.Message = "Proxy Authentication Required" Then
                        iRet = modXPEDataTypes.CONNECTION_STATUS.AUTHENTICATION_REQUIRED
                    End If
                Else
                    sErr = modGeneral.GetExceptionText(ex, 25)
                End If
            End If
        Catch ex As TimeoutException
            sErr = "The Connection to the Server Timed Out.  Error: " + ex.Message() + vbNewLine + vbNewLine + modGeneral.GetExceptionText(ex, 20)
            iRet = modXPEDataTypes.CONNECTION_STATUS.TIMEOUT
            If _XPressEntryAPIClient IsNot Nothing AndAlso _XPressEntryAPIClient.State = CommunicationState.Opened Then _XPressEntryAPIClient.Abort()
        Catch ex As Exception
            sErr = "Error Connecting to the server: " + ex.Message() + vbNewLine + vbNewLine + modGeneral.GetExceptionText(ex, 20)
            If _XPressEntryAPIClient IsNot Nothing AndAlso _XPressEntryAPIClient.State = CommunicationState.Opened Then _XPressEntryAPIClient.Abort()
        End Try
        If iRet = modXPEDataTypes.CONNECTION_STATUS.SERVICE_CONNECTED Then
            sErr = "Success:  Service Connected"
        End If
        Return iRet
    End Function

    ''' <summary>
    ''' Set optional certificate validation on the SSL connection between the client and server.
    ''' </summary>
    ''' <param name="sHostName">Hostname or IP address of the XPressEntry Service.</param>
    ''' <param name="jwt">Token to connect with.</param>
    ''' <param name="bValidate">True to validate the XPress Entry Service Certificate against the NetTCP connection.</param>
    ''' <param name="sCertID">Default hostname on the certificate.</param>
    Public Sub SetServiceConnectionDetails(ByVal sHostName As String, jwt As String, ByVal bValidate As Boolean, ByVal sCertID As String)
        If _tokenManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(jwt) Then _tokenManager.UpdateTokens(New Ralvaria.Authentication.LoginResult With {.Success = True, .AccessToken = jwt})
        If m_sServiceHostName <> sHostName OrElse bValidate <> _validateCertificate OrElse sCertID <> _certificateIdentitiy Then
            _certificateIdentitiy = sCertID
            _validateCertificate = bValidate
            m_sServiceHostName = sHostName
            If _XPressEntryAPIClient IsNot Nothing Then
                Try
                    'Close it if has opened.  This will be reset by _XPressEntryAPIInstance as soon as we need anything.
                    m_bForceClose = True
                    If _XPressEntryAPIClient.State = CommunicationState.Opened Then
                        _XPressEntryAPIClient.Close()
                    Else
                        _XPressEntryAPIClient.Abort()
                    End If
                Finally
                    _XPressEntryAPIClient = Nothing
                End Try
            End If
        End If
    End Sub

    Public Function RefreshTokenIfNeeded() As Boolean
        If _tokenManager Is Nothing Then Return False
        Return _tokenManager.RefreshIfNeeded()
    End Function

    Public Function IsAuthExpired() As Boolean
        If _tokenManager Is Nothing Then Return False
        Return _tokenManager.IsAuthExpired
    End Function

    Public Sub UpdateTokens(res As Ralvaria.Authentication.LoginResult)
        If _tokenManager Is Nothing OrElse res Is Nothing Then Return
        _tokenManager.UpdateTokens(res)
    End Sub

    ''' <summary>Close the client connection.  CLient will automatically reopen if you invoke the client again</summary>
    Public Sub CloseCientConnection()
        If _XPressEntryAPIClient IsNot Nothing Then
            Try
                If _XPressEntryAPIClient.State = CommunicationState.Opened Then
                    _XPressEntryAPIClient.Close()
                Else
                    _XPressEntryAPIClient.Abort()
                End If
            Finally
                'Errors all handled in client initialization
                _XPressEntryAPIClient = Nothing
            End Try
        End If
    End Sub
    ''' <summary>Open the client connection if not already done and return a reference to the client.</summary>
    Private Function _XPressEntryAPIInstance(Optional ByVal bCheckingClientStatus As Boolean = False) As IXPressEntryAPI
        If _XPressEntryAPIClient IsNot Nothing Then
            If _XPressEntryAPIClient.State = CommunicationState.Faulted OrElse _XPressEntryAPIClient.State = CommunicationState.Closed OrElse _XPressEntryAPIClient.State = CommunicationState.Closing Then
                m_bForceClose = True
                _XPressEntryAPIClient.Abort()
                _XPressEntryAPIClient.Close()
                _XPressEntryAPIClient = Nothing 'Reset it so it gets re-created
            End If
        End If

        If _XPressEntryAPIClient Is Nothing Then
            Dim binding = New NetTcpBinding()
            binding.Security.Transport.ClientCredentialType = TcpClientCredentialType.None
            binding.Security.Message.ClientCredentialType = MessageCredentialType.None
            binding.Security.Mode = SecurityMode.Transport
            'Make these large so the transfer of stuff into the XPEClientAPI doesn't fail when transmitting large streams of data.
            binding.MaxReceivedMessageSize = Int32.MaxValue

            System.Net.ServicePointManager.DefaultConnectionLimit = 200
            'Technically trying to open the channel with each call (where the datasets change regularly) is bad practice in COM.  But there really isn't a way around it.
            'The setting here shortens the time-out from the default in the client to a really short default.  With sleepy processors and dozens(!) of round-trip calls to get a dataset, the timeout needed to be set
            'appropriately above because there were dozens of people on an existing channel.
            'The timeout defaults to 15 seconds, but can be ovverridden by the client before the client is officially implemented for a much longer period.  Particularly, the Import system function
            'opens and closes the channel multiple times during the import, so is given a longer time out for port opening.
            If m_iOpenTimeout > 0 Then
                binding.OpenTimeout = New System.TimeSpan(0, 0, m_iOpenTimeout)
            Else
                binding.OpenTimeout = New System.TimeSpan(0, 0, 15)
            End If
            'close, send and receieve timeouts are determined by the client.
            'Make these short so we don't get into a deadlock with the server on the UI thread if we make a application call to the server when it is restarting.
            'Send and receive are separate calls that let us configure things before we make an actual call.  Close is called literally to close the channel 
            binding.CloseTimeout = New System.TimeSpan(0, 0, 30)
            binding.SendTimeout = New System.TimeSpan(0, 0, 30)
            binding.ReceiveTimeout = New System.TimeSpan(0, 0, 30)

            'Removing inactivity timeout causes problems on the server and causes new connections to fail with a message about too few available RPC handles on the server.
            'This is tied to the sync engine taking a long time to process a network cycle over a wide area network (<10 seconds)
            'I think if we want to have a liveness check we should use a callback to start or we should use yield so it's continuously running.
            'For now, I'll just set the in activity timeout to be really long because we don't want the subscription to die just because communication is disrupted to a remote site.
            'Removing reliable session causes the session keep alive to fail on some customer servers (probably behind SSL proxies).
            'I'm still looking for why, but it's probably a firewall/proxy that closes connections quickly or a network setting with long timeouts...
            'Require network connections to be continuous otherwise Windows power management will time them out.
            'Mono's NetTcpBinding has no reliable session (ReliableSession is Nothing there).
            If binding.ReliableSession IsNot Nothing Then
                binding.ReliableSession.Enabled = True
                binding.ReliableSession.Ordered = True
                'Make this really long so that it doesn't timeout if someone clicks a button on the client but doesn't get through to the server for a minute on the client
                binding.ReliableSession.InactivityTimeout = New System.TimeSpan(0, 0, 25)
            End If

            Dim _addr As EndpointAddress = Nothing
            If Not _validateCertificate Then
                'This is important because if the server certificate gets updated but the hostname stays the same, 
                'we want the client machine to not barf
                _addr = New EndpointAddress(New Uri($"net.tcp://{m_sServiceHostName}:29999/xpress_entry_api"),
                        EndpointIdentity.CreateDnsIdentity(_certificateIdentitiy),
                        New System.ServiceModel.Channels.AddressHeader() {}
                )
            Else
                _addr = New EndpointAddress(String.Concat("net.tcp://", m_sServiceHostName, ":29999/xpress_entry_api"))
            End If

            'Create a new instance of an Event interface and bind it to the XPress Entry API Client.
            _XPressEntryAPIClient = New XPressEntryAPIClient(Me, binding, _addr)
            If _validateCertificate Then
                _XPressEntryAPIClient.ChannelFactory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = System.ServiceModel.Security.X509CertificateValidationMode.PeerOrChainTrust
            Else
                _XPressEntryAPIClient.ChannelFactory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = System.ServiceModel.Security.X509CertificateValidationMode.None
            End If
            _XPressEntryAPIClient.ChannelFactory.Credentials.SupportInteractive = True 'Enables the client's username/password to be used to link to windows username and Id clients monitoring ports and network traffic for proper context
            m_bForceClose = False 'IF the channel closes, also reset this flag so that if there is a fault or closure and it closes or fails to open, we know that it forcably closed.

            ' Attach the JWT token as an endpoint behavior if we have one
            If _tokenManager IsNot Nothing AndAlso _tokenManager.HasToken Then
                _XPressEntryAPIClient.ChannelFactory.Endpoint.EndpointBehaviors.Add(_tokenManager.CreateBehavior())
            ElseIf Not bCheckingClientStatus Then
                ' No token is present, so we can't authenticate to the service.
                ' The only case where we can do this is when we are checking the client status, which can skip the authentication
                ' The client is dropped, so the next call builds it again rather than opening it without the token behavior or handlers.
                _XPressEntryAPIClient = Nothing
                Throw New System.ServiceModel.Security.MessageSecurityException("JWT token is missing or empty", New Exception("Unauthorized"))
            End If

            'Add events in the case we need to handle disconnect and subscribe.
            AddHandler _XPressEntryAPIClient.ChannelFactory.Closed, AddressOf ConnectionToServer_Closed
            'When closed we need to see this so that we can handle it and set the subscribe flag.
            AddHandler _XPressEntryAPIClient.ChannelFactory.Faulted, AddressOf ConnectionToServer_Faulted
        End If
        'Make sure the channel is open
        If _XPressEntryAPIClient.State <> CommunicationState.Opened AndAlso
            _XPressEntryAPIClient.State <> CommunicationState.Opening Then
            'Open the channel
            If _XPressEntryAPIClient.State <> CommunicationState.Opened Then _XPressEntryAPIClient.Open()
            'If we didn't invoke this through the ping for a silent success, then try to subscribe
            If Not bCheckingClientStatus Then
                SubscribeClient(m_sClientName)
            End If
        End If
        Return _XPressEntryAPIClient
    End Function
    ''' <summary>Get a cached instance of the XPressEntry service client API.  This manages connect and disconnect.  This connects to the service, but does not subscribe.</summary>
    Public Function GetXPEAPIClient(ByVal bCheckingClientStatus As Boolean) As IXPressEntryAPI
        Return _XPressEntryAPIInstance(bCheckingClientStatus)
    End Function
    ''' <summary>If a connection is closed on the channel, note it.  It's not necessary to do anything here as the subscription is removed.</summary>
    ''' <param name="sender">System object sending the message.</param>
    ''' <param name="e">Event arguments.</param>
    ''' <remarks></remarks>
    Protected Friend Sub ConnectionToServer_Closed(ByVal sender As Object, ByVal e As EventArgs)
        m_bSubscribed = False
        If Not m_bForceClose Then
            SetTimerAndStatusChanged("Service Connection Closed", modXPEDataTypes.CONNECTION_STATUS.NO_CONNECTION, False)
        End If
    End Sub
    ''' <summary>If the connection is faulted, note it.  It's not necessary to do anything here as the subscription is removed.</summary>
    ''' <param name="sender">System object sending the message.</param>
    ''' <param name="e">Event arguments.</param>
    ''' <remarks></remarks>
    Protected Friend Sub ConnectionToServer_Faulted(ByVal sender As Object, ByVal e As EventArgs)
        m_bSubscribed = False
        If Not m_bForceClose Then
            SetTimerAndStatusChanged("Service Connection Faulted", modXPEDataTypes.CONNECTION_STATUS.NO_CONNECTION, False)
        End If
    End Sub
    ''' <summary>Register the service client and XPress Entry Service Event Client if both are listening.  Need this to be able to introduce to automate testing scripts.</summary>
    ''' <param name="sName">Name of the connecting service client.</param>
    ''' <remarks></remarks>
    Public Sub SubscribeClient(ByVal sName As String) Implements IXPressEntryCommonAPI.SubscribeClient
        _XPressEntryAPIClient.SubscribeClient(sName)
        m_bSubscribed = True
        SetTimerAndStatusChanged("Service Connected", modXPEDataTypes.CONNECTION_STATUS.SERVICE_CONNECTED, True)
    End Sub
    ''' <summary>Setup the timer and change the status anytime an event happens to ensure the status is updated.</summary>
    ''' <param name="sMsg">Error message or describe the state.  Also used in logging.</param>
    ''' <param name="iConnectedStatus">State of the client connection</param>
    ''' <param name="bConnected">Flag variable for the connection</param>
    ''' <remarks></remarks>
    Private Sub SetTimerAndStatusChanged(ByVal sMsg As String, ByVal iConnectedStatus As modXPEDataTypes.CONNECTION_STATUS, ByVal bConnected As Boolean)
        m_bSubscribed = bConnected
        RaiseEvent OnServiceStatusChanged(m_bSubscribed, iConnectedStatus, sMsg)
    End Sub

    ''' <summary>Raises the status changed event to make it be a public event between namespaces.</summary>
    ''' <remarks></remarks>
    Public Sub RaiseOnServiceStatusChanged(ByVal bConnected As Boolean, ByVal iConnectedStatus As modXPEDataTypes.CONNECTION_STATUS, ByVal sMsg As String)
        Static s_ConnectedStatus As modXPEDataTypes.CONNECTION_STATUS = modXPEDataTypes.CONNECTION_STATUS.SERVICE_NOT_RUNNING

        'Raise an event to the API parent in case it is on re-connect request.
        RaiseEvent OnServiceStatusChanged(bConnected, iConnectedStatus, sMsg)
        'Resubscribe if it was originally subscribed but the server was terminated.  Ensures that we are truly back online.
        If iConnectedStatus = modXPEDataTypes.CONNECTION_STATUS.AUTHENTICATION_REQUIRED AndAlso m_bSubscribed Then
            _XPressEntryAPIInstance().SubscribeClient(m_sClientName)
        End If
        'Set the status in the internal class variable
        s_ConnectedStatus = iConnectedStatus
    End Sub
    ''' <summary>Unsubscribe from the service.</summary>
    ''' <remarks></remarks>
    Public Sub UnsubscribeClient() Implements IXPressEntryCommonAPI.UnsubscribeClient
        Try
            'Only unsubscribe if a subscribe is fired and it works.
            If m_bSubscribed Then
                If _XPressEntryAPIClient IsNot Nothing AndAlso _XPressEntryAPIClient.State = CommunicationState.Opened Then _XPressEntryAPIClient.UnsubscribeClient()
            End If
        Catch ex As Exception
            'May need to catch any errors here.  However, unsubscribe should fail if we have a server port issue
        End Try
        SetTimerAndStatusChanged("Service Disconnected", modXPEDataTypes.CONNECTION_STATUS.NO_CONNECTION, False)
    End Sub
    ''' <summary>
    ''' Close the channel.  Unsubscribe first in case a channel is not already autocreated.
    ''' </summary>
    Public Sub CloseChannel()
        If _XPressEntryAPIClient IsNot Nothing Then
            If _XPressEntryAPIClient.State = CommunicationState.Opened Then
                Try
                    'Try to unsubscribe in case this was an abberant close rather than a CW close
                    _XPressEntryAPIClient.UnsubscribeClient()
                Catch ex As Exception
                    'May need to catch any errors here.  However, unsubscribe should fail if we have a server port issue
                End Try
                Try
                    _XPressEntryAPIClient.Close()
                Catch ex As TimeoutException
                    Console.WriteLine(ex.Message)
                    _XPressEntryAPIClient.Abort()
                Catch ex As CommunicationException
                    Console.WriteLine(ex.Message)
                    _XPressEntryAPIClient.Abort()
                Catch ex As Exception
                    _XPressEntryAPIClient.Abort()
                    Throw ex
                End Try
            Else
                _XPressEntryAPIClient.Abort()
            End If
            _XPressEntryAPIClient = Nothing
        End If
    End Sub

    Public Sub AlarmEvents(lstAlarms As List(Of AlarmActivityData), iQueueCount As Integer) Implements IXPressEntryAPICallbacks.AlarmEvents
        RaiseEvent OnAlarmEvents(lstAlarms, iQueueCount)
    End Sub

    Public Sub UpdateUIFromRFIDReaderChanges(iConnectionStatus As Integer, localId As Integer) Implements IRalvariaRFIDCallbacks.UpdateUIFromRFIDReaderChanges
        RaiseEvent OnUpdateUIFromRFIDReaderChanges(iConnectionStatus, localId)
    End Sub

    Public Sub UpdateUIActuateRelay(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String) Implements IRalvariaRFIDCallbacks.UpdateUIActuateRelay
        RaiseEvent OnUpdateUIActuateRelay(iRFIDReaderID, bSuccess, bOn, iPort, sErr)
    End Sub

    Public Sub UpdateUiFromFreedomBoardUpdated(iRFID As Integer, iBadges As Integer, iBadgelength As Integer, iCurrentIndex As Integer) Implements IRalvariaRFIDCallbacks.UpdateUiFromFreedomBoardUpdated
        RaiseEvent OnUpdateUiFromFreedomBoardUpdated(iRFID, iBadges, iBadgelength, iCurrentIndex)
    End Sub
    Public Sub DataManagerLoggedEvent(ByVal sender As Object, DMGuid As Guid, ByVal sEvent As String, lvl As LOG_TYPE) Implements IXPressEntryAPICallbacks.DataManagerLoggedEvent
        RaiseEvent OnDataManagerLoggedEvent(sender, DMGuid, sEvent, lvl)
    End Sub
    ''' <summary>Raises the log activity event on this service as an event declared here.</summary>
    ''' <param name="sEvent">Audit trail message</param>
    ''' <remarks></remarks>
    Public Sub LetsEncryptLoggedEvent(ByVal sEvent As String, ByVal lvl As LOG_TYPE) Implements IXPressEntryAPICallbacks.LetsEncryptLoggedEvent
        RaiseEvent OnLetsEncryptLoggedEvent(sEvent, lvl)
    End Sub

    Public Sub MessageToClients(ByVal sMsg As String) Implements IXPressEntryAPICallbacks.MessageToClients
        RaiseEvent OnMessageToClients(sMsg)
    End Sub
    ''' <summary>Raises the Zone occupancy event if an occupancy count changed.</summary>
    ''' <remarks></remarks>
    Public Sub ZoneOccupanciesChanged() Implements IXPressEntryAPICallbacks.ZoneOccupanciesChanged
        RaiseEvent OnZoneOccupanciesChanged()
    End Sub
    ''' <summary>Raises the event for if users move to a new zone.</summary>
    ''' <remarks></remarks>
    Public Sub UserZoneChanged(lst As List(Of UserLastZoneData)) Implements IXPressEntryAPICallbacks.UserZoneChanged
        RaiseEvent OnUserZoneChanged(lst)
    End Sub

    Public Sub ServerLogActivity(lstLM As List(Of LogEntry)) Implements IXPressEntryAPICallbacks.ServerLogActivity
        RaiseEvent OnServerLogActivity(lstLM)

    End Sub

    Public Sub SyncStatusChange(DMGuid As Guid, st As SyncType, ByVal bRunning As Boolean, ByVal bupdatedone As Boolean) Implements IXPressEntryAPICallbacks.SyncStatusChange
        RaiseEvent OnSyncStatusChange(DMGuid, st, bRunning, bupdatedone)
    End Sub
    Public Sub ReaderStreamConnected(rData As ReaderData) Implements IXPressEntryAPICallbacks.ReaderStreamConnected
        RaiseEvent OnReaderStreamConnected(rData)

    End Sub

    Public Sub ReaderStreamDisconnected(rData As ReaderData) Implements IXPressEntryAPICallbacks.ReaderStreamDisconnected
        RaiseEvent OnReaderStreamDisconnected(rData)

    End Sub

    Public Sub ReaderStatusChanged(lst As List(Of ReaderStatusData)) Implements IXPressEntryAPICallbacks.ReaderStatusChanged
        RaiseEvent OnReaderStatusChanged(lst)
    End Sub

    Public Sub ReaderSetupOccurred(rdr As ReaderData) Implements IXPressEntryAPICallbacks.ReaderSetupOccurred
        RaiseEvent OnReaderSetupOccurred(rdr)

    End Sub

    Public Sub HandheldSetupNumberDevicesChanged(iCount As Integer) Implements IXPressEntryAPICallbacks.HandheldSetupNumberDevicesChanged
        RaiseEvent OnHandheldSetupNumberDevicesChanged(iCount)
    End Sub

    Public Sub ReaderDoorChanged(rdr As ReaderData) Implements IXPressEntryAPICallbacks.ReaderDoorChanged
        RaiseEvent OnReaderDoorChanged(rdr)

    End Sub

    Public Sub DataUpdatedFromDataManagerOrImport(ht As Hashtable) Implements IXPressEntryAPICallbacks.DataUpdatedFromDataManagerOrImport
        RaiseEvent OnDataUpdatedFromDataManagerOrImport(ht)

    End Sub

    Public Sub RFIDMessage(ByVal logLevel As LOG_TYPE, ByVal sMsg As String, ByVal sIPAndPort As String, ByVal iRFIDType As Integer, ByVal iReaderID As Integer) Implements IRalvariaRFIDCallbacks.RFIDMessage
        RaiseEvent OnRFIDMessage(logLevel, sMsg, sIPAndPort, iRFIDType, iReaderID)
    End Sub
#Region " IDisposable Support "
    ''' <summary>Dispose and unsubscribe.</summary>
    ''' <remarks></remarks>
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If m_cCheckIfServiceIsAvailable IsNot Nothing Then m_cCheckIfServiceIsAvailable.StopRunning()
                If m_bSubscribed Then
                    If _XPressEntryAPIClient IsNot Nothing AndAlso _XPressEntryAPIClient.State = CommunicationState.Opened Then _XPressEntryAPIClient.UnsubscribeClient()
                End If
                If _XPressEntryAPIClient IsNot Nothing AndAlso _XPressEntryAPIClient.State = CommunicationState.Opened Then
                    _XPressEntryAPIClient.Close()
                    _XPressEntryAPIClient = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#End Region
End Class
