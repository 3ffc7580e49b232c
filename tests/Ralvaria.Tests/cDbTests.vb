' Runs the same cDb round trip against every database that Databases yields. Each run creates a
' table with a random name and inserts one row outside a transaction and one inside one. It checks
' that the ids come back consecutive and agree with the last inserted identity, reads the rows
' back through parameters, and confirms that failures report through return values.
Imports System.IO

Public Class cDbTests

    ''' <summary>The databases that run here: a new SQLite file, and MariaDB from tests/start-mariadb.sh.</summary>
    Public Shared Iterator Function Databases() As IEnumerable(Of Object())
        ' A fresh file named by a new GUID, so no run sees another run's tables.
        Yield New Object() {DB_TYPES.Sqlite, "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")}
        Yield New Object() {DB_TYPES.MYSQL, "Server=127.0.0.1;Port=3306;Database=xpe_test;User ID=xpe;Password=xpe"}
    End Function

    <Theory>
    <MemberData(NameOf(Databases))>
    Public Sub InsertSelectScalarAndParameters(eType As DB_TYPES, sConn As String)
        Dim db As New cDb(sConn, cDb.GetDbConnNameType(CInt(eType)))
        ' The name is "t" plus 8 hex digits of a GUID, so repeated runs on the shared MariaDB
        ' server never collide.
        Dim sErr As String = "", sTable As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' SQLite numbers an INTEGER PRIMARY KEY column itself; MySQL needs AUTO_INCREMENT for the
        ' same effect.
        Dim sKey As String = If(eType = DB_TYPES.MYSQL, "INT AUTO_INCREMENT PRIMARY KEY", "INTEGER PRIMARY KEY")
        Assert.True(db.TestConnection(sErr), sErr)
        Assert.Equal(0, db.ExecuteNonQuery("CREATE TABLE " & sTable & " (id " & sKey & ", name VARCHAR(50), created_at DATETIME)", sErr, Nothing, Nothing))

        Dim iCount As Integer = 0, iFirst As Integer = -1, iSecond As Integer = -1
        Assert.True(db.InsertRecord(New List(Of String) From {"name", "created_at"}, New List(Of Object) From {"ann", cDb.UtcNowForDBInsert()}, sTable, iCount, Nothing, Nothing, sErr, True, iFirst), sErr)
        Assert.Equal(1, iCount)
        Using conn As DbConnection = db.CreateDbConnection(sErr)
            conn.Open()
            Dim trans As DbTransaction = conn.BeginTransaction()
            Assert.True(db.InsertRecord(New List(Of String) From {"name"}, New List(Of Object) From {"bob"}, sTable, iCount, conn, trans, sErr, True, iSecond), sErr)
            ' The identity is read on the same connection and transaction that made the insert.
            ' Both sides are widened to Long, so the provider's integer type for the scalar
            ' doesn't matter.
            Assert.Equal(CLng(iSecond), CLng(db.ExecuteScalarQuery(db.SQL_LAST_INSERTED_IDENTITY(), "", conn, trans, sErr)))
            trans.Commit()
        End Using
        Assert.Equal(iFirst + 1, iSecond)

        Dim dt As DataTable = db.GetDataTableBySQL("SELECT id, name FROM " & sTable & " WHERE name = @name", New List(Of DbParameter) From {db.NewDbParameter("@name", DbType.String, "bob")})
        Assert.Equal(iSecond, CInt(dt.Rows(0)("id")))
        ' The parameter is named "n" without the @ that the SQL uses, so the assert also shows
        ' that an unprefixed name still binds.
        Dim scalar = db.ExecuteScalarQuery("SELECT COUNT(*) FROM " & sTable & " WHERE name = @n", New List(Of DbParameter) From {db.NewDbParameter("n", DbType.String, "ann")}, "", Nothing, Nothing, sErr)
        Assert.Equal(1, CInt(scalar))
        ' Two rows are expected: "ann" from the first insert and "bob" from the committed
        ' transaction.
        Assert.Equal(2, db.GetDataRowsBySQL("SELECT * FROM " & sTable, Nothing, Nothing, sErr).Count)

        ' A failing statement reports through sErr instead of throwing.
        sErr = ""
        Assert.Null(db.GetDataTableBySQL("SELECT * FROM no_such_table", Nothing, Nothing, sErr))
        Assert.NotEqual("", sErr)
        Assert.Equal(-1, db.ExecuteNonQuery("DROP TABLE no_such_table", New List(Of DbParameter), sErr))
        db.ExecuteNonQuery("DROP TABLE " & sTable, sErr, Nothing, Nothing)
    End Sub

End Class
