' Signs the guard in and, on success, opens the application. A click on Log In runs LoginAsync.
' LoginAsync authenticates against the configured host and port, records the login in
' LoggedInUser, then builds the shared g_cXPEAPIService and hooks its status, settings and UDF
' events. An empty result string means success; any other text is shown in lblMessage. After a
' logout the same window comes back through ShowAfterLogout.
Imports XPressEntry
Imports XPressEntryAPIServiceInterface
Imports XPressEntryClient

Namespace Global.XPressEntryForms
    ''' <summary>
    ''' The client's first window: signs the guard in through the service's /auth host, makes the service
    ''' client (g_cXPEAPIService) and opens the application. Hidden while the application is open.
    ''' </summary>
    Public Class frmLogin
        Inherits Form

        Public ReadOnly txtUsername As New TextBox With {.Dock = DockStyle.Top, .TabIndex = 0}
        Public ReadOnly txtPassword As New TextBox With {.Dock = DockStyle.Top, .UseSystemPasswordChar = True, .TabIndex = 1}
        Public ReadOnly btnLogin As New Button With {.Text = "Log In", .Dock = DockStyle.Top, .TabIndex = 2}
        Public ReadOnly lblMessage As New Label With {.Dock = DockStyle.Fill, .ForeColor = Color.DarkRed}

        Public Sub New()
            Text = "XPressEntry Client - Login"
            Size = New Size(320, 220)
            ' Docked controls are laid out from the end of the collection backwards. The last one
            ' added, the User name label, sits at the very top, and lblMessage, added first, fills
            ' whatever is left below the button.
            Controls.AddRange({lblMessage, btnLogin, txtPassword, New Label With {.Text = "Password", .Dock = DockStyle.Top},
                               txtUsername, New Label With {.Text = "User name", .Dock = DockStyle.Top}})
            AcceptButton = btnLogin
            AddHandler btnLogin.Click, AddressOf btnLogin_Click
        End Sub

        Public Function GetLocalizedResource(sInput As String) As String
            Return sInput
        End Function

        Private Async Sub btnLogin_Click(sender As Object, e As EventArgs)
            ' The button stays disabled while the login is awaited, so a second click cannot start
            ' a parallel login. The code after Await runs back on the UI thread, so it can touch
            ' the controls.
            btnLogin.Enabled = False
            lblMessage.Text = Await LoginAsync(txtUsername.Text, txtPassword.Text)
            btnLogin.Enabled = True
            ' LoginAsync's empty string is the success signal.
            If lblMessage.Text = "" Then
                ShowApplication()
                If g_frmMDIHost IsNot Nothing AndAlso g_frmMDIHost.Visible Then Hide()
            End If
        End Sub

        ''' <summary>Logs in; returns "" on success, else why the login was refused.</summary>
        Public Shared Async Function LoginAsync(sUsername As String, sPassword As String) As Task(Of String)
            Dim res = Await Ralvaria.Authentication.cInternalJWTAuth.LoginStandardAsync(XPressEntryClient.My.Settings.ServiceHostName, sUsername, sPassword, XPressEntryClient.My.Settings.AuthenticationPort)
            ' If returns the first non-Nothing value, so a Nothing result or a Nothing
            ' ErrorMessage falls back to "Login failed".
            If res Is Nothing OrElse Not res.Success Then Return If(res?.ErrorMessage, "Login failed")
            LoggedInUser.SetLoggedIn(res.Login)
            ' The login is recorded first so that CanLogin can judge it. It is cleared on refusal
            ' so the refused user does not stay signed in.
            If Not LoggedInUser.CanLogin Then
                LoggedInUser.ClearLogin()
                Return "This login is revoked, denied or its password has expired"
            End If
            ' The service client is only built once the login has passed both checks.
            g_cXPEAPIService = New cXPressEntryAPIServiceInterface(XPressEntryClient.My.Settings.ServiceHostName, res, "XPressEntry Client " & Environment.MachineName,
                                                                   XPressEntryClient.My.Settings.ServiceValidateCert, XPressEntryClient.My.Settings.ServiceCertificateIdentity, True, XPressEntryClient.My.Settings.AuthenticationPort)
            AddHandler g_cXPEAPIService.OnServiceStatusChanged, AddressOf UpdateServiceStatus
            AddHandler g_cXPEAPIService.OnSettingsSaved, AddressOf UpdateSettingsFromEvent
            AddHandler g_cXPEAPIService.OnUDFsUpdated, AddressOf UpdateUDFsFromEvent
            Return ""
        End Function

        Public Sub ShowAfterLogout()
            ' Only the password is cleared; the user name stays for the next sign-in.
            txtPassword.Text = ""
            Show()
            BringToFront()
        End Sub
    End Class
End Namespace
