' Holds the current user's role data in one shared field and exposes it through shared accessors,
' so any code can ask about the logged-in user without passing an instance around. Each getter
' first checks for no login and then returns a fixed fallback: "Not Logged In", -1, False or an
' empty string. SetLoggedIn fills the field and ClearLogin empties it. SetStartupPage and
' SetLayoutLocked change the held object in place and do nothing while logged out.
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports XPressEntry

Public Class LoggedInUser
    ''' <summary>
    ''' The single shared instance for the whole process; Nothing means no user is logged in. The
    ''' setters below change this object directly, so any other holder of the same
    ''' LoggedInUserRoleData reference sees those changes.
    ''' </summary>
    Private Shared gInfo As LoggedInUserRoleData = Nothing
    Public Shared Function GetName() As String
        If gInfo Is Nothing Then Return "Not Logged In"
        Return gInfo.GetName
    End Function
    Public Shared Function LoginID() As Integer
        If gInfo Is Nothing Then Return -1
        Return gInfo.LoginID
    End Function
    Public Shared Function UserID() As Integer
        If gInfo Is Nothing Then Return -1
        Return gInfo.UserID
    End Function
    Public Shared Function IsAdmin() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.IsAdmin
    End Function
    Public Shared Function CanView() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.CanView
    End Function
    Public Shared Function IsPasswordExpired() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.expired
    End Function

    Public Shared Function IsRevoked() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.IsRevoked
    End Function

    Public Shared Function IsDenied() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.IsDenied
    End Function

    Public Shared Function CanLogin() As Boolean
        If gInfo Is Nothing Then Return False
        ' All three refusal flags must be off: for example, revoked False, denied False and
        ' expired True gives False.
        Return Not IsRevoked() AndAlso Not IsPasswordExpired() AndAlso Not IsDenied()
    End Function

    Public Shared Function CanEnterExit() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.CanEnterExit
    End Function
    Public Shared Function CanEdit() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.CanEdit
    End Function
    Public Shared Function CanPrintBadges() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.CanPrintBadges
    End Function
    Public Shared Function CanSetBadgeStatus() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.CanSetBadgeStatus
    End Function
    Public Shared Sub SetLoggedIn(ByVal dr As DataRow)
        ' A null row leaves any current login in place rather than clearing it; ClearLogin is the
        ' way to log out.
        If dr IsNot Nothing Then
            gInfo = New LoggedInUserRoleData(dr)
        End If
    End Sub
    ''' <summary>
    ''' Stores the reference as given, so passing Nothing has the same effect as ClearLogin.
    ''' </summary>
    Public Shared Sub SetLoggedIn(ByVal _gInfo As LoggedInUserRoleData)
        gInfo = _gInfo
    End Sub
    Public Shared Sub ClearLogin()
        gInfo = Nothing
    End Sub
    Public Shared Function GetActivityColumns() As String
        If gInfo Is Nothing Then Return ""
        ' The empty-string fallback means callers get "" both when logged out and when the stored
        ' value is null, so they cannot tell the two apart.
        Return NullToString(gInfo.activity_columns, "")
    End Function
    Public Shared Function GetEnabledReports() As String
        If gInfo Is Nothing Then Return ""
        Return NullToString(gInfo.enabled_reports, "")
    End Function
    Public Shared Function GetEnabledPages() As String
        If gInfo Is Nothing Then Return ""
        Return NullToString(gInfo.enabled_pages, "")
    End Function
    Public Shared Function GetEnabledMusterSites() As String
        If gInfo Is Nothing Then Return ""
        Return NullToString(gInfo.enabled_muster_sites, "")
    End Function
    Public Shared Function GetStartupPage() As Integer
        If gInfo Is Nothing Then Return -1
        Dim g As modXPEModelDataTypes.GUARD_PAGES = gInfo.startup_page
        ' A stored -1 means no page was chosen, so REPORTS is returned instead; a -1 result
        ' therefore happens only when no one is logged in.
        If g = -1 Then g = modXPEModelDataTypes.GUARD_PAGES.REPORTS
        Return g
    End Function
    Public Shared Sub SetStartupPage(ByVal startPage As Integer)
        If gInfo Is Nothing Then Return
        ' Only the in-memory role data changes; this method does not write the value anywhere
        ' else.
        gInfo.startup_page = startPage
    End Sub

    Public Shared Function IsLayoutLocked() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.layout_locked
    End Function
    Public Shared Sub SetLayoutLocked(ByVal value As Boolean)
        If gInfo Is Nothing Then Return
        gInfo.layout_locked = value
    End Sub
    Public Shared Function GetBDFDisplay() As String
        If gInfo Is Nothing Then Return ""
        Return NullToString(gInfo.enabled_bdfs, "")
    End Function
    Public Shared Function GetAllowUpdateBadge() As Boolean
        If gInfo Is Nothing Then Return False
        Return gInfo.CanAllowUpdateBadge
    End Function
End Class
