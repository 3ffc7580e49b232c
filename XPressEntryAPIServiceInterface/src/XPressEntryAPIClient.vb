' Exposes every operation of the service contract on a duplex client proxy, passing each call
' straight to the underlying channel with its arguments unchanged and returning the channel's
' result or Task as is. The class is nested inside the service interface class, which holds the
' proxy and routes its own interface calls through it. ByRef arguments such as sErr, o, dataObj,
' actRet and mvd are sent to the service and then overwritten with the values in the reply. No
' method catches exceptions, so a communication failure on the channel reaches the caller.
' Asynchronous members take a Guid operation identifier, and separate members forward single Guids
' or lists of Guids to cancel operations.
Imports XPressEntry.modXPEDataTypes
Imports Ralvaria.Models
Imports System.ServiceModel
Imports System.Threading.Tasks
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntry
Imports Ralvaria.Utilities

Partial Public Class cXPressEntryAPIServiceInterface
        
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryEventsCallbacks, IRalvariaRFIDCallbacks, IDisposable

    Partial Private Class XPressEntryAPIClient
        Inherits DuplexClientBase(Of IXPressEntryAPI)
        Implements IXPressEntryAPI
#Region "IXPressEntryAPI"

        ''' <summary>
        ''' iLimit and iOffset give paging and go through untouched, so any bounds checking happens
        ''' on the service side; the optional filter value defaults to an empty string at the call
        ''' site.
        ''' </summary>
        Public Function FindDataObjects(t1 As ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, ByRef sErr As String, Optional sFilterValue As String = "") As System.Collections.Generic.List(Of Ralvaria.Models.BaseData) Implements IXPressEntryAPI.FindDataObjects
            Return MyBase.Channel.FindDataObjects(t1, sFilters, iLimit, iOffset, sOrder, sErr, sFilterValue)
        End Function

        ''' <summary>
        ''' Returns the service's count directly, and any error text comes back in sErr; there is no
        ''' local fallback value if the call fails.
        ''' </summary>
        Public Function GetDataObjectCount(tName As ApplicationDataTypes, sField As String, sFilters As String, ByRef sErr As String, Optional sFilterValue As String = "") As Integer Implements IXPressEntryAPI.GetDataObjectCount
            Return MyBase.Channel.GetDataObjectCount(tName, sField, sFilters, sErr, sFilterValue)
        End Function


        ''' <summary>
        ''' Looks a record up by its internal integer ID; the ByRef-over-channel rule means sErr is
        ''' replaced by the service's value even when the lookup succeeds.
        ''' </summary>
        Public Function GetDataObject(t As ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As BaseData Implements IXPressEntryAPI.GetDataObject
            Return MyBase.Channel.GetDataObject(t, iXPressEntryID, sErr)
        End Function

        ''' <summary>
        ''' Same as the ID lookup but keyed by the external identifier string, which is passed as
        ''' given with no trimming or null check here.
        ''' </summary>
        Public Function GetDataObjectByExternalID(t As ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As BaseData Implements IXPressEntryAPI.GetDataObjectByExternalID
            Return MyBase.Channel.GetDataObjectByExternalID(t, sExternalID, sErr)
        End Function

        ''' <summary>
        ''' o is ByRef, so after the call the caller's variable holds the object returned by the
        ''' service rather than the one that was sent.
        ''' </summary>
        Public Function UpdateOrCreateDataObject(ByRef o As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.UpdateOrCreateDataObject
            Return MyBase.Channel.UpdateOrCreateDataObject(o, sErr)
        End Function

        ''' <summary>
        ''' A Sub, so the caller gets no result or error text back from this notification.
        ''' </summary>
        Public Sub DataObjectsUpdated(lst As System.Collections.Generic.List(Of BaseData)) Implements IXPressEntryAPI.DataObjectsUpdated
            MyBase.Channel.DataObjectsUpdated(lst)
        End Sub

        ''' <summary>
        ''' Deletes by external identifier; the Boolean result and sErr both come from the service
        ''' reply.
        ''' </summary>
        Public Function DeleteDataObjectByExternal(t As ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteDataObjectByExternal
            Return MyBase.Channel.DeleteDataObjectByExternal(t, sExternalID, sErr)
        End Function

        ''' <summary>
        ''' dataObj is both input and output, so the caller's reference is replaced by the object
        ''' the service sends back along with its dependencies.
        ''' </summary>
        Public Function GetDataObjectAndDepedencies(XPEType As ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, ByRef dataObj As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.GetDataObjectAndDepedencies
            Return MyBase.Channel.GetDataObjectAndDepedencies(XPEType, bGetDeleted, bGetDeletedDependencies, dataObj, sErr)
        End Function

        ''' <summary>
        ''' Mirror of the external-ID delete, keyed by internal ID instead.
        ''' </summary>
        Public Function DeleteDataObject(t As ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteDataObject
            Return MyBase.Channel.DeleteDataObject(t, iXPressEntryID, sErr)
        End Function

        ''' <summary>
        ''' bd is passed ByVal, so unlike the update call the caller's object is not replaced by the
        ''' reply.
        ''' </summary>
        Public Function RestoreDataObject(XPEType As ApplicationDataTypes, bd As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.RestoreDataObject
            Return MyBase.Channel.RestoreDataObject(XPEType, bd, sErr)
        End Function

        ''' <summary>
        ''' Forwards the whole list in one call and returns nothing.
        ''' </summary>
        Public Sub UserLastZoneHasChanged(lst As List(Of UserLastZoneData)) Implements IXPressEntryAPI.UserLastZoneHasChanged
            MyBase.Channel.UserLastZoneHasChanged(lst)
        End Sub

        ''' <summary>
        ''' Both ID lists and all three Boolean flags are forwarded unchanged, and the result list
        ''' is the service's own.
        ''' </summary>
        Public Function GetPictures(lstUserIds As List(Of Integer), lstPictureIds As List(Of Integer), bPicture As Boolean, bThumbnail As Boolean, bTiny As Boolean, ByRef sErr As String) As List(Of PictureData) Implements IXPressEntryAPI.GetPictures
            Return MyBase.Channel.GetPictures(lstUserIds, lstPictureIds, bPicture, bThumbnail, bTiny, sErr)
        End Function

        ''' <summary>
        ''' The channel's Task is returned without awaiting, so completion and any fault are
        ''' observed only when the caller awaits it.
        ''' </summary>
        Public Function CheckAndRenewLetsEncryptCertificate() As Task(Of Boolean) Implements IXPressEntryAPI.CheckAndRenewLetsEncryptCertificate
            Return MyBase.Channel.CheckAndRenewLetsEncryptCertificate
        End Function

        ''' <summary>
        ''' ByRef sErr sits among the string parameters, so sDestination, sCompany and sFullData
        ''' must be passed in their order. actRet is filled from the reply.
        ''' </summary>
        Public Function EnterExitUser(iUserID As Integer, sUserName As String, iBadgeID As Integer, sBadgeNo As String, bAccessGranted As Boolean, iReaderID As Integer, iDoorID As Integer, dtTimestamp As Date, bEntryDirection As Boolean, ByRef actRet As BadgeActivityData, sMessage As String, iOccupants As Integer, sDestination As String, sCompany As String, ByRef sErr As String, sFullData As String) As Boolean Implements IXPressEntryAPI.EnterExitUser
            ' The Boolean result is the service's answer; this proxy adds no check of its own on
            ' the access decision.
            Return MyBase.Channel.EnterExitUser(iUserID, sUserName, iBadgeID, sBadgeNo, bAccessGranted, iReaderID, iDoorID, dtTimestamp, bEntryDirection, actRet, sMessage, iOccupants, sDestination, sCompany, sErr, sFullData)
        End Function

        ''' <summary>
        ''' No argument and no result; the cache is cleared in the service process, not in this
        ''' client.
        ''' </summary>
        Public Sub ClearHTTPServiceCache() Implements IXPressEntryAPI.ClearHTTPServiceCache
            MyBase.Channel.ClearHTTPServiceCache()
        End Sub

        ''' <summary>
        ''' sTable is passed as given and nothing is returned to the caller.
        ''' </summary>
        Public Sub DumpHTTPServiceCache(sTable As String) Implements IXPressEntryAPI.DumpHTTPServiceCache
            MyBase.Channel.DumpHTTPServiceCache(sTable)
        End Sub

        ''' <summary>
        ''' mvd travels both ways: the caller's object is sent and then replaced by the summary the
        ''' service fills in.
        ''' </summary>
        Public Function GetMapViewSummary(ByRef mvd As MapViewSummaryData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.GetMapViewSummary
            Return MyBase.Channel.GetMapViewSummary(mvd, sErr)
        End Function

        ''' <summary>
        ''' Unlike the single-summary call, this one returns a list and takes only the map view ID.
        ''' </summary>
        Public Function GetMapViewSummaries(iMapViewID As Integer, ByRef sErr As String) As System.Collections.Generic.List(Of MapViewSummaryData) Implements IXPressEntryAPI.GetMapViewSummaries
            Return MyBase.Channel.GetMapViewSummaries(iMapViewID, sErr)
        End Function

        ''' <summary>
        ''' The source type is a plain integer forwarded unchanged.
        ''' </summary>
        Public Function GenerateAlarm(sDescription As String, sSource As String, iSourceType As Integer) As Boolean Implements IXPressEntryAPI.GenerateAlarm
            Return MyBase.Channel.GenerateAlarm(sDescription, sSource, iSourceType)
        End Function


        ''' <summary>
        ''' No sErr parameter exists on the async variants, so failures come back through the
        ''' returned Task or as an exception when the caller awaits it.
        ''' </summary>
        Public Function FindDataObjectsAsync(tName As ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, operationID As Guid, Optional sFilterValue As String = "") As Task(Of List(Of BaseData)) Implements IXPressEntryAPI.FindDataObjectsAsync
            Return MyBase.Channel.FindDataObjectsAsync(tName, sFilters, iLimit, iOffset, sOrder, operationID, sFilterValue)
        End Function

        ''' <summary>
        ''' Returns the channel's Task; operationID is only forwarded.
        ''' </summary>
        Public Function GetDataObjectAsync(XPEType As ApplicationDataTypes, iXPressEntryID As Integer, operationID As Guid) As Task(Of BaseData) Implements IXPressEntryAPI.GetDataObjectAsync
            Return MyBase.Channel.GetDataObjectAsync(XPEType, iXPressEntryID, operationID)
        End Function


        ''' <summary>
        ''' Async counterpart of the count call, with the same optional empty-string filter value.
        ''' </summary>
        Public Function GetDataObjectAsyncCount(tName As ApplicationDataTypes, sField As String, sFilters As String, operationID As Guid, Optional sFilterValue As String = "") As Task(Of Integer) Implements IXPressEntryAPI.GetDataObjectAsyncCount
            Return MyBase.Channel.GetDataObjectAsyncCount(tName, sField, sFilters, operationID, sFilterValue)
        End Function

        ''' <summary>
        ''' The config object is sent whole; the optional filter defaults to an empty string.
        ''' </summary>
        Public Function GetLDAPGroups(config As LDAPConfigData, Optional sFilter As String = "") As System.Collections.Generic.List(Of LDAPGroup) Implements IXPressEntryAPI.GetLDAPGroups
            Return MyBase.Channel.GetLDAPGroups(config, sFilter)
        End Function

        ''' <summary>
        ''' Returns the service's Boolean without retry.
        ''' </summary>
        Public Function SyncLDAPServer(config As LDAPConfigData) As Boolean Implements IXPressEntryAPI.SyncLDAPServer
            Return MyBase.Channel.SyncLDAPServer(config)
        End Function

        ''' <summary>
        ''' Same shape as the sync call: one config object in, one Boolean out.
        ''' </summary>
        Public Function ConnectLDAPServer(config As LDAPConfigData) As Boolean Implements IXPressEntryAPI.ConnectLDAPServer
            Return MyBase.Channel.ConnectLDAPServer(config)
        End Function

        ''' <summary>
        ''' Takes the record ID as a plain value instead of a ByRef object, so the result arrives
        ''' only as the Task's BaseData.
        ''' </summary>
        Public Function GetDataObjectAndDepedenciesAsync(XPEType As ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, iRecordID As Integer, operationID As Guid) As Task(Of BaseData) Implements IXPressEntryAPI.GetDataObjectAndDepedenciesAsync
            Return MyBase.Channel.GetDataObjectAndDepedenciesAsync(XPEType, bGetDeleted, bGetDeletedDependencies, iRecordID, operationID)
        End Function

        ''' <summary>
        ''' Both Guids are forwarded; this proxy does not relate them to each other.
        ''' </summary>
        Public Function GetDataManagerSyncCountAsync(filter As SyncSummaryFilter, operationID As Guid, DMGuid As Guid) As Task(Of Integer) Implements IXPressEntryAPI.GetDataManagerSyncCountAsync
            Return MyBase.Channel.GetDataManagerSyncCountAsync(filter, operationID, DMGuid)
        End Function

        ''' <summary>
        ''' Paging and ordering arguments go through unchanged; the result is the service's table
        ''' wrapper.
        ''' </summary>
        Public Function GetDataManagerSyncsAsync(filter As SyncSummaryFilter, iLimit As Integer, iOffset As Integer, sOrderBy As String, operationID As Guid, DMGuid As Guid) As Task(Of AsyncDataTableResult) Implements IXPressEntryAPI.GetDataManagerSyncsAsync
            Return MyBase.Channel.GetDataManagerSyncsAsync(filter, iLimit, iOffset, sOrderBy, operationID, DMGuid)
        End Function

        ''' <summary>
        ''' Keyed by sync ID plus a filter, with the same paging pattern as the sync list call.
        ''' </summary>
        Public Function GetDataManagerSyncLogsAsync(iSyncID As Integer, filter As SyncLogFilter, iLimit As Integer, iOffset As Integer, operationID As Guid) As Task(Of AsyncDataTableResult) Implements IXPressEntryAPI.GetDataManagerSyncLogsAsync
            Return MyBase.Channel.GetDataManagerSyncLogsAsync(iSyncID, filter, iLimit, iOffset, operationID)
        End Function

        ''' <summary>
        ''' Count companion to the sync log call, taking the same ID and filter without paging.
        ''' </summary>
        Public Function GetDataManagerSyncLogCountAsync(iSyncID As Integer, filter As SyncLogFilter, operationID As Guid) As Task(Of Integer) Implements IXPressEntryAPI.GetDataManagerSyncLogCountAsync
            Return MyBase.Channel.GetDataManagerSyncLogCountAsync(iSyncID, filter, operationID)
        End Function

        ''' <summary>
        ''' The result is an ErrorResult object delivered through the Task rather than a ByRef
        ''' string.
        ''' </summary>
        Public Function ResetAllFacialTemplatesAsync(operationID As Guid) As Task(Of ErrorResult) Implements IXPressEntryAPI.ResetAllFacialTemplatesAsync
            Return MyBase.Channel.ResetAllFacialTemplatesAsync(operationID)
        End Function

        ''' <summary>
        ''' Returns the service's SyncResult inside the Task.
        ''' </summary>
        Public Function RunDataManagerFullTestAsync(operationID As Guid) As Task(Of SyncResult) Implements IXPressEntryAPI.RunDataManagerFullTestAsync
            Return MyBase.Channel.RunDataManagerFullTestAsync(operationID)
        End Function

        ''' <summary>
        ''' Forwards a single Guid and returns nothing.
        ''' </summary>
        Public Sub CancelOperation(operationId As Guid) Implements IXPressEntryAPI.CancelOperation
            MyBase.Channel.CancelOperation(operationId)
        End Sub

        ''' <summary>
        ''' Sends the whole list in one call instead of one call per Guid.
        ''' </summary>
        Public Sub CancelOperations(lst As List(Of Guid)) Implements IXPressEntryAPI.CancelOperations
            MyBase.Channel.CancelOperations(lst)
        End Sub

        ''' <summary>
        ''' Synchronous call that returns the service's dictionary as is.
        ''' </summary>
        Public Function GetDataManagerSyncStatus(dmGuid As Guid) As Dictionary(Of SyncType, Boolean) Implements IXPressEntryAPI.GetDataManagerSyncStatus
            Return MyBase.Channel.GetDataManagerSyncStatus(dmGuid)
        End Function

        ''' <summary>
        ''' No argument and no result.
        ''' </summary>
        Public Sub ReloadOAuthProviders() Implements IXPressEntryAPI.ReloadOAuthProviders
            MyBase.Channel.ReloadOAuthProviders()
        End Sub

        ''' <summary>
        ''' Declared Friend, so it is callable only inside this assembly while still satisfying the
        ''' interface; omitted optional arguments are forwarded as Nothing.
        ''' </summary>
        Friend Function GetOAuthProviderGroupsAsync(provider As Ralvaria.Authentication.OAuthConfigData, Optional groupIds As List(Of String) = Nothing, Optional searchFilter As String = Nothing) As Task(Of Ralvaria.Authentication.OAuthGroupsResult) Implements IXPressEntryAPI.GetOAuthProviderGroupsAsync
            Return MyBase.Channel.GetOAuthProviderGroupsAsync(provider, groupIds, searchFilter)
        End Function

        ''' <summary>
        ''' Also Friend; returns the channel's Task without awaiting.
        ''' </summary>
        Friend Function SyncOAuthProviderAsync(provider As Ralvaria.Authentication.OAuthConfigData) As Task(Of Boolean) Implements IXPressEntryAPI.SyncOAuthProviderAsync
            Return MyBase.Channel.SyncOAuthProviderAsync(provider)
        End Function
#End Region
    End Class

End Class
