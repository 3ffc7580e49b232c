''' <summary>The service jobs the guard client runs through 002, each a round trip with what it sent coming back.</summary>
<Collection("service")>
Public Class JobTests
    ''' <summary>
    ''' The running service, shared by every class in the "service" collection.
    ''' </summary>
    Private ReadOnly m_svc As ServiceFixture

    Public Sub New(svc As ServiceFixture)
        m_svc = svc
    End Sub

    <Fact>
    Public Sub SavedSettingsReachTheOtherClients()
        Using api = m_svc.NewClient("settings-editor"), other = m_svc.NewClient("settings-watcher")
            Dim received As cSettingsVariables = Nothing
            AddHandler other.OnSettingsSaved, Sub(s) received = s
            ' The second client connects before the save so its OnSettingsSaved handler sees it.
            ' The new value is then checked both in the event and in a fresh fetch.
            other.GetXPEAPIClient(False)
            Dim settings = api.GetSettingsData().GetSettingsVariables()
            settings.SDatabaseName = "xpe_site_7"
            api.XPESettingsUpdated(settings)
            WaitFor(Function() received IsNot Nothing)
            Assert.Equal("xpe_site_7", received.SDatabaseName)
            Assert.Equal("xpe_site_7", other.GetSettingsData().GetSettingsVariables().SDatabaseName)
        End Using
    End Sub

    <Fact>
    Public Sub BadgesAndUsers()
        Using api = m_svc.NewClient("enroll")
            Dim sErr As String = "", iBadgeID As Integer = -1
            ' The new badge's id comes back in iBadgeID, which then selects that badge in
            ' GetBadges and DeleteBadge.
            Assert.True(api.SaveOrUpdateBadge(New BadgeData With {.badge_no = "40017"}, sErr, False, iBadgeID), sErr)
            Assert.Equal("40017", Assert.Single(api.GetBadges(10, 0, iBadgeID, sErr)).badge_no)
            Assert.True(api.DeleteBadge(iBadgeID, sErr))

            Dim u As BaseData = New UserData With {.first_name = "Carla", .last_name = "Visitor"}
            Assert.True(api.UpdateOrCreateDataObject(u, sErr), sErr)
            Dim iTotal As Integer = -1
            ' Filtering by the new user's id, iTotal must report exactly one match.
            Assert.Equal("Visitor", Assert.Single(api.GetUsers(10, 0, u.id, sErr, "", iTotal, False)).last_name)
            Assert.Equal(1, iTotal)
        End Using
    End Sub

    <Fact>
    Public Sub ReadersAndDoors()
        Using api = m_svc.NewClient("desk")
            Dim sName As String = "", sErr As String = ""
            ' The reader is found or created by the name and id given, and its name comes back in
            ' sName.
            Dim iReader As Integer = api.FindOrCreateClientReader("GUARD-PC", "0f8fad5b-d9cb-469f-a165-70867728950e", sName)
            Assert.Equal("GUARD-PC", sName)
            Assert.Contains(api.GetAllReaders(sErr), Function(r) r.id = iReader)
            Dim door = api.FindOrCreateDoor("Main gate", sErr)
            Assert.Contains(api.GetAllDoors(sErr), Function(d) d.id = door.id)
        End Using
    End Sub

    <Fact>
    Public Sub ActivityAndZones()
        Using api = m_svc.NewClient("gate"), other = m_svc.NewClient("dashboard")
            Dim activity As New List(Of ActivityData), moved As List(Of UserLastZoneData) = Nothing, bOccupancy As Boolean
            AddHandler other.ActivityCreated, Sub(l) activity.AddRange(l)
            AddHandler other.OnUserZoneChanged, Sub(l) moved = l
            AddHandler other.OnZoneOccupanciesChanged, Sub() bOccupancy = True
            other.GetXPEAPIClient(False)
            Dim act As BadgeActivityData = Nothing, sErr As String = ""
            ' EnterExitUser fills act with the stored activity. The other client's ActivityCreated
            ' event and the first row from GetBadgeActivity must both carry its id.
            Assert.True(api.EnterExitUser(1, "Alice Admin", 3, "40017", True, 2, 4, Date.Now, True, act, "", 0, "", "", sErr, ""), sErr)
            WaitFor(Function() activity.Any(Function(a) a.id = act.id))
            Assert.Equal(act.id, api.GetBadgeActivity(1, 0, sErr)(0).id)

            ' A single zone change must raise both OnUserZoneChanged and OnZoneOccupanciesChanged
            ' on the other client.
            api.UserLastZoneHasChanged(New List(Of UserLastZoneData) From {New UserLastZoneData})
            WaitFor(Function() moved IsNot Nothing AndAlso bOccupancy)
        End Using
    End Sub

    <Fact>
    Public Sub AlarmsReachTheOtherClients()
        Using api = m_svc.NewClient("alarms"), other = m_svc.NewClient("alarm-watch")
            Dim alarms As New List(Of AlarmActivityData), sErr As String = ""
            AddHandler other.AlarmUpdated, Sub(l) alarms.AddRange(l)
            other.GetXPEAPIClient(False)
            ' The count is taken before and after the alarm, so alarms left by earlier tests do
            ' not matter; the new alarm must add exactly one.
            Dim iOpen = api.GetAlarmsCount(False, "", sErr)
            Assert.True(api.GenerateAlarm("Door forced open", "Main gate", 3))
            WaitFor(Function() alarms.Any(Function(a) a.description = "Door forced open" AndAlso a.source = "Main gate"))
            Assert.Equal(iOpen + 1, api.GetAlarmsCount(False, "", sErr))
        End Using
    End Sub
