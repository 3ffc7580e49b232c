' Tests the scheduled-report path against the shared fixture. Each test inserts a row into
' xpr_scheduled_reports through AddScheduled, then runs it in one of three ways: by the
' processor's own timer, by RunScheduledReport with the row id, or through the remote client with
' RunScheduledReportByRep. It then checks the mail captured by the SMTP sink or the file that was
' written. All tests share one fixture instance, so rows and mails accumulate across them; each
' test uses its own recipient or folder, and MailsTo filters by recipient to keep the tests apart.
Imports Ralvaria.Forms

Public Class ScheduledReportsTests
    Implements IClassFixture(Of ReportsServiceFixture)

    Private ReadOnly f As ReportsServiceFixture

    Public Sub New(fixture As ReportsServiceFixture)
        f = fixture
    End Sub

    ''' <summary>A row of xpr_scheduled_reports for report 1 (User List, PDF) or 2 (Activity by Date, CSV); returns its id.</summary>
    Private Function AddScheduled(iReport As Integer, sInterval As String, range As DATE_RANGES, alert As REPORTALERTTYPE, sData As String, Optional bSendEmpty As Boolean = False) As Integer
        Dim db As New cDb(f.ReportsConn, DB_TYPES.Sqlite)
        Dim iId As Integer = -1
        ' A Nothing interval is stored as DBNull. The filename carries a yyyyMMdd date placeholder
        ' plus a fresh Guid, so files from different rows never collide; the first test matches
        ' the resulting "rep_" plus 8 digits name.
        Assert.True(db.InsertRecord(New List(Of String) From {"name", "report_id", "interval", "date_range", "report_alert_type", "report_alert_data", "report_alert_filename", "send_empty_report"},
                                    New List(Of Object) From {"sched " & sData, iReport, If(sInterval, DBNull.Value), CInt(range), CInt(alert), sData, "rep_{0:yyyyMMdd}_" & Guid.NewGuid.ToString("N"), If(bSendEmpty, 1, 0)},
                                    "xpr_scheduled_reports", 0, Nothing, Nothing, "", True, iId))
        Return iId
    End Function

    Private Function MailsTo(sTo As String) As List(Of SmtpSink.SinkMessage)
        ' The list is locked while filtering and copied with ToList, because mails can arrive
        ' while the timer-driven processor is still running; callers get a snapshot.
        SyncLock f.Sink.Messages
            Return f.Sink.Messages.Where(Function(m) m.To.Contains(sTo)).ToList()
        End SyncLock
    End Function

    <Fact>
    Public Sub DueReportsRunOnTheTimerAndAreEmailedAsPdfAndCsv()
        ' Only this test gives an interval, so the rows are picked up by the processor's timer;
        ' the other tests pass Nothing and run each row directly.
        AddScheduled(1, "BySecond;1", DATE_RANGES.TODAY, REPORTALERTTYPE.EMAIL, "pdf@xpe.test")
        AddScheduled(2, "BySecond;1", DATE_RANGES.TODAY, REPORTALERTTYPE.EMAIL, "csv@xpe.test")
        Dim sStatus As String = "SELECT last_status FROM xpr_scheduled_reports WHERE report_alert_data = 'csv@xpe.test'"
        Using p As New cScheduledReportProcessor(Nothing, f.Host)
            ' Both conditions are awaited: the PDF mail has arrived, and the CSV row's last_status
            ' is no longer null, meaning its run has been recorded too.
            WaitFor(Function() MailsTo("pdf@xpe.test").Count > 0 AndAlso Not IsDBNull(f.Host.GetDataTableBySQL(sStatus).Rows(0)(0)))
        End Using
        Assert.Contains(".pdf", MailsTo("pdf@xpe.test")(0).Data)
        Assert.Contains("JVBERi0", MailsTo("pdf@xpe.test")(0).Data) ' %PDF- in base64
        Assert.Matches("rep_\d{8}_\w+\.csv", MailsTo("csv@xpe.test")(0).Data)
        Assert.Equal(1L, CLng(f.Host.GetDataTableBySQL(sStatus).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub AFolderReportWritesItsFile()
        Dim sFolder As String = Path.Combine(f.Dir, "out") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sFolder)
        ' Built with a third argument of False, unlike the timer test, and driven by explicit
        ' RunScheduledReport calls.
        Dim p As New cScheduledReportProcessor(Nothing, f.Host, False)
        Dim sErr As String = ""
        ' For an FTP alert the folder path, with its trailing separator, is the report_alert_data,
        ' and the CSV lands in it.
        Assert.True(p.RunScheduledReport(AddScheduled(2, Nothing, DATE_RANGES.TODAY, REPORTALERTTYPE.FTP, sFolder), sErr), sErr)
        Dim sFile As String = Directory.GetFiles(sFolder, "rep_*.csv").Single()
        Assert.Contains("Lovelace", File.ReadAllText(sFile))
    End Sub

    <Fact>
    Public Sub AReportWithoutRowsIsSentOnlyWithSendEmptyReport()
        Dim p As New cScheduledReportProcessor(Nothing, f.Host, False)
        Dim sErr As String = ""
        ' The fixture's data yields no rows for yesterday, so without send_empty_report the run
        ' returns False and sends nothing.
        Assert.False(p.RunScheduledReport(AddScheduled(2, Nothing, DATE_RANGES.YESTERDAY, REPORTALERTTYPE.EMAIL, "empty@xpe.test"), sErr))
        Assert.True(p.RunScheduledReport(AddScheduled(2, Nothing, DATE_RANGES.YESTERDAY, REPORTALERTTYPE.EMAIL, "sendempty@xpe.test", True), sErr), sErr)
        Assert.Single(MailsTo("sendempty@xpe.test"))
        Assert.Empty(MailsTo("empty@xpe.test"))
    End Sub

    ''' <summary>A given report runs through the service, by the remote client.</summary>
    <Fact>
    Public Sub RunScheduledReportByRepRunsAGivenReportThroughTheServiceUnlessExcluded()
        Dim iPort As Integer = FreePort()
        Assert.NotNull(f.StartHost(iPort))
        Try
            Dim client = ReportsServiceFixture.RemoteClient(iPort)
            ' A MULTI alert takes semicolon-separated addresses, and each one gets its own mail.
            Dim sr As ScheduledReport = client.LoadScheduledReport(AddScheduled(2, Nothing, DATE_RANGES.TODAY, REPORTALERTTYPE.MULTI, "a@xpe.test;b@xpe.test"))
            Dim sErr As String = ""
            Assert.True(cScheduledReportProcessor.RunScheduledReportByRep(sr, client, sErr), sErr)
            Assert.Single(MailsTo("a@xpe.test"))
            Assert.Single(MailsTo("b@xpe.test"))
            sr.date_range = DATE_RANGES.YESTERDAY
            ' Returns False for yesterday's empty range, just as the local processor does.
            Assert.False(cScheduledReportProcessor.RunScheduledReportByRep(sr, client, sErr))
            sr.exclude_timeframe_enabled = True
            ' An exclusion window covering yesterday through today makes the run refuse, with
            ' "Excluded" in sErr.
            sr.exclude_timeframe_start_date = Today.AddDays(-1)
            sr.exclude_timeframe_end_date = Today
            Assert.False(cScheduledReportProcessor.RunScheduledReportByRep(sr, client, sErr))
            Assert.Contains("Excluded", sErr)
            sr.exclude_timeframe_enabled = False
            sr.apply_holidays = True
            ' A holiday spanning today also blocks the run, and sErr names it as "Holiday - " plus
            ' its name.
            sr.liHolidays.Add(New XPRHoliday With {.name = "Today", .start_date = Today, .end_date = Today})
            Assert.False(cScheduledReportProcessor.RunScheduledReportByRep(sr, client, sErr))
            Assert.Contains("Holiday - Today", sErr)
            ' Still a single mail, so none of the refused runs sent anything.
            Assert.Single(MailsTo("a@xpe.test"))
        Finally
            ' Stopped in Finally so the shared host is free again for other tests.
            f.Host.StopServiceHost()
        End Try
    End Sub
End Class
