''' <summary>
''' Checks AlarmQueue against a fresh SQLite database. One test stores a plain alarm and a panic
''' alarm, then compares the stored rows with the alarms passed to the AlarmIsAvailable event. The
''' other shows a muster alarm adding a row for its user to alerts_muster_activities, and a
''' cancelled muster for the same user setting that row's deleted_at.
''' </summary>
Public Class AlarmQueueTests

    <Fact>
    Public Sub AlarmAndPanicAlarmAreStoredAndRaised()
        Dim db = NewDb()
        Dim aq As New AlarmQueue(db, Settings())
        Dim lstRaised As New List(Of AlarmActivityData)
        ' The handler gathers every batch the queue raises, so their ids can later be compared in
        ' order with the ids of the stored rows.
        AddHandler aq.AlarmIsAvailable, Sub(lst, iCount) lstRaised.AddRange(lst)
        Assert.True(aq.AddNewAlarm("Reader 3 stopped reading", "Reader 3", modAlarms.ALARM_SOURCE_TYPE.RFID))
        Assert.True(aq.AddNewPanicAlarm("Panic button pressed", "Handheld 2", 4, 5, 1, "45.5,-122.6"))
        aq.Close()

        Dim dr = Rows(db, "SELECT * FROM alarm_activities ORDER BY id")
        Assert.Equal(2, dr.Count)
        Assert.Equal({CInt(dr(0)("id")), CInt(dr(1)("id"))}, lstRaised.Select(Function(a) a.id))
        ' The plain alarm, queued as RFID, is stored with source type 0, and the panic alarm with
        ' 4.
        Assert.Equal({0, 4}, {CInt(dr(0)("source_type")), CInt(dr(1)("source_type"))})
        Assert.Equal({"", "45.5,-122.6"}, {CStr(dr(0)("gps_location")), CStr(dr(1)("gps_location"))})
        ' The first of the panic alarm's three numbers, 4, is expected in reader_id.
        Assert.Equal(4, CInt(dr(1)("reader_id")))
    End Sub

    <Fact>
    Public Sub MusterAddsItsUserAndCancelledMusterRemovesIt()
        Dim db = NewDb()
        Dim aq As New AlarmQueue(db, Settings())
        aq.AddNewAlarm("Muster started", "Muster site 1", modAlarms.ALARM_SOURCE_TYPE.MUSTER, 7)
        ' MAX(id) picks the muster alarm just stored, which the new muster row must point at
        ' through alert_id.
        Dim iAlarmId = CInt(Rows(db, "SELECT MAX(id) AS id FROM alarm_activities")(0)("id"))
        Dim dr = Rows(db, "SELECT * FROM alerts_muster_activities")
        Assert.Equal(1, dr.Count)
        Assert.Equal({iAlarmId, 7}, {CInt(dr(0)("alert_id")), CInt(dr(0)("user_id"))})
        Assert.True(IsDBNull(dr(0)("deleted_at")))

        ' The cancel for the same user 7 marks the existing row, and the check reads that first
        ' row again.
        aq.AddNewAlarm("Muster cancelled", "Muster site 1", modAlarms.ALARM_SOURCE_TYPE.MUSTER_CANCELLED, 7)
        aq.Close()
        Assert.False(IsDBNull(Rows(db, "SELECT * FROM alerts_muster_activities")(0)("deleted_at")))
    End Sub

End Class
