Namespace Utilities.Logging

    ''' <summary>
    ''' The log that code without its own logger writes to: the logs table of Db once the program
    ''' sets it, else the trace output. A failed write never reaches the caller.
    ''' </summary>
    Public Module DatabaseLogger
        Public Db As cDb = Nothing

        Public Sub AddToDatabaseLog(sMsg As String, eType As LOG_TYPE, eSource As LOG_SOURCE)
            Try
                If Db Is Nothing Then
                    Trace.WriteLine($"{Date.Now:s} {eType} {eSource}: {sMsg}")
                    Return
                End If
                Db.ExecuteNonQuery("INSERT INTO logs (message, log_type, log_source, created_at) VALUES (@message, @type, @source, @created)",
                                   New List(Of DbParameter) From {Db.NewDbParameter("@message", DbType.String, sMsg), Db.NewDbParameter("@type", DbType.Int32, CInt(eType)),
                                                                  Db.NewDbParameter("@source", DbType.Int32, CInt(eSource)), Db.NewDbParameter("@created", DbType.DateTime, cDb.UtcNowForDBInsert())})
            Catch ex As Exception
                Trace.WriteLine(sMsg)
            End Try
        End Sub
    End Module

End Namespace
