Imports System.Data
Imports System.Xml.Serialization
Imports System.ServiceModel
Imports System.Net.Security
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports Ralvaria.Models.ReaderData
Imports XPressEntry.modXPEDataTypes

''' <summary>
''' Callback contract for subscribed clients. It inherits the event and questionnaire callbacks,
''' so one client channel receives all three sets. Every operation here is one-way. The server
''' does not wait for a reply, and an exception thrown in a client's handler is not returned to
''' the server. One-way operations cannot return a value or take ByRef parameters.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryAPICallbacks
    Inherits IXPressEntryEventsCallbacks, IXPressEntryQuestionnaireCallbacks, IRalvariaRFIDCallbacks

    ''' <summary>
    ''' sender is typed Object, so its runtime type must be known to the data contract
    ''' serializer, or the callback message cannot be serialized.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub DataManagerLoggedEvent(sender As Object, DMGuid As Guid, sEvent As String, lvl As LOG_TYPE)

    <OperationContract(IsOneWay:=True)>
    Sub LetsEncryptLoggedEvent(sEvent As String, lvl As LOG_TYPE)

    <OperationContract(IsOneWay:=True)>
    Sub ZoneOccupanciesChanged()

    <OperationContract(IsOneWay:=True)>
    Sub UserZoneChanged(lst As List(Of UserLastZoneData))

    <OperationContract(IsOneWay:=True)>
    Sub SyncStatusChange(DMGuid As Guid, SyncType As SyncType, bRunning As Boolean, bupdatedone As Boolean)

    <OperationContract(IsOneWay:=True)>
    Sub AlarmEvents(lstAlarms As List(Of AlarmActivityData), iQueueCount As Integer)

    <OperationContract(IsOneWay:=True)>
    Sub MessageToClients(sMsg As String)

    <OperationContract(IsOneWay:=True)>
    Sub ServerLogActivity(lstLM As List(Of LogEntry))

    <OperationContract(IsOneWay:=True)>
    Sub ReaderStreamConnected(rData As ReaderData)

    <OperationContract(IsOneWay:=True)>
    Sub ReaderStreamDisconnected(rData As ReaderData)

    <OperationContract(IsOneWay:=True)>
    Sub ReaderDoorChanged(rdr As ReaderData)

    <OperationContract(IsOneWay:=True)>
    Sub ReaderStatusChanged(lstrdr As List(Of ReaderStatusData))

    <OperationContract(IsOneWay:=True)>
    Sub ReaderSetupOccurred(rdr As ReaderData)

    <OperationContract(IsOneWay:=True)>
    Sub HandheldSetupNumberDevicesChanged(iCount As Integer)

    ''' <summary>
    ''' Hashtable keys and values travel as Object, so each runtime type they hold must be known
    ''' to the serializer, as with sender on DataManagerLoggedEvent.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub DataUpdatedFromDataManagerOrImport(ht As Hashtable)

    <OperationContract(IsOneWay:=True)>
    Sub AlarmUpdatedCallback(lst As List(Of AlarmActivityData))

    ''' <summary>
    ''' Events carry no OperationContract, so they are not part of the wire contract. Only
    ''' AlarmUpdatedCallback crosses the channel.
    ''' </summary>
    Event AlarmUpdated(lst As List(Of AlarmActivityData))

    <OperationContract(IsOneWay:=True)>
    Sub ActivityCreatedCallback(lst As List(Of ActivityData))

    ''' <summary>
    ''' As with AlarmUpdated, only ActivityCreatedCallback crosses the channel.
    ''' </summary>
    Event ActivityCreated(lst As List(Of ActivityData))

    ''' <summary>
    ''' Not sent over the channel; only DataObjectsChangedCallBack and
    ''' DataObjectsDeletedCallBack are.
    ''' </summary>
    Event DataObjectsChanged(lst As List(Of BaseData))

    Event DataObjectsDeleted(lst As List(Of BaseData))

    <OperationContract(IsOneWay:=True)>
    Sub DataObjectsChangedCallBack(lst As List(Of BaseData))

    <OperationContract(IsOneWay:=True)>
    Sub ReaderLocationUpdatedCallback(rLoc As ReaderLocationData)

    ''' <summary>
    ''' Not sent over the channel; only ReaderLocationUpdatedCallback is.
    ''' </summary>
    Event ReaderLocationUpdated(rLoc As ReaderLocationData)

    <OperationContract(IsOneWay:=True)>
    Sub DataObjectsDeletedCallBack(lst As List(Of BaseData))

    <OperationContract(IsOneWay:=True)>
    Sub SettingsSaved(settings As cSettingsVariables)

    <OperationContract(IsOneWay:=True)>
    Sub UDFsUpdated(lUDFs As List(Of UDFData))

    <OperationContract(IsOneWay:=True)>
    Sub OnShowErrorMessage(smsg As String)

    <OperationContract(IsOneWay:=True)>
    Sub ShowAlarmPopupNotifications(notifications As List(Of AlarmNotificationData))
End Interface

'''<summary> Service contract to be implemented by any class that implements subscribers of this service </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryCommonAPI

    ''' <summary> Client will send a message with their client name to the service, using subscription based callbacks </summary>
    ''' <remarks> This subscribes for data change notifications from other clients and the XPress server processes </remarks>
    <OperationContract()>
    Sub SubscribeClient(sName As String)

    ''' <summary> Client will send a message to the service requesting the service to callback and unsubscribe the specific client from callbacks originating on the server </summary>
    ''' <remarks> (server may also unsubscribe the client due to a 'callback failed' </remarks>
    <OperationContract()>
    Sub UnsubscribeClient()

    ''' <summary> Ping a client connection without generating a heartbeat log (only use during connection check) </summary>
    ''' <remarks></remarks>
    <OperationContract()>
    Sub SilentPing()

End Interface

'''<summary> Service contract to be implemented by any class that implements callbacks to Subscriber's of this service </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryEventsCallbacks

    ''' <summary> Notification sent to channel of a client when an save or delete event object operation occurs</summary>
    '''<remarks></remarks>
    <OperationContract(IsOneWay:=True)>
    Sub EventModified(iEventID As Integer)

End Interface

'''<summary> Service contract to be implemented by the subscriber (client) and the service (XPress server) </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryDataManagerControls

    ''' <summary> Sent to initiate all DataManagers to restart.  Can be called by any client or server by the rest-able control </summary>
    <OperationContract()>
    Sub DataManagerRestartAll()

    ''' <summary> Settings updated notification for the DataManager - sent by client to Service</summary>
    ''' <remarks> Sent by the subscriber to the publisher of this service, usually during startup to load settings.  This could also be sent during initialization because of configuration changes by the admin</remarks>
    <OperationContract()>
    Sub DataManagerSettingsUpdated(DMGuid As Guid, htsettings As Hashtable)

    ''' <summary> a DataManagerTable has a new tablestate if setting has a new value for a specific DataManager </summary>
    ''' <remarks> 'Scheduled' 'DataManagerRunning' or 'Last sync' </remarks>
    <OperationContract()>
    Sub DataManagerTableStateChanged(DMGuid As Guid, sKey As String, sValue As String)

    ''' <summary> Initiate a sync of data from Unity (if sync is scheduled to be run for a DataManager using a XDS Settings Table)</summary>
    ''' <remarks></remarks>
    <OperationContract()>
    Sub DataManagerRunSync(DMGuid As Guid, st As SyncType)

    ''' <summary> Cancel the running sync of data from unity for a specified DataManager</summary>
    ''' <remarks></remarks>
    <OperationContract()>
    Sub DataManagerCancelSync(DMGuid As Guid, st As SyncType)

End Interface

''' <summary>
''' Returning Task(Of Boolean) makes this a task-based operation, and the caller awaits the
''' renewal result. TaskCancelledFault is the only typed fault declared, so it is the only one
''' clients can catch as FaultException(Of TaskCancelledFault).
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryServerControls

    ''' <summary> Send notification to server letsEncryptController that a settings save occurred and effect logic prior to next scheduled attempt</summary>
    ''' <remarks></remarks>
    <OperationContract(), FaultContract(GetType(TaskCancelledFault))>
    Function CheckAndRenewLetsEncryptCertificate() As Task(Of Boolean)

End Interface

''' <summary> Service contract to be implemented by any class that implements subscribers of LasIDService </summary>
<ServiceContract(CallbackContract:=GetType(IXPressEntryEventsCallbacks), SessionMode:=SessionMode.Required, ProtectionLevel:=ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryEvents
    Inherits IXPressEntryCommonAPI

    ''' <summary>
    ''' Error text comes back in ByRef sErr. WCF returns ByRef parameters in the reply message,
    ''' so sErr, like every sErr in these contracts, holds the server's value only after the
    ''' call completes.
    ''' </summary>
    <OperationContract()>
    Function ListEvents(sSearchVal As String, bIncludeArchived As Boolean, bOnlyUpcomingEvents As Boolean, ByRef sErr As String) As List(Of EventData)

    ''' <summary>
    ''' Ev is ByRef, so the server's copy of the event replaces the caller's variable when the
    ''' reply arrives. Other references to the object that was passed in still point at the old
    ''' copy.
    ''' </summary>
    <OperationContract()>
    Function SaveEvent(ByRef Ev As EventData, ByRef sErr As String) As Boolean

    <OperationContract()>
    Function LoadEvent(iEventID As Integer, ByRef sErr As String) As EventData

    <OperationContract()>
    Function DeleteEvent(iEventID As Integer, ByRef sErr As String) As Boolean

    <OperationContract()>
    Function DeleteEventActivities(lstActivityIDs As List(Of Integer), ByRef sErr As String) As Boolean

    <OperationContract()>
    Function GetCompanies(ByRef sErr As String) As List(Of CompanyData)

    <OperationContract()>
    Function GetGroups(ByRef sErr As String) As List(Of GroupData)

    <OperationContract()>
    Function GetGroupUsers(ByRef sErr As String) As List(Of GroupUserData)

    <OperationContract()>
    Function GetZones(ByRef sErr As String) As List(Of ZoneData)

    <OperationContract()>
    Function GetUsersForGroups(lstGroupIDs As List(Of Integer), ByRef serr As String) As List(Of UserData)

    ''' <summary>
    ''' DataTable results are serialized together with their schema. A DataTable without a
    ''' TableName cannot be serialized, so every table returned by these operations needs one.
    ''' </summary>
    <OperationContract()>
    Function ListEventActivities(iEventID As Integer, ByRef sErr As String) As DataTable

    <OperationContract()>
    Function ListSpecificEventActivities(lst As List(Of Integer), ByRef sErr As String) As DataTable

    ''' <summary>
    ''' Name fixes the wire operation as EventsGetUsers, so renaming it changes what existing
    ''' clients call. Optional defaults apply only to callers compiled against this interface;
    ''' the message always carries every parameter.
    ''' </summary>
    <OperationContract(Name:="EventsGetUsers")>
    Function GetUsers(iLimit As Integer, iOffset As Integer, Optional iID As Integer = -1, Optional ByRef sErr As String = "", Optional sFilter As String = "", Optional ByRef iTotalAvailable As Integer = -1, Optional bLoadUDFs As Boolean = False) As List(Of UserData)

    ''' <summary>
    ''' iPage and iTotalAvailable are ByRef, so the reply can replace the page the caller asked
    ''' for along with the total.
    ''' </summary>
    <OperationContract()>
    Function GetUsersWithIncrement(iUserID As Integer, iLImit As Integer, ByRef iPage As Integer, sFilter As String, ByRef iTotalAvailable As Integer, Optional ByRef sErr As String = "") As List(Of UserData)

End Interface

''' <summary> Service contract to be implemented by any class that implements subscribers of LasIDService </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryMusterAPI

    <OperationContract()>
    Function MusterUser(iMusterSiteID As Integer, iStartZoneID As Integer, iMusterZoneID As Integer, dtTime As Date, iUserID As Integer, sUsername As String, iBadgeID As Integer, sBadgeNo As String, iReaderID As Integer, ByRef sErr As String) As Boolean

    <OperationContract()>
    Function MusterUsers(lMusterActivities As List(Of MusterActivityData), ByRef sErr As String) As Boolean

    <OperationContract()>
    Function GetMusterActivities(iMusterSiteID As Integer, dtDate As Date, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData)

    <OperationContract()>
    Function GetMissingMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData)

    ''' <summary>
    ''' This is the only muster operation without an sErr parameter, so it returns no error
    ''' text. With the defaults, iRecordLimit asks for at most 200 rows.
    ''' </summary>
    <OperationContract()>
    Function GetMusterActivity(dMoreRecentThan As DateTime, iMusterSite As Integer, Optional sWhere As String = "", Optional iRecordLimit As Integer = 200, Optional bShowImages As Boolean = False) As DataTable

    <OperationContract()>
    Function GetScannedMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData)

    <OperationContract()>
    Function CancelMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean

    <OperationContract()>
    Function ResetMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean

    <OperationContract()>
    Function FinishMuster(iMusterSiteID As Integer, iExistingMusterID As Integer, sMusterName As String, sMusterDescription As String, bExisting As Boolean, ByRef sErr As String) As Boolean

    <OperationContract()>
    Function GetMusterSites(ByRef sErr As String) As List(Of MusterSiteData)

    <OperationContract()>
    Function GetMusters(ByRef sErr As String) As List(Of MusterData)

    ''' <summary>
    ''' iScannedCount and iMissingCount are ByRef, so whatever the caller passes in is replaced
    ''' by the server's values in the reply.
    ''' </summary>
    <OperationContract()>
    Function GetMusterCounts(iMusterSiteID As Integer, ByRef iScannedCount As Integer, ByRef iMissingCount As Integer, ByRef sErr As String) As Boolean
