' Stands in for the XPressEntry service (not rebuilt): the operations it hands to the project's libraries, the RFID
' reader operations to 012's cRFIDManager (with the callback that keeps a Freedom board's memory) and the alarms to 007's
' AlarmQueue, cAlarmNotificationsProcessor and cTwilioListener; what those raise goes to the subscribed clients.
Imports Ralvaria.RFID
Imports Ralvaria.RFID.modRFIDManager
Imports XPressEntry
Imports Ralvaria.Alarms
Imports System.Data.Common

Partial Public Class XPressEntryService
    Public Shared m_rfid As cRFIDManager
    Public Shared m_alarms As AlarmQueue
    Private Shared m_notifications As cAlarmNotificationsProcessor
    Private Shared m_twilio As cTwilio.cTwilioListener
    ''' <summary>The Twilio stand-in's address (start option --twilio), where the Twilio package's calls go.</summary>
    Public Shared m_sTwilioUrl As String = ""

    ''' <summary>Starts the RFID manager and the alarm queue over the service's database, as the service does at start.</summary>
    Public Shared Sub StartParts(logger As Ralvaria.Utilities.Logging.WriteLogDelegate)
        m_rfid = New cRFIDManager(RFID_FILTER_MODE.FIRST_SCAN, AddressOf SaveFreedomMemory, m_store.Db)
        AddHandler m_rfid.TagsScanned, Sub(lst) TagsToClients(lst, "scanned")
        AddHandler m_rfid.TagScannedThroughDoor, Sub(lst) TagsToClients(lst, "scanned through door")
        AddHandler m_rfid.RFIDMessage, Sub(sMsg, lvl, sTag) Notify(Sub(c) c.RFIDMessage(lvl, sMsg, "", 0, -1))
        m_rfid.Start()
        m_alarms = New AlarmQueue(m_store.Db, m_settings)
        AddHandler m_alarms.AlarmIsAvailable, Sub(lst, iCount)
                                                  Notify(Sub(c) c.AlarmEvents(lst, iCount))
                                                  Notify(Sub(c) c.AlarmUpdatedCallback(lst))
                                              End Sub
        m_notifications = New cAlarmNotificationsProcessor(m_store.Db, logger, m_settings, m_alarms)
        AddHandler m_notifications.AlarmNotificationsAvailable, Sub(lst) Notify(Sub(c) c.ShowAlarmPopupNotifications(lst))
    End Sub

    ''' <summary>Keeps a Freedom board's memory image (and its last read byte) in the reader's rfid_readers row.</summary>
    Private Shared Sub SaveFreedomMemory(iRFIDReaderID As Integer, baMemory() As Byte, iLastReadByte As Integer)
        Dim db = m_store.Db
        db.ExecuteNonQuery("UPDATE rfid_readers SET FreedomMemory = @m, iLastReadByte = @l WHERE id = @id", New List(Of DbParameter) From {
            db.NewDbParameter("@m", DbType.Binary, baMemory), db.NewDbParameter("@l", DbType.Int32, iLastReadByte), db.NewDbParameter("@id", DbType.Int32, iRFIDReaderID)})
    End Sub

    ''' <summary>Tells the clients of each tag the manager reports, as an RFID message of its reader.</summary>
    Private Shared Sub TagsToClients(lst As List(Of RecentActivity), sWhat As String)
        For Each ra In lst
            Dim sMsg As String = $"Tag {ra.TagNo} {sWhat} on antenna {ra.iAntennaPort}"
            Notify(Sub(c) c.RFIDMessage(Logging.LOG_TYPE.INFO, sMsg, "", ra.ReaderType, ra.RFIDReaderID))
        Next
    End Sub

    Public Function GenerateAlarm(sDescription As String, sSource As String, iSourceType As Integer) As Boolean Implements IXPressEntryAPI.GenerateAlarm
        Return m_alarms.AddNewAlarm(sDescription, sSource, CType(iSourceType, modAlarms.ALARM_SOURCE_TYPE))
    End Function

    ''' <summary>Downloads the SMS replies from Twilio now (the listener made with the current settings the first time).</summary>
    Public Sub DownloadSMSDataNow() Implements IXPressEntryAPI.DownloadSMSDataNow
        If m_twilio Is Nothing AndAlso m_sTwilioUrl <> "" Then TwilioStandIn.TwilioEndpoint.PointTwilioAt(m_sTwilioUrl, m_settings.STwilioAccountId, m_settings.STwilioAuthentication)
        If m_twilio Is Nothing Then m_twilio = New cTwilio.cTwilioListener(m_settings, m_store.Db, Sub(lst) Notify(Sub(c) c.MessageToClients($"{lst.Count} SMS message(s) received")))
        m_twilio.DownloadNow()
    End Sub

    Public Sub RFID_NotifyReadersToUpdatePersonel(Optional lsBadgeNo As List(Of BadgeData) = Nothing, Optional lsBadgesToDelete As List(Of String) = Nothing) Implements IRalvariaRFIDReaders.RFID_NotifyReadersToUpdatePersonel
        m_rfid.NotifyReadersToUpdatePersonel(lsBadgeNo, lsBadgesToDelete)
    End Sub

    Public Sub RFID_NotifyReadersToDeleteActivities(iReaderId As Integer) Implements IRalvariaRFIDReaders.RFID_NotifyReadersToDeleteActivities
        m_rfid.NotifyReadersToDeleteActivities(iReaderId)
    End Sub

    Public Sub RFID_NotifyReadersDisconnect(iReaderID As Integer) Implements IRalvariaRFIDReaders.RFID_NotifyReadersDisconnect
        m_rfid.NotifyReadersDisconnect(iReaderID)
    End Sub

    Public Sub RFID_NotifyReadersRemoval(iReaderID As Integer) Implements IRalvariaRFIDReaders.RFID_NotifyReadersRemoval
        m_rfid.NotifyReadersRemoval(iReaderID)
    End Sub

    Public Sub RFID_NotifyReaderToRestoreFactoryDefaults(iReaderID As Integer) Implements IRalvariaRFIDReaders.RFID_NotifyReaderToRestoreFactoryDefaults
        m_rfid.NotifyReaderToRestoreFactoryDefaults(iReaderID)
    End Sub

    Public Function RFID_GetReaderState(iReaderID As Integer, ByRef sIPAddress As String) As Integer Implements IRalvariaRFIDReaders.RFID_GetReaderState
        Return m_rfid.GetReaderState(iReaderID, sIPAddress)
    End Function

    Public Sub RFID_NotifyReaderActuateRelay(bOpenGate As Boolean, iReaderID As Integer, iAntennaId As Integer, iSeconds As Integer) Implements IRalvariaRFIDReaders.RFID_NotifyReaderActuateRelay
        m_rfid.NotifyReaderToActuateRelay(bOpenGate, iReaderID, iAntennaId, iSeconds)
    End Sub

    ''' <summary>Loads the RFID readers of the store's live readers (all, or the one of iReaderID) with their antennas
    ''' into the manager; loading all also closes the reader threads that are no longer among them.</summary>
    Public Sub RFID_UpdateOrCreateReaderThreadsFromDatabase(Optional iReaderID As Integer = -1) Implements IRalvariaRFIDReaders.RFID_UpdateOrCreateReaderThreadsFromDatabase
        Dim db = m_store.Db
        Dim dt = db.GetDataTableBySQL("SELECT rf.*, r.name AS sReaderName FROM rfid_readers rf INNER JOIN readers r ON r.rfid_reader_id = rf.id WHERE rf.deleted_at IS NULL AND r.deleted_at IS NULL" & If(iReaderID > 0, " AND rf.id = @id", ""),
                                      New List(Of DbParameter) From {db.NewDbParameter("@id", DbType.Int32, iReaderID)})
        Dim antennas = db.GetDataTableBySQL("SELECT * FROM rfid_antennas WHERE deleted_at IS NULL").Rows.Cast(Of DataRow)
        Dim lst As New List(Of RFIDReaderInfo)
        For Each r As DataRow In dt.Rows
            Dim info = Fill(New RFIDReaderInfo With {.iRFIDReaderID = NullToInteger(r("id")), .lAntennaInfo = New List(Of RFIDAntennaInfo), .FreedomMemory = New Byte(131071) {}}, r)
            For Each a In antennas.Where(Function(x) NullToInteger(x("ReaderID")) = info.iRFIDReaderID)
                Dim ai = Fill(New RFIDAntennaInfo With {.ReaderType = info.iTypeId}, a)
                If Not a.IsNull("mode") Then ai.liModes.Add(NullToInteger(a("mode")))
                info.lAntennaInfo.Add(ai)
            Next
            lst.Add(info)
        Next
        For Each rdr In m_rfid.UpdateOrCreateReaderThreadsFromDatabase(lst, iReaderID > 0)
            AddHandler rdr.RFIDMessage, Sub(lvl, sMsg, sIP, iType, iID) Notify(Sub(c) c.RFIDMessage(lvl, sMsg, sIP, iType, iID))
            AddHandler rdr.ConnectionEstablished, Sub(iStatus, iID) Notify(Sub(c) c.UpdateUIFromRFIDReaderChanges(iStatus, iID))
            AddHandler rdr.RelayActuated, Sub(iID, bSuccess, bOn, iPort, sErr) Notify(Sub(c) c.UpdateUIActuateRelay(iID, bSuccess, bOn, iPort, sErr))
        Next
    End Sub

    ''' <summary>Sets each field of o that the row has a (non-null) column of that name for.</summary>
    Private Shared Function Fill(Of T)(o As T, r As DataRow) As T
        For Each f In GetType(T).GetFields().Where(Function(x) r.Table.Columns.Contains(x.Name) AndAlso Not r.IsNull(x.Name))
            f.SetValue(o, If(f.FieldType.IsEnum, [Enum].ToObject(f.FieldType, r(f.Name)), Convert.ChangeType(r(f.Name), f.FieldType)))
        Next
        Return o
    End Function
End Class
