''' <summary>
''' The connection settings dialog: the remote service or the two local databases and the two
''' default SQL scripts. The error it is made with is shown at its top.
''' </summary>
Public Class frmSettings
    Inherits Form

    Private chkRemote As New CheckBox With {.Text = "Connect to the XPressReports service (remote)", .AutoSize = True}
    Private txtHost As New TextBox, txtPort As New TextBox, txtAuthPort As New TextBox
    Private txtUser As New TextBox, txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Private chkValidateCert As New CheckBox With {.Text = "Validate service certificate", .AutoSize = True}
    Private txtCertName As New TextBox
    Private txtConn As New TextBox, cboConnType As New ComboBox
    Private txtAppConn As New TextBox, cboAppConnType As New ComboBox
    Private txtReportsSQL As New TextBox, txtReportsFileSQL As New TextBox
    Private lblError As New Label With {.ForeColor = Color.Red, .AutoSize = False, .Height = 40}

    ''' <summary>
    ''' The constructor only builds the layout and shows sErr. Values are loaded and returned by
    ''' ShowXPressReportsSettings, so callers create the form and then call that.
    ''' </summary>
    Public Sub New(ByVal sErr As String)
        Text = "XPressReports Settings"
        Width = 620 : Height = 600
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        Dim tbl As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .Padding = New Padding(8)}
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190))
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        lblError.Text = sErr
        lblError.Dock = DockStyle.Top
        For Each t As String In {"Sqlite", "MYSQL", "MSSQL"}
            cboConnType.Items.Add(t) : cboAppConnType.Items.Add(t)
        Next
        ' Each AddRow call fills both cells of a two-column row, so the order of these calls is
        ' the order on screen. Labels sit in the 190-point column and controls take the rest of
        ' the width.
        AddRow(tbl, "", chkRemote)
        AddRow(tbl, "Service host", txtHost)
        AddRow(tbl, "Service port", txtPort)
        AddRow(tbl, "Authentication port", txtAuthPort)
        AddRow(tbl, "Username", txtUser)
        AddRow(tbl, "Password", txtPassword)
        AddRow(tbl, "", chkValidateCert)
        AddRow(tbl, "Certificate identity", txtCertName)
        AddRow(tbl, "Reports DB connection", txtConn)
        AddRow(tbl, "Reports DB type", cboConnType)
        AddRow(tbl, "App DB connection", txtAppConn)
        AddRow(tbl, "App DB type", cboAppConnType)
        AddRow(tbl, "Reports SQL script", txtReportsSQL)
        AddRow(tbl, "Report files SQL script", txtReportsFileSQL)
        ' Right-to-left flow puts Cancel, added first, at the far right and OK to its left.
        Dim pnl As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Bottom, .Height = 40}
        ' With DialogResult set on the buttons, ShowDialog closes and returns that value without
        ' click handlers. AcceptButton and CancelButton also map Enter and Esc to them.
        Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        pnl.Controls.Add(btnCancel) : pnl.Controls.Add(btnOK)
        AcceptButton = btnOK : CancelButton = btnCancel
        ' pnl, added last, docks at the bottom first. lblError, added after tbl, docks above it at
        ' the top.
        Controls.Add(tbl) : Controls.Add(lblError) : Controls.Add(pnl)
    End Sub

    Private Sub AddRow(ByVal tbl As TableLayoutPanel, ByVal sLabel As String, ByVal ctl As Control)
        ' The left-anchored label stays vertically centred in its cell, while the docked control
        ' stretches across its column.
        tbl.Controls.Add(New Label With {.Text = sLabel, .AutoSize = True, .Anchor = AnchorStyles.Left})
        ctl.Dock = DockStyle.Fill
        tbl.Controls.Add(ctl)
    End Sub

    ''' <summary>
    ''' Shows the values, and on OK hands the edited ones back. Empty script paths become the
    ''' default scripts beside the executable.
    ''' </summary>
    Public Function ShowXPressReportsSettings(ByRef bRemoteConnection As Boolean, ByRef sRemoteHostname As String, ByRef iServicePort As Integer,
                                              ByRef iAuthPort As Integer, ByRef sRemoteUsername As String, ByRef sRemotePassword As String,
                                              ByRef bValidateRemoteCert As String, ByRef sRemoteCertName As String,
                                              ByRef sDBConnString As String, ByRef sDBConnType As String, ByRef sAppConnString As String,
                                              ByRef sAppConnType As String, ByRef sReportsSQL As String, ByRef sReportsFileSQL As String,
                                              ByRef sErr As String) As DialogResult
        ' Every argument is ByRef but is written back only on OK. On Cancel the caller keeps its
        ' own values, including empty script paths that were filled in for display.
        chkRemote.Checked = bRemoteConnection
        txtHost.Text = sRemoteHostname : txtPort.Text = CStr(iServicePort) : txtAuthPort.Text = CStr(iAuthPort)
        txtUser.Text = sRemoteUsername : txtPassword.Text = sRemotePassword
        chkValidateCert.Checked = (bValidateRemoteCert = "True") : txtCertName.Text = sRemoteCertName
        txtConn.Text = sDBConnString : cboConnType.Text = sDBConnType
        txtAppConn.Text = sAppConnString : cboAppConnType.Text = sAppConnType
        txtReportsSQL.Text = sReportsSQL : txtReportsFileSQL.Text = sReportsFileSQL
        ' The file name is appended with no separator, so the path is correct only if
        ' GetApplicationExecutablePath ends in one.
        If String.IsNullOrEmpty(txtReportsSQL.Text) Then txtReportsSQL.Text = GetApplicationExecutablePath() & "DefaultXPressReports.sql"
        If String.IsNullOrEmpty(txtReportsFileSQL.Text) Then txtReportsFileSQL.Text = GetApplicationExecutablePath() & "DefaultXPressReportsReportFiles.sql"

        Dim result As DialogResult = ShowDialog()
        If result = DialogResult.OK Then
            bRemoteConnection = chkRemote.Checked
            ' Val reads the leading number: "8080abc" gives 8080, while "" or "abc" gives 0. The
            ' Double is then narrowed to Integer with banker's rounding, so "8080.5" gives 8080. A
            ' number too large for Integer throws.
            sRemoteHostname = txtHost.Text : iServicePort = Val(txtPort.Text) : iAuthPort = Val(txtAuthPort.Text)
            sRemoteUsername = txtUser.Text : sRemotePassword = txtPassword.Text
            bValidateRemoteCert = chkValidateCert.Checked.ToString : sRemoteCertName = txtCertName.Text
            sDBConnString = txtConn.Text : sDBConnType = cboConnType.Text
            sAppConnString = txtAppConn.Text : sAppConnType = cboAppConnType.Text
            sReportsSQL = txtReportsSQL.Text : sReportsFileSQL = txtReportsFileSQL.Text
        End If
        Return result
    End Function
End Class
