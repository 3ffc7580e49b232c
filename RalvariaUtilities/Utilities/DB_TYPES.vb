Namespace Utilities

    ''' <summary>The database kinds a connection string can point at. MSSQL is another name of SQLSERVER.</summary>
    Public Enum DB_TYPES
        SQLSERVER = 0
        MSSQL = 0
        MYSQL = 1
        Sqlite = 2
        SqlCe = 3
    End Enum

End Namespace
