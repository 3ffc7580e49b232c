' Builds a throwaway SQLite database with one login reachable by a Windows SID and reads it
' through SQL_USERS_LOGIN_FROM_SID. It then checks what LoggedInUser derives from that row: the
' name, the ids, the role rights, and the page and layout settings. LoggedInUser is called without
' an instance, so it holds the login outside the test, and ClearLogin at the end resets it.
Imports System.IO

Public Class LoggedInUserTests

    <Fact>
    Public Sub LoginRowGivesRightsPagesAndStartupPage()
        ' A new file name on each run keeps tables from earlier runs out of the way.
        Dim db As New cDb("Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db"), DB_TYPES.Sqlite)
        Dim sErr As String = ""
        ' The role grants view but not edit, and the login is neither revoked, denied nor deleted.
        ' The SID row points at login 7, which points at user 5 and role 3.
        For Each sSQL In {
            "CREATE TABLE client_settings (id INTEGER PRIMARY KEY, startup_page INTEGER, activity_columns TEXT, enabled_pages TEXT, enabled_muster_sites TEXT, enabled_reports TEXT, layout_locked INTEGER, enabled_bdf TEXT, allow_update_badge INTEGER)",
            "CREATE TABLE roles (id INTEGER PRIMARY KEY, name TEXT, client_settings_id INTEGER, is_admin INTEGER, can_view_records INTEGER, can_edit_records INTEGER)",
            "CREATE TABLE users (id INTEGER PRIMARY KEY, first_name TEXT, last_name TEXT, mi TEXT)",
            "CREATE TABLE logins (id INTEGER PRIMARY KEY, username TEXT, user_id INTEGER, role_id INTEGER, salt TEXT, password TEXT, encryption_method INTEGER, pw_creation_date DATETIME, is_revoked INTEGER, is_denied INTEGER, deleted_at DATETIME)",
            "CREATE TABLE logins_ntids (id INTEGER PRIMARY KEY, login_id INTEGER, sid TEXT, deleted_at DATETIME)",
            "INSERT INTO client_settings VALUES (1, -1, 'name;badge_no', '2;4', '', '', 1, 'UDF1', 0)",
            "INSERT INTO roles VALUES (3, 'Guards', 1, 0, 1, 0)",
            "INSERT INTO users VALUES (5, 'Ann', 'Lee', '')",
            "INSERT INTO logins VALUES (7, 'alee', 5, 3, '', '', 1, NULL, 0, 0, NULL)",
            "INSERT INTO logins_ntids VALUES (1, 7, 'S-1-5-21', NULL)"}
            ' A count below zero fails the step, with sErr as the message.
            Assert.True(db.ExecuteNonQuery(sSQL, sErr, Nothing, Nothing) >= 0, sErr)
        Next
        Dim dt As DataTable = db.GetDataTableBySQL(modLoggedInUser.SQL_USERS_LOGIN_FROM_SID(), New List(Of DbParameter) From {db.NewDbParameter("@sid", DbType.String, "S-1-5-21")}, Nothing, Nothing, sErr)
        Assert.True(dt IsNot Nothing, sErr)

        LoggedInUser.SetLoggedIn(dt.Rows(0))
        Assert.Equal("Lee, Ann", LoggedInUser.GetName())
        Assert.Equal(7, LoggedInUser.LoginID())
        Assert.Equal(5, LoggedInUser.UserID())
        Assert.True(LoggedInUser.CanView())
        Assert.False(LoggedInUser.CanEdit())
        Assert.True(LoggedInUser.CanLogin())
        Assert.Equal("2;4", LoggedInUser.GetEnabledPages())
        Assert.Equal("UDF1", LoggedInUser.GetBDFDisplay())
        Assert.True(LoggedInUser.IsLayoutLocked())
        ' A stored LOGIN startup page becomes OCCUPANCY.
        Assert.Equal(CInt(GUARD_PAGES.OCCUPANCY), LoggedInUser.GetStartupPage())

        ' After ClearLogin, the rights read false and the startup page reads -1.
        LoggedInUser.ClearLogin()
        Assert.False(LoggedInUser.CanView())
        Assert.Equal(-1, LoggedInUser.GetStartupPage())
    End Sub

End Class
