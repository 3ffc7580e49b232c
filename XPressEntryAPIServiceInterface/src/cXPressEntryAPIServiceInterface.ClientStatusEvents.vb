' Declares, on the duplex WCF client nested inside cXPressEntryAPIServiceInterface, the events
' that IXPressEntryAPI requires, so this part of XPressEntryAPIClient holds only event members.
' Each event takes its delegate type from IXPressEntryAPI and is tied to the matching interface
' member by its Implements clause. Without these declarations the class would not satisfy the
' interface it claims and would not compile.
Imports System.ServiceModel
Imports XPressEntry

Partial Public Class cXPressEntryAPIServiceInterface
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryEventsCallbacks, IRalvariaRFIDCallbacks, IDisposable

    Partial Private Class XPressEntryAPIClient
        Inherits DuplexClientBase(Of IXPressEntryAPI)
        Implements IXPressEntryAPI

        ''' <summary>
        ''' Declared with no custom accessors, so Visual Basic keeps subscribers in the event's own
        ''' delegate, and only code inside XPressEntryAPIClient can fire it with RaiseEvent; the
        ''' same holds for every event below.
        ''' </summary>
        Public Event OnHandheldSetupNumberDevicesChanged As XPressEntry.IXPressEntryAPI.OnHandheldSetupNumberDevicesChangedEventHandler Implements IXPressEntryAPI.OnHandheldSetupNumberDevicesChanged

        Public Event OnReaderDoorChanged As XPressEntry.IXPressEntryAPI.OnReaderDoorChangedEventHandler Implements IXPressEntryAPI.OnReaderDoorChanged

        ''' <summary>
        ''' Connect and disconnect are separate events, so a listener that tracks stream state must
        ''' handle both this one and OnReaderStreamDisconnected.
        ''' </summary>
        Public Event OnReaderStreamConnected As XPressEntry.IXPressEntryAPI.OnReaderStreamConnectedEventHandler Implements IXPressEntryAPI.OnReaderStreamConnected

        Public Event OnReaderStreamDisconnected As XPressEntry.IXPressEntryAPI.OnReaderStreamDisconnectedEventHandler Implements IXPressEntryAPI.OnReaderStreamDisconnected

        Public Event OnServerLogActivity As XPressEntry.IXPressEntryAPI.OnServerLogActivityEventHandler Implements IXPressEntryAPI.OnServerLogActivity

        Public Event OnServiceStatusChanged As XPressEntry.IXPressEntryAPI.OnServiceStatusChangedEventHandler Implements IXPressEntryAPI.OnServiceStatusChanged

        Public Event OnUpdateUIActuateRelay As XPressEntry.IXPressEntryAPI.OnUpdateUIActuateRelayEventHandler Implements IXPressEntryAPI.OnUpdateUIActuateRelay

        Public Event OnUpdateUiFromFreedomBoardUpdated As XPressEntry.IXPressEntryAPI.OnUpdateUiFromFreedomBoardUpdatedEventHandler Implements IXPressEntryAPI.OnUpdateUiFromFreedomBoardUpdated

        Public Event OnUpdateUIFromRFIDReaderChanges As XPressEntry.IXPressEntryAPI.OnUpdateUIFromRFIDReaderChangesEventHandler Implements IXPressEntryAPI.OnUpdateUIFromRFIDReaderChanges

        Public Event OnEventModified As XPressEntry.IXPressEntryAPI.OnEventModifiedEventHandler Implements IXPressEntryAPI.OnEventModified

        Public Event OnRFIDMessage As XPressEntry.IXPressEntryAPI.OnRFIDMessageEventHandler Implements IXPressEntryAPI.OnRFIDMessage

        Public Event OnSettingsSaved As XPressEntry.IXPressEntryAPI.OnSettingsSavedEventHandler Implements IXPressEntryAPI.OnSettingsSaved

        Public Event OnUDFsUpdated As XPressEntry.IXPressEntryAPI.OnUDFsUpdatedEventHandler Implements IXPressEntryAPI.OnUDFsUpdated

        ''' <summary>
        ''' The Implements clause, not the local name, ties this event to the interface member, so
        ''' the name could change as long as the clause and delegate type stay matched.
        ''' </summary>
        Public Event NewQuestionnaireActivity As XPressEntry.IXPressEntryAPI.NewQuestionnaireActivityEventHandler Implements IXPressEntryAPI.NewQuestionnaireActivity

        Public Event OnShowErrorMessage As XPressEntry.IXPressEntryAPI.OnShowErrorMessageEventHandler Implements IXPressEntryAPI.OnShowErrorMessage

        Public Event OnShowAlarmPopupNotification As XPressEntry.IXPressEntryAPI.OnShowAlarmPopupNotificationEventHandler Implements IXPressEntryAPI.OnShowAlarmPopupNotification

    End Class

End Class
