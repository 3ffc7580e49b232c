' Builds the SQL that loads a login by sid and keeps the current session's login in one shared
' field, which every accessor in LoggedInUser reads. A row returned by that query goes to
' SetLoggedIn, which wraps it in a LoggedInUserRoleData object, and ClearLogin drops it again.
' Until the first SetLoggedIn, and after ClearLogin, each getter returns a fallback (-1, False, an
' empty string or "Not Logged In") rather than failing. The startup page and layout lock setters
' change only the in-memory object and do nothing when no one is logged in.
Imports Ralvaria.Models
Public Module modLoggedInUser

    ''' <summary>
    ''' The name column is last name, ", ", first name, and then a space and the middle initial only
    ''' when mi is neither empty nor NULL. For example, Smith/Ann/J gives "Smith, Ann J" and
    ''' Smith/Ann/NULL gives "Smith, Ann". roles.* adds every role column, and the settings columns
    ''' keep their names except enabled_bdf, which comes back as enabled_bdfs.
    ''' </summary>
    Public Function SQL_USERS_LOGIN_FIELDS() As String
        Return "logins.id as id, logins.username, logins.user_id as user_id, logins.salt, logins.password, logins.encryption_method, logins.pw_creation_date, logins.is_revoked, logins.is_denied, users.last_name  || ', ' || users.first_name || CASE WHEN (users.mi='' or users.mi IS NULL) THEN '' WHEN users.mi <> '' THEN ' ' || users.mi END AS name, roles.*, " +
            " CASE WHEN r_settings.id IS NOT NULL THEN r_settings.startup_page ELSE r_settings.startup_page END as [startup_page]," +
            " CASE WHEN r_settings.id IS NOT NULL THEN r_settings.activity_columns ELSE r_settings.activity_columns END as [activity_columns]," +
            " CASE WHEN r_settings.id IS NOT NULL THEN r_settings.enabled_pages ELSE r_settings.enabled_pages END as [enabled_pages]," +
            " CASE WHEN r_settings.id IS NOT NULL THEN r_settings.enabled_muster_sites ELSE r_settings.enabled_muster_sites END as [enabled_muster_sites]," +
            " CASE WHEN r_settings.id IS NOT NULL THEN r_settings.enabled_reports ELSE r_settings.enabled_reports END as [enabled_reports]," +
            " CASE WHEN r_settings.id IS NOT NULL THEN r_settings.layout_locked ELSE r_settings.layout_locked END as [layout_locked]," +
            " CASE WHEN r_settings.id IS NOT NULL THEN r_settings.enabled_bdf ELSE r_settings.enabled_bdf END as [enabled_bdfs]," +
            " CASE WHEN r_settings.id IS NOT NULL THEN r_settings.allow_update_badge ELSE r_settings.allow_update_badge END as [allow_update_badge] "
    End Function
    Public Function SQL_USERS_LOGIN_FROM_SID() As String
        Return "SELECT " + modLoggedInUser.SQL_USERS_LOGIN_FIELDS + " from logins " +
    "INNER JOIN roles on roles.id = logins.role_id " +
    " LEFT JOIN users ON users.id = logins.user_id  " +
    " LEFT JOIN client_settings r_settings ON roles.client_settings_id = r_settings.id " +
    " LEFT JOIN logins_ntids ON logins_ntids.login_id = logins.id" +
    " where logins.deleted_at IS NULL AND logins_ntids.deleted_at IS NULL  and sid=@sid"
    End Function

    Public Class LoggedInUser
        ''' <summary>
        ''' Shared by the whole process; Nothing is the "not logged in" state that every accessor
        ''' below checks first.
        ''' </summary>
        Private Shared gInfo As LoggedInUserRoleData = Nothing
        Public Shared Function GetName() As String
            If gInfo Is Nothing Then
                Return "Not Logged In"
            End If
            Return gInfo.GetName()
        End Function
        Public Shared Function LoginID() As Integer
            If gInfo Is Nothing Then
                Return -1
            End If
            Return gInfo.LoginID()
        End Function
        Public Shared Function UserID() As Integer
            If gInfo Is Nothing Then
                Return -1
            End If
            Return gInfo.UserID()
        End Function
        Public Shared Function IsAdmin() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.IsAdmin()
        End Function
        Public Shared Function CanView() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.CanView()
        End Function
        ''' <summary>
        ''' Reads the expired field directly, while the other flags go through methods on the role
        ''' data.
        ''' </summary>
        Public Shared Function IsPasswordExpired() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.expired
        End Function
        Public Shared Function IsRevoked() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.IsRevoked()
        End Function
        Public Shared Function IsDenied() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.IsDenied()
        End Function
        ''' <summary>
        ''' Login is allowed only when the user is not revoked, not expired and not denied; any one
        ''' of these flags blocks it. With no login it returns False before any flag is read.
        ''' </summary>
        Public Shared Function CanLogin() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Dim canloginResult As Boolean = Not IsRevoked() AndAlso Not IsPasswordExpired() AndAlso Not IsDenied()
            Return canloginResult
        End Function
        Public Shared Function CanEnterExit() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.CanEnterExit()
        End Function
        Public Shared Function CanEdit() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.CanEdit()
        End Function
        Public Shared Function CanPrintBadges() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.CanPrintBadges()
        End Function
        Public Shared Function CanSetBadgeStatus() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.CanSetBadgeStatus()
        End Function
        ''' <summary>
        ''' A Nothing row is ignored and leaves any earlier login in place, unlike the overload
        ''' below.
        ''' </summary>
        Public Shared Sub SetLoggedIn(dr As DataRow)
            If dr Is Nothing Then
                Return
            End If
            gInfo = New LoggedInUserRoleData(dr)
        End Sub
        ''' <summary>
        ''' Stores the object as given, so passing Nothing has the same effect as ClearLogin.
        ''' </summary>
        Public Shared Sub SetLoggedIn(_gInfo As LoggedInUserRoleData)
            gInfo = _gInfo
        End Sub
        Public Shared Sub ClearLogin()
            gInfo = Nothing
        End Sub
        Public Shared Function GetActivityColumns() As String
            If gInfo Is Nothing Then
                Return ""
            End If
            Return gInfo.activity_columns
        End Function
        Public Shared Function GetEnabledReports() As String
            If gInfo Is Nothing Then
                Return ""
            End If
            Return gInfo.enabled_reports
        End Function
        Public Shared Function GetEnabledPages() As String
            If gInfo Is Nothing Then
                Return ""
            End If
            Return gInfo.enabled_pages
        End Function

        Public Shared Function GetEnabledMusterSites() As String
            If gInfo Is Nothing Then
                Return ""
            End If
            Return gInfo.enabled_muster_sites
        End Function
        ''' <summary>
        ''' With no login this returns -1. Otherwise the stored integer is cast to GUARD_PAGES, a
        ''' stored LOGIN value is returned as OCCUPANCY, and any other value is passed through
        ''' unchanged.
        ''' </summary>
        Public Shared Function GetStartupPage() As Integer
            If gInfo Is Nothing Then
                Return -1
            End If
            Dim startPage As GUARD_PAGES = CType(gInfo.startup_page, GUARD_PAGES)
            If startPage = GUARD_PAGES.LOGIN Then
                startPage = GUARD_PAGES.OCCUPANCY
            End If
            Return CInt(startPage)
        End Function
        ''' <summary>
        ''' Changes only the shared in-memory object; nothing here writes the new value back to the
        ''' client settings table.
        ''' </summary>
        Public Shared Sub SetStartupPage(startPage As Integer)
            If gInfo IsNot Nothing Then
                gInfo.startup_page = startPage
            End If
        End Sub
        Public Shared Function IsLayoutLocked() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.layout_locked
        End Function
        ''' <summary>
        ''' Like SetStartupPage, this has no effect while gInfo is Nothing, and the change lasts
        ''' only until the next SetLoggedIn or ClearLogin.
        ''' </summary>
        Public Shared Sub SetLayoutLocked(value As Boolean)
            If gInfo IsNot Nothing Then
                gInfo.layout_locked = value
            End If
        End Sub
        ''' <summary>
        ''' Returns the enabled_bdfs text, which comes from the enabled_bdf column renamed in the
        ''' field list.
        ''' </summary>
        Public Shared Function GetBDFDisplay() As String
            If gInfo Is Nothing Then
                Return ""
            End If
            Return gInfo.enabled_bdfs
        End Function
        ''' <summary>
        ''' With no login the result is False; otherwise it comes from CanAllowUpdateBadge on the
        ''' role data.
        ''' </summary>
        Public Shared Function GetAllowUpdateBadge() As Boolean
            If gInfo Is Nothing Then
                Return False
            End If
            Return gInfo.CanAllowUpdateBadge()
        End Function
    End Class
End Module
