' Edits the service host name and authentication port kept in the application settings, which
' LoginAsync reads. Save stores both values and hides the window. A user close also only hides it,
' so one instance is reused.
Namespace Global.XPressEntryForms
    ''' <summary>Where the client finds the XPressEntry service: its host name and authentication port.</summary>
    Public Class frmServiceSetup
        Inherits Form

        Private ReadOnly txtHost As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly txtAuthPort As New TextBox With {.Dock = DockStyle.Top}

        Public Sub New()
            Text = "Service Setup"
            Dim btnSave As New Button With {.Text = "Save", .Dock = DockStyle.Top}
            AddHandler btnSave.Click, AddressOf Save
            Controls.AddRange({btnSave, txtAuthPort, New Label With {.Text = "Authentication port", .Dock = DockStyle.Top},
                               txtHost, New Label With {.Text = "Service host", .Dock = DockStyle.Top}})
            txtHost.Text = XPressEntryClient.My.Settings.ServiceHostName
            txtAuthPort.Text = CStr(XPressEntryClient.My.Settings.AuthenticationPort)
        End Sub

        Private Sub Save(sender As Object, e As EventArgs)
            XPressEntryClient.My.Settings.ServiceHostName = txtHost.Text.Trim
            ' Val reads leading digits and ignores the rest: "8080x" becomes 8080, and text with
            ' no leading number becomes 0.
            XPressEntryClient.My.Settings.AuthenticationPort = CInt(Val(txtAuthPort.Text))
            ' Saving raises MySettings_SettingsSaving, which reassigns every setting before it is
            ' written.
            XPressEntryClient.My.Settings.Save()
            Hide()
        End Sub

        ''' <summary>Kept for the next time (modGuard holds it in g_frmServiceSetup): closing hides it.</summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Only a close by the user is turned into a hide. Closes for other reasons, such as
            ' application exit, still go through.
            If e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Hide()
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class
End Namespace
