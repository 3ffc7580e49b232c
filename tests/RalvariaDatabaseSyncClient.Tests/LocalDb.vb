''' <summary>The caller's local database: the README's example, with the migration target and steps the tests set.</summary>
Public Class LocalDb
    Inherits cSyncDB
    Public Version As Integer = 1
    Public FailAt As Integer = -1
    Public StepsRun As New List(Of Integer)

    Public Sub New(sINIPath As String)
        MyBase.New(sINIPath)
    End Sub
    Protected Overrides ReadOnly Property SupportedDBTypes As List(Of DB_TYPES)
        Get
            Return New List(Of DB_TYPES) From {DB_TYPES.Sqlite}
        End Get
    End Property
    Protected Overrides Function GetMigrationVersion() As Integer
        Return Version
    End Function
    Protected Overrides Function RunMigration(iDbVersion As Integer, ByRef sErr As String) As Boolean
        StepsRun.Add(iDbVersion)
        Return iDbVersion <> FailAt
    End Function
End Class
