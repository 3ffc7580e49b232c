''' <summary>
''' Adds a report (iID -1) or edits the report with iID: its name, description, query and output.
''' </summary>
Public Class frmReportsAddEdit
    Inherits Form

    ''' <summary>
    ''' Starts as a new XPRReport and is replaced only when the constructor finds a live row with
    ''' the given id. An iID with no such row, such as -1, therefore saves a fresh report.
    ''' </summary>
    Private m_report As New XPRReport
    Private txtName As New TextBox With {.Dock = DockStyle.Top}
    Private txtDescription As New TextBox With {.Dock = DockStyle.Top}
    Private cboOutput As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private txtSQL As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}

    Public Sub New(ByVal iID As Integer)
        Text = "Report"
        Width = 600 : Height = 420
        ' Reads every report that is not deleted and picks the match in code. A deleted or unknown
        ' id, or a Nothing table, leaves the blank report in place.
        Dim dt As DataTable = g_xpr.GetDataTableBySQL("SELECT * FROM xpr_reports WHERE deleted_at IS NULL")
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                If CInt(dr("id")) = iID Then m_report = New XPRReport(dr)
            Next
        End If
        cboOutput.Items.AddRange([Enum].GetNames(GetType(OUTPUTMODES)))
        txtName.Text = m_report.name : txtDescription.Text = m_report.description
        cboOutput.SelectedIndex = m_report.report_file_type : txtSQL.Text = m_report.report_sql
        Dim btnSave As New Button With {.Text = "Save", .Dock = DockStyle.Bottom}
        AddHandler btnSave.Click, AddressOf SaveClicked
        ' Controls go in reverse of screen order, because WinForms docks the last-added control
        ' nearest its edge. Name therefore lands at the top, and the Fill query box, added first,
        ' takes whatever space is left.
        Controls.Add(txtSQL)
        Controls.Add(New Label With {.Text = "Query (@start_date, @end_date)", .Dock = DockStyle.Top})
        Controls.Add(cboOutput) : Controls.Add(New Label With {.Text = "Output", .Dock = DockStyle.Top})
        Controls.Add(txtDescription) : Controls.Add(New Label With {.Text = "Description", .Dock = DockStyle.Top})
        Controls.Add(txtName) : Controls.Add(New Label With {.Text = "Name", .Dock = DockStyle.Top})
        Controls.Add(btnSave)
    End Sub

    Private Sub SaveClicked(sender As Object, e As EventArgs)
        m_report.name = txtName.Text : m_report.description = txtDescription.Text
        m_report.report_file_type = CType(cboOutput.SelectedIndex, OUTPUTMODES) : m_report.report_sql = txtSQL.Text
        Dim sErr As String = ""
        If g_xpr.SaveReport(m_report, sErr) Then
            ' The wizard's list is reloaded only when that form exists, so it shows the saved
            ' report.
            If g_frmReportWiz IsNot Nothing Then g_frmReportWiz.LoadReports()
            Close()
        Else
            MsgBox("Error saving the report: " & sErr)
        End If
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        g_frmCustomReports = Nothing
    End Sub
End Class
