' Runs cTwilio against a TwilioServer that is started and pointed at for each test, then reads
' what the server received as from>to:body strings. The tests cover sending texts with phone
' formatting, and muster and cancel texts chosen by open muster rows. They also cover downloading
' inbound messages into twilio_messages_recieved without duplicates, and TryFormatPhoneForDbInsert
' on good and bad numbers. xUnit builds a new instance for each test, so each test gets its own
' server, stopped in Dispose.
Imports TwilioStandIn

Public Class TwilioTests
    Implements IDisposable

    Private ReadOnly m_settings As XPressEntry.cSettingsVariables = Settings()
    ''' <summary>
    ''' The server is given the same account id and token as the settings the client uses.
    ''' </summary>
    Private ReadOnly m_srv As New TwilioServer(m_settings.STwilioAccountId, m_settings.STwilioAuthentication)

    Public Sub New()
        m_srv.Start()
        ' Redirects the Twilio client to this server's BaseUrl before any test body runs.
        TwilioEndpoint.PointTwilioAt(m_srv.BaseUrl, m_settings.STwilioAccountId, m_settings.STwilioAuthentication)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_srv.Stop()
    End Sub

    Private Function Sent() As IEnumerable(Of String)
        ' A text from the settings' number to a user comes out as the sender, a >, the receiver, a
        ' colon and the body.
        Return m_srv.Messages.Select(Function(m) CStr(m("from")) & ">" & CStr(m("to")) & ":" & CStr(m("body")))
    End Function

    <Fact>
    Public Sub TextGoesOutThroughTwilioAndABadNumberIsNotSent()
        Dim tw As New cTwilio(NewDb(), m_settings)
        Dim sErr As String = ""
        Assert.True(tw.SendTextMessage("(555) 123-4567", "Reader 3 stopped", m_settings.STwilioPhoneNumber, sErr), sErr)
        ' The lettered number fails formatting, so nothing is sent and sErr names the reason. Sent
        ' then holds only the first text, whose number was rewritten as +1 followed by its ten
        ' digits.
        Assert.False(tw.SendTextMessage("555-CALL-NOW", "Reader 3 stopped", m_settings.STwilioPhoneNumber, sErr))
        Assert.Equal("Phone number has invalid format", sErr)
        Assert.Equal({"+15550001111>+15551234567:Reader 3 stopped"}, Sent())
    End Sub

    <Fact>
    Public Sub MusterTextSkipsOpenMusterUsersAndCancelTextGoesToAll()
        Dim db = NewDb()
        ' User 7 has an open muster row with no deleted_at, so the muster text skips user 7 while
        ' the cancel text goes to both users.
        Exec(db, "INSERT INTO alerts_muster_activities (alert_id, user_id) VALUES (1, 7)")
        Dim dt As New DataTable()
        dt.Columns.Add("telephone_cell")
        dt.Columns.Add("user_id", GetType(Integer))
        dt.Rows.Add("555-000-7777", 7)
        dt.Rows.Add("555-000-8888", 8)
        Dim tw As New cTwilio(db, m_settings)
        tw.SendMusterTextMessageFromBackgroundWorker(dt.Rows.Cast(Of Object).ToList(), Nothing)
        tw.SendCancelTextMessageFromBackgroundWorker(dt.Rows.Cast(Of Object).ToList(), Nothing)
        ' Expected order: the muster text to user 8, then the cancel texts to users 7 and 8.
        Assert.Equal({"+15550001111>+15550008888:Muster now", "+15550001111>+15550007777:Muster cancelled", "+15550001111>+15550008888:Muster cancelled"}, Sent())
    End Sub

    <Fact>
    Public Sub IncomingTextsAreDownloadedOnceAcrossPagesAndAfterAFailedRun()
        Dim db = NewDb()
        Dim lstGot As New List(Of String)
        Dim lis As New cTwilio.cTwilioListener(m_settings, db, Sub(lst) lstGot.AddRange(lst.Select(Function(m) m.Body)))
        m_srv.AddMessage("+15559990000", "+15550001111", "early", "inbound", "received")
        Threading.Thread.Sleep(1100)
        ' These 55 replies plus the early message make the 56 inbound messages expected at the
        ' end, enough that the download runs across pages.
        For i = 1 To 55
            m_srv.AddMessage("+1555999" & i.ToString("0000"), "+15550001111", "reply " & i, "inbound", "received")
        Next
        ' The outbound message from the account's own number must not be counted among the
        ' downloads.
        m_srv.AddMessage("+15550001111", "+15550001111", "own", "outbound-api", "sent")
        ' With the table renamed away, the first download fails, and the Trace listener captures
        ' an error naming the table.
        Exec(db, "ALTER TABLE twilio_messages_recieved RENAME TO t_away")
        Dim log As New IO.StringWriter()
        Dim listener As New TextWriterTraceListener(log)
        Trace.Listeners.Add(listener)
        lis.DownloadNow()
        Trace.Listeners.Remove(listener)
        Exec(db, "ALTER TABLE t_away RENAME TO twilio_messages_recieved")
        ' After the table is restored, one download picks up all 56 messages, and the repeat adds
        ' none, so the count stays 56.
        lis.DownloadNow()
        lis.DownloadNow()

        Assert.Equal(56, lstGot.Count)
        Dim dr = Rows(db, "SELECT * FROM twilio_messages_recieved WHERE Body = 'early'")
        Assert.Equal({"+15559990000", "+15550001111"}, {CStr(dr(0)("FromPhone")), CStr(dr(0)("ToPhone"))})
        Assert.Equal(56, Rows(db, "SELECT * FROM twilio_messages_recieved").Count)
        Assert.Contains("twilio_messages_recieved", log.ToString())
    End Sub

    <Fact>
    Public Sub PhoneNumbersAreFormattedForTheDatabase()
        ' Ten-digit local numbers get +1, and a leading 1 is kept as the country code. Numbers
        ' already starting with + keep their own code, and spaces, brackets and dashes are
        ' dropped.
        For Each c In {({"(555) 123-4567", "+15551234567"}), ({"1-555-123-4567", "+15551234567"}), ({"+44 20 7946 0958", "+442079460958"}), ({"+353 1234567", "+3531234567"})}
            Dim sPhone As String = c(0), sErr As String = ""
            Assert.True(modTwilio.TryFormatPhoneForDbInsert(sPhone, sErr), sErr)
            Assert.Equal(c(1), sPhone)
        Next
        ' Too short, lettered, or with no digits: each must fail and leave the ByRef value
        ' unchanged.
        For Each sBad In {"555-12", "555-CALL-NOW", " - "}
            Dim sPhone As String = sBad, sErr As String = ""
            Assert.False(modTwilio.TryFormatPhoneForDbInsert(sPhone, sErr))
            Assert.Equal(sBad, sPhone)
        Next
    End Sub

End Class
