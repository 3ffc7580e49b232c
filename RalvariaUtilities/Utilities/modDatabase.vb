Namespace Utilities

    Public Module modDatabase
        ''' <summary>The program's main connection string.</summary>
        Public g_sConn As String = ""

        ''' <summary>The last-inserted-id query for the kind of database conn is connected to.</summary>
        Public Function SQL_LAST_INSERTED_IDENTITY(conn As DbConnection) As String
            Dim sKind As String = If(conn Is Nothing, "", conn.GetType().Name.ToUpperInvariant)
            If sKind.StartsWith("MYSQL") Then Return cDb.SQL_LAST_INSERTED_IDENTITY(DB_TYPES.MYSQL)
            If sKind.StartsWith("SQLITE") Then Return cDb.SQL_LAST_INSERTED_IDENTITY(DB_TYPES.Sqlite)
            Return cDb.SQL_LAST_INSERTED_IDENTITY(DB_TYPES.SQLSERVER)
        End Function
    End Module

End Namespace
