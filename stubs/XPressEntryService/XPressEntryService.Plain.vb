' Stands in for the XPressEntry service (not rebuilt): the members of IXPressEntryAPI whose answer only the real
' service decides, and that no part of the project needs for a job of its own, answer in the plainest way: nothing
' (Nothing for a list, 0, "", False, an empty table), and True for a change, which is not kept. The events are
' declared as 004's interface has them. The members with behaviour are in XPressEntryService.vb.
Imports System.ServiceModel
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports System.Data
Imports XPressEntry
Imports XPressEntry.modXPEDataTypes

Partial Public Class XPressEntryService

    Public Event OnAlarmEvents(lstAlarms As List(Of AlarmActivityData), iQueueCount As Integer) Implements IXPressEntryAPI.OnAlarmEvents
    Public Event NewQuestionnaireActivity() Implements IXPressEntryAPI.NewQuestionnaireActivity
    Public Event OnUpdateUIFromRFIDReaderChanges(iConnectStatus As Integer, localId As Integer) Implements IXPressEntryAPI.OnUpdateUIFromRFIDReaderChanges
    Public Event OnUpdateUIActuateRelay(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String) Implements IXPressEntryAPI.OnUpdateUIActuateRelay
    Public Event OnUpdateUiFromFreedomBoardUpdated(iRFID As Integer, iBadges As Integer, iBadgeLength As Integer, iCurrentIndex As Integer) Implements IXPressEntryAPI.OnUpdateUiFromFreedomBoardUpdated
    Public Event OnRFIDMessage(LogLevel As Logging.LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer) Implements IXPressEntryAPI.OnRFIDMessage
    Public Event OnDataManagerLoggedEvent(sender As Object, DMGuid As Guid, sEvent As String, lvl As Logging.LOG_TYPE) Implements IXPressEntryAPI.OnDataManagerLoggedEvent
    Public Event OnLetsEncryptLoggedEvent(sEvent As String, lvl As Logging.LOG_TYPE) Implements IXPressEntryAPI.OnLetsEncryptLoggedEvent
    Public Event OnZoneOccupanciesChanged() Implements IXPressEntryAPI.OnZoneOccupanciesChanged
    Public Event OnUserZoneChanged(lst As List(Of UserLastZoneData)) Implements IXPressEntryAPI.OnUserZoneChanged
    Public Event OnServerLogActivity(lstLM As List(Of Logging.LogEntry)) Implements IXPressEntryAPI.OnServerLogActivity
    Public Event OnMessageToClients(sMsg As String) Implements IXPressEntryAPI.OnMessageToClients
    Public Event OnSyncStatusChange(DMGuid As Guid, SyncType As modXPEModelDataTypes.SyncType, bRunning As Boolean, bupdatedone As Boolean) Implements IXPressEntryAPI.OnSyncStatusChange
    Public Event OnReaderStreamConnected(rData As ReaderData) Implements IXPressEntryAPI.OnReaderStreamConnected
    Public Event OnReaderStreamDisconnected(rData As ReaderData) Implements IXPressEntryAPI.OnReaderStreamDisconnected
    Public Event OnReaderStatusChanged(lst As List(Of ReaderStatusData)) Implements IXPressEntryAPI.OnReaderStatusChanged
    Public Event OnReaderSetupOccurred(rdr As ReaderData) Implements IXPressEntryAPI.OnReaderSetupOccurred
    Public Event OnReaderDoorChanged(rdr As ReaderData) Implements IXPressEntryAPI.OnReaderDoorChanged
    Public Event OnDataUpdatedFromDataManagerOrImport(ht As Hashtable) Implements IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImport
    Public Event OnServiceStatusChanged(bConnected As Boolean, iConnectedStatus As modXPEDataTypes.CONNECTION_STATUS, sErr As String) Implements IXPressEntryAPI.OnServiceStatusChanged
    Public Event OnHandheldSetupNumberDevicesChanged(iCount As Integer) Implements IXPressEntryAPI.OnHandheldSetupNumberDevicesChanged
    Public Event OnSettingsSaved(settings As cSettingsVariables) Implements IXPressEntryAPI.OnSettingsSaved
    Public Event OnUDFsUpdated(lUDFs As List(Of UDFData)) Implements IXPressEntryAPI.OnUDFsUpdated
    Public Event OnShowErrorMessage(smsg As String) Implements IXPressEntryAPI.OnShowErrorMessage
    Public Event OnShowAlarmPopupNotification(notifications As List(Of AlarmNotificationData)) Implements IXPressEntryAPI.OnShowAlarmPopupNotification
    Public Event OnEventModified(iEventID As Integer) Implements IXPressEntryAPI.OnEventModified
    Public Function IsBadgeNumberInUse(sBadge As String, sUserID As String, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.IsBadgeNumberInUse
        Return False
    End Function
    Public Function GetNextBadge() As String Implements IXPressEntryAPI.GetNextBadge
        Return ""
    End Function
    Public Function SendHandheldControlMessage(lstReaderIDs As List(Of Integer), iControlMessage As Integer, iUserID As Integer, sMsg As String) As Boolean Implements IXPressEntryAPI.SendHandheldControlMessage
        Return True
    End Function
    Public Function UpdateAlarms(bAcknowledge As Boolean, lstAlarmIDs As List(Of Integer)) As Boolean Implements IXPressEntryAPI.UpdateAlarms
        Return True
    End Function
    Public Function GetMusterCounts(iMusterSiteID As Integer, ByRef iScannedCount As Integer, ByRef iMissingCount As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.GetMusterCounts
        Return True
    End Function
    ''' <summary>
    ''' Answers True without setting the ByRef counts, so a caller reads back the values it passed
    ''' in.
    ''' </summary>
    Public Function GetIDScanReaderCount(ByRef sErr As String, Optional iReaderID As Integer = -1) As Integer Implements IXPressEntryAPI.GetIDScanReaderCount
        Return 0
    End Function
    Public Function GetIDScanLicense(ByRef sErr As String) As String Implements IXPressEntryAPI.GetIDScanLicense
        Return ""
    End Function
    Public Function GetIDScanLicenseiOS(ByRef sErr As String) As String Implements IXPressEntryAPI.GetIDScanLicenseiOS
        Return ""
    End Function
    Public Function GetIDScanMRZLicense(ByRef sErr As String) As String Implements IXPressEntryAPI.GetIDScanMRZLicense
        Return ""
    End Function
    Public Function GetIDScanLicenseCount(ByRef sErr As String) As Integer Implements IXPressEntryAPI.GetIDScanLicenseCount
        Return 0
    End Function
    Public Function GetExternalReadersForPanel(iPanelID As Integer, ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryAPI.GetExternalReadersForPanel
    End Function
    Public Function GetReadersForTreeview(ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryAPI.GetReadersForTreeview
    End Function
    Public Function PushMostRecentPendingMdmCommand(readerId As Integer, command As String, parameters As String) As Boolean Implements IXPressEntryAPI.PushMostRecentPendingMdmCommand
        Return True
    End Function
    Public Function GetFilteredReaders(bRFIDOnly As Boolean, bEnabledOnly As Boolean, Optional ByRef sErr As String = "") As List(Of ReaderData) Implements IXPressEntryAPI.GetFilteredReaders
    End Function
    Public Function GetBadgeActivityDataTable(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "", Optional lUDFs As List(Of UDFData) = Nothing) As DataTable Implements IXPressEntryAPI.GetBadgeActivityDataTable
        Return New DataTable("result")
    End Function
    Public Function UpdateAlerts(Optional bAcknowledge As Boolean = True, Optional iID As Integer = -1) As Boolean Implements IXPressEntryAPI.UpdateAlerts
        Return True
    End Function
    Public Function GetBadgePrintingDatatable(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetBadgePrintingDatatable
        Return New DataTable("result")
    End Function
    Public Function GetZoneOccupants(lstZoneIDs As List(Of Integer), sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData) Implements IXPressEntryAPI.GetZoneOccupants
    End Function
    Public Function GetZoneOccupantsAsUserLastZoneData(lstZoneIDs As List(Of Integer), sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserLastZoneData) Implements IXPressEntryAPI.GetZoneOccupantsAsUserLastZoneData
    End Function
    Public Function GetBadgeActivity(filterType As modXPEModelDataTypes.ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As DateTime, iLimit As Integer, iOffset As Integer, ByRef sErr As String) As List(Of ActivityData) Implements IXPressEntryAPI.GetBadgeActivity
    End Function
    Public Function GetBadgeActivityDataTable(filterType As modXPEModelDataTypes.ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As DateTime, iLimit As Integer, iOffset As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetBadgeActivityDataTable
        Return New DataTable("result")
    End Function
    Public Function GetZoneLastChanged() As String Implements IXPressEntryAPI.GetZoneLastChanged
        Return ""
    End Function
    Public Function GetTempBadges(ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetTempBadges
        Return New DataTable("result")
    End Function
    Public Function SetTempBadgeToUser(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.SetTempBadgeToUser
        Return True
    End Function
    ''' <summary>
    ''' Answers True without assigning the ByRef visitor, so v stays whatever the caller passed.
    ''' </summary>
    Public Function AddVisitorToUser(iUserID As Integer, sFirstName As String, sLastName As String, iBadgeID As Integer, ByRef v As VisitorData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.AddVisitorToUser
        Return True
    End Function
    Public Function DeleteVisitor(iVisitorID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteVisitor
        Return True
    End Function
    Public Function GetPictures(lstUserIds As List(Of Integer), lstPictureIds As List(Of Integer), bPicture As Boolean, bThumbnail As Boolean, bTiny As Boolean, ByRef sErr As String) As List(Of PictureData) Implements IXPressEntryAPI.GetPictures
    End Function
    Public Function ExitUser(iUserID As Integer, iReaderID As Integer, sReason As String, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.ExitUser
        Return True
    End Function
    ''' <summary>
    ''' Answers True but leaves mvd as the caller passed it; no summary is filled in.
    ''' </summary>
    Public Function GetMapViewSummary(ByRef mvd As MapViewSummaryData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.GetMapViewSummary
        Return True
    End Function
    Public Function GetMapViewSummaries(iMapViewID As Integer, ByRef sErr As String) As List(Of MapViewSummaryData) Implements IXPressEntryAPI.GetMapViewSummaries
    End Function
    Public Sub ServerActivityData(lActivityData As List(Of ActivityData)) Implements IXPressEntryAPI.ServerActivityData
    End Sub
    Public Sub UpdateCachedVersionsResponse() Implements IXPressEntryAPI.UpdateCachedVersionsResponse
    End Sub
    Public Sub PushReaderApprovalStatus(guid As String, status As Integer) Implements IXPressEntryAPI.PushReaderApprovalStatus
    End Sub
    Public Sub RunStartupImportIfRequired() Implements IXPressEntryAPI.RunStartupImportIfRequired
    End Sub
    Public Function GetConnectedReaderStreams() As List(Of ReaderData) Implements IXPressEntryAPI.GetConnectedReaderStreams
    End Function
    Public Sub AddToActivityQueue(lsEvents As List(Of String), sClient As String) Implements IXPressEntryAPI.AddToActivityQueue
    End Sub
    Public Function BuildReaderSetupData(iReaderID As Integer, Optional ByRef sQRDecoded As String = "") As String Implements IXPressEntryAPI.BuildReaderSetupData
        Return ""
    End Function
    Public Sub ClearHTTPServiceCache() Implements IXPressEntryAPI.ClearHTTPServiceCache
    End Sub
    Public Sub DumpHTTPServiceCache(sTable As String) Implements IXPressEntryAPI.DumpHTTPServiceCache
    End Sub
    Public Sub RunActivityAndLogPurge(Optional iAge As Integer = -1, Optional iSize As Integer = -1) Implements IXPressEntryAPI.RunActivityAndLogPurge
    End Sub
    Public Function FindDataObjectsAsync(tName As modXPEModelDataTypes.ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, operationId As Guid, Optional sFilterValue As String = "") As Task(Of List(Of BaseData)) Implements IXPressEntryAPI.FindDataObjectsAsync
    End Function
    Public Function GetDataObjectAsync(XPEType As modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, operationId As Guid) As Task(Of BaseData) Implements IXPressEntryAPI.GetDataObjectAsync
    End Function
    Public Function GetDataObjectAsyncCount(tName As modXPEModelDataTypes.ApplicationDataTypes, sField As String, sFilters As String, operationId As Guid, Optional sFilterValue As String = "") As Task(Of Integer) Implements IXPressEntryAPI.GetDataObjectAsyncCount
    End Function
    Public Function GetDataObjectAndDepedenciesAsync(XPEType As modXPEModelDataTypes.ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, iRecordID As Integer, operationId As Guid) As Task(Of BaseData) Implements IXPressEntryAPI.GetDataObjectAndDepedenciesAsync
    End Function
    Public Function GetDataManagerSyncsAsync(filter As SyncSummaryFilter, iLimit As Integer, ioffset As Integer, sOrderBy As String, operationId As Guid, DMGuid As Guid) As Task(Of AsyncDataTableResult) Implements IXPressEntryAPI.GetDataManagerSyncsAsync
    End Function
    Public Function GetDataManagerSyncCountAsync(filter As SyncSummaryFilter, operationId As Guid, DMGuid As Guid) As Task(Of Integer) Implements IXPressEntryAPI.GetDataManagerSyncCountAsync
    End Function
    Public Function GetDataManagerSyncLogsAsync(iSyncID As Integer, filter As SyncLogFilter, iLimit As Integer, iOffset As Integer, operationId As Guid) As Task(Of AsyncDataTableResult) Implements IXPressEntryAPI.GetDataManagerSyncLogsAsync
    End Function
    Public Function GetDataManagerSyncLogCountAsync(iSyncID As Integer, filter As SyncLogFilter, operationId As Guid) As Task(Of Integer) Implements IXPressEntryAPI.GetDataManagerSyncLogCountAsync
    End Function
    Public Function ResetAllFacialTemplatesAsync(operationId As Guid) As Task(Of ErrorResult) Implements IXPressEntryAPI.ResetAllFacialTemplatesAsync
    End Function
    Public Sub CancelOperation(operationId As Guid) Implements IXPressEntryAPI.CancelOperation
    End Sub
    Public Sub CancelOperations(lst As List(Of Guid)) Implements IXPressEntryAPI.CancelOperations
    End Sub
    Public Function RunDataManagerFullTestAsync(operationId As Guid) As Task(Of SyncResult) Implements IXPressEntryAPI.RunDataManagerFullTestAsync
    End Function
    Public Function GetDataManagerSyncStatus(dmGuid As Guid) As Dictionary(Of modXPEModelDataTypes.SyncType, Boolean) Implements IXPressEntryAPI.GetDataManagerSyncStatus
    End Function
    Public Sub DataManagerRestartAll() Implements IXPressEntryDataManagerControls.DataManagerRestartAll
    End Sub
    Public Sub DataManagerSettingsUpdated(DMGuid As Guid, htsettings As Hashtable) Implements IXPressEntryDataManagerControls.DataManagerSettingsUpdated
    End Sub
    Public Sub DataManagerTableStateChanged(DMGuid As Guid, sKey As String, sValue As String) Implements IXPressEntryDataManagerControls.DataManagerTableStateChanged
    End Sub
    Public Sub DataManagerRunSync(DMGuid As Guid, st As SyncType) Implements IXPressEntryDataManagerControls.DataManagerRunSync
    End Sub
    Public Sub DataManagerCancelSync(DMGuid As Guid, st As SyncType) Implements IXPressEntryDataManagerControls.DataManagerCancelSync
    End Sub
    Public Function CheckAndRenewLetsEncryptCertificate() As Task(Of Boolean) Implements IXPressEntryServerControls.CheckAndRenewLetsEncryptCertificate
    End Function
    Public Function DeleteEventActivities(lstActivityIDs As List(Of Integer), ByRef sErr As String) As Boolean Implements IXPressEntryEvents.DeleteEventActivities
        Return True
    End Function
    Public Function GetCompanies(ByRef sErr As String) As List(Of CompanyData) Implements IXPressEntryEvents.GetCompanies
    End Function
    Public Function GetGroups(ByRef sErr As String) As List(Of GroupData) Implements IXPressEntryEvents.GetGroups
    End Function
    Public Function GetGroupUsers(ByRef sErr As String) As List(Of GroupUserData) Implements IXPressEntryEvents.GetGroupUsers
    End Function
    Public Function GetUsersForGroups(lstGroupIDs As List(Of Integer), ByRef serr As String) As List(Of UserData) Implements IXPressEntryEvents.GetUsersForGroups
    End Function
    Public Function ListEventActivities(iEventID As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryEvents.ListEventActivities
        Return New DataTable("result")
    End Function
    Public Function ListSpecificEventActivities(lst As List(Of Integer), ByRef sErr As String) As DataTable Implements IXPressEntryEvents.ListSpecificEventActivities
        Return New DataTable("result")
    End Function
    Public Function GetUsersWithIncrement(iUserID As Integer, iLImit As Integer, ByRef iPage As Integer, sFilter As String, ByRef iTotalAvailable As Integer, Optional ByRef sErr As String = "") As List(Of UserData) Implements IXPressEntryEvents.GetUsersWithIncrement
    End Function
    Public Function MusterUsers(lMusterActivities As List(Of MusterActivityData), ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.MusterUsers
        Return True
    End Function
    Public Function GetMissingMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData) Implements IXPressEntryMusterAPI.GetMissingMusterUsers
    End Function
    Public Function GetMusterActivity(dMoreRecentThan As DateTime, iMusterSite As Integer, Optional sWhere As String = "", Optional iRecordLimit As Integer = 200, Optional bShowImages As Boolean = False) As DataTable Implements IXPressEntryMusterAPI.GetMusterActivity
        Return New DataTable("result")
    End Function
    Public Function GetScannedMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData) Implements IXPressEntryMusterAPI.GetScannedMusterUsers
    End Function
    Public Function CancelMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.CancelMuster
        Return True
    End Function
    Public Function ResetMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.ResetMuster
        Return True
    End Function
    Public Function FinishMuster(iMusterSiteID As Integer, iExistingMusterID As Integer, sMusterName As String, sMusterDescription As String, bExisting As Boolean, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.FinishMuster
        Return True
    End Function
    Public Function GetMusterSites(ByRef sErr As String) As List(Of MusterSiteData) Implements IXPressEntryMusterAPI.GetMusterSites
    End Function
    Public Function GetMusters(ByRef sErr As String) As List(Of MusterData) Implements IXPressEntryMusterAPI.GetMusters
    End Function
    Public Function GetQuestionnaireHistory(lstActFormID As List(Of Integer), ByRef sErr As String, dtTo As DateTime, dtFrom As DateTime, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable Implements IXPressEntryQuestionnaire.GetQuestionnaireHistory
        Return New DataTable("result")
    End Function
    Public Function GetActivityFormFields(bRetrieveDeletedAtForms As Boolean, ByRef sErr As String) As DataTable Implements IXPressEntryQuestionnaire.GetActivityFormFields
        Return New DataTable("result")
    End Function

End Class
