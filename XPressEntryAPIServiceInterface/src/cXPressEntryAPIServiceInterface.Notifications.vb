' Bridges the XPressEntry API interfaces to callers in two directions. Notifications that arrive
' through the callback interfaces are turned into .NET events: each callback raises its matching
' event and passes the argument on unchanged, so subscribers on this object receive them
' synchronously on the thread that invoked the callback. The IXPressEntryAPI request methods hold
' no logic of their own. Each one resolves its target through _XPressEntryAPIInstance(False) at
' call time and returns that target's result directly, including tasks, without awaiting or
' wrapping them. These members share no state apart from that target lookup, and they need no
' particular call order.
Imports System.Collections.Concurrent
Imports System.ServiceModel
Imports System.Collections.Generic
Imports System.Threading.Tasks

Imports Ralvaria.Models
Imports System.Windows.Forms

Imports XPressEntry

Imports Ralvaria.Authentication

Partial Public Class cXPressEntryAPIServiceInterface
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryAPICallbacks
    Implements XPressEntry.IXPressEntryEventsCallbacks
    Implements XPressEntry.IRalvariaRFIDCallbacks
    Implements System.IDisposable

    ''' <summary>
    ''' Implements the callback interface's events. Each is raised by the matching callback method
    ''' in the Notifications region, which passes the received payload through unchanged.
    ''' </summary>
    Public Event ActivityCreated As XPressEntry.IXPressEntryAPICallbacks.ActivityCreatedEventHandler Implements XPressEntry.IXPressEntryAPICallbacks.ActivityCreated
    Public Event DataObjectsChanged As XPressEntry.IXPressEntryAPICallbacks.DataObjectsChangedEventHandler Implements XPressEntry.IXPressEntryAPICallbacks.DataObjectsChanged
    Public Event DataObjectsDeleted As XPressEntry.IXPressEntryAPICallbacks.DataObjectsDeletedEventHandler Implements XPressEntry.IXPressEntryAPICallbacks.DataObjectsDeleted
    Public Event ReaderLocationUpdated As XPressEntry.IXPressEntryAPICallbacks.ReaderLocationUpdatedEventHandler Implements XPressEntry.IXPressEntryAPICallbacks.ReaderLocationUpdated

    'Public Functions for callbacks

