' Runs a background thread that keeps contact with one Freedom access board and carries out work
' that other threads request. Property setters and the Notify methods only store values and raise
' flags. ControlLoop, started by the constructor, checks those flags on each pass: it pings until
' the board answers, then actuates a pending relay, downloads activities when the collection
' interval has passed, purges activities on request or on schedule, and sends a pending badge list
' and badge allocation. Badge lists pass from NotifyThreadToUpdatePersonel to the loop through
' m_lsToUpdate under a lock on m_oToUpdate. Close raises the abort flag and waits up to ten
' seconds for the loop to report that it has finished.
Imports Ralvaria.RFID.cFreedomRFIDObject
Imports Ralvaria.Utilities

Public Class cFreedomRFIDThread
    Inherits Ralvaria.RFID.cBaseRFIDClass


    ''' <summary>
    ''' Handed to the board object when the constructor builds it, together with the initial memory
    ''' image.
    ''' </summary>
    Public SaveMemoryEventCallback As SaveMemoryEvent = Nothing
    Private m_bOnlyKnownTags As Boolean
    ''' <summary>
    ''' Badge length in bytes. Badge strings hold two characters per byte, so UpdatePersonel pads or
    ''' trims each one to twice this value.
    ''' </summary>
    Private m_iBadgeLength As Integer = 0
    Private m_iDaysBetweenPurges As Integer
    Private m_iBadgeAllocation As Integer
    ''' <summary>
    ''' Set by the BadgeAllocation setter. The loop sends the value and clears the flag on its next
    ''' pass.
    ''' </summary>
    Private m_bUpdateBadgeAllocation As Boolean = False
    Private oFreedom As cFreedomRFIDObject
    ''' <summary>
    ''' While this is true, the inner loop of ControlLoop keeps checking the board. The inner loop
    ''' clears it on success, and the end of every outer pass sets it again.
    ''' </summary>
    Private m_bTryConnection As Boolean
    ''' <summary>
    ''' Set only after ControlLoop leaves its outer loop. Close polls it.
    ''' </summary>
    Private m_bThreadDone As Boolean = False
    Private m_FreedomThread As Threading.Thread = Nothing
    Private m_bUpdatePersonel As Boolean = False
    Private m_bAddPersonel As Boolean = False
    Private m_bDeletePersonel As Boolean = False
    ''' <summary>
    ''' Lock object that guards m_lsToUpdate, which both the caller's thread and the board thread
    ''' touch.
    ''' </summary>
    Private m_oToUpdate As Object = New Object()
    ''' <summary>
    ''' Latest badge list from NotifyThreadToUpdatePersonel. Each notify clears and refills it, and
    ''' the loop works on a copy.
    ''' </summary>
    Private m_lsToUpdate As List(Of String) = Nothing
    Private m_lRuiToDelete As List(Of String) = Nothing
    ''' <summary>
    ''' Starts at DateTime's default value, so the first check in DownloadLogIfRequired finds the
    ''' interval already elapsed and downloads at once.
    ''' </summary>
    Private m_dLastDownloadLog As DateTime
    ''' <summary>
    ''' Set to the construction time, so the first scheduled purge comes no sooner than
    ''' DaysBetweenPurge days after start.
    ''' </summary>
    Private m_dLastPurge As DateTime
    Private m_dLastUpdatePersonel As DateTime
    Private m_bSetDefaultSettings As Boolean = False
    Private m_bDeleteActivities As Boolean = False
    ''' <summary>
    ''' Relay request parameters. Until ActuateRelay succeeds, the loop reuses them on every pass.
    ''' </summary>
    Private m_iAntennaPort As Integer = -1
    Private m_bOn As Boolean = False
    Private m_iSeconds As Integer = -1
    Private m_bSetRelay As Boolean = False

    Public Overrides Property IPAddress As String
        Get
            Return m_sIPAddress
        End Get
        Set(value As String)
            ' The constructor assigns the backing fields directly before the board object exists.
            ' After that, this setter also pushes changes to the board object.
            If (Not oFreedom Is Nothing) Then oFreedom.UpdateIp(value)
            m_sIPAddress = value
        End Set
    End Property

    Public Overrides Property TCPPort As Integer
        Get
            Return m_iTCPPort
        End Get
        Set(value As Integer)
            If (Not oFreedom Is Nothing) Then oFreedom.UpdatePort(value)
            m_iTCPPort = value
        End Set
    End Property

    Public Overrides Property Password As String
        Get
            Return m_sPassword
        End Get
        Set(value As String)
            If (Not oFreedom Is Nothing) Then oFreedom.UpdatePrivateKey(value)
            m_sPassword = value
        End Set
    End Property

    Public Property OnlyKnownTags As Boolean
        Get
            Return m_bOnlyKnownTags
        End Get
        Set(value As Boolean)
            If (Not oFreedom Is Nothing) Then oFreedom.UpdateOnlyKnownBadges(value)
            m_bOnlyKnownTags = value
        End Set
    End Property

    Public Property BadgeLength As Integer
        Get
            Return m_iBadgeLength
        End Get
        Set(value As Integer)
            m_iBadgeLength = value
        End Set
    End Property

    Public Property DaysBetweenPurge As Integer
        Get
            Return m_iDaysBetweenPurges
        End Get
        Set(value As Integer)
            m_iDaysBetweenPurges = value
        End Set
    End Property

    Public Property BadgeAllocation As Integer
        Get
            Return m_iBadgeAllocation
        End Get
        Set(value As Integer)
            m_iBadgeAllocation = value
            ' Even assigning the same value raises the flag, so the allocation is sent again.
            m_bUpdateBadgeAllocation = True
        End Set
    End Property

    Public Property VersionOld As Boolean
        Get
            ' Not cached here: the value is read from the board object, and is False before that
            ' object exists.
            If oFreedom IsNot Nothing Then
                Return oFreedom.GetVersionOld()
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If oFreedom IsNot Nothing Then
                oFreedom.UpdateVersionOld(value)
            End If
        End Set
    End Property

    Public Sub New(
                sIP As String,
                iPort As Integer,
                pk As String,
                localId As Integer,
                iMS As Integer,
                FreedomMemory() As Byte,
                iLastReadByte As Integer,
                smeCallback As SaveMemoryEvent,
                lAntennaInfo As List(Of RFIDAntenna),
                bOnlyKnownTags As Boolean,
                iDaysBetweenPurge As Integer,
                iWaitToSendAlarm As Integer,
                iBadgeAllocation As Integer,
                bVersionOld As Boolean)

        SaveMemoryEventCallback = smeCallback
        m_iID = localId
        m_sIPAddress = sIP
        m_iTCPPort = iPort
        m_sPassword = pk
        m_lRFIDAntenna = lAntennaInfo
        m_bOnlyKnownTags = bOnlyKnownTags
        m_iRFIDType = 4
        m_iBadgeAllocation = iBadgeAllocation
        m_iDaysBetweenPurges = iDaysBetweenPurge
        m_dLastPurge = DateTime.Now()
        ' The board object gets the saved memory image, the last read position and the save
        ' callback, so it can resume from where memory was last saved.
        oFreedom = New cFreedomRFIDObject(sIP, iPort, pk, localId, FreedomMemory, SaveMemoryEventCallback, iLastReadByte, m_lRFIDAntenna, bOnlyKnownTags, iBadgeAllocation, bVersionOld)

        m_iTagCollectionIntervalMS = iMS
        m_iWaitToAlarmMS = iWaitToSendAlarm

        ' Handlers are attached before the thread starts, so events raised during the first
        ' connection attempt reach this class.
        AddHandlers()

        m_bTryConnection = True
        m_FreedomThread = New Threading.Thread(AddressOf ControlLoop)
        m_FreedomThread.Name = sIP
        ' A background thread does not keep the process alive if Close is never called.
        m_FreedomThread.IsBackground = True
        m_FreedomThread.Start()
    End Sub

    ''' <summary>
    ''' Runs for the life of the object. The outer loop repeats until m_bAbortThread is set, and a
    ''' caught exception only logs, marks the board disconnected and continues.
    ''' </summary>
    Private Sub ControlLoop()
        Const iHourToLogout As Integer = 3
        Const iHourToLogin As Integer = 4
        Dim tLogoutTime As TimeSpan = New TimeSpan(iHourToLogout, 0, 0)
        Dim tLoginTime As TimeSpan = New TimeSpan(iHourToLogin, 0, 0)
        Dim tsNow As TimeSpan = DateTime.Now.TimeOfDay
        Dim tsLogoutTime As TimeSpan = New TimeSpan(12, 0, 0)
        Dim dtNow As DateTime = DateTime.Now
        Dim dtMinValid As New DateTime(1970, 1, 1)
        Dim tsTimeBetweenWarnings = New TimeSpan(0, 5, 0)
        Dim dtLastContact As DateTime
        ' Delay before the next failure message, counted from when the current reconnect attempt
        ' began. It grows after each message.
        Dim tsTimeOutRetryPeriod = New TimeSpan(0, 1, 0, 0)
        Dim bFirstConnectionFail As Boolean = True
        Dim bFirstConnectionSuccess As Boolean = True

        Dim bLastIterationWasConnected As Boolean = False
        Dim bWasConnected As Boolean = False
        ' Starts above 100 so the very first pass pings the board.
        Dim iPingCounter As Integer = 101
        Dim sErr As String = ""


        While True
            Try
                If m_bAbortThread Then Exit While
                Dim bResult As Boolean

                dtLastContact = DateTime.Now
                Dim bDoneFirstIterationStuff As Boolean = False
                While m_bTryConnection
                    If m_bAbortThread Then Exit While
                    ' While connected, a real ping is sent only once the counter passes 100 (about
                    ' every hundred outer passes of roughly a second each). Other passes assume
                    ' the board is still reachable.
                    If iPingCounter > 100 Or Not m_bConnected Then
                        bResult = oFreedom.PingBoard(sErr)
                        If bResult Then
                            iPingCounter = 0
                        End If
                    Else
                        bResult = True
                    End If

                    If bResult Then
                        m_bTryConnection = False
                        m_bConnected = True
                    Else
                        m_bConnected = False
                        If bFirstConnectionFail Then
                            bFirstConnectionFail = False
                        End If

                        ' dtLastContact is set once before the inner loop, so with a board that
                        ' stays unreachable, messages come once more than 1, 5, 12, 24, 48, 72...
                        ' hours have passed.
                        If tsTimeOutRetryPeriod < (DateTime.Now - dtLastContact) Then
                            RaiseRFIDMessage(Logging.LOG_TYPE.ERR,
                                "Failed to connect to Freedom Board: Last connection: " & dtLastContact.ToString("dd-MM-yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))

                            ' TotalHours is a Double, so only exact 1, 5 and 12 hour periods match
                            ' the first three cases. From 24 hours upward, each message adds one
                            ' day.
                            Select Case tsTimeOutRetryPeriod.TotalHours
                                Case 1
                                    tsTimeOutRetryPeriod = New TimeSpan(0, 5, 0, 0)
                                Case 5
                                    tsTimeOutRetryPeriod = New TimeSpan(0, 12, 0, 0)
                                Case 12
                                    tsTimeOutRetryPeriod = New TimeSpan(1, 0, 0, 0)
                                Case Is > 12
                                    tsTimeOutRetryPeriod = New TimeSpan(tsTimeOutRetryPeriod.Days + 1, 0, 0, 0)
                            End Select
                        End If

                        ' Waits 3 seconds between failed pings so an unreachable board is not
                        ' flooded.
                        Threading.Thread.Sleep(3000)
                    End If

                    ' A change of connection state is reported once per run of the inner loop.
                    ' bDoneFirstIterationStuff stops repeat reports while the ping keeps failing.
                    If bLastIterationWasConnected <> m_bConnected Then
                        If Not bDoneFirstIterationStuff Then
                            If m_bConnected Then
                                RaiseConnectionEstablished(modRFIDHelpers.REASON_CONNECTION_TYPE.ONLY_TIME_CONNECTION, m_iID, "")
                                If bFirstConnectionSuccess Then
                                    ' The initial memory check runs on the first successful
                                    ' connection, and again after a failed download or a
                                    ' successful purge resets bFirstConnectionSuccess.
                                    oFreedom.InitialMemoryCheck("")
                                    RaiseRFIDMessage(Logging.LOG_TYPE.NOTE, "FREEDOM INITIAL MEMORY CHECK")
                                    bFirstConnectionSuccess = False
                                End If
                            Else
                                ' Remembers that a not-connected state was reported, so that a
                                ' connected report follows once the board answers.
                                bWasConnected = True
                                RaiseConnectionEstablished(modRFIDHelpers.REASON_CONNECTION_TYPE.ONLY_TIME_NOT_CONNECTED, m_iID, "")
                            End If

                            bDoneFirstIterationStuff = True
                            Threading.Thread.Sleep(500)
                        End If
                    End If
                End While

                If m_bAbortThread Then Exit While

                ' Resets the failure message delay to one hour for the next outage.
                tsTimeOutRetryPeriod = New TimeSpan(0, 1, 0, 0)
                If bWasConnected Then
                    RaiseConnectionEstablished(modRFIDHelpers.REASON_CONNECTION_TYPE.ONLY_TIME_CONNECTION, m_iID, "")
                    bWasConnected = False
                End If

                bLastIterationWasConnected = m_bConnected
                bFirstConnectionFail = True


                ' A failed actuation leaves m_bSetRelay set, so it is retried, logged and reported
                ' again on the next pass.
                If m_bSetRelay Then
                    bResult = oFreedom.ActuateRelay(m_bOn, m_iAntennaPort, sErr, m_iSeconds)
                    RaiseRFIDMessage(Logging.LOG_TYPE.NOTE, "FREEDOM ACTUATE RELAY")
                    RaiseRelayActuated(m_iID, bResult, m_bOn, m_iAntennaPort, sErr)
                    If (bResult) Then m_bSetRelay = False
                End If

                ' Returns True without contacting the board when the collection interval has not
                ' yet passed.
                bResult = DownloadLogIfRequired(sErr)
                If (bResult = False) Then
                    RaiseRFIDMessage(Logging.LOG_TYPE.ERR, m_sIPAddress & ":" & m_iTCPPort & "- Failed to recieve activities from board. " & Chr(13) & Chr(10) & sErr)
                    RaiseConnectionEstablished(modRFIDHelpers.REASON_CONNECTION_TYPE.ONLY_TIME_NOT_CONNECTED, m_iID, "")
                    ' Resetting these flags makes the next inner loop ping for real, report the
                    ' connection again and redo the initial memory check.
                    bFirstConnectionSuccess = True
                    m_bConnected = False
                    bLastIterationWasConnected = False
                End If

                Const iPurgeStartHour As Integer = 1
                Const iPurgeEndHour As Integer = 3
                ' TotalDays is a Double, and assigning it to an Integer rounds to the nearest
                ' whole number, with halves going to the even one. So 6.6 days counts as 7, and
                ' 6.5 counts as 6.
                Dim iElapsedDays As Integer = (DateTime.Now - m_dLastPurge).TotalDays


                ' A requested purge runs at any time. A scheduled one needs a positive day count
                ' and a local hour from 1 to 3, which means between 01:00 and 03:59.
                If m_bDeleteActivities Or (m_iDaysBetweenPurges > 0 And iElapsedDays >= m_iDaysBetweenPurges And ((DateTime.Now.Hour >= iPurgeStartHour) And (DateTime.Now.Hour <= iPurgeEndHour))) Then
                    Dim iResult As DELETE_ACTIVITY_RESULT = oFreedom.DownloadAndDeleteAllActivities(sErr)
                    Select Case iResult
                        ' Both results count as failure. m_bDeleteActivities stays set, so a
                        ' requested purge is tried again on the next pass.
                        Case DELETE_ACTIVITY_RESULT.FAILED, DELETE_ACTIVITY_RESULT.ACTIVITIES_DOWNLOADED
                            RaiseRFIDMessage(Logging.LOG_TYPE.ERR, m_sIPAddress & ":" & m_iTCPPort & "-Failed to delete activities from board. " & Chr(13) & Chr(10) & sErr & vbCrLf & "A hard reset of the board may be required.")
                        Case DELETE_ACTIVITY_RESULT.ACTIVITIES_DELETED
                            m_dLastPurge = DateTime.Now
                            RaiseRFIDMessage(Logging.LOG_TYPE.NOTE, m_sIPAddress & ":" & m_iTCPPort & "-Successfully deleted activities from board.")
                            m_bDeleteActivities = False
                            ' After a purge the board is treated as disconnected, so the next pass
                            ' pings it and redoes the initial memory check.
                            bLastIterationWasConnected = False
                            m_bConnected = False
                            bFirstConnectionSuccess = True
                    End Select

                End If

                If m_bUpdatePersonel Then
                    Dim lsToUpdate As New List(Of String)
                    ' Copying under the lock lets the notify method refill the shared list at any
                    ' time. A notify that lands after the copy sets the flag again for the next
                    ' pass.
                    SyncLock m_oToUpdate
                        m_bUpdatePersonel = False
                        For Each sBadge In m_lsToUpdate
                            lsToUpdate.Add(sBadge)
                        Next
                    End SyncLock
                    Dim Err As String = ""
                    ' The result is only logged inside UpdatePersonel, and the flag is already
                    ' cleared, so a failed upload is not retried until the next notify.
                    bResult = UpdatePersonel(lsToUpdate, Err)
                End If

                If (m_bUpdateBadgeAllocation) Then
                    m_bUpdateBadgeAllocation = False
                    oFreedom.UpdateBadgeAllocation(m_iBadgeAllocation)
                End If

                m_bTryConnection = True

                ' The pause is skipped when another badge update is waiting, so it is sent on the
                ' very next pass.
                If Not m_bAbortThread And Not m_bUpdatePersonel Then
                    Threading.Thread.Sleep(1000)
                End If
                iPingCounter += 1
            Catch ex As Exception
                RaiseRFIDMessage(Logging.LOG_TYPE.ERR, "Exception Caught on Freedom thread" & vbCrLf & "Exception Text- " & vbCrLf & modGeneral.GetExceptionText(ex, 25))
                If Not m_bAbortThread And Not m_bUpdatePersonel Then
                    Threading.Thread.Sleep(200)
                End If
                ' Marking the board disconnected makes the next pass ping it before doing anything
                ' else.
                m_bConnected = False
            End Try
        End While
        m_bThreadDone = True
    End Sub

    Private Sub AddHandlers()
        If Not oFreedom Is Nothing Then
            ' Removing before adding stops the handlers being attached twice if this runs more
            ' than once. Removing a handler that is not attached does nothing.
            RemoveHandler oFreedom.TagsFound, AddressOf RaiseTagsScanned
            AddHandler oFreedom.TagsFound, AddressOf RaiseTagsScanned
            RemoveHandler oFreedom.FreedomError, AddressOf FreedomError
            AddHandler oFreedom.FreedomError, AddressOf FreedomError
        End If
    End Sub

    Private Sub FreedomError(sMsg As String, sErrLevel As String)
        ' Any level other than "error" (in any letter case) is logged as a note.
        If sErrLevel.ToLower = "error" Then
            RaiseRFIDMessage(Logging.LOG_TYPE.ERR, sMsg)
        Else
            RaiseRFIDMessage(Logging.LOG_TYPE.NOTE, sMsg)
        End If
    End Sub

    Public Sub NotifyThreadToTestConnection()
        m_bTryConnection = True
    End Sub

    Public Sub NotifyThreadToRestoreFactoryDefaults()
        m_bSetDefaultSettings = True
    End Sub

    Public Sub NotifyThreadToUpdatePersonel(lRui As List(Of RFIDUserInfo))
        SyncLock m_oToUpdate
            If m_lsToUpdate Is Nothing Then m_lsToUpdate = New List(Of String)
        End SyncLock

        Dim iNoDataCount As Integer = 0
        Dim sNoData As String = ""

        Dim iLongestString As Integer = 0
        Dim liPotentialUser As New List(Of String)
        For Each ui As RFIDUserInfo In lRui
            liPotentialUser.Add(ui.sBadge & " " & ui.sFirstName & " " & ui.sLastName)
        Next
        If (liPotentialUser.Count > 0) Then
            ' Only a warning: the list built below simply stops once the allocation is full.
            If (m_iBadgeAllocation < liPotentialUser.Count) Then
                RaiseRFIDMessage(Logging.LOG_TYPE.ERR, "MAXIMUM Cards Exceeded.  Badge Allocation for this board is " & m_iBadgeAllocation & ". There are " & liPotentialUser.Count & " users with permission to this board.")
            End If
        End If
        SyncLock m_oToUpdate
            m_lsToUpdate.Clear()
            For Each ui As RFIDUserInfo In lRui
                ' Users with blank raw badge data are skipped and listed in the error message.
                ' Users after the allocation limit are neither added nor counted.
                If ui.sRawBadgeData.Trim = "" Then
                    iNoDataCount += 1
                    sNoData += ui.sBadge & vbCrLf

                    Continue For
                End If

                If m_iBadgeAllocation > m_lsToUpdate.Count Then
                    If ui.sRawBadgeData.Length > iLongestString Then
                        iLongestString = ui.sRawBadgeData.Length
                    End If
                    m_lsToUpdate.Add(ui.sRawBadgeData)
                Else
                    Exit For
                End If
            Next
        End SyncLock
        ' Uses the longest raw string, two characters per byte. With allocation 2 and raw data
        ' "0A1B", "", "00FF12", the list is those two values and the length is 3 bytes. An empty
        ' list gives 0. Odd lengths round to the nearest even number: 5 characters gives 2, and 7
        ' gives 4.
        BadgeLength = iLongestString / 2

        If iNoDataCount > 0 Then
            RaiseRFIDMessage(Logging.LOG_TYPE.ERR,
                "Notify Thread to Update Personel " & m_sIPAddress & ":" & m_iTCPPort & vbCrLf &
                iNoDataCount & " users has permission but were not uploaded to the freedom board. " &
                "Please make sure all badges are a valid number. " & vbCrLf & "Users: " & sNoData)
        End If

        ' Raised after the list is complete, so the loop never copies a half-built list.
        m_bUpdatePersonel = True
    End Sub

    Public Sub NotifyThreadToDeleteActivities()
        m_bDeleteActivities = True
    End Sub

    ''' <summary>
    ''' A second request made before the loop acts replaces the first one's parameters.
    ''' </summary>
    Public Sub NotifyThreadToActuateRelay(iAntennaPort As Integer, bOn As Boolean, iSeconds As Integer)
        m_iAntennaPort = iAntennaPort
        m_bOn = bOn
        m_iSeconds = iSeconds
        m_bSetRelay = True
    End Sub

    ''' <summary>
    ''' Removes duplicates, brings every badge to twice BadgeLength characters, then sends the whole
    ''' list with that byte length. sErr is cleared before returning, so callers get only the
    ''' Boolean.
    ''' </summary>
    Public Function UpdatePersonel(lsBadge As List(Of String), Optional ByRef sErr As String = "") As Boolean
        Static bUpdatePending As Boolean = True
        Static g_sLastUpdateLog As String = ""
        Dim bRet As Boolean = True
        If Not lsBadge Is Nothing Then
            If lsBadge.Count > 0 Then
                Dim loRemoved As New List(Of Object)
                RemoveDuplicateRows(lsBadge, loRemoved)

                'MUST all be standard length.
                For i As Integer = 0 To lsBadge.Count - 1
                    If lsBadge(i).Length <> m_iBadgeLength * 2 Then
                        ' Visual Basic writes a ByRef argument back through the list indexer, so
                        ' the list element itself is replaced with the formatted string.
                        FormatUserBadgeToSpecificLength(lsBadge(i), m_iBadgeLength * 2)
                    End If
                Next
            End If

            bUpdatePending = True
            bRet = oFreedom.UpdatePersonel(lsBadge, sErr, m_iBadgeLength)
        End If
        If bRet Then
            If lsBadge.Count > 0 Then
                RaiseRFIDMessage(Logging.LOG_TYPE.NOTE, "AddOrDeletePersonel: " & m_sIPAddress & Chr(13) & Chr(10) & "Successfully wrote " & lsBadge.Count & " badges to Freedom Access Panel." & vbCrLf & String.Join(",", lsBadge.ToArray()))
            End If
        Else
            ' Board errors containing this text are logged without the address prefix.
            If sErr.Contains("There must be room for a minimum of") Then
                RaiseRFIDMessage(Logging.LOG_TYPE.ERR, "Error On AddOrDeletePersonel: " & sErr)
            Else
                RaiseRFIDMessage(Logging.LOG_TYPE.ERR, "AddOrDeletePersonel: " & m_sIPAddress & Chr(13) & Chr(10) & "Failed to write badges to Freedom Access Panel " & sErr)
            End If
        End If

        sErr = ""
        Return bRet
    End Function

    ''' <summary>
    ''' Each later repeat of a value goes into oDuplicates, and List.Remove then deletes the first
    ''' remaining occurrence once per repeat. So ["A","B","A","A"] becomes ["B","A"]: one copy
    ''' stays, at its last position. Matching is case-sensitive. Returns whether anything was
    ''' removed.
    ''' </summary>
    Public Function RemoveDuplicateRows(ByRef ls As List(Of String), Optional ByRef loRemoved As List(Of Object) = Nothing) As Boolean
        Dim bRemovedAny As Boolean = False

        Dim oBadgeFound As New Hashtable()
        Dim oDuplicates As New ArrayList()

        ' Find duplicate records.
        ' Add them to the ArrayList.
        For Each sTest As String In ls
            ' Check for this string.
            If oBadgeFound.Contains(sTest) Then
                ' Duplicate exists.
                oDuplicates.Add(sTest)
            Else
                ' New string. Add it.
                oBadgeFound.Add(sTest, String.Empty)
            End If
        Next
        ' Loop through the duplicate set.
        ' And remove them from my wd arrauy.
        For Each dupl As String In oDuplicates
            If loRemoved IsNot Nothing Then loRemoved.Add(dupl)
            ls.Remove(dupl)
            bRemovedAny = True
        Next

        Return bRemovedAny
    End Function

    Private Function DownloadLogIfRequired(Optional ByRef sErr As String = "") As Boolean
        DownloadLogIfRequired = True

        Dim dtNow As Date = DateTime.Now
        ' With a 5000 ms interval, a call 3 seconds after the last download returns True without
        ' contacting the board.
        If (dtNow - m_dLastDownloadLog).TotalMilliseconds < m_iTagCollectionIntervalMS Then Exit Function
        If Not oFreedom Is Nothing Then
            DownloadLogIfRequired = oFreedom.DownloadActivities(Nothing, sErr)
        End If

        ' The time is recorded even when the download fails, so a failed download waits a full
        ' interval before it is tried again.
        m_dLastDownloadLog = dtNow
    End Function

    Private Function StrCount(text As String, find As String) As Integer
        ' Regex.Split returns one more piece than there are matches, so subtracting one gives the
        ' count. find is treated as a regular expression pattern.
        Return System.Text.RegularExpressions.Regex.Split(text, find).Length - 1
    End Function

    ''' <summary>
    ''' Trims, then left-pads with "0" or keeps the rightmost characters unless bCutEnd is set. To
    ''' length 4, "1A" becomes "001A" and "12345" becomes "2345". An exception leaves sBadge as it
    ''' was last assigned.
    ''' </summary>
    Private Sub FormatUserBadgeToSpecificLength(ByRef sBadge As String, iLength As Integer, Optional bCutEnd As Boolean = False)
        Try
            sBadge = sBadge.Trim
            If sBadge.Length < iLength Then
                'PadLeft
                sBadge = sBadge.PadLeft(iLength, "0")
            ElseIf sBadge.Length > iLength Then
                'Cutsomething off
                If bCutEnd Then
                    sBadge = sBadge.Substring(0, iLength)
                Else
                    sBadge = sBadge.Substring(sBadge.Length - iLength, iLength)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Close()
        m_bAbortThread = True
        Dim tReadDateTime As DateTime = Microsoft.VisualBasic.Now()
        Dim tReadTimeout As TimeSpan = New TimeSpan(0, 0, 10)

        ' Polls every 10 ms for up to 10 seconds. The loop's longest single wait is 3 seconds, but
        ' base cleanup runs when the timeout expires whether or not the thread has finished.
        Do While Not m_bThreadDone AndAlso (Microsoft.VisualBasic.Now() - tReadDateTime) < tReadTimeout

            Threading.Thread.Sleep(10)
        Loop
        MyBase.Close()
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls
#End Region
End Class
