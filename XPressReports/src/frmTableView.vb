''' <summary>
''' A window that lists one reports table in a read-only grid; the filters, report files and
''' sections forms are this with their own query.
''' </summary>
Public Class frmTableView
    Inherits Form

    ''' <summary>
    ''' Protected so the derived windows can reach the grid. It shows rows but offers no editing and
    ''' no new-row line.
    ''' </summary>
    Protected grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
    Private m_sSQL As String

    Public Sub New(ByVal sTitle As String, ByVal sSQL As String)
        Text = sTitle
        Width = 600 : Height = 400
        ' The query is only stored here. It runs once in OnLoad, so building the form touches no
        ' database and the grid never refreshes by itself.
        m_sSQL = sSQL
        Controls.Add(grid)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' A Nothing table from GetDataTableBySQL simply leaves the grid empty.
        grid.DataSource = g_xpr.GetDataTableBySQL(m_sSQL)
    End Sub
End Class

''' <summary>
''' Each derived window only fixes a title and query and clears its own global field when it closes.
''' </summary>
Public Class frmFilters
    Inherits frmTableView
    Public Sub New()
        MyBase.New("Report Filters", "SELECT * FROM xpr_filters ORDER BY name")
    End Sub
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        g_frmFilters = Nothing
    End Sub
End Class

Public Class frmReportFiles
    Inherits frmTableView
    Public Sub New()
        MyBase.New("Report Files", "SELECT * FROM xpr_report_files ORDER BY name")
    End Sub
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        g_frmReportFiles = Nothing
    End Sub
End Class

Public Class frmReportSections
    Inherits frmTableView
    Public Sub New()
        MyBase.New("Report Sections", "SELECT * FROM xpr_report_sections ORDER BY name")
    End Sub
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        g_frmReportSections = Nothing
    End Sub
End Class

''' <summary>
''' Lists the scheduled reports; LoadNewScheduledReport shows the one it is given.
''' </summary>
Public Class frmScheduledReports
    Inherits frmTableView

    Private lblReport As New Label With {.Dock = DockStyle.Top, .Height = 60}

    Public Sub New()
        ' Names the columns explicitly, so the grid shows only these, in this order.
        MyBase.New("Scheduled Reports", "SELECT id, name, report_id, interval, report_alert_type, report_alert_data, last_run_at, last_status, last_message FROM xpr_scheduled_reports WHERE deleted_at IS NULL ORDER BY name")
        ' Added after the grid, the label docks at the top first, and the Fill grid takes the
        ' space below it.
        Controls.Add(lblReport)
    End Sub

    Public Sub LoadNewScheduledReport(ByVal sr As ScheduledReport)
        ' Nothing clears the label, so the window can be told there is no current schedule.
        If sr Is Nothing Then
            lblReport.Text = ""
        Else
            ' report_alert_type.ToString gives the enum name, such as FTP, rather than its number.
            lblReport.Text = sr.name & " (" & sr.id & "): report " & sr.report_id & ", interval " & sr.interval & ", " & sr.report_alert_type.ToString & " " & sr.report_alert_data
        End If
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        g_frmScheduleReports = Nothing
    End Sub
End Class
