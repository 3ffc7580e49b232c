' Collects alarm records in an in-memory queue and saves them to the database in batches, one
' transaction per batch. AddNewAlarm and AddNewPanicAlarm enqueue a record and try to start a save
' run right away. A five-second timer also starts a run, so anything left over is retried later. A
' run inserts queued alarms in order and, for muster source types, adds or soft-deletes muster
' rows in the same transaction. On success it raises AlarmIsAvailable with the saved records; on
' failure it rolls back and puts the batch back at the head of the queue.
Imports System.Threading
Imports System.Data.Common
Imports System.Collections.Concurrent
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Public Class AlarmQueue
    ''' <summary>
    ''' Raised from the Finally block of a save run, after the connection is closed, on whichever
    ''' thread ran it: the timer thread or a caller of an AddNew method. The second argument is
    ''' always the list's own count.
    ''' </summary>
    Event AlarmIsAvailable(lstAlarms As List(Of AlarmActivityData), iQueueCount As Integer)
    ''' <summary>
    ''' Shared by the enqueueing methods and the save loop. All access goes through SyncLock on this
    ''' object.
    ''' </summary>
    Private m_alarmQueue As New Queue(Of AlarmActivityData)
    Private m_db As cDb = Nothing
    Private m_settings As XPressEntry.cSettingsVariables = Nothing
    Private m_writeLogDelegate As Logging.WriteLogDelegate = AddressOf Logging.DatabaseLogger.AddToDatabaseLog

    ''' <summary>
    ''' Each command is built lazily on first use and then reused. Each run opens a new connection,
    ''' so the commands are given the current connection and transaction on every call.
    ''' </summary>
    Private ds_ServerLogInsert As DbCommand = Nothing
    Private ds_AlarmMusterInsert As DbCommand = Nothing
    Private ds_AlarmMusterUpdate As DbCommand = Nothing

    Public tmr_alarmQueue As Threading.Timer = Nothing
    Public tmr_unprocessedAlarms As Threading.Timer = Nothing

    ''' <summary>
    ''' Makes sure only one save run executes at a time; a call that finds a run in progress returns
    ''' at once.
    ''' </summary>
    Private ReadOnly bProcessingLock As New Object
    Private bProcessing As Boolean = False

    ''' <summary>
    ''' Always returns True, even if the later save fails. The alarm is queued and saved by this
    ''' call's run or a later one.
    ''' </summary>
    Public Function AddNewPanicAlarm(ByVal sDescription As String, ByVal sSource As String, ByVal iReaderID As Integer, ByVal iDoorID As Integer, ByVal iEntryExit As Integer, ByVal sLocation As String) As Boolean
        Dim al As New AlarmActivityData
        al.source = sSource
        al.source_type = modAlarms.ALARM_SOURCE_TYPE.PANIC
        al.description = sDescription
        al.timestamp = cDb.UtcNowForDBInsert()
        al.reader_id = iReaderID
        al.door_id = iDoorID
        al.enter_exit = iEntryExit
        al.gps_location = sLocation
        SyncLock m_alarmQueue
            m_alarmQueue.Enqueue(al)
        End SyncLock
        ProcessNextAlarmQueueIfPossible()
        Return True
    End Function

    ''' <summary>
    ''' The default user id of -1 makes the save loop skip the muster insert or delete for this
    ''' alarm.
    ''' </summary>
    Public Function AddNewAlarm(ByVal sDescription As String, ByVal sSource As String, ByVal iSourceType As modAlarms.ALARM_SOURCE_TYPE, Optional ByVal iUserId As Integer = -1) As Boolean
        Dim al As New AlarmActivityData
        al.source = sSource
        al.source_type = iSourceType
        al.description = sDescription
        al.user_id = iUserId
        al.timestamp = cDb.UtcNowForDBInsert()
        SyncLock m_alarmQueue
            m_alarmQueue.Enqueue(al)
        End SyncLock
        ProcessNextAlarmQueueIfPossible()
        Return True
    End Function

    Public Sub New(ByVal db As cDb, ByVal settings As XPressEntry.cSettingsVariables)
        m_db = db
        m_settings = settings

        CreateAlarmQueueTimer()
    End Sub

    Private Sub CreateAlarmQueueTimer()
        If tmr_alarmQueue Is Nothing Then
            ' The first tick comes after 5000 ms and then every 5000 ms. Alarms that could not be
            ' saved, or that were queued while another run held the flag, are retried here.
            tmr_alarmQueue = New Threading.Timer(Sub(state) ProcessNextAlarmQueueIfPossible(), Nothing, 5000, 5000)
        End If
    End Sub

    Public Sub ProcessNextAlarmQueueIfPossible()
        SyncLock bProcessingLock
            ' A concurrent caller does not wait. Its alarm stays queued for the timer's next tick.
            If bProcessing Then
                Return
            End If

            bProcessing = True
        End SyncLock

        Dim bSuccess As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Dim lstAlarmsInserted As New List(Of AlarmActivityData)

        Dim sErr As String = ""
        Dim iLastInsertedId As Integer = -1

        Try
            SyncLock m_alarmQueue
                ' Returning before opening a connection leaves bSuccess True and the list empty,
                ' so Finally neither raises the event nor logs.
                If m_alarmQueue.Count = 0 Then
                    Exit Try
                End If
            End SyncLock

            conn = m_db.CreateDbConnection("")
            conn.Open()

            trans = conn.BeginTransaction

            ' The queue stays locked for the whole batch, so AddNew calls block until it finishes.
            ' Alarms added after that wait for the next run.
            SyncLock m_alarmQueue
                Do While m_alarmQueue.Count > 0 AndAlso bSuccess <> False
                    ' The alarm is only peeked, not dequeued, until its insert succeeds. A failed
                    ' alarm stays at the head, and the loop condition stops the batch.
                    Dim al As AlarmActivityData = m_alarmQueue.Peek()
                    bSuccess = ProcessAlarmQueueInsertion(al, conn, trans, iLastInsertedId, sErr)

                    If bSuccess Then
                        If al.user_id > -1 Then
                            ' The literals 1 and 3 match ALARM_SOURCE_TYPE.MUSTER and
                            ' MUSTER_CANCELLED. The muster calls' Boolean results are not checked,
                            ' so they do not affect bSuccess.
                            If (al.source_type = 1) Then
                                ProcessMusterAlertInsertion(al, conn, trans, iLastInsertedId)
                            ElseIf (al.source_type = 3) Then
                                ProcessMusterAlertDeletion(al, conn, trans)
                            End If
                        End If
                        ' The identity read right after the insert becomes the record's id. The
                        ' event's consumers see this value.
                        al.id = iLastInsertedId
                        lstAlarmsInserted.Add(al)
                        m_alarmQueue.Dequeue()
                    Else
                        m_writeLogDelegate("Error Inserting Alarm:" & sErr, Logging.LOG_TYPE.ERROR_, Logging.LOG_SOURCE.SERVER)
                    End If
                Loop
            End SyncLock

            ' Commit only if every insert attempted in this run succeeded. A rolled-back batch goes
            ' back to the head of the queue.
            If bSuccess = False Then
                ' Example: the queue holds A, B and C. A inserts, then B fails. The list is [A],
                ' while B and C are still queued. Rollback undoes A, and the requeue restores the
                ' order A, B, C.
                If Not trans Is Nothing Then
                    trans.Rollback()
                End If
                RequeueRolledBack(lstAlarmsInserted)
            Else
                If Not trans Is Nothing Then
                    trans.Commit()
                End If
            End If
        Catch ex As Exception
            ' An exception can happen before the transaction exists, for example in conn.Open.
            ' Then trans is Nothing, the list is empty, and only the log entry results.
            bSuccess = False
            sErr = "Exception if ProcessNextAlarmQueueIfPossible: " & GetExceptionText(ex, 25)
            If Not trans Is Nothing Then
                trans.Rollback()
            End If
            ' Alarms dequeued before the exception are in the list and go back to the head. Alarms
            ' not yet dequeued never left the queue.
            RequeueRolledBack(lstAlarmsInserted)
        Finally
            If Not trans Is Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If

            If bSuccess AndAlso lstAlarmsInserted.Count > 0 Then
                RaiseEvent AlarmIsAvailable(lstAlarmsInserted, lstAlarmsInserted.Count)
            ElseIf bSuccess = False Then
                Logging.DatabaseLogger.AddToDatabaseLog("Error in Alarm Processing: " & sErr, Logging.LOG_TYPE.ERROR_, Logging.LOG_SOURCE.SERVER)
            End If

            ' Cleared last, after the event and the log, so a new run cannot start while this one
            ' still holds the connection or is raising the event.
            SyncLock bProcessingLock
                bProcessing = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Puts the alarms of a rolled-back batch back at the head of the queue, in their order, so
    ''' a later run saves them.
    ''' </summary>
    Private Sub RequeueRolledBack(lstRolledBack As List(Of AlarmActivityData))
        SyncLock m_alarmQueue
            ' Copies the remaining items before clearing, so the rolled-back alarms can be placed
            ' ahead of them.
            Dim lstRest As New List(Of AlarmActivityData)(m_alarmQueue)
            m_alarmQueue.Clear()
            For Each al In lstRolledBack.Concat(lstRest)
                m_alarmQueue.Enqueue(al)
            Next
        End SyncLock
        ' Clearing the caller's list keeps the rolled-back alarms out of the AlarmIsAvailable
        ' event in Finally.
        lstRolledBack.Clear()
    End Sub

    Private Function ProcessAlarmQueueInsertion(ByVal le As AlarmActivityData, conn As DbConnection, ByVal trans As DbTransaction, ByRef iLastInsertedId As Integer, ByRef sErr As String) As Boolean
        Dim bInserted As Boolean = False

        Try
            If ds_ServerLogInsert Is Nothing Then
                ds_ServerLogInsert = m_db.NewDbCommand("INSERT INTO alarm_activities (description,source,timestamp,updated_at,created_at,source_type,reader_id,door_id,enter_exit,gps_location) VALUES(@description,@source,@timestamp,@updated_at,@created_at,@source_type,@reader_id,@door_id,@enter_exit,@gps_location)", conn)
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("description", DbType.String, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("source", DbType.String, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("source_type", DbType.Int32, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("timestamp", DbType.DateTime2, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("updated_at", DbType.DateTime2, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("created_at", DbType.DateTime2, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("reader_id", DbType.Int32, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("door_id", DbType.Int32, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("enter_exit", DbType.Int32, Nothing))
                ds_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("gps_location", DbType.String, Nothing))
            End If

            ds_ServerLogInsert.Connection = conn
            ds_ServerLogInsert.Transaction = trans

            ds_ServerLogInsert.Parameters("description").Value = le.description
            ds_ServerLogInsert.Parameters("source").Value = le.source
            ds_ServerLogInsert.Parameters("source_type").Value = le.source_type
            ds_ServerLogInsert.Parameters("timestamp").Value = le.timestamp
            ds_ServerLogInsert.Parameters("updated_at").Value = cDb.UtcNowForDBInsert()
            ds_ServerLogInsert.Parameters("created_at").Value = cDb.UtcNowForDBInsert()
            ds_ServerLogInsert.Parameters("reader_id").Value = le.reader_id
            ds_ServerLogInsert.Parameters("door_id").Value = le.door_id
            ds_ServerLogInsert.Parameters("enter_exit").Value = le.enter_exit
            ds_ServerLogInsert.Parameters("gps_location").Value = If(le.gps_location, "")

            ' execute an INSERT query
            Dim iChanged As Integer = ds_ServerLogInsert.ExecuteNonQuery
            ' Reads the identity on the same connection and transaction as the insert, so it
            ' refers to the row just written.
            iLastInsertedId = m_db.ExecuteScalarQuery(modDatabase.SQL_LAST_INSERTED_IDENTITY(conn), modDatabase.g_sConn, conn, trans, sErr)

            ' Success needs both a changed row and a non-negative id. Either condition failing, or
            ' any exception, returns False and stops the batch.
            bInserted = (iChanged > 0) AndAlso (iLastInsertedId > -1)
        Catch ex As Exception
            bInserted = False
            ' The message goes back through sErr, and the caller logs it.
            sErr = "Error adding alarm: " & le.source & vbNewLine & le.description & vbNewLine & GetExceptionText(ex, 25)
        End Try

        Return bInserted
    End Function

    Private Overloads Function ProcessMusterAlertInsertion(ByVal le As AlarmActivityData, conn As DbConnection, ByVal trans As DbTransaction, ByVal iLastInsertedAlert As Integer) As Boolean
        Dim bInserted As Boolean = False

        Try
            If ds_AlarmMusterInsert Is Nothing Then
                ds_AlarmMusterInsert = m_db.NewDbCommand("INSERT INTO alerts_muster_activities (alert_id,user_id,updated_at,created_at) VALUES(@alert_id,@user_id,@updated_at,@created_at)", conn)
                ds_AlarmMusterInsert.Parameters.Add(m_db.NewDbParameter("alert_id", DbType.Int32, Nothing))
                ds_AlarmMusterInsert.Parameters.Add(m_db.NewDbParameter("user_id", DbType.Int32, Nothing))
                ds_AlarmMusterInsert.Parameters.Add(m_db.NewDbParameter("updated_at", DbType.DateTime, Nothing))
                ds_AlarmMusterInsert.Parameters.Add(m_db.NewDbParameter("created_at", DbType.DateTime, Nothing))

            End If

            ds_AlarmMusterInsert.Connection = conn
            ds_AlarmMusterInsert.Transaction = trans

            ' Links the muster row to the alarm row just inserted in the same transaction.
            ds_AlarmMusterInsert.Parameters("alert_id").Value = iLastInsertedAlert
            ds_AlarmMusterInsert.Parameters("user_id").Value = le.user_id
            ds_AlarmMusterInsert.Parameters("updated_at").Value = cDb.UtcNowForDBInsert()
            ds_AlarmMusterInsert.Parameters("created_at").Value = cDb.UtcNowForDBInsert()

            ' execute an INSERT query
            ds_AlarmMusterInsert.ExecuteNonQuery()
            m_db.ExecuteScalarQuery(m_db.SQL_LAST_INSERTED_IDENTITY(), "", conn, trans, "")

            bInserted = True
        Catch ex As Exception
            Dim msg As String = "Error adding to Alerts Muster Activities:" & ex.Message.ToString & vbCrLf & "Alert id: " & iLastInsertedAlert & vbCrLf & "User id: " & le.user_id
            bInserted = False
        End Try

        Return bInserted
    End Function

    Private Overloads Function ProcessMusterAlertDeletion(ByVal le As AlarmActivityData, conn As DbConnection, ByVal trans As DbTransaction) As Boolean
        Dim bUpdated As Boolean = False

        Try
            If ds_AlarmMusterUpdate Is Nothing Then
                ' Soft-deletes the user's open muster rows, those with no muster_activity_id, by
                ' setting deleted_at. Every such row for the user is marked, not just one.
                ds_AlarmMusterUpdate = m_db.NewDbCommand("UPDATE alerts_muster_activities SET deleted_at=@deleted_at,updated_at=@updated_at WHERE muster_activity_id IS NULL AND user_id=@user_id", conn)
                ds_AlarmMusterUpdate.Parameters.Add(m_db.NewDbParameter("user_id", DbType.Int32, Nothing))
                ds_AlarmMusterUpdate.Parameters.Add(m_db.NewDbParameter("updated_at", DbType.DateTime, Nothing))
                ds_AlarmMusterUpdate.Parameters.Add(m_db.NewDbParameter("deleted_at", DbType.DateTime, Nothing))

            End If

            ds_AlarmMusterUpdate.Connection = conn
            ds_AlarmMusterUpdate.Transaction = trans

            ds_AlarmMusterUpdate.Parameters("user_id").Value = le.user_id
            ds_AlarmMusterUpdate.Parameters("updated_at").Value = cDb.UtcNowForDBInsert()
            ds_AlarmMusterUpdate.Parameters("deleted_at").Value = cDb.UtcNowForDBInsert()

            ' execute an UPDATE query
            ds_AlarmMusterUpdate.ExecuteNonQuery()
            m_db.ExecuteScalarQuery(m_db.SQL_LAST_INSERTED_IDENTITY(), "", conn, trans, "")

            bUpdated = True
        Catch ex As Exception
            Dim msg As String = "Error adding to Alerts Muster Activities:" & ex.Message.ToString & vbCrLf & "User id: " & le.user_id
            bUpdated = False
        End Try

        Return bUpdated
    End Function

    Public Sub Close()
        If Not tmr_alarmQueue Is Nothing Then
            ' Stops further ticks before the timer is disposed. A run already under way is not
            ' stopped by this.
            tmr_alarmQueue.Change(-1, -1)
            tmr_alarmQueue.Dispose()
            tmr_alarmQueue = Nothing
        End If

        If Not tmr_unprocessedAlarms Is Nothing Then
            tmr_unprocessedAlarms.Change(-1, -1)
            tmr_unprocessedAlarms.Dispose()
            tmr_unprocessedAlarms = Nothing
        End If
    End Sub
End Class
