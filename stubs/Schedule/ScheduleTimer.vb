' Stand-in for the Schedule library's ScheduleTimer (not served by any registry): only the
' members the parts call. Jobs run on pool threads whenever their ScheduledTime comes due.
Imports System.Threading

Public Class ScheduledEventArgs
    Inherits EventArgs
    Public ReadOnly EventTime As DateTime
    Public Sub New(t As DateTime)
        EventTime = t
    End Sub
End Class

Public Class ExceptionEventArgs
    Inherits EventArgs
    Public ReadOnly [Error] As Exception
    Public ReadOnly EventTime As DateTime
    Public Sub New(t As DateTime, ex As Exception)
        EventTime = t
        [Error] = ex
    End Sub
End Class

Public Delegate Sub ScheduledEventHandler(sender As Object, e As ScheduledEventArgs)
Public Delegate Sub ExceptionEventHandler(sender As Object, e As ExceptionEventArgs)

''' <summary>
''' A repeating time: Base "BySecond", "ByMinute" or "ByHour" (also "Hourly") with Offset N runs
''' every N units; "Daily" with Offset "HH:mm[:ss]" runs once a day at that time.
''' </summary>
Public Class ScheduledTime
    Public ReadOnly Base As String
    Public ReadOnly Offset As String

    Public Sub New(sBase As String, sOffset As String)
        Base = If(sBase, "").Trim()
        Offset = If(sOffset, "").Trim()
        NextRunTime(DateTime.Now) ' throws here on an unknown base or bad offset
    End Sub

    Public Function NextRunTime(after As DateTime) As DateTime
        Select Case Base.ToLowerInvariant()
            Case "bysecond" : Return after.AddSeconds(Count())
            Case "byminute" : Return after.AddMinutes(Count())
            Case "byhour", "hourly" : Return after.AddHours(Count())
            Case "daily"
                Dim t As TimeSpan = TimeSpan.Parse(Offset)
                Dim d As DateTime = after.Date.Add(t)
                Return If(d > after, d, d.AddDays(1))
        End Select
        Throw New ArgumentException("Unknown schedule base: " & Base)
    End Function

    Private Function Count() As Integer
        Dim n As Integer = Integer.Parse(Offset)
        If n <= 0 Then Throw New ArgumentException("Schedule interval must be positive: " & Offset)
        Return n
    End Function
End Class

Public Class ScheduleTimer
    Implements IDisposable

    Public Event Elapsed As ScheduledEventHandler
    Public Event [Error] As ExceptionEventHandler

    Private Class Job
        Public Time As ScheduledTime
        Public Method As [Delegate]
        Public Args As Object()
        Public DueAt As DateTime
    End Class

    Private ReadOnly m_jobs As New List(Of Job)
    Private m_timer As Timer

    Public Sub AddJob(time As ScheduledTime, method As [Delegate], ParamArray args As Object())
        SyncLock m_jobs
            m_jobs.Add(New Job With {.Time = time, .Method = method, .Args = args, .DueAt = time.NextRunTime(DateTime.Now)})
        End SyncLock
    End Sub

    Public Sub ClearJobs()
        SyncLock m_jobs
            m_jobs.Clear()
        End SyncLock
    End Sub

    Public Sub Start()
        If m_timer Is Nothing Then m_timer = New Timer(AddressOf Tick, Nothing, 200, 200)
    End Sub

    Public Sub [Stop]()
        m_timer?.Dispose()
        m_timer = Nothing
    End Sub

    Private Sub Tick(state As Object)
        Dim now As DateTime = DateTime.Now
        Dim due As New List(Of Job)
        SyncLock m_jobs
            For Each j In m_jobs
                If j.DueAt <= now Then
                    due.Add(j)
                    j.DueAt = j.Time.NextRunTime(now)
                End If
            Next
        End SyncLock
        For Each j In due
            ThreadPool.QueueUserWorkItem(Sub() Run(j, now))
        Next
    End Sub

    Private Sub Run(j As Job, t As DateTime)
        Try
            RaiseEvent Elapsed(Me, New ScheduledEventArgs(t))
            j.Method.DynamicInvoke(If(j.Args Is Nothing OrElse j.Args.Length = 0, Nothing, j.Args))
        Catch ex As Exception
            RaiseEvent [Error](Me, New ExceptionEventArgs(t, If(ex.InnerException, ex)))
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub
End Class
