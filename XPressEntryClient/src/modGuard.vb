' Shared state and startup logic for the client's docking window. ShowApplication loads the
' settings, the UDF list and the client reader ID from the API service, in that order. It then
' builds the host window, its page menu and the saved layout. Page forms are created on demand by
' MakeSurePageGlobalsAreCreated and cached in lstForms, one per page, until they close or LogOut
' clears them. g_bLoggingOut ties the close prompt, layout saving and logout together: while it is
' True, closing asks nothing and layout saves are skipped. The module also holds small helpers for
' URL query values, SQL LIKE filters and recent-time filter ranges.
Imports XPressEntry
Imports XPressEntryForms
Imports XPressEntryAPIServiceInterface
Imports Ralvaria.Models.Interfaces
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports WeifenLuo.WinFormsUI.Docking


Public Module modGuard
    ''' <summary>
    ''' True while a logout or exit is in progress. CheckToCloseApplication and
    ''' SavePanelLocationsToMySettings do nothing while it is set, and ShowApplication resets it to
    ''' False.
    ''' </summary>
    Public g_bLoggingOut As Boolean = False
    Public g_bExitApp As Boolean = False
    ''' <summary>
    ''' Settings snapshot passed to every page form at construction. It is filled by
    ''' ReLoadSettingsVariables or replaced by UpdateSettingsFromEvent.
    ''' </summary>
    Private g_Settings As cSettingsVariables = Nothing
    Public g_UDFs As List(Of UDFData) = Nothing
    ''' <summary>
    ''' Stays -1 until ReloadClientReaderID succeeds. ShowApplication treats any value below 1 as a
    ''' failed load.
    ''' </summary>
    Private g_iClientReaderID As Integer = -1
    Private g_sClientReaderName As String = ""

    Public g_frmActivity As frmActivity = Nothing

    ''' <summary>
    ''' Returns an empty string when the login form does not exist, so callers never get Nothing
    ''' from here.
    ''' </summary>
    Public Function GetLocalizedResource(sInput As String) As String
        If g_frmLogin IsNot Nothing Then
            Return g_frmLogin.GetLocalizedResource(sInput)
        Else
            Return ""
        End If
    End Function

    ' for inserting in SQL db which does not support time zones. Use this instead of just literally .utcnow.
    ' use datetimeoffset for the db type then no need for this function.
    Public Function UtcNowForDBInsert() As DateTime
        ' Keeps the same tick count as UtcNow but drops the Utc kind, so the stored clock value is
        ' the UTC time without any kind-based conversion.
        Return New DateTime(DateTime.UtcNow.Ticks, DateTimeKind.Unspecified)
    End Function

    Public Function ParseURL(sURL As String, sSection As String) As String
        Dim sRes As String = ""
        Dim i As Integer = 0
        Dim i2 As Integer = 0

        i = InStr(sURL, "&" & sSection & "=", CompareMethod.Text)
        If i <= 0 Then
            i = InStr(sURL, "?" & sSection & "=", CompareMethod.Text)
            If i <= 0 Then i = InStr(sURL, "/" & sSection & "=", CompareMethod.Text)
        End If
        If i > 0 Then
            ' Moves past the leading delimiter, the name and "=", so i points at the first
            ' character of the value.
            i = i + (Len(sSection) + 2)
            i2 = InStr(i, sURL, "&", CompareMethod.Text)
            ' With no following "&" the value runs to the end of the string.
            If i2 <= 0 Then
                i2 = Len(sURL) + 1
            End If
            sRes = Mid(sURL, i, i2 - i)
        End If

        Return sRes
    End Function

    ''' <summary>
    ''' Builds an AND of OR groups: each space-separated word must match at least one field.
    ''' Example: fields {"name", "u.badge"} and "ann lee" give "([name] LIKE '%ann%' OR u.badge LIKE
    ''' '%ann%') AND ([name] LIKE '%lee%' OR u.badge LIKE '%lee%')". An empty search term returns
    ''' "".
    ''' </summary>
    Public Function CreateSqlWhereLike(sFields As List(Of String), sSearchTerm As String) As String
        Dim sRes As String = ""
        Dim sSearchTerms() As String
        Dim i As Integer
        Dim sOneTerm As String

        If sSearchTerm <> "" Then
            sSearchTerms = Split(sSearchTerm, " ")
            For i = 0 To sSearchTerms.Length - 1
                sOneTerm = sSearchTerms(i)
                sRes = sRes & "("
                For Each sField As String In sFields
                    ' A field containing a dot is taken as already qualified and written
                    ' unchanged. Other fields are wrapped in square brackets.
                    If InStr(sField, ".") > 0 Then
                        sRes = sRes & sField.Trim & " LIKE '%" & sOneTerm.Replace("'", "''") & "%' OR "
                    Else
                        sRes = sRes & "[" & sField.Trim & "] LIKE '%" & sOneTerm.Replace("'", "''") & "%' OR "
                    End If
                Next
                If sRes.Length = 1 Then
                    sRes = ""
                Else
                    ' Drops the trailing " OR " of this word's group, closes the group and adds
                    ' the joiner for the next word.
                    sRes = sRes.Substring(0, sRes.Length - " OR ".Length) & ") AND "
                End If
            Next
            ' Removes the " AND " left after the last group.
            sRes = sRes.Substring(0, sRes.Length - " AND ".Length)
        End If

        Return sRes
    End Function

    ''' <summary>
    ''' Pairs a display string and ID with the ReaderData it came from, so list items can carry the
    ''' full reader record.
    ''' </summary>
    Public Class ItemWithIDAndReaderDataRow
        Inherits Ralvaria.Forms.ItemWithID
        Public rdrData As ReaderData

        Public Sub New(sValue As String, iID As Integer, DR As ReaderData)
            MyBase.New(sValue, iID)
            rdrData = DR
        End Sub
    End Class

    Public Sub SetLoggedInInfo(ByRef ts As Windows.Forms.ToolStripMenuItem)
        Dim sMode As String = ""

        ' The checks run in increasing rank, so a later match overwrites an earlier one. A user
        ' who can both view and edit is shown as Editor Mode.
        If LoggedInUser.CanView Then sMode = " - Viewer Mode"
        If LoggedInUser.CanEdit Then sMode = " - Editor Mode"
        If LoggedInUser.IsAdmin Then
        End If
        ts.Text = "User:" & LoggedInUser.GetName & sMode
    End Sub

    ''' <summary>
    ''' Runs for the host's FormClosing. While a logout is already running the close goes ahead
    ''' without prompts. Otherwise the user picks exit, logout, or neither, and neither cancels the
    ''' close.
    ''' </summary>
    Public Sub CheckToCloseApplication(ByRef e As Windows.Forms.FormClosingEventArgs)
        If g_bLoggingOut = False Then
            If MsgBox("Exit XPressEntry Client?", vbYesNo) = vbYes Then
                ' Both flags are set before the login form closes, so the closing handlers reached
                ' by that close do not prompt again.
                g_bExitApp = True
                g_bLoggingOut = True
                g_frmLogin.Close()
            ElseIf MsgBox("Would you like to log out?", vbYesNo) = vbYes Then
                LogOut()
            Else
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The flag is set first so that closing the host below re-enters CheckToCloseApplication
    ''' without prompting, and so no layout gets saved mid-logout.
    ''' </summary>
    Public Sub LogOut()
        g_bLoggingOut = True
        LoggedInUser.ClearLogin()

        If g_cXPEAPIService IsNot Nothing Then
            ' Errors while closing the service channel are swallowed, so logout always goes on to
            ' tear down the forms and show the login form.
            Try
                g_cXPEAPIService.CloseChannel()
                g_cXPEAPIService.Dispose()
                g_cXPEAPIService = Nothing
            Catch ex As Exception
            End Try
        End If

        ' Only visible forms with a created handle are closed and disposed. Every entry, closed or
        ' not, is dropped by the Clear that follows.
        For Each sPage As String In lstForms.Keys
            Dim frm As Windows.Forms.Form = lstForms(sPage)
            If frm IsNot Nothing AndAlso frm.IsHandleCreated AndAlso frm.Visible Then
                frm.Close()
                frm.Dispose()
            End If
        Next
        lstForms.Clear()

        If g_frmMDIHost IsNot Nothing AndAlso g_frmMDIHost.Visible Then
            g_frmMDIHost.Close()
            ' The host is checked again after Close before it is disposed.
            If g_frmMDIHost IsNot Nothing Then
                g_frmMDIHost.Dispose()
            End If
            g_frmMDIHost = Nothing
        End If

        g_frmLogin.ShowAfterLogout()
    End Sub

    ''' <summary>
    ''' Values line up with the positions of the recent-time filter combo box, which the two
    ''' functions below receive as iIndex.
    ''' </summary>
    Public Enum RECENT_FILTER_TIME
        FIVEMINS = 0
        FIFTEENMINS = 1
        ONEHOUR = 2
        FOURHOURS = 3
        TWELVEHOURS = 4
        ONEDAY = 5
        SEVENDAYS = 6
    End Enum

    Public Function GetNameFromCboFilterIndex(iIndex As Integer) As String
        Dim sName As String = ""
        Select Case iIndex
            Case RECENT_FILTER_TIME.FIVEMINS
                sName = "5 Minutes"
            Case RECENT_FILTER_TIME.FIFTEENMINS
                sName = "15 Minutes"
            Case RECENT_FILTER_TIME.ONEHOUR
                sName = "1 Hour"
            Case RECENT_FILTER_TIME.FOURHOURS
                sName = "4 Hours"
            Case RECENT_FILTER_TIME.TWELVEHOURS
                sName = "12 Hours"
            Case RECENT_FILTER_TIME.ONEDAY
                sName = "1 Day"
            Case RECENT_FILTER_TIME.SEVENDAYS
                sName = "7 Days"
            ' Unknown indexes get the label "Day", matching the one-day range that
            ' ConvertCboFilterIndexToDate uses for them.
            Case Else
                sName = "Day"
        End Select
        Return sName
    End Function

    ''' <summary>
    ''' Returns the start of the filter window in local time, counted back from Now. For example,
    ''' FOURHOURS at 14:30 gives 10:30 the same day.
    ''' </summary>
    Public Function ConvertCboFilterIndexToDate(iIndex As Integer) As DateTime
        Dim dt As DateTime

        Select Case iIndex
            Case RECENT_FILTER_TIME.FIVEMINS
                dt = DateAdd(DateInterval.Minute, -5, Now())
            Case RECENT_FILTER_TIME.FIFTEENMINS
                dt = DateAdd(DateInterval.Minute, -15, Now())
            Case RECENT_FILTER_TIME.ONEHOUR
                dt = DateAdd(DateInterval.Hour, -1, Now())
            Case RECENT_FILTER_TIME.FOURHOURS
                dt = DateAdd(DateInterval.Hour, -4, Now())
            Case RECENT_FILTER_TIME.TWELVEHOURS
                dt = DateAdd(DateInterval.Hour, -12, Now())
            Case RECENT_FILTER_TIME.ONEDAY
                dt = DateAdd(DateInterval.Day, -1, Now())
            Case RECENT_FILTER_TIME.SEVENDAYS
                dt = DateAdd(DateInterval.Day, -7, Now())
            Case Else
                dt = DateAdd(DateInterval.Day, -1, Now())
        End Select

        Return dt
    End Function

    Private Delegate Sub ServerLogActivityDelegate(lstLM As List(Of LogEntry))

    ''' <summary>
    ''' Replaces the shared settings reference. Forms already built keep whatever object they were
    ''' given at construction.
    ''' </summary>
    Public Sub UpdateSettingsFromEvent(settings As cSettingsVariables)

        g_Settings = settings
    End Sub

    ''' <summary>
    ''' Pulls settings from the service. It returns False with sErr set when the service returns
    ''' nothing or throws, and g_Settings is left unchanged in both cases.
    ''' </summary>
    Private Function ReLoadSettingsVariables(ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True
        Dim oSettings As SettingsData = Nothing

        Try
            oSettings = g_cXPEAPIService.GetSettingsData
            If oSettings Is Nothing Then
                sErr = "Settings object is empty"
                bRes = False
            Else
                g_Settings = oSettings.GetSettingsVariables
                bRes = True
            End If
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
            bRes = False
        End Try


        Return bRes

    End Function

    Public Sub UpdateUDFsFromEvent(UDFs As List(Of UDFData))
        g_UDFs = UDFs
    End Sub

    ''' <summary>
    ''' Loads UDF definitions that are not deleted, ordered by display_index. The existing list
    ''' object is cleared and refilled rather than replaced, so code holding the same reference sees
    ''' the new entries.
    ''' </summary>
    Private Function ReloadUDFData(ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True
        Dim lst As List(Of BaseData) = Nothing

        Try
            lst = g_cXPEAPIService.FindDataObjects(ApplicationDataTypes.UDF, " WHERE deleted_at IS NULL ", -1, 0, " display_index ASC ", sErr)

            ' On a Nothing result the service's error text is kept and prefixed, and g_UDFs is
            ' left as it was.
            If lst Is Nothing Then
                sErr = "Could not pull UDF Data: " & sErr
                bRes = False
            Else
                If g_UDFs Is Nothing Then g_UDFs = New List(Of UDFData)
                g_UDFs.Clear()
                ' Each item is cast to UDFData. An item of another type throws, and the Catch
                ' turns that into a False result.
                For Each ud As UDFData In lst
                    g_UDFs.Add(ud)
                Next
                bRes = True
            End If
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
            bRes = False
        End Try


        Return bRes
    End Function

    ''' <summary>
    ''' Registers or looks up this computer as a client reader by computer name and device ID, then
    ''' stores the returned ID and the reader name. On an exception both globals keep their previous
    ''' values.
    ''' </summary>
    Private Function ReloadClientReaderID(ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True
        Dim sReaderName As String = ""
        Dim si As Security.Principal.WindowsIdentity = Security.Principal.WindowsIdentity.GetCurrent()
        Dim sUsername As String = ""
        Dim sClientID As String = ""

        sUsername = My.Computer.Name & "- " & si.Name
        ' WindowsIdentity.User throws on Mono: the name stands in for the SID there.
        sClientID = Ralvaria.Encryption.DeviceManagement.GetDeviceId() & "_" & If(Type.GetType("Mono.Runtime") Is Nothing, si.User.Value, si.Name)


        Try
            g_iClientReaderID = g_cXPEAPIService.FindOrCreateClientReader(My.Computer.Name, Ralvaria.Encryption.DeviceManagement.GetDeviceId(), sReaderName)
            g_sClientReaderName = sReaderName
        Catch ex As Exception
            sErr = ex.Message
            bRes = False
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Returns Nothing when no service is connected or the call throws. In the throwing case sErr
    ''' is not set here, so callers should test for Nothing rather than rely on the error text.
    ''' </summary>
    Public Function XPE_GetAllHandhelds(ByRef sErr As String) As List(Of ReaderData)
        Try
            If g_cXPEAPIService Is Nothing Then
                Return Nothing
            Else
                Return g_cXPEAPIService.GetAllHandhelds(sErr)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function XPE_GetAllDoors(ByRef sErr As String) As List(Of DoorData)
        Try
            If g_cXPEAPIService Is Nothing Then
                Return Nothing
            Else
                Return g_cXPEAPIService.GetAllDoors(sErr)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False when no service is connected or the call throws, otherwise the service's own
    ''' result.
    ''' </summary>
    Public Function XPE_SendHandheldControlMessage(lstReaderIDs As List(Of Integer), iControlMessage As Integer, iUserID As Integer, sMsg As String) As Boolean
        Try
            If g_cXPEAPIService Is Nothing Then
                Return False
            Else
                Return g_cXPEAPIService.SendHandheldControlMessage(lstReaderIDs, iControlMessage, iUserID, sMsg)
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Enum LAYOUT_STYLE
        SEPARATE_WINDOWS
        MDI_FORM
        NET_IDE_STYLE
    End Enum

    ''' <summary>
    ''' Looks only at the form's top-level controls and stops once both a MenuStrip and a
    ''' StatusStrip are found. The strips are hidden, not removed, on docked pages, while the host
    ''' keeps its own.
    ''' </summary>
    Private Sub StripOutMenuStripAndStatusStrip(ByRef frm As Windows.Forms.Form)
        If frm IsNot Nothing Then
            Dim ms As Windows.Forms.MenuStrip = Nothing
            Dim ss As Windows.Forms.StatusStrip = Nothing
            For Each o As Windows.Forms.Control In frm.Controls
                If TypeOf o Is Windows.Forms.MenuStrip Then
                    ms = DirectCast(o, Windows.Forms.MenuStrip)
                End If
                If TypeOf o Is Windows.Forms.StatusStrip Then
                    ss = DirectCast(o, Windows.Forms.StatusStrip)
                End If
                If ss IsNot Nothing AndAlso ms IsNot Nothing Then Exit For
            Next
            If frm IsNot g_frmMDIHost Then
                If ms IsNot Nothing Then
                    ms.Hide()
                End If
                If ss IsNot Nothing Then
                    ss.Hide()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' DockContent pages open as document tabs in the host's DockPanel1, and other form types are
    ''' not shown here. The host must already exist, because it is used without a Nothing check.
    ''' </summary>
    Private Sub SetMDIHostOrShowForm(ByRef frm As Windows.Forms.Form)
        If frm IsNot Nothing Then
            If frm IsNot g_frmMDIHost AndAlso TypeOf frm Is DockContent Then
                DirectCast(frm, WeifenLuo.WinFormsUI.Docking.DockContent).Show(g_frmMDIHost.DockPanel1, DockState.Document)
            End If

            If Not g_frmMDIHost.Visible Then
                g_frmMDIHost.Show()
            End If
            g_frmMDIHost.BringToFront()

        End If
    End Sub

    ''' <summary>
    ''' Callback for DockPanel1.LoadFromXml that maps each saved persist string to a page form. Each
    ''' page is created only when bAllEnabled is set or the module-level lsEnabled lists it, and
    ''' ShowApplication fills both before loading. A disabled or unrecognised entry yields Nothing,
    ''' so no form is created for it.
    ''' </summary>
    Private Function GetContentFromPersistString(ByVal persistString As String) As IDockContent
        Dim idc As WeifenLuo.WinFormsUI.Docking.DockContent = Nothing
        Dim sStd As String = "XPressEntryForms"

        If persistString.StartsWith(sStd & ".frmActivity") Then
            If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.ACTIVITY) Then
                idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.ACTIVITY)
            End If
        ElseIf persistString.StartsWith(sStd & ".frmAlarms") Then
            If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.ALARMS) Then
                idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.ALARMS)
            End If
        ElseIf persistString.StartsWith(sStd & ".frmAlerts") Then
            If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.ALERTS) Then
                idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.ALERTS)
            End If
        ElseIf persistString.StartsWith(sStd & ".frmEvents") Then
            If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.EVENTS) Then
                idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.EVENTS)
            End If
        ElseIf persistString.StartsWith(sStd & ".frmGuard") Then
            If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.GUARD) Then
                idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.GUARD)
            End If
        ElseIf persistString.StartsWith(sStd & ".frmMuster") Then
            If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.MUSTER) Then
                idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.MUSTER)
            End If
        ElseIf persistString.StartsWith(sStd & ".frmOccupancy") Then
            If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.OCCUPANCY) Then
                idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.OCCUPANCY)
            End If
        ElseIf persistString.StartsWith(sStd & ".frmReaderStatus") Then
            If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.READER_STATUS) Then
                idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.READER_STATUS)
            End If
        ElseIf persistString.StartsWith(sStd & ".frmHostUsers") Then
            If persistString.EndsWith("frmEducationEnroll") Then
                If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.ENROLL_EDUCATION) Then
                    idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.ENROLL_EDUCATION)
                End If
            ElseIf persistString.EndsWith("frmEnroll") Then
                If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.ENROLL) Then
                    idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.ENROLL)
                End If
            ElseIf persistString.EndsWith("frmBluvisionEnroll") Then
                If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.BLUVISION_ENROLL) Then
                    idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.BLUVISION_ENROLL)
                End If
            Else
                If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.GUARD) Then
                    idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.GUARD)
                End If
            End If
        ElseIf persistString.StartsWith(sStd & ".frmHealthCheck") Then
            If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.HEALTHCHECK) Then
                idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.HEALTHCHECK)
            End If
        ElseIf persistString.StartsWith(sStd & ".frmAddEditInfo") Then
            If bAllEnabled OrElse lsEnabled.Contains(GUARD_PAGES.EDIT_INFO) Then
                idc = MakeSurePageGlobalsAreCreated(GUARD_PAGES.EDIT_INFO)
            End If
        End If

        Return idc
    End Function

    ''' <summary>
    ''' Get-or-create for a page form, returning the form cached in lstForms for pg or building a
    ''' new one from the current g_Settings, g_UDFs and service. Pages without a case here, such as
    ''' SETTINGS and SWITCH_VIEW, return Nothing and are not cached.
    ''' </summary>
    Private Function MakeSurePageGlobalsAreCreated(pg As GUARD_PAGES) As Windows.Forms.Form

        Dim frm As Windows.Forms.Form = Nothing
        Dim bNew As Boolean = False

        Select Case pg
            Case GUARD_PAGES.ACTIVITY
                frm = GetExistingForm(GUARD_PAGES.ACTIVITY)
                If frm Is Nothing Then
                    bNew = True
                    Dim f As New frmActivity(g_Settings, g_UDFs)
                    frm = f
                    ' Also kept in g_frmActivity so other code can reach the activity page
                    ' directly.
                    g_frmActivity = f
                End If
            Case GUARD_PAGES.ALARMS
                frm = GetExistingForm(GUARD_PAGES.ALARMS)
                If frm Is Nothing Then
                    bNew = True
                    frm = New frmAlarms(g_cXPEAPIService, g_Settings, Nothing)
                End If
            Case GUARD_PAGES.ENROLL
                frm = GetExistingForm(GUARD_PAGES.ENROLL)
                If frm Is Nothing Then
                    bNew = True
                    frm = New frmHostUsers(g_Settings, g_UDFs, GUARD_PAGES.ENROLL)
                End If
            Case GUARD_PAGES.ENROLL_EDUCATION
                frm = GetExistingForm(GUARD_PAGES.ENROLL_EDUCATION)
                If frm Is Nothing Then
                    bNew = True
                    frm = New frmHostUsers(g_Settings, g_UDFs, GUARD_PAGES.ENROLL_EDUCATION)
                End If
            Case GUARD_PAGES.BLUVISION_ENROLL
                frm = GetExistingForm(GUARD_PAGES.BLUVISION_ENROLL)
                If frm Is Nothing Then
                    bNew = True
                    frm = New frmHostUsers(g_Settings, g_UDFs, GUARD_PAGES.BLUVISION_ENROLL)
                End If
            Case GUARD_PAGES.MUSTER
                frm = GetExistingForm(GUARD_PAGES.MUSTER)
                If frm Is Nothing Then
                    bNew = True
                    frm = New frmMuster(g_cXPEAPIService, g_Settings, g_iClientReaderID, g_sClientReaderName, Nothing, g_UDFs, My.Settings)
                End If
            Case GUARD_PAGES.OCCUPANCY
                frm = GetExistingForm(GUARD_PAGES.OCCUPANCY)
                If frm Is Nothing Then
                    bNew = True
                    Dim f As New frmOccupancy(g_cXPEAPIService, g_Settings, g_UDFs, My.Settings)
                    AddHandler f.GenerateLocalReport, AddressOf PrintLocalReport
                    frm = f
                End If
            Case GUARD_PAGES.READER_STATUS
                frm = GetExistingForm(GUARD_PAGES.READER_STATUS)
                If frm Is Nothing Then
                    bNew = True
                    Dim f As New frmReaderStatus(g_cXPEAPIService, g_Settings)

                    ' Builds this form's own switch-view menu. Because f is passed in, every item
                    ' uses f's icon and no other page form is created for the icons.
                    AddMenuItemsForForm(GUARD_PAGES.READER_STATUS, f.SwitchViewToolStripMenuItem, f.StatusStrip1, f)
                    frm = f
                End If
            Case GUARD_PAGES.GUARD
                frm = GetExistingForm(GUARD_PAGES.GUARD)
                If frm Is Nothing Then
                    bNew = True
                    frm = New frmGuard(GUARD_PAGES.GUARD, g_Settings, g_UDFs)
                End If
            Case GUARD_PAGES.ALERTS
                frm = GetExistingForm(GUARD_PAGES.ALERTS)
                If frm Is Nothing Then
                    bNew = True
                    frm = New frmAlerts
                End If
            Case GUARD_PAGES.EVENTS
                frm = GetExistingForm(GUARD_PAGES.EVENTS)
                If frm Is Nothing Then
                    bNew = True
                    frm = New frmEvents(g_cXPEAPIService, g_Settings)
                End If
            Case GUARD_PAGES.VISITOR
                frm = GetExistingForm(GUARD_PAGES.VISITOR)
                If frm Is Nothing Then
                    bNew = True
                    frm = New frmGuard(GUARD_PAGES.VISITOR, g_Settings, g_UDFs)
                End If
            Case GUARD_PAGES.HEALTHCHECK
                frm = GetExistingForm(GUARD_PAGES.HEALTHCHECK)
                If frm Is Nothing Then
                    bNew = True
                    frm = New frmHealthCheck(g_cXPEAPIService, g_Settings)
                End If
            Case GUARD_PAGES.EDIT_INFO
                frm = GetExistingForm(GUARD_PAGES.EDIT_INFO)
                If frm Is Nothing Then
                    bNew = True
                    Dim f As New frmAddEditInfo(g_cXPEAPIService, g_Settings, g_iClientReaderID, g_sClientReaderName, Nothing, g_UDFs, My.Settings)
                    ' Lets the page clear the host's error banner.
                    AddHandler f.CloseError, AddressOf CloseErrorMsg
                    frm = f
                End If
            Case Else
                frm = Nothing
        End Select

        ' Only newly built forms are set up. Their strips are hidden, and removing the handler
        ' before adding it keeps FormClosed wired exactly once. The form is then cached so later
        ' calls reuse it.
        If bNew AndAlso frm IsNot Nothing Then
            StripOutMenuStripAndStatusStrip(frm)
            RemoveHandler frm.FormClosed, AddressOf GuardFormClosedEventHandler
            AddHandler frm.FormClosed, AddressOf GuardFormClosedEventHandler
            lstForms(pg) = frm
        End If

        Return frm

    End Function

    ''' <summary>
    ''' Does nothing until the host window exists.
    ''' </summary>
    Public Sub DisplayError(sMsg As String)
        If g_frmMDIHost IsNot Nothing Then
            g_frmMDIHost.OpenErrorMsg(sMsg, LOG_TYPE.ERR)
        End If
    End Sub

    Public Sub CloseErrorMsg()
        If g_frmMDIHost IsNot Nothing Then
            ' The message text is cleared before the host hides the error area.
            g_frmMDIHost.rtbErrorMessage.Text = ""
            g_frmMDIHost.CloseErrorMsg()
        End If
    End Sub

    Public Sub EditUserFromMuster(ud As UserData)
    End Sub

    Public Function GetExistingForm(pg As GUARD_PAGES) As Windows.Forms.Form
        If lstForms.ContainsKey(pg) Then
            Return lstForms(pg)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Opens or focuses a page. SETTINGS instead saves the layout, logs out and shows the reused
    ''' service setup form. The save has to come before LogOut, because during logout the save is
    ''' skipped and the host is disposed.
    ''' </summary>
    Public Sub ShowForm(pg As GUARD_PAGES)

        Dim frm As Windows.Forms.Form = Nothing
        frm = MakeSurePageGlobalsAreCreated(pg)

        If pg = GUARD_PAGES.SETTINGS Then
            SavePanelLocationsToMySettings()
            LogOut()
            If g_frmServiceSetup Is Nothing Then
                g_frmServiceSetup = New frmServiceSetup
            End If
            frm = g_frmServiceSetup
            If g_frmServiceSetup.Visible Then
                g_frmServiceSetup.BringToFront()
            Else
                g_frmServiceSetup.Show()
            End If
        Else
            SetMDIHostOrShowForm(frm)
        End If

        ' Saves the layout after a page is shown, so a newly opened tab is part of the stored
        ' layout.
        If pg <> GUARD_PAGES.SETTINGS Then SavePanelLocationsToMySettings()

    End Sub

    Public Sub GuardFormClosingEventHandler(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)
        CheckToCloseApplication(e)
    End Sub

    ''' <summary>
    ''' Drops the closed form from the cache so the next request for its page builds a new form.
    ''' ConcurrentDictionary tolerates removal while its keys are being enumerated.
    ''' </summary>
    Private Sub GuardFormClosedEventHandler(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)
        For Each pg As GUARD_PAGES In lstForms.Keys
            If lstForms(pg) Is sender Then
                lstForms.TryRemove(pg, sender)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Page permissions set by ShowApplication and read by GetContentFromPersistString while the
    ''' saved layout is restored.
    ''' </summary>
    Dim lsEnabled As List(Of GUARD_PAGES) = Nothing
    Dim bAllEnabled As Boolean = False
    ''' <summary>
    ''' Cache of live page forms, one per page, filled by MakeSurePageGlobalsAreCreated and emptied
    ''' by the FormClosed handler and LogOut.
    ''' </summary>
    Private lstForms As New Concurrent.ConcurrentDictionary(Of GUARD_PAGES, Windows.Forms.Form)

    ''' <summary>
    ''' Serialises the host's dock layout to XML and stores it in My.Settings.FormLocations, which
    ''' ShowApplication reads back at the next start.
    ''' </summary>
    Public Sub SavePanelLocationsToMySettings()
        'when closing the application save panel locations
        If Not g_bLoggingOut Then
            If g_frmMDIHost IsNot Nothing Then
                Dim sb As New Text.StringBuilder()
                Dim xml As String = ""
                Using ms As New IO.MemoryStream()
                    Dim encoding As New System.Text.UTF8Encoding()
                    g_frmMDIHost.DockPanel1.SaveAsXml(ms, System.Text.Encoding.UTF8)
                    ' The stream has to be rewound after writing, otherwise ReadToEnd starts at
                    ' the end and returns an empty string.
                    ms.Position = 0
                    Using sr As New IO.StreamReader(ms)
                        xml = sr.ReadToEnd
                    End Using
                End Using
                My.Settings.FormLocations = xml
                My.Settings.Save()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one menu entry that opens page gp. With no frm given, the page form is created just to
    ''' take its icon, so the form exists before it is first shown.
    ''' </summary>
    Private Sub AddMenuItemsForFormHelper(gp As GUARD_PAGES, txt As String, mnuParent As Windows.Forms.ToolStripMenuItem, ss As Windows.Forms.StatusStrip, frm As Windows.Forms.Form)
        ' Copied into a local so the click lambda captures this page value.
        Dim gpx As GUARD_PAGES = gp
        Dim img As Drawing.Image = Nothing

        If frm Is Nothing Then
            frm = MakeSurePageGlobalsAreCreated(gpx)
        End If

        If frm IsNot Nothing Then
            If frm.Icon IsNot Nothing Then
                img = frm.Icon.ToBitmap
            End If
        End If

        Dim mnu As Windows.Forms.ToolStripMenuItem
        mnu = New Windows.Forms.ToolStripMenuItem
        mnu.Image = img
        mnu.Text = txt
        ' Each item is inserted at the top, so the finished menu lists pages in reverse call
        ' order, with "Add/Edit Info" first and "Events" last.
        mnuParent.DropDownItems.Insert(0, mnu)
        AddHandler mnu.Click, Sub()
                                  ShowForm(gpx)
                              End Sub

    End Sub

    ''' <summary>
    ''' Fills mnuParent with one entry per page the logged-in user may open, leaving out gp so a
    ''' page's menu does not list itself. The host passes SWITCH_VIEW, which matches none of the
    ''' checks, so every enabled page is listed. These local permission variables are separate from
    ''' the module-level fields of the same names.
    ''' </summary>
    Public Sub AddMenuItemsForForm(gp As GUARD_PAGES, mnuParent As Windows.Forms.ToolStripMenuItem, ss As Windows.Forms.StatusStrip, frm As Windows.Forms.Form)
        'based on loggedinuser permissions add the menus to the module for all but not necessary for the args gp
        Dim bAllEnabled As Boolean = True
        Dim lsEnabled As List(Of GUARD_PAGES)

        If mnuParent Is Nothing Then Exit Sub

        lsEnabled = GetEnabledListFromSettings(bAllEnabled, LoggedInUser.GetEnabledPages)

        If gp <> GUARD_PAGES.EVENTS Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.EVENTS) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.EVENTS, "Events", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.HEALTHCHECK Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.HEALTHCHECK) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.HEALTHCHECK, "HealthCheck", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.ALERTS Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.ALERTS) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.ALERTS, "Alerts", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.ALARMS Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.ALARMS) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.ALARMS, "Alarms", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.MUSTER Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.MUSTER) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.MUSTER, "Muster", mnuParent, ss, frm)
            End If
        End If

        ' The GUARD page is labelled "Visitor" and the VISITOR page "Issue Badges" in this menu.
        If gp <> GUARD_PAGES.GUARD Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.GUARD) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.GUARD, "Visitor", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.VISITOR Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.VISITOR) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.VISITOR, "Issue Badges", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.ENROLL Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.ENROLL) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.ENROLL, "Enroll", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.BLUVISION_ENROLL Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.BLUVISION_ENROLL) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.BLUVISION_ENROLL, "Bluvision Enroll", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.ACTIVITY Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.ACTIVITY) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.ACTIVITY, "Activity", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.READER_STATUS Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.READER_STATUS) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.READER_STATUS, "Reader Status", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.OCCUPANCY Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.OCCUPANCY) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.OCCUPANCY, "Occupancy", mnuParent, ss, frm)
            End If
        End If

        If gp <> GUARD_PAGES.EDIT_INFO Then
            If bAllEnabled Or lsEnabled.Contains(GUARD_PAGES.EDIT_INFO) Then
                AddMenuItemsForFormHelper(GUARD_PAGES.EDIT_INFO, "Add/Edit Info", mnuParent, ss, frm)
            End If
        End If

        ' A parent with no entries is taken off its tool strip so an empty menu is not shown.
        If mnuParent.DropDownItems.Count = 0 Then
            'have to remove it or it will show up!
            Dim tsParent As Windows.Forms.ToolStrip = mnuParent.GetCurrentParent
            If tsParent.Items.Contains(mnuParent) Then
                tsParent.Items.Remove(mnuParent)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Startup after login. Settings, then UDFs, then the client reader ID are each tried up to 3
    ''' times, with a 500 ms wait after every failed try. A settings or UDF failure shows a message
    ''' and aborts; a reader ID failure only warns. Afterwards the host is built once, the saved
    ''' layout is restored, close buttons follow the layout lock, and the startup page opens only
    ''' when no saved tabs came back.
    ''' </summary>
    Public Sub ShowApplication()
        Dim iTry As Integer = 0
        Dim sErr As String = ""

        'always load settings in this order
        'Settings
        While iTry < 3
            If ReLoadSettingsVariables(sErr) Then
                Exit While
            End If
            iTry += 1
            Threading.Thread.Sleep(500)
        End While
        ' Tests the global rather than the last result, so startup goes on with settings kept from
        ' an earlier load even when all three reloads fail.
        If g_Settings Is Nothing Then
            MsgBox("Failed to load settings data. Closing form." & vbNewLine & sErr)
            Exit Sub
        End If

        'UDFs
        iTry = 0
        While iTry < 3
            If ReloadUDFData(sErr) Then
                Exit While
            End If
            iTry += 1
            Threading.Thread.Sleep(500)
        End While
        If g_UDFs Is Nothing Then
            MsgBox("Failed to load UDFs. Closing form")
            Exit Sub
        End If

        'ClientReaderID
        iTry = 0
        While iTry < 3
            If ReloadClientReaderID(sErr) Then
                Exit While
            End If
            iTry += 1
            Threading.Thread.Sleep(500)
        End While
        If g_iClientReaderID < 1 Then
            MsgBox("Failed to load Client Reader ID: " & sErr)
        End If

        ' Cleared here so layout saves and close prompts work again after a previous logout.
        g_bLoggingOut = False

        Dim bShowAlerts As Boolean = True

        ' The host, its closing handler and its page menu are set up only once, on first entry.
        If g_frmMDIHost Is Nothing Then
            g_frmMDIHost = New frmMDIHost
            g_frmMDIHost.DockPanel1.Show()
            AddHandler g_frmMDIHost.FormClosing, AddressOf GuardFormClosingEventHandler
            AddMenuItemsForForm(GUARD_PAGES.SWITCH_VIEW, g_frmMDIHost.SwitchViewToolStripMenuItem, g_frmMDIHost.StatusStrip1, Nothing)
        End If

        Try
            Dim sXML As String = My.Settings.FormLocations
            ' Fills the module-level permission fields used by GetContentFromPersistString during
            ' the load below.
            lsEnabled = GetEnabledListFromSettings(bAllEnabled, LoggedInUser.GetEnabledPages)
            If Not String.IsNullOrEmpty(sXML) Then
                Dim byXML() As Byte = System.Text.Encoding.UTF8.GetBytes(sXML)
                Using ms As New IO.MemoryStream(byXML)
                    ' Setting DockPanel to Nothing detaches a content from the panel and shrinks
                    ' Contents, so the loop ends once the panel is empty and the saved layout
                    ' loads into it.
                    While g_frmMDIHost.DockPanel1.Contents.Count > 0
                        DirectCast(g_frmMDIHost.DockPanel1.Contents(0), DockContent).DockPanel = Nothing
                    End While
                    g_frmMDIHost.DockPanel1.LoadFromXml(ms, New DeserializeDockContent(AddressOf GetContentFromPersistString))
                End Using
            End If
        Catch ex As Exception
            MsgBox("Error Loading Dock Content: " & GetExceptionText(ex, 25))
        End Try

        ' Any restored tab turns off the startup page, so a saved layout takes precedence over
        ' GetStartupPage.
        For Each dc As DockContent In g_frmMDIHost.DockPanel1.Contents
            dc.CloseButton = Not LoggedInUser.IsLayoutLocked
            dc.CloseButtonVisible = Not LoggedInUser.IsLayoutLocked
            bShowAlerts = False
        Next

        ' DockPanelSuite allows no end-user docking under Mono (setting it True throws there).
        g_frmMDIHost.DockPanel1.AllowEndUserDocking = Not LoggedInUser.IsLayoutLocked AndAlso Type.GetType("Mono.Runtime") Is Nothing

        If Not g_frmMDIHost.Visible Then g_frmMDIHost.Show()

        g_frmMDIHost.BringToFront()

        If bShowAlerts Then
            ' Reached only when the saved layout was empty or restored no tabs.
            ShowForm(LoggedInUser.GetStartupPage())
        End If

        UpdateServiceStatus(True, CONNECTION_STATUS.CONNECTED_TO_SERVER, "")

    End Sub

End Module