#Region "Notifications"

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so a location update with no subscriber
    ''' is silently dropped. When handlers exist, each runs in turn before this callback returns,
    ''' and an exception in one stops the rest and surfaces to whoever invoked the callback.
    ''' </summary>
    Public Sub ReaderLocationUpdatedCallback(ByVal rLoc As Ralvaria.Models.ReaderLocationData) Implements XPressEntry.IXPressEntryAPICallbacks.ReaderLocationUpdatedCallback
        RaiseEvent ReaderLocationUpdated(rLoc)
    End Sub

    ''' <summary>
    ''' The list reference itself is handed to subscribers, so a handler that alters the list alters
    ''' what later handlers see.
    ''' </summary>
    Public Sub ActivityCreatedCallback(ByVal lst As System.Collections.Generic.List(Of Ralvaria.Models.ActivityData)) Implements XPressEntry.IXPressEntryAPICallbacks.ActivityCreatedCallback
        RaiseEvent ActivityCreated(lst)
    End Sub

    Public Event AlarmUpdated As XPressEntry.IXPressEntryAPICallbacks.AlarmUpdatedEventHandler Implements XPressEntry.IXPressEntryAPICallbacks.AlarmUpdated

    ''' <summary>
    ''' Follows the same pattern as the other notification callbacks. The alarm list reaches
    ''' AlarmUpdated handlers as received, including Nothing or an empty list, with no filtering
    ''' here.
    ''' </summary>
    Public Sub AlarmUpdatedCallback(ByVal lst As List(Of AlarmActivityData)) Implements XPressEntry.IXPressEntryAPICallbacks.AlarmUpdatedCallback
        RaiseEvent AlarmUpdated(lst)
    End Sub

    ''' <summary>
    ''' Changed and deleted objects arrive through separate callbacks and events, so a subscriber
    ''' keeping a local copy needs handlers on both DataObjectsChanged and DataObjectsDeleted.
    ''' </summary>
    Public Sub DataObjectsChangedCallBack(ByVal lst As System.Collections.Generic.List(Of Ralvaria.Models.BaseData)) Implements XPressEntry.IXPressEntryAPICallbacks.DataObjectsChangedCallBack
        RaiseEvent DataObjectsChanged(lst)
    End Sub

    Public Sub DataObjectsDeletedCallBack(ByVal lst As System.Collections.Generic.List(Of Ralvaria.Models.BaseData)) Implements XPressEntry.IXPressEntryAPICallbacks.DataObjectsDeletedCallBack
        RaiseEvent DataObjectsDeleted(lst)
    End Sub

    ''' <summary>
    ''' The interface member names differ from the event names here. SettingsSaved raises
    ''' OnSettingsSaved, and the two methods below follow the same On-prefixed pairing.
    ''' </summary>
    Public Sub SettingsSaved(settings As cSettingsVariables) Implements XPressEntry.IXPressEntryAPICallbacks.SettingsSaved
        RaiseEvent OnSettingsSaved(settings)
    End Sub
    Public Sub UDFsUpdated(lUDFs As System.Collections.Generic.List(Of Ralvaria.Models.UDFData)) Implements XPressEntry.IXPressEntryAPICallbacks.UDFsUpdated
        RaiseEvent OnUDFsUpdated(lUDFs)
    End Sub
    ''' <summary>
    ''' Carries no payload, so subscribers receive only the signal itself.
    ''' </summary>
    Public Sub NewQuestionnaireActivity() Implements XPressEntry.IXPressEntryAPICallbacks.NewQuestionnaireActivity
        RaiseEvent OnNewQuestionnaireActivity()
    End Sub
#End Region

    ''' <summary>
    ''' Forwarding methods like this one look up the target through _XPressEntryAPIInstance(False)
    ''' on every call instead of keeping a reference. Each call therefore uses whatever that member
    ''' returns at that moment.
    ''' </summary>
    Public Sub ClearHTTPServiceCache() Implements XPressEntry.IXPressEntryAPI.ClearHTTPServiceCache
        _XPressEntryAPIInstance(False).ClearHTTPServiceCache()

    End Sub

    Public Sub DumpHTTPServiceCache(ByVal sTable As String) Implements XPressEntry.IXPressEntryAPI.DumpHTTPServiceCache
        _XPressEntryAPIInstance(False).DumpHTTPServiceCache(sTable)
    End Sub

    ''' <summary>
    ''' The method name carries a Callback suffix, while the interface member it implements,
    ''' OnShowErrorMessage, does not. The message string reaches handlers unchanged.
    ''' </summary>
    Public Sub OnShowErrorMessageCallback(ByVal smsg As String) Implements XPressEntry.IXPressEntryAPICallbacks.OnShowErrorMessage
        RaiseEvent OnShowErrorMessage(smsg)
    End Sub

    Public Sub ShowAlarmPopupNotifications(notifications As List(Of AlarmNotificationData)) Implements XPressEntry.IXPressEntryAPICallbacks.ShowAlarmPopupNotifications
        RaiseEvent OnShowAlarmPopupNotification(notifications)
    End Sub

    ''' <summary>
    ''' Both parameters are ByRef and are passed ByRef again, so whatever the target assigns to mvd
    ''' and sErr is visible to the caller after return. The Boolean result comes straight from the
    ''' target.
    ''' </summary>
    Public Function GetMapViewSummary(ByRef mvd As MapViewSummaryData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.GetMapViewSummary
        Return _XPressEntryAPIInstance(False).GetMapViewSummary(mvd, sErr)
    End Function

    Public Sub PushReaderApprovalStatus(ByVal guid As String, ByVal status As Integer) Implements IXPressEntryAPI.PushReaderApprovalStatus
        _XPressEntryAPIInstance(False).PushReaderApprovalStatus(guid, status)
    End Sub

    ''' <summary>
    ''' Returns the target's list as is. Error text reaches the caller through sErr, which the
    ''' target can write via the ByRef parameter.
    ''' </summary>
    Public Function GetMapViewSummaries(ByVal iMapViewID As Integer, ByRef sErr As String) As List(Of MapViewSummaryData) Implements IXPressEntryAPI.GetMapViewSummaries
        Return _XPressEntryAPIInstance(False).GetMapViewSummaries(iMapViewID, sErr)
    End Function

    Public Function GenerateAlarm(ByVal sDescription As String, ByVal sSource As String, ByVal iSourceType As Integer) As Boolean Implements IXPressEntryAPI.GenerateAlarm
        Return _XPressEntryAPIInstance(False).GenerateAlarm(sDescription, sSource, iSourceType)
    End Function

    ''' <summary>
    ''' The task is returned without Await, so this method returns as soon as the target hands back
    ''' its task. An exception the target throws before producing a task reaches the caller directly
    ''' rather than inside the task. The paging values iLimit and iOffset and the optional
    ''' sFilterValue are forwarded exactly as received.
    ''' </summary>
    Public Function FindDataObjectsAsync(tName As modXPEModelDataTypes.ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, operationID As System.Guid, Optional sFilterValue As String = "") As System.Threading.Tasks.Task(Of System.Collections.Generic.List(Of Ralvaria.Models.BaseData)) Implements IXPressEntryAPI.FindDataObjectsAsync
        Return _XPressEntryAPIInstance(False).FindDataObjectsAsync(tName, sFilters, iLimit, iOffset, sOrder, operationID, sFilterValue)
    End Function

    Public Function GetDataObjectAsync(XPEType As modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, operationID As System.Guid) As System.Threading.Tasks.Task(Of Ralvaria.Models.BaseData) Implements IXPressEntryAPI.GetDataObjectAsync
        Return _XPressEntryAPIInstance(False).GetDataObjectAsync(XPEType, iXPressEntryID, operationID)
    End Function

    Public Function GetDataObjectAsyncCount(tName As modXPEModelDataTypes.ApplicationDataTypes, sField As String, sFilters As String, operationID As System.Guid, Optional sFilterValue As String = "") As System.Threading.Tasks.Task(Of Integer) Implements IXPressEntryAPI.GetDataObjectAsyncCount
        Return _XPressEntryAPIInstance(False).GetDataObjectAsyncCount(tName, sField, sFilters, operationID, sFilterValue)
    End Function

    Public Function GetDataObjectAndDepedenciesAsync(XPEType As modXPEModelDataTypes.ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, iRecordID As Integer, operationID As System.Guid) As System.Threading.Tasks.Task(Of Ralvaria.Models.BaseData) Implements IXPressEntryAPI.GetDataObjectAndDepedenciesAsync
        Return _XPressEntryAPIInstance(False).GetDataObjectAndDepedenciesAsync(XPEType, bGetDeleted, bGetDeletedDependencies, iRecordID, operationID)
    End Function

    ''' <summary>
    ''' DMGuid and operationID are both Guid values forwarded side by side. Swapping them at a call
    ''' site still compiles, so argument order must be checked by hand.
    ''' </summary>
    Public Function GetDataManagerSyncCountAsync(filter As SyncSummaryFilter, operationID As System.Guid, DMGuid As Guid) As System.Threading.Tasks.Task(Of Integer) Implements IXPressEntryAPI.GetDataManagerSyncCountAsync
        Return _XPressEntryAPIInstance(False).GetDataManagerSyncCountAsync(filter, operationID, DMGuid)
    End Function

    ''' <summary>
    ''' Returns the target's task unchanged. The filter, paging values, sort string and both Guids
    ''' go through in the same order the target method declares them.
    ''' </summary>
    Public Function GetDataManagerSyncsAsync(filter As SyncSummaryFilter, iLimit As Integer, iOffset As Integer, sOrderBy As String, operationID As System.Guid, DMGuid As Guid) As System.Threading.Tasks.Task(Of AsyncDataTableResult) Implements IXPressEntryAPI.GetDataManagerSyncsAsync
        Return _XPressEntryAPIInstance(False).GetDataManagerSyncsAsync(filter, iLimit, iOffset, sOrderBy, operationID, DMGuid)
    End Function

    Public Function GetDataManagerSyncLogsAsync(iSyncID As Integer, filter As SyncLogFilter, iLimit As Integer, iOffset As Integer, operationID As System.Guid) As System.Threading.Tasks.Task(Of AsyncDataTableResult) Implements IXPressEntryAPI.GetDataManagerSyncLogsAsync
        Return _XPressEntryAPIInstance(False).GetDataManagerSyncLogsAsync(iSyncID, filter, iLimit, iOffset, operationID)
    End Function

    Public Function GetDataManagerSyncLogCountAsync(iSyncID As Integer, filter As SyncLogFilter, operationID As System.Guid) As System.Threading.Tasks.Task(Of Integer) Implements IXPressEntryAPI.GetDataManagerSyncLogCountAsync
        Return _XPressEntryAPIInstance(False).GetDataManagerSyncLogCountAsync(iSyncID, filter, operationID)
    End Function

    ''' <summary>
    ''' This signature supplies the optional sFilter default and passes it on, so the target always
    ''' receives an explicit argument.
    ''' </summary>
    Public Function GetLDAPGroups(config As Ralvaria.Models.LDAPConfigData, Optional sFilter As String = "") As System.Collections.Generic.List(Of Ralvaria.Models.LDAPGroup) Implements XPressEntry.IXPressEntryAPI.GetLDAPGroups
        Return _XPressEntryAPIInstance(False).GetLDAPGroups(config, sFilter)
    End Function

    Public Function SyncLDAPServer(config As Ralvaria.Models.LDAPConfigData) As Boolean Implements IXPressEntryAPI.SyncLDAPServer
        Return _XPressEntryAPIInstance(False).SyncLDAPServer(config)
    End Function

    Public Function ConnectLDAPServer(config As LDAPConfigData) As Boolean Implements IXPressEntryAPI.ConnectLDAPServer
        Return _XPressEntryAPIInstance(False).ConnectLDAPServer(config)
    End Function

#Region "Cancel Method"

    ''' <summary>
    ''' Long-running operations in this region take an operationID that is forwarded untouched.
    ''' CancelOperation and CancelOperations below forward Guids to the same target, and that is the
    ''' only way this class offers to refer to such an operation afterward.
    ''' </summary>
    Public Function ResetAllFacialTemplatesAsync(operationID As System.Guid) As System.Threading.Tasks.Task(Of ErrorResult) Implements XPressEntry.IXPressEntryAPI.ResetAllFacialTemplatesAsync
        Return _XPressEntryAPIInstance(False).ResetAllFacialTemplatesAsync(operationID)
    End Function

    Public Function RunDataManagerFullTestAsync(operationID As Guid) As Task(Of SyncResult) Implements IXPressEntryAPI.RunDataManagerFullTestAsync
        Return _XPressEntryAPIInstance(False).RunDataManagerFullTestAsync(operationID)
    End Function

    'Cancel
    Public Sub CancelOperation(operationId As System.Guid) Implements XPressEntry.IXPressEntryAPI.CancelOperation
        _XPressEntryAPIInstance(False).CancelOperation(operationId)
    End Sub

    ''' <summary>
    ''' The whole list goes to the target in one call. This method does not loop over it or check it
    ''' for Nothing, duplicates or emptiness.
    ''' </summary>
    Public Sub CancelOperations(lst As List(Of System.Guid)) Implements XPressEntry.IXPressEntryAPI.CancelOperations
        _XPressEntryAPIInstance(False).CancelOperations(lst)
    End Sub

