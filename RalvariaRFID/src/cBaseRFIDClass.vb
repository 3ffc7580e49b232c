' Tracks the state an RFID reader shares with its users: the tags recently in its field, its
' connection settings, and events that report scans, relay actions, log messages, connections and
' alarms. RaiseTagsScanned merges each scan into a concurrent dictionary keyed by tag number, and
' a background thread started by InitializeBaseClass drops entries not seen for a set number of
' seconds. RaiseConnectionEstablished reports connection changes and arms a one-shot timer on a
' failed connection, so that AddAlarm raises RFIDAlarm only if the reader is still down when the
' wait ends. InitializeBaseClass must run before tags are tracked.
Imports System.Threading
Imports Ralvaria.Utilities.Logging

Public Class cBaseRFIDClass


    'TagListMS variables
    Dim m_cdTagsInField As System.Collections.Concurrent.ConcurrentDictionary(Of String, RFIDTagWithCount) = Nothing
    Dim m_tClearTags As System.Timers.Timer = Nothing
    ''' <summary>
    ''' Age limit used by RemoveTagsInFieldLoop, which reads it under the lock below on each pass.
    ''' </summary>
    Private m_iSecondsToKeepTagsInField As Integer = 15 '15 seconds
    Private m_oSecondsToKeepTagsInFieldLock As New Object

    Private m_oAlarmTimerLock As New Object
    ''' <summary>
    ''' A pending delayed alarm. Nothing means no alarm is waiting, so the next failed connection
    ''' may arm a new one.
    ''' </summary>
    Private m_AlarmTimer As Threading.Timer = Nothing
    ''' <summary>
    ''' Holds the timer's state object for a failed attempt. AddAlarm reads only sMessage and
    ''' sIPAndPort, which were captured when the failure happened.
    ''' </summary>
    Private Class ConnectionAttempt
        Public lt As LOG_TYPE
        Public sMessage As String
        Public sIPAndPort As String
        Public bConnected As Boolean
        Public dt As DateTime

    End Class
    ''' <summary>
    ''' The dictionary is created before the thread starts, so the cleanup loop never sees it as
    ''' Nothing. Being a background thread, it does not keep the process alive.
    ''' </summary>
    Public Sub InitializeBaseClass()
        m_cdTagsInField = New System.Collections.Concurrent.ConcurrentDictionary(Of String, RFIDTagWithCount)
        Dim tRoomEnterMq As New Thread(AddressOf RemoveTagsInFieldLoop)
        tRoomEnterMq.IsBackground = True
        tRoomEnterMq.Start()

    End Sub

    Public Event RelayActuated(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String)
    Public Sub RaiseRelayActuated(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String)
        RaiseEvent RelayActuated(iRFIDReaderID, bSuccess, bOn, iPort, sErr)
    End Sub

    Public Event TagsScanned(lTags As List(Of clsRFIDTag), iRFIDID As Integer)
    ''' <summary>
    ''' Each tag is merged into the in-field dictionary before the event fires. A known tag has its
    ''' seen count raised and its first/last window widened. For example, with first 5 s and last 9
    ''' s, a read at 7 s changes only the count, while a read at 12 s moves last to 12 s. If
    ''' InitializeBaseClass was never called, the event is still raised but nothing is tracked.
    ''' </summary>
    Public Sub RaiseTagsScanned(lTags As List(Of clsRFIDTag))
        Dim RSRC As RFIDTagWithCount
        If m_cdTagsInField IsNot Nothing Then
            For Each t In lTags
                RSRC = New RFIDTagWithCount(t.TagNo, t.TimeStamp)
                If m_cdTagsInField.ContainsKey(RSRC.sTagNo) Then
                    Dim rTag As RFIDTagWithCount = m_cdTagsInField.Item(RSRC.sTagNo)
                    rTag.iTimesSeenCount += 1
                    If rTag.FirstSeenTimeStamp > RSRC.FirstSeenTimeStamp Then rTag.FirstSeenTimeStamp = RSRC.FirstSeenTimeStamp
                    If rTag.LastSeenTimeStamp < RSRC.LastSeenTimeStamp Then rTag.LastSeenTimeStamp = RSRC.LastSeenTimeStamp
                    ' Writing the entry back stores the updated count and timestamps under the
                    ' tag's key.
                    m_cdTagsInField.Item(rTag.sTagNo) = rTag
                Else
                    m_cdTagsInField.Item(RSRC.sTagNo) = RSRC
                End If
            Next
        End If
        RaiseEvent TagsScanned(lTags, m_iID)
    End Sub

    Public Event RFIDMessage(lt As LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer)
    ''' <summary>
    ''' A connection type of 1 labels the source by COM port. Any other value uses IP:port. An ERR
    ''' message also raises RFIDAlarm, with the reader type name as its source.
    ''' </summary>
    Public Sub RaiseRFIDMessage(lt As LOG_TYPE, sMsg As String)
        Dim sIPAndPort As String = ""
        If m_iConnectionType = 1 Then
            sIPAndPort = "Com " & m_iComPort
            RaiseEvent RFIDMessage(lt, sMsg, "Com " & m_iComPort, m_iRFIDType, m_iID)
        Else
            sIPAndPort = m_sIPAddress & ":" & m_iTCPPort
            RaiseEvent RFIDMessage(lt, sMsg, m_sIPAddress & ":" & m_iTCPPort, m_iRFIDType, m_iID)
        End If
        If lt = LOG_TYPE.ERR Then
            RaiseEvent RFIDAlarm(sMsg & " IP = " & sIPAndPort, GetReaderTypeName(m_iRFIDType) & " IP = " & sIPAndPort)
        End If

    End Sub

    Public Event RFIDAlarm(sDescription As String, sSource As String)

    Public Event NotifyRFIDManager(iConnection As Integer, iLocalId As Integer)
    Public Event ConnectionEstablished(iConnection As Integer, localId As Integer)


    ''' <summary>
    ''' iConnection 0 means a failed connection and 1 means it was re-established. Other values
    ''' raise only the first two events. NotifyRFIDManager fires alongside ConnectionEstablished
    ''' with the same arguments.
    ''' </summary>
    Public Sub RaiseConnectionEstablished(iConnection As Integer, localId As Integer, Optional sExtendedMsg As String = "")
        RaiseEvent ConnectionEstablished(iConnection, localId)
        RaiseEvent NotifyRFIDManager(iConnection, localId)
        Dim sIPAndPort As String = ""
        If m_iConnectionType = 1 Then
            sIPAndPort = "Com " & m_iComPort
        Else
            sIPAndPort = m_sIPAddress & ":" & m_iTCPPort
        End If
        If iConnection = 0 Then 'failed to connect
            Dim Msg As String = "Failed to connect to Reader: Reader is offline " & IIf(sExtendedMsg = "", "", vbCrLf & sExtendedMsg)
            RaiseEvent RFIDMessage(LOG_TYPE.ERR, Msg, sIPAndPort, m_iRFIDType, m_iID)
            ' An alarm is armed only if none is pending, so repeated failures do not restart the
            ' wait. The first failure's message is the one alarmed.
            If m_AlarmTimer Is Nothing Then
                Dim CA As New ConnectionAttempt
                CA.bConnected = False
                CA.dt = DateTime.Now
                CA.lt = LOG_TYPE.ERR
                CA.sIPAndPort = sIPAndPort
                CA.sMessage = Msg
                SyncLock m_oAlarmTimerLock
                    ' The period of -1 makes the timer fire once, after m_iWaitToAlarmMS. With the
                    ' default of 45000, the alarm comes 45 seconds after the first failure unless
                    ' a reconnect cancels it first.
                    m_AlarmTimer = New Threading.Timer(AddressOf AddAlarm, CA, m_iWaitToAlarmMS, -1)
                End SyncLock
            End If
        ElseIf iConnection = 1 Then  'connection re-established
            RaiseEvent RFIDMessage(LOG_TYPE.INFO, "Connection Re-established: Reader is back online " & IIf(sExtendedMsg = "", "", vbCrLf & sExtendedMsg), sIPAndPort, m_iRFIDType, m_iID)
            ' Reconnecting before the wait ends disposes the pending timer, so no alarm is raised
            ' for a short outage.
            If m_AlarmTimer IsNot Nothing Then
                SyncLock m_oAlarmTimerLock
                    m_AlarmTimer.Dispose()
                    m_AlarmTimer = Nothing
                End SyncLock
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on a timer thread. Clearing m_AlarmTimer first lets a later failure arm a fresh alarm.
    ''' </summary>
    Private Sub AddAlarm(o As Object)
        SyncLock m_oAlarmTimerLock
            If m_AlarmTimer IsNot Nothing Then
                m_AlarmTimer.Dispose()
                m_AlarmTimer = Nothing
            End If
        End SyncLock
        Dim cca As ConnectionAttempt = CType(o, ConnectionAttempt)
        RaiseEvent RFIDAlarm(cca.sMessage & " IP = " & cca.sIPAndPort, GetReaderTypeName(m_iRFIDType) & " IP = " & cca.sIPAndPort)
    End Sub

    Protected m_sErr As String = ""
    Protected m_iID As Integer = -1
    Protected m_sIPAddress As String
    Protected m_iTCPPort As Integer
    Protected m_bConnected As Boolean
    Protected m_bDisconnect As Boolean
    Protected m_bAbortThread As Boolean = False
    Protected m_bPaired As Boolean
    Protected m_lRFIDAntenna As List(Of RFIDAntenna)
    Protected m_sPassword As String
    Protected m_sUserName As String
    Protected m_iRFIDType As Integer
    Protected m_bSingleTagMode As Boolean = False
    ''' <summary>
    ''' Default interval for tag collection, in milliseconds.
    ''' </summary>
    Protected m_iTagCollectionIntervalMS As Integer = 1
    ''' <summary>
    ''' Selects how the reader is addressed in messages: 1 means serial COM, anything else means
    ''' TCP.
    ''' </summary>
    Protected m_iConnectionType As Integer = 0
    Protected m_iComPort As Integer
    Protected m_iBaudRate As Integer = 115200
    Protected m_bSettingsChanged As Boolean = False
    ''' <summary>
    ''' Delay in milliseconds between a failed connection and its alarm. It is read when the timer
    ''' is armed, so a change affects only later failures.
    ''' </summary>
    Protected m_iWaitToAlarmMS As Integer = 45000
    Protected m_htGroupedActivity As New Hashtable
    Protected m_htGroupedActivityLock As New Object

    ''' <summary>
    ''' Sets only the flags reported by Connected and Disconnect.
    ''' </summary>
    Public Overridable Sub Close()
        m_bDisconnect = True
        m_bConnected = False
    End Sub
    ''' <summary>
    ''' Only sets m_bSettingsChanged. Nothing in this class reads or clears it.
    ''' </summary>
    Public Sub NotifyReaderToUpdate()
        m_bSettingsChanged = True
    End Sub
    Public Property BaudRate As Integer
        Get
            Return m_iBaudRate
        End Get
        Set(value As Integer)
            m_iBaudRate = value
        End Set
    End Property

    Public Property ComPort As Integer
        Get
            Return m_iComPort
        End Get
        Set(value As Integer)
            m_iComPort = value
        End Set
    End Property

    Public Property ConnectionType As Integer
        Get
            Return m_iConnectionType
        End Get
        Set(value As Integer)
            m_iConnectionType = value
        End Set
    End Property

    Public ReadOnly Property Connected As Boolean
        Get
            Return m_bConnected
        End Get
    End Property

    Public ReadOnly Property Disconnect As Boolean
        Get
            Return m_bDisconnect
        End Get
    End Property

    Public Property LocalId As Integer
        Get
            Return m_iID
        End Get
        Set(value As Integer)
            m_iID = value
        End Set
    End Property

    Public Property AntennaInfo As List(Of RFIDAntenna)
        Get
            Return m_lRFIDAntenna
        End Get
        Set(value As List(Of RFIDAntenna))
            m_lRFIDAntenna = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as an Integer and converted to and from the enum on each access.
    ''' </summary>
    Public Property RFIDType As modRFIDHelpers.RFID_READER_TYPES
        Get
            Return m_iRFIDType
        End Get
        Set(value As modRFIDHelpers.RFID_READER_TYPES)
            m_iRFIDType = value
        End Set
    End Property

    Public Overridable Property IPAddress As String
        Get
            Return m_sIPAddress
        End Get
        Set(value As String)
            m_sIPAddress = value
        End Set
    End Property

    Public Overridable Property TCPPort As Integer
        Get
            Return m_iTCPPort
        End Get
        Set(value As Integer)
            m_iTCPPort = value
        End Set
    End Property
    Public Overridable Property Password As String
        Get
            Return m_sPassword
        End Get
        Set(value As String)
            m_sPassword = value
        End Set
    End Property
    Public Overridable Property UserName As String
        Get
            Return m_sUserName
        End Get
        Set(value As String)
            m_sUserName = value
        End Set
    End Property
    Public Property SingleTagMode As Boolean
        Get
            Return m_bSingleTagMode
        End Get
        Set(value As Boolean)
            m_bSingleTagMode = value
        End Set
    End Property
    Public Property TagCollectionIntervalMS As Integer
        Get
            Return m_iTagCollectionIntervalMS
        End Get
        Set(value As Integer)
            m_iTagCollectionIntervalMS = value
        End Set
    End Property

    Public Property WaitToSendAlarmMS As Integer
        Get
            Return m_iWaitToAlarmMS
        End Get
        Set(value As Integer)
            m_iWaitToAlarmMS = value
        End Set
    End Property

    ''' <summary>
    ''' Every 500 ms it removes tags whose last sighting is older than the keep time. With 15
    ''' seconds, a tag last seen 16 seconds ago is dropped, while one seen 14 seconds ago stays. The
    ''' abort flag is checked only after the sleep. An exception is reported through
    ''' RaiseRFIDMessage as ERR, which also raises an alarm, and the loop goes on.
    ''' </summary>
    Private Sub RemoveTagsInFieldLoop()
        Dim iSecondsToKeepTagsInField As Integer = 15
        Do
            Try
                ' The limit is copied once per pass, so a whole pass uses one value.
                SyncLock m_oSecondsToKeepTagsInFieldLock
                    iSecondsToKeepTagsInField = m_iSecondsToKeepTagsInField
                End SyncLock
                Dim lRemove As New List(Of String)
                Dim dtUse As DateTime = Now
                For Each t In m_cdTagsInField
                    If t.Value.LastSeenTimeStamp < dtUse.AddSeconds(iSecondsToKeepTagsInField * -1) Then
                        lRemove.Add(t.Key)
                    End If
                Next
                ' Each key is checked again before removal, because a scan may have refreshed or
                ' removed the tag after the first pass collected it. This keeps a tag seen again
                ' from being dropped.
                For Each s In lRemove
                    If m_cdTagsInField.ContainsKey(s) Then
                        Dim tagToBeRemoved = m_cdTagsInField.Item(s)
                        If tagToBeRemoved.LastSeenTimeStamp < dtUse.AddSeconds(iSecondsToKeepTagsInField * -1) Then

                            m_cdTagsInField.TryRemove(s, tagToBeRemoved)
                        End If
                    End If
                Next
                Thread.Sleep(500)
                If m_bAbortThread Then Exit Do
            Catch ex As Exception
                RaiseRFIDMessage(LOG_TYPE.ERR, "Error Removing tag from Tags in Field Loop: " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Returns a new list of the current entries, so callers may change it without touching the
    ''' dictionary. The list is empty when nothing is tracked or InitializeBaseClass was never
    ''' called.
    ''' </summary>
    Public Function GetTagsInField() As List(Of RFIDTagWithCount)
        Dim lItem As New List(Of RFIDTagWithCount)
        If m_cdTagsInField IsNot Nothing Then
            If m_cdTagsInField.Count > 0 Then
                For Each row As KeyValuePair(Of String, RFIDTagWithCount) In m_cdTagsInField
                    lItem.Add(row.Value)
                Next
            End If
        End If
        Return lItem
    End Function

End Class
