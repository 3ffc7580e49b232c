' Stands in for the XPressEntry service (not rebuilt): the operations it hands to the project's libraries, the RFID
' reader operations to 012's cRFIDManager and the alarms to 007's AlarmQueue, cAlarmNotificationsProcessor and
' cTwilioListener; what those raise goes to the subscribed clients.
Imports Ralvaria.RFID.modRFIDManager
Imports XPressEntry
Imports Ralvaria.Alarms

Partial Public Class XPressEntryService
    Public Shared m_rfid As cRFIDManager
    Public Shared m_alarms As AlarmQueue
    Private Shared m_notifications As cAlarmNotificationsProcessor
    Private Shared m_twilio As cTwilio.cTwilioListener

    ''' <summary>Starts the RFID manager and the alarm queue over the service's database, as the service does at start.</summary>
    Public Shared Sub StartParts(logger As Ralvaria.Utilities.Logging.WriteLogDelegate)
        m_rfid = New cRFIDManager(m_store.Db)
        m_rfid.Start()
        m_alarms = New AlarmQueue(m_store.Db, m_settings)
        AddHandler m_alarms.AlarmIsAvailable, Sub(lst, iCount)
                                                  Notify(Sub(c) c.AlarmEvents(lst, iCount))
                                                  Notify(Sub(c) c.AlarmUpdatedCallback(lst))
                                              End Sub
        m_notifications = New cAlarmNotificationsProcessor(m_store.Db, logger, m_settings, m_alarms)
        AddHandler m_notifications.AlarmNotificationsAvailable, Sub(lst) Notify(Sub(c) c.ShowAlarmPopupNotifications(lst))
    End Sub

    Public Function GenerateAlarm(sDescription As String, sSource As String, iSourceType As Integer) As Boolean Implements IXPressEntryAPI.GenerateAlarm
        Return m_alarms.AddNewAlarm(sDescription, sSource, CType(iSourceType, modAlarms.ALARM_SOURCE_TYPE))
    End Function

    ''' <summary>Downloads the SMS replies from Twilio now (the listener made with the current settings the first time).</summary>
    Public Sub DownloadSMSDataNow() Implements IXPressEntryAPI.DownloadSMSDataNow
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
End Class