#End Region

    ''' <summary>
    ''' Takes no arguments and returns nothing, so any failure inside the target surfaces only as an
    ''' exception to the caller.
    ''' </summary>
    Public Sub ReloadOAuthProviders() Implements IXPressEntryAPI.ReloadOAuthProviders
        _XPressEntryAPIInstance(False).ReloadOAuthProviders()
    End Sub

    ''' <summary>
    ''' groupIds and searchFilter default to Nothing and are passed on as Nothing when omitted. The
    ''' returned task is the target's own.
    ''' </summary>
    Public Function GetOAuthProviderGroupsAsync(provider As OAuthConfigData, Optional groupIds As List(Of String) = Nothing, Optional searchFilter As String = Nothing) As Task(Of OAuthGroupsResult) Implements IXPressEntryAPI.GetOAuthProviderGroupsAsync
        Return _XPressEntryAPIInstance(False).GetOAuthProviderGroupsAsync(provider, groupIds, searchFilter)
    End Function

    Public Function SyncOAuthProviderAsync(provider As OAuthConfigData) As Task(Of Boolean) Implements IXPressEntryAPI.SyncOAuthProviderAsync
        Return _XPressEntryAPIInstance(False).SyncOAuthProviderAsync(provider)
    End Function

    ''' <summary>
    ''' Declared to implement the IXPressEntryAPI events, so a subscriber that holds only the
    ''' interface can attach handlers to them on this object.
    ''' </summary>
    Public Event OnSyncStatusChange As XPressEntry.IXPressEntryAPI.OnSyncStatusChangeEventHandler Implements XPressEntry.IXPressEntryAPI.OnSyncStatusChange
    Public Event OnAlarmEvents As XPressEntry.IXPressEntryAPI.OnAlarmEventsEventHandler Implements XPressEntry.IXPressEntryAPI.OnAlarmEvents
    Public Event OnDataManagerLoggedEvent As XPressEntry.IXPressEntryAPI.OnDataManagerLoggedEventEventHandler Implements XPressEntry.IXPressEntryAPI.OnDataManagerLoggedEvent
    Public Event OnLetsEncryptLoggedEvent As XPressEntry.IXPressEntryAPI.OnLetsEncryptLoggedEventEventHandler Implements XPressEntry.IXPressEntryAPI.OnLetsEncryptLoggedEvent
    Public Event OnZoneOccupanciesChanged As XPressEntry.IXPressEntryAPI.OnZoneOccupanciesChangedEventHandler Implements XPressEntry.IXPressEntryAPI.OnZoneOccupanciesChanged
    Public Event OnDataUpdatedFromDataManagerOrImport As XPressEntry.IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImportEventHandler Implements XPressEntry.IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImport

End Class
