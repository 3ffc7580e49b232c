' Hosts the docked pages and the chrome around them: a user menu whose Log Out saves the layout
' and then logs out, a Switch View menu, a status label and a bottom error bar. OpenErrorMsg fills
' and shows the bar and CloseErrorMsg hides it. The bar's X button goes through
' modGuard.CloseErrorMsg instead of calling the form directly.
Imports Ralvaria.Utilities.Logging
Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntryClient

Namespace Global.XPressEntryForms
    ''' <summary>The client's main window: the pages docked in DockPanel1, the Switch View menu, the service status and an error bar.</summary>
    Public Class frmMDIHost
        Inherits Form

        Public ReadOnly DockPanel1 As New DockPanel With {.Dock = DockStyle.Fill, .Theme = New PlainDockTheme()}
        Public ReadOnly MenuStrip1 As New MenuStrip()
        Public ReadOnly SwitchViewToolStripMenuItem As New ToolStripMenuItem("Switch View")
        Public ReadOnly UserToolStripMenuItem As New ToolStripMenuItem()
        Public ReadOnly StatusStrip1 As New StatusStrip()
        Public ReadOnly lblServiceStatus As New ToolStripStatusLabel()
        Public ReadOnly rtbErrorMessage As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
        Private ReadOnly pnlError As New Panel With {.Dock = DockStyle.Bottom, .Height = 60, .Visible = False}

        Public Sub New()
            Text = "XPressEntry Client"
            Size = New Size(1000, 700)
            Dim btnCloseError As New Button With {.Text = "X", .Dock = DockStyle.Right, .Width = 30}
            AddHandler btnCloseError.Click, Sub() modGuard.CloseErrorMsg()
            pnlError.Controls.AddRange({rtbErrorMessage, btnCloseError})
            UserToolStripMenuItem.DropDownItems.Add("Log Out", Nothing, Sub()
                                                                           ' The layout is saved here, before LogOut runs.
                                                                           SavePanelLocationsToMySettings()
                                                                           LogOut()
                                                                       End Sub)
            MenuStrip1.Items.AddRange({UserToolStripMenuItem, SwitchViewToolStripMenuItem})
            StatusStrip1.Items.Add(lblServiceStatus)
            ' Docking runs from the last control added back to the first. The menu takes the top,
            ' the status strip the bottom, and the error panel sits just above the status strip.
            ' DockPanel1, added first, fills the rest.
            Controls.AddRange({DockPanel1, pnlError, StatusStrip1, MenuStrip1})
            MainMenuStrip = MenuStrip1
            SetLoggedInInfo(UserToolStripMenuItem)
        End Sub

        Public Sub OpenErrorMsg(sMsg As String, lt As LOG_TYPE)
            rtbErrorMessage.Text = sMsg
            ' Relies on the enum's order: ERR and any level above it show in dark red, lower
            ' levels in the normal text colour.
            rtbErrorMessage.ForeColor = If(lt >= LOG_TYPE.ERR, Color.DarkRed, SystemColors.WindowText)
            pnlError.Visible = True
        End Sub

        Public Sub CloseErrorMsg()
            pnlError.Visible = False
        End Sub

        ''' <summary>The layout is saved when the window closes (modGuard skips it while logging out).</summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Saved before the base raises FormClosing, so the layout is written even if a handler
            ' then cancels the close.
            SavePanelLocationsToMySettings()
            MyBase.OnFormClosing(e)
        End Sub
    End Class
End Namespace
