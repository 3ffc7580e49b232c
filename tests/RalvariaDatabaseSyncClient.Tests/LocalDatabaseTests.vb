' Runs LocalDb, a cSyncDB subclass, against a throwaway SQLite file. Each test instance writes a
' temp INI naming the SQLite type and a .db path beside it, so every LocalDb built in one test
' opens the same database. NewLocalDb sets the migration target and loads the connection.
' InitializeDatabase then builds the tables, runs the steps from the stored version up to the
' target, and records db_version in settings. Rows runs a query through that connection and fails
' the test when no table comes back.
Imports System.IO

Public Class LocalDatabaseTests
    ''' <summary>
    ''' xUnit creates a new class instance for each test, so the fresh GUID gives each test its own
    ''' INI and database file.
    ''' </summary>
    Private ReadOnly m_sINI As String = Path.Combine(Path.GetTempPath(), "xpe_sync_" & Guid.NewGuid().ToString("N") & ".ini")

    Private Function NewLocalDb(iVersion As Integer) As LocalDb
        ' The INI is written only once per test. Later calls reuse it, which is how the migration
        ' test reopens the database it built at version 1. Its content is the numeric DB type, a
        ' comma, then the connection string.
        If Not File.Exists(m_sINI) Then
            File.WriteAllText(m_sINI, CInt(DB_TYPES.Sqlite) & ",Data Source=" & Path.ChangeExtension(m_sINI, ".db"))
        End If
        ' Version is the migration target that LocalDb hands back from GetMigrationVersion.
        Dim db As New LocalDb(m_sINI) With {.Version = iVersion}
        Dim sErr As String = ""
        db.SetTablesAndLoadDBIfAvailable(sErr)
        ' sErr is the assert message, so a failed load shows the loader's own reason.
        Assert.True(db.DB_CONNECTED, sErr)
        Return db
    End Function

    Private Shared Function Rows(db As cSyncDB, sSQL As String) As DataRowCollection
        Dim sErr As String = ""
        Dim dt As DataTable = db.GetDb().GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        Assert.True(dt IsNot Nothing, sErr)
        Return dt.Rows
    End Function

    <Fact>
    Public Sub CreatesEveryTableWithDefaultsFromTheIni()
        Dim db As LocalDb = NewLocalDb(1)
        Assert.Equal(CInt(DB_TYPES.Sqlite), db.ConnectionType)
        ' Every table from GetTables(False) is enabled first, so InitializeDatabase has to create
        ' the full set: 36 tables, each checked against sqlite_master.
        For Each tbl In db.GetTables(False)
            tbl.IsEnabled = True
        Next
        Dim sErr As String = ""
        Assert.True(db.InitializeDatabase(sErr), sErr)

        Dim lstCreated = Rows(db, "SELECT name FROM sqlite_master WHERE type='table'").Cast(Of DataRow).Select(Function(r) CStr(r("name"))).ToList()
        For Each tbl In db.GetTables(True)
            Assert.Contains(tbl.getTableName(), lstCreated)
        Next
        Assert.Equal(36, db.GetTables(True).Count)
        Assert.Equal("1", CStr(Rows(db, "SELECT value FROM settings WHERE name='db_version'")(0)("value")))

        ' Only badge_no is given, so the other columns take their defaults: visible 0 and
        ' entry_granted 1. Convert.ToInt64 keeps the check independent of the column's .NET type.
        db.GetDb().ExecuteNonQuery("INSERT INTO muster_activities(badge_no) VALUES('b1')", sErr, Nothing, Nothing)
        Dim row As DataRow = Rows(db, "SELECT visible, entry_granted FROM muster_activities")(0)
        Assert.Equal(0L, Convert.ToInt64(row("visible")))
        Assert.Equal(1L, Convert.ToInt64(row("entry_granted")))
    End Sub

    <Fact>
    Public Sub MigratesToANewVersionAndStopsAtAFailedStep()
        Dim sErr As String = ""
        Dim db As LocalDb = NewLocalDb(1)
        Assert.True(db.InitializeDatabase(sErr), sErr)
        db.GetDb().ExecuteNonQuery("INSERT INTO readers(name, guid) VALUES('r1', 'g1')", sErr, Nothing, Nothing)
        SetTableVersion("readers", "7", db.GetDb(), Nothing, Nothing)

        ' A second LocalDb over the same INI with target 3 finds version 1 stored, so steps 2 and
        ' 3 run in that order.
        db = NewLocalDb(3)
        Assert.True(db.InitializeDatabase(sErr), sErr)
        Assert.Equal(New Integer() {2, 3}, db.StepsRun.ToArray())
        ' readers carries a table version, so it is built anew: its rows and its sync version are gone.
        Assert.Equal(0, Rows(db, "SELECT id FROM readers").Count)
        ' The versions row for readers survives the rebuild, but its version is now empty.
        Assert.Equal("", CStr(Rows(db, "SELECT version FROM versions WHERE name='readers'")(0)("version")))
        Assert.Equal("3", CStr(Rows(db, "SELECT value FROM settings WHERE name='db_version'")(0)("value")))

        ' Target 5 with FailAt 4: step 4 returns False, InitializeDatabase fails with "Failed
        ' migration 4", and db_version stays at 3.
        db = NewLocalDb(5)
        db.FailAt = 4
        sErr = ""
        Assert.False(db.InitializeDatabase(sErr))
        Assert.Equal("Failed migration 4", sErr)
        Assert.Equal("3", CStr(Rows(db, "SELECT value FROM settings WHERE name='db_version'")(0)("value")))
    End Sub

    <Fact>
    Public Sub FailsWhenTheVersionRowCannotBeWritten()
        Dim db As LocalDb = NewLocalDb(1)
        ' With settings disabled, db_version has nowhere to go, so InitializeDatabase must return
        ' False with a non-empty error.
        db.GetTables(True).First(Function(t) t.getTableName() = "settings").IsEnabled = False
        Dim sErr As String = ""
        Assert.False(db.InitializeDatabase(sErr))
        Assert.NotEqual("", sErr)
    End Sub
End Class
