' Exposes the XPressEntry API and its callback interfaces on one class by relaying each call to
' the object returned by _XPressEntryAPIInstance, passing every argument in the same order and
' returning the callee's result unchanged. Every relay passes False to _XPressEntryAPIInstance
' except SilentPing, which passes True. ShowErrorMessage and EventModified are handled here
' instead, by raising the class's own events, and XPESettingsUpdated clears the settings' changes
' after relaying them. No member catches exceptions, so any failure thrown by the callee reaches
' the caller as is. ByRef outputs such as sErr come back only as far as the callee writes them.
Imports Ralvaria.Authentication
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Imports XPressEntry

Partial Public Class cXPressEntryAPIServiceInterface
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryAPICallbacks
    Implements XPressEntry.IXPressEntryEventsCallbacks
    Implements XPressEntry.IRalvariaRFIDCallbacks
    Implements IDisposable


    ''' <summary>
    ''' Dispose(True) runs the class's Boolean overload first, and GC.SuppressFinalize is reached
    ''' only if that call returns without throwing. Suppression stops the runtime from running a
    ''' finalizer for an object that has already been cleaned up, so swapping the two lines would
    ''' suppress finalization even when cleanup fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' sErr is ByRef here, and text the callee writes into its error argument reaches the caller
    ''' only when the callee also takes that argument ByRef; the same holds for every ByRef
    ''' parameter relayed in this class.
    ''' </summary>
    Public Function IsBadgeNumberInUse(sBadge As String, sUserID As String, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.IsBadgeNumberInUse
        Return _XPressEntryAPIInstance(False).IsBadgeNumberInUse(sBadge, sUserID, sErr)
    End Function

    ''' <summary>
    ''' The Optional default of "" lets callers omit sErr, but this wrapper always passes sErr
    ''' explicitly, so the callee's own default for that parameter never applies.
    ''' </summary>
    Public Function DeleteBadge(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressEntryAPI.DeleteBadge
        Return _XPressEntryAPIInstance(False).DeleteBadge(iID, sErr)
    End Function

    ''' <summary>
    ''' The callee's list reference is returned directly, with nothing copied or filtered here, so a
    ''' Nothing result or an empty list reaches the caller as is.
    ''' </summary>
    Public Function GetAllReaders(ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryAPI.GetAllReaders
        Return _XPressEntryAPIInstance(False).GetAllReaders(sErr)
    End Function

    ''' <summary>
    ''' When iReaderID is omitted, the wrapper passes -1 explicitly. A call
    ''' GetIDScanReaderCount(sErr) therefore reaches the callee as (sErr, -1).
    ''' </summary>
    Public Function GetIDScanReaderCount(ByRef sErr As String, Optional iReaderID As Integer = -1) As Integer Implements IXPressEntryAPI.GetIDScanReaderCount
        Return _XPressEntryAPIInstance(False).GetIDScanReaderCount(sErr, iReaderID)
    End Function

    ''' <summary>
    ''' The three license getters are separate interface members with the same shape, and each
    ''' returns the callee's string unchanged, including Nothing or an empty string.
    ''' </summary>
    Public Function GetIDScanLicense(ByRef sErr As String) As String Implements IXPressEntryAPI.GetIDScanLicense
        Return _XPressEntryAPIInstance(False).GetIDScanLicense(sErr)
    End Function

    Public Function GetIDScanLicenseiOS(ByRef sErr As String) As String Implements IXPressEntryAPI.GetIDScanLicenseiOS
        Return _XPressEntryAPIInstance(False).GetIDScanLicenseiOS(sErr)
    End Function

    Public Function GetIDScanMRZLicense(ByRef sErr As String) As String Implements IXPressEntryAPI.GetIDScanMRZLicense
        Return _XPressEntryAPIInstance(False).GetIDScanMRZLicense(sErr)
    End Function

    ''' <summary>
    ''' The Integer count is returned as the callee computes it. No lower or upper bound is applied
    ''' here.
    ''' </summary>
    Public Function GetIDScanLicenseCount(ByRef sErr As String) As Integer Implements IXPressEntryAPI.GetIDScanLicenseCount
        Return _XPressEntryAPIInstance(False).GetIDScanLicenseCount(sErr)
    End Function

    ''' <summary>
    ''' Both flags pass through unchanged and the wrapper applies no filtering of its own, so how
    ''' bRFIDOnly and bEnabledOnly combine is decided entirely by the callee.
    ''' </summary>
    Public Function GetFilteredReaders(bRFIDOnly As Boolean, bEnabledOnly As Boolean, Optional ByRef sErr As String = "") As List(Of ReaderData) Implements IXPressEntryAPI.GetFilteredReaders
        Return _XPressEntryAPIInstance(False).GetFilteredReaders(bRFIDOnly, bEnabledOnly, sErr)
    End Function

    ''' <summary>
    ''' iLimit, iOffset and iID are all required here, unlike GetUsers, where iID defaults to -1. A
    ''' caller of GetBadges must supply all three.
    ''' </summary>
    Public Function GetBadges(iLimit As Integer,
                              iOffset As Integer,
                              iID As Integer,
                              Optional ByRef sErr As String = "") As List(Of BadgeData) Implements IXPressEntryAPI.GetBadges
        ' Arguments are passed by position. Reordering the Integer parameters on either side
        ' without updating this call would compile and silently swap values such as iLimit and
        ' iOffset.
        Return _XPressEntryAPIInstance(False).GetBadges(iLimit,
                                      iOffset,
                                      iID,
                                      sErr)
    End Function

    ''' <summary>
    ''' Bound to the IXPressEntryEvents member rather than IXPressEntryAPI. The defaults are fixed
    ''' here, so a call GetUsers(50, 0) reaches the callee as (50, 0, -1, "", "", -1, False).
    ''' </summary>
    Public Function GetUsers(iLimit As Integer,
                             iOffset As Integer,
                             Optional iID As Integer = -1,
                             Optional ByRef sErr As String = "",
                             Optional sFilter As String = "",
                             Optional ByRef iTotalAvailable As Integer = -1,
                             Optional bLoadUDFs As Boolean = False) As List(Of UserData) Implements IXPressEntryEvents.GetUsers
        ' iTotalAvailable, like sErr, is ByRef and passed straight through. A total count written
        ' by the callee therefore lands in the caller's variable, provided the callee's parameter
        ' is ByRef too.
        Return _XPressEntryAPIInstance(False).GetUsers(iLimit,
                                     iOffset,
                                     iID,
                                     sErr,
                                     sFilter,
                                     iTotalAvailable,
                                     bLoadUDFs)
    End Function

    ''' <summary>
    ''' iPage and iTotal are ByRef, so the callee can move the page and report a total back through
    ''' this wrapper. The spelling of iLImit is only a local parameter name and does not affect the
    ''' call.
    ''' </summary>
    Public Function GetUsersWithIncrement(iUserID As Integer,
                                          iLImit As Integer,
                                          ByRef iPage As Integer,
                                          sFilter As String,
                                          ByRef iTotal As Integer,
                                          Optional ByRef sErr As String = "") As List(Of UserData) Implements IXPressEntryEvents.GetUsersWithIncrement
        Return _XPressEntryAPIInstance(False).GetUsersWithIncrement(iUserID,
                                                  iLImit,
                                                  iPage,
                                                  sFilter,
                                                  iTotal,
                                                  sErr)
    End Function

    ''' <summary>
    ''' This overload takes only paging arguments and is separate from the filtered GetBadgeActivity
    ''' overload further down. VB picks between them by argument count and types; for example, three
    ''' arguments with the last a String select this one.
    ''' </summary>
    Public Function GetBadgeActivity(iLimit As Integer,
                                     iOffset As Integer,
                                     Optional ByRef sErr As String = "") As List(Of ActivityData) Implements IXPressEntryAPI.GetBadgeActivity
        Return _XPressEntryAPIInstance(False).GetBadgeActivity(iLimit,
                                             iOffset,
                                             sErr)
    End Function

    ''' <summary>
    ''' Declared without an access modifier, which in a VB class makes it Public. lUDFs defaults to
    ''' Nothing, and that Nothing is forwarded as is rather than replaced with an empty list.
    ''' </summary>
    Function GetBadgeActivityDataTable(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "", Optional lUDFs As List(Of UDFData) = Nothing) As DataTable Implements IXPressEntryAPI.GetBadgeActivityDataTable
        Return _XPressEntryAPIInstance(False).GetBadgeActivityDataTable(iLimit, iOffset, sErr, lUDFs)
    End Function

    ''' <summary>
    ''' Unlike most relays here, this member takes no error string. A failure can reach the caller
    ''' only through the returned DataSet or as an exception.
    ''' </summary>
    Public Function GetAlarms(sWhere As String, iLimit As Integer, iOffset As Integer) As DataSet Implements IXPressEntryAPI.GetAlarms
        Return _XPressEntryAPIInstance(False).GetAlarms(sWhere, iLimit, iOffset)
    End Function

    ''' <summary>
    ''' bAcknowledged and sWhere are forwarded verbatim, and the count is returned as the callee
    ''' computes it.
    ''' </summary>
    Public Function GetAlarmsCount(bAcknowledged As Boolean, sWhere As String, Optional ByRef sErr As String = "") As Integer Implements IXPressEntryApi.GetAlarmsCount
        Return _XPressEntryAPIInstance(False).GetAlarmsCount(bAcknowledged, sWhere, sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's Boolean. No error text is available through this member, so a False
    ''' result carries no reason.
    ''' </summary>
    Public Function UpdateAlarms(bAcknowledge As Boolean, lstAlarmIDs As List(Of Integer)) As Boolean Implements IXPressEntryAPI.UpdateAlarms
        Return _XPressEntryAPIInstance(False).UpdateAlarms(bAcknowledge, lstAlarmIDs)
    End Function

    ''' <summary>
    ''' iBadgeId is an Optional ByRef parameter with default -1. To read an ID back, a caller must
    ''' pass its own variable, because an omitted optional ByRef argument leaves the caller nothing
    ''' to read afterwards.
    ''' </summary>
    Public Function SaveOrUpdateBadge(bd As BadgeData, Optional ByRef sErr As String = "", Optional bDeleteBadge As Boolean = False, Optional ByRef iBadgeId As Integer = -1) As Boolean Implements IXPressEntryAPI.SaveOrUpdateBadge
        Return _XPressEntryAPIInstance(False).SaveOrUpdateBadge(bd, sErr, bDeleteBadge, iBadgeId)
    End Function

    ''' <summary>
    ''' Both parameters are optional, so UpdateAlerts() reaches the callee as (True, -1) and
    ''' UpdateAlerts(False) as (False, -1).
    ''' </summary>
    Public Function UpdateAlerts(Optional bAcknowledge As Boolean = True, Optional iID As Integer = -1) As Boolean Implements IXPressEntryAPI.UpdateAlerts
        Return _XPressEntryAPIInstance(False).UpdateAlerts(bAcknowledge, iID)
    End Function

    ''' <summary>
    ''' Takes no arguments and returns the callee's role object unchanged, including Nothing.
    ''' </summary>
    Public Function GetLoggedInRole() As LoggedInUserRoleData Implements IXPressEntryAPI.GetLoggedInRole
        Return _XPressEntryAPIInstance(False).GetLoggedInRole()
    End Function

    ''' <summary>
    ''' The callee's parameterless function is called without parentheses, which VB allows, and its
    ''' SettingsData is returned unchanged.
    ''' </summary>
    Public Function GetSettingsData() As XPressEntry.SettingsData Implements IXPressEntryAPI.GetSettingsData
        Return _XPressEntryAPIInstance(False).GetSettingsData

    End Function

    ''' <summary>
    ''' The Integer result and the ByRef sReaderName are the only outputs. The caller's sReaderName
    ''' changes only if the callee assigns it through a ByRef parameter.
    ''' </summary>
    Public Function FindOrCreateClientReader(sComputerName As String, sGuid As String, ByRef sReaderName As String) As Integer Implements IXPressEntryAPI.FindOrCreateClientReader
        Return _XPressEntryAPIInstance(False).FindOrCreateClientReader(sComputerName, sGuid, sReaderName)
    End Function

    ''' <summary>
    ''' iUserID and iBadgeID are both Integers passed by position, so their order must match the
    ''' callee's signature.
    ''' </summary>
    Public Function GetBadgePrintingDatatable(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetBadgePrintingDatatable
        Return _XPressEntryAPIInstance(False).GetBadgePrintingDatatable(iUserID, iBadgeID, sErr)
    End Function

#Region "RFID connectivity"
    ''' <summary>
    ''' The Integer state is returned exactly as the callee supplies it, with no mapping here. sIP
    ''' is ByRef, so an address written by the callee can come back to the caller.
    ''' </summary>
    Public Function RFID_GetReaderState(iReaderID As Integer, ByRef sIP As String) As Integer Implements IXPressEntryAPI.RFID_GetReaderState
        Return _XPressEntryAPIInstance(False).RFID_GetReaderState(iReaderID, sIP)
    End Function

    ''' <summary>
    ''' All four arguments go by position, and three of them are Integers. The order bOpenGate,
    ''' iReaderID, iAntennaId, iSeconds must therefore match the callee's, or values would swap
    ''' without any compile error.
    ''' </summary>
    Public Sub RFID_NotifyReaderActuateRelay(bOpenGate As Boolean, iReaderID As Integer, iAntennaId As Integer, iSeconds As Integer) Implements IXPressEntryAPI.RFID_NotifyReaderActuateRelay
        _XPressEntryAPIInstance(False).RFID_NotifyReaderActuateRelay(bOpenGate, iReaderID, iAntennaId, iSeconds)
    End Sub

    ''' <summary>
    ''' A Sub with no result: the caller learns of a failure only if the callee throws.
    ''' </summary>
    Public Sub RFID_NotifyReadersDisconnect(iReaderID As Integer) Implements IXPressEntryAPI.RFID_NotifyReadersDisconnect
        _XPressEntryAPIInstance(False).RFID_NotifyReadersDisconnect(iReaderID)
    End Sub

    ''' <summary>
    ''' Like the disconnect relay, this returns nothing, so success is visible only as the absence
    ''' of an exception.
    ''' </summary>
    Public Sub RFID_NotifyReadersRemoval(iReaderID As Integer) Implements IXPressEntryAPI.RFID_NotifyReadersRemoval
        _XPressEntryAPIInstance(False).RFID_NotifyReadersRemoval(iReaderID)
    End Sub

    ''' <summary>
    ''' Both lists default to Nothing and are forwarded as Nothing when omitted, not as empty lists.
    ''' RFID_NotifyReadersToUpdatePersonel() therefore reaches the callee as (Nothing, Nothing).
    ''' </summary>
    Public Sub RFID_NotifyReadersToUpdatePersonel(Optional lsBadgeNo As List(Of BadgeData) = Nothing, Optional lsBadgesToDelete As List(Of String) = Nothing) Implements IXPressEntryAPI.RFID_NotifyReadersToUpdatePersonel
        _XPressEntryAPIInstance(False).RFID_NotifyReadersToUpdatePersonel(lsBadgeNo, lsBadgesToDelete)
    End Sub

    ''' <summary>
    ''' iReaderId is forwarded unchanged, and the Sub reports nothing back.
    ''' </summary>
    Public Sub RFID_NotifyReadersToDeleteActivities(iReaderId As Integer) Implements IXPressEntryAPI.RFID_NotifyReadersToDeleteActivities
        _XPressEntryAPIInstance(False).RFID_NotifyReadersToDeleteActivities(iReaderId)
    End Sub

    ''' <summary>
    ''' The default -1 is passed explicitly, so RFID_UpdateOrCreateReaderThreadsFromDatabase()
    ''' reaches the callee with -1 rather than with any default the callee declares.
    ''' </summary>
    Public Sub RFID_UpdateOrCreateReaderThreadsFromDatabase(Optional iReaderID As Integer = -1) Implements IXPressEntryAPI.RFID_UpdateOrCreateReaderThreadsFromDatabase
        _XPressEntryAPIInstance(False).RFID_UpdateOrCreateReaderThreadsFromDatabase(iReaderID)
    End Sub

    ''' <summary>
    ''' The explicit ByVal matches VB's default passing mode, so the caller's iReaderID cannot be
    ''' changed by the callee.
    ''' </summary>
    Public Sub RFID_NotifyReaderToRestoreFactoryDefaults(ByVal iReaderID As Integer) Implements IXPressEntryAPI.RFID_NotifyReaderToRestoreFactoryDefaults
        _XPressEntryAPIInstance(False).RFID_NotifyReaderToRestoreFactoryDefaults(iReaderID)
    End Sub
#End Region

#Region "DataManager Connectivity"
    ''' <summary>
    ''' Takes no arguments and returns nothing. Any effect depends entirely on the callee.
    ''' </summary>
    Public Sub DataManagerRestartAll() Implements IXPressEntryApi.DataManagerRestartAll
        _XPressEntryAPIInstance(False).DataManagerRestartAll()
    End Sub

    ''' <summary>
    ''' The Hashtable reference is handed over as received. DMGuid is a Guid structure and is
    ''' therefore copied into the call.
    ''' </summary>
    Public Sub DataManagerSettingsUpdated(DMGuid As Guid, htSettings As Hashtable) Implements IXPressEntryApi.DataManagerSettingsUpdated
        _XPressEntryAPIInstance(False).DataManagerSettingsUpdated(DMGuid, htSettings)
    End Sub

    ''' <summary>
    ''' sKey and sValue are forwarded verbatim, with DMGuid identifying the target.
    ''' </summary>
    Public Sub DataManagerTableStateChanged(DMGuid As Guid, sKey As String, sValue As String) Implements IXPressEntryApi.DataManagerTableStateChanged
        _XPressEntryAPIInstance(False).DataManagerTableStateChanged(DMGuid, sKey, sValue)
    End Sub

    ''' <summary>
    ''' The run and cancel relays below share the same (DMGuid, SyncType) argument shape, so a
    ''' caller can cancel with the same pair it used to start a sync.
    ''' </summary>
    Public Sub DataManagerRunSync(DMGuid As Guid, st As modXPEModelDataTypes.SyncType) Implements IXPressEntryApi.DataManagerRunSync
        _XPressEntryAPIInstance(False).DataManagerRunSync(DMGuid, st)
    End Sub

    ''' <summary>
    ''' Forwards the same DMGuid and SyncType pair as DataManagerRunSync, and returns nothing.
    ''' </summary>
    Public Sub DataManagerCancelSync(DMGuid As Guid, st As modXPEModelDataTypes.SyncType) Implements IXPressEntryApi.DataManagerCancelSync
        _XPressEntryAPIInstance(False).DataManagerCancelSync(DMGuid, st)
    End Sub

    ''' <summary>
    ''' Returns the callee's dictionary keyed by SyncType unchanged. A SyncType absent from it is
    ''' not filled in here.
    ''' </summary>
    Public Function GetDataManagerSyncStatus(dmGuid As Guid) As Dictionary(Of modXPEModelDataTypes.SyncType, Boolean) Implements IXPressEntryApi.GetDataManagerSyncStatus

        Return _XPressEntryAPIInstance(False).GetDataManagerSyncStatus(dmGuid)
    End Function

#End Region

#Region "Server to Client"
    ''' <summary>
    ''' The relay runs before settings.ClearChanges(), so the callee sees the object before whatever
    ''' ClearChanges resets. If the relay throws, ClearChanges is skipped. The Sub has no access
    ''' modifier and is therefore Public.
    ''' </summary>
    Sub XPESettingsUpdated(settings As cSettingsVariables) Implements IXPressEntryAPI.XPESettingsUpdated
        _XPressEntryAPIInstance(False).XPESettingsUpdated(settings)
        settings.ClearChanges()
    End Sub

    ''' <summary>
    ''' clientId is a Guid structure, so the callee receives its own copy of the value.
    ''' </summary>
    Sub RevokeTranslatorClient(clientId As Guid) Implements IXPressEntryAPI.RevokeTranslatorClient
        _XPressEntryAPIInstance(False).RevokeTranslatorClient(clientId)
    End Sub

    ''' <summary>
    ''' The activity list reference is handed to the callee as received, with no filtering here.
    ''' </summary>
    Public Sub ServerActivityData(lActivityData As List(Of ActivityData)) Implements IXPressEntryAPI.ServerActivityData
        _XPressEntryAPIInstance(False).ServerActivityData(lActivityData)
    End Sub

    ''' <summary>
    ''' Forwards the UDF list as received, including Nothing.
    ''' </summary>
    Public Sub XPEUDFsUpdated(lUDFs As List(Of UDFData)) Implements IXPressEntryAPI.XPEUDFsUpdated
        _XPressEntryAPIInstance(False).XPEUDFsUpdated(lUDFs)
    End Sub

    ''' <summary>
    ''' Handled locally instead of relayed. RaiseEvent calls each OnShowErrorMessage handler
    ''' synchronously on the calling thread and does nothing when no handler is attached.
    ''' </summary>
    Sub ShowErrorMessage(sMsg As String) Implements IXPressEntryAPI.ShowErrorMessage
        RaiseEvent OnShowErrorMessage(sMsg)
    End Sub

    ''' <summary>
    ''' Takes no arguments and reports nothing back to the caller.
    ''' </summary>
    Public Sub UpdateCachedVersionsResponse() Implements IXPressEntryAPI.UpdateCachedVersionsResponse
        _XPressEntryAPIInstance(False).UpdateCachedVersionsResponse()
    End Sub

    ''' <summary>
    ''' Declared without an access modifier and therefore Public. It relays with no arguments and no
    ''' result.
    ''' </summary>
    Sub RunStartupImportIfRequired() Implements IXPressEntryAPI.RunStartupImportIfRequired
        _XPressEntryAPIInstance(False).RunStartupImportIfRequired()
    End Sub

    ''' <summary>
    ''' Takes no arguments and returns the callee's list unchanged.
    ''' </summary>
    Public Function GetConnectedReaderStreams() As List(Of ReaderData) Implements IXPressEntryAPI.GetConnectedReaderStreams
        Return _xpressEntryApiInstance(False).GetConnectedReaderStreams()
    End Function


    ''' <summary>
    ''' Returns the callee's list unchanged, with sErr passed ByRef.
    ''' </summary>
    Public Function GetAllHandhelds(ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryApi.GetAllHandhelds
        Return _XPressEntryAPIInstance(False).GetAllHandhelds(sErr)
    End Function

    ''' <summary>
    ''' iPanelID is forwarded unchanged, and the callee's list comes back as is.
    ''' </summary>
    Public Function GetExternalReadersForPanel(iPanelID As Integer, ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryAPI.GetExternalReadersForPanel
        Return _XPressEntryAPIInstance(False).GetExternalReadersForPanel(iPanelID, sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's door list with no filtering, and sErr is passed ByRef.
    ''' </summary>
    Public Function GetAllDoors(ByRef sErr As String) As List(Of DoorData) Implements IXPressEntryAPI.GetAllDoors
        Return _XPressEntryAPIInstance(False).GetAllDoors(sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's Boolean. readerId, command and parameters are forwarded verbatim.
    ''' </summary>
    Public Function PushMostRecentPendingMdmCommand(readerId As Integer, command As String, parameters As String) As Boolean Implements IXPressEntryAPI.PushMostRecentPendingMdmCommand
        Return _xpressEntryApiInstance(False).PushMostRecentPendingMdmCommand(readerId, command, parameters)
    End Function

#End Region

#Region "MusterSites"
    ''' <summary>
    ''' The callee's Boolean is returned unchanged, and sErr carries any error text back to the
    ''' caller.
    ''' </summary>
    Public Function CancelMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.CancelMuster
        Return _XPressEntryAPIInstance(False).CancelMuster(iMusterSiteID, sErr)
    End Function

    ''' <summary>
    ''' Two Integers, two Strings and a Boolean go by position. Reordering iMusterSiteID and
    ''' iExistingMusterID, or sMusterName and sMusterDescription, would compile and swap their
    ''' values.
    ''' </summary>
    Public Function FinishMuster(iMusterSiteID As Integer, iExistingMusterID As Integer, sMusterName As String, sMusterDescription As String, bExisting As Boolean, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.FinishMuster
        Return _XPressEntryAPIInstance(False).FinishMuster(iMusterSiteID, iExistingMusterID, sMusterName, sMusterDescription, bExisting, sErr)
    End Function

    ''' <summary>
    ''' The Integer iLimit and the String sFilter are forwarded verbatim.
    ''' </summary>
    Public Function GetMissingMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData) Implements IXPressEntryMusterAPI.GetMissingMusterUsers
        Return _XPressEntryAPIInstance(False).GetMissingMusterUsers(iMusterSiteID, sFilter, iLimit, sErr)
    End Function

    ''' <summary>
    ''' Defaults are fixed here. GetMusterActivity(dt, 3) reaches the callee as (dt, 3, "", 200,
    ''' False), so an omitted record limit means 200 rows are requested.
    ''' </summary>
    Public Function GetMusterActivity(dMoreRecentThan As DateTime, iMusterSite As Integer, Optional sWhere As String = "", Optional iRecordLimit As Integer = 200, Optional bShowImages As Boolean = False) As DataTable Implements IXPressEntryMusterAPI.GetMusterActivity
        Return _XPressEntryAPIInstance(False).GetMusterActivity(dMoreRecentThan, iMusterSite, sWhere, iRecordLimit, bShowImages)
    End Function

    ''' <summary>
    ''' Returns the callee's list unchanged, with sErr passed ByRef.
    ''' </summary>
    Public Function GetMusterSites(ByRef sErr As String) As List(Of MusterSiteData) Implements IXPressEntryMusterAPI.GetMusterSites
        Return _XPressEntryAPIInstance(False).GetMusterSites(sErr)
    End Function

    ''' <summary>
    ''' The same argument shape as GetMissingMusterUsers, but the result is a list of
    ''' MusterActivityData instead of UserData.
    ''' </summary>
    Public Function GetScannedMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData) Implements IXPressEntryMusterAPI.GetScannedMusterUsers
        Return _XPressEntryAPIInstance(False).GetScannedMusterUsers(iMusterSiteID, sFilter, iLimit, sErr)
    End Function

    ''' <summary>
    ''' Ten arguments go by position, six of them Integers (iMusterSiteID, iStartZoneID,
    ''' iMusterZoneID, iUserID, iBadgeID, iReaderID). A reorder on either side would compile and
    ''' silently swap values, so the order must be kept in step.
    ''' </summary>
    Public Function MusterUser(iMusterSiteID As Integer, iStartZoneID As Integer, iMusterZoneID As Integer, dtTime As DateTime, iUserID As Integer, sUsername As String, iBadgeID As Integer, sBadgeNo As String, iReaderID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.MusterUser
        Return _XPressEntryAPIInstance(False).MusterUser(iMusterSiteID, iStartZoneID, iMusterZoneID, dtTime, iUserID, sUsername, iBadgeID, sBadgeNo, iReaderID, sErr)
    End Function

    ''' <summary>
    ''' The whole activity list is relayed in one call, and one Boolean and one sErr report on the
    ''' batch as a whole.
    ''' </summary>
    Public Function MusterUsers(lMusterActivities As List(Of MusterActivityData), ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.MusterUsers
        Return _XPressEntryAPIInstance(False).MusterUsers(lMusterActivities, sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's Boolean for iMusterSiteID, with sErr passed ByRef.
    ''' </summary>
    Public Function ResetMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.ResetMuster
        Return _XPressEntryAPIInstance(False).ResetMuster(iMusterSiteID, sErr)
    End Function
#End Region

#Region "Handheld Messaging"
    ''' <summary>
    ''' iControlMessage is an Integer passed through without validation here, and lstReaderIDs is
    ''' forwarded as received.
    ''' </summary>
    Public Function SendHandheldControlMessage(lstReaderIDs As List(Of Integer), iControlMessage As Integer, iUserID As Integer, sMsg As String) As Boolean Implements IXPressEntryAPI.SendHandheldControlMessage
        Return _XPressEntryAPIInstance(False).SendHandheldControlMessage(lstReaderIDs, iControlMessage, iUserID, sMsg)
    End Function

#End Region

#Region "Events"

    ''' <summary>
    ''' Returns the callee's Boolean. sErr is ByRef.
    ''' </summary>
    Public Function DeleteEvent(iEventID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryEvents.DeleteEvent
        Return _XPressEntryAPIInstance(False).DeleteEvent(iEventID, sErr)
    End Function

    ''' <summary>
    ''' Three inputs are forwarded by position: the search text and two flags. Swapping
    ''' bIncludeArchived and bOnlyUpcomingEvents on either side would go unnoticed by the compiler.
    ''' </summary>
    Public Function ListEvents(sSearchVal As String, bIncludeArchived As Boolean, bOnlyUpcomingEvents As Boolean, ByRef sErr As String) As List(Of EventData) Implements IXPressEntryEvents.ListEvents
        Return _XPressEntryAPIInstance(False).ListEvents(sSearchVal, bIncludeArchived, bOnlyUpcomingEvents, sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's EventData unchanged, including Nothing.
    ''' </summary>
    Public Function LoadEvent(iEventID As Integer, ByRef sErr As String) As EventData Implements IXPressEntryEvents.LoadEvent
        Return _XPressEntryAPIInstance(False).LoadEvent(iEventID, sErr)
    End Function

    ''' <summary>
    ''' Ev is ByRef, so the caller's variable refers to whatever object the callee leaves in it,
    ''' when the callee's parameter is ByRef too.
    ''' </summary>
    Public Function SaveEvent(ByRef Ev As EventData, ByRef sErr As String) As Boolean Implements IXPressEntryEvents.SaveEvent
        Return _XPressEntryAPIInstance(False).SaveEvent(Ev, sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's list unchanged.
    ''' </summary>
    Public Function GetCompanies(ByRef sErr As String) As List(Of CompanyData) Implements IXPressEntryEvents.GetCompanies
        Return _XPressEntryAPIInstance(False).GetCompanies(sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's list unchanged.
    ''' </summary>
    Public Function GetGroups(ByRef sErr As String) As List(Of GroupData) Implements IXPressEntryEvents.GetGroups
        Return _XPressEntryAPIInstance(False).GetGroups(sErr)
    End Function

    ''' <summary>
    ''' The parameter name serr differs only in case from sErr, and VB treats it as an ordinary
    ''' local name.
    ''' </summary>
    Public Function GetUsersForGroups(lstGroupIDs As List(Of Integer), ByRef serr As String) As List(Of UserData) Implements IXPressEntryEvents.GetUsersForGroups
        Return _XPressEntryAPIInstance(False).GetUsersForGroups(lstGroupIDs, serr)
    End Function

    ''' <summary>
    ''' Returns the callee's list unchanged.
    ''' </summary>
    Public Function GetZones(ByRef sErr As String) As List(Of ZoneData) Implements IXPressEntryEvents.GetZones
        Return _XPressEntryAPIInstance(False).GetZones(sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's DataTable for iEventID unchanged.
    ''' </summary>
    Public Function ListEventActivities(iEventID As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryEvents.ListEventActivities
        Return _XPressEntryAPIInstance(False).ListEventActivities(iEventID, sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's list unchanged.
    ''' </summary>
    Public Function GetGroupUsers(ByRef sErr As String) As List(Of GroupUserData) Implements IXPressEntryEvents.GetGroupUsers
        Return _XPressEntryAPIInstance(False).GetGroupUsers(sErr)
    End Function

    ''' <summary>
    ''' The ID list is forwarded as received, and one Boolean covers the whole list.
    ''' </summary>
    Public Function DeleteEventActivities(lstActivityIDs As List(Of Integer), ByRef sErr As String) As Boolean Implements IXPressEntryEvents.DeleteEventActivities
        Return _XPressEntryAPIInstance(False).DeleteEventActivities(lstActivityIDs, sErr)
    End Function


    ''' <summary>
    ''' Handled locally like ShowErrorMessage. OnEventModified handlers run synchronously with
    ''' iEventID before this Sub returns.
    ''' </summary>
    Public Sub EventModified(iEventID As Integer) Implements IXPressEntryEventsCallbacks.EventModified
        RaiseEvent OnEventModified(iEventID)

    End Sub

    ''' <summary>
    ''' Unlike ListEventActivities, this takes a list of IDs instead of a single event ID.
    ''' </summary>
    Public Function ListSpecificEventActivities(lst As List(Of Integer), ByRef sErr As String) As DataTable Implements IXPressEntryEvents.ListSpecificEventActivities
        Return _XPressEntryAPIInstance(False).ListSpecificEventActivities(lst, sErr)
    End Function
#End Region

    ''' <summary>
    ''' The parameter order puts dtTo before dtFrom, and the relay keeps that order. A caller
    ''' passing dates as (from, to) would therefore invert the range.
    ''' </summary>
    Public Function GetQuestionnaireHistory(lstActFormID As List(Of Integer),
                                            ByRef sErr As String,
                                            dtTo As Date,
                                            dtFrom As Date,
                                            Optional iUserID As Integer = -1,
                                            Optional iCompanyID As Integer = -1,
                                            Optional iReaderID As Integer = -1,
                                            Optional bAccessGrantedOnly As Boolean = False,
                                            Optional bShowDeleted As Boolean = False) As DataTable Implements IXPressEntryQuestionnaire.GetQuestionnaireHistory
        ' The four optional filters are always passed explicitly, so GetQuestionnaireHistory(ids,
        ' sErr, dTo, dFrom) reaches the callee with -1, -1, -1, False, False.
        Return _XPressEntryAPIInstance(False).GetQuestionnaireHistory(lstActFormID, sErr, dtTo, dtFrom, iUserID, iCompanyID, iReaderID, bAccessGrantedOnly, bShowDeleted)
    End Function

    ''' <summary>
    ''' The Boolean flag is forwarded unchanged, and the DataTable comes back as is.
    ''' </summary>
    Public Function GetActivityFormFields(bRetrieveDeletedAtForms As Boolean, ByRef sErr As String) As DataTable Implements IXPressEntryQuestionnaire.GetActivityFormFields
        Return _XPressEntryAPIInstance(False).GetActivityFormFields(bRetrieveDeletedAtForms, sErr)
    End Function

#Region "Purge settings"

    ''' <summary>
    ''' Takes no arguments and reports nothing back to the caller.
    ''' </summary>
    Public Sub DownloadSMSDataNow() Implements IXPressEntryApi.DownloadSMSDataNow
        _XPressEntryAPIInstance(False).DownloadSMSDataNow()
    End Sub

    ''' <summary>
    ''' lsEvents and sClient are forwarded as received.
    ''' </summary>
    Public Sub AddToActivityQueue(lsEvents As List(Of String), sClient As String) Implements IXPressEntryApi.AddToActivityQueue
        _XPressEntryAPIInstance(False).AddToActivityQueue(lsEvents, sClient)
    End Sub

    ''' <summary>
    ''' Both limits default to -1 and are passed explicitly. RunActivityAndLogPurge() reaches the
    ''' callee as (-1, -1), and RunActivityAndLogPurge(30) as (30, -1).
    ''' </summary>
    Public Sub RunActivityAndLogPurge(Optional iAge As Integer = -1, Optional iSize As Integer = -1) Implements IXPressEntryApi.RunActivityAndLogPurge
        _XPressEntryAPIInstance(False).RunActivityAndLogPurge(iAge, iSize)
    End Sub
#End Region

#Region "readers"
    ''' <summary>
    ''' Returns the callee's list unchanged.
    ''' </summary>
    Public Function GetReadersForTreeview(ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryAPI.GetReadersForTreeview
        Return _XPressEntryAPIInstance(False).GetReadersForTreeview(sErr)
    End Function
#End Region

#Region "Zones and Occupancy"

    ''' <summary>
    ''' A list of zone IDs, not a single ID, is forwarded together with the filter text and the
    ''' limit.
    ''' </summary>
    Public Function GetZoneOccupants(lstZoneIDs As List(Of Integer), sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData) Implements IXPressEntryAPI.GetZoneOccupants
        Return _XPressEntryAPIInstance(False).GetZoneOccupants(lstZoneIDs, sFilter, iLimit, sErr)
    End Function
    ''' <summary>
    ''' Returns the Integer count for one zone unchanged. No error string is available.
    ''' </summary>
    Public Function GetZoneOccupantCount(iZoneID As Integer) As Integer Implements IXPressEntryApi.GetZoneOccupantCount
        Return _XPressEntryAPIInstance(False).GetZoneOccupantCount(iZoneID)
    End Function

    ''' <summary>
    ''' Takes the same arguments as GetZoneOccupants, but the result is a list of UserLastZoneData.
    ''' </summary>
    Public Function GetZoneOccupantsAsUserLastZoneData(lstZoneIDs As List(Of Integer), sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserLastZoneData) Implements IXPressEntryApi.GetZoneOccupantsAsUserLastZoneData
        Return _XPressEntryAPIInstance(False).GetZoneOccupantsAsUserLastZoneData(lstZoneIDs, sFilter, iLimit, sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's String unchanged. The wrapper does not parse it.
    ''' </summary>
    Public Function GetZoneLastChanged() As String Implements IXPressEntryApi.GetZoneLastChanged
        Return _XPressEntryAPIInstance(False).GetZoneLastChanged()
    End Function
#End Region

#Region "Badge Activity"

    ''' <summary>
    ''' A seven-argument overload chosen when a filter type is supplied. dMoreRecentThan, iLimit and
    ''' iOffset are forwarded by position after the filter arguments.
    ''' </summary>
    Public Function GetBadgeActivity(filterType As modXPEModelDataTypes.ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As DateTime, iLimit As Integer, iOffset As Integer, ByRef sErr As String) As List(Of ActivityData) Implements IXPressEntryApi.GetBadgeActivity
        Return _XPressEntryAPIInstance(False).GetBadgeActivity(filterType, lstFilterIDS, sFilterText, dMoreRecentThan, iLimit, iOffset, sErr)
    End Function

    ''' <summary>
    ''' The DataTable counterpart of the overload above, with an identical argument list.
    ''' </summary>
    Public Function GetBadgeActivityDataTable(filterType As modXPEModelDataTypes.ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As DateTime, iLimit As Integer, iOffset As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetBadgeActivityDataTable
        Return _XPressEntryAPIInstance(False).GetBadgeActivityDataTable(filterType, lstFilterIDS, sFilterText, dMoreRecentThan, iLimit, iOffset, sErr)
    End Function
#End Region

#Region "Temporary badges"
    ''' <summary>
    ''' Returns the callee's DataTable unchanged.
    ''' </summary>
    Public Function GetTempBadges(ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetTempBadges
        Return _XPressEntryAPIInstance(False).GetTempBadges(sErr)
    End Function

    ''' <summary>
    ''' iUserID and iBadgeID are both Integers passed by position, so their order must match the
    ''' callee's.
    ''' </summary>
    Public Function SetTempBadgeToUser(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.SetTempBadgeToUser
        Return _XPressEntryAPIInstance(False).SetTempBadgeToUser(iUserID, iBadgeID, sErr)
    End Function

    ''' <summary>
    ''' Takes no arguments and returns the callee's String unchanged.
    ''' </summary>
    Public Function GetNextBadge() As String Implements IXPressEntryAPI.GetNextBadge
        Return _XPressEntryAPIInstance(False).GetNextBadge()
    End Function
#End Region

    ''' <summary>
    ''' v is ByRef, so a VisitorData object assigned by the callee can reach the caller.
    ''' </summary>
    Public Function AddVisitorToUser(iUserID As Integer, sFirstName As String, sLastName As String, iBadgeID As Integer, ByRef v As VisitorData, ByRef sErr As String) As Boolean Implements IXPressEntryApi.AddVisitorToUser
        Return _XPressEntryAPIInstance(False).AddVisitorToUser(iUserID, sFirstName, sLastName, iBadgeID, v, sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's Boolean for iVisitorID.
    ''' </summary>
    Public Function DeleteVisitor(iVisitorID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryApi.DeleteVisitor
        Return _XPressEntryAPIInstance(False).DeleteVisitor(iVisitorID, sErr)
    End Function

    ''' <summary>
    ''' iScannedCount and iMissingCount are ByRef outputs, so a single call can return both counts
    ''' alongside the Boolean result.
    ''' </summary>
    Public Function GetMusterCounts(iMusterSiteID As Integer, ByRef iScannedCount As Integer, ByRef iMissingCount As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.GetMusterCounts
        Return _XPressEntryAPIInstance(False).GetMusterCounts(iMusterSiteID, iScannedCount, iMissingCount, sErr)
    End Function

    ''' <summary>
    ''' dtDate and iLimit are forwarded unchanged.
    ''' </summary>
    Public Function GetMusterActivities(iMusterSiteID As Integer, dtDate As Date, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData) Implements IXPressEntryMusterAPI.GetMusterActivities
        Return _XPressEntryAPIInstance(False).GetMusterActivities(iMusterSiteID, dtDate, iLimit, sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's list unchanged.
    ''' </summary>
    Public Function GetMusters(ByRef sErr As String) As List(Of MusterData) Implements IXPressEntryMusterAPI.GetMusters
        Return _XPressEntryAPIInstance(False).GetMusters(sErr)
    End Function

#Region "Native Reader connectivity"

    ''' <summary>
    ''' sQRDecoded is Optional ByRef with default "". A caller that wants the decoded text must pass
    ''' a variable; when the argument is omitted, the caller cannot read anything back.
    ''' </summary>
    Public Function BuildReaderSetupData(iReaderID As Integer, Optional ByRef sQRDecoded As String = "") As String Implements IXPressEntryApi.BuildReaderSetupData
        Return _XPressEntryAPIInstance(False).BuildReaderSetupData(iReaderID, sQRDecoded)
    End Function

#End Region

#Region "Manual crud activity entry"
    ''' <summary>
    ''' iReaderID is ByRef, so the new reader's ID can come back through it, alongside the Boolean
    ''' result.
    ''' </summary>
    Public Function CreateReader(rdr As ReaderData, bCreateDoor As Boolean, ByRef iReaderID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryApi.CreateReader
        Return _XPressEntryAPIInstance(False).CreateReader(rdr, bCreateDoor, iReaderID, sErr)
    End Function
    ''' <summary>
    ''' Returns the callee's DoorData unchanged.
    ''' </summary>
    Public Function FindOrCreateDoor(sName As String, sErr As String) As DoorData Implements IXPressEntryApi.FindOrCreateDoor
        Return _XPressEntryAPIInstance(False).FindOrCreateDoor(sName, sErr)
    End Function
    ''' <summary>
    ''' sReason is forwarded verbatim together with the user and reader IDs.
    ''' </summary>
    Public Function ExitUser(iUserID As Integer, iReaderID As Integer, sReason As String, ByRef sErr As String) As Boolean Implements IXPressEntryApi.ExitUser
        Return _XPressEntryAPIInstance(False).ExitUser(iUserID, iReaderID, sReason, sErr)
    End Function
    ''' <summary>
    ''' Sixteen arguments go by position. actRet and sErr are the only ByRef outputs, and sErr sits
    ''' between sCompany and sFullData, so callers must keep that order.
    ''' </summary>
    Public Function EnterExitUser(iUserID As Integer, sUserName As String, iBadgeID As Integer, sBadgeNo As String, bAccessGranted As Boolean, iReaderID As Integer, iDoorID As Integer, dtTimestamp As DateTime, bEntryDirection As Boolean, ByRef actRet As BadgeActivityData, sMessage As String, iOccupants As Integer, sDestination As String, sCompany As String, ByRef sErr As String, sFullData As String) As Boolean Implements IXPressEntryApi.EnterExitUser
        Return _XPressEntryAPIInstance(False).EnterExitUser(iUserID, sUserName, iBadgeID, sBadgeNo, bAccessGranted, iReaderID, iDoorID, dtTimestamp, bEntryDirection, actRet, sMessage, iOccupants, sDestination, sCompany, sErr, sFullData)
    End Function
#End Region

    ''' <summary>
    ''' The only relay that passes True to _XPressEntryAPIInstance; every other member passes False.
    ''' </summary>
    Public Sub SilentPing() Implements IXPressEntryAPI.SilentPing
        _XPressEntryAPIInstance(True).SilentPing()
    End Sub

    ''' <summary>
    ''' sFilterValue defaults to "" and is always passed explicitly. The list of BaseData is
    ''' returned unchanged.
    ''' </summary>
    Public Function FindDataObjects(t1 As modXPEModelDataTypes.ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, ByRef sErr As String, Optional sFilterValue As String = "") As List(Of BaseData) Implements IXPressEntryAPI.FindDataObjects
        Return _XPressEntryAPIInstance(False).FindDataObjects(t1, sFilters, iLimit, iOffset, sOrder, sErr, sFilterValue)
    End Function

    ''' <summary>
    ''' The same filter arguments as FindDataObjects plus sField, and the Integer count is returned
    ''' unchanged.
    ''' </summary>
    Public Function GetDataObjectCount(tName As modXPEModelDataTypes.ApplicationDataTypes, sField As String, sFilters As String, ByRef sErr As String, Optional sFilterValue As String = "") As Integer Implements IXPressEntryAPI.GetDataObjectCount
        Return _XPressEntryAPIInstance(False).GetDataObjectCount(tName, sField, sFilters, sErr, sFilterValue)
    End Function

    ''' <summary>
    ''' Looks up by iXPressEntryID. GetDataObjectByExternalID below takes a String ID instead.
    ''' </summary>
    Public Function GetDataObject(t As modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As BaseData Implements IXPressEntryApi.GetDataObject
        Return _XPressEntryAPIInstance(False).GetDataObject(t, iXPressEntryID, sErr)
    End Function

    ''' <summary>
    ''' sExternalID is forwarded verbatim, and the BaseData comes back as is.
    ''' </summary>
    Public Function GetDataObjectByExternalID(t As modXPEModelDataTypes.ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As BaseData Implements IXPressEntryApi.GetDataObjectByExternalID
        Return _XPressEntryAPIInstance(False).GetDataObjectByExternalID(t, sExternalID, sErr)
    End Function

    ''' <summary>
    ''' o is ByRef, so the caller's variable ends up referring to whatever object the callee leaves
    ''' in it.
    ''' </summary>
    Public Function UpdateOrCreateDataObject(ByRef o As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryApi.UpdateOrCreateDataObject
        Return _XPressEntryAPIInstance(False).UpdateOrCreateDataObject(o, sErr)
    End Function


    ''' <summary>
    ''' The list is forwarded as received, and nothing is reported back.
    ''' </summary>
    Public Sub DataObjectsUpdated(lst As List(Of BaseData)) Implements IXPressEntryAPI.DataObjectsUpdated
        _XPressEntryAPIInstance(False).DataObjectsUpdated(lst)
    End Sub

    ''' <summary>
    ''' This is the external-ID counterpart of DeleteDataObject, which takes the Integer ID.
    ''' </summary>
    Public Function DeleteDataObjectByExternal(t As modXPEModelDataTypes.ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As Boolean Implements IXPressEntryApi.DeleteDataObjectByExternal
        Return _XPressEntryAPIInstance(False).DeleteDataObjectByExternal(t, sExternalID, sErr)
    End Function

    ''' <summary>
    ''' dataObj is ByRef and carries the loaded object back. The two Boolean flags go by position,
    ''' so their order matters.
    ''' </summary>
    Public Function GetDataObjectAndDepedencies(XPEType As modXPEModelDataTypes.ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, ByRef dataObj As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryApi.GetDataObjectAndDepedencies
        Return _XPressEntryAPIInstance(False).GetDataObjectAndDepedencies(XPEType, bGetDeleted, bGetDeletedDependencies, dataObj, sErr)
    End Function

    ''' <summary>
    ''' Returns the callee's Boolean for the given type and Integer ID.
    ''' </summary>
    Public Function DeleteDataObject(t As modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryApi.DeleteDataObject
        Return _XPressEntryAPIInstance(False).DeleteDataObject(t, iXPressEntryID, sErr)
    End Function

    ''' <summary>
    ''' bd is passed ByVal here, so the callee cannot replace the caller's reference.
    ''' </summary>
    Public Function RestoreDataObject(XPEType As modXPEModelDataTypes.ApplicationDataTypes, bd As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryApi.RestoreDataObject
        Return _XPressEntryAPIInstance(False).RestoreDataObject(XPEType, bd, sErr)
    End Function

    ''' <summary>
    ''' The list of UserLastZoneData is forwarded as received, and nothing is reported back.
    ''' </summary>
    Public Sub UserLastZoneHasChanged(lst As List(Of UserLastZoneData)) Implements IXPressEntryAPI.UserLastZoneHasChanged
        _XPressEntryAPIInstance(False).UserLastZoneHasChanged(lst)
    End Sub

    ''' <summary>
    ''' Three Boolean size flags follow the two ID lists by position. Reordering bPicture,
    ''' bThumbnail or bTiny would compile without error.
    ''' </summary>
    Public Function GetPictures(lstUserIds As List(Of Integer), lstPictureIds As List(Of Integer), bPicture As Boolean, bThumbnail As Boolean, bTiny As Boolean, ByRef sErr As String) As List(Of PictureData) Implements IXPressEntryAPI.GetPictures
        Return _XPressEntryAPIInstance(False).GetPictures(lstUserIds, lstPictureIds, bPicture, bThumbnail, bTiny, sErr)
    End Function


    ''' <summary>
    ''' The callee's Task is returned without being awaited here. The caller must await it to get
    ''' the Boolean and to see any exception stored in the task.
    ''' </summary>
    Function CheckAndRenewLetsEncryptCertificate() As Threading.Tasks.Task(Of Boolean) Implements XPressEntry.IXPressEntryServerControls.CheckAndRenewLetsEncryptCertificate
        Return _XpressEntryApiInstance(False).CheckAndRenewLetsEncryptCertificate()
    End Function

End Class
