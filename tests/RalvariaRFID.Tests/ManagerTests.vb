' Each test starts an RFIDRun, which is a running cRFIDManager. It loads reader records through
' it, drives a simulated device or tag field, and polls with RFIDRun.WaitFor until the manager's
' state or the collected events match. GetReaderState is read as 1 connected, 0 disconnected, and
' -1 for a reader the manager does not hold. Disposing the run closes the reader threads before
' the device is disposed.
Imports Impinj.OctaneSdk
Imports nsAlienRFID2

''' <summary>The manager's reader operations as the service calls them.</summary>
Public Class ManagerTests

    <Fact>
    Public Sub ReaderStateAndTagsInField()
        ' The field for this address is opened before the reader is loaded.
        Dim field = ReaderField.Open("127.0.0.4")
        Using run As New RFIDRun()
            run.Load(RFIDRun.ReaderInfo(70, RFID_READER_TYPES.IMPINJ, "127.0.0.4", RFIDRun.Antenna(70, 1, 2, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.IMPINJ)))
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(70, "") = 1))
            ' Reader 71 was never loaded, so its state is -1.
            Assert.Equal(-1, run.Manager.GetReaderState(71, ""))
            field.AddTag("E2000000BEEF", 1)
            Assert.True(RFIDRun.WaitFor(Function() run.ScannedTag("E2000000BEEF").Count = 1))
            ' After the same tag is added again, the manager's in-field list counts it as seen
            ' twice.
            field.AddTag("E2000000BEEF", 1)
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetTagsInFieldForReader(70).Any(Function(t) t.sTagNo = "E2000000BEEF" AndAlso t.iTimesSeenCount = 2)))
        End Using
    End Sub

    <Fact>
    Public Sub TagMasterGateIsLoweredOrVended()
        Using dev As New TagMasterDevice("admin", "pw"), run As New RFIDRun()
            ' No antennas are given; the relay calls name port 1 directly.
            Dim info = RFIDRun.ReaderInfo(72, RFID_READER_TYPES.TAGMASTER_XT_3, dev.Address)
            info.sUsername = "admin" : info.sPassword = "pw"
            run.Load(info)
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(72, "") = 1))
            run.Manager.NotifyReaderToActuateRelay(False, 72, 1, -1)
            Assert.True(RFIDRun.WaitFor(Function() dev.GateCommands.Count = 1))
            run.Manager.NotifyReaderToActuateRelay(True, 72, 1, -1)
            Assert.True(RFIDRun.WaitFor(Function() dev.GateCommands.Count = 2))
            ' Lowering (False) then vending (True) reach the gate in call order.
            Assert.Equal({"Lower", "Vend"}, dev.GateCommands.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub TagFromAnUnmappedAntennaIsDroppedWithAnAlarm()
        Using dev As New ProtracDevice("127.0.0.5"), run As New RFIDRun()
            ' This Protrac reader has no antenna records, so port 1 is unmapped.
            run.Load(RFIDRun.ReaderInfo(73, RFID_READER_TYPES.PROTRAC, "127.0.0.5"))
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(73, "") = 1))
            dev.PresentTag(555, 50, 1)
            ' The alarm names both the reader and the antenna port.
            Assert.True(RFIDRun.WaitFor(Function() run.Alarms.Any(Function(a) a.Contains("RFID Reader ID: 73 Antenna Port: 1"))))
            ' The 2500 ms wait matches the 2500 passed to cRFIDManager in RFIDRun. After it, the
            ' tag must still be absent from TagsScanned.
            Threading.Thread.Sleep(2500)
            Assert.Empty(run.ScannedTag("555"))
        End Using
    End Sub

    <Fact>
    Public Sub ReaderThatStopsAnsweringIsReportedDisconnected()
        Using dev As New TagMasterDevice("admin", "pw"), run As New RFIDRun()
            Dim info = RFIDRun.ReaderInfo(74, RFID_READER_TYPES.TAGMASTER_XT_3, dev.Address)
            info.sUsername = "admin" : info.sPassword = "pw"
            run.Load(info)
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(74, "") = 1))
            Dim alarms As New List(Of String)
            AddHandler run.Reader(74).RFIDAlarm, Sub(sDesc, sSource) RFIDRun.Collect(alarms, {sDesc})
            ' Once the device stops answering, the state drops to 0 and the reader raises an
            ' RFIDAlarm containing "Reader is offline".
            dev.Answering = False
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(74, "") = 0))
            Assert.True(RFIDRun.WaitFor(Function() alarms.Any(Function(a) a.Contains("Reader is offline"))))
        End Using
    End Sub

    <Fact>
    Public Sub ReloadFromTheDatabaseAddsUpdatesAndRemovesReaders()
        Dim field = ReaderField.Open("127.0.0.10")
        ReaderField.Open("127.0.0.11")
        Using run As New RFIDRun()
            ' The first Load creates both readers. The second lists only 75, now on door 32, so
            ' nothing new is created, 76 is removed (-1) and 75 is updated in place.
            Dim created = run.Load(RFIDRun.ReaderInfo(75, RFID_READER_TYPES.IMPINJ, "127.0.0.10", RFIDRun.Antenna(75, 1, 30, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.IMPINJ)),
                                   RFIDRun.ReaderInfo(76, RFID_READER_TYPES.IMPINJ, "127.0.0.11", RFIDRun.Antenna(76, 1, 31, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.IMPINJ)))
            Assert.Equal(2, created.Count)
            Dim again = run.Load(RFIDRun.ReaderInfo(75, RFID_READER_TYPES.IMPINJ, "127.0.0.10", RFIDRun.Antenna(75, 1, 32, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.IMPINJ)))
            Assert.Empty(again)
            Assert.Equal(-1, run.Manager.GetReaderState(76, ""))
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(75, "") = 1))
            field.AddTag("E2000000C0DE", 1)
            Assert.True(RFIDRun.WaitFor(Function() run.ScannedTag("E2000000C0DE").Count > 0))
            ' The scanned tag carries the updated door 32, not the original 30.
            Assert.Equal(32, run.ScannedTag("E2000000C0DE")(0).LocationID)
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectedAndRemovedReadersDoNotHoldBackDoorMovements()
        Dim field = AlienField.Open("127.0.0.1:23300")
        ' Exit antenna on port 2, door 33, read as trend (bTrend True). Its user name and password
        ' come from the field.
        Dim alien = RFIDRun.ReaderInfo(77, RFID_READER_TYPES.ALIEN, "127.0.0.1", RFIDRun.Antenna(77, 2, 33, RFID_ENTRY_MODE.MODE_EXIT, RFID_READER_TYPES.ALIEN, True))
        alien.iTCPPort = 23300 : alien.sUsername = field.UserName : alien.sPassword = field.Password
        Using dev As New ProtracDevice("127.0.0.12"), run As New RFIDRun()
            run.Load(alien, RFIDRun.ReaderInfo(78, RFID_READER_TYPES.PROTRAC, "127.0.0.12", RFIDRun.Antenna(78, 1, 34, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.PROTRAC)))
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(77, "") = 1 AndAlso run.Manager.GetReaderState(78, "") = 1))
            run.Manager.NotifyReadersDisconnect(78)
            ' The disconnect takes effect at once: state 0 is read without WaitFor.
            Assert.Equal(0, run.Manager.GetReaderState(78, ""))
            ' Stamped 5 s in the past, the tag still yields a door movement while reader 78 is
            ' disconnected and before it is removed.
            field.AddTag("E2000000D00D", 1, 50, DateTime.Now.AddSeconds(-5))
            Assert.True(RFIDRun.WaitFor(Function() run.DoorTag("E2000000D00D") IsNot Nothing))
            run.Manager.NotifyReadersRemoval(78)
            Assert.Equal(-1, run.Manager.GetReaderState(78, ""))
        End Using
    End Sub
End Class
