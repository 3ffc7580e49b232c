' Drives an Impinj reader through the Octane SDK from a background thread started by the
' constructor, and reports connection changes and tag batches through the base class's Raise
' methods. ImpinjLoop waits until ReaderIsAvailable succeeds, then connects through
' CreateReaderAndHandlers and ApplySettings; after enough failed attempts it reboots the reader
' over SSH. The SDK's TagsReported event pushes tags into the concurrent queue tagsSeen, and the
' loop drains that queue into clsRFIDTag lists once per tag collection interval. The
' ConnectionLost event and the ReapplySettings property each force a reconnect on the next pass.
' Close stops the loop and waits up to ten seconds for it to finish.
Imports System
Imports System.Collections.Concurrent
Imports Impinj.OctaneSdk
Imports System.Threading
Imports System.Security.Cryptography
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Public Class clsImpinjRFID
    Inherits cBaseRFIDClass
    Private m_sReaderName As String
    Private m_bTCPState As Boolean
    Private m_bFoundTags As Boolean
    Private m_bThreadDone As Boolean = False
    ''' <summary>
    ''' Starts at DateTime.MinValue, so the first queued tags are flushed on the first pass that
    ''' sees them.
    ''' </summary>
    Private m_dtLastProcessed As DateTime

    Private _thread As Thread
    Private m_Reader As ImpinjReader

    ''' <summary>
    ''' The number of counted failures in iPingFailCount that triggers an SSH reboot; a value of
    ''' zero or less turns rebooting off.
    ''' </summary>
    Private m_iRebootAfterFailure As Integer = 0
    ''' <summary>
    ''' HandleTagsReported fills this from the SDK's event thread and ImpinjLoop drains it on its
    ''' own thread, hence a thread-safe queue.
    ''' </summary>
    Private tagsSeen As New ConcurrentQueue(Of Tag)
    ''' <summary>
    ''' When True, ApplySettings makes the reader hold reports until ImpinjLoop calls QueryTags.
    ''' </summary>
    Private m_bQueryMode As Boolean = False
    ''' <summary>
    ''' Keepalive period in ms sent to the reader; a value of zero or less makes ApplySettings
    ''' disable keepalives.
    ''' </summary>
    Private m_iKeepAliveTimeout As Integer = 3000
    ''' <summary>
    ''' Link-down threshold used with keepalives; a value of zero or less makes ApplySettings turn
    ''' link monitoring off.
    ''' </summary>
    Private m_iLinkDownThreshold As Integer = 3

    Private m_bReapplySettings As Boolean
    Private m_ReaderMode As Integer
    Private m_SearchMode As SearchMode
    Private m_iSession As Integer
    Private m_lPairedActivities As List(Of RecentActivity)

    ''' <summary>
    ''' onConnectionLost sets this on an SDK thread, and ImpinjLoop consumes it by forcing a
    ''' reconnect.
    ''' </summary>
    Private m_bConnectionLost As Boolean = False
    Private disposedValue As Boolean
    Public Property QueryMode() As Boolean
        Get
            Return m_bQueryMode
        End Get
        Set(ByVal Value As Boolean)
            m_bQueryMode = Value
        End Set
    End Property
    Public Property KeepAliveTimeout() As Integer
        Get
            Return m_iKeepAliveTimeout
        End Get
        Set(ByVal Value As Integer)
            m_iKeepAliveTimeout = Value
        End Set
    End Property

    Public Property LinkDownThreshold() As Integer
        Get
            Return m_iLinkDownThreshold
        End Get
        Set(ByVal Value As Integer)
            m_iLinkDownThreshold = Value
        End Set
    End Property
#Region "Properties"
    ''' <summary>
    ''' Setting this True makes ImpinjLoop clear m_bConnected and run the full connect-and-apply
    ''' sequence again.
    ''' </summary>
    Public Property ReapplySettings() As Boolean
        Get
            Return m_bReapplySettings
        End Get
        Set(ByVal Value As Boolean)
            m_bReapplySettings = Value
        End Set
    End Property
    Public Property sReaderName As String
        Get
            Return m_sReaderName
        End Get
        Set(ByVal Value As String)
            If Value <> m_sReaderName Then
                m_sReaderName = Value

            End If
        End Set
    End Property

    <CLSCompliant(False)>
    Public Property ReaderMode() As ReaderMode
        Get
            Return m_ReaderMode
        End Get
        Set(ByVal Value As ReaderMode)
            m_ReaderMode = Value
        End Set
    End Property
    <CLSCompliant(False)>
    Public Property SearchMode() As SearchMode
        Get
            Return m_SearchMode
        End Get
        Set(ByVal Value As SearchMode)
            m_SearchMode = Value
        End Set
    End Property
    Public Property Session() As Integer
        Get
            Return m_iSession
        End Get
        Set(ByVal Value As Integer)
            m_iSession = Value
        End Set
    End Property
    Public Property RebootAfterFailure() As Integer
        Get
            Return m_iRebootAfterFailure
        End Get
        Set(ByVal Value As Integer)
            m_iRebootAfterFailure = Value
        End Set
    End Property

#End Region
#Region "Constructors"
    ''' <summary>
    ''' All connection and reporting settings are stored before the thread starts, because the loop
    ''' reads them on its first pass.
    ''' </summary>
    <CLSCompliant(False)>
    Public Sub New(sIP As String, sName As String, iReaderId As Integer, lRFIDAntennaInfo As List(Of RFIDAntenna), iSession As Integer, SM As SearchMode, RM As ReaderMode, bKnownTags As Boolean, bSingleTagMode As Boolean, iTagCollectionInterval As Integer, sUsername As String, sPassword As String, iRebootAfterErrors As Integer, iLinkDownThreshold As Integer, iKeepAliveTimeout As Integer, bQueryMode As Boolean, iWaitToSendAlarm As Integer)
        m_sIPAddress = sIP
        m_sReaderName = sName
        m_iID = iReaderId
        m_iSession = iSession
        m_SearchMode = SM
        m_ReaderMode = RM
        m_bDisconnect = False
        m_lRFIDAntenna = lRFIDAntennaInfo
        m_iRFIDType = 2

        m_bSingleTagMode = bSingleTagMode
        m_iTagCollectionIntervalMS = iTagCollectionInterval
        m_iWaitToAlarmMS = iWaitToSendAlarm
        m_sUserName = sUsername
        m_sPassword = sPassword
        m_iRebootAfterFailure = iRebootAfterErrors
        m_iLinkDownThreshold = iLinkDownThreshold
        m_iKeepAliveTimeout = iKeepAliveTimeout
        m_bQueryMode = bQueryMode

        _thread = New Thread(AddressOf ImpinjLoop)
        _thread.Name = "Impinj " & sIP
        _thread.IsBackground = True
        _thread.Start()
        Me.InitializeBaseClass()
    End Sub


#End Region
#Region "Main Thread"
    ''' <summary>
    ''' Each pass turns a lost connection or a reapply request into a reconnect, triggers a query
    ''' when in query mode, and flushes queued tags once m_iTagCollectionIntervalMS has passed since
    ''' the last flush. iPingFailCount counts failed connect attempts and timeout exceptions; it
    ''' resets after a successful connect or a reboot.
    ''' </summary>
    Private Sub ImpinjLoop()
        Dim iPingFailCount As Integer
        iPingFailCount = 0
        While True
            If m_bAbortThread Then Exit While
            Try
                If m_bAbortThread Then Exit While

                If m_bConnectionLost Then
                    m_bConnected = False
                    m_bConnectionLost = False

                End If
                If m_bReapplySettings Then
                    m_bConnected = False
                    m_bReapplySettings = False
                End If

                If Not m_bConnected Then
                    Dim bFail As Boolean = True
                    ' Retries every 3 s until the reader answers. bFail makes the disconnected
                    ' event fire once per outage rather than on every retry.
                    While Not ReaderIsAvailable(m_sIPAddress)
                        RaiseRFIDMessage(LOG_TYPE.Error2, "Failed to Ping Reader")
                        If bFail Then
                            bFail = False
                            RaiseConnectionEstablished(0, m_iID, "")
                        End If
                        If m_bAbortThread Then Exit While
                        Thread.Sleep(3000)
                    End While
                    If m_bAbortThread Then Exit While
                    ' Example: with RebootAfterFailure set to 3, the third failed attempt brings
                    ' iPingFailCount to 3. The next pass then reboots over SSH, resets the count
                    ' and waits 45 s for the reader before connecting.
                    If iPingFailCount >= m_iRebootAfterFailure And m_iRebootAfterFailure > 0 Then

                        Try


                            sshReboot()
                        Catch ex As Exception
                            RaiseRFIDMessage(LOG_TYPE.Error1, "SSH Reboot Failed: " & ex.Message)
                        End Try
                        iPingFailCount = 0
                        Thread.Sleep(45000)
                    End If
                    If m_bAbortThread Then Exit While

                    Thread.Sleep(1000)
                    CreateReaderAndHandlers()
                    ' A connect that throws lands in the Catch below instead; this branch counts
                    ' only a call that returns with the reader still disconnected.
                    If m_Reader.IsConnected Then
                        RaiseConnectionEstablished(1, m_iID, "")
                        m_bConnected = True
                        iPingFailCount = 0
                    Else
                        iPingFailCount += 1
                        m_bConnected = False
                    End If
                End If
                ' In query mode the reader holds its reports until QueryTags asks for them, so
                ' without this call no tags would reach tagsSeen.
                If m_bQueryMode AndAlso Not m_Reader Is Nothing AndAlso m_Reader.IsConnected Then
                    'Just debouncing as it seemed to be an issue.
                    m_Reader.QueryTags()
                    Thread.Sleep(2000)
                End If

                Dim i As Integer
                i = tagsSeen.Count
                ' Example: with a 500 ms interval, queued tags wait until 500 ms after the last
                ' flush; then every queued tag is dequeued into one list and raised together. i is
                ' used only for the log line, and tags queued while the queue is being drained are
                ' included as well.
                If i > 0 AndAlso (Now - m_dtLastProcessed > New TimeSpan(0, 0, 0, 0, m_iTagCollectionIntervalMS)) Then
                    Dim lPairedActivities As List(Of RecentActivity) = New List(Of RecentActivity)
                    RaiseRFIDMessage(LOG_TYPE.Error2, "Downloaded " & i & " Tags from reader")
                    Dim lTags As New List(Of clsRFIDTag)
                    Dim oTag As Tag
                    oTag = Nothing
                    While tagsSeen.TryDequeue(oTag)
                        ' ApplySettings requests the first-seen time in reports. When present it
                        ' is converted to local time; a tag without it uses the constructor that
                        ' takes no time.
                        If oTag.IsFirstSeenTimePresent Then
                            lTags.Add(New clsRFIDTag(oTag.Epc.ToString(), oTag.AntennaPortNumber, oTag.FirstSeenTime.LocalDateTime))
                        Else
                            lTags.Add(New clsRFIDTag(oTag.Epc.ToString(), oTag.AntennaPortNumber))
                        End If
                    End While

                    If lTags.Count > 0 Then RaiseTagsScanned(lTags)
                    m_dtLastProcessed = Now
                End If

                If Not m_bAbortThread Then
                    Thread.Sleep(50)
                End If


            Catch ex As Exception
                ' Any failure marks the reader disconnected so the next pass reconnects. Only
                ' errors whose message contains "timeout" count toward the reboot threshold. The 5
                ' s pause stops a persistent error from looping quickly.
                m_bConnected = False
                If ex.Message.ToLower.Contains("timeout") Then iPingFailCount += 1
                RaiseRFIDMessage(LOG_TYPE.Error1, "Error in ImpinjRFID Connect: " & modGeneral.GetExceptionText(ex, 25) & vbCrLf & vbCrLf & "Reboot Count=" & iPingFailCount & vbCrLf & "Reboots Required=" & m_iRebootAfterFailure)
                Thread.Sleep(5000)
                m_bTCPState = False
            End Try

        End While
        RaiseRFIDMessage(LOG_TYPE.Information, "Exited Impinj Loop")
        ' The three handlers attached in CreateReaderAndHandlers are detached before
        ' disconnecting. Disconnect is then retried until the reader reports no connection,
        ' pausing 500 ms after each attempt that throws.
        If Not m_Reader Is Nothing Then

            RemoveHandler m_Reader.ConnectionLost, AddressOf onConnectionLost
            RemoveHandler m_Reader.KeepaliveReceived, AddressOf OnKeepaliveReceived
            RemoveHandler m_Reader.TagsReported, AddressOf HandleTagsReported
            Do Until m_Reader.IsConnected = False
                Try
                    If m_Reader.IsConnected Then m_Reader.Disconnect()


                Catch ex As Exception
                    Thread.Sleep(500)
                End Try
            Loop

            m_Reader = Nothing

        End If
        m_bThreadDone = True

    End Sub
#End Region
#Region "Private Procedurees"
    ''' <summary>
    ''' Logs in over SSH with the reader's username and password and sends "reboot". Connection
    ''' errors propagate to ImpinjLoop, which logs them. The Using block disposes the client after
    ''' the command.
    ''' </summary>
    Private Sub sshReboot()
        RaiseRFIDMessage(LOG_TYPE.Information, "Attempting Reboot")
        Dim authMethods(0) As Renci.SshNet.PasswordAuthenticationMethod
        Dim passwordAuthenticationMethod As New Renci.SshNet.PasswordAuthenticationMethod(m_sUserName, m_sPassword)

        authMethods(0) = passwordAuthenticationMethod
        Dim connectionInfo As New Renci.SshNet.ConnectionInfo(m_sIPAddress, _
                                         m_sUserName, authMethods)
        Using sshclient As New Renci.SshNet.SshClient(connectionInfo)
        sshclient.Connect()
        If sshclient IsNot Nothing Then
            If sshclient IsNot Nothing AndAlso sshclient.IsConnected Then
                sshclient.RunCommand("reboot")
                RaiseRFIDMessage(LOG_TYPE.Information, "Reboot Command Sent")
            Else
                RaiseRFIDMessage(LOG_TYPE.Error1, "Failed to reboot Reader.  Could not connect to SSH client")

            End If
        End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds on the reader's default settings and sends everything in a single ApplySettings call.
    ''' Reports carry the antenna port and first-seen time that ImpinjLoop copies into clsRFIDTag.
    ''' </summary>
    Private Sub ApplySettings()
        Dim s As Settings = m_Reader.QueryDefaultSettings()
        s.Report.IncludeAntennaPortNumber = True
        s.Report.IncludeFirstSeenTime = True

        If m_bQueryMode Then
            s.Report.Mode = ReportMode.WaitForQuery
        Else
            s.Report.Mode = ReportMode.Individual
        End If

        ' Set the antenna power levels
        s.Antennas.DisableAll()
        For Each a As RFIDAntenna In m_lRFIDAntenna
            s.Antennas.GetAntenna(a.AntennaPort).IsEnabled = True
            ' Power is a percentage. Example for 50: 1779 × 0.5 = 889.5, log10 gives 2.949, so
            ' transmit power is 29 dBm, and receive sensitivity is -30 - 25 = -55 dBm. Any value
            ' outside 1 to 99 uses maximum transmit power and maximum sensitivity.
            If a.Power > 0 And a.Power < 100 Then
                'one way of doing things.
                Dim dBm As Double = (Math.Log10(1779 * (a.Power / 100)) * 10)
                dBm = Math.Round(dBm, 0)
                s.Antennas.GetAntenna(a.AntennaPort).TxPowerInDbm = dBm
                'other way of doing things
                Dim iGain As Integer = a.Power / 2
                iGain = (-30 - iGain)
                s.Antennas.GetAntenna(a.AntennaPort).RxSensitivityInDbm = iGain
            Else
                s.Antennas.GetAntenna(a.AntennaPort).MaxTxPower = True
                s.Antennas.GetAntenna(a.AntennaPort).MaxRxSensitivity = True
            End If

        Next

        ' Reading starts as soon as the settings are applied and has no stop condition; the reader
        ' is also asked to hold reports while disconnected.
        s.AutoStart.Mode = AutoStartMode.Immediate
        s.AutoStop.Mode = AutoStopMode.None
        s.HoldReportsOnDisconnect = True

        Dim sm = s.SearchMode
        Dim rm = s.ReaderMode
        s.Session = m_iSession
        s.SearchMode = m_SearchMode
        s.ReaderMode = m_ReaderMode

        ' Example: a period of 3000 with a threshold of 3 enables keepalives every 3 s, with link
        ' monitoring at threshold 3.
        If m_iKeepAliveTimeout > 0 Then
            s.Keepalives.Enabled = True
            s.Keepalives.PeriodInMs = m_iKeepAliveTimeout
            If m_iLinkDownThreshold > 0 Then
                s.Keepalives.EnableLinkMonitorMode = True
                s.Keepalives.LinkDownThreshold = m_iLinkDownThreshold
            Else
                s.Keepalives.EnableLinkMonitorMode = False
            End If
        Else
            s.Keepalives.Enabled = False
        End If

        ' Apply these settings.
        m_Reader.ApplySettings(s)
    End Sub

    ''' <summary>
    ''' Handlers are attached only when the reader object is first created, so reconnecting on the
    ''' same object never subscribes them twice. The order is: disconnect if needed, connect, resume
    ''' events, reset to defaults, then apply this object's settings.
    ''' </summary>
    Private Sub CreateReaderAndHandlers()
        If m_Reader Is Nothing Then
            m_Reader = New ImpinjReader(m_sIPAddress, m_sReaderName)
            AddHandler m_Reader.TagsReported, AddressOf HandleTagsReported
            AddHandler m_Reader.KeepaliveReceived, AddressOf OnKeepaliveReceived
            AddHandler m_Reader.ConnectionLost, AddressOf onConnectionLost
        End If
        If m_Reader.IsConnected Then m_Reader.Disconnect()
        m_Reader.Connect()
        m_Reader.ResumeEventsAndReports()
        m_Reader.ApplyDefaultSettings()
        ApplySettings()
    End Sub
#End Region
#Region "Event Handlers"

    Private Sub OnKeepaliveReceived(reader As ImpinjReader)
        RaiseRFIDMessage(LOG_TYPE.Error2, "Keep Alive Recieved")
    End Sub
    ''' <summary>
    ''' Runs on an SDK thread and only sets a flag, so the reconnect itself happens on the loop
    ''' thread.
    ''' </summary>
    Private Sub onConnectionLost(reader As ImpinjReader)
        RaiseRFIDMessage(LOG_TYPE.Error3, "Keep Alive Connection Lost")
        m_bConnectionLost = True
    End Sub
    ''' <summary>
    ''' Only enqueues the tags; conversion and raising happen later in ImpinjLoop on its own thread.
    ''' </summary>
    Private Sub HandleTagsReported(ByVal sender As ImpinjReader, ByVal report As TagReport)
        For Each oTag As Tag In report
            tagsSeen.Enqueue(oTag)
        Next
    End Sub


#End Region
#Region "Dispose and cleanup"
    ''' <summary>
    ''' Sets the abort flag checked by ImpinjLoop, then polls every 10 ms for up to ten seconds
    ''' while the loop detaches handlers and disconnects. After that timeout the base class is
    ''' closed anyway.
    ''' </summary>
    Public Overrides Sub Close()
        m_bAbortThread = True
        Dim dtStart As DateTime = Now
        Dim dtTimeout As New TimeSpan(0, 0, 10)
        Do Until m_bThreadDone OrElse Now - dtStart >= dtTimeout
            Thread.Sleep(10)
        Loop
        MyBase.Close()
    End Sub

#End Region
End Class
