' Loads the scheduled reports that are not deleted and have a non-empty interval, turns each
' interval string into scheduled times, and adds one job per time to a single ScheduleTimer, with
' the report id as the job argument. RunScheduledReport reloads a report through the
' IXPressReports object kept since construction. It hands the report to the shared
' RunScheduledReportByRep, records the outcome with UpdateStatus and logs it.
' RunScheduledReportByRep skips holidays and excluded date ranges, generates the report bytes,
' writes them to a file and emails it when the alert type is email. The log delegate sits in a
' shared field, so the most recently constructed instance decides where every instance's messages
' go, and Dispose clears and releases the timer.
Imports System.ServiceModel.Description
Imports System.Diagnostics
Imports System.IO
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.ScheduleTimer

Public Class cScheduledReportProcessor
    Implements IDisposable

    ''' <summary>
    ''' Set by the constructor before SetupReportsTimer runs, because the setup queries through it.
    ''' </summary>
    Private m_xpr As IXPressReports = Nothing
    ''' <summary>
    ''' Shared by all instances, so each new constructor call replaces the handler used by every
    ''' existing instance.
    ''' </summary>
    Private Shared m_ErrorHandler As WriteLogDelegate = Nothing

    ''' <summary>
    ''' With no handler the message is silently dropped.
    ''' </summary>
    Private Shared Sub RaiseErrorLog(sErrorMessage As String, iType As LOG_TYPE)
        If m_ErrorHandler IsNot Nothing Then
            m_ErrorHandler(sErrorMessage, iType, LOG_SOURCE.Reports)
        End If
    End Sub
    ''' <summary>
    ''' Passing False for bIncludeTimers leaves cReportTimer as Nothing, so reports run only when
    ''' RunScheduledReport or RunScheduledReportByRep is called directly.
    ''' </summary>
    Sub New(ByVal lErrorHandler As WriteLogDelegate, ByVal c_xpr As IXPressReports, Optional ByVal bIncludeTimers As Boolean = True)
        m_xpr = c_xpr
        m_ErrorHandler = lErrorHandler
        If bIncludeTimers Then
            SetupReportsTimer(lErrorHandler)
        End If
    End Sub

    ''' <summary>
    ''' Configures and starts the scheduled timer to process scheduled reports.
    ''' </summary>
    ''' <param name="lErrorHandler"></param>
    Public Sub SetupReportsTimer(ByVal lErrorHandler As WriteLogDelegate)
        ' The timer is created and its handlers attached once, so later calls reuse it without
        ' attaching the handlers twice.
        If cReportTimer Is Nothing Then
            cReportTimer = New Schedule.ScheduleTimer
            AddHandler cReportTimer.Error, AddressOf ScheduleTimerError
            AddHandler cReportTimer.Elapsed, AddressOf ScheduletimerElapsed
        End If

        ' Clearing jobs and stopping first makes each call a full reload: calling again after
        ' schedules change replaces the jobs rather than duplicating them.
        cReportTimer.ClearJobs()
        cReportTimer.Stop()
        Dim dt As DataTable, iCount As Integer
        dt = m_xpr.GetDataTableBySQL("SELECT * from xpr_scheduled_reports where deleted_at IS NULL AND interval IS NOT NULL AND interval <> ''")
        iCount = 0
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                Dim sInterval As String, iImportID As Integer
                sInterval = modSafeCasts.NullToString(row("interval"), "")
                ' A null id becomes -1 and is still scheduled like any other id.
                iImportID = modSafeCasts.NullToInteger(row("id"), -1)

                Dim liScheduled As List(Of Schedule.ScheduledTime) = Nothing
                Try
                    ' One interval string can give several times, and each becomes its own job
                    ' carrying the same report id. A Nothing result adds no job.
                    liScheduled = modSchedule.BuildIntervalFromString(sInterval)
                    If liScheduled IsNot Nothing Then
                        For Each s As Schedule.ScheduledTime In liScheduled
                            cReportTimer.AddJob(s, New RunScheduledReportDelegate(AddressOf RunScheduledReport), iImportID, "")
                        Next
                    End If
                Catch ex As Exception
                    If lErrorHandler IsNot Nothing Then lErrorHandler("Failed to add Startup Import Job for scheduled report " & iImportID & " : " & ex.Message, LOG_TYPE.Err, LOG_SOURCE.Reports)
                End Try
                ' Counts every row, including those whose interval failed to parse: three rows
                ' with one bad interval still log "3 Reports Timers Setup Correctly".
                iCount += 1
            Next
            ' Restarted only when the query returned a table; a Nothing result leaves the timer
            ' stopped from above and logs a count of 0.
            cReportTimer.Start()
        End If
        If lErrorHandler IsNot Nothing Then lErrorHandler(String.Format("{0} Reports Timers Setup Correctly", iCount), LOG_TYPE.Info, LOG_SOURCE.Reports)
    End Sub

