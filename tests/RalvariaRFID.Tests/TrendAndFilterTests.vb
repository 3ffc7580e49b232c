' Drives the RFID manager through simulated Alien and Protrac readers and checks which reads it
' reports. Plain reads of one tag are reduced according to the filter mode. Trend reads on an
' entry side and an exit side at one location become a single door movement, and its side is read
' from lAntennaModes(0). Each live test waits for reader state 1 before presenting any tag.
' ProtracTrendRules skips the devices and calls EvaluateProtractTrendAndProcess directly on reads
' built by hand.
Imports nsAlienRFID2

''' <summary>Plain reads filtered per reader and tag; trend reads turned into a movement through a door.</summary>
Public Class TrendAndFilterTests

    ''' <summary>
    ''' Port 1 is the entry antenna and port 2 the exit antenna, both at location 20, and bTrend is
    ''' passed to both. The TCP port and credentials come from the opened field, so the reader
    ''' connects to it.
    ''' </summary>
    Private Function AlienReader(iId As Integer, field As AlienField, iPort As Integer, bTrend As Boolean) As RFIDReaderInfo
        Dim info = RFIDRun.ReaderInfo(iId, RFID_READER_TYPES.ALIEN, "127.0.0.1", RFIDRun.Antenna(iId, 1, 20, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.ALIEN, bTrend),
                                      RFIDRun.Antenna(iId, 2, 20, RFID_ENTRY_MODE.MODE_EXIT, RFID_READER_TYPES.ALIEN, bTrend))
        info.iTCPPort = iPort : info.sUsername = field.UserName : info.sPassword = field.Password
        Return info
    End Function

    <Theory>
    <InlineData(RFID_FILTER_MODE.FIRST_SCAN, "40")>
    <InlineData(RFID_FILTER_MODE.LAST_SCAN, "60")>
    <InlineData(RFID_FILTER_MODE.HIGHEST_RSSI, "90")>
    <InlineData(RFID_FILTER_MODE.NONE, "40,90,60")>
    Public Sub FilterModePicksTheReadsReported(mode As RFID_FILTER_MODE, sRssis As String)
        ' The port and the reader id are both offset by the mode's value.
        Dim iPort As Integer = 23100 + mode
        Dim field = AlienField.Open("127.0.0.1:" & iPort)
        Using run As New RFIDRun(mode)
            run.Load(AlienReader(40 + mode, field, iPort, False))
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(40 + mode, "") = 1))
            Dim dt = DateTime.Now
            ' Three reads arrive oldest first: RSSI 40 is the first scan, 60 the last and 90 the
            ' highest. Each InlineData row expects one of these, and NONE expects all three in
            ' scan order.
            field.AddTag("E2FF0001", 0, 40, dt.AddSeconds(-3))
            field.AddTag("E2FF0001", 0, 90, dt.AddSeconds(-2))
            field.AddTag("E2FF0001", 0, 60, dt.AddSeconds(-1))
            Assert.True(RFIDRun.WaitFor(Function() run.ScannedTag("E2FF0001").Count > 0))
            ' Waits past the first report so that any further reports for the tag are counted
            ' before the comparison.
            Threading.Thread.Sleep(2500)
            Assert.Equal(sRssis, String.Join(",", run.ScannedTag("E2FF0001").Select(Function(r) r.RSSI)))
        End Using
    End Sub

    ''' <summary>Reads on the entry antenna (port 1) and the exit antenna (port 2), seconds before now.</summary>
    <Theory>
    <InlineData("1,1,1,2,2,2", RFID_ENTRY_MODE.MODE_EXIT)>
    <InlineData("2,2,2,1,1,1", RFID_ENTRY_MODE.MODE_ENTRY)>
    <InlineData("2,2,2", RFID_ENTRY_MODE.MODE_EXIT)>
    Public Sub AlienTrendGivesTheDirectionThroughTheDoor(sPorts As String, expected As RFID_ENTRY_MODE)
        ' Offset by the text's length: "1,1,1,2,2,2" has 11 characters, giving port 23211 and
        ' reader 61, and "2,2,2" gives port 23205 and reader 55.
        Dim iPort As Integer = 23200 + sPorts.Length
        Dim field = AlienField.Open("127.0.0.1:" & iPort)
        Using run As New RFIDRun()
            run.Load(AlienReader(50 + sPorts.Length, field, iPort, True))
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(50 + sPorts.Length, "") = 1))
            Dim ports = sPorts.Split(","c)
            Dim dt = DateTime.Now.AddSeconds(-6)
            For i As Integer = 0 To ports.Length - 1
                ' The antenna index is the port less 1. Reads 0 to 2 fall at 0, 100 and 200 ms and
                ' reads 3 to 5 at 2000, 2100 and 2200 ms, leaving a 1.8 s gap. Each row expects
                ' the side of the later group.
                field.AddTag("E2DD0001", CInt(ports(i)) - 1, 50, dt.AddMilliseconds(If(i < 3, i * 100, 1700 + i * 100)))
            Next
            Assert.True(RFIDRun.WaitFor(Function() run.DoorTag("E2DD0001") IsNot Nothing))
            Assert.Equal(20, run.DoorTag("E2DD0001").LocationID)
            Assert.Equal(CInt(expected), run.DoorTag("E2DD0001").lAntennaModes(0))
        End Using
    End Sub

    ''' <summary>An entry receiver and an exit receiver at one door hear the tag's numbered broadcasts.</summary>
    <Theory>
    <InlineData(False, RFID_ENTRY_MODE.MODE_EXIT)>
    <InlineData(True, RFID_ENTRY_MODE.MODE_ENTRY)>
    Public Sub ProtracTrendGivesTheDirectionThroughTheDoor(bExitFirst As Boolean, expected As RFID_ENTRY_MODE)
        ' Each case uses its own pair of addresses and reader ids (60/61 or 62/63). The entry
        ' reader is at sBase and the exit reader at sExit, both at location 21.
        Dim sBase As String = If(bExitFirst, "127.0.0.6", "127.0.0.8")
        Dim sExit As String = If(bExitFirst, "127.0.0.7", "127.0.0.9")
        Dim iId As Integer = If(bExitFirst, 60, 62)
        Using devIn As New ProtracDevice(sBase), devOut As New ProtracDevice(sExit), run As New RFIDRun()
            run.Load(RFIDRun.ReaderInfo(iId, RFID_READER_TYPES.PROTRAC, sBase, RFIDRun.Antenna(iId, 1, 21, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.PROTRAC, True)),
                     RFIDRun.ReaderInfo(iId + 1, RFID_READER_TYPES.PROTRAC, sExit, RFIDRun.Antenna(iId + 1, 1, 21, RFID_ENTRY_MODE.MODE_EXIT, RFID_READER_TYPES.PROTRAC, True)))
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(iId, "") = 1 AndAlso run.Manager.GetReaderState(iId + 1, "") = 1))
            Dim first = If(bExitFirst, devOut, devIn), second = If(bExitFirst, devIn, devOut)
            ' Sequence numbers rise across both devices: 10 to 12 on the first side, then 13 to 15
            ' on the second after a 600 ms pause. The expected side is always the second device's.
            For seq As Byte = 10 To 12
                first.PresentTag(4242, 60, seq)
            Next
            Threading.Thread.Sleep(600)
            For seq As Byte = 13 To 15
                second.PresentTag(4242, 60, seq)
            Next
            Assert.True(RFIDRun.WaitFor(Function() run.DoorTag("4242") IsNot Nothing))
            Assert.Equal(CInt(expected), run.DoorTag("4242").lAntennaModes(0))
        End Using
    End Sub

    ''' <summary>
    ''' Protrac reads of one tag as the pass hands them to the trend evaluation, half a second apart: sequence and side
    ''' (E entry, X exit). The answer is the side reported, or "" for no movement.
    ''' </summary>
    <Theory>
    <InlineData("252E,253E,254E,255X,0X,1X", RFID_FILTER_MODE.FIRST_SCAN, TREND_EVALUATION_METHOD.CENTER_OF_MASS, False, False, "X")>
    <InlineData("10X,11X,12X,13E,14E,15E", RFID_FILTER_MODE.LAST_SCAN, TREND_EVALUATION_METHOD.CENTER_OF_MASS, False, False, "E")>
    <InlineData("10E,10X,12E,12X", RFID_FILTER_MODE.FIRST_SCAN, TREND_EVALUATION_METHOD.CENTER_OF_MASS, False, True, "")>
    <InlineData("10X,11X,12X", RFID_FILTER_MODE.FIRST_SCAN, TREND_EVALUATION_METHOD.HIGH_SEQUENCE, False, False, "X")>
    <InlineData("10E,11E,12E", RFID_FILTER_MODE.FIRST_SCAN, TREND_EVALUATION_METHOD.HIGH_SEQUENCE, True, False, "")>
    Public Sub ProtracTrendRules(sReads As String, filter As RFID_FILTER_MODE, method As TREND_EVALUATION_METHOD, bBothSides As Boolean, bThreshold As Boolean, sExpected As String)
        ' No readers are loaded; the manager is built only to run the trend rules. Its 500 ms
        ' trend interval matches the spacing of the reads below.
        Dim manager As New cRFIDManager(Nothing, 0, filter, Nothing, 2500, iTrendIntervalMs:=500, bTrendRequireScanFromBothSides:=bBothSides, iTrendEvaluationMethod:=method)
        Dim dt = DateTime.Now
        ' In each entry the number is the sequence and the letter is the side, and entry i is
        ' stamped i × 500 ms after now. The first row runs 252 to 255 and then 0 and 1, and still
        ' expects X, so the wrapped numbers count as later than 255.
        Dim lra = sReads.Split(","c).Select(Function(s, i) New RecentActivity With {.TagNo = "4242", .RSSI = 60, .TagSequence = CInt(s.TrimEnd("E"c, "X"c)), .TimeStamp = dt.AddMilliseconds(i * 500),
                                                .lAntennaModes = New List(Of Integer) From {If(s.EndsWith("E"), RFID_ENTRY_MODE.MODE_ENTRY, RFID_ENTRY_MODE.MODE_EXIT)}}).ToList()
        Dim ra = manager.EvaluateProtractTrendAndProcess(lra, "", bThreshold)
        ' When no movement is found the call returns Nothing, which is compared as "".
        Assert.Equal(sExpected, If(ra Is Nothing, "", If(ra.lAntennaModes(0) = RFID_ENTRY_MODE.MODE_ENTRY, "E", "X")))
    End Sub

    <Fact>
    Public Sub ProtracTagHeardWithoutSignalGivesNoMovementAndHoldsBackNoOther()
        Using devIn As New ProtracDevice("127.0.0.13"), devOut As New ProtracDevice("127.0.0.14"), run As New RFIDRun()
            run.Load(RFIDRun.ReaderInfo(64, RFID_READER_TYPES.PROTRAC, "127.0.0.13", RFIDRun.Antenna(64, 1, 22, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.PROTRAC, True)),
                     RFIDRun.ReaderInfo(65, RFID_READER_TYPES.PROTRAC, "127.0.0.14", RFIDRun.Antenna(65, 1, 22, RFID_ENTRY_MODE.MODE_EXIT, RFID_READER_TYPES.PROTRAC, True)))
            Assert.True(RFIDRun.WaitFor(Function() run.Manager.GetReaderState(64, "") = 1 AndAlso run.Manager.GetReaderState(65, "") = 1))
            ' Tag 777 is heard on both sides with signal 0 before tag 4343 is heard with signal
            ' 60. 4343 must still come out as a movement, while 777 never does.
            devIn.PresentTag(777, 0, 30)
            devOut.PresentTag(777, 0, 31)
            devIn.PresentTag(4343, 60, 10)
            devOut.PresentTag(4343, 60, 11)
            Assert.True(RFIDRun.WaitFor(Function() run.DoorTag("4343") IsNot Nothing))
            Assert.Null(run.DoorTag("777"))
        End Using
    End Sub
End Class
