' Defines the serializable records for reports, holidays and scheduled reports, each filled from a
' database row with defaults standing in for nulls. A ScheduledReport carries its XPRReport and,
' when apply_holidays is set, its holiday list; the loader attaches the reports database so
' UpdateStatus can write the last run back to the row. BuildReportValues turns the stored date
' range into concrete start and end dates counted from today.
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities

''' <summary>A report of xpr_reports, with the title of its report file.</summary>
<DataContract>
Public Class XPRReport
    ''' <summary>
    ''' -1 marks a report not yet in the database; SaveReport inserts it instead of updating.
    ''' </summary>
    <DataMember> Public id As Integer = -1
    <DataMember> Public name As String = ""
    <DataMember> Public description As String = ""
    <DataMember> Public title As String = ""
    <DataMember> Public section_id As Integer = -1
    <DataMember> Public report_file_id As Integer = -1
    <DataMember> Public report_sql As String = ""
    ''' <summary>
    ''' Stored in the database as an integer and cast back in the row constructor.
    ''' </summary>
    <DataMember> Public report_file_type As OUTPUTMODES = OUTPUTMODES.PDF

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Null columns fall back to the defaults passed to NullToInteger and NullToString.
    ''' </summary>
    Public Sub New(ByVal dr As DataRow)
        id = NullToInteger(dr("id"), -1)
        name = NullToString(dr("name"), "")
        description = NullToString(dr("description"), "")
        ' The title column only exists when the query joined xpr_report_files, so plain
        ' xpr_reports rows skip it.
        If dr.Table.Columns.Contains("title") Then title = NullToString(dr("title"), "")
        ' A report with no file title, or a null one from the left join, uses its name as the
        ' title.
        If title = "" Then title = name
        section_id = NullToInteger(dr("section_id"), -1)
        report_file_id = NullToInteger(dr("report_file_id"), -1)
        report_sql = NullToString(dr("report_sql"), "")
        ' A null type becomes 0 cast to OUTPUTMODES.
        report_file_type = CType(NullToInteger(dr("report_file_type"), 0), OUTPUTMODES)
    End Sub

    ''' <summary>
    ''' Any mode other than CSV or EXCEL, including a value outside the enum, gets ".pdf", matching
    ''' the PDF branch of GenerateReport.
    ''' </summary>
    Public Shared Function FileExtension(ByVal mode As OUTPUTMODES) As String
        Select Case mode
            Case OUTPUTMODES.CSV : Return ".csv"
            Case OUTPUTMODES.EXCEL : Return ".xlsx"
            Case Else : Return ".pdf"
        End Select
    End Function
End Class

''' <summary>
''' A named holiday with start and end dates, read from xpr_holidays.
''' </summary>
<DataContract>
Public Class XPRHoliday
    <DataMember> Public name As String = ""
    <DataMember> Public start_date As Date
    <DataMember> Public end_date As Date
End Class

''' <summary>
''' A row of xpr_scheduled_reports with its report and, when apply_holidays is set, the holidays
''' during which it does not run.
''' </summary>
<DataContract>
Public Class ScheduledReport
    <DataMember> Public id As Integer = -1
    <DataMember> Public name As String = ""
    <DataMember> Public report_id As Integer = -1
    <DataMember> Public report As XPRReport = Nothing
    <DataMember> Public interval As String = ""
    <DataMember> Public date_range As DATE_RANGES = DATE_RANGES.TODAY
    <DataMember> Public report_alert_type As REPORTALERTTYPE = REPORTALERTTYPE.EMAIL
    <DataMember> Public report_alert_data As String = ""
    <DataMember> Public report_alert_filename As String = ""
    <DataMember> Public send_empty_report As Boolean = False
    <DataMember> Public apply_holidays As Boolean = False
    ''' <summary>
    ''' Filled by LoadScheduledReport only when apply_holidays is set; otherwise it stays empty.
    ''' </summary>
    <DataMember> Public liHolidays As New List(Of XPRHoliday)
    <DataMember> Public exclude_timeframe_enabled As Boolean = False
    ''' <summary>
    ''' Both dates keep Date's default when their columns are null.
    ''' </summary>
    <DataMember> Public exclude_timeframe_start_date As Date
    <DataMember> Public exclude_timeframe_end_date As Date

    ''' <summary>The reports database it was loaded from; UpdateStatus writes there.</summary>
    Friend m_db As cDb = Nothing

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The report, holidays and database are not read here; LoadScheduledReport adds them
    ''' afterwards.
    ''' </summary>
    Public Sub New(ByVal dr As DataRow)
        id = NullToInteger(dr("id"), -1)
        name = NullToString(dr("name"), "")
        report_id = NullToInteger(dr("report_id"), -1)
        interval = NullToString(dr("interval"), "")
        date_range = CType(NullToInteger(dr("date_range"), 0), DATE_RANGES)
        report_alert_type = CType(NullToInteger(dr("report_alert_type"), 0), REPORTALERTTYPE)
        report_alert_data = NullToString(dr("report_alert_data"), "")
        report_alert_filename = NullToString(dr("report_alert_filename"), "")
        ' Flags are stored as integers, and any nonzero value counts as True.
        send_empty_report = NullToInteger(dr("send_empty_report"), 0) <> 0
        apply_holidays = NullToInteger(dr("apply_holidays"), 0) <> 0
        exclude_timeframe_enabled = NullToInteger(dr("exclude_timeframe_enabled"), 0) <> 0
        If Not IsDBNull(dr("exclude_timeframe_start_date")) Then exclude_timeframe_start_date = CDate(dr("exclude_timeframe_start_date"))
        If Not IsDBNull(dr("exclude_timeframe_end_date")) Then exclude_timeframe_end_date = CDate(dr("exclude_timeframe_end_date"))
    End Sub

    ''' <summary>The report values for the scheduled date range counted from today.</summary>
    Public Function BuildReportValues() As XPRReportValues
        ' A new XPRReportValues starts at today to tomorrow, so a CUSTOM range, whose dates
        ' SetDateRange leaves as they are, runs for today only.
        Dim rv As New XPRReportValues
        rv.SetDateRange(date_range)
        Return rv
    End Function

    ''' <summary>Records the time and result of the last run on the row.</summary>
    Public Sub UpdateStatus(ByVal bSuccess As Boolean, ByVal sMessage As String, ByRef sErr As String)
        ' Without a database nothing is written and sErr is left unchanged. m_db has no
        ' DataMember, so a copy received through the service arrives without one.
        If m_db Is Nothing Then Exit Sub
        Dim plist As New List(Of DbParameter)
        ' Local time of the machine running the update.
        plist.Add(m_db.NewDbParameter("@last_run_at", DbType.DateTime, Now))
        ' Success is stored as 1 and failure as 0.
        plist.Add(m_db.NewDbParameter("@last_status", DbType.Int32, If(bSuccess, 1, 0)))
        plist.Add(m_db.NewDbParameter("@last_message", DbType.String, sMessage))
        plist.Add(m_db.NewDbParameter("@id", DbType.Int32, id))
        ' A failed update is reported only through sErr; nothing is thrown.
        m_db.ExecuteNonQuery("UPDATE xpr_scheduled_reports SET last_run_at = @last_run_at, last_status = @last_status, last_message = @last_message WHERE id = @id", plist, sErr)
    End Sub
End Class
