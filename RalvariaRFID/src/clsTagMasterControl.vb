' Keeps one RFID reader in step with the badge database and relays its activity log through a
' background thread. The constructor starts ControlLoop; the Notify methods, and the DB thread,
' only set flags or add to queues, and the loop does that work on its next pass. Each pass
' re-probes the connection, downloads the log when the interval has passed, purges the reader's
' log once a day in an early-morning window, reconciles personnel, retries queued user edits,
' restores settings and moves the gate. Reconciliation compares the reader's export with a
' per-reader database query, edits users that differ, deletes users the query no longer returns
' and bulk-uploads the rest as tab-delimited text. Close sets the abort flag and waits for the
' loop to end.
Imports System.IO
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Ralvaria.Models
Public Class clsTagMasterControl
	Inherits cBaseRFIDClass

#Region "Public Accessors"
	Public Event UserAdded(bSuccess As Boolean)
	Public Event UserEdited(bSuccess As Boolean)
	Public Event UsersDeleted(bSuccess As Boolean)
	Public Event ListOfUsersAdded(bSuccess As Boolean, iNumberOfUsersAdded As Integer)
	Public Event PurgeExecuted(bRet As Boolean)
	Public Event SettingsSaved(bSuccess As Boolean)
	Public Event SetPersonelToMatch(bSuccess As Boolean)
	Public Event GateOpened(bSuccess As Boolean)
	Public Event GateClosed(bSuccess As Boolean)
	Public Event TMLogDownloaded(lei As List(Of ActivityData))

	''' <summary>
	''' VB events can only be raised inside the class that declares them, so this lets other code
	''' raise TMLogDownloaded with a list it built.
	''' </summary>
	Public Sub RaiseTMLogDownloaded(lei As List(Of ActivityData))
		RaiseEvent TMLogDownloaded(lei)
	End Sub

	Public ReadOnly Property AntennaOneIsOn As Boolean
		Get
			'XPERFID.
			Return CBool(m_sCarrierOneOn)
		End Get
	End Property
	Public ReadOnly Property AntennaPowerLevel As Integer
		Get
			Return m_iAntennaOneLevel
		End Get
	End Property
	Public Overrides Property IPAddress As String
		Get
			Return m_sIPAddress
		End Get
		Set(ipa As String)
			' The setter passes the new address on to the reader object when one exists and always
			' keeps its own copy, so the getter returns the last value set through this property.
			If Not tmReader Is Nothing Then tmReader.IPAddress = ipa
			m_sIPAddress = ipa
		End Set
	End Property
	''' <summary>
	''' Gets/Sets the User Name Used to connect to the RFID Reader
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Property UserName As String
		Get
			Return m_sUserName
		End Get
		Set(un As String)
			' Same pattern as IPAddress: the reader object gets the value when it exists, and the
			' local field always does.
			If Not tmReader Is Nothing Then tmReader.UserName = un
			m_sUserName = un
		End Set
	End Property
	''' <summary>
	''' Gets/Sets the User Password Used to connect to the RFID Reader
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Property Password As String
		Get
			Return m_sPassword
		End Get
		Set(us As String)
			' Same pattern as IPAddress: the reader object gets the value when it exists, and the
			' local field always does.
			If Not tmReader Is Nothing Then tmReader.Password = us
			m_sPassword = us
		End Set
	End Property
	''' <summary>
	''' Gets/Sets Seconds to wait to update personel if nothing has changed
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property SecondsUntilUpdatePersonel() As Integer
		Get
			Return m_iSecondsUntilUpdatePersonel
		End Get
		Set(ByVal value As Integer)
			' ControlLoop compares this value with its own TimeSpan on every pass and rebuilds the
			' TimeSpan when they differ, so a change takes effect without restarting the thread.
			m_iSecondsUntilUpdatePersonel = value
		End Set
	End Property
	Public Property NumberOfMilliSecondsVendGate() As Integer
		Get
			Return m_iNumberMilliSecondsVendGate
		End Get
		Set(ByVal value As Integer)
			' Used as the due time of the one-shot timer that lowers the gate after a manual open.
			m_iNumberMilliSecondsVendGate = value
		End Set
	End Property

	Public Property OnlyKnownTags() As Boolean
		Get
			Return m_bOnlyKnownTags
		End Get
		Set(ByVal value As Boolean)
			m_bOnlyKnownTags = value
		End Set
	End Property
	''' <summary>
	''' Creates a new instance of the clsTagMaster control class
	''' </summary>
	''' <param name="sIP">Address of the Tagmaster</param>
	''' <param name="sUser">Login ID of the Tagmaster</param>
	''' <param name="sPass">Login Password of the Tagmaster</param>
	''' <remarks></remarks>
	Public Sub New(sIP As String, sUser As String, sPass As String, localId As Integer, iMSUntilDownload As Integer, bKnownBadges As Boolean, iSecondsUntilUpdatePersonel As Integer, iWaitToAlarm As Integer, db As Utilities.cDb)
		m_db = db 'must be ahead of any sql call

		' The reader object gets its address and credentials here, before the control thread
		' starts and first uses it.
		tmReader = New clsTagMaster()
		tmReader.IPAddress = sIP
		tmReader.UserName = sUser
		tmReader.Password = sPass

		m_iRFIDType = RFID_READER_TYPES.TAGMASTER_XT_3
		m_iTagCollectionIntervalMS = iMSUntilDownload
		m_iWaitToAlarmMS = iWaitToAlarm
		m_iID = localId
		m_iSecondsUntilUpdatePersonel = iSecondsUntilUpdatePersonel

		m_bOnlyKnownTags = bKnownBadges
		m_bTryConnection = True

		' The thread is named after the reader's address so that each reader's thread can be told
		' apart, and it is a background thread, so it does not keep the process alive on exit.
		m_tControlThread = New Threading.Thread(AddressOf ControlLoop)
		m_tControlThread.Name = sIP
		m_tControlThread.IsBackground = True
		m_tControlThread.Start()

		' With no arguments this only sets the update flag, so the first pass of ControlLoop runs
		' a full reconciliation against the database.
		NotifyThreadToUpdatePersonel() 'do this on first run
	End Sub

	''' <summary>
	''' Runs until m_bAbortThreadTagMaster is set and then sets m_bThreadDone, which Close waits on.
	''' Each pass first stays in the connect loop until a probe succeeds, then does the scheduled
	''' and requested work in a fixed order, then sets m_bTryConnection again so the next pass
	''' probes once more.
	''' </summary>
	Private Sub ControlLoop()

		Dim bOK, bDisconnectedMessageSent As Boolean
		bOK = False
		bDisconnectedMessageSent = False

		Dim sErr As String = ""

		Dim conn As DbConnection = Nothing

		' The purge window is the open interval from 03:00 to 04:00 local time; both ends are
		' excluded by the strict comparisons below.
		Dim tDownloadTime As New TimeSpan(3, 0, 0) 'download at 3am local time
		Dim tDownloadTimeEnd As New TimeSpan(4, 0, 0)
		Dim tTimeNow As TimeSpan = Date.Now.TimeOfDay
		Dim bConnectionChange As Boolean
		' Minimum gap between purges. It keeps the purge to one successful run per window even
		' though the loop passes through the window many times.
		Dim tPlaceHolder As New TimeSpan(12, 0, 0)
		Dim tCurrent As DateTime = Date.Now
		Dim tStartEpoch As New Date(1970, 1, 1)
		Dim tUpdatePersonel As New TimeSpan
		tUpdatePersonel = New TimeSpan(0, 0, m_iSecondsUntilUpdatePersonel)
		Dim tStart As DateTime
		' Failure messages back off: the first is logged at once, then one after 1 h, 5 h, 12 h
		' and 1 day of failing, then one for each further day.
		Dim tsReconnectInterval As TimeSpan = New TimeSpan(0, 1, 0, 0)
		Dim bFirstConnect As Boolean = True
		Dim bWasConnected As Boolean = False

		While True

			Try
				If m_bAbortThreadTagMaster Then Exit While
				tStart = Date.Now
				bConnectionChange = False
				While m_bTryConnection
					If m_bAbortThreadTagMaster Then Exit While

					' A reply longer than 50 characters is taken as a working connection; an empty
					' or short reply counts as a failure and leaves the probe in this loop.
					If tmReader.DownloadLists("", sErr).Length > 50 Then
						m_bTryConnection = False
						m_bConnected = True
					Else
						m_bConnected = False
						If bFirstConnect Then
							RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Failed to connect to Reader: " & sErr)
							bFirstConnect = False
						End If
						' Elapsed time is measured from tStart, the start of this pass, not from
						' the last message. Trace: after 1 h the interval becomes 5 h; after 5 h
						' it becomes 12 h; after 12 h it becomes 1 day (24 hours); from then on ">
						' 12" adds a day, so 2, 3, 4 days.
						If tsReconnectInterval < (Date.Now - tStart) Then
							RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Failed to connect to Reader.  Last connection: " & tStart.ToString("dd-MM-yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) + vbNewLine & sErr)
							Select Case tsReconnectInterval.TotalHours
								Case 1
									tsReconnectInterval = New TimeSpan(0, 5, 0, 0)
								Case 5
									tsReconnectInterval = New TimeSpan(0, 12, 0, 0)
								Case 12
									tsReconnectInterval = New TimeSpan(1, 0, 0, 0)
								Case > 12
									tsReconnectInterval = New TimeSpan(tsReconnectInterval.Days + 1, 0, 0, 0)
							End Select
						End If
					End If
					' bWasConnected is only updated after a successful connect, so this reports
					' the first success (False to True) or the first failure after being connected
					' (True to False). bConnectionChange limits it to one event per pass.
					If bWasConnected <> m_bConnected AndAlso Not bConnectionChange Then
						If m_bConnected Then
							RaiseConnectionEstablished(1, m_iID, "")
						Else
							' The flag records that a disconnect was reported. On reconnection
							' bWasConnected is still True, so the test above does not fire, and
							' the check after this loop reports the reconnection instead.
							bDisconnectedMessageSent = True
							RaiseConnectionEstablished(0, m_iID, "")
						End If
						bConnectionChange = True
						Threading.Thread.Sleep(500)
					End If
				End While


				If m_bAbortThreadTagMaster Then Exit While 'Abort thread if requested

				' A successful connection resets the back-off, so the next outage starts again at
				' one hour.
				tsReconnectInterval = New TimeSpan(0, 1, 0, 0) '(Re)set Reconnect Interval

				If bDisconnectedMessageSent Then
					RaiseConnectionEstablished(1, m_iID, "")
					bDisconnectedMessageSent = False
				End If

				bWasConnected = m_bConnected
				' Re-arms the immediate error message for the next connection failure.
				bFirstConnect = True 'Reset failed connection error prompt.

				' Only downloads when m_iTagCollectionIntervalMS has passed; m_dLastDownloadLog
				' starts at DateTime.MinValue, so the first pass always downloads.
				bOK = DownloadLogIfRequired(sErr)

				If Not bOK Then
					RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Failed to Download User Log: " & sErr)
				End If

				tTimeNow = Date.Now.TimeOfDay
				If (tTimeNow > tDownloadTime And tTimeNow < tDownloadTimeEnd) Then
					' m_dLastPurge starts at DateTime.MinValue and is updated only on success, so
					' a failed purge is retried on later passes within the same window.
					If tPlaceHolder <= Date.Now - m_dLastPurge Then
						'get date of last check
						bOK = ExecutePurgeIfRequired(sErr)
						RaiseEvent PurgeExecuted(bOK)
						If bOK Then
							m_dLastPurge = Date.Now
						End If
						'check last successful time
					End If
				End If

				'----update TagMaster with changes to badge list
				If tUpdatePersonel.TotalSeconds <> m_iSecondsUntilUpdatePersonel Then
					' Rebuilt only when the property value differs, e.g. setting
					' SecondsUntilUpdatePersonel to 600 changes the full reconcile period from 5
					' to 10 minutes.
					tUpdatePersonel = New TimeSpan(0, 0, m_iSecondsUntilUpdatePersonel)
				End If
				' Runs either when a Notify call asked for it or when the period since the last
				' successful full reconcile has passed.
				If m_bUpdatePersonel Or tUpdatePersonel <= Date.Now - m_dLastUpdatePersonel Then
					' The DB thread adds to the queues under the same lock, so none is added while they
					' are sent or cleared.
					SyncLock m_lsBadgeNo
						' With queued badges, only those are added, edited or deleted, and the
						' queues are cleared only on success, so a failed batch is retried at the
						' next trigger. m_dLastUpdatePersonel is not touched here.
						If m_lsBadgeNo.Count > 0 Or m_lsUsersToDelete.Count > 0 Then
							bOK = AddOrDeletePersonel(m_lsBadgeNo, m_lsUsersToDelete)
							If bOK Then
								m_lsBadgeNo.Clear()
								m_lsUsersToDelete.Clear()
							End If
						Else
							' A full reconcile against every badge the query returns for this
							' reader. Only its success restarts the period timer.
							bOK = AddOrDeletePersonel(Nothing, Nothing)
							If bOK Then
								m_dLastUpdatePersonel = Date.Now
							End If
						End If
					End SyncLock
					RaiseEvent SetPersonelToMatch(bOK)
					' Cleared whatever the result; retries of a failed batch come from the kept
					' queues and the period timer.
					m_bUpdatePersonel = False
				End If

				If m_bEditSingleUser And m_ldEditSingleUsers.Count > 0 Then
					' Walks backwards so that RemoveAt on a successful edit does not shift the
					' entries still to be visited; failed edits stay queued and are retried on
					' every pass.
					For x As Integer = m_ldEditSingleUsers.Count - 1 To 0 Step -1
						Dim di As Dictionary(Of String, String) = m_ldEditSingleUsers(x)
						' The reader signals a saved edit only through this text in its reply;
						' anything else counts as a failure.
						bOK = EditSingleUser(di, sErr).Contains("Successfully saved")
						RaiseEvent UserEdited(bOK)

						If Not bOK Then
							' di must hold "fname" and "lname" keys or this message itself throws,
							' and that is caught by the outer handler.
							RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Edit User Failed: " & di("fname") & " " & di("lname") & ": " & sErr)
						Else
							m_ldEditSingleUsers.RemoveAt(x)
						End If
					Next
					If m_ldEditSingleUsers.Count = 0 Then
						m_bEditSingleUser = False
					End If
				End If

				If m_bSetDefaultSettings Then
					' A non-empty reply from SetDefaults counts as success.
					bOK = SetDefaultSettings(sErr) <> ""
					RaiseEvent SettingsSaved(bOK)
					m_bSetDefaultSettings = False
				End If

				If m_bVendGate Then
					' m_bOpenGate chooses between raising and lowering, as set by
					' NotifyThreadToActuateRelay.
					tmReader.VendOrLowerGate(m_bOpenGate, sErr)
					RaiseEvent GateOpened(True)
					' A period of -1 makes the timer fire once, after NumberOfMilliSecondsVendGate
					' ms, to lower an opened gate. Holding it in a field keeps it from being
					' garbage-collected before it fires.
					If m_bOpenGate Then m_tmrThread = New System.Threading.Timer(AddressOf SendLower, Nothing, m_iNumberMilliSecondsVendGate, -1)
					If m_bOpenGate And bOK Then
						RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ACTIVITY, "Gate Manually Opened")
					ElseIf m_bOpenGate And Not bOK Then
						RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Failed to Open Gate: " & sErr)
					ElseIf Not m_bOpenGate And bOK Then
						RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ACTIVITY, "Gate Manually Closed")
					ElseIf Not m_bOpenGate And Not bOK Then
						RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Failed to Manually Close Gate: " & sErr)
					End If
					RaiseEvent GateOpened(bOK)
					m_bVendGate = False
				End If

				' Forces a new connection probe at the start of the next pass.
				m_bTryConnection = True

				' The 200 ms pause is skipped while work is pending, so a request set during this
				' pass is handled on the next pass without delay.
				If m_bAbortThreadTagMaster = False And m_bVendGate = False And m_bUpdatePersonel = False And m_bEditSingleUser = False Then
					Threading.Thread.Sleep(200)
				End If
			Catch ex As Exception
				' The exception text is logged and the reader is marked disconnected; the loop
				' carries on instead of letting the thread die.
				RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Error in TagMaster Thread: " & Utilities.GetExceptionText(ex, 25))
				If m_bAbortThreadTagMaster = False And m_bVendGate = False And m_bUpdatePersonel = False And m_bEditSingleUser = False Then
					Threading.Thread.Sleep(200)
				End If
				m_bConnected = False
			End Try
		End While

		' Close polls this flag to know that the loop has exited.
		m_bThreadDone = True
	End Sub

	Private m_bAbortThreadTagMaster As Boolean = False
	Private m_bThreadDone As Boolean = False

	''' <summary>
	''' Timer callback, run on a thread-pool thread rather than the control thread: always sends the
	''' lower command and raises GateClosed with True, whatever sErr holds afterwards.
	''' </summary>
	Private Sub SendLower(obj As Object)
		Dim sErr As String = ""
		tmReader.VendOrLowerGate(False, sErr)
		RaiseEvent GateClosed(True)
	End Sub
	Public Sub NotifyThreadToTestConnection()
		m_bTryConnection = True
	End Sub

	Public Sub NotifyThreadToRestoreFactoryDefaults()
		m_bSetDefaultSettings = True
	End Sub

	Public Sub NotifyThreadToPurgeDatabase()
		m_bPurgeDatabase = True
	End Sub

	''' <summary>
	''' Both fields are read on the control thread's next pass; a second call before then overwrites
	''' the direction of the first.
	''' </summary>
	Public Sub NotifyThreadToActuateRelay(bOpenGate As Boolean)
		m_bVendGate = True
		m_bOpenGate = bOpenGate
	End Sub

	''' <summary>
	''' Alert the thread to copy the list of badges to the reader.
	'''    Threadsafe, since this is called from the DB thread: the queues are changed under the lock the control thread holds while it sends them
	''' </summary>
	''' <param name="lsBadgeNo">A list of Badges</param>
	''' <param name="lsBadgesToDelete">A list of badges to remove from the access list</param>
	''' <remarks></remarks>
	Public Sub NotifyThreadToUpdatePersonel(Optional lsBadgeNo As List(Of BadgeData) = Nothing, Optional lsBadgesToDelete As List(Of String) = Nothing)
		Dim bFound As Boolean = False
		' m_lsBadgeNo is also the lock object that ControlLoop holds while it sends and clears
		' both queues.
		SyncLock m_lsBadgeNo
			If Not lsBadgeNo Is Nothing Then
				For Each badge In lsBadgeNo
					bFound = False
					For Each oldbadge In m_lsBadgeNo
						If oldbadge.badge_no = badge.badge_no Then
							bFound = True
							Exit For
						End If
					Next
					If Not bFound Then
						m_lsBadgeNo.Add(badge)
					End If
				Next
			End If

			If Not lsBadgesToDelete Is Nothing Then
				For Each b In lsBadgesToDelete
					If Not m_lsUsersToDelete.Contains(b) Then
						m_lsUsersToDelete.Add(b)
					End If
				Next
			End If
		End SyncLock

		' Set after the lock is released; the control thread only reads the flag and takes the
		' lock itself before touching the queues.
		m_bUpdatePersonel = True
	End Sub
	''' <summary>
	''' Cuts text to the field length used for names and company, 17 characters by default. E.g.
	''' "Bartholomew-Smithson" (20 characters) becomes "Bartholomew-Smith"; Nothing or "" becomes
	''' "".
	''' </summary>
	Private Function LimitLength(sInput As String, Optional len As Integer = 17) As String

		If String.IsNullOrEmpty(sInput) Then Return ""
		If sInput.Length > len Then
			Return sInput.Substring(0, len)
		Else : Return sInput
		End If

	End Function
	Private Enum TMBadgeInfo
		BADGE_NO
		SERIAL_NO
		LAST_NAME
		FIRST_NAME
		ACT_DATE
		EXP_DATE
		COMPANY
	End Enum
	''' <summary>
	''' Produces exactly 24 characters after trimming: shorter badges are padded with leading zeros,
	''' e.g. "ABC123" becomes 18 zeros followed by "ABC123", and longer badges keep only their first
	''' 24 characters.
	''' </summary>
	Public Function FormatUserBadgeToTagMaster(sBadge As String) As String
		Dim bout As String = ""
		sBadge = sBadge.Trim
		If sBadge.Length < 24 Then 'Tag Master Requires 24 Long for the BADGE_NO
			bout = sBadge.PadLeft(24, "0"c)
		ElseIf sBadge.Length > 24 Then
			bout = sBadge.Substring(0, 24)
		Else
			bout = sBadge
		End If
		Return bout
	End Function
	''' <summary>
	''' Formats the list of badges as a tab delimited string
	''' for a bulk upload to the reader.
	''' </summary>
	''' <remarks></remarks>
	Private Function CreateMemoryStreamForBulkUserUpload(dt As DataTable) As String
		'  25-Nov-2014 Would be testable if someone changed the way BOX IV makes its list of badges
		Dim badges As New List(Of String)
		Dim sBulkUploadString As String = ""
		If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
			'----This string is the header format, Dont change without TM
			sBulkUploadString = "#Tag ID" & vbTab & "Serial No" & vbTab & "Last Name" & vbTab & "Firs" &
				"t Name" & vbTab & "Effective Date" & vbTab & "Expiration Date" & vbTab & "C" &
				"ompany" & vbTab & "Floor" & vbTab & "License plate" & vbTab & "Model" & vbTab & "Col" &
				"or" & vbTab & "Weekdays early" & vbTab & "Weekdays peak" & vbTab & "Weekdays even" &
				"ing" & vbTab & "Sat. early" & vbTab & "Sat. peak" & vbTab & "Sat. evening" & vbTab &
				"Sun. early" & vbTab & "Sun. peak" & vbTab & "Sun. evening" + vbNewLine
			For Each dr As DataRow In dt.Rows
				If NullToBoolean(dr.Item("is_uhf")) Then
					Dim sActivationDate As String = NullToString(dr.Item("activation_date"), "")
					Dim sExpirationDate As String = NullToString(dr.Item("expiration_date"), "")
					Dim sFirstName As String = UnicodeToAsciiString(NullToString(dr.Item("first_name"), ""))
					Dim sLastName As String = UnicodeToAsciiString(NullToString(dr.Item("last_name"), ""))

					' Apostrophes are removed from names and company here, and the same is done in
					' AddOrDeletePersonel, so the values uploaded and the values compared later
					' are the same.
					sFirstName = sFirstName.Replace("'", "")
					sLastName = sLastName.Replace("'", "")

					Dim dBegin As Date
					If Not (sActivationDate = "") Then
						' Date.Parse uses the current culture, and its result is written out as
						' yyyy-MM-dd. With no activation date the fixed date 1999-12-30 is
						' written, and AddOrDeletePersonel uses the same default.
						dBegin = Date.Parse(sActivationDate)
						sActivationDate = dBegin.Date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
					Else
						dBegin = #12/30/1999#
						sActivationDate = dBegin.Date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
					End If

					Dim dEnd As Date
					If Not (sExpirationDate = "") Then
						dEnd = Date.Parse(sExpirationDate)
						sExpirationDate = dEnd.Date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
					Else
						' With no expiration date the fixed date 2037-12-30 is written, the same
						' default that AddOrDeletePersonel compares against.
						dEnd = New Date(2037, 12, 30)
						sExpirationDate = dEnd.Date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
					End If

					' Each flag is true when the query returned a name for that timezone group; a
					' non-empty 24x7 value sets all three.
					Dim start As Boolean = Not (dr.Item("Early") Is DBNull.Value)
					Dim stop1 As Boolean = Not (dr.Item("Peak") Is DBNull.Value)
					Dim eve As Boolean = Not (dr.Item("Eve") Is DBNull.Value)
					If NullToString(dr.Item("24x7"), "") <> "" Then
						start = True
						stop1 = True
						eve = True
					End If
					' Each group of three strings holds one flag. Written in the order below
					' (early for all three days, then peak, then evening), the row puts start,
					' stop1 and eve under each day's early, peak and evening columns, which
					' matches how AddOrDeletePersonel compares wkearly, wkpeak and wkevening.
					Dim earlyWday As String = IIf(start, "1", "0")
					Dim peakWday As String = IIf(start, "1", "0")
					Dim eveWday As String = IIf(start, "1", "0")

					Dim earlySat As String = IIf(stop1, "1", "0")
					Dim peakSat As String = IIf(stop1, "1", "0")
					Dim eveSat As String = IIf(stop1, "1", "0")

					Dim earlySun As String = IIf(eve, "1", "0")
					Dim peakSun As String = IIf(eve, "1", "0")
					Dim eveSun As String = IIf(eve, "1", "0")

					Dim sCompany As String = UnicodeToAsciiString(NullToString(dr.Item("company_name"), ""))
					If sCompany = "" Then
						' Empty company names become this fixed text, and AddOrDeletePersonel
						' substitutes the same text, so the two sides compare equal.
						sCompany = "Generic Company"
					End If
					sCompany = sCompany.Replace("'", "")

					sFirstName = LimitLength(sFirstName)
					sLastName = LimitLength(sLastName)
					sCompany = LimitLength(sCompany)

					Dim sBadge As String = UnicodeToAsciiString(NullToString(dr.Item("badge_no"), ""))
					sBadge = FormatUserBadgeToTagMaster(sBadge)

					' Floor, license plate, model and color are fixed filler values; the same
					' values are sent when a single user is edited.
					sBulkUploadString = sBulkUploadString & (sBadge & vbTab) +
						(dr.Item("badge_id") & vbTab) +
						(sLastName & vbTab) +
						(sFirstName & vbTab) +
						(sActivationDate & vbTab) +
						(sExpirationDate & vbTab) +
						(sCompany & vbTab) +
						("1" & vbTab) +
						("AAA1234" & vbTab) +
						("Placeholder" & vbTab) +
						("Color" & vbTab) +
						(earlyWday & vbTab) + (earlySat & vbTab) + (earlySun & vbTab) +
						(peakWday & vbTab) + (peakSat & vbTab) + (peakSun & vbTab) +
						(eveWday & vbTab) + (eveSat & vbTab) + eveSun + vbNewLine
				End If
			Next
			sBulkUploadString = sBulkUploadString.TrimEnd(vbNewLine) 'strip off last carriage return
		End If

		Return sBulkUploadString
	End Function

#End Region
#Region "Private Accessors"
	Private tmReader As clsTagMaster
	Private m_sCarrierOneOn As Boolean
	Private m_iAntennaOneLevel As Integer

	Private m_iSecondsUntilUpdatePersonel As Integer = 300 'defaults to 5 minutes
	Private m_iNumberMilliSecondsVendGate As Integer = 5000 'defaults to 5 seconds
	Private m_bUpdatePersonel As Boolean
	Private m_bOnlyKnownTags As Boolean = True
	Private m_lsBadgeNo As New List(Of BadgeData)
	Private m_dLastUpdatePersonel As DateTime
	Private m_bTryConnection As Boolean
	Private m_bGetLog As Boolean

	'For GetPersonel
	Private m_bDeleteUsers As Boolean
	Private m_lsUsersToDelete As New List(Of String)

	Private m_bAddSingleUser As Boolean
	Private m_ldAddSingleUsers As New List(Of Dictionary(Of String, String))

	Private m_bEditSingleUser As Boolean
	Private m_ldEditSingleUsers As New List(Of Dictionary(Of String, String))

	Private m_bAddListUsers As Boolean
	Private m_mStream As MemoryStream
	Private m_iNumberOfUsersToAdd As Integer

	Private m_bGetSettings As Boolean
	Private m_dUserAddList As List(Of Dictionary(Of String, String))
	Private m_bSetDefaultSettings As Boolean = False
	Private m_db As Utilities.cDb = Nothing

#End Region
#Region "String definitions"
#End Region


	Private dPreviousMax As DateTime = Nothing
	Private disposedValue As Boolean

	Private Const m_dTimeToPurge As DateTime = #3:00:00 AM#

	Private m_tControlThread As Threading.Thread = Nothing
	Private m_tmrThread As Threading.Timer = Nothing
	Private m_bPurgeDatabase As Boolean
	Private m_bVendGate As Boolean
	Private m_bOpenGate As Boolean
	Private m_dLastPurge As DateTime
	Private m_dLastDownloadLog As DateTime

#Region "functions"

	''' <summary>
	''' An empty list returns "" without contacting the reader; AddOrDeletePersonel only calls it
	''' with at least one entry, because it treats "" as a failure.
	''' </summary>
	Public Function DeleteUsers(lstDeleteUsers As List(Of String), Optional ByRef sErr As String = "") As String
		Dim sRetVal As String = ""
		If lstDeleteUsers.Count > 0 Then

			sRetVal = tmReader.DeleteUsers(lstDeleteUsers, sErr)
		End If

		Return sRetVal
	End Function


	''' <summary>
	''' Sends the tab-delimited text as a plain-text file field named "importfile", plus an
	''' action=Import form field. The reply text is returned for the caller to classify.
	''' </summary>
	Private Function AddListOfUsersToTagMaster(sTabDelimited As String, Optional ByRef sErr As String = "") As String
		Dim mimType As String = "text/plain"
		Dim mimFile As String = "importfile"
		Dim lsExtras As New Dictionary(Of String, String)
		lsExtras.Add("action", "Import")
		Return tmReader.PostWithMultipartData(mimType, mimFile, "/cgi-bin/acts/personnel.cgi?action=importbulk", sTabDelimited, lsExtras, True, sErr)
	End Function

	''' <summary>
	''' di must contain "target", which picks the reader user to change in the URL; every entry of
	''' di is also sent as a form field.
	''' </summary>
	Private Function EditSingleUser(di As Dictionary(Of String, String), Optional ByRef sErr As String = "") As String
		Dim mimType As String = "text/plain"
		Dim mimFile As String = "file"

		Dim sPostAddr As String = String.Format("/cgi-bin/acts/personnel.cgi?action=Edit&target={0}", di("target"))

		Return tmReader.PostWithMultipartData(mimType, mimFile, sPostAddr, Nothing, di, True, sErr)
	End Function

	''' <summary>
	''' Returns Nothing and sets sErr when the reader reports no event table, data pulling is off,
	''' the reply is empty or parsing throws. Returns the DataSet's "log" table otherwise, which can
	''' itself be Nothing if no table has that name.
	''' </summary>
	Public Function GetLog(Optional ByRef sErr As String = "") As DataTable

		Dim dTableLog As DataTable
		Dim dSetLog As DataSet

		dSetLog = New DataSet
		dTableLog = New DataTable

		Try

			Dim sXML As String = tmReader.DownloadLists("/cgi-bin/acts/pulldata.cgi?format=xml&table=log", sErr)

			If sXML.Contains("no such table: event") Then
				sErr = "Critical Error: TM Reader not configured for events"
				Return Nothing
			End If

			If sXML.Contains("Data pulling is disabled") Then
				sErr = "Data pulling is turned off.  Please turn data pulling back on to receive activities."
				Return Nothing
			End If

			If Not (sXML = "") Then
				If sXML.Contains("&") Then
					' A bare "&" is not allowed in XML text, so it is replaced before ReadXml
					' parses the reply.
					sXML = sXML.Replace("&", "AND")
				End If
				Dim xmlStr1 As StringReader = New StringReader(sXML)
				dSetLog.ReadXml(xmlStr1)
			Else
				sErr = "XML is blank"
				Return Nothing
			End If

			If Not (dSetLog Is Nothing) And dSetLog.Tables.Count > 0 Then
				dTableLog = dSetLog.Tables("log")
			Else
				sErr = "There is no Log to get"
			End If
		Catch ex As Exception
			sErr = ex.Message + ": Cannot process log"
			Return Nothing
		End Try
		Return dTableLog
	End Function


	''' <summary>
	''' Turns new log rows into tag objects and raises them in one batch. Returns False only when
	''' GetLog failed; an empty log is a success.
	''' </summary>
	Public Function ProcessLogDownloadedInXPE(Optional ByRef sErr As String = "") As Boolean
		Dim bRet As Boolean = False
		Dim bwarnlogsize As Boolean = False

		Dim dtBadgeReads As DataTable = GetLog(sErr)

		If dtBadgeReads Is Nothing Then
			sErr = "Tagmaster Log Error: " + sErr
			Return False
		End If

		Dim bMessageSaved As Boolean
		Dim lTags As New List(Of clsRFIDTag)
		Dim tCurrent As DateTime
		If dtBadgeReads.Rows.Count < 1 Then
			'no event to update
			sErr = ""
			Return True
		End If

		' A log with more than 1000 rows is purged from the reader after it has been processed.
		If dtBadgeReads.Rows.Count > 1000 Then
			bwarnlogsize = True
		End If
		bMessageSaved = True
		For Each dr As DataRow In dtBadgeReads.Rows
			tCurrent = NullToDate(dr.Item("timestamp"))
			' dPreviousMax is kept across calls and rises with each row taken, so only a row newer
			' than every row kept before it is raised. E.g. with dPreviousMax at 09:59 and rows at
			' 10:00, 10:05 and 10:03, the first two are raised and 10:03 is skipped.
			If dPreviousMax < tCurrent Then
				Dim eyeD As clsRFIDTag = New clsRFIDTag(dr)
				If Not eyeD Is Nothing Then
					lTags.Add(eyeD)
				End If
				dPreviousMax = tCurrent
			End If
		Next
		If lTags.Count > 0 Then
			RaiseTagsScanned(lTags)
		End If

		If bwarnlogsize And bMessageSaved Then
			PurgeData(sErr)
		End If
		Return bMessageSaved
	End Function
	''' <summary>
	''' Returns Nothing on a "report error" reply. An empty reply gives a table with no columns; the
	''' reader's no-result message gives the 20 columns with no rows; otherwise each line becomes
	''' one row.
	''' </summary>
	Public Function GetCurrentPersonel(Optional ByRef sErr As String = "") As DataTable
		Dim dt As New DataTable

		Dim sLists As String = tmReader.DownloadLists("/cgi-bin/acts/export.txt?rtype=export", sErr)

		If sLists.ToLower.Contains("report error") Then
			sErr = sLists
			Return Nothing 'could't get personel	
		End If
		If sLists.Length > 0 Then
			dt.Columns.Add("cardid")
			dt.Columns.Add("serialno")
			dt.Columns.Add("lname")
			dt.Columns.Add("fname")
			dt.Columns.Add("effdate")
			dt.Columns.Add("expdate")
			dt.Columns.Add("company")
			dt.Columns.Add("floor")
			dt.Columns.Add("licplate")
			dt.Columns.Add("model")
			dt.Columns.Add("color")
			dt.Columns.Add("wkearly")
			dt.Columns.Add("wkpeak")
			dt.Columns.Add("wkevening")
			dt.Columns.Add("satearly")
			dt.Columns.Add("satpeak")
			dt.Columns.Add("satevening")
			dt.Columns.Add("sunearly")
			dt.Columns.Add("sunpeak")
			dt.Columns.Add("sunevening")
			If Not sLists.Contains("Sorry, the query didn't return any result.") Then

				' Lines are split on line feed only. Reading stops at the first empty line, which
				' includes the one after a trailing line feed.
				Dim lineList() As String = sLists.Split(vbLf)
				For Each badgeLine As String In lineList

					If badgeLine = "" Then
						Exit For
					End If

					Dim singleBadge() As String = badgeLine.Split(vbTab)

					' Fields fill the columns in order. A line with fewer fields leaves the last
					' columns empty; a line with more than 20 fields makes DataRowCollection.Add
					' throw.
					dt.Rows.Add(singleBadge)

				Next
			End If
		End If
		Return dt
	End Function


	''' <summary>
	''' Matches the reader's users to this reader's database badges by serialno equal to badge_id.
	''' Matched users that differ are edited one by one, reader users with no match are deleted by
	''' cardid, and database badges left over are bulk-uploaded. With a list to add, the query is
	''' limited to those badges, and reader users whose serialno matches no badge id in the list are
	''' skipped: neither edited nor deleted. Errors go out through RaiseRFIDMessage, and sErr is
	''' cleared on return.
	''' </summary>
	Public Function AddOrDeletePersonel(Optional lsBadgeNumbersToAdd As List(Of BadgeData) = Nothing,
																				Optional lsBadgeNumbersToDelete As List(Of String) = Nothing,
																				Optional ByRef sErr As String = "") As Boolean

		'Best to think of this as a membership test.  we want set 1 and set 2 to have the same members in them.
		Dim dt = GetCurrentPersonel(sErr) 'get tagmaster badge list
		' Without the reader's current list nothing can be compared, so nothing is changed and
		' False makes ControlLoop keep its queues.
		If (dt Is Nothing) Then
			RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Bulk Download Failed: Failed to download list of TM users" + vbNewLine + sErr)
			Return False 'could't get personel			
		End If

		If lsBadgeNumbersToDelete Is Nothing Then
			lsBadgeNumbersToDelete = New List(Of String) 'Create a large list just in case of big data error
		End If

		Dim bRet As Boolean = True
		'sRetVal Is used for both insert and removal of users from TagMaster database
		Dim sRetVal As String = ""
		'create large dtable
		Dim dUXTable As DataTable = Nothing
		Try
			If Not lsBadgeNumbersToAdd Is Nothing AndAlso lsBadgeNumbersToAdd.Count > 0 Then
				Dim sBadgeNumbersWhere As String = " AND b.badge_no IN ("
				For Each sBadge In lsBadgeNumbersToAdd
					sBadgeNumbersWhere += "'" & Replace(sBadge.badge_no, "'", "''") & "', "
				Next
				' Drops the trailing ", ", e.g. badges A and B give " AND b.badge_no IN ('A',
				' 'B')". Quotes inside badge numbers are doubled.
				sBadgeNumbersWhere = sBadgeNumbersWhere.Substring(0, sBadgeNumbersWhere.Length - 2)
				sBadgeNumbersWhere += ")"
				dUXTable = m_db.GetDataTableBySQL(SQL_GETPERSONNEL(m_iID, sBadgeNumbersWhere), Nothing, Nothing)
			Else
				dUXTable = m_db.GetDataTableBySQL(SQL_GETPERSONNEL(m_iID), Nothing, Nothing, sErr)
			End If
			'check to see if the set of badges is not a set, but a list (it should be a set) 
			'even though after deduplication, the list should be a set.
			'lets see if we get any errors in the events log to see if an exception is cast when a non unique badge is there and no unique index can be used.
			Dim ldDuplicatesRemoved As New List(Of Object)()
			' Duplicate badge numbers stop the whole sync: the names are logged and True is
			' returned, so ControlLoop treats the run as done and clears its queues without any
			' reader change.
			If (RemoveDuplicateRows(dUXTable, "badge_no", ldDuplicatesRemoved)) Then
				Dim errorTxt As String = ""
				For Each badge As String In ldDuplicatesRemoved
					errorTxt += badge + ", "
				Next
				If errorTxt.Length > 0 Then
					errorTxt = errorTxt.Substring(0, errorTxt.Length - 2)
				End If
				RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Failed to Upload badges:  The following badges are duplicates." + vbNewLine + errorTxt + vbNewLine + "Please dispose of one of the duplicated badges with these numbers.")

				Return True
			End If
			Dim bFound As Boolean = False
			If (Not (dt Is Nothing) And Not (dUXTable Is Nothing)) Then

				For Each dr As DataRow In dt.Rows
					'if requested, has a badge we want to delete, delete it from being added to list.

					If Not lsBadgeNumbersToAdd Is Nothing AndAlso lsBadgeNumbersToAdd.Count > 0 Then
						'Match each user on the reader to a database entry
						Dim bFoundBadge As Boolean = False
						For Each badge In lsBadgeNumbersToAdd
							If (NullToString(badge.id, "") = NullToString(dr.Item("serialno"), "")) Then
								bFoundBadge = True
								Exit For
							End If
						Next
						'This is a big test... for every reader 
						'comparisons would be very small set
						If Not bFoundBadge Then
							Continue For
						End If
					End If

					' Every database row that is matched or has an empty badge_no is deleted and
					' removed at once with AcceptChanges. Whatever is left after all reader rows
					' are checked is exactly what gets bulk-uploaded.
					If dUXTable.Rows.Count > 0 Then
						'compare one entery for each, what does this do?  <= 10 when 10 is list size.
						For x As Integer = dUXTable.Rows.Count - 1 To 0 Step -1
							Dim s1 As String
							s1 = NullToString(dr.Item("serialno"), "")

							If NullToString(dUXTable.Rows(x).Item("badge_no"), "") = "" Then
								dUXTable.Rows(x).Delete()
								dUXTable.AcceptChanges()
							ElseIf s1 = NullToString(dUXTable.Rows(x).Item("badge_id"), "") Then
								bFound = True
								Dim sActivationDate As String = NullToString(dUXTable.Rows(x).Item("activation_date"), "")
								Dim sExpirationDate As String = NullToString(dUXTable.Rows(x).Item("expiration_date"), "")

								Dim bIs24x7 As Boolean = (NullToString(dUXTable.Rows(x).Item("24x7"), "") <> "")


								Dim TimeE As Boolean = Not (dUXTable.Rows(x).Item("Early") Is DBNull.Value)
								Dim TimeP As Boolean = Not (dUXTable.Rows(x).Item("Peak") Is DBNull.Value)
								Dim TimeX As Boolean = Not (dUXTable.Rows(x).Item("Eve") Is DBNull.Value)

								If bIs24x7 Then
									TimeE = True
									TimeP = True
									TimeX = True
								End If

								' Only the weekday columns are read back from the reader, since
								' the upload writes the same flag for weekdays, Saturday and
								' Sunday.
								Dim TimeEtm As Boolean = NullToString(dr.Item("wkearly"), "") = "1"
								Dim TimePtm As Boolean = NullToString(dr.Item("wkpeak"), "") = "1"
								Dim TimeXtm As Boolean = NullToString(dr.Item("wkevening"), "") = "1"

								If (sActivationDate <> "") Then
									Dim ddDate As Date = Date.Parse(sActivationDate)
									sActivationDate = ddDate.Date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) 'format date properly
								Else
									sActivationDate = "1999-12-30"
								End If

								If (sExpirationDate <> "") Then
									Dim ddDate As Date = Date.Parse(sExpirationDate)
									sExpirationDate = ddDate.Date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) 'format date properly
								Else
									Dim dEnd As New Date(2037, 12, 30)
									sExpirationDate = dEnd.Date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
								End If
								Dim firstName As String = UnicodeToAsciiString(NullToString(dUXTable.Rows(x).Item("first_name"), "").Replace("'", "").Trim)
								Dim lastName As String = UnicodeToAsciiString(NullToString(dUXTable.Rows(x).Item("last_name"), "").Replace("'", "").Trim)
								Dim badge As String = UnicodeToAsciiString(NullToString(dUXTable.Rows(x).Item("badge_no"), "").Trim)
								badge = FormatUserBadgeToTagMaster(badge)

								Dim companyName As String = UnicodeToAsciiString(NullToString(dUXTable.Rows(x).Item("company_name"), "").Replace("'", "").Trim)
								Dim companyNameTm As String = NullToString(dr.Item("company"), "").Trim
								If companyName = "" Then
									companyName = "Generic Company"
								End If
								' The reader's export shows an empty company as "NULL", so it is
								' mapped to the same default as the database side before the two
								' are compared.
								If (companyNameTm = "NULL") Then
									companyNameTm = "Generic Company"
								End If
								firstName = LimitLength(firstName)
								lastName = LimitLength(lastName)
								companyName = LimitLength(companyName)

								' "NULL" dates from the reader become "", which never equals the
								' formatted database date, so such users are always edited.
								If dr.Item("effdate") = "NULL" Then
									dr.Item("effdate") = ""
								End If

								If dr.Item("expdate") = "NULL" Then
									dr.Item("expdate") = ""
								End If

								' Any difference in dates, names, company, tag number or the three
								' time flags makes this reader user be rewritten with the database
								' values.
								If ((sActivationDate <> NullToString(dr.Item("effdate"), "")) _
									 Or (sExpirationDate <> NullToString(dr.Item("expdate"), "")) _
									 Or (firstName <> NullToString(dr.Item("fname"), "")) _
									 Or (lastName <> NullToString(dr.Item("lname"), "")) _
									 Or (companyName <> companyNameTm) _
									 Or (badge <> NullToString(dr.Item("cardid"), "")) _
									 Or (TimeE <> TimeEtm) _
									 Or (TimeP <> TimePtm) _
									 Or (TimeX <> TimeXtm) _
									 ) Then
									'We want TM to be the same as what we see on sitemgr/badge interface
									Dim sUpdate As String = ""
									sUpdate += "Edit Required. Differing Fields (XPE : TM)" + vbNewLine
									If (sActivationDate <> NullToString(dr.Item("effdate"), "")) Then

										sUpdate += "Activation Date:" & sActivationDate & ":" & NullToString(dr.Item("effdate"), "") + vbNewLine
									End If

									If sExpirationDate <> NullToString(dr.Item("expdate"), "") Then
										sUpdate += "Expiration Date:" & sExpirationDate & ":" & NullToString(dr.Item("expdate"), "") + vbNewLine
									End If

									If firstName <> NullToString(dr.Item("fname"), "") Then
										sUpdate += "First Name:" & firstName & ":" & NullToString(dr.Item("fname"), "") + vbNewLine
									End If

									If lastName <> NullToString(dr.Item("lname"), "") Then
										sUpdate += "Last Name:" & lastName & ":" & NullToString(dr.Item("lname"), "") + vbNewLine
									End If

									If companyName <> companyNameTm Then
										sUpdate += "Company Name:" & companyName & ":" & companyNameTm + vbNewLine
									End If
									If badge <> NullToString(dr.Item("cardid"), "") Then
										sUpdate += "Tag No:" & badge & ":" & NullToString(dr.Item("cardid"), "") + vbNewLine
									End If

									If (TimeE <> TimeEtm) _
										Or (TimeP <> TimePtm) _
										Or (TimeX <> TimeXtm) Then
										sUpdate += "Time Info XPE.  Early " & TimeE & " Peak " & TimeP & " Eve " & TimeX + vbNewLine
										sUpdate += "Time Info TM.  Early " & TimeEtm & " Peak " & TimePtm & " Eve " & TimeXtm + vbNewLine
									End If

									Dim saParams As New Dictionary(Of String, String)

									' target names the user as the reader knows it now, and cardid
									' carries the formatted database badge, so an edit can also
									' change the tag number.
									saParams.Add("target", NullToString(dr.Item("cardid"), ""))
									saParams.Add("cardid", badge)  'not sure what "Target" is
									saParams.Add("serialno", NullToString(dr.Item("serialno"), ""))  'serialno, which is actually ID?
									saParams.Add("file", "")


									saParams.Add("fname", firstName)

									saParams.Add("lname", lastName)

									If (sActivationDate <> NullToString(dr.Item("effdate"), "")) Then
										saParams.Add("effdate", sActivationDate)
									Else
										saParams.Add("effdate", NullToString(dr.Item("effdate"), ""))
									End If

									If (sExpirationDate <> NullToString(dr.Item("expdate"), "")) Then
										saParams.Add("expdate", sExpirationDate)
									Else
										saParams.Add("expdate", NullToString(dr.Item("expdate"), ""))
									End If

									saParams.Add("company", companyName)

									saParams.Add("floor", "1")

									saParams.Add("licplate", "AAA1234")

									saParams.Add("model", "Placeholder")

									saParams.Add("color", "Color")

									' The time checkboxes are sent only when on; a flag that is
									' off is sent by leaving its field out.
									saParams.Add("allbox", "off")

									If TimeE Then
										saParams.Add("wkearly", "on")
										saParams.Add("satearly", "on")
										saParams.Add("sunearly", "on")
									End If

									If TimeP Then
										saParams.Add("wkpeak", "on")
										saParams.Add("satpeak", "on")
										saParams.Add("sunpeak", "on")
									End If

									If TimeX Then
										saParams.Add("wkeve", "on")
										saParams.Add("sateve", "on")
										saParams.Add("suneve", "on")
									End If

									saParams.Add("action", "Save")

									sRetVal = EditSingleUser(saParams, sErr)

									' The reply is sorted by its text: the success phrase means
									' saved; any other reply over 50 characters is an edit refused
									' by the reader; a short or empty one is treated as a lost
									' connection, matching the 50-character test in ControlLoop.
									If sRetVal.Contains("Successfully saved") Then
										RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ACTIVITY, "TM User Edited: " & saParams("serialno") + " - " + saParams("cardid") + vbNewLine + sUpdate)
									ElseIf sRetVal.Length > 50 Then
										RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Personel Edit Failed: Failed to edit badge: " & NullToString(dUXTable.Rows(x).Item("badge_no"), "") & vbNewLine & "Name: " & NullToString(dUXTable.Rows(x).Item("first_name"), "") & " " & NullToString(dUXTable.Rows(x).Item("last_name"), "") + vbNewLine + sRetVal + vbNewLine + sErr)
										sErr = "Failed to edit badge: " & sErr
									Else
										RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Failed to Connect: Connection failed while attempting to update reader personel: " & sErr)
										sErr = "Failed to connect to reader while attempting to update reader personel: " & sErr
									End If
								End If
								' The matched row leaves the table whether or not the edit worked,
								' so it is not bulk-uploaded as a new user.
								dUXTable.Rows(x).Delete()
								dUXTable.AcceptChanges()
								Exit For
							Else
								bFound = False
							End If
						Next
					Else
						bFound = False
					End If
					If Not bFound Then
						' Reader users whose serialno matched no database row are marked for
						' deletion by their cardid.
						lsBadgeNumbersToDelete.Add(NullToString(dr.Item("cardid"), ""))
					End If
				Next
			End If

			If lsBadgeNumbersToDelete.Count > 0 Then
				'delete the users, which is the tagms uniqueidentifier
				sRetVal = DeleteUsers(lsBadgeNumbersToDelete, sErr)
				' A refused or failed request returns "" with the reason in sErr.
				bRet = (sRetVal <> "")

				If Not bRet Then
					RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Failed to Delete Badges: " & sErr + vbNewLine + sRetVal)
				Else
					Dim saBadges As String = ""
					For Each b In lsBadgeNumbersToDelete
						saBadges += b + ","
					Next
					' Builds a comma list for the log, e.g. "X,Y" from entries X and Y.
					saBadges = saBadges.TrimEnd(","c)
					RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ACTIVITY, "TM Deleted: " & saBadges)
				End If
			End If

			If (Not (dUXTable Is Nothing)) Then
				If (dUXTable.Rows.Count > 0) Then

					Dim bfs As String = CreateMemoryStreamForBulkUserUpload(dUXTable)

					Dim ipersonel As Integer = dUXTable.Rows.Count
					If ipersonel > 0 Then
						' Upload replies are classified by text: "Successfully added 0 people."
						' with a list to add counts as success, "Error inserting" or no
						' "Successfully added " counts as failure, and anything else is a success.
						sRetVal = AddListOfUsersToTagMaster(bfs, sErr)
						If Not lsBadgeNumbersToAdd Is Nothing AndAlso lsBadgeNumbersToAdd.Count > 0 AndAlso sRetVal.Contains("Successfully added 0 people.") Then
							'This is a special case where we only expect exactly zero records to be changed.
							bRet = True 'zero records updated... this scenario is a success
						ElseIf sRetVal.Contains("Error inserting") Then
							bRet = False
							RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Bulk Upload Failed: Failed to upload bulk list of users to reader: " & sErr + vbNewLine + sRetVal)
						ElseIf Not sRetVal.Contains("Successfully added ") Then
							bRet = False
							RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Bulk Upload Failed: Failed to upload bulk list of users to reader: " & sErr + vbNewLine + sRetVal)
						Else
							bRet = True
							RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ACTIVITY, tmReader.IPAddress & " : TM Bulk Upload Succeeded. Successfully added the list of " & ipersonel & " users to the reader")
						End If
						If bRet = False Then
							Try
								' On failure the uploaded text is written to the app data folder
								' under a name built from the reader address, with ":" replaced by
								' "_". A failed write is ignored so that it cannot change the
								' result.
								Utilities.SaveTextToFile(bfs, Utilities.GetAndCreateAppDataPath(True) & tmReader.IPAddress.Replace(":", "_") & "_debug_error_upload.txt", "", False)
							Catch ex As Exception
							End Try
						End If
					End If
				End If
			End If

		Catch ex As Exception
			RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "AddorDeletePersonel exception: " & Utilities.GetExceptionText(ex, 25) & " " & sErr)
			bRet = False
		End Try

		' Callers always get an empty sErr; failure details have already been raised as messages.
		sErr = ""
		Return bRet
	End Function

	'.Net dev community, i know you are good, but why isn't this included in the standard .net framework?
	Public Function RemoveDuplicateRows(ByRef dTable As DataTable, colName As String, Optional ByRef loRemoved As List(Of Object) = Nothing) As Boolean
		Dim hTable As Hashtable = New Hashtable()
		Dim duplicateList As ArrayList = New ArrayList()
		Dim bDedup As Boolean = False

		'Add list of all the unique item value to hashtable, which stores combination of key, value pair.
		'And add duplicate item value in arraylist.
		For Each drow As DataRow In dTable.Rows
			If hTable.Contains(drow(colName)) Then
				duplicateList.Add(drow) ' Add duplicate item
			Else
				hTable.Add(drow(colName), String.Empty)
			End If
		Next

		'Removing a list of duplicate items from datatable.
		For Each dRow As DataRow In duplicateList
			loRemoved.Add(dRow(colName))
			dTable.Rows.Remove(dRow)
			bDedup = True
		Next

		Return bDedup
	End Function

	Private Function SetDefaultSettings(Optional ByRef sErr As String = "") As String
		Return tmReader.SetDefaults(sErr)
	End Function

	''' <summary>
	''' Success is detected only by the reader's reply text; both outcomes are logged.
	''' </summary>
	Private Function PurgeData(Optional sErr As String = "") As Boolean
		PurgeData = False

		Dim sType As String = "text/plain"
		Dim sFile As String = "backupfile"
		Dim lsExtras As New Dictionary(Of String, String)
		lsExtras.Add("action", "Purge Log Data Now")
		lsExtras.Add("backupfile", "")
		If tmReader.PostWithMultipartData(sType, sFile, "/cgi-bin/acts/tools.cgi", Nothing, lsExtras, True, sErr).Contains("Successfully purged log data") Then
			PurgeData = True
			RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ACTIVITY, "TM Purge Succeeded. All data was removed from reader")

		Else
			PurgeData = False
			RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.LOG_ERROR, "Purge Failed: " & sErr)
		End If

	End Function


	''' <summary>
	''' ControlLoop only calls this inside the 03:00 to 04:00 window. DateDiff counts hour
	''' boundaries crossed, so at least 24 must lie between the last purge and now. The log is
	''' downloaded first, and the purge runs only if that worked, so rows are not lost unprocessed.
	''' </summary>
	Private Function ExecutePurgeIfRequired(Optional ByRef sErr As String = "") As Boolean
		Dim bRet As Boolean = True
		Dim tNow As DateTime = Date.Now
		If DateDiff(DateInterval.Hour, m_dLastPurge, tNow) >= 24 Then
			bRet = ProcessLogDownloadedInXPE(sErr) 'first download the log
			If bRet Then 'no error
				bRet = PurgeData(sErr)
			End If

		End If
		Return bRet
	End Function
	Private Function DownloadLogIfRequired(Optional ByRef sErr As String = "") As Boolean
		Dim bRet As Boolean = True
		Dim tNow As DateTime = Date.Now
		Dim tDiff As TimeSpan = tNow - m_dLastDownloadLog
		' E.g. with an interval of 60000 ms the log is fetched at most once a minute. The time is
		' recorded even when the download failed, so a failure waits a full interval before the
		' next try.
		If tDiff.TotalMilliseconds >= m_iTagCollectionIntervalMS Then
			bRet = ProcessLogDownloadedInXPE(sErr)
			m_dLastDownloadLog = tNow
		End If
		Return bRet
	End Function

	''' <summary>
	''' find is used as a regular expression pattern; the count is the number of parts minus one,
	''' e.g. "a,b,c" with "," gives 3 parts and returns 2.
	''' </summary>
	Private Function StrCount(ByVal text As String, ByVal find As String) As Integer
		Return Regex.Split(text, find).Length() - 1
	End Function

	''' <summary>
	''' Returns False when no row is found or the query returns Nothing; otherwise it returns the
	''' is_uhf value of the first row. Quotes in the badge number are doubled.
	''' </summary>
	Private Function CheckIfBadgeIsUHFHex(sBadge As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing)
		Dim bRes As Boolean = False
		Dim sSQL As String = "SELECT t.is_uhf" &
										" FROM badges b" &
										" LEFT JOIN badge_types t ON b.badge_type_id = t.id" &
										" WHERE b.badge_no = '" & Replace(sBadge, "'", "''") & "'" &
										"  AND b.deleted_at IS NULL"
		Dim saErr As String = ""
		Dim dt = m_db.GetDataTableBySQL(sSQL, conn, trans, saErr)
		If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
			bRes = NullToBoolean(dt.Rows(0).Item("is_uhf"))
		End If
		Return bRes
	End Function

	''' <summary>
	''' Both dialects return one row per badge for the given reader, grouped by b.id. The 24x7
	''' column is non-empty when a group-to-reader link has no timezone, and Early, Peak and Eve
	''' hold the timezone name when one of those named timezones is linked. sWhere is placed before
	''' GROUP BY, so it must begin with "AND".
	''' </summary>
	Private Function SQL_GETPERSONNEL(iID As Integer, Optional sWhere As String = "") As String
		Dim sRet = ""
		Select Case m_db.GetDBType()
			Case Utilities.DB_TYPES.MYSQL
				sRet = "SELECT u.first_name, u.last_name, t.is_uhf, b.badge_no, b.id as badge_id, b.activation_date, b.expiration_date, c.name AS 'company_name', gu.group_id " &
			 ",MAX((SELECT CASE WHEN tz.ID IS NULL THEN '24x7' ELSE '' END AS '24x7' from groups_readers" &
				" LEFT JOIN readers ON groups_readers.reader_id = readers.id" &
				" LEFT JOIN rfid_readers ON readers.rfid_reader_id = rfid_readers.id" &
				" LEFT JOIN timezones tz on tz.id = groups_readers.timezone_id" &
				" INNER JOIN groups_users ON groups_users.user_id = u.id" &
				" AND groups_users.group_id = groups_readers.group_id" &
				" WHERE groups_readers.deleted_at IS NULL AND groups_users.deleted_at IS NULL" &
				" AND tz.deleted_at IS NULL AND tz.id IS NULL" &
				" AND rfid_readers.id = " & iID &
				"))" &
					" as '24x7',MAX(tz_early.name) as 'Early',MAX(tz_peak.name) as 'Peak',MAX(tz_eve.name) as 'Eve'" &
				"FROM users u " &
					"LEFT JOIN badges b ON b.user_id = u.id " &
					"LEFT JOIN companies c ON u.company_id = c.id " &
					"LEFT JOIN badge_types t ON b.badge_type_id = t.id " &
					"LEFT JOIN groups_users gu ON u.id = gu.user_id " &
					"LEFT JOIN groups_readers gr ON gr.group_id = gu.group_id " &
					"LEFT JOIN readers r ON gr.reader_id = r.id " &
					"LEFT JOIN rfid_readers rf ON r.rfid_reader_id = rf.id " &
					"LEFT JOIN timezones as tz_early ON tz_early.id = gr.timezone_id and tz_early.name='Early' " &
					"LEFT JOIN timezones as tz_peak ON tz_peak.id = gr.timezone_id and tz_peak.name='Peak' " &
					"LEFT JOIN timezones as tz_eve ON tz_eve.id = gr.timezone_id and tz_eve.name='Eve' " &
				"WHERE u.id IS NOT NULL " &
					"AND u.deleted_at IS NULL AND t.is_uhf " &
					"AND b.deleted_at IS NULL " &
					"AND gu.deleted_at IS NULL AND gr.deleted_at IS NULL " &
					"AND r.deleted_at IS NULL AND rf.deleted_at IS NULL " &
					"AND (b.invalid IS NULL OR b.invalid = '') " &
					"AND rf.id = " & iID
			Case Utilities.DB_TYPES.MSSQL
				' Every column other than b.id is wrapped in MAX so that it is valid with GROUP BY
				' b.id; is_uhf is turned into 1 or 0 first.
				sRet = "SELECT MAX(u.first_name) as 'first_name', MAX(u.last_name) as 'last_name', MAX(case when t.is_uhf <> 0 THEN 1 ELSE 0 END) as 'is_uhf', MAX(b.badge_no) as 'badge_no', " &
					"b.id AS badge_id, MAX(b.activation_date) as 'activation_date', MAX(b.expiration_date) as 'expiration_date', MAX(c.name) AS 'company_name', MAX(gu.group_id) as 'group_id', Max(tz_early.name) AS 'Early', " &
					"Max(tz_peak.name) AS 'Peak', Max(tz_eve.name) AS 'Eve', CASE WHEN MAX(tz.id) Is NULL THEN '24x7' ELSE NULL end AS '24x7'" &
					" FROM users u" &
					" LEFT JOIN badges b ON b.user_id = u.id" &
					" LEFT JOIN companies c ON u.company_id = c.id" &
					" LEFT JOIN badge_types t ON b.badge_type_id = t.id" &
					" LEFT JOIN groups_users gu ON u.id = gu.user_id" &
					" LEFT JOIN groups_readers gr ON gr.group_id = gu.group_id" &
					" LEFT JOIN readers r ON gr.reader_id = r.id" &
					" LEFT JOIN rfid_readers rf ON r.rfid_reader_id = rf.id" &
					" LEFT JOIN timezones AS tz_early ON tz_early.id = gr.timezone_id And tz_early.name = 'Early'" &
					" LEFT JOIN timezones AS tz_peak ON tz_peak.id = gr.timezone_id AND tz_peak.name = 'Peak'" &
					" LEFT JOIN timezones AS tz_eve ON tz_eve.id = gr.timezone_id AND tz_eve.name = 'Eve'" &
					" LEFT JOIN timezones as tz ON tz.id = gr.timezone_id" &
					" WHERE u.id IS NOT NULL And u.deleted_at Is NULL And (t.is_uhf <> 0) And b.deleted_at Is NULL" &
					" And gu.deleted_at Is NULL And gr.deleted_at Is NULL And r.deleted_at Is NULL And rf.deleted_at Is NULL" &
					" And ( b.invalid Is NULL Or b.invalid = '' ) And rf.id = " & iID
		End Select
		sRet += " " & sWhere & " GROUP BY b.id"
		Return sRet
	End Function

	''' <summary>
	''' Asks the loop to stop and waits at most 10 seconds, checking every 10 ms, before closing the
	''' base class, whether or not the thread has finished.
	''' </summary>
	Public Overrides Sub Close()

		m_bAbortThreadTagMaster = True
		Dim dStart As DateTime = Now
		Dim tsTimeout As New TimeSpan(0, 0, 10)
		While m_bThreadDone = False
			If Now - dStart >= tsTimeout Then
				Exit While
			End If
			Threading.Thread.Sleep(10)
		End While
		MyBase.Close()
	End Sub
#End Region
End Class
