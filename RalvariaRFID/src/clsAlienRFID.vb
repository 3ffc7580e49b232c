' Polls an Alien RFID reader over TCP or a COM port on a background thread started by either
' constructor, and reports connection changes and batches of read tags through the base class's
' Raise methods. AlienLoop connects through CreateReaderAndHandlers and rebuilds the reader when
' ReapplySettings is set. On each pass it reads the reader's TagList and hands it to
' HandleTagsReported, which parses the lines into m_lTags, then pauses 200 ms twice. A non-empty
' m_lTags is raised and cleared once every two seconds. Close sets m_bAbortThread and waits up to
' ten seconds for m_bThreadDone, which the loop sets only after it has disconnected the reader.
Option Strict Off
Option Explicit On
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports nsAlienRFID2
Imports System.Threading
Public Class clsAlienRFID
    Inherits cBaseRFIDClass
    Private m_sReaderName As String
    Private m_bTCPState As Boolean
    ''' <summary>
    ''' Holds the connection state from the previous pass. AlienLoop compares it with m_bConnected
    ''' so that a connection event is raised only when the state changes, not on every pass.
    ''' </summary>
    Private m_bLastTCPState As Boolean = False
    Private m_bFoundTags As Boolean
    Private m_bStarted As Boolean
    ''' <summary>
    ''' AlienLoop sets this at its very end, after releasing the reader; Close polls it to learn
    ''' that the thread has finished.
    ''' </summary>
    Private m_bThreadDone As Boolean = False
    Private m_bLostConnection As Boolean = False
    ''' <summary>
    ''' Time of the last tag flush. It starts at DateTime.MinValue, so the first pass that has tags
    ''' flushes them at once.
    ''' </summary>
    Private m_dtLastProcessed As DateTime

    ''' <summary>
    ''' Held by HandleTagsReported while it adds to m_lTags.
    ''' </summary>
    Private m_lTagsLock As New Object
    Private m_lTags As New List(Of clsRFIDTag)
    Private _thread As Thread

    Private m_Reader As clsReader
    Private m_ReaderInfo As ReaderInfo
    ''' <summary>
    ''' When True, AlienLoop disconnects and rebuilds the reader on its next pass, then clears the
    ''' flag.
    ''' </summary>
    Private m_bReapplySettings As Boolean

    Private m_lPairedActivities As List(Of RecentActivity)
    Private disposedValue As Boolean

    Public Property ReapplySettings As Boolean
        Get
            Return m_bReapplySettings
        End Get
        Set(bFlag As Boolean)
            m_bReapplySettings = bFlag
        End Set
    End Property
#Region "Properties"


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
  
#End Region
#Region "Network Constructor"
    Public Sub New(sIP As String, iPort As Integer, sName As String, iReaderId As Integer, sUsername As String, sPassword As String, lRFIDAntennaInfo As List(Of RFIDAntenna), bCollectAllTags As Boolean, iTagCollectionInterval As Integer, iWaitToSendAlarm As Integer)
        m_sIPAddress = sIP
        m_iTCPPort = iPort
        m_sReaderName = sName
        m_iID = iReaderId
        m_lRFIDAntenna = lRFIDAntennaInfo
        ' Connection type 0 makes CreateReaderAndHandlers call InitOnNetwork with the IP and port;
        ' the serial constructor sets 1, which selects InitOnCom.
        m_iConnectionType = 0
        m_iRFIDType = 3
        m_sUserName = sUsername
        m_sPassword = sPassword
        m_bSingleTagMode = bCollectAllTags
        m_iTagCollectionIntervalMS = iTagCollectionInterval
        m_iWaitToAlarmMS = iWaitToSendAlarm
        m_bDisconnect = False
        ' The polling thread starts here, before InitializeBaseClass runs. Because it is a
        ' background thread, it does not keep the process alive.
        _thread = New Thread(AddressOf AlienLoop)
        _thread.Name = "Alien " & sIP
        _thread.IsBackground = True
        _thread.Start()
        Me.InitializeBaseClass()
    End Sub
#End Region
#Region "Serial Constructor"
    Public Sub New(iComPort As Integer, sName As String, iReaderId As Integer, sUsername As String, sPassword As String, lRFIDAntennaInfo As List(Of RFIDAntenna), bSingleTagMode As Boolean, iTagCollectionInterval As Integer, iWaitToSendAlarm As Integer)
        m_iComPort = iComPort
        m_sReaderName = sName
        m_iID = iReaderId
        m_lRFIDAntenna = lRFIDAntennaInfo
        m_iConnectionType = 1
        m_iRFIDType = 3

        m_sUserName = sUsername
        m_sPassword = sPassword
        m_bSingleTagMode = bSingleTagMode
        m_iTagCollectionIntervalMS = iTagCollectionInterval
        m_iWaitToAlarmMS = iWaitToSendAlarm
        m_bDisconnect = False
        _thread = New Thread(AddressOf AlienLoop)
        _thread.Name = "Alien COM: " & iComPort
        _thread.IsBackground = True
        _thread.Start()
        Me.InitializeBaseClass()
    End Sub
#End Region

#Region "Main Thread"
    ''' <summary>
    ''' Runs until m_bAbortThread is set. Each pass reconnects if needed, handles a requested
    ''' disconnect, and raises a connection event if the state changed. It then reapplies settings
    ''' on request, reads the tag list while connected and flushes the collected tags every two
    ''' seconds. An exception ends the pass, is logged, and requests a disconnect for the next pass.
    ''' </summary>
    Private Sub AlienLoop()
        While True
            If m_bAbortThread Then Exit While
            Try

                If m_bAbortThread Then Exit While

                If Not m_bConnected Then
                    CreateReaderAndHandlers()
                End If
                ' m_bDisconnect is set by the exception handler below. Clearing m_bConnected here
                ' lets the state-change check that follows dispose the reader and raise the
                ' lost-connection event.
                If m_bDisconnect Then
                    m_bConnected = False
                    m_Reader.Disconnect()
                    m_bDisconnect = False
                End If

                ' Example: connected on the last pass and False now, so the reader is disposed and
                ' event 0 is raised with m_sErr; a change from False to True raises event 1.
                ' m_sErr is then cleared so an old message is not sent with the next event.
                If m_bLastTCPState <> m_bConnected Then
                    If Not m_bConnected Then
                        If m_Reader IsNot Nothing Then m_Reader.Dispose()
                        m_Reader = Nothing
                        RaiseConnectionEstablished(0, m_iID, m_sErr)
                    Else
                        RaiseConnectionEstablished(1, m_iID, m_sErr)

                    End If
                    m_sErr = ""
                End If
                m_bLastTCPState = m_bConnected
                ' Setting m_Reader to Nothing makes CreateReaderAndHandlers build a fresh reader
                ' and rerun connect, login and antenna setup. m_bConnected is then read from that
                ' new reader.
                If m_bReapplySettings Then
                    m_Reader.Disconnect()
                    m_Reader = Nothing
                    CreateReaderAndHandlers()
                    m_bConnected = m_Reader.IsConnected
                    m_bReapplySettings = False
                End If

                ' TagList is read once, below; an empty list is skipped by HandleTagsReported.
                If m_bConnected Then



                    ' If the read fails, the error is logged and the pass continues with this
                    ' empty string.
                    Dim sTagList As String = ""
                    Try
                        sTagList = m_Reader.TagList
                    Catch ex As Exception
                        RaiseRFIDMessage(LOG_TYPE.Error1, "Failed to retrieve TagList")
                    End Try
                    HandleTagsReported(sTagList)


                End If
                ' Tags are flushed on a fixed two-second window. Example: tags gathered 0.2 s, 0.6
                ' s and 1.8 s after the last flush are raised together on the first pass past 2 s,
                ' and the list is then cleared.
                If m_lTags.Count > 0 AndAlso Now - m_dtLastProcessed > New TimeSpan(0, 0, 2) Then
                    Dim lPairedActivities As List(Of RecentActivity) = New List(Of RecentActivity)
                    m_dtLastProcessed = Now

                    If m_lTags.Count > 0 Then
                        RaiseTagsScanned(m_lTags)
                    End If

                    m_lTags.Clear()

                End If
                Thread.Sleep(200)
            Catch ex As Exception
                ' Requesting a disconnect makes the next pass drop the connection and raise the
                ' lost-connection event. The reapply request is cancelled so it is not attempted
                ' on a failed reader.
                m_bTCPState = False
                m_bDisconnect = True
                m_bReapplySettings = False
                RaiseRFIDMessage(LOG_TYPE.Error1, "Error in Alien Loop: " & sReaderName & vbCrLf & "Message: " & ex.Message & vbCrLf & modGeneral.GetExceptionText(ex, 25))
            End Try
            If Not m_bAbortThread Then
                Thread.Sleep(200)
            End If
        End While
        ' After the abort, Disconnect is retried while the reader still reports a connection,
        ' pausing 500 ms after each attempt that throws. m_bThreadDone is set only once this
        ' finishes.
        Do Until m_Reader Is Nothing OrElse m_Reader.IsConnected = False
            Try
                m_Reader.Disconnect()
            Catch ex As Exception
                Thread.Sleep(500)
            End Try
        Loop
        m_Reader = Nothing
        m_bThreadDone = True
    End Sub
#End Region
#Region "Helper Procedures"
    Private Sub ApplyAntennaSettings()
        Dim Settings As ReaderInfo
        Settings = m_Reader.ReaderSettings
        Settings.IPAddress = m_sIPAddress
        Settings.TelnetPort = m_iTCPPort
        Settings.Name = m_sReaderName
        m_Reader.ReaderSettings = Settings


    End Sub

    ''' <summary>
    ''' Always starts from a new clsReader, first disconnecting and disposing any existing one. It
    ''' initializes network or COM according to m_iConnectionType, connects, logs in, sets G2
    ''' session 2 and target AB, then sets antenna power and the antenna sequence. On failure m_sErr
    ''' receives the reason and m_bConnected is False; otherwise m_bConnected is whatever the reader
    ''' reports at the end.
    ''' </summary>
    Private Sub CreateReaderAndHandlers()
        If m_Reader Is Nothing Then
            m_Reader = New clsReader(True)
        Else
            m_Reader.Disconnect()
            m_Reader.Dispose()
            m_Reader = Nothing
            m_Reader = New clsReader(True)
        End If
        If m_iConnectionType = 0 Then
            'network
            m_Reader.InitOnNetwork(m_sIPAddress, m_iTCPPort)
            ' A connection left open after InitOnNetwork is closed, so the Connect call below
            ' starts from a disconnected reader.
            If m_Reader.IsConnected Then
                m_Reader.Disconnect()
            End If
        Else
            'Com
            m_Reader.InitOnCom(m_iComPort)
        End If

        Dim sResult As String = m_Reader.Connect

        ' Connect reports failure through its returned text rather than by throwing. Each of the
        ' two known failure texts sets m_sErr and leaves before login.
        If sResult = "Can't connect" Then
            m_sErr = "Connection failed on TCPIP connection. Alien RFID address: " & m_sIPAddress
            m_bConnected = False
            Exit Sub
        ElseIf sResult.Contains("Alien caught exception:") Then
            m_sErr = "Connection failed on Com connect: Alien RFID com port: " & m_iComPort & vbCrLf & sResult
            m_bConnected = False
            Exit Sub
        End If
        Thread.Sleep(100)
        If m_Reader.Login(m_sUserName, m_sPassword) = False Then
            m_sErr = "Login failed. Alien RFID address: " & m_sIPAddress
            m_Reader.Disconnect()
            m_bConnected = False
        Else
            Thread.Sleep(200)
            m_Reader.AcqG2Session = "2"
            Thread.Sleep(200)
            m_Reader.AcqG2Target = "AB"


            Dim sANList As String = ""
            Thread.Sleep(100)
            ' Configured ports are 1-based and the reader's are 0-based, hence the minus one;
            ' HandleTagsReported adds one back to reported ports. Example: ports 1 and 3 give
            ' sANList "0,2,", which becomes "0,2" after trimming. A power of -1 is sent as 100.
            For Each Antenna In AntennaInfo
                If Antenna.Power = -1 Then
                    m_Reader.SetAntennaPower((Antenna.AntennaPort - 1).ToString(), 100)
                Else
                    m_Reader.SetAntennaPower((Antenna.AntennaPort - 1).ToString(), Antenna.Power)
                End If


                sANList &= CStr(Antenna.AntennaPort - 1) & ","
            Next
            sANList = sANList.Trim(",")
            ' With no antennas configured the list is empty, and the reader keeps its existing
            ' sequence.
            If sANList.Trim <> "" Then
                m_Reader.AntennaSequence = sANList
            End If
        End If
        Thread.Sleep(100)



        ' This also covers the login-failure branch, where the reader was just disconnected.
        m_bConnected = m_Reader.IsConnected

    End Sub
#End Region
#Region "Event handlers"
    ''' <summary>
    ''' Takes the newline-separated tag list from the reader. A report that is empty or contains "No
    ''' Tag" adds nothing. A line is skipped if building its clsRFIDTag throws or if its TagNo is
    ''' blank.
    ''' </summary>
    Private Sub HandleTagsReported(sTagReport As String)
        If sTagReport = "" Or sTagReport.Contains("No Tag") Then Exit Sub

        For Each sTag In sTagReport.Split(vbCrLf)
            Dim oTagData As clsRFIDTag = Nothing
            Try
                oTagData = New clsRFIDTag(sTag)
            Catch
            End Try
            If oTagData IsNot Nothing Then
                If oTagData.TagNo.Trim <> "" Then
                    oTagData.iAntennaPort += 1

                    SyncLock m_lTagsLock
                        m_lTags.Add(oTagData)
                    End SyncLock
                End If
            End If
        Next
    End Sub


#End Region
#Region "Dispose and cleanup"
    ''' <summary>
    ''' Sets the abort flag that AlienLoop checks, then polls every 10 ms for up to ten seconds
    ''' while the loop releases the reader. After that timeout the base class is closed anyway.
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
