' A report wizard built in code: a list of reports read through g_xpr, a date-range selector that
' drives the date pickers, and an output selector. Generate builds an XPRReport from the cached
' row, calls GenerateReport in Save mode and writes the bytes wherever the user picks in a
' SaveFileDialog. The other buttons open the report, schedule, filter, file and section forms.
' Setting sFilteredReportIDs reloads the list only once the form has a handle; before that, OnLoad
' does the first load.
Imports Ralvaria.Forms

''' <summary>
''' Picks a report, its date range and output, and generates it into a file. With
''' sFilteredReportIDs (a comma list of ids) only those reports are listed.
''' </summary>
Public Class frmReportWizard
    Inherits Form

    Private m_sFilteredReportIDs As String = ""
    ''' <summary>
    ''' Kept from LoadReports so GenerateClicked builds its report from a row without another query.
    ''' </summary>
    Private m_dtReports As DataTable = Nothing
    Private lstReports As New ListBox With {.Dock = DockStyle.Fill}
    Private cboDateRange As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Private dtpStart As New DateTimePicker With {.Width = 200, .Format = DateTimePickerFormat.Short}, dtpEnd As New DateTimePicker With {.Width = 200, .Format = DateTimePickerFormat.Short}
    Private cboOutput As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Private lblStatus As New Label With {.AutoSize = True}

    Public Property sFilteredReportIDs As String
        Get
            Return m_sFilteredReportIDs
        End Get
        Set(value As String)
            m_sFilteredReportIDs = value
            ' Before the handle exists the value is only stored, and OnLoad loads with it.
            If IsHandleCreated Then LoadReports()
        End Set
    End Property

    Public Sub New()
        Text = "XPressReports - Report Wizard"
        Width = 760 : Height = 480
        StartPosition = FormStartPosition.CenterScreen
        Dim pnlRight As New FlowLayoutPanel With {.Dock = DockStyle.Right, .Width = 260, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(6)}
        pnlRight.Controls.Add(New Label With {.Text = "Date range", .AutoSize = True})
        pnlRight.Controls.Add(cboDateRange)
        pnlRight.Controls.Add(New Label With {.Text = "From", .AutoSize = True})
        pnlRight.Controls.Add(dtpStart)
        pnlRight.Controls.Add(New Label With {.Text = "To", .AutoSize = True})
        pnlRight.Controls.Add(dtpEnd)
        pnlRight.Controls.Add(New Label With {.Text = "Output", .AutoSize = True})
        pnlRight.Controls.Add(cboOutput)
        ' One entry per OUTPUTMODES value, each carrying the value as its ID; the first is
        ' preselected.
        For Each m As OUTPUTMODES In [Enum].GetValues(GetType(OUTPUTMODES))
            cboOutput.Items.Add(New ItemWithID(m.ToString, m))
        Next
        cboOutput.SelectedIndex = 0
        AddButton(pnlRight, "Generate Report...", AddressOf GenerateClicked)
        ' Does nothing when no report is selected.
        AddButton(pnlRight, "Edit Report", Sub() If SelectedReportID() <> -1 Then ShowFormCustomReports(SelectedReportID()))
        AddButton(pnlRight, "New Report", Sub() ShowFormCustomReports(-1))
        AddButton(pnlRight, "Scheduled Reports", Sub() ShowFormScheduleReports(Nothing))
        Dim pnlBottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36}
        AddButton(pnlBottom, "Filters", Sub() ShowFormReportFilters())
        AddButton(pnlBottom, "Report Files", Sub() ShowFormReportFiles())
        AddButton(pnlBottom, "Sections", Sub() ShowFormReportSections())
        pnlBottom.Controls.Add(lblStatus)
        Controls.Add(lstReports) : Controls.Add(pnlRight) : Controls.Add(pnlBottom)
        ' The change handler is attached after filling, and DateRangeChanged is then called once
        ' by hand to set the pickers for TODAY.
        FillDateSelector(cboDateRange, DATE_RANGES.TODAY)
        AddHandler cboDateRange.SelectedIndexChanged, AddressOf DateRangeChanged
        DateRangeChanged(Nothing, Nothing)
    End Sub

    Private Sub AddButton(ByVal pnl As Control, ByVal sText As String, ByVal handler As EventHandler)
        Dim btn As New Button With {.Text = sText, .AutoSize = True}
        AddHandler btn.Click, handler
        pnl.Controls.Add(btn)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        LoadReports()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' Clears the global only if it still points at this window.
        If g_frmReportWiz Is Me Then g_frmReportWiz = Nothing
    End Sub

    ''' <summary>Lists the reports, only those whose id is in sFilteredReportIDs when it is set.</summary>
    Public Sub LoadReports()
        lstReports.Items.Clear()
        Dim liIDs As New List(Of String)
        ' Blank entries are skipped and the rest trimmed, so "3, 7,,12" gives 3, 7 and 12.
        For Each s As String In m_sFilteredReportIDs.Split(","c)
            If s.Trim <> "" Then liIDs.Add(s.Trim)
        Next
        m_dtReports = g_xpr.GetDataTableBySQL("SELECT r.*, f.title FROM xpr_reports r LEFT JOIN xpr_report_files f ON f.id = r.report_file_id WHERE r.deleted_at IS NULL ORDER BY r.name")
        ' A failed query leaves the list empty and the status label unchanged.
        If m_dtReports Is Nothing Then Exit Sub
        For Each dr As DataRow In m_dtReports.Rows
            ' Ids are compared as text; an empty filter lists every report.
            If liIDs.Count = 0 OrElse liIDs.Contains(CStr(dr("id"))) Then lstReports.Items.Add(New ItemWithID(CStr(dr("name")), CInt(dr("id"))))
        Next
        If lstReports.Items.Count > 0 Then lstReports.SelectedIndex = 0
        lblStatus.Text = lstReports.Items.Count & " reports"
    End Sub

    Private Function SelectedReportID() As Integer
        If lstReports.SelectedItem Is Nothing Then Return -1
        Return CType(lstReports.SelectedItem, ItemWithID).ID
    End Function

    Private Function BuildReportValues() As XPRReportValues
        ' The pickers seed the dates, with the end picker inclusive, hence the extra day.
        ' SetDateRange then replaces both dates unless the range is CUSTOM.
        Dim rv As New XPRReportValues With {.start_date = dtpStart.Value.Date, .end_date = dtpEnd.Value.Date.AddDays(1)}
        rv.SetDateRange(CType(CType(cboDateRange.SelectedItem, ItemWithID).ID, DATE_RANGES))
        Return rv
    End Function

    Private Sub DateRangeChanged(sender As Object, e As EventArgs)
        Dim rv As XPRReportValues = BuildReportValues()
        ' The exclusive end is shown minus a day, so TODAY shows the same date in both pickers.
        dtpStart.Value = rv.start_date : dtpEnd.Value = rv.end_date.AddDays(-1)
        ' Only CUSTOM lets the user edit the dates.
        dtpStart.Enabled = (rv.date_range = DATE_RANGES.CUSTOM) : dtpEnd.Enabled = dtpStart.Enabled
    End Sub

    Private Sub GenerateClicked(sender As Object, e As EventArgs)
        Dim iID As Integer = SelectedReportID()
        If iID = -1 Then Exit Sub
        Dim report As XPRReport = Nothing
        For Each dr As DataRow In m_dtReports.Rows
            If CInt(dr("id")) = iID Then report = New XPRReport(dr)
        Next
        ' The chosen output overrides the type stored with the report, for this run only.
        report.report_file_type = CType(CType(cboOutput.SelectedItem, ItemWithID).ID, OUTPUTMODES)
        Dim bReport As Byte() = Nothing, sErr As String = ""
        ' bSendEmpty is True so an empty result still yields a file, and the empty alert data
        ' means nothing is mailed.
        If Not g_xpr.GenerateReport(report, BuildReportValues(), GenerationModes.Save, bReport, "", True, sErr) Then
            MsgBox("Error generating the report: " & sErr)
            Exit Sub
        End If
        ' Suggests the report name with the extension of the chosen output.
        Using dlg As New SaveFileDialog With {.FileName = report.name & XPRReport.FileExtension(report.report_file_type)}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                IO.File.WriteAllBytes(dlg.FileName, bReport)
                lblStatus.Text = "Saved " & dlg.FileName
            End If
        End Using
    End Sub
End Class
