' Covers each reader type: Protrac, Alien, Impinj and TagMaster. Each test loads one reader record
' against its simulated device or tag field and waits for state 1. It then presents a tag and
' checks that TagsScanned reports it with the antenna's port, door or other fields. The Protrac
' test also calls the frame parser directly to check how it treats a trailing start byte.
Imports Impinj.OctaneSdk
Imports nsAlienRFID2

''' <summary>Each reader type connects to its device stand-in and its tags arrive as TagsScanned.</summary>
Public Class ReaderTypeTests

    <Fact>
    Public Sub ProtracTagFramesArriveAsTagsScanned()
        Using dev As New ProtracDevice("127.0.0.2"), run As New RFIDRun()
            run.Load(RFIDRun.ReaderInfo(11, RFID_READER_TYPES.PROTRAC, "127.0.0.2", RFIDRun.Antenna(11, 1, 3, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.PROTRAC)))
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(11, "") = 1))
            ' Tag id 0x12345 is 74565 in decimal, so it is reported as "74565". RSSI 77 and
            ' sequence 9 carry through, and door 3 comes from the antenna record.
            dev.PresentTag(&H12345, 77, 9)
            Assert.True(RFIDRun.WaitFor(Function() run.ScannedTag("74565").Count > 0))
            Dim ra = run.ScannedTag("74565")(0)
            Assert.Equal(77, ra.RSSI)
            Assert.Equal(9, ra.TagSequence)
            Assert.Equal(3, ra.LocationID)
        End Using
        ' A start byte alone at the end of what was read stays for the next read.
        Dim ba As Byte() = {1, 2, 3, 4, 5, ProtracRFID.PROTRAC_BYTE_VAL.RSP_START}
        ' The routine replaces ba itself, since bytes 1 to 5 are consumed and only the start byte
        ' is handed back through the argument.
        ProtracRFID.ProtracProcessBuffer(ba, New List(Of clsRFIDTag))
        Assert.Equal(New Byte() {ProtracRFID.PROTRAC_BYTE_VAL.RSP_START}, ba)
    End Sub

    <Fact>
    Public Sub AlienTagListArrivesAsTagsScanned()
        ' The Alien field listens on port 23001, which the reader record must repeat along with
        ' the field's credentials.
        Dim field = AlienField.Open("127.0.0.1:23001")
        Dim info = RFIDRun.ReaderInfo(12, RFID_READER_TYPES.ALIEN, "127.0.0.1", RFIDRun.Antenna(12, 1, 4, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.ALIEN),
                                      RFIDRun.Antenna(12, 2, 4, RFID_ENTRY_MODE.MODE_EXIT, RFID_READER_TYPES.ALIEN))
        info.iTCPPort = 23001 : info.sUsername = field.UserName : info.sPassword = field.Password
        Using run As New RFIDRun()
            run.Load(info)
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(12, "") = 1))
            ' Field antennas 0 and 1 arrive as ports 1 and 2: the field counts from zero, the
            ' reader's ports from one.
            field.AddTag("E2001111", 0)
            field.AddTag("E2002222", 1)
            Assert.True(RFIDRun.WaitFor(Function() run.ScannedTag("E2001111").Count > 0 AndAlso run.ScannedTag("E2002222").Count > 0))
            Assert.Equal(1, run.ScannedTag("E2001111")(0).iAntennaPort)
            Assert.Equal(2, run.ScannedTag("E2002222")(0).iAntennaPort)
        End Using
    End Sub

    <Fact>
    Public Sub ImpinjTagReportsArriveAsTagsScanned()
        Dim field = ReaderField.Open("127.0.0.3")
        Using run As New RFIDRun()
            ' The single antenna is exit port 2 on door 5, and the tag is added on field antenna
            ' 2.
            run.Load(RFIDRun.ReaderInfo(13, RFID_READER_TYPES.IMPINJ, "127.0.0.3", RFIDRun.Antenna(13, 2, 5, RFID_ENTRY_MODE.MODE_EXIT, RFID_READER_TYPES.IMPINJ)))
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(13, "") = 1))
            field.AddTag("E200AAAA0001", 2)
            Assert.True(RFIDRun.WaitFor(Function() run.ScannedTag("E200AAAA0001").Count > 0))
            Assert.Equal(5, run.ScannedTag("E200AAAA0001")(0).LocationID)
        End Using
    End Sub

    <Fact>
    Public Sub TagMasterLogArrivesAsTagsScanned()
        Using dev As New TagMasterDevice("admin", "tm-pass"), run As New RFIDRun()
            ' The credentials must match those the device was created with.
            Dim info = RFIDRun.ReaderInfo(14, RFID_READER_TYPES.TAGMASTER_XT_3, dev.Address, RFIDRun.Antenna(14, 1, 6, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.TAGMASTER_XT_3))
            info.sUsername = "admin" : info.sPassword = "tm-pass"
            run.Load(info)
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(14, "") = 1))
            dev.PresentTag("0000000000000000000AB123")
            Assert.True(RFIDRun.WaitFor(Function() run.ScannedTag("0000000000000000000AB123").Count > 0))
            ' Success is asserted as well as arrival, for the 24-character tag from the device's
            ' log.
            Assert.True(run.ScannedTag("0000000000000000000AB123")(0).Success)
        End Using
    End Sub
End Class
