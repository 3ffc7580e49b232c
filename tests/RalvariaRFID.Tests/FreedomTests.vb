''' <summary>The Freedom board driver through the manager: access list, activities, relay, activity purge.</summary>
Public Class FreedomTests

    ''' <summary>
    ''' Builds a Freedom reader with two entry antennas on door 8, pointed at the board's port with
    ''' the board's key. Returns False if state 1 (connected) is not reached within WaitFor's
    ''' default 25 s.
    ''' </summary>
    Private Function Connect(run As RFIDRun, board As FreedomBoard, iId As Integer) As Boolean
        Dim info = RFIDRun.ReaderInfo(iId, RFID_READER_TYPES.FREEDOM, "127.0.0.1", RFIDRun.Antenna(iId, 1, 8, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.FREEDOM),
                                      RFIDRun.Antenna(iId, 2, 8, RFID_ENTRY_MODE.MODE_ENTRY, RFID_READER_TYPES.FREEDOM))
        info.iTCPPort = board.Port : info.sPassword = "b0ard-key"
        run.Load(info)
        Return RFIDRun.WaitFor(Function() run.Manager.GetReaderState(iId, "") = 1)
    End Function

    Private Function User(iId As Integer, sRaw As String) As RFIDUserInfo
        ' The raw badge data and the badge number are the same string.
        Return New RFIDUserInfo With {.iRFIDReaderId = iId, .sRawBadgeData = sRaw, .sBadge = sRaw}
    End Function

    <Fact>
    Public Sub BoardTakesTheAccessListAndItsActivitiesArriveAsTagsScanned()
        Using board As New FreedomBoard("b0ard-key"), run As New RFIDRun()
            Assert.True(Connect(run, board, 31))
            ' The reader 99 user is filtered out. Only the two reader 31 badges reach the board,
            ' in the order given.
            run.Manager.NotifyReaderThreadsToUpdatePersonel(New List(Of RFIDUserInfo) From {User(31, "0000000001ABCD"), User(31, "0000000003F00D"), User(99, "00000000010001")})
            Assert.True(RFIDRun.WaitFor(Function() board.Badges().Count = 2))
            Assert.Equal({"0000000001ABCD", "0000000003F00D"}, board.Badges().ToArray())
            ' The first badge is on the board's access list, the second is not. They surface on
            ' antennas 1 and 2, as tags "0x10ABCD" and "0x107777".
            board.PresentBadge("0000000001ABCD")
            board.PresentBadge("00000000017777")
            Assert.True(RFIDRun.WaitFor(Function() run.ScannedTag("0x10ABCD").Count > 0 AndAlso run.ScannedTag("0x107777").Count > 0))
            Assert.Equal(1, run.ScannedTag("0x10ABCD")(0).iAntennaPort)
            Assert.Equal(2, run.ScannedTag("0x107777")(0).iAntennaPort)
            ' Once both activities have been reported, the board's activity count is back to 0.
            Assert.Equal(0, board.ActivityCount)
        End Using
        ' The all-FF record a tag sends when it is removed is marked invalid, not thrown on.
        Dim sErr As String = ""
        Assert.False(New clsRFIDTag(Enumerable.Repeat(CByte(&HFF), 12).ToArray(), Date.Now, 7, sErr).bValid)
    End Sub

    <Fact>
    Public Sub RelayIsActuatedWithAnEncryptedCommand()
        Using board As New FreedomBoard("b0ard-key"), run As New RFIDRun()
            Assert.True(Connect(run, board, 32))
            Dim results As New List(Of Boolean)
            ' The handler keeps only the success flag of each RelayActuated event.
            AddHandler run.Reader(32).RelayActuated, Sub(id, bSuccess, bOn, iPort, sErr) results.Add(bSuccess)
            run.Manager.NotifyReaderToActuateRelay(True, 32, 2, -1)
            Assert.True(RFIDRun.WaitFor(Function() results.Count > 0))
            Assert.True(results(0))
            ' Switching port 2 on reaches the board, after decryption, as exactly one "on=2"
            ' command.
            Assert.Equal({"on=2"}, board.RelayCommands.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub DeleteActivitiesDownloadsThenClearsTheActivityArea()
        Using board As New FreedomBoard("b0ard-key"), run As New RFIDRun()
            Assert.True(Connect(run, board, 33))
            ' The access list is loaded first, so the delete has real data to preserve.
            run.Manager.NotifyReaderThreadsToUpdatePersonel(New List(Of RFIDUserInfo) From {User(33, "0000000001ABCD")})
            Assert.True(RFIDRun.WaitFor(Function() board.Badges().Count = 1))
            Dim messages As New List(Of String)
            AddHandler run.Reader(33).RFIDMessage, Sub(lt, sMsg, sIP, iType, iId) RFIDRun.Collect(messages, {sMsg})
            run.Manager.NotifyReadersToDeleteActivities(33)
            Assert.True(RFIDRun.WaitFor(Function() messages.Any(Function(m) m.Contains("Successfully deleted activities"))))
            Dim mem = board.Memory()
            ' After the delete, bytes 16 to 22 (seven bytes) still hold the badge, while every
            ' byte from offset 128 on is 0xFF.
            Assert.Equal("0000000001ABCD", BitConverter.ToString(mem, 16, 7).Replace("-", ""))
            Assert.True(mem.Skip(128).All(Function(b) b = &HFF))
        End Using
    End Sub

    <Fact>
    Public Sub PagesAreWrittenWhereTheirNumbersSay()
        Using board As New FreedomBoard("")
            ' Page 200 starts at 200 * 128 = 25600. Its first and last bytes are set to 0x12 and
            ' 0x34 in an otherwise all-0xFF image, so a misplaced or truncated write shows.
            Dim image = Enumerable.Repeat(CByte(&HFF), FreedomBoard.TotalBytes).ToArray()
            image(200 * 128) = &H12 : image(200 * 128 + 127) = &H34
            Dim saved As Byte() = Nothing
            ' The driver is built directly, with an empty key matching the board's empty key.
            Dim obj As New cFreedomRFIDObject("127.0.0.1", board.Port, "", 34, image, Sub(id, ba, i) saved = ba, -1, New List(Of RFIDAntenna), False, 100, False)
            Assert.True(obj.WriteManyPages(New List(Of Integer) From {200}, image, ""))
            ' Only the 128 bytes of page 200 are compared.
            Assert.Equal(image.Skip(200 * 128).Take(128), board.Memory().Skip(200 * 128).Take(128))
        End Using
    End Sub
End Class