End Class

''' <summary>The admin and reader operations that the service hands to 010 and 012.</summary>
<Collection("service")>
Public Class HandOnTests
    Private ReadOnly m_svc As ServiceFixture

    Public Sub New(svc As ServiceFixture)
        m_svc = svc
    End Sub

    ''' <summary>
    ''' Requests a token from the auth endpoint with the client credentials grant for
    ''' TranslatorClient, and answers true only on a success status. The doubled quotes and braces
    ''' in the interpolated string come out as the plain quotes and braces of the JSON body.
    ''' </summary>
    Private Function ClientLogin() As Boolean
        Using http As New Net.Http.HttpClient()
            Dim body = $"{{""grant_type"":""client_credentials"",""client_id"":""{ServiceFixture.TranslatorClient}"",""client_secret"":""client-secret""}}"
            Return http.PostAsync($"https://localhost:{m_svc.AuthPort}/auth/initiate", New Net.Http.StringContent(body, Text.Encoding.UTF8, "application/json")).Result.IsSuccessStatusCode
        End Using
    End Function

    <Fact>
    Public Sub RevokedTranslatorClientCanNoLongerLogIn()
        Using api = m_svc.NewClient("admin")
            Assert.True(ClientLogin())
            ' After the revoke, the same request must fail.
            api.RevokeTranslatorClient(ServiceFixture.TranslatorClient)
            Assert.False(ClientLogin())
        End Using
    End Sub

    ''' <summary>Stores an RFID reader and its antenna 1 beside a new reader of the service (written by sqlite3: this process's
    ''' own SQLite writes to the file were lost once the service had written to it).</summary>
    Private Function StoreRFIDReader(api As cXPressEntryAPIServiceInterface, iRFID As Integer, sColumns As String, sValues As String) As Integer
        Dim iReader As Integer = -1, sErr As String = ""
        ' The service creates the reader row, and its id comes back in iReader.
        Assert.True(api.CreateReader(New ReaderData, True, iReader, sErr), sErr)
        ' sColumns and sValues must name the same columns in the same order. The row always gets
        ' 300 for both intervals and one antenna on port 1, and the service reader created above
        ' is linked to it through rfid_reader_id.
        Dim sSql As String = $"INSERT INTO rfid_readers (id, iTagCollectionInterval, iWaitToSendAlarmMS, {sColumns}) VALUES ({iRFID}, 300, 300, {sValues}); " &
            $"INSERT INTO rfid_antennas (ReaderID, AntennaPort, LocationType, LocationID, mode) VALUES ({iRFID}, 1, 1, 1, 1); UPDATE readers SET rfid_reader_id = {iRFID} WHERE id = {iReader}"
        ' ".timeout 5000" lets sqlite3 wait up to 5 s for the service's lock on the file instead
        ' of failing at once.
        Using p = Process.Start(New ProcessStartInfo("sqlite3", $"-cmd "".timeout 5000"" ""{Path.Combine(m_svc.Dir, "service.db")}"" ""{sSql}""") With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        Return iReader
    End Function

    <Fact>
    Public Sub ReaderReloadedFromTheDatabaseBecomesAReaderThreadAndItsTagsReachTheClients()
        Using api = m_svc.NewClient("rfid-setup"), watcher = m_svc.NewClient("rfid-watch"), dev As New ProtracDevice("127.0.0.1")
            Dim messages As New List(Of String), sErr As String = "", sIP As String = ""
            ' Only messages from reader 90 are kept.
            AddHandler watcher.OnRFIDMessage, Sub(lvl, sMsg, sIPAndPort, iType, iID) If iID = 90 Then messages.Add(sMsg)
            watcher.GetXPEAPIClient(False)
            ' A Protrac reader (type 1) at 127.0.0.1.
            Dim iReader = StoreRFIDReader(api, 90, "iTypeId, sIPAddress", "1, '127.0.0.1'")
            ' The rows exist, but the state stays -1 until the reload call creates a reader
            ' thread.
            Assert.Equal(-1, api.RFID_GetReaderState(90, sIP))
            api.RFID_UpdateOrCreateReaderThreadsFromDatabase(90)
            WaitFor(Function() api.RFID_GetReaderState(90, sIP) = 1 AndAlso dev.Connected)
            ' &H12345 is 74565 in decimal, the number the scan message shows.
            dev.PresentTag(&H12345, 77, 9)
            WaitFor(Function() messages.Contains("Tag 74565 scanned on antenna 1"))
            Assert.True(api.DeleteDataObject(ApplicationDataTypes.ReaderData, iReader, sErr), sErr)
            ' Reloading every reader after the delete drops the thread, so the state falls back to
            ' -1.
            api.RFID_UpdateOrCreateReaderThreadsFromDatabase()
            Assert.Equal(-1, api.RFID_GetReaderState(90, sIP))
        End Using
    End Sub

    <Fact>
    Public Sub FreedomReaderWithNoStoredMemoryLoadsAndTakesRelayAndActivityCommands()
        Using api = m_svc.NewClient("freedom-setup"), watcher = m_svc.NewClient("freedom-watch"), board As New FreedomBoard("b0ard-key")
            Dim relays As New List(Of String), messages As New List(Of String), sIP As String = ""
            AddHandler watcher.OnUpdateUIActuateRelay, Sub(iID, bSuccess, bOn, iPort, sErr) relays.Add($"{iID}:{bSuccess}:{iPort}")
            AddHandler watcher.OnRFIDMessage, Sub(lvl, sMsg, sIPAndPort, iType, iID) messages.Add(sMsg)
            watcher.GetXPEAPIClient(False)
            ' A Freedom board (type 4) whose row holds no memory image yet.
            StoreRFIDReader(api, 91, "iTypeId, sIPAddress, iTCPPort, sPassword, iBadgeAllocation", $"4, '127.0.0.1', {board.Port}, 'b0ard-key', 100")
            api.RFID_UpdateOrCreateReaderThreadsFromDatabase(91)
            WaitFor(Function() api.RFID_GetReaderState(91, sIP) = 1)
            ' Loading writes a memory image of 131072 bytes into the row that had none.
            Assert.Equal(131072, CType(m_svc.Db.ExecuteScalarQuery("SELECT FreedomMemory FROM rfid_readers WHERE id = 91", "", Nothing, Nothing, ""), Byte()).Length)
            ' Relay 2 is switched; both the watcher's event and the board's received commands must
            ' show it.
            api.RFID_NotifyReaderActuateRelay(True, 91, 2, -1)
            WaitFor(Function() relays.Contains("91:True:2"))
            Assert.Equal({"on=2"}, board.RelayCommands.ToArray())
            api.RFID_NotifyReadersToDeleteActivities(91)
            WaitFor(Function() messages.Any(Function(m) m.Contains("Successfully deleted activities")))
        End Using
    End Sub

    <Fact>
    Public Sub SMSRepliesAreStoredAfterDownloadSMSDataNow()
        ' The server listens on the fixture's TwilioPort under the same account id and token that
        ' the settings below are given.
        Dim twilio As New TwilioStandIn.TwilioServer("ACxpe", "twilio-token", m_svc.TwilioPort)
        twilio.Start()
        Try
            Using api = m_svc.NewClient("sms")
                Dim settings = api.GetSettingsData().GetSettingsVariables()
                settings.STwilioAccountId = "ACxpe" : settings.STwilioAuthentication = "twilio-token" : settings.STwilioPhoneNumber = "+15550001111"
                ' Saving the settings points the service's SMS download at that server's account
                ' and number.
                api.XPESettingsUpdated(settings)
                twilio.AddMessage("+15559990000", "+15550001111", "On my way", "inbound", "received")
                api.DownloadSMSDataNow()
                ' The reply is read right after DownloadSMSDataNow returns, with no wait, so the
                ' download must have stored it by then.
                Assert.Equal("+15559990000", m_svc.Db.ExecuteScalarQuery("SELECT FromPhone FROM twilio_messages_recieved WHERE Body = 'On my way'", "", Nothing, Nothing, ""))
            End Using
        Finally
            ' Stopped in Finally, so a failed assertion does not leave the server listening.
            twilio.Stop()
        End Try
    End Sub
End Class
