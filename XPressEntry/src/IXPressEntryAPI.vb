Imports System.ServiceModel
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports System.Data
Imports System.Data.Common
Imports System.Net.Mail

''' <summary>
''' Operations interface
''' </summary>
''' <remarks></remarks>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=Net.Security.ProtectionLevel.EncryptAndSign, CallbackContract:=GetType(XPressEntry.IXPressEntryAPICallbacks))>
Public Interface IXPressEntryAPI
    Inherits IXPressEntryCommonAPI, IXPressEntryMusterAPI, IRalvariaRFIDReaders, IXPressEntryDataManagerControls, IXPressEntryEvents, IXPressEntryQuestionnaire, IDisposable, IXPressEntryServerControls


    ''' <summary>
    ''' These events carry no OperationContract, so WCF does not send them to remote clients. Only
    ''' in-process subscribers see them; remote clients are reached through the callback contract
    ''' named on the interface.
    ''' </summary>
    Event OnAlarmEvents(lstAlarms As List(Of AlarmActivityData), iQueueCount As Integer)
    Event NewQuestionnaireActivity()
    Event OnUpdateUIFromRFIDReaderChanges(iConnectStatus As Integer, localId As Integer)
    Event OnUpdateUIActuateRelay(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String)
    Event OnUpdateUiFromFreedomBoardUpdated(iRFID As Integer, iBadges As Integer, iBadgeLength As Integer, iCurrentIndex As Integer)
    Event OnRFIDMessage(LogLevel As Logging.LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer)
    Event OnDataManagerLoggedEvent(sender As Object, DMGuid As Guid, sEvent As String, lvl As Logging.LOG_TYPE)
    Event OnLetsEncryptLoggedEvent(sEvent As String, lvl As Logging.LOG_TYPE)
    Event OnZoneOccupanciesChanged()
    Event OnUserZoneChanged(lst As List(Of UserLastZoneData))
    Event OnServerLogActivity(lstLM As List(Of Logging.LogEntry))
    Event OnMessageToClients(sMsg As String)
    Event OnSyncStatusChange(DMGuid As Guid, SyncType As modXPEModelDataTypes.SyncType, bRunning As Boolean, bupdatedone As Boolean)
    Event OnReaderStreamConnected(rData As ReaderData)
    Event OnReaderStreamDisconnected(rData As ReaderData)
    Event OnReaderStatusChanged(lst As List(Of ReaderStatusData))
    Event OnReaderSetupOccurred(rdr As ReaderData)
    Event OnReaderDoorChanged(rdr As ReaderData)
    Event OnDataUpdatedFromDataManagerOrImport(ht As Hashtable)
    Event OnServiceStatusChanged(bConnected As Boolean, iConnectedStatus As modXPEDataTypes.CONNECTION_STATUS, sErr As String)
    Event OnHandheldSetupNumberDevicesChanged(iCount As Integer)
    Event OnSettingsSaved(settings As cSettingsVariables)
    Event OnUDFsUpdated(lUDFs As List(Of UDFData))
    Event OnShowErrorMessage(smsg As String)
    Event OnShowAlarmPopupNotification(notifications As List(Of AlarmNotificationData))
    Event OnEventModified(iEventID As Integer)

    ''' <summary>
    '''  Checks database to start if the badge number is already in use
    ''' </summary>
    ''' <param name="sBadge"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function IsBadgeNumberInUse(sBadge As String, sUserID As String, ByRef sErr As String) As Boolean

    ''' <summary>
    ''' Creates or updates the badge data object
    ''' </summary>
    ''' <param name="bd"></param>
    ''' <param name="sErr"></param>
    ''' <returns>WCF Method call to Save or Update a Badge object</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function SaveOrUpdateBadge(bd As BadgeData, Optional ByRef sErr As String = "", Optional bDeleteBadge As Boolean = False, Optional ByRef iBadgeId As Integer = -1) As Boolean

    ''' <summary>
    ''' Deletes the badge object based on the ID passed
    ''' </summary>
    ''' <param name="iID"></param>
    ''' <param name="sErr"></param>
    ''' <returns>WCF method that deletes a badge based on the primary id and passes 0 for the iWhatLetterToDelete which is used for the fullBadgeDelete flag on Delete</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function DeleteBadge(iID As Integer, Optional ByRef sErr As String = "") As Boolean

    ''' <summary>
    ''' Retrieves all of the badges from given limits and offsets from the querying side based on the ID. Used for Badge DataBrowser datagrid
    ''' </summary>
    ''' <param name="iLimit"></param>
    ''' <param name="iOffset"></param>
    ''' <param name="iID"></param>
    ''' <param name="sErr"></param>
    ''' <returns>WCF method that retrieves a full 'badge-with-zones object based on the ID passed</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetBadges(iLimit As Integer, iOffset As Integer, iID As Integer, Optional ByRef sErr As String = "") As List(Of BadgeData)

    ''' <summary>
    ''' Retrieves all of the readers under the Page Config Reader
    ''' </summary>
    ''' <returns>WCF method that retrieves a list of readers under the connection tab in configuration</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetAllReaders(ByRef sErr As String) As List(Of ReaderData)

    ''' <summary>
    ''' Retrieves all of the id scan readers for the count
    ''' </summary>
    ''' <returns>WCF method that retrives a count of id scan readers</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetIDScanReaderCount(ByRef sErr As String, Optional iReaderID As Integer = -1) As Integer

    ''' <summary>
    ''' Retrieves the software ID scan license
    ''' </summary>
    ''' <returns>WCF method that retrives the software ID scan license from the local license file</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetIDScanLicense(ByRef sErr As String) As String

    ''' <summary>
    ''' Retrieves the software ID scan license
    ''' </summary>
    ''' <returns>WCF method that retrives the software ID scan license from the local license file</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetIDScanLicenseiOS(ByRef sErr As String) As String

    ''' <summary>
    ''' Retrieves the software ID scan license
    ''' </summary>
    ''' <returns>WCF method that retrives the software ID scan license from the local license file</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetIDScanMRZLicense(ByRef sErr As String) As String

    ''' <summary>
    ''' Retrieves the available id scan license count
    ''' </summary>
    ''' <returns>WCF method that retrives the count of the id scan licenses available in a reader and the , delimited list of reader names locking the license</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetIDScanLicenseCount(ByRef sErr As String) As Integer

    ''' <summary>
    ''' Retrieves all of the handhelds for the total number of devices
    ''' </summary>
    ''' <returns>WCF method that retrieves a list of devices that correlates to the readers connected to the tree view nodes under </returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetAllHandhelds(ByRef sErr As String) As List(Of ReaderData)

    ''' <summary>
    ''' Retrieves the external readers used to list the readers within the treeview nodes on the mimic panel form
    ''' </summary>
    ''' <returns>WCF method that retrieves a list of readers connected to the control panel and that are enabled based on the id passed in</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetExternalReadersForPanel(iPanelID As Integer, ByRef sErr As String) As List(Of ReaderData)

    ''' <summary>
    ''' Retrieves the settings friends level query
    ''' </summary>
    ''' <returns>WCF method that retrieves alist of all readers connected as a datset to the treeview</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetReadersForTreeview(ByRef sErr As String) As List(Of ReaderData)

    ''' <summary>
    ''' Gets all the doors and doors info
    ''' </summary>
    ''' <returns></returns>
    <OperationContract>
    Function GetAllDoors(ByRef sErr As String) As List(Of DoorData)

    ''' <summary>
    ''' The Boolean is the only result returned to the caller, since no error text comes back.
    ''' </summary>
    <OperationContract>
    Function PushMostRecentPendingMdmCommand(readerId As Integer, command As String, parameters As String) As Boolean

    ''' <summary>
    ''' Gets all of the readers
    ''' </summary>
    ''' <param name="bEnabledOnly"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetFilteredReaders(bRFIDOnly As Boolean, bEnabledOnly As Boolean, Optional ByRef sErr As String = "") As List(Of ReaderData)

    ''' <summary>
    ''' Gets everytime a badge is scanned
    ''' </summary>
    ''' <param name="iLimit"></param>
    ''' <param name="iOffset"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetBadgeActivity(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "") As List(Of ActivityData)

    ''' <summary>
    ''' Gets everytime a badge is scanned
    ''' </summary>
    ''' <param name="iLimit"></param>
    ''' <param name="iOffset"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetBadgeActivityDataTable(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "", Optional lUDFs As List(Of UDFData) = Nothing) As DataTable

    ''' <summary>
    ''' Gets different alerts and alarms that are generated throughout the application from the alarms table.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetAlarms(sWhere As String, iLimit As Integer, iOffset As Integer) As DataSet

    ''' <summary>
    ''' Gets different alerts and alarms that are generated throughout the application from the alarms table.
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetAlarmsCount(bAcknowledged As Boolean, sWhere As String, Optional ByRef sErr As String = "") As Integer

    ''' <summary>
    ''' Gets the unacknowledged alerts and alarms that are generated throughout the application from the alarms table.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function UpdateAlerts(Optional bAcknowledge As Boolean = True, Optional iID As Integer = -1) As Boolean

    ''' <summary>
    ''' Gets the unacknowledged alerts and alarms that are generated throughout the application from the alarms table.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function UpdateAlarms(bAcknowledge As Boolean, lstAlarmIDs As List(Of Integer)) As Boolean

    ''' <summary>
    ''' Gets the role of the logged in user
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetLoggedInRole() As LoggedInUserRoleData

    ''' <summary>
    ''' Retrieves the settings
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetSettingsData() As SettingsData

    ''' <summary>
    ''' Finds the device name and the app name
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function FindOrCreateClientReader(sComputerName As String, sGuid As String, ByRef sReaderName As String) As Integer

    ''' <summary>
    ''' Gets all badges for issued badges screen
    ''' </summary>
    ''' <param name="iUserID"></param>
    ''' <param name="iBadgeID"></param>
    ''' <param name="sErr"></param>
    ''' <returns>This is necessary because sWhere is the sql query conditional for our where clause passed and we do not want any of xpressentry VB.NET in our service. This is the answer to accomplishing and testing our query. It allows us to pass a date time object to our UserID parameter and will throw an sql syntax error correctly. </returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetBadgePrintingDatatable(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As DataTable

    ''' <summary>
    ''' Sends a handheld control message to restart or reboot 1-50 handhelds at the same time using the operations queue by sending the az_operations_log entry. Picked up by the first avaliable service.
    ''' </summary>
    ''' <returns>Rerturns the options of the commands to run (0=update, 80=clear data, 128=restart, 255=reboot and also passes the userid and the readerid of selected readers/handhelds</returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function SendHandheldControlMessage(lstReaderIDs As List(Of Integer), iControlMessage As Integer, iUserID As Integer, sMsg As String) As Boolean

    ''' <summary>
    ''' WCF Method call that forces an sms import.
    ''' </summary>
    ''' <remarks></remarks>
    <OperationContract>
    Sub DownloadSMSDataNow()

    ''' <summary>
    ''' WCF Method call to get a list of zone occupants (maybe)
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetZoneOccupants(lstZoneIDs As List(Of Integer), sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData)

    ''' <summary>
    ''' Gets the number of zone occupants in a specified zone
    ''' </summary>
    ''' <param name="iZoneID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetZoneOccupantCount(iZoneID As Integer) As Integer

    ''' <summary>
    ''' WCF Method call to get a list of UserLastZoneData
    ''' </summary>
    ''' <param name="lstZoneIDs"></param>
    ''' <param name="sFilter"></param>
    ''' <param name="iLimit">
    ''' -1 -> get everyone in the entire facility
    ''' Use iLimit to limit the # of records, if you dont want ALL you can use filters.
    ''' </param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetZoneOccupantsAsUserLastZoneData(lstZoneIDs As List(Of Integer), sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserLastZoneData)

    ''' <summary>
    ''' WCF Method call to get a list of activity events
    ''' </summary>
    ''' <param name="filterType"></param>
    ''' <param name="lstFilterIDS"></param>
    ''' <param name="iLimit"></param>
    ''' <param name="iOffset"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract(Name:="GetBadgeActivityWithFilters")>
    Function GetBadgeActivity(filterType As modXPEModelDataTypes.ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As DateTime, iLimit As Integer, iOffset As Integer, ByRef sErr As String) As List(Of ActivityData)

    ''' <summary>
    ''' WCF Method call to get a list of activity events
    ''' </summary>
    ''' <param name="filterType"></param>
    ''' <param name="lstFilterIDS"></param>
    ''' <param name="iLimit"></param>
    ''' <param name="iOffset"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract(Name:="GetBadgeActivityDataTableWithFilters")>
    Function GetBadgeActivityDataTable(filterType As modXPEModelDataTypes.ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As DateTime, iLimit As Integer, iOffset As Integer, ByRef sErr As String) As DataTable
    ''' <summary>
    ''' Used to fire up dashboard change events
    ''' </summary>
    <OperationContract>
    Function GetZoneLastChanged() As String

    ''' <summary>
    ''' Returns recycled temp badges from badge table. Must be  temp = 1 AND available_for_issue=1
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract>
    Function GetTempBadges(ByRef sErr As String) As DataTable

    ''' <summary>
    ''' Assigns a temp badge to a user record User.temp_badge_id
    ''' </summary>
    <OperationContract>
    Function SetTempBadgeToUser(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As Boolean

    ''' <summary>
    ''' Returns next available badgeID from getmaxid table 
    ''' </summary>
    <OperationContract>
    Function GetNextBadge() As String

    ''' <summary>
    ''' Adds a visitor
    ''' </summary>
    <OperationContract>
    Function AddVisitorToUser(iUserID As Integer, sFirstName As String, sLastName As String, iBadgeID As Integer, ByRef v As VisitorData, ByRef sErr As String) As Boolean

    ''' <summary>
    ''' Deletes a visitor
    ''' </summary>
    <OperationContract>
    Function DeleteVisitor(iVisitorID As Integer, ByRef sErr As String) As Boolean

    ''' <summary>
    ''' Creates a new reader
    ''' </summary>
    <OperationContract>
    Function CreateReader(rdr As ReaderData, bCreateDoor As Boolean, ByRef iReaderID As Integer, ByRef sErr As String) As Boolean

    ''' <summary>
    ''' Creates a new door
    ''' </summary>
    <OperationContract>
    Function FindOrCreateDoor(sName As String, sErr As String) As DoorData

    ''' <summary>
    ''' Handles generating the new badge activity event and updating zone occupancy counts for the UserLastZoneData. Fires off events to attached clients
    ''' </summary>
    <OperationContract>
    Sub UserLastZoneHasChanged(lst As List(Of UserLastZoneData))

    ''' <summary>
    ''' Retrieves multiple pictures
    ''' </summary>
    <OperationContract>
    Function GetPictures(lstUserIds As List(Of Integer), lstPictureIds As List(Of Integer), bPicture As Boolean, bThumbnail As Boolean, bTiny As Boolean, ByRef sErr As String) As List(Of PictureData)

    ''' <summary>
    ''' Exits user for a give door
    ''' </summary>
    <OperationContract>
    Function ExitUser(iUserID As Integer, iReaderID As Integer, sReason As String, ByRef sErr As String) As Boolean

    ''' <summary>
    ''' The ByRef actRet and sErr values travel back in the reply. sFullData comes after sErr, so
    ''' callers usually pass all arguments in order. Renaming or reordering parameters changes the
    ''' message contract for every client built against it.
    ''' </summary>
    <OperationContract>
    Function EnterExitUser(iUserID As Integer, sUserName As String, iBadgeID As Integer, sBadgeNo As String, bAccessGranted As Boolean, iReaderID As Integer, iDoorID As Integer, dtTimestamp As DateTime, bEntryDirection As Boolean, ByRef actRet As BadgeActivityData, sMessage As String, iOccupants As Integer, sDestination As String, sCompany As String, ByRef sErr As String, sFullData As String) As Boolean

    ''' <summary>
    ''' mvd is ByRef, so the same object carries the request in and the filled summary back out.
    ''' </summary>
    <OperationContract>
    Function GetMapViewSummary(ByRef mvd As MapViewSummaryData, ByRef sErr As String) As Boolean
    <OperationContract>
    Function GetMapViewSummaries(iMapViewID As Integer, ByRef sErr As String) As List(Of MapViewSummaryData)

    ''' <summary>
    ''' The Boolean result reports whether the alarm was generated.
    ''' </summary>
    <OperationContract>
    Function GenerateAlarm(sDescription As String, sSource As String, iSourceType As Integer) As Boolean

    <OperationContract>
    Sub XPESettingsUpdated(settings As cSettingsVariables)

    <OperationContract>
    Sub RevokeTranslatorClient(clientId As Guid)

    <OperationContract>
    Sub ServerActivityData(lActivityData As List(Of ActivityData))

    <OperationContract>
    Sub ShowErrorMessage(smsg As String)

    <OperationContract>
    Sub XPEUDFsUpdated(lUDFs As List(Of UDFData))

    ''' <summary>
    ''' From client, notifies the service that a cached icon has been updated.
    ''' </summary>
    <OperationContract>
    Sub UpdateCachedVersionsResponse()

    <OperationContract>
    Sub PushReaderApprovalStatus(guid As String, status As Integer)

    <OperationContract>
    Sub RunStartupImportIfRequired()

    <OperationContract>
    Function GetConnectedReaderStreams() As List(Of ReaderData)

    ''' <summary>
    ''' sClient is passed alongside the events; nothing in the contract ties it to the session
    ''' identity.
    ''' </summary>
    <OperationContract>
    Sub AddToActivityQueue(lsEvents As List(Of String), sClient As String)

    ''' <summary>
    ''' sQRDecoded is an Optional ByRef. Callers who omit it still compile, but the decoded form is
    ''' then discarded.
    ''' </summary>
    <OperationContract>
    Function BuildReaderSetupData(iReaderID As Integer, Optional ByRef sQRDecoded As String = "") As String

    <OperationContract>
    Sub ClearHTTPServiceCache()

    <OperationContract>
    Sub DumpHTTPServiceCache(sTable As String)


    ''' <summary>
    ''' Runs the activity purges via settings parameters or use custom size lengths.
    ''' </summary>
    ''' <param name="iAge"></param>
    ''' <param name="iSize"></param>
    <OperationContract>
    Sub RunActivityAndLogPurge(Optional iAge As Integer = -1, Optional iSize As Integer = -1)

    ''' <summary>
    ''' The list is typed as BaseData, so each concrete type put in it must be known to the
    ''' serializer, or the reply fails to serialize. sOrder and sFilters are plain strings, and the
    ''' contract puts no limit on their content.
    ''' </summary>
    <OperationContract>
    Function FindDataObjects(tName As modXPEModelDataTypes.ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, ByRef sErr As String, Optional sFilterValue As String = "") As List(Of BaseData)

    ''' <summary>
    ''' The result is typed as BaseData, so the concrete type returned must be a known type of the
    ''' serializer.
    ''' </summary>
    <OperationContract>
    Function GetDataObject(XPEType As modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As BaseData

    ''' <summary>
    ''' Obsolete only raises a compiler warning. The method keeps its OperationContract, so it stays
    ''' callable over the wire.
    ''' </summary>
    <OperationContract, Obsolete("This was never really used")>
    Function GetDataObjectByExternalID(XPEType As modXPEModelDataTypes.ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As BaseData

    ''' <summary>
    ''' Obsolete only raises a compiler warning. The operation stays in the contract and callable.
    ''' </summary>
    <Obsolete("Use GetDataObjectCountAsync instead"), OperationContract>
    Function GetDataObjectCount(tName As modXPEModelDataTypes.ApplicationDataTypes, sField As String, sFilters As String, ByRef sErr As String, Optional sFilterValue As String = "") As Integer

    ''' <summary>
    ''' The explicit Name keeps "Async" in the operation name. Without it, WCF strips the suffix
    ''' from a Task-returning method, and this would take the name FindDataObjects already used
    ''' above.
    ''' </summary>
    <OperationContract(Name:="FindDataObjectsAsync"), FaultContract(GetType(TaskCancelledFault))>
    Function FindDataObjectsAsync(tName As modXPEModelDataTypes.ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, operationId As Guid, Optional sFilterValue As String = "") As Task(Of List(Of BaseData))

    ''' <summary>
    ''' The explicit Name keeps this apart from GetDataObject. Without it, WCF would strip "Async"
    ''' and both would share one operation name. operationId has the Guid type that CancelOperation
    ''' takes.
    ''' </summary>
    <OperationContract(Name:="GetDataObjectAsync"), FaultContract(GetType(TaskCancelledFault))>
    Function GetDataObjectAsync(XPEType As modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, operationId As Guid) As Task(Of BaseData)


    ''' <summary>
    ''' The explicit Name repeats the method name. Since the name does not end in "Async", WCF would
    ''' not strip anything here anyway.
    ''' </summary>
    <OperationContract(Name:="GetDataObjectAsyncCount"), FaultContract(GetType(TaskCancelledFault))>
    Function GetDataObjectAsyncCount(tName As modXPEModelDataTypes.ApplicationDataTypes, sField As String, sFilters As String, operationId As Guid, Optional sFilterValue As String = "") As Task(Of Integer)

    ''' <summary>
    ''' sFilter defaults to an empty string only for callers compiled against this interface.
    ''' Proxy-generated clients get no default.
    ''' </summary>
    <OperationContract>
    Function GetLDAPGroups(config As LDAPConfigData, Optional sFilter As String = "") As List(Of LDAPGroup)

    <OperationContract>
    Function SyncLDAPServer(config As LDAPConfigData) As Boolean

    <OperationContract>
    Function ConnectLDAPServer(config As LDAPConfigData) As Boolean

    ''' <summary>
    ''' Updates an existing object or creates a new one if the ID is &lt;1
    ''' </summary>
    <OperationContract>
    Function UpdateOrCreateDataObject(ByRef oData As BaseData, ByRef sErr As String) As Boolean

    ''' <summary>
    ''' Every element is sent as BaseData, so each concrete subtype in the list must be a known type
    ''' of the serializer.
    ''' </summary>
    <OperationContract>
    Sub DataObjectsUpdated(lst As List(Of BaseData))

    ''' <summary>
    ''' Deletes a data object with the given ExternalID
    ''' </summary>
    <OperationContract>
    Function DeleteDataObjectByExternal(XPEType As modXPEModelDataTypes.ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As Boolean

    ''' <summary>
    ''' Deletes a data object with the given ID
    ''' </summary>
    <OperationContract>
    Function DeleteDataObject(XPEType As modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As Boolean

    ''' <summary>
    ''' bd is passed by value, so changes the server makes to it are not returned to the caller.
    ''' </summary>
    <OperationContract>
    Function RestoreDataObject(XPEType As modXPEModelDataTypes.ApplicationDataTypes, bd As BaseData, ByRef sErr As String) As Boolean


    ''' <summary>
    ''' dataObj is ByRef, so the object the caller passes is replaced by the one the server sends
    ''' back.
    ''' </summary>
    <OperationContract>
    Function GetDataObjectAndDepedencies(XPEType As modXPEModelDataTypes.ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, ByRef dataObj As BaseData, ByRef sErr As String) As Boolean

    ''' <summary>
    ''' The explicit Name stops WCF from stripping "Async" and clashing with
    ''' GetDataObjectAndDepedencies above.
    ''' </summary>
    <OperationContract(Name:="GetDataObjectAndDepedenciesAsync"), FaultContract(GetType(TaskCancelledFault))>
    Function GetDataObjectAndDepedenciesAsync(XPEType As modXPEModelDataTypes.ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, iRecordID As Integer, operationId As Guid) As Task(Of BaseData)

    ''' <summary>
    ''' With no explicit Name, WCF drops the "Async" suffix, so the wire operation is named
    ''' GetDataManagerSyncs. Cancellation reaches the client as a TaskCancelledFault.
    ''' </summary>
    <OperationContract, FaultContract(GetType(TaskCancelledFault))>
    Function GetDataManagerSyncsAsync(filter As SyncSummaryFilter, iLimit As Integer, ioffset As Integer, sOrderBy As String, operationId As Guid, DMGuid As Guid) As Task(Of AsyncDataTableResult)

    ''' <summary>
    ''' With no explicit Name, the wire operation is named GetDataManagerSyncCount.
    ''' </summary>
    <OperationContract, FaultContract(GetType(TaskCancelledFault))>
    Function GetDataManagerSyncCountAsync(filter As SyncSummaryFilter, operationId As Guid, DMGuid As Guid) As Task(Of Integer)

    <OperationContract, FaultContract(GetType(TaskCancelledFault))>
    Function GetDataManagerSyncLogsAsync(iSyncID As Integer, filter As SyncLogFilter, iLimit As Integer, iOffset As Integer, operationId As Guid) As Task(Of AsyncDataTableResult)

    <OperationContract, FaultContract(GetType(TaskCancelledFault))>
    Function GetDataManagerSyncLogCountAsync(iSyncID As Integer, filter As SyncLogFilter, operationId As Guid) As Task(Of Integer)

    ''' <summary>
    ''' operationId matches the Guid type that CancelOperation takes. A cancelled run is reported as
    ''' a TaskCancelledFault, not as an ErrorResult.
    ''' </summary>
    <OperationContract, FaultContract(GetType(TaskCancelledFault))>
    Function ResetAllFacialTemplatesAsync(operationId As Guid) As Task(Of ErrorResult)

    ''' <summary>
    ''' One-way: the caller gets no reply and is not told whether any operation matched the Guid. A
    ''' one-way operation must stay a Sub.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub CancelOperation(operationId As Guid)
    ''' <summary>
    ''' One-way like CancelOperation. An empty list sends a message that carries no Guids.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub CancelOperations(lst As List(Of Guid))

    <OperationContract, FaultContract(GetType(TaskCancelledFault))>
    Function RunDataManagerFullTestAsync(operationId As Guid) As Task(Of SyncResult)

    ''' <summary>
    ''' The Dictionary is serialized as a key/value collection keyed by SyncType.
    ''' </summary>
    <OperationContract>
    Function GetDataManagerSyncStatus(dmGuid As Guid) As Dictionary(Of modXPEModelDataTypes.SyncType, Boolean)

    ''' <summary>
    ''' One-way: the call returns before the reload finishes, and any failure is not reported to the
    ''' caller.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub ReloadOAuthProviders()

    ''' <summary>
    ''' The Nothing defaults exist only for callers compiled against this interface. Proxy-generated
    ''' clients must pass both arguments.
    ''' </summary>
    <OperationContract, FaultContract(GetType(TaskCancelledFault))>
    Function GetOAuthProviderGroupsAsync(provider As Ralvaria.Authentication.OAuthConfigData, Optional groupIds As List(Of String) = Nothing, Optional searchFilter As String = Nothing) As Task(Of Ralvaria.Authentication.OAuthGroupsResult)

    <OperationContract, FaultContract(GetType(TaskCancelledFault))>
    Function SyncOAuthProviderAsync(provider As Ralvaria.Authentication.OAuthConfigData) As Task(Of Boolean)

End Interface
