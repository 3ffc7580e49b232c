' Gives each test its own SQLite file, built from alarms_schema.sqlite.sql plus the user, login
' and group tables that the alarm targets join. Exec and Rows are thin wrappers that fail the test
' with the database's error text. Settings returns a fixed settings object, and parallel test runs
' are turned off for the whole assembly.
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A new SQLite file with the alarm tables and the user tables the alarm targets read.</summary>
Public Module AlarmsDb
    Public Function NewDb() As cDb
        ' A GUID file name in the temp folder keeps each call's database apart, so no test sees
        ' another's rows.
        Dim db As New cDb("Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db"), DB_TYPES.Sqlite)
        Dim sErr As String = ""
        ' The schema file is read from the test output folder, so it has to be copied there with
        ' the build.
        Dim sSchema = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "alarms_schema.sqlite.sql")) &
            "CREATE TABLE users (id INTEGER PRIMARY KEY, email TEXT, telephone_cell TEXT, telephone TEXT, deleted_at DATETIME);
             CREATE TABLE logins (id INTEGER PRIMARY KEY, email TEXT, user_id INTEGER, role_id INTEGER, deleted_at DATETIME);
             CREATE TABLE groups (id INTEGER PRIMARY KEY, name TEXT);
             CREATE TABLE groups_users (id INTEGER PRIMARY KEY, group_id INTEGER, user_id INTEGER);"
        ' A negative result fails the test, with sErr as the assertion message.
        Assert.True(db.ExecuteNonQuery(sSchema, sErr, Nothing, Nothing) >= 0, sErr)
        Return db
    End Function

    Public Sub Exec(db As cDb, sSQL As String)
        Dim sErr As String = ""
        Assert.True(db.ExecuteNonQuery(sSQL, sErr, Nothing, Nothing) >= 0, sErr)
    End Sub

    Public Function Rows(db As cDb, sSQL As String) As DataRowCollection
        Dim sErr As String = ""
        Dim dt = db.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        ' A Nothing table means the query failed, and sErr then becomes the assertion message.
        Assert.True(dt IsNot Nothing, sErr)
        Return dt.Rows
    End Function

    ''' <summary>
    ''' Each call returns a new object, so a test can change single fields on its copy without
    ''' touching other tests.
    ''' </summary>
    Public Function Settings() As XPressEntry.cSettingsVariables
        Return New XPressEntry.cSettingsVariables With {
            .STwilioAccountId = "AC0123456789abcdef0123456789abcdef", .STwilioAuthentication = "token", .STwilioPhoneNumber = "+15550001111",
            .STwilioDownloadScheduleTime = "", .SSMTPServer = "127.0.0.1", .SSMTPPassword = "pw", .SSMTPAccountName = "alarms",
            .SSMTPFrom = "alarms@example.com", .SNotificationMusterBody = "Muster now", .SNotificationMusterCancel = "Muster cancelled"}
    End Function
End Module
