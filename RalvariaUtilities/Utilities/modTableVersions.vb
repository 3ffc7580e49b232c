Namespace Utilities

    Public Module modTableVersions
        ''' <summary>
        ''' Records the synced version of a local table in the versions table (name, version), adding
        ''' its row when missing. "" marks a table to be synced from the start (it was built anew).
        ''' Runs on conn/trans when given, else on a connection of its own. False on failure.
        ''' </summary>
        Public Function SetTableVersion(sTable As String, sVersion As String, db As cDb, conn As DbConnection, trans As DbTransaction) As Boolean
            Dim bOwn As Boolean = (conn Is Nothing)
            Try
                If bOwn Then
                    conn = db.CreateDbConnection("")
                    conn.Open()
                End If
                Using cmd As DbCommand = db.NewDbCommand("UPDATE versions SET version = @version WHERE name = @name", conn, trans)
                    cmd.Parameters.Add(db.NewDbParameter("@version", DbType.String, sVersion))
                    cmd.Parameters.Add(db.NewDbParameter("@name", DbType.String, sTable))
                    If cmd.ExecuteNonQuery() = 0 Then
                        cmd.CommandText = "INSERT INTO versions (name, version) VALUES (@name, @version)"
                        cmd.ExecuteNonQuery()
                    End If
                End Using
                Return True
            Catch ex As Exception
                Return False
            Finally
                If bOwn AndAlso conn IsNot Nothing Then conn.Dispose()
            End Try
        End Function
    End Module

End Namespace
