' Turns alarms raised by an AlarmQueue into per-recipient email, SMS and popup notifications,
' stores the email and SMS ones as rows of the alarm_notifications table, and later sends them in
' batches. ProcessAlarmNotifications runs on each AlarmIsAvailable event. It keeps only alarm
' source types enabled in settings, resolves recipients through alarm_targets, inserts one row per
' alarm and recipient, and raises AlarmNotificationsAvailable for popups. A thread-pool timer
' calls ProcessNextNotificationQueueIfPossible, which reads a size-limited batch of unsent rows,
' sends one combined message per recipient, marks rows sent or bumps their retry count, and
' retunes its own period from the backlog. A second timer purges old rows, lock-guarded flags stop
' either job from overlapping itself, and an in-memory per-destination time cache throttles how
' often one recipient is messaged.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports MailBee
Imports Ralvaria.Email
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Class cAlarmNotificationsProcessor

    ''' <summary>
    ''' Timer periods in milliseconds: 60 seconds when the backlog is small or empty, 15 seconds
    ''' while more than MIN_QUEUE_SIZE_TO_PROCESS unsent rows are waiting.
    ''' </summary>
    Private Const LARGE_TIME_TO_PROCESS As Integer = 60000
    Private Const SMALL_TIME_TO_PROCESS As Integer = 15000
    ''' <summary>
    ''' Batch limits for the pending-row query: the oldest 10 unsent rows are taken regardless of
    ''' size, and up to 100 are taken while the running byte total of their descriptions stays under
    ''' MAX_QUEUE_DATA_SIZE_TO_PROCESS.
    ''' </summary>
    Private Const MIN_QUEUE_SIZE_TO_PROCESS As Integer = 10
    Private Const MAX_QUEUE_SIZE_TO_PROCESS As Integer = 100
    ''' <summary>
    ''' Rows whose retry_count has reached 3 are no longer selected, so a notification gets at most
    ''' three failed sending attempts before it is left alone.
    ''' </summary>
    Private Const MAX_RETRY_COUNT As Integer = 3
    Private Const MAX_QUEUE_DATA_SIZE_TO_PROCESS As Integer = 500000
    Private Const EMAIL_NOTIFICATION_TYPE As String = "EMAIL"
    Private Const SMS_NOTIFICATION_TYPE As String = "SMS"
    Private Const POPUP_NOTIFICATION_TYPE As String = "POPUP"
    Private Const ALL_NOTIFICATIONS As String = "ALL"

    ''' <summary>
    ''' Keyed by notification id; EmailSent removes entries from it by id.
    ''' </summary>
    Private notificationQueue As New ConcurrentDictionary(Of Integer, AlarmNotificationData)

    ''' <summary>
    ''' Each lock guards the matching flag or timer state below; timer callbacks run on thread-pool
    ''' threads, so a pass can be triggered while an earlier one is still running.
    ''' </summary>
    Private ReadOnly m_processingLock As New Object
    Private ReadOnly m_purgingLock As New Object
    Private ReadOnly tmr_notificationQueueLock As New Object

    ''' <summary>
    ''' Set while a queue pass or a purge pass is in progress; a second caller that finds it True
    ''' returns at once instead of waiting.
    ''' </summary>
    Private m_isProcessing As Boolean = False
    Private m_isPurging As Boolean = False
    Private tmr_notificationQueue As Threading.Timer = Nothing
    ''' <summary>
    ''' Last period requested for the queue timer; compared before each Change call so the timer is
    ''' re-armed only when the wanted period differs from this value.
    ''' </summary>
    Private m_currentInterval As Integer = LARGE_TIME_TO_PROCESS
    Private ReadOnly m_db As cDb
    Private ReadOnly m_settings As XPressEntry.cSettingsVariables
    Private ReadOnly m_twil As cTwilio

    ''' <summary>
    ''' Maps a destination to the UTC time it was last handled. It lives only in memory, so after a
    ''' restart no recipient is throttled until it has been handled again.
    ''' </summary>
    Private m_dictsDestinationCache As ConcurrentDictionary(Of String, Date)

    Private m_tmrNotificationPurge As Threading.Timer = Nothing
    Private m_logger As Logging.WriteLogDelegate = Nothing
    Private m_alarmQueue As AlarmQueue = Nothing

    ''' <summary>
    ''' Hooks the AlarmIsAvailable handler, starts the purge timer if one is configured, and starts
    ''' the queue timer with a 15-second first delay and period.
    ''' </summary>
    Public Sub New(db As cDb, logger As Logging.WriteLogDelegate, settings As XPressEntry.cSettingsVariables, aq As AlarmQueue)
        m_db = db
        m_alarmQueue = aq
        m_logger = logger
        m_settings = settings
        m_twil = New cTwilio(db, settings)
        AddAlarmEventHandlers()
        SetNotificationPurgeTimer()

        tmr_notificationQueue = New Threading.Timer(New Threading.TimerCallback(AddressOf ProcessNextNotificationQueueIfPossible), Nothing, SMALL_TIME_TO_PROCESS, SMALL_TIME_TO_PROCESS)
        m_dictsDestinationCache = New ConcurrentDictionary(Of String, Date)
    End Sub

    ''' <summary>
    ''' Reports whether a real last-sent time is cached for a destination; a missing entry and one
    ''' holding Date.MinValue both return False, which the caller treats as free to send now.
    ''' </summary>
    Private Function GetLastSent(sDestination As String, ByRef dtLastSent As DateTime) As Boolean
        Dim bRetVal As Boolean
        bRetVal = m_dictsDestinationCache.TryGetValue(sDestination, dtLastSent)
        If bRetVal Then
            If dtLastSent = Date.MinValue Then
                bRetVal = False
            End If
        End If
        Return bRetVal
    End Function

    ''' <summary>
    ''' Stores the given time whatever was cached before; the returned flag is True for any time
    ''' later than Date.MinValue.
    ''' </summary>
    Private Function AddOrUpdateLastSent(sDestination As String, dtLastSent As DateTime) As Boolean
        Dim dtVal As Date
        dtVal = m_dictsDestinationCache.AddOrUpdate(sDestination, dtLastSent, Function(key, oldValue) dtLastSent)
        Return dtVal > Date.MinValue
    End Function

    Private Sub AddAlarmEventHandlers()
        If m_alarmQueue IsNot Nothing Then
            ' ProcessAlarmNotifications then runs on whichever thread raises the event.
            AddHandler m_alarmQueue.AlarmIsAvailable, New AlarmQueue.AlarmIsAvailableEventHandler(AddressOf ProcessAlarmNotifications)
        End If
    End Sub

    Private Sub RemoveAlarmEventHandlers()
        If m_alarmQueue IsNot Nothing Then
            ' A new delegate to the same method and instance compares equal, so this removes the
            ' handler added in AddAlarmEventHandlers.
            RemoveHandler m_alarmQueue.AlarmIsAvailable, New AlarmQueue.AlarmIsAvailableEventHandler(AddressOf ProcessAlarmNotifications)
        End If
    End Sub

    ''' <summary>
    ''' Stops further work by unhooking the alarm event and disposing both timers; a timer callback
    ''' already running is not waited for and finishes on its own.
    ''' </summary>
    Public Sub Dispose()
        RemoveAlarmEventHandlers()

        If tmr_notificationQueue IsNot Nothing Then
            tmr_notificationQueue.Dispose()
            tmr_notificationQueue = Nothing
        End If

        If m_tmrNotificationPurge IsNot Nothing Then
            m_tmrNotificationPurge.Dispose()
            m_tmrNotificationPurge = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Removes the entry for iId if present; an unknown id does nothing.
    ''' </summary>
    Private Sub EmailSent(iId As Integer)
        If notificationQueue.ContainsKey(iId) Then
            Dim nRecord As AlarmNotificationData = Nothing
            If notificationQueue.TryRemove(iId, nRecord) Then
                If nRecord IsNot Nothing Then nRecord = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an SMTP server description from the stored settings, sends one message through
    ''' cSendMailThreaded and reads Succeeded straight after. Returns True only on reported success;
    ''' otherwise sErr gets the mailer's error text or, on an exception, a message holding the whole
    ''' body and the exception text.
    ''' </summary>
    Private Function SendEmail(sEmail As String, sSubject As String, sData As String, ByRef sErr As String) As Boolean
        Dim bRetVal As Boolean = False
        Dim smtpMailer As cSendMailThreaded = Nothing
        Dim sendMailServer As SmtpMail.SmtpServer = Nothing
        Try
            SmtpDefaultInfo.SmtpBuildDefaultServer(sendMailServer,
                                                   m_settings.SSMTPServer, CInt(m_settings.SSMTPPort),
                                                   m_settings.SSMTPAccountName, m_settings.SSMTPPassword,
                                                   CType(m_settings.ISMTPAuthenticationMethod, AuthenticationMethods),
                                                   CType(m_settings.ISMTPAuthenticationOption, AuthenticationOptions),
                                                   CType(m_settings.ISMTPSslStartupMode, MailBee.Security.SslStartupMode),
                                                   CType(m_settings.ISMTPSecurityProtocol, MailBee.Security.SecurityProtocol), "")

            ' Converts CRLF line breaks in the batch body to <br/> tags; AppendLine on Windows
            ' writes CRLF, so each alarm line keeps its own break in the sent text.
            smtpMailer = New cSendMailThreaded(sendMailServer, m_settings.SSMTPFrom, sEmail, sSubject, sData.Replace(vbCrLf, "<br/>"))
            smtpMailer.SendMail()
            bRetVal = smtpMailer.Succeeded
            If Not bRetVal Then
                sErr = smtpMailer.ErrorString
            End If
        Catch ex As Exception
            sErr = "Failed To Send Email Notification. " & vbCrLf & "Message: " & sData & vbCrLf & "Error: " & GetExceptionText(ex, 25)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Replaces any existing purge timer; a zero or negative INotificationPurgeMins leaves no purge
    ''' timer at all. Example: 60 minutes gives 60 * 60 * 1000 = 3,600,000 ms for both the first
    ''' delay and the period; the product must fit in an Integer, which caps the setting at 35,791
    ''' minutes.
    ''' </summary>
    Private Sub SetNotificationPurgeTimer()
        If m_tmrNotificationPurge IsNot Nothing Then
            m_tmrNotificationPurge.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            m_tmrNotificationPurge.Dispose()
            m_tmrNotificationPurge = Nothing
        End If
        If m_tmrNotificationPurge Is Nothing AndAlso m_settings.INotificationPurgeMins > 0 Then
            Dim iPeriodMs As Integer = m_settings.INotificationPurgeMins * 60 * 1000
            m_tmrNotificationPurge = New Threading.Timer(New Threading.TimerCallback(AddressOf PurgeNotifications), Nothing, iPeriodMs, iPeriodMs)
        End If
    End Sub

    ''' <summary>
    ''' Deletes alarm_notifications rows older than INotificationMaxAge days in one transaction.
    ''' Does nothing unless both the age and the purge interval settings are positive, and returns
    ''' at once if another purge is running. Example: with a max age of 30, every row whose
    ''' timestamp is earlier than 30 days before the current UTC time is deleted, sent or not.
    ''' </summary>
    Public Sub PurgeNotifications()
        If m_settings.INotificationMaxAge > 0 AndAlso m_settings.INotificationPurgeMins > 0 Then
            SyncLock m_purgingLock
                If m_isPurging Then
                    Exit Sub
                End If
                m_isPurging = True
            End SyncLock

            Dim dbConn As DbConnection = Nothing
            Dim tran As DbTransaction = Nothing
            Dim sErr As String = String.Empty
            Dim iRows As Integer = -1
            Try
                m_logger("Running Notification Purge", Logging.LOG_TYPE.DEBUGGING, Logging.LOG_SOURCE.Alarm)
                dbConn = m_db.CreateDbConnection("")
                dbConn.Open()

                tran = dbConn.BeginTransaction

                ' Age is compared with GETUTCDATE, so timestamp is treated as UTC. Zero deleted
                ' rows still commits; only a negative count, which this code treats as failure,
                ' rolls back.
                iRows = m_db.ExecuteNonQuery("DELETE from alarm_notifications WHERE timestamp < DATEADD(DAY, -" & m_settings.INotificationMaxAge & ", GETUTCDATE())", sErr, dbConn, tran)
                If iRows >= 0 Then
                    tran.Commit()
                Else
                    sErr = "Failed to purge notifications" & If(sErr = "", "", String.Format(" with error: {0}", sErr))
                    tran.Rollback()
                End If
            Catch ex As Exception
                sErr = "Exception in PurgeAlarmNotifications: " & GetExceptionText(ex, 25)
                If tran IsNot Nothing Then
                    tran.Rollback()
                End If
            Finally
                If tran IsNot Nothing Then
                    tran.Dispose()
                End If
                If dbConn IsNot Nothing Then
                    If dbConn.State = ConnectionState.Open Then
                        dbConn.Close()
                    End If
                    dbConn.Dispose()
                End If
                ' iRows is still -1 after an exception, so exceptions are logged here too, with
                ' the text set in the Catch.
                If iRows < 0 Then
                    m_logger(sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
                End If
                ' Cleared in Finally so a failed purge does not block later timer runs.
                SyncLock m_purgingLock
                    m_isPurging = False
                End SyncLock
            End Try
            If iRows > 0 Then
                m_logger(iRows & " Notification(s) Purged Records", Logging.LOG_TYPE.DEBUGGING, Logging.LOG_SOURCE.Alarm)
            End If
        End If
    End Sub

    ''' <summary>
    ''' One send pass over the pending queue, run by the queue timer and right after panic alarms
    ''' are stored. Reads a batch, adjusts the timer period from the backlog, groups deliverable
    ''' rows by recipient and channel, sends one combined message per recipient, then writes the
    ''' outcome back. Handled rows get sent_at, failed sends get retry_count + 1, and rows held back
    ''' by the throttle are left untouched to be read again next pass.
    ''' </summary>
    Public Sub ProcessNextNotificationQueueIfPossible()
        SyncLock m_processingLock
            If m_isProcessing Then
                Return
            End If
            m_isProcessing = True
        End SyncLock

        Dim dbConn As DbConnection = Nothing
        Dim tran As DbTransaction = Nothing
        Dim lstSent As New List(Of AlarmNotificationData)
        Dim sErr As String = String.Empty

        ' When notifications are off for all six source types the pass ends without touching the
        ' database; the flag must be cleared on every early exit, or later passes would always
        ' return at once.
        If m_settings IsNot Nothing AndAlso m_settings.INotificationTypeOnRFIDError = 0 AndAlso m_settings.INotificationTypeOnMuster = 0 AndAlso m_settings.INotificationTypeOnDataManagerError = 0 AndAlso
            m_settings.INotificationTypeOnPanic = 0 AndAlso m_settings.INotificationTypeOnOffline = 0 AndAlso m_settings.INotificationTypeOnBattery = 0 Then
            SyncLock m_processingLock
                m_isProcessing = False
            End SyncLock
            Exit Sub
        End If

        Try
            dbConn = m_db.CreateDbConnection("")
            dbConn.Open()

            ' Union of two windows over unsent, undeleted rows below the retry limit, ordered by
            ' id. B takes the oldest 10 whatever their size; A takes up to 100 oldest whose
            ' cumulative DATALENGTH(description) stays below 500000; UNION removes the overlap.
            ' Example: with 10,000-byte descriptions A keeps rows 1 to 49 (49 x 10,000 = 490,000,
            ' the 50th reaches 500,000), so the batch is 49 rows; if the first row alone is
            ' 600,000 bytes, A is empty and B still yields 10.
            Dim sSQL As String = "
        SELECT  id,destination,description,alarm_id,alarm_source,alarm_source_type,sent_at,retry_count,notification_type,timestamp FROM
          (SELECT TOP " & MIN_QUEUE_SIZE_TO_PROCESS & " an.id,an.destination,an.description,an.alarm_id,an.alarm_source,an.alarm_source_type,an.sent_at,an.retry_count,an.notification_type,an.timestamp
          FROM alarm_notifications  an
          where sent_at is null AND deleted_at IS NULL AND retry_count < " & MAX_RETRY_COUNT & "
          ORDER by an.ID ASC) as B
  
          UNION

          SELECT id,destination,description,alarm_id,alarm_source,alarm_source_type,sent_at,retry_count,notification_type,timestamp FROM
        (
          SELECT TOP " & MAX_QUEUE_SIZE_TO_PROCESS & " an.id,an.destination,an.description,an.alarm_id,an.alarm_source,an.alarm_source_type,an.sent_at,an.retry_count,an.notification_type,an.timestamp,
          SUM(DATALENGTH(description)) OVER(ORDER BY an.id ASC 
             ROWS BETWEEN UNBOUNDED PRECEDING AND CURRENT ROW)
                  AS RunningTotal
          FROM alarm_notifications an 
          WHERE sent_at is null AND deleted_at IS NULL AND retry_count < " & MAX_RETRY_COUNT & "
          ORDER by an.ID ASC
          ) AS A
        WHERE A.RunningTotal < " & MAX_QUEUE_DATA_SIZE_TO_PROCESS & "
        ORDER BY id ASC
    "

            Dim drRows As DataRowCollection = m_db.GetDataRowsBySQL(sSQL, dbConn, tran, sErr)
            ' An empty batch slows the timer to 60 seconds. A Nothing result means the query
            ' failed: the error is logged and the period is left as it is.
            If drRows IsNot Nothing AndAlso drRows.Count = 0 Then
                SyncLock tmr_notificationQueueLock
                    If m_currentInterval <> LARGE_TIME_TO_PROCESS Then
                        tmr_notificationQueue.Change(LARGE_TIME_TO_PROCESS, LARGE_TIME_TO_PROCESS)
                        m_currentInterval = LARGE_TIME_TO_PROCESS
                    End If
                End SyncLock
                SyncLock m_processingLock
                    m_isProcessing = False
                End SyncLock
                Exit Sub
            ElseIf drRows Is Nothing Then
                m_logger("Database Error processing Alarm Notification Queue: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
                SyncLock m_processingLock
                    m_isProcessing = False
                End SyncLock
                Exit Sub
            Else
                ' The backlog count picks the next period. Example: 25 waiting rows exceed 10, so
                ' the timer runs every 15 seconds; 10 or fewer switch it back to 60. The count
                ' filters only on sent_at and retry_count.
                Dim iCount As Integer = m_db.ExecuteScalarQuery("SELECT COUNT(id) from alarm_notifications where sent_at is null and retry_count < " & MAX_RETRY_COUNT, "", dbConn, tran, "")
                If iCount > MIN_QUEUE_SIZE_TO_PROCESS Then
                    SyncLock tmr_notificationQueueLock
                        If m_currentInterval <> SMALL_TIME_TO_PROCESS Then
                            ' Change restarts the countdown as well as setting the period, so it
                            ' is called only when the period actually changes.
                            tmr_notificationQueue.Change(SMALL_TIME_TO_PROCESS, SMALL_TIME_TO_PROCESS)
                        End If
                        m_currentInterval = SMALL_TIME_TO_PROCESS
                    End SyncLock
                Else
                    SyncLock tmr_notificationQueueLock
                        If m_currentInterval <> LARGE_TIME_TO_PROCESS Then
                            tmr_notificationQueue.Change(LARGE_TIME_TO_PROCESS, LARGE_TIME_TO_PROCESS)
                        End If
                        m_currentInterval = LARGE_TIME_TO_PROCESS
                    End SyncLock
                End If
            End If

            ' listEmailsToSend collects every row to be marked sent, whatever its channel, and
            ' listSMSToSend every row whose send failed; SendBatchNotifications fills them as
            ' lstProcessed and lstUnprocessed. The two Hashtables map a recipient string to the
            ' List of rows that recipient gets in one message.
            Dim listEmailsToSend As New List(Of AlarmNotificationData)
            Dim listSMSToSend As New List(Of AlarmNotificationData)
            Dim sEmailListIds As String = ""
            Dim sSMSListIds As String = ""
            Dim hshEmailMessages As New Hashtable
            Dim hshSMSMessages As New Hashtable

            For Each drRow As DataRow In drRows
                Dim audRecord As New AlarmNotificationData(drRow)
                ' A row with no destination or no text cannot be delivered, so it goes straight to
                ' the processed list and is marked sent without anything being sent.
                If String.IsNullOrEmpty(audRecord.destination) OrElse String.IsNullOrEmpty(audRecord.description) Then
                    listEmailsToSend.Add(audRecord)
                    Continue For
                End If

                'check if alarm notification is expired by interval set at notification creation retroactivity interval
                If m_settings.INotificationExpirationInterval > 0 AndAlso audRecord.timestamp < DateTime.UtcNow.AddHours(-m_settings.INotificationExpirationInterval) Then
                    ' Example: with an interval of 24, a row timestamped 30 hours ago is older
                    ' than UtcNow minus 24 hours, so it is marked sent without being delivered;
                    ' zero turns the check off.
                    listEmailsToSend.Add(audRecord)
                    Continue For
                End If

                'check if past the min interval before sending that next notice to a particular destination
                Dim dtLastSend As DateTime = Date.MinValue
                ' Proceeds when nothing is cached for the destination or the delay has elapsed.
                ' Example: delay 5 and last handled at 10:00 UTC; at 10:03 the row is skipped and
                ' stays pending, at 10:05 it goes out. The cache is updated only after this loop,
                ' so all rows for one recipient in this batch pass or fail the check together.
                If Not GetLastSent(audRecord.destination, dtLastSend) OrElse DateTime.UtcNow >= dtLastSend.AddMinutes(m_settings.INotificationRecipientDelay) Then
                    Dim sRecipient As String = NullToString(drRow("destination"), "")
                    If Not String.IsNullOrEmpty(sRecipient) Then
                        ' EMAIL is tested first, so a row carrying both the EMAIL and SMS bits is
                        ' grouped for email only; a row with neither bit joins no list and stays
                        ' pending.
                        If (audRecord.notification_type And modAlarms.ALARM_NOTIFICATION_TYPE.EMAIL) <> 0 Then
                            If hshEmailMessages.ContainsKey(sRecipient) Then
                                CType(hshEmailMessages(sRecipient), List(Of AlarmNotificationData)).Add(audRecord)
                            Else
                                hshEmailMessages(sRecipient) = New List(Of AlarmNotificationData) From {audRecord}
                            End If
                        ElseIf (audRecord.notification_type And modAlarms.ALARM_NOTIFICATION_TYPE.SMS) <> 0 Then
                            If hshSMSMessages.ContainsKey(sRecipient) Then
                                CType(hshSMSMessages(sRecipient), List(Of AlarmNotificationData)).Add(audRecord)
                            Else
                                hshSMSMessages(sRecipient) = New List(Of AlarmNotificationData) From {audRecord}
                            End If
                        End If
                    End If
                End If
            Next
            'Send email notifications
            If Not SendBatchNotifications(modAlarms.ALARM_NOTIFICATION_TYPE.EMAIL, sErr, hshEmailMessages, listEmailsToSend, listSMSToSend) Then
                m_logger("Failed to send email notifications: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
            End If
            'Send SMS notifications
            If Not SendBatchNotifications(modAlarms.ALARM_NOTIFICATION_TYPE.SMS, sErr, hshSMSMessages, listEmailsToSend, listSMSToSend) Then
                m_logger("Failed to send SMS notifications: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
            End If
            'Collect processed notifications
            For Each audRecord As AlarmNotificationData In listEmailsToSend
                ' Every handled row refreshes its destination's throttle time, including rows
                ' dropped as expired.
                AddOrUpdateLastSent(audRecord.destination, DateTime.UtcNow)
                sEmailListIds &= audRecord.id & ","
            Next
            'Collect failed notifications
            For Each audRecord As AlarmNotificationData In listSMSToSend
                sSMSListIds &= audRecord.id & ","
            Next
            ' Ids are joined into comma lists for the IN clauses below; a list left empty skips
            ' its UPDATE.
            sEmailListIds = sEmailListIds.TrimEnd(","c)
            sSMSListIds = sSMSListIds.TrimEnd(","c)

            'Mark processed notifications as sent and increase the retry count of failed notifications
            Dim iRows As Integer = -1
            If Not String.IsNullOrEmpty(sEmailListIds) Then
                ' Setting sent_at removes these rows from the pending query.
                iRows = m_db.ExecuteNonQuery("UPDATE alarm_notifications set updated_at=GETUTCDATE(), sent_at=GETUTCDATE() where id in (" & sEmailListIds & ")", sErr, dbConn, tran)
            End If
            If Not String.IsNullOrEmpty(sSMSListIds) Then
                ' Failed rows stay unsent but move one step toward MAX_RETRY_COUNT; a NULL
                ' retry_count counts as 0, so the first failure sets it to 1.
                iRows = m_db.ExecuteNonQuery("UPDATE alarm_notifications set updated_at=GETUTCDATE(), retry_count = ISNULL(retry_count, 0) + 1 where id in (" & sSMSListIds & ")", sErr, dbConn, tran)
            End If
            ' iRows holds the count of whichever UPDATE ran last, so only that statement's failure
            ' is checked here.
            If iRows < 0 Then
                If Not String.IsNullOrEmpty(sSMSListIds) OrElse Not String.IsNullOrEmpty(sEmailListIds) Then
                    m_logger("Failed to update alarm notifications: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
                End If
            End If
        Catch ex As Exception
            m_logger("Exception in sending alarm notificaitons: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
        Finally
            ' Cleanup errors are swallowed so the processing flag below is still cleared.
            Try
                If tran IsNot Nothing Then
                    tran.Commit()
                    tran.Dispose()
                    tran = Nothing
                End If
                If dbConn IsNot Nothing Then
                    If dbConn.State = ConnectionState.Open Then
                        dbConn.Close()
                    End If
                    dbConn.Dispose()
                End If
            Catch ex As Exception

            End Try
            SyncLock m_processingLock
                m_isProcessing = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Handler for AlarmIsAvailable. Keeps only alarms whose source type has a non-zero
    ''' notification setting and turns each into one record per alarm and destination for every
    ''' channel bit in that setting. Email and SMS records are inserted in one transaction; popup
    ''' records go straight to listeners through AlarmNotificationsAvailable and never reach the
    ''' table. Any exception is logged, never thrown back to the raiser.
    ''' </summary>
    Public Sub ProcessAlarmNotifications(lstAlarms As List(Of AlarmActivityData), iQueueCount As Integer)

        Try
            If lstAlarms Is Nothing OrElse lstAlarms.Count = 0 Then Exit Sub

            Dim bSuccess As Boolean = False
            Dim sErr As String = ""

            ' Create alarm notifications from received alarms
            Dim lstNewEmails As New List(Of AlarmNotificationData)
            Dim lstNewSMS As New List(Of AlarmNotificationData)
            Dim lstNewPopups As New List(Of AlarmNotificationData)

            Dim lstAllNewRecords As New List(Of AlarmNotificationData)

            ' Create dictionary with only set alarm sources to notify on
            Dim dictAlarmSources As New Dictionary(Of modAlarms.ALARM_SOURCE_TYPE, List(Of AlarmActivityData))
            ' MUSTER and MUSTER_CANCELLED share the muster setting; source types not listed in the
            ' Select never get a bucket, so their alarms are dropped.
            For Each src In [Enum].GetValues(GetType(ALARM_SOURCE_TYPE))
                Dim sourceType As ALARM_SOURCE_TYPE = CType(src, ALARM_SOURCE_TYPE)
                Dim shouldNotifyOnSource As Boolean = False

                Select Case sourceType
                    Case ALARM_SOURCE_TYPE.MUSTER, ALARM_SOURCE_TYPE.MUSTER_CANCELLED
                        shouldNotifyOnSource = (m_settings.INotificationTypeOnMuster > 0)
                    Case ALARM_SOURCE_TYPE.DATA_MANAGER
                        shouldNotifyOnSource = (m_settings.INotificationTypeOnDataManagerError > 0)
                    Case ALARM_SOURCE_TYPE.PANIC
                        shouldNotifyOnSource = (m_settings.INotificationTypeOnPanic > 0)
                    Case ALARM_SOURCE_TYPE.RFID
                        shouldNotifyOnSource = (m_settings.INotificationTypeOnRFIDError > 0)
                    Case ALARM_SOURCE_TYPE.HANDHELD_OFFLINE
                        shouldNotifyOnSource = (m_settings.INotificationTypeOnOffline > 0)
                    Case ALARM_SOURCE_TYPE.BATTERY
                        shouldNotifyOnSource = (m_settings.INotificationTypeOnBattery > 0)
                End Select

                If shouldNotifyOnSource Then
                    dictAlarmSources(sourceType) = New List(Of AlarmActivityData)
                End If
            Next

            'If source isn't set for notification then exit
            If dictAlarmSources.Count = 0 Then
                Exit Sub
            End If

            'Add source alarms to particular source list
            For Each audAlarm As AlarmActivityData In lstAlarms
                ' Alarms whose source type has no bucket are ignored.
                If dictAlarmSources.ContainsKey(audAlarm.source_type) Then
                    dictAlarmSources(audAlarm.source_type).Add(audAlarm)
                End If
            Next

            Dim dbConn As DbConnection = Nothing
            Dim tran As DbTransaction = Nothing
            Dim bError As Boolean = False

            Try
                dbConn = m_db.CreateDbConnection("")
                dbConn.Open()

                'Make notification list, for each alarm type that needs to be notified on
                For Each keyValue In dictAlarmSources
                    ' The setting is read as a bit mask of ALARM_NOTIFICATION_TYPE values, so one
                    ' source can fan out to email, SMS and popup at once.
                    Dim notificationType As modAlarms.ALARM_NOTIFICATION_TYPE = modAlarms.ALARM_NOTIFICATION_TYPE.NONE

                    If keyValue.Value Is Nothing OrElse keyValue.Value.Count = 0 Then
                        Continue For
                    End If

                    Select Case keyValue.Key
                        Case ALARM_SOURCE_TYPE.MUSTER, ALARM_SOURCE_TYPE.MUSTER_CANCELLED
                            notificationType = CType(m_settings.INotificationTypeOnMuster, modAlarms.ALARM_NOTIFICATION_TYPE)
                        Case ALARM_SOURCE_TYPE.DATA_MANAGER
                            notificationType = CType(m_settings.INotificationTypeOnDataManagerError, modAlarms.ALARM_NOTIFICATION_TYPE)
                        Case ALARM_SOURCE_TYPE.PANIC
                            notificationType = CType(m_settings.INotificationTypeOnPanic, modAlarms.ALARM_NOTIFICATION_TYPE)
                        Case ALARM_SOURCE_TYPE.RFID
                            notificationType = CType(m_settings.INotificationTypeOnRFIDError, modAlarms.ALARM_NOTIFICATION_TYPE)
                        Case ALARM_SOURCE_TYPE.HANDHELD_OFFLINE
                            notificationType = CType(m_settings.INotificationTypeOnOffline, modAlarms.ALARM_NOTIFICATION_TYPE)
                        Case ALARM_SOURCE_TYPE.BATTERY
                            notificationType = CType(m_settings.INotificationTypeOnBattery, modAlarms.ALARM_NOTIFICATION_TYPE)
                    End Select

                    If notificationType = modAlarms.ALARM_NOTIFICATION_TYPE.NONE Then
                        Continue For
                    End If

                    If (notificationType And modAlarms.ALARM_NOTIFICATION_TYPE.EMAIL) <> 0 Then

                        ' Email records are created only when an SMTP server and password are set;
                        ' otherwise the email part is logged as a setup error and skipped while
                        ' the other channels still go ahead.
                        If String.IsNullOrWhiteSpace(m_settings.SSMTPServer) OrElse String.IsNullOrWhiteSpace(m_settings.SSMTPPassword) Then
                            m_logger("Please configure SMTP settings to send email notifications.", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
                        Else
                            ' CreateNotificationsFromAlarmData crosses alarms with destinations.
                            ' Example: 3 muster alarms and 2 resolved addresses give 6 records.
                            lstNewEmails.AddRange(CreateNotificationsFromAlarmData(keyValue.Value, modAlarms.ALARM_NOTIFICATION_TYPE.EMAIL, GetDestinationsForAlarmNotificationType(keyValue.Key, modAlarms.ALARM_NOTIFICATION_TYPE.EMAIL, dbConn)))
                        End If
                    End If

                    If (notificationType And modAlarms.ALARM_NOTIFICATION_TYPE.SMS) <> 0 Then

                        ' SMS needs a Twilio account id and sending number here; the auth token is
                        ' checked later, when the batch is sent.
                        If String.IsNullOrWhiteSpace(m_settings.STwilioAccountId) OrElse String.IsNullOrWhiteSpace(m_settings.STwilioPhoneNumber) Then
                            m_logger("Please configure Twilio settings to send SMS notifications.", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
                        Else
                            lstNewSMS.AddRange(CreateNotificationsFromAlarmData(keyValue.Value, modAlarms.ALARM_NOTIFICATION_TYPE.SMS, GetDestinationsForAlarmNotificationType(keyValue.Key, modAlarms.ALARM_NOTIFICATION_TYPE.SMS, dbConn)))
                        End If
                    End If

                    If (notificationType And modAlarms.ALARM_NOTIFICATION_TYPE.POPUP) <> 0 Then
                        ' Popup destinations are the single literal POPUP, so each alarm yields
                        ' one popup record.
                        lstNewPopups.AddRange(CreateNotificationsFromAlarmData(keyValue.Value, modAlarms.ALARM_NOTIFICATION_TYPE.POPUP, GetDestinationsForAlarmNotificationType(keyValue.Key, modAlarms.ALARM_NOTIFICATION_TYPE.POPUP, dbConn)))
                    End If
                Next
            Catch ex As Exception
                ' A failure while resolving destinations stops the loop, but records already built
                ' for earlier sources are still inserted below.
                sErr = GetExceptionText(ex, 25)
                bError = True
            Finally
                If dbConn IsNot Nothing Then
                    If dbConn.State = ConnectionState.Open Then
                        dbConn.Close()
                    End If
                    dbConn.Dispose()
                    dbConn = Nothing
                End If
            End Try

            If bError Then
                m_logger("Error in Alarm Notification Creation: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
            End If

            'add Email and SMS Alarm Notification list
            If lstNewEmails.Count > 0 Then
                lstAllNewRecords.AddRange(lstNewEmails)
            End If

            If lstNewSMS.Count > 0 Then
                lstAllNewRecords.AddRange(lstNewSMS)
            End If

            ' Popups are left out of this list and are not stored.
            If lstAllNewRecords.Count > 0 Then

                Dim intInserted As Integer = 0

                Try

                    dbConn = m_db.CreateDbConnection("")
                    dbConn.Open()
                    tran = dbConn.BeginTransaction
                    Dim lstAlarmNotificationFields As List(Of String) = AlarmNotificationData.GetAlarmNotificationFields()
                    For Each audRecord As AlarmNotificationData In lstAllNewRecords
                        Dim dataValues As List(Of Object) = audRecord.GetAlarmNotificationValues
                        Dim lastID As Integer = -1
                        ' Every record uses the same field list; a failed insert is logged for
                        ' that record and the loop goes on.
                        bSuccess = m_db.InsertRecord(lstAlarmNotificationFields, dataValues, "alarm_notifications", lastID, dbConn, tran, sErr, False, -1)
                        If bSuccess Then
                            intInserted += 1
                        Else
                            m_logger("Alarm notification insert failed.  Alarm data = " & audRecord.description & " Error: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
                        End If
                    Next

                    ' Commits when at least one insert succeeded, whichever rows failed.
                    If intInserted > 0 Then
                        tran.Commit()
                    Else
                        tran.Rollback()
                    End If

                Catch ex As Exception
                    sErr = GetExceptionText(ex, 25)
                    ' An exception rolls back every insert of this batch, including ones that had
                    ' succeeded.
                    If tran IsNot Nothing Then
                        tran.Rollback()
                    End If
                Finally
                    If tran IsNot Nothing Then
                        tran.Dispose()
                        tran = Nothing
                    End If
                    If dbConn IsNot Nothing Then
                        If dbConn.State = ConnectionState.Open Then
                            dbConn.Close()
                        End If
                        dbConn.Dispose()
                        dbConn = Nothing
                    End If
                End Try
            End If

            'Send Popups Alarm Notifications to Alarm Screen
            If lstNewPopups.Count > 0 Then
                ' Raise an event with all popup notifications
                RaiseEvent AlarmNotificationsAvailable(lstNewPopups)
            End If

            ' Process the notification queue right away for panic alarms
            If dictAlarmSources.ContainsKey(modAlarms.ALARM_SOURCE_TYPE.PANIC) AndAlso dictAlarmSources(modAlarms.ALARM_SOURCE_TYPE.PANIC).Count > 0 Then
                ' Panic alarms skip the timer wait; if a pass is already running this call returns
                ' at once and the new rows are read on a later pass.
                ProcessNextNotificationQueueIfPossible()
            End If
        Catch ex As Exception
            m_logger("Error in Alarm Notification Processing: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the distinct recipient strings for one source type and one channel. Returns Nothing
    ''' for source NONE and a single POPUP entry whenever the POPUP bit is set, with no query.
    ''' Otherwise it lists the distinct enabled target tables for the source in alarm_targets,
    ''' queries each through GetDestinationsForSourceNotification, and merges the results in
    ''' first-seen order. Example: an address reached through both a group and a role appears once.
    ''' </summary>
    Public Function GetDestinationsForAlarmNotificationType(source As ALARM_SOURCE_TYPE, notificationType As ALARM_NOTIFICATION_TYPE, conn As DbConnection) As List(Of String)
        Dim lstDestinations As New List(Of String)
        Dim lstNew As New List(Of AlarmNotificationData)
        Dim sErr As String = String.Empty

        If source = ALARM_SOURCE_TYPE.NONE Then Return Nothing
        If (notificationType And ALARM_NOTIFICATION_TYPE.POPUP) <> 0 Then
            lstDestinations.Add(POPUP_NOTIFICATION_TYPE)
            Return lstDestinations
        End If

        Dim sTable As String = String.Format("SELECT distinct(table_name) as table_name from alarm_targets WHERE alarm_source_type={0} AND deleted_at Is NULL and enabled <> 0", CInt(source))
        Dim lstRecipients As New List(Of AlarmNotificationData)
        Dim sTableNames As DataTable
        sTableNames = m_db.GetDataTableBySQL(sTable, Nothing, Nothing, sErr)
        ' An empty or failed table lookup returns an empty list, so no records are created for
        ' that channel.
        If sTableNames Is Nothing OrElse sTableNames.Rows.Count = 0 Then
            Return lstDestinations
        End If

        For Each drRow As DataRow In sTableNames.Rows
            Dim lstTempDestinations As List(Of String) = Nothing
            Dim sTableName As String = NullToString(drRow("table_name"), "")
            lstTempDestinations = GetDestinationsForSourceNotification(sTableName, source, notificationType, conn)
            For Each sDestination As String In lstTempDestinations
                ' Contains compares exactly, so addresses differing only in letter case count as
                ' different recipients.
                If Not lstDestinations.Contains(sDestination) Then
                    lstDestinations.Add(sDestination)
                End If
            Next
        Next
        Return lstDestinations
    End Function

    ''' <summary>
    ''' Runs the destination query for one target table on the given connection and returns its
    ''' non-blank destination values in query order, repeats included. A failed query is logged with
    ''' its SQL text and yields an empty list.
    ''' </summary>
    Private Function GetDestinationsForSourceNotification(sTableName As String, source As ALARM_SOURCE_TYPE, type As ALARM_NOTIFICATION_TYPE, conn As DbConnection) As List(Of String)
        Dim lstDestinations As New List(Of String)
        Dim sErr As String = ""
        Dim sSQL As String = GetDestinationsSQL(sTableName, source, type)
        Dim dt As DataTable = m_db.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                Dim sDestination As String
                sDestination = NullToString(dr("destination"), "")
                If Not String.IsNullOrWhiteSpace(sDestination) Then
                    lstDestinations.Add(sDestination)
                End If
            Next
        Else
            m_logger("Error Getting Alarm Target Destinations:" & sErr & vbNewLine & sSQL, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.Alarm)
        End If
        Return lstDestinations
    End Function

    ''' <summary>
    ''' Builds the recipient query for one target table. For EMAIL the column takes the trimmed
    ''' login email, else the user email; for any other type the trimmed cell phone, else the
    ''' landline, with blanks treated as missing. The target table is joined to alarm_targets on
    ''' record_id, then table-specific joins reach users and logins.
    ''' </summary>
    Private Function GetDestinationsSQL(sTableName As String, source As ALARM_SOURCE_TYPE, type As ALARM_NOTIFICATION_TYPE)
        Dim sSQL As String = String.Format("
      select 
      {0} AS destination
      FROM alarm_targets LEFT JOIN {1} on alarm_targets.table_name='{2}' and record_id={3}.id ",
                                            If((type And ALARM_NOTIFICATION_TYPE.EMAIL) <> 0, "COALESCE(NULLIF(TRIM(logins.email),''),NULLIF(TRIM(users.email),''), '')", "COALESCE(NULLIF(TRIM(users.telephone_cell),''),NULLIF(TRIM(users.telephone),''), '') "),
                                            sTableName, sTableName, sTableName)

        ' groups reach users through groups_users, roles reach them through logins.role_id, and
        ' logins and users join each other directly; other table names get no extra join.
        Select Case sTableName.ToLower
            Case "groups"
                sSQL &= "LEFT JOIN groups_users on groups.id = groups_users.group_id
               LEFT JOIN users on users.id = groups_users.user_id
               LEFT JOIN logins on logins.user_id=users.id"
            Case "roles"
                sSQL &= "LEFT JOIN logins on logins.role_id=roles.id
                LEFT JOIN users On users.id = logins.user_id"
            Case "logins"
                sSQL &= "LEFT JOIN users on users.id = logins.user_id"
            Case "users"
                sSQL &= "LEFT JOIN logins on logins.user_id=users.id"
        End Select

        ' Only enabled, undeleted targets for this source and table are kept, and the linked user
        ' and login must not be deleted.
        sSQL &= String.Format(" WHERE 
      alarm_source_type = {0}  and
      alarm_targets.table_name = '{1}' and
      alarm_targets.deleted_at IS NULL AND 
      alarm_targets.enabled <> 0 AND
      users.deleted_at IS NULL AND 
      logins.deleted_at is null ", CInt(source), sTableName)
        ' EMAIL is tested before SMS, so a type holding both bits filters on email fields,
        ' matching the column chosen above.
        If (type And ALARM_NOTIFICATION_TYPE.EMAIL) <> 0 Then
            sSQL &= "AND ((logins.email IS NOT null AND logins.email <> '') OR (users.email IS NOT null AND users.email <> ''))"
        ElseIf (type And ALARM_NOTIFICATION_TYPE.SMS) <> 0 Then
            sSQL &= "AND ((users.telephone_cell IS NOT NULL AND users.telephone_cell <> '') OR (users.telephone IS NOT NULL AND users.telephone <> ''))"
        End If

        Return sSQL
    End Function

    ''' <summary>
    ''' Each non-empty destination gets one record per alarm, copying the alarm id, source, source
    ''' type and description; id and timestamp are not set here. An empty alarm or destination list
    ''' gives an empty result.
    ''' </summary>
    Friend Function CreateNotificationsFromAlarmData(lstAlarms As List(Of AlarmActivityData), type As ALARM_NOTIFICATION_TYPE, lstDestinations As List(Of String)) As List(Of AlarmNotificationData)
        Dim lstNotifications As New List(Of AlarmNotificationData)
        For Each alarm As AlarmActivityData In lstAlarms
            For Each destination As String In lstDestinations
                If Not String.IsNullOrEmpty(destination) Then
                    Dim newAlarmNotification As New AlarmNotificationData With {
        .alarm_id = alarm.id,
        .alarm_source = alarm.source,
        .alarm_source_type = alarm.source_type,
        .description = alarm.description,
        .destination = destination,
        .notification_type = type
      }
                    lstNotifications.Add(newAlarmNotification)
                End If
            Next
        Next
        Return lstNotifications
    End Function

    ''' <summary>
    ''' Raised from ProcessAlarmNotifications with popup records only, each carrying the destination
    ''' POPUP; handlers run on the thread that delivered the alarms.
    ''' </summary>
    Public Event AlarmNotificationsAvailable(lstNotifications As List(Of AlarmNotificationData))

    ''' <summary>
    ''' Sends one combined message per recipient in ht for one channel and sorts that recipient's
    ''' rows into lstProcessed on success or lstUnprocessed on failure. Returns True for an empty
    ''' table and False if any recipient failed or an exception stopped the loop; sErr holds only
    ''' the latest failure text. Incomplete Twilio settings return False before anything is sorted,
    ''' so those SMS rows stay pending with their retry counts unchanged.
    ''' </summary>
    Private Function SendBatchNotifications(type As ALARM_NOTIFICATION_TYPE, ByRef sErr As String, ht As Hashtable, ByRef lstProcessed As List(Of AlarmNotificationData), ByRef lstUnprocessed As List(Of AlarmNotificationData)) As Boolean
        Dim bSuccess As Boolean = True
        If ht Is Nothing OrElse ht.Count < 1 Then Return True
        Try
            If (type And ALARM_NOTIFICATION_TYPE.SMS) <> 0 Then
                ' Make sure Twilio account settings do exist (as they may not have been set when this API is called)
                If String.IsNullOrEmpty(m_settings.STwilioAccountId) OrElse String.IsNullOrEmpty(m_settings.STwilioAuthentication) OrElse String.IsNullOrEmpty(m_settings.STwilioPhoneNumber) Then
                    sErr = "Twilio account information is not set up correctly. Please check your settings."
                    Return False
                Else
                    ' The shared Twilio client is initialised from the current settings on every
                    ' SMS batch, so credential changes take effect on the next pass.
                    Twilio.TwilioClient.Init(m_settings.STwilioAccountId, m_settings.STwilioAuthentication)
                End If
            End If
            Dim de As DictionaryEntry
            For Each oValue In ht
                de = CType(oValue, DictionaryEntry)
                Dim bSendVal As Boolean = False
                Dim sRecipient As String = CStr(de.Key)
                If Not String.IsNullOrEmpty(sRecipient) AndAlso de.Value IsNot Nothing AndAlso TypeOf (de.Value) Is List(Of AlarmNotificationData) Then
                    Dim lstRecord As List(Of AlarmNotificationData) = CType(de.Value, List(Of AlarmNotificationData))
                    If lstRecord IsNot Nothing AndAlso lstRecord.Count >= 1 Then
                        ' Rows are grouped by alarm source for the body and by source type for the
                        ' subject.
                        Dim dictSource = lstRecord.GroupBy(Function(n) n.alarm_source)
                        Dim dictSourceType = lstRecord.GroupBy(Function(n) n.alarm_source_type)
                        Dim sAlarmNotificationHeader As String = "XPressEntry Alarm Notifications"
                        ' The subject names a source type only when every row shares it. Example:
                        ' three rows of one source type use that type's name from
                        ' GetAlarmSourceName, while a mix of types keeps the generic header, as do
                        ' the names None and Other.
                        If dictSourceType.Count = 1 Then
                            Dim sSourceName As String = modAlarms.GetAlarmSourceName(dictSourceType.ElementAtOrDefault(0).Key)
                            If sSourceName <> "None" AndAlso sSourceName <> "Other" Then
                                sAlarmNotificationHeader = String.Format("XPressEntry {0} Alarm Notifications", sSourceName)
                            End If
                        End If
                        Dim dataSourceStringBuilder As New Text.StringBuilder()
                        ' Body layout: a Source line per alarm source, its rows in timestamp order
                        ' through ToString, then a blank line; the final Trim drops the trailing
                        ' blank line.
                        For Each keyValue In dictSource
                            dataSourceStringBuilder.AppendLine(String.Format("Source: {0}", keyValue.Key))
                            For Each audRecord As AlarmNotificationData In keyValue.OrderBy(Function(n) n.timestamp)
                                dataSourceStringBuilder.AppendLine(audRecord.ToString)
                            Next
                            dataSourceStringBuilder.AppendLine()
                        Next
                        Dim sAlarmNotificationData As String = dataSourceStringBuilder.ToString.Trim
                        Try
                            If (type And ALARM_NOTIFICATION_TYPE.EMAIL) <> 0 Then
                                bSendVal = SendEmail(sRecipient, sAlarmNotificationHeader, sAlarmNotificationData, sErr)
                            ElseIf (type And ALARM_NOTIFICATION_TYPE.SMS) <> 0 Then
                                bSendVal = m_twil.SendTextMessage(sRecipient, sAlarmNotificationData, m_settings.STwilioPhoneNumber, sErr)
                            End If
                        Catch ex As Exception
                            sErr = "Exception in SendNotifications for recipient (" & sRecipient & "): " & GetExceptionText(ex, 25)
                            bSendVal = False
                        End Try

                        ' All rows of one recipient share the outcome of that single message.
                        If Not bSendVal Then
                            bSuccess = False
                            lstUnprocessed.AddRange(lstRecord)
                        Else
                            lstProcessed.AddRange(lstRecord)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception here leaves later recipients unsent and unsorted, so their rows stay
            ' pending without a retry increment.
            bSuccess = False
            sErr = "Exception in SendBatchNotifications: " & GetExceptionText(ex, 25)
        End Try
        Return bSuccess
    End Function

End Class