End Interface

'''<summary> Service contract to be implemented by any class that implements callbacks to Subscriber's of the questionnaire service </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryQuestionnaireCallbacks
    ''' <summary> Send a notification to any connected clients to update the questionnaire activity list </summary>
    ''' <remarks> e.g. after a new activity is generated when a user successfully badges in or visitor setups up an activity</remarks>
    <OperationContract(IsOneWay:=True)>
    Sub NewQuestionnaireActivity()

End Interface

''' <summary> Service contract to be implemented by any class that implements subscribers of LasIDService </summary>
<ServiceContract(CallbackContract:=GetType(IXPressEntryQuestionnaireCallbacks), SessionMode:=SessionMode.Required, ProtectionLevel:=ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryQuestionnaire
    Inherits IXPressEntryCommonAPI
    ''' <summary>
    ''' dtTo comes before dtFrom. A positional caller that passes the start date first sends a
    ''' reversed range.
    ''' </summary>
    <OperationContract()>
    Function GetQuestionnaireHistory(lstActFormID As List(Of Integer), ByRef sErr As String, dtTo As DateTime, dtFrom As DateTime, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable

    <OperationContract()>
    Function GetActivityFormFields(bRetrieveDeletedAtForms As Boolean, ByRef sErr As String) As DataTable

End Interface