#Region "ErrorHandling"
    ''' <summary>
    ''' Collects method names from the current stack, starting at frame 1 to skip this method. The
    ''' exit test runs after appending, so the default depth of 5 gives frames 1 to 6, six names, or
    ''' fewer on a shorter stack. Any failure returns a fixed message instead.
    ''' </summary>
    Private Function GetStackTraceString(Optional iDepth As Integer = 5) As String
        Dim sb As New System.Text.StringBuilder
        Try

            Dim liTraceString As String, st As System.Diagnostics.StackTrace

            st = New System.Diagnostics.StackTrace()

            sb.AppendLine("-Calling Functions---------------------------")
            For x As Integer = 1 To st.FrameCount - 1
                sb.AppendLine(GetCallingFunction(x, st))
                If x > iDepth Then Exit For
            Next
            liTraceString = sb.ToString()
            Return liTraceString
        Catch ex As Exception
            Return "Error Getting Stack Trace"
        End Try
    End Function

    Private Function GetCallingFunction(ByVal iDepth As Integer, ByVal stackTrace As StackTrace) As String
        Dim mb As System.Reflection.MethodBase, liMyString As String

        ' Only the method name is taken, with no declaring type or line.
        mb = stackTrace.GetFrame(iDepth).GetMethod()
        liMyString = String.Format("  {0} ", mb.Name)
        Return liMyString
    End Function

    ' Collate lots of information about an exception, including stack traces
    Private Function GetExceptionText(ByVal e As Exception, Optional ByVal iDepth As Integer = 20) As String
        ' The caller list comes from this method's own stack, beginning with GetExceptionText, and
        ' is followed by the exception's own trace. A failure partway keeps whatever text was
        ' already appended.
        Dim liText As String, sb As New System.Text.StringBuilder

        Try
            sb.AppendLine("--------------------------------------------")
            sb.AppendLine(System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            sb.AppendLine("Please email this file to support@vendor.example")
            sb.AppendLine("along with a description of what you were doing")
            sb.AppendLine("--------------------------------------------")
            sb.AppendLine("------" & My.Application.Info.Title & " v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision & "------")

            sb.AppendLine("---Calling Functions---------------------------")
            ' The default iDepth of 20 yields up to 21 caller names.
            sb.AppendLine(GetStackTraceString(iDepth))

            sb.AppendLine("---Exception Message--------------------------")
            sb.AppendLine(e.Message)

            sb.AppendLine("---Exception Stack Trace----------------------")
            sb.AppendLine(e.StackTrace)
        Catch ex As Exception

        End Try
        Return sb.ToString()
    End Function
#End Region

#Region "ScheduledTimer"
    Public Sub ScheduletimerElapsed(ByVal sender As Object, ByVal e As Schedule.ScheduledEventArgs)
        ' Only logs the event time at Info level.
        RaiseErrorLog("Scheduled Timer Elapsed:" & e.EventTime, LOG_TYPE.Info)
    End Sub

    Public Sub ScheduleTimerError(ByVal sender As Object, ByVal e As Schedule.ExceptionEventArgs)
        ' Timer errors are logged at Err level with the full collated exception text through the
        ' shared handler.
        RaiseErrorLog("Scheduled Timer Error in XPressReports:" & vbCrLf & GetExceptionText(e.Error), LOG_TYPE.Err)
    End Sub


    ''' <summary>
    ''' Created lazily by SetupReportsTimer and reset to Nothing by Dispose.
    ''' </summary>
    Private cReportTimer As Schedule.ScheduleTimer = Nothing


