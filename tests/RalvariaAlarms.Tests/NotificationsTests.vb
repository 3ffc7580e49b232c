' Exercises cAlarmNotificationsProcessor in three ways. An RFID alarm fans out into email, SMS and
' popup notifications for its enabled targets. A batch of email notifications goes through a local
' SMTP sink. A purge whose statement fails leaves the old row and logs the failure. Log messages
' are collected through the delegate from Logger, so tests can assert that nothing, or a given
' failure, was logged.
Imports System.Reflection

Public Class NotificationsTests

    ''' <summary>
    ''' xUnit makes a new class instance for every test, so log lines never carry over from one test
    ''' to the next.
    ''' </summary>
    Private ReadOnly m_lstLog As New List(Of String)

    Private Function Logger() As Logging.WriteLogDelegate
        Return Sub(sMsg, eType, eSource) m_lstLog.Add(sMsg)
    End Function

    <Fact>
    Public Sub NotificationsAreMadeForTheAlarmTargets()
        Dim db = NewDb()
        ' The seed covers the target cases. User 1 has a login email and a cell phone, user 2 has
        ' only a landline and an empty email, and user 3 is deleted. The group holds all three
        ' users, user 2's direct target is disabled, and user 3's target is for source type 4.
        Exec(db, "INSERT INTO users (id, email, telephone_cell, telephone, deleted_at) VALUES (1, 'ann@home.example', '555-123-4567', NULL, NULL),
                  (2, '', NULL, '+15552223333', NULL), (3, 'gone@example.com', '5559998888', NULL, '2024-01-01');
                  INSERT INTO logins (id, email, user_id) VALUES (1, ' ann@corp.example ', 1);
                  INSERT INTO groups (id, name) VALUES (1, 'Security');
                  INSERT INTO groups_users (group_id, user_id) VALUES (1, 1), (1, 2), (1, 3);
                  INSERT INTO alarm_targets (alarm_source_type, table_name, record_id, enabled) VALUES (0, 'users', 1, 1), (0, 'groups', 1, 1), (0, 'users', 2, 0), (4, 'users', 3, 1);")
        Dim s = Settings()
        ' The flags combine, so one RFID alarm asks for all three kinds of notification.
        s.INotificationTypeOnRFIDError = modAlarms.ALARM_NOTIFICATION_TYPE.EMAIL Or modAlarms.ALARM_NOTIFICATION_TYPE.SMS Or modAlarms.ALARM_NOTIFICATION_TYPE.POPUP
        Dim aq As New AlarmQueue(db, s)
        Dim p As New cAlarmNotificationsProcessor(db, Logger(), s, aq)
        Dim lstPopups As New List(Of AlarmNotificationData)
        AddHandler p.AlarmNotificationsAvailable, Sub(lst) lstPopups.AddRange(lst)
        aq.AddNewAlarm("Reader 3 stopped reading", "Reader 3", modAlarms.ALARM_SOURCE_TYPE.RFID)
        ' The processor is disposed before the queue is closed and before any rows are read.
        p.Dispose()
        aq.Close()

        Dim dr = Rows(db, "SELECT * FROM alarm_notifications ORDER BY notification_type, destination")
        ' Three rows are expected. The email row (type 1) uses the login's email trimmed, not the
        ' user's. The two type 4 rows are the phones of users 1 and 2, with user 2 reached through
        ' the group despite its disabled direct target. User 1 appears once though targeted twice,
        ' and deleted user 3 gives nothing.
        Assert.Equal({"ann@corp.example|1", "+15552223333|4", "555-123-4567|4"}, dr.Cast(Of DataRow).Select(Function(r) r("destination") & "|" & r("notification_type")))
        Assert.All(dr.Cast(Of DataRow), Sub(r) Assert.Equal(1, CInt(r("alarm_id"))))
        ' The popup comes only through the event, with POPUP as its destination, and has no table
        ' row.
        Assert.Equal("POPUP", lstPopups.Single().destination)
        Assert.Empty(m_lstLog)
    End Sub

    <Fact>
    Public Sub EmailNotificationsGoOutThroughTheSmtpServer()
        Dim sink As New SmtpSink.SmtpSinkServer()
        sink.Start()
        Dim s = Settings()
        s.STwilioAccountId = Nothing
        s.SSMTPPort = CStr(sink.Port)
        Dim p As New cAlarmNotificationsProcessor(NewDb(), Logger(), s, Nothing)
        Dim lst As New List(Of AlarmNotificationData) From {
            New AlarmNotificationData With {.id = 1, .alarm_source = "Reader 3", .alarm_source_type = 0, .description = "Reader 3 stopped", .destination = "ann@corp.example"},
            New AlarmNotificationData With {.id = 2, .alarm_source = "Reader 4", .alarm_source_type = 0, .description = "Reader 4 stopped", .destination = "ann@corp.example"}}
        ' The arguments follow the private method's parameters in order: the type, an error
        ' string, a Hashtable from destination to its notifications, then two lists. Invoke writes
        ' ByRef values back into args, so the error text and the filled list are read from args
        ' afterwards.
        Dim args As Object() = {modAlarms.ALARM_NOTIFICATION_TYPE.EMAIL, "", New Hashtable From {{"ann@corp.example", lst}}, New List(Of AlarmNotificationData), New List(Of AlarmNotificationData)}
        ' Reflection reaches the private method, so renaming it or changing its parameters breaks
        ' this test at run time rather than at compile time.
        Dim bSent = GetType(cAlarmNotificationsProcessor).GetMethod("SendBatchNotifications", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(p, args)
        p.Dispose()
        sink.Stop()

        Assert.True(CBool(bSent), CStr(args(1)))
        Assert.Equal(2, CType(args(3), List(Of AlarmNotificationData)).Count)
        ' Both notifications for the one address are expected to go out as a single message.
        Dim msg = sink.Messages.Single()
        Assert.Equal({"alarms@example.com", "ann@corp.example", "alarms"}, {msg.From, msg.To.Single(), msg.Login})
        Assert.Contains("Subject: XPressEntry RFID Alarm Notifications", msg.Data)
        Assert.Contains("Source: Reader 4", msg.Data)
    End Sub

    <Fact>
    Public Sub PurgeOfOldNotificationsRollsBackWhereItsSqlServerSqlFails()
        Dim db = NewDb()
        ' This row is far older than the max age of 30 set below, so it would be removed if the
        ' purge statement ran.
        Exec(db, "INSERT INTO alarm_notifications (destination, description, timestamp) VALUES ('ann@corp.example', 'old', '2020-01-01 00:00:00')")
        Dim s = Settings()
        s.INotificationMaxAge = 30
        s.INotificationPurgeMins = 60
        Dim p As New cAlarmNotificationsProcessor(db, Logger(), s, Nothing)
        ' On this SQLite database the purge statement fails, so the row must survive and the
        ' failure must be logged.
        p.PurgeNotifications()
        p.Dispose()
        Assert.Equal(1, Rows(db, "SELECT * FROM alarm_notifications").Count)
        Assert.Contains(m_lstLog, Function(m) m.StartsWith("Failed to purge notifications with error:"))
    End Sub

End Class
