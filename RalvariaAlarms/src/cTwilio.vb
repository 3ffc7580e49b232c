' Sends SMS messages through the Twilio REST API and polls Twilio for messages sent to the
' configured number. SendTextMessage normalizes the recipient number and sends one message. The
' two background-worker loops call it once per user row, log failures to the database log and
' report progress. The nested listener runs ProcessTwilioResponse on a schedule timer and
' downloads messages sent after a moving cutoff. It stores unseen ones by Sid inside one
' transaction and passes the newly inserted ones to a caller-supplied handler.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.ComponentModel
Imports Ralvaria.Utilities
Imports XPressEntry
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.Utilities.Logging
Imports Twilio
Imports Twilio.Types
Imports Twilio.Rest.Api.V2010.Account

Public Class cTwilio
    Public m_db As cDb
    Public m_settings As cSettingsVariables


    Sub New(ByVal db As cDb, ByVal settings As cSettingsVariables)
        m_db = db
        m_settings = settings
        ' Init sets the process-wide Twilio client credentials that every later MessageResource
        ' call uses; without an account (email alone) it is left to the first send.
        If Not String.IsNullOrEmpty(m_settings.STwilioAccountId) Then Twilio.TwilioClient.Init(m_settings.STwilioAccountId, m_settings.STwilioAuthentication)
    End Sub

    ''' <summary>
    ''' Returns False with sErr untouched when sPhone is empty, and with a no-cell-phone message
    ''' when it is only whitespace. Otherwise TryFormatPhoneForDbInsert normalizes sPhone in place,
    ''' so the send goes to the formatted number: "(555) 123-4567" becomes "+15551234567".
    ''' Exceptions thrown by MessageResource.Create are not caught here and reach the caller.
    ''' </summary>
    Public Function SendTextMessage(ByVal sPhone As String, ByVal sMessage As String, ByVal sTwilioPhone As String, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        If sPhone <> "" Then
            If sPhone.Trim() <> "" Then
                bSuccess = modTwilio.TryFormatPhoneForDbInsert(sPhone, sErr)
                If Not bSuccess Then
                    ' Replaces whatever detail TryFormatPhoneForDbInsert wrote into sErr with a
                    ' single generic message.
                    sErr = "Phone number has invalid format"
                    Return False
                End If

                ' Bodies longer than 1600 characters are cut to their first 1550. Shorter ones are
                ' sent unchanged.
                If sMessage.Length > 1600 Then
                    sMessage = sMessage.Substring(0, 1550)
                End If

                Dim twMsg As MessageResource = Twilio.Rest.Api.V2010.Account.MessageResource.Create(
                    New Twilio.Types.PhoneNumber(sPhone),
                    from:=New Twilio.Types.PhoneNumber(sTwilioPhone),
                    body:=sMessage
                )
                ' Success is judged from the status returned by the create call. Any status other
                ' than Failed or Undelivered counts as sent.
                bSuccess = Not (twMsg.Status = MessageResource.StatusEnum.Failed Or twMsg.Status = MessageResource.StatusEnum.Undelivered)
                If Not bSuccess Then
                    ' sErr is only filled when Twilio supplied both a code and a message.
                    ' Otherwise it keeps its earlier value.
                    If twMsg.ErrorCode.HasValue AndAlso twMsg.ErrorMessage IsNot Nothing Then
                        sErr = $"Failed to send SMS notification to {sPhone} with code {twMsg.ErrorCode} and message {twMsg.ErrorMessage}"
                    End If
                End If
            Else
                sErr = "Text Failed to Send. Selected employee does not have a cell phone number on file."
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Each element of lsUsers must be a DataRow with telephone_cell and user_id columns, because
    ''' the For Each cast throws on anything else. Every user gets the muster-cancel text, and a
    ''' missing cell number becomes an empty string, which SendTextMessage treats as a failure.
    ''' Progress is reported only when it has grown by more than 5 points. With 40 users each step
    ''' is 2.5, so reports come at user 3 (7.5) and user 6 (15), but not at user 5 (12.5, only 5
    ''' more).
    ''' </summary>
    Public Sub SendCancelTextMessageFromBackgroundWorker(ByVal lsUsers As List(Of Object), ByRef bw As BackgroundWorker)
        Dim sErr As String = ""
        If lsUsers IsNot Nothing Then
            Dim dTotalPercent As Double = 0.0
            Dim nMsgCount As Integer = 0
            For Each row As DataRow In lsUsers
                Dim sPhone As String = NullToString(row.Item("telephone_cell"), "")
                Dim nUserId As Integer = NullToInteger(row.Item("user_id"), -1)
                If Not SendTextMessage(sPhone, m_settings.SNotificationMusterCancel, m_settings.STwilioPhoneNumber, sErr) Then
                    DatabaseLogger.AddToDatabaseLog(sErr, LOG_TYPE.LT_ERROR, LOG_SOURCE.LS_WEB_ADMIN)
                End If

                nMsgCount += 1
                If bw IsNot Nothing Then
                    ' Cancellation is checked only after the current user's message has been sent,
                    ' so a cancel request stops the loop after the message in progress.
                    If bw.CancellationPending Then
                        Exit For
                    Else
                        Dim dPercent As Double = 0.0
                        dPercent = ((nMsgCount / lsUsers.Count) * 100)
                        If dPercent - dTotalPercent > 5 Then
                            bw.ReportProgress(CInt(dPercent))
                            dTotalPercent = dPercent
                        End If
                    End If
                End If
            Next
        End If

        ' Always reports 100 at the end, including after a cancel or when the list is Nothing.
        If bw IsNot Nothing Then bw.ReportProgress(100)
    End Sub

    Public Sub SendMusterTextMessageFromBackgroundWorker(ByVal ldrUsers As List(Of Object), ByRef bw As BackgroundWorker)
        Dim sErr As String = ""
        ' Loaded once before the loop. Users that have a row here with no muster_activity_id and
        ' no deleted_at get no muster text below.
        Dim sSQL As String = "SELECT user_id FROM alerts_muster_activities WHERE muster_activity_id IS NULL AND deleted_at IS NULL"
        Dim dtUsersMuster As System.Data.DataTable = m_db.GetDataTableBySQL(sSQL, Nothing, Nothing, "")
        If ldrUsers IsNot Nothing Then
            Dim dTotalPercent As Double = 0.0
            Dim nMsgCount As Integer = 0
            For Each row As DataRow In ldrUsers
                Dim sPhone As String = NullToString(row.Item("telephone_cell"), "")
                Dim nUserId As Integer = NullToInteger(row.Item("user_id"), -1)
                Dim bIsLogged As Boolean = False
                ' Linear search of the loaded rows for this user. A missing user_id maps to -1 on
                ' both sides, so such rows match each other.
                If dtUsersMuster IsNot Nothing AndAlso dtUsersMuster.Rows.Count > 0 Then
                    For Each rowUser As DataRow In dtUsersMuster.Rows
                        Dim nRowUserId As Integer = NullToInteger(rowUser.Item("user_id"), -1)
                        If nRowUserId = nUserId Then
                            bIsLogged = True
                            Exit For
                        End If
                    Next
                End If

                If Not bIsLogged Then
                    If Not SendTextMessage(sPhone, m_settings.SNotificationMusterBody, m_settings.STwilioPhoneNumber, sErr) Then
                        DatabaseLogger.AddToDatabaseLog(sErr, LOG_TYPE.LT_ERROR, LOG_SOURCE.LS_WEB_ADMIN)
                    End If
                End If

                ' The counter includes skipped users, so progress reflects rows processed rather
                ' than messages sent.
                nMsgCount += 1
                If bw IsNot Nothing Then
                    If bw.CancellationPending Then
                        Exit For
                    Else
                        Dim dPercent As Double = 0.0
                        dPercent = ((nMsgCount / ldrUsers.Count) * 100)
                        If dPercent - dTotalPercent > 5 Then
                            bw.ReportProgress(CInt(dPercent))
                            dTotalPercent = dPercent
                        End If
                    End If
                End If
            Next
        End If

        If bw IsNot Nothing Then bw.ReportProgress(100)
    End Sub


    ''' <summary>
    ''' Polls Twilio on a ScheduleTimer and stores each new incoming message once. The constructor
    ''' starts the timer, and setting TimerSchedule rebuilds it.
    ''' </summary>
    Public Class cTwilioListener

        Public Event MessagesReceived(ByVal sms As List(Of MessageResource))
        Public Delegate Sub MessageHandlerDelegate(ByVal lst As List(Of MessageResource))
        Public Delegate Sub ProcessTwilioResponseDelegate()

        Private m_smsHandler As MessageHandlerDelegate = Nothing
        ''' <summary>
        ''' Default schedule string, which the constructor replaces with the configured download
        ''' schedule.
        ''' </summary>
        Private m_sTimerSchedule As String = "BySecond;15"
        Public Property TimerSchedule As String
            Get
                Return m_sTimerSchedule
            End Get
            Set(value As String)
                ' The current timer is stopped and its jobs cleared before StartTimer builds a
                ' fresh one, so the old jobs do not keep firing alongside the new ones.
                m_sTimerSchedule = value
                If tmr IsNot Nothing Then ' cancel the existing schedule and create a new one
                    tmr.Stop()
                    tmr.ClearJobs()
                End If

                StartTimer()
            End Set
        End Property

        Private tmr As Schedule.ScheduleTimer = Nothing
        ''' <summary>
        ''' Cutoff passed to the download as DateSentAfter. DateTime.MinValue means no run has set
        ''' it yet.
        ''' </summary>
        Private m_Lastdt As DateTime = DateTime.MinValue

        ''' <summary>
        ''' Each interval parsed from the schedule string becomes one job calling
        ''' ProcessTwilioResponse. If parsing yields Nothing, the new timer is never started and no
        ''' polling happens until a valid schedule is set.
        ''' </summary>
        Private Sub StartTimer()
            tmr = New Schedule.ScheduleTimer
            Dim list = modSchedule.BuildIntervalFromString(m_sTimerSchedule)
            If list IsNot Nothing Then
                For Each item In list
                    tmr.AddJob(item, New ProcessTwilioResponseDelegate(AddressOf ProcessTwilioResponse))
                Next
                tmr.Start()
            End If
        End Sub
        Sub New(ByVal settings As cSettingsVariables, ByVal db As cDb, ByVal handler As MessageHandlerDelegate)
            m_settings = settings
            m_db = db
            m_sTimerSchedule = settings.STwilioDownloadScheduleTime
            m_smsHandler = handler
            StartTimer()
        End Sub

        Private m_db As cDb
        Private m_settings As cSettingsVariables

        ''' <summary>
        ''' Set for the duration of ProcessTwilioResponse, so a timer tick or DownloadNow call
        ''' arriving during a run returns without doing anything.
        ''' </summary>
        Private m_CurrentlyDownloading As Boolean = False

        Private Sub ProcessTwilioResponse()
            If m_CurrentlyDownloading = False Then
                m_CurrentlyDownloading = True
                Dim errMsg As String = ""
                Dim lst As New List(Of MessageResource)

                ' On the first run the cutoff is midnight UTC of the previous day, so roughly the
                ' last one to two days of messages are fetched.
                If m_Lastdt = DateTime.MinValue Then
                    m_Lastdt = DateTime.UtcNow.Date.AddDays(-1)
                End If
                ' Download errors land in errMsg and are not checked here. The returned list may
                ' be partial or empty.
                lst.AddRange(DownloadTwilioMessages(m_settings.STwilioAccountId, m_settings.STwilioAuthentication, m_settings.STwilioPhoneNumber, errMsg, m_Lastdt))
                Dim bAllStored As Boolean = True

                Dim dbcon As Data.Common.DbConnection = Nothing
                Dim trans As Data.Common.DbTransaction = Nothing
                Dim NewRecieved As New List(Of MessageResource)
                Try
                    dbcon = m_db.CreateDbConnection("")
                    dbcon.Open()
                    trans = dbcon.BeginTransaction()

                    Dim nAddedCount = 0

                    Dim sOurPhone = m_settings.STwilioPhoneNumber
                    ' Our number and each sender are normalized the same way, so the comparison
                    ' below does not depend on formatting.
                    modTwilio.TryFormatPhoneForDbInsert(sOurPhone, errMsg)

                    For Each sms In lst
                        ' sTo holds the sender's number and is stored as FromPhone.
                        Dim sTo = sms.From.ToString
                        modTwilio.TryFormatPhoneForDbInsert(sTo, errMsg)
                        If sOurPhone = sTo Then
                            ' This is an SMS message sent from our own number, skip adding
                            Continue For
                        End If

                        Dim params As New List(Of System.Data.Common.DbParameter)
                        params.Add(m_db.NewDbParameter("Sid", DbType.String, sms.Sid))

                        Dim sSQL = "SELECT COUNT(id) FROM twilio_messages_recieved WHERE Sid = @Sid"
                        ' The Sid lookup runs inside the same transaction, so a message already
                        ' stored is not inserted twice. This lets a run that did not advance the
                        ' cutoff re-download the same messages without duplicating them.
                        If CInt(m_db.ExecuteScalarQuery(sSQL, params, "", dbcon, trans, errMsg)) <= 0 Then
                            Dim lstFields As New List(Of String)
                            Dim vals As New List(Of Object)
                            lstFields.Add("Sid")
                            vals.Add(sms.Sid)
                            lstFields.Add("AccountSid")
                            vals.Add(sms.AccountSid)
                            lstFields.Add("Body")
                            vals.Add(sms.Body)
                            lstFields.Add("DateCreated")
                            ' DateCreated, DateSent and DateUpdated are read with .Value, so a
                            ' message missing any of them throws, and the Catch rolls back the
                            ' whole batch.
                            vals.Add(sms.DateCreated.Value.ToUniversalTime)
                            lstFields.Add("DateSent")
                            vals.Add(sms.DateSent.Value.ToUniversalTime)
                            lstFields.Add("DateUpdated")
                            vals.Add(sms.DateUpdated.Value.ToUniversalTime)
                            lstFields.Add("Direction")
                            vals.Add(sms.Direction.ToString)
                            lstFields.Add("FromPhone")
                            vals.Add(sTo)
                            lstFields.Add("Price")
                            vals.Add(sms.Price)
                            lstFields.Add("Status")
                            vals.Add(sms.Status.ToString)
                            Dim sTo2 As String = sms.To
                            modTwilio.TryFormatPhoneForDbInsert(sTo2, errMsg)
                            lstFields.Add("ToPhone")
                            vals.Add(sTo2)
                            lstFields.Add("created_at")
                            vals.Add(cDb.UtcNowForDBInsert())
                            lstFields.Add("updated_at")
                            vals.Add(cDb.UtcNowForDBInsert())
                            Dim nRecordCount As Integer = -1
                            If m_db.InsertRecord(lstFields, vals, "twilio_messages_recieved", nRecordCount, dbcon, trans, errMsg, False, -1) Then
                                nAddedCount += nRecordCount
                                NewRecieved.Add(sms)
                            Else
                                ' A failed insert leaves bAllStored False, which keeps m_Lastdt
                                ' unchanged, so the message is fetched again on the next run.
                                bAllStored = False
                                DatabaseLogger.AddToDatabaseLog(errMsg, LOG_TYPE.LT_ERROR, LOG_SOURCE.LS_WEB_ADMIN)
                            End If
                        End If
                    Next
                    ' Commit happens only when at least one row was inserted. Otherwise the
                    ' transaction is just disposed in Finally.
                    If nAddedCount > 0 Then
                        trans.Commit()
                    End If
                    If bAllStored AndAlso lst.Count > 0 Then
                        ' The next run asks only for messages sent after the newest DateSent seen,
                        ' once every message is stored. A message with no DateSent counts as
                        ' DateTime.MinValue here.
                        m_Lastdt = lst.Max(Function(m) m.DateSent.GetValueOrDefault()).ToUniversalTime
                    End If
                Catch ex As Exception
                    errMsg = ex.Message
                    DatabaseLogger.AddToDatabaseLog(errMsg, LOG_TYPE.LT_ERROR, LOG_SOURCE.LS_WEB_ADMIN)
                    ' Any exception rolls back every insert of this run and leaves m_Lastdt
                    ' unchanged.
                    If trans IsNot Nothing Then
                        trans.Rollback()
                    End If
                Finally
                    If trans IsNot Nothing Then
                        trans.Dispose()
                        trans = Nothing
                    End If
                    If dbcon IsNot Nothing Then
                        If dbcon.State <> ConnectionState.Closed Then
                            dbcon.Close()
                        End If
                        dbcon = Nothing
                    End If
                End Try
                ' The handler runs after the connection is closed, on whatever thread invoked
                ' ProcessTwilioResponse, with the messages whose insert succeeded in this run.
                If NewRecieved.Count > 0 Then
                    If m_smsHandler IsNot Nothing Then
                        m_smsHandler(NewRecieved)
                    End If
                End If
                m_CurrentlyDownloading = False
            End If
        End Sub

        ''' <summary>
        ''' Runs a download synchronously on the caller's thread. If a run is already in progress,
        ''' it returns at once.
        ''' </summary>
        Public Sub DownloadNow()
            ProcessTwilioResponse()
        End Sub

    End Class
End Class