#End Region
    Delegate Sub RunScheduledReporObjecttDelegate(sr As ScheduledReport, ByVal c_xpr As IXPressReports, ByRef sErr As String)
    ''' <summary>
    ''' Job callback type given to AddJob; RunScheduledReport's Boolean result is discarded under
    ''' Visual Basic's relaxed delegate conversion.
    ''' </summary>
    Delegate Sub RunScheduledReportDelegate(iScheduledReportID As Integer, ByRef sErr As String)

    ''' <summary>
    ''' Each run loads a fresh record, so edits made since scheduling take effect, although the
    ''' schedule itself changes only when SetupReportsTimer is called again.
    ''' </summary>
    Function RunScheduledReport(ByVal iScheduledReportID As Integer, ByRef sErr As String) As Boolean
        Dim sr As ScheduledReport, bSaved As Boolean = False
        sr = m_xpr.LoadScheduledReport(iScheduledReportID)

        ' A missing report or id -1 returns False with no status update and no log entry.
        If sr IsNot Nothing AndAlso sr.id <> -1 Then
            bSaved = RunScheduledReportByRep(sr, m_xpr, sErr)
            ' sErr is passed as both message arguments of UpdateStatus.
            sr.UpdateStatus(bSaved, sErr, sErr)

            If bSaved Then
                RaiseErrorLog("RunScheduledReport Success " & sr.name & vbCrLf & sErr, LOG_TYPE.Info)
            Else
                RaiseErrorLog("RunScheduledReport Error " & sr.name & vbCrLf & sErr, LOG_TYPE.Err)
            End If
        End If
        Return bSaved
    End Function

    ''' <summary>
    ''' Shared so a caller holding only a report object and a service can run it. Order: holiday
    ''' check, exclusion check, build values and path, generate, empty-output check, write file,
    ''' send email. The skip paths return False without touching status, which is left to the
    ''' caller.
    ''' </summary>
    Shared Function RunScheduledReportByRep(sr As ScheduledReport, c_xpr As IXPressReports, ByRef sErr As String) As Boolean
        Dim bSaved As Boolean = False
        Dim sFile As String = ""
        If sr IsNot Nothing Then
            If sr.apply_holidays Then
                For Each h In sr.liHolidays

                    ' Compares local dates only and is inclusive at both ends, so a holiday from
                    ' the 1st to the 3rd blocks runs on all three days. The first matching holiday
                    ' sets sErr.
                    If Now.Date >= h.start_date.Date And Now.Date <= h.end_date.Date Then
                        sErr = " Holiday - " & h.name & "( " & h.start_date & "-" & h.end_date & " ) applicable for scheduled report. Not Running now. " & sr.id & ":" & sr.name
                        DatabaseLogger.AddToDatabaseLog(sErr, LOG_TYPE.Info, LOG_SOURCE.Reports)
                        Return False
                    End If
                Next
            End If

            If sr.exclude_timeframe_enabled Then
                ' The same inclusive, date-only comparison as the holiday check.
                If Now.Date >= sr.exclude_timeframe_start_date.Date And Now.Date <= sr.exclude_timeframe_end_date.Date Then
                    sErr = "This Date Range is Excluded by the Scheduled Report. Not Running now. " & sr.id & ":" & sr.name
                    DatabaseLogger.AddToDatabaseLog(sErr, LOG_TYPE.Info, LOG_SOURCE.Reports)
                    Return False
                End If
            End If


            Dim rv As XPRReportValues = sr.BuildReportValues()
            Dim sExt As String = ""
            ' Any other output type leaves the file without an extension.
            If sr.report.report_file_type = modXPressReportsEnums.OUTPUTMODES.PDF Then
                sExt = ".pdf"
            ElseIf sr.report.report_file_type = modXPressReportsEnums.OUTPUTMODES.CSV Then
                sExt = ".csv"
            ElseIf sr.report.report_file_type = modXPressReportsEnums.OUTPUTMODES.EXCEL Then
                sExt = ".xlsx"
            End If
            If sr.report_alert_type = modXPressReportsEnums.REPORTALERTTYPE.EMAIL Or sr.report_alert_type = modXPressReportsEnums.REPORTALERTTYPE.MULTI Then
                ' The filename template gets Now as argument 0, so "Sales_{0:yyyyMMdd}" with PDF
                ' output gives Sales_ plus the day's date and ".pdf" in the temp folder. Any
                ' existing file is deleted first.
                sFile = Path.GetTempPath & String.Format(sr.report_alert_filename, Now) & sExt
                If System.IO.File.Exists(sFile) Then
                    File.Delete(sFile)
                End If
            Else
                If sr.report_alert_type = modXPressReportsEnums.REPORTALERTTYPE.FTP Then
                    ' report_alert_data is joined to the name as-is, so it must already end with a
                    ' path separator. Other alert types leave sFile empty.
                    sFile = sr.report_alert_data & String.Format(sr.report_alert_filename, Now) & sExt
                End If
            End If
            Dim iMode As modXPressReportsEnums.GenerationModes = modXPressReportsEnums.GenerationModes.Save
            Dim sAlertData As String = ""
            ' Only MULTI passes report_alert_data on to GenerateReport; every other type passes an
            ' empty string.
            If sr.report_alert_type = modXPressReportsEnums.REPORTALERTTYPE.MULTI And Not String.IsNullOrEmpty(sr.report_alert_data) Then
                sAlertData = sr.report_alert_data
            End If

            Dim bReport As Byte() = Nothing
            bSaved = c_xpr.GenerateReport(sr.report, rv, iMode, bReport, sAlertData, sr.send_empty_report, sErr)
            If bSaved Then
                ' Empty output with send_empty_report off returns False even though generation
                ' succeeded, so the caller logs it as an error.
                If bReport Is Nothing OrElse bReport.Length = 0 Then
                    If Not sr.send_empty_report Then
                        bSaved = False
                        Return bSaved
                    End If
                End If
                ' MULTI output is not written to a file here.
                If bReport IsNot Nothing AndAlso sr.report_alert_type <> modXPressReportsEnums.REPORTALERTTYPE.MULTI Then Ralvaria.Utilities.modByteFunctions.ByteArrayToFile(sFile, bReport)
                If sr.report_alert_type = modXPressReportsEnums.REPORTALERTTYPE.EMAIL Then
                    ' The email result replaces bSaved, so a report that generated but failed to
                    ' send counts as a failure.
                    bSaved = c_xpr.SendEmailReport(sr.report_alert_data, sr.name, "", sFile, True, sErr)
                ElseIf sr.report_alert_type = modXPressReportsEnums.REPORTALERTTYPE.FTP Then

                End If
            End If
        End If
        Return bSaved
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call releases the timer; later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If cReportTimer IsNot Nothing Then
                    cReportTimer.ClearJobs()
                    cReportTimer.Dispose()
                    cReportTimer = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
