' Gives the outer service interface class a WCF duplex client proxy, XPressEntryAPIClient, through
' which calls to the XPressEntry API service travel, and declares the outer class's events that
' the API interface requires. Each proxy method passes its arguments unchanged to the channel that
' DuplexClientBase builds from the binding and endpoint address given to the constructor. It then
' returns what the service returns, and ByRef parameters such as sErr carry the service's values
' back to the caller. The callback object given at construction receives the service's calls back
' to the client. The CallbackBehavior attribute lets those callbacks run on WCF threads rather
' than a captured synchronization context, and lets several run at once. No method here catches
' exceptions, so channel faults, timeouts and service faults reach the caller unchanged.
Imports System.ServiceModel
Imports Ralvaria.Authentication
Imports Ralvaria.Models
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel.Channels


Partial Public Class cXPressEntryAPIServiceInterface
    Implements XPressEntry.IXPressEntryAPI            '  Implements our API server contract interface
    Implements XPressEntry.IXPressEntryAPICallbacks   '  Implements our API callback contract interface
    Implements XPressEntry.IXPressEntryEventsCallbacks
    Implements XPressEntry.IRalvariaRFIDCallbacks
    Implements IDisposable



    ''' <summary>
    ''' Each of these events fulfils an event member of IXPressEntryAPI, so its handler signature is
    ''' fixed by the interface's delegate type, and changing a signature means changing the
    ''' interface as well.
    ''' </summary>
    Public Event OnUserZoneChanged As XPressEntry.IXPressEntryAPI.OnUserZoneChangedEventHandler Implements XPressEntry.IXPressEntryAPI.OnUserZoneChanged
    Public Event OnSettingsSaved As XPressEntry.IXPressEntryAPI.OnSettingsSavedEventHandler Implements XPressEntry.IXPressEntryAPI.OnSettingsSaved
    Public Event OnUDFsUpdated As XPressEntry.IXPressEntryAPI.OnUDFsUpdatedEventHandler Implements XPressEntry.IXPressEntryAPI.OnUDFsUpdated

    ' The new questionnaire activity event
    Public Event OnNewQuestionnaireActivity As XPressEntry.IXPressEntryAPI.NewQuestionnaireActivityEventHandler Implements XPressEntry.IXPressEntryAPI.NewQuestionnaireActivity

    Public Event OnShowErrorMessage As XPressEntry.IXPressEntryAPI.OnShowErrorMessageEventHandler Implements XPressEntry.IXPressEntryAPI.OnShowErrorMessage

    ' The new Alarm event
    Public Event OnShowAlarmPopupNotification As XPressEntry.IXPressEntryAPI.OnShowAlarmPopupNotificationEventHandler Implements XPressEntry.IXPressEntryAPI.OnShowAlarmPopupNotification


#Region "API Client"

    ''' <summary>
    ''' Define a client class to allow us to grab a client side proxy connection to the XPressEntry API
    ''' </summary>
    <CallbackBehavior(UseSynchronizationContext:=False, _
                            ConcurrencyMode:=ConcurrencyMode.Multiple)> _
    Partial Private Class XPressEntryAPIClient
        Inherits DuplexClientBase(Of XPressEntry.IXPressEntryAPI)
        Implements XPressEntry.IXPressEntryAPI          '  Implements our API server contract interface


        ''' <summary>
        ''' callbackObject becomes the instance WCF dispatches the callback contract to; with
        ''' UseSynchronizationContext False and ConcurrencyMode Multiple it can be entered by
        ''' several server callbacks at once on non-UI threads, so any state it touches is shared
        ''' across threads.
        ''' </summary>
        Public Sub New(ByVal callbackObject As Object, ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            ' The base constructor only prepares the channel from binding and remoteAddress; no
            ' message is sent to the service until one of the methods below is called.
            MyBase.New(callbackObject, binding, remoteAddress)

        End Sub


#Region "Import the common API"

        ''' <summary>
        ''' This class declares only IXPressEntryAPI, yet this Implements clause names
        ''' IXPressEntryCommonAPI, so that interface is inherited by IXPressEntryAPI and the
        ''' DirectCast of the channel to it cannot fail. The same reasoning holds for the casts
        ''' to IRalvariaRFIDReaders and IXPressEntryDataManagerControls further down.
        ''' </summary>
        Public Sub SubscribeClient(ByVal sName As String) Implements XPressEntry.IXPressEntryCommonAPI.SubscribeClient
            DirectCast(Me.Channel, XPressEntry.IXPressEntryCommonAPI).SubscribeClient(sName)
        End Sub

        Public Sub SilentPing() Implements XPressEntry.IXPressEntryCommonAPI.SilentPing
            DirectCast(Me.Channel, XPressEntry.IXPressEntryCommonAPI).SilentPing()
        End Sub

        ''' <summary>
        ''' Like every other method here this goes over the same channel, so it has to be called
        ''' while the proxy is still open; once ClientBase has been closed or faulted the call
        ''' throws instead of reaching the service.
        ''' </summary>
        Public Sub UnsubscribeClient() Implements XPressEntry.IXPressEntryCommonAPI.UnsubscribeClient
            DirectCast(Me.Channel, XPressEntry.IXPressEntryCommonAPI).UnsubscribeClient()
        End Sub
#End Region


        ''' <summary>
        ''' Channel is already typed as IXPressEntryAPI, so the CType calls in this group are
        ''' identity casts and behave the same as the plain Me.Channel calls further down.
        ''' </summary>
        Public Function IsBadgeNumberInUse(ByVal sBadge As String, ByVal sUserID As String, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryAPI.IsBadgeNumberInUse
            ' Whatever the service assigns to sErr is copied back into the caller's variable when
            ' the reply arrives, so the caller reads the error text only after this returns.
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).IsBadgeNumberInUse(sBadge, sUserID, sErr)
        End Function

        ''' <summary>
        ''' When the caller omits sErr, VB passes a temporary initialised to an empty string, so any
        ''' error text the service returns is discarded.
        ''' </summary>
        Public Function DeleteBadge(ByVal iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements XPressEntry.IXPressEntryAPI.DeleteBadge
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).DeleteBadge(iID, sErr)
        End Function

        Public Function GetAllReaders(ByRef sErr As String) As System.Collections.Generic.List(Of Ralvaria.Models.ReaderData) Implements XPressEntry.IXPressEntryAPI.GetAllReaders
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetAllReaders(sErr)
        End Function

        ''' <summary>
        ''' The default of -1 is sent to the service as it is; what that value selects is decided on
        ''' the service side, not here.
        ''' </summary>
        Public Function GetIDScanReaderCount(ByRef sErr As String, Optional iReaderID As Integer = -1) As Integer Implements XPressEntry.IXPressEntryAPI.GetIDScanReaderCount
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetIDScanReaderCount(sErr, iReaderID)
        End Function

        Public Function GetIDScanLicense(ByRef sErr As String) As String Implements XPressEntry.IXPressEntryAPI.GetIDScanLicense
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetIDScanLicense(sErr)
        End Function

        Public Function GetIDScanLicenseiOS(ByRef sErr As String) As String Implements XPressEntry.IXPressEntryAPI.GetIDScanLicenseiOS
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetIDScanLicenseiOS(sErr)
        End Function

        Public Function GetIDScanMRZLicense(ByRef sErr As String) As String Implements XPressEntry.IXPressEntryAPI.GetIDScanMRZLicense
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetIDScanMRZLicense(sErr)
        End Function

        Public Function GetIDScanLicenseCount(ByRef sErr As String) As Integer Implements XPressEntry.IXPressEntryAPI.GetIDScanLicenseCount
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetIDScanLicenseCount(sErr)
        End Function

        ''' <summary>
        ''' Both filter flags travel to the service; no filtering happens in this proxy, so the
        ''' returned list is exactly what the service built.
        ''' </summary>
        Public Function GetFilteredReaders(ByVal bRFIDOnly As Boolean, ByVal bEnabledOnly As Boolean, Optional ByRef sErr As String = "") As System.Collections.Generic.List(Of Ralvaria.Models.ReaderData) Implements XPressEntry.IXPressEntryAPI.GetFilteredReaders
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetFilteredReaders(bRFIDOnly, bEnabledOnly, sErr)
        End Function

        ''' <summary>
        ''' No result comes back, so from this wrapper a caller only learns of failure through an
        ''' exception thrown by the channel.
        ''' </summary>
        Public Sub PushReaderApprovalStatus(ByVal [guid] As String, ByVal status As Integer) Implements XPressEntry.IXPressEntryAPI.PushReaderApprovalStatus
            CType(Me.Channel, XPressEntry.IXPressEntryAPI).PushReaderApprovalStatus([guid], status)
        End Sub

        ''' <summary>
        ''' iLimit and iOffset are passed without any range check, so negative or zero values reach
        ''' the service untouched.
        ''' </summary>
        Public Function GetBadges(ByVal iLimit As Integer, ByVal iOffset As Integer, ByVal iID As Integer, Optional ByRef sErr As String = "") As System.Collections.Generic.List(Of Ralvaria.Models.BadgeData) Implements XPressEntry.IXPressEntryAPI.GetBadges
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetBadges(iLimit, iOffset, iID, sErr)
        End Function

        ''' <summary>
        ''' The Implements clause names IXPressEntryEvents while the call goes through
        ''' IXPressEntryAPI; this compiles only because IXPressEntryEvents is among
        ''' IXPressEntryAPI's base interfaces. The value the service writes to iTotalAvailable comes
        ''' back beside the returned page.
        ''' </summary>
        Public Function GetUsers(ByVal iLimit As Integer, ByVal iOffset As Integer, Optional ByVal iID As Integer = -1, Optional ByRef sErr As String = "", Optional ByVal sFilter As String = "", Optional ByRef iTotalAvailable As Integer = -1, Optional ByVal bLoadUDFs As Boolean = False) As System.Collections.Generic.List(Of Ralvaria.Models.UserData) Implements XPressEntry.IXPressEntryEvents.GetUsers
            Return DirectCast(Me.Channel, XPressEntry.IXPressEntryAPI).GetUsers(iLimit, iOffset, iID, sErr, sFilter, iTotalAvailable, bLoadUDFs)
        End Function

        ''' <summary>
        ''' iPage and iTotal are ByRef, so the values the service assigns replace the caller's; a
        ''' caller paging through results keeps passing the same variables back.
        ''' </summary>
        Public Function GetUsersWithIncrement(iUserID As Integer, iLImit As Integer, ByRef iPage As Integer, sFilter As String, ByRef iTotal As Integer, Optional ByRef sErr As String = "") As System.Collections.Generic.List(Of UserData) Implements XPressEntry.IXPressEntryEvents.GetUsersWithIncrement
            Return DirectCast(Me.Channel, XPressEntry.IXPressEntryAPI).GetUsersWithIncrement(iUserID, iLImit, iPage, sFilter, iTotal, sErr)
        End Function

        Public Function GetBadgeActivity(ByVal iLimit As Integer, ByVal iOffset As Integer, Optional ByRef sErr As String = "") As System.Collections.Generic.List(Of Ralvaria.Models.ActivityData) Implements XPressEntry.IXPressEntryAPI.GetBadgeActivity
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetBadgeActivity(iLimit, iOffset, sErr)
        End Function

        ''' <summary>
        ''' When lUDFs is omitted it is sent as Nothing, leaving it to the service to decide which
        ''' user-defined fields go into the table.
        ''' </summary>
        Public Function GetBadgeActivityDataTable(ByVal iLimit As Integer, ByVal iOffset As Integer, Optional ByRef sErr As String = "", Optional lUDFs As List(Of UDFData) = Nothing) As System.Data.DataTable Implements XPressEntry.IXPressEntryAPI.GetBadgeActivityDataTable
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetBadgeActivityDataTable(iLimit, iOffset, sErr, lUDFs)
        End Function

        ''' <summary>
        ''' sWhere is forwarded as raw text, so its syntax is whatever the service accepts; the
        ''' DataSet is serialized across the channel and rebuilt on this side.
        ''' </summary>
        Public Function GetAlarms(ByVal sWhere As String, ByVal iLimit As Integer, ByVal iOffset As Integer) As System.Data.DataSet Implements XPressEntry.IXPressEntryAPI.GetAlarms
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetAlarms(sWhere, iLimit, iOffset)
        End Function

        ''' <summary>
        ''' The whole list is sent in one message; an empty list still costs a round trip to the
        ''' service.
        ''' </summary>
        Public Function UpdateAlarms(ByVal bAcknowledge As Boolean, ByVal lstAlarmIDs As System.Collections.Generic.List(Of Integer)) As Boolean Implements XPressEntry.IXPressEntryAPI.UpdateAlarms
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).UpdateAlarms(bAcknowledge, lstAlarmIDs)
        End Function

        Public Function GetAlarmsCount(ByVal bAcknowledged As Boolean, ByVal sWhere As String, Optional ByRef sErr As String = "") As Integer Implements XPressEntry.IXPressEntryAPI.GetAlarmsCount
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetAlarmsCount(bAcknowledged, sWhere, sErr)
        End Function

        ''' <summary>
        ''' iBadgeId is ByRef with a default of -1, so a caller that needs the id assigned by the
        ''' service must pass its own variable; if the argument is omitted the returned id is lost.
        ''' </summary>
        Public Function SaveOrUpdateBadge(ByVal bd As Ralvaria.Models.BadgeData, Optional ByRef sErr As String = "", Optional ByVal bDeleteBadge As Boolean = False, Optional ByRef iBadgeId As Integer = -1) As Boolean Implements XPressEntry.IXPressEntryAPI.SaveOrUpdateBadge
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).SaveOrUpdateBadge(bd, sErr, bDeleteBadge, iBadgeId)
        End Function

        ''' <summary>
        ''' Calling this with no arguments sends True and -1 to the service.
        ''' </summary>
        Public Function UpdateAlerts(Optional ByVal bAcknowledge As Boolean = True, Optional ByVal iID As Integer = -1) As Boolean Implements XPressEntry.IXPressEntryAPI.UpdateAlerts
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).UpdateAlerts(bAcknowledge, iID)
        End Function

        Public Function GetLoggedInRole() As Ralvaria.Models.LoggedInUserRoleData Implements XPressEntry.IXPressEntryAPI.GetLoggedInRole
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetLoggedInRole()
        End Function

        Public Function GetSettingsData() As XPressEntry.SettingsData Implements XPressEntry.IXPressEntryAPI.GetSettingsData
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetSettingsData()
        End Function

        ''' <summary>
        ''' sReaderName is ByRef, so the name the service settles on replaces the caller's value
        ''' when the call returns.
        ''' </summary>
        Public Function FindOrCreateClientReader(ByVal sComputerName As String, ByVal sGuid As String, ByRef sReaderName As String) As Integer Implements XPressEntry.IXPressEntryAPI.FindOrCreateClientReader
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).FindOrCreateClientReader(sComputerName, sGuid, sReaderName)
        End Function

        Public Function GetBadgePrintingDatatable(ByVal iUserID As Integer, ByVal iBadgeID As Integer, ByRef sErr As String) As Data.DataTable Implements XPressEntry.IXPressEntryAPI.GetBadgePrintingDatatable
            Return CType(Me.Channel, XPressEntry.IXPressEntryAPI).GetBadgePrintingDatatable(iUserID, iBadgeID, sErr)
        End Function

        ''' <summary>
        ''' sIPAddress is filled in by the service and returned through the ByRef parameter
        ''' alongside the integer state.
        ''' </summary>
        Public Function RFID_GetReaderState(ByVal iReaderID As Integer, ByRef sIPAddress As String) As Integer Implements XPressEntry.IRalvariaRFIDReaders.RFID_GetReaderState
            Return DirectCast(Me.Channel, XPressEntry.IRalvariaRFIDReaders).RFID_GetReaderState(iReaderID, sIPAddress)
        End Function

        Public Sub RFID_NotifyReadersDisconnect(ByVal iReaderID As Integer) Implements XPressEntry.IRalvariaRFIDReaders.RFID_NotifyReadersDisconnect
            DirectCast(Me.Channel, XPressEntry.IRalvariaRFIDReaders).RFID_NotifyReadersDisconnect(iReaderID)
        End Sub

        Public Sub RFID_NotifyReadersRemoval(ByVal iReaderID As Integer) Implements XPressEntry.IRalvariaRFIDReaders.RFID_NotifyReadersRemoval
            DirectCast(Me.Channel, XPressEntry.IRalvariaRFIDReaders).RFID_NotifyReadersRemoval(iReaderID)
        End Sub

        ''' <summary>
        ''' Both lists default to Nothing, so a call with no arguments sends two null lists and
        ''' leaves their meaning to the service.
        ''' </summary>
        Public Sub RFID_NotifyReadersToUpdatePersonel(Optional ByVal lsBadgeNo As List(Of Ralvaria.Models.BadgeData) = Nothing, Optional ByVal lsBadgesToDelete As List(Of String) = Nothing) Implements XPressEntry.IRalvariaRFIDReaders.RFID_NotifyReadersToUpdatePersonel
            DirectCast(Me.Channel, XPressEntry.IRalvariaRFIDReaders).RFID_NotifyReadersToUpdatePersonel(lsBadgeNo, lsBadgesToDelete)
        End Sub

        Public Sub RFID_NotifyReadersToDeleteActivities(ByVal iReaderId As Integer) Implements XPressEntry.IRalvariaRFIDReaders.RFID_NotifyReadersToDeleteActivities
            DirectCast(Me.Channel, XPressEntry.IRalvariaRFIDReaders).RFID_NotifyReadersToDeleteActivities(iReaderId)
        End Sub

        ''' <summary>
        ''' The default of -1 is forwarded unchanged, like the other reader ids in this group.
        ''' </summary>
        Public Sub RFID_UpdateOrCreateReaderThreadsFromDatabase(Optional ByVal iReaderID As Integer = -1) Implements XPressEntry.IRalvariaRFIDReaders.RFID_UpdateOrCreateReaderThreadsFromDatabase
            DirectCast(Me.Channel, XPressEntry.IRalvariaRFIDReaders).RFID_UpdateOrCreateReaderThreadsFromDatabase(iReaderID)
        End Sub

        Public Sub RFID_NotifyReaderToRestoreFactoryDefaults(ByVal iReaderID As Integer) Implements XPressEntry.IRalvariaRFIDReaders.RFID_NotifyReaderToRestoreFactoryDefaults
            DirectCast(Me.Channel, XPressEntry.IRalvariaRFIDReaders).RFID_NotifyReaderToRestoreFactoryDefaults(iReaderID)
        End Sub


        Public Sub DataManagerRestartAll() Implements XPressEntry.IXPressEntryDataManagerControls.DataManagerRestartAll
            DirectCast(Me.Channel, XPressEntry.IXPressEntryDataManagerControls).DataManagerRestartAll()
        End Sub

        ''' <summary>
        ''' The Hashtable is serialized across the channel, so every key and value in it has to be a
        ''' type the channel's serializer can handle, or the call fails before reaching the service.
        ''' </summary>
        Public Sub DataManagerSettingsUpdated(ByVal DMGuid As System.Guid, ByVal htSettings As System.Collections.Hashtable) Implements XPressEntry.IXPressEntryDataManagerControls.DataManagerSettingsUpdated
            DirectCast(Me.Channel, XPressEntry.IXPressEntryDataManagerControls).DataManagerSettingsUpdated(DMGuid, htSettings)
        End Sub

        Public Sub DataManagerTableStateChanged(ByVal DMGuid As System.Guid, ByVal sKey As String, ByVal sValue As String) Implements XPressEntry.IXPressEntryDataManagerControls.DataManagerTableStateChanged
            DirectCast(Me.Channel, XPressEntry.IXPressEntryDataManagerControls).DataManagerTableStateChanged(DMGuid, sKey, sValue)
        End Sub


        ''' <summary>
        ''' From here on the channel is called without a cast, which is equivalent to the CType
        ''' calls above because Channel is already typed as IXPressEntryAPI.
        ''' </summary>
        Public Sub XPESettingsUpdated(ByVal settings As XPressEntry.cSettingsVariables) Implements XPressEntry.IXPressEntryAPI.XPESettingsUpdated
            Me.Channel.XPESettingsUpdated(settings)
        End Sub

        Public Sub RevokeTranslatorClient(ByVal clientId As System.Guid) Implements XPressEntry.IXPressEntryAPI.RevokeTranslatorClient
            Me.Channel.RevokeTranslatorClient(clientId)
        End Sub

        Public Sub ServerActivityData(ByVal lActivitydata As System.Collections.Generic.List(Of Ralvaria.Models.ActivityData)) Implements XPressEntry.IXPressEntryAPI.ServerActivityData
            Me.Channel.ServerActivityData(lActivitydata)
        End Sub


        Public Sub XPEUDFsUpdated(lUDFs As List(Of UDFData)) Implements XPressEntry.IXPressEntryAPI.XPEUDFsUpdated
            Me.Channel.XPEUDFsUpdated(lUDFs)
        End Sub


        ''' <summary>
        ''' Unlike its neighbours, this does not call the channel; it raises OnShowErrorMessage
        ''' locally with the message, so the service never sees this call.
        ''' </summary>
        Public Sub ShowErrorMessage(smsg As String) Implements XPressEntry.IXPressEntryAPI.ShowErrorMessage
            RaiseEvent OnShowErrorMessage(smsg)
        End Sub

        ''' <summary>
        ''' The relay arguments are forwarded as given; iSeconds is not checked here, so zero or
        ''' negative durations reach the service unchanged.
        ''' </summary>
        Public Sub RFID_NotifyReaderActuateRelay(ByVal bOpenGate As Boolean, ByVal iReaderID As Integer, iAntennaId As Integer, ByVal iSeconds As Integer) Implements XPressEntry.IRalvariaRFIDReaders.RFID_NotifyReaderActuateRelay
            DirectCast(Me.Channel, XPressEntry.IRalvariaRFIDReaders).RFID_NotifyReaderActuateRelay(bOpenGate, iReaderID, iAntennaId, iSeconds)
        End Sub

        ''' <summary>
        ''' DMGuid selects the data manager and st the sync type; running and cancelling a sync are
        ''' separate calls that take the same pair of arguments.
        ''' </summary>
        Public Sub DataManagerRunSync(ByVal DMGuid As System.Guid, ByVal st As Ralvaria.Models.modXPEModelDataTypes.SyncType) Implements XPressEntry.IXPressEntryDataManagerControls.DataManagerRunSync
            DirectCast(Me.Channel, XPressEntry.IXPressEntryDataManagerControls).DataManagerRunSync(DMGuid, st)
        End Sub

        Public Sub DataManagerCancelSync(ByVal DMGuid As System.Guid, ByVal st As Ralvaria.Models.modXPEModelDataTypes.SyncType) Implements XPressEntry.IXPressEntryDataManagerControls.DataManagerCancelSync
            DirectCast(Me.Channel, XPressEntry.IXPressEntryDataManagerControls).DataManagerCancelSync(DMGuid, st)
        End Sub

        Public Sub UpdateCachedVersionsResponse() Implements XPressEntry.IXPressEntryAPI.UpdateCachedVersionsResponse
            Me.Channel.UpdateCachedVersionsResponse()
        End Sub

        Public Sub RunStartupImportIfRequired() Implements XPressEntry.IXPressEntryAPI.RunStartupImportIfRequired
            Me.Channel.RunStartupImportIfRequired()
        End Sub

        ''' <summary>
        ''' The list comes back deserialized, so changing the ReaderData objects in it does not
        ''' affect the service's copies.
        ''' </summary>
        Public Function GetConnectedReaderStreams() As List(Of ReaderData) Implements XPressEntry.IXPressEntryAPI.GetConnectedReaderStreams
            Return Me.Channel.GetConnectedReaderStreams()
        End Function

        Public Function GetAllHandhelds(ByRef sErr As String) As List(Of ReaderData) Implements XPressEntry.IXPressEntryAPI.GetAllHandhelds
            Return Me.Channel.GetAllHandhelds(sErr)
        End Function

        Public Function GetExternalReadersForPanel(iPanelID As Integer, ByRef sErr As String) As List(Of ReaderData) Implements XPressEntry.IXPressEntryAPI.GetExternalReadersForPanel
            Return Me.Channel.GetExternalReadersForPanel(iPanelID, sErr)
        End Function

        Public Function GetAllDoors(ByRef sErr As String) As List(Of DoorData) Implements XPressEntry.IXPressEntryAPI.GetAllDoors
            Return Me.Channel.GetAllDoors(sErr)
        End Function

        ''' <summary>
        ''' The Boolean is the service's answer; a failure on the channel surfaces as an exception,
        ''' not as False.
        ''' </summary>
        Public Function PushMostRecentPendingMdmCommand(readerId As Integer, command As String, parameters As String) As Boolean Implements XPressEntry.IXPressEntryAPI.PushMostRecentPendingMdmCommand
            Return Me.Channel.PushMostRecentPendingMdmCommand(readerId, command, parameters)
        End Function

#Region "IXPressEntryMusterAPI"
        ''' <summary>
        ''' These muster members fulfil IXPressEntryAPI members, but each call converts the channel
        ''' to IXPressEntryMusterAPI; the conversion is checked when the call runs, not at compile
        ''' time.
        ''' </summary>
        Public Function CancelMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryAPI.CancelMuster
            Return CType(Me.Channel, XPressEntry.IXPressEntryMusterAPI).CancelMuster(iMusterSiteID, sErr)
        End Function

        Public Function FinishMuster(iMusterSiteID As Integer, iExistingMusterID As Integer, sMusterName As String, sMusterDescription As String, bExisting As Boolean, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryAPI.FinishMuster
            Return CType(Me.Channel, XPressEntry.IXPressEntryMusterAPI).FinishMuster(iMusterSiteID, iExistingMusterID, sMusterName, sMusterDescription, bExisting, sErr)
        End Function

        Public Function GetMissingMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData) Implements XPressEntry.IXPressEntryAPI.GetMissingMusterUsers
            Return CType(Me.Channel, XPressEntry.IXPressEntryMusterAPI).GetMissingMusterUsers(iMusterSiteID, sFilter, iLimit, sErr)
        End Function

        ''' <summary>
        ''' Omitted optional arguments are filled in here as an empty filter, a limit of 200 and no
        ''' images before being sent; dMoreRecentThan is sent as given.
        ''' </summary>
        Public Function GetMusterActivity(dMoreRecentThan As Date, iMusterSite As Integer, Optional sWhere As String = "", Optional iRecordLimit As Integer = 200, Optional bShowImages As Boolean = False) As DataTable Implements XPressEntry.IXPressEntryAPI.GetMusterActivity
            Return CType(Me.Channel, XPressEntry.IXPressEntryMusterAPI).GetMusterActivity(dMoreRecentThan, iMusterSite, sWhere, iRecordLimit, bShowImages)
        End Function

        Public Function GetMusterSites(ByRef sErr As String) As List(Of MusterSiteData) Implements XPressEntry.IXPressEntryAPI.GetMusterSites
            Return CType(Me.Channel, XPressEntry.IXPressEntryMusterAPI).GetMusterSites(sErr)
        End Function

        Public Function GetScannedMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData) Implements XPressEntry.IXPressEntryAPI.GetScannedMusterUsers
            Return CType(Me.Channel, XPressEntry.IXPressEntryMusterAPI).GetScannedMusterUsers(iMusterSiteID, sFilter, iLimit, sErr)
        End Function

        ''' <summary>
        ''' Every detail of the single muster event is passed as a separate argument, and sErr, the
        ''' only ByRef, returns the service's error text.
        ''' </summary>
        Public Function MusterUser(iMusterSiteID As Integer, iStartZoneID As Integer, iMusterZoneID As Integer, dtTime As Date, iUserID As Integer, sUsername As String, iBadgeID As Integer, sBadgeNo As String, iReaderID As Integer, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryAPI.MusterUser
            Return CType(Me.Channel, XPressEntry.IXPressEntryMusterAPI).MusterUser(iMusterSiteID, iStartZoneID, iMusterZoneID, dtTime, iUserID, sUsername, iBadgeID, sBadgeNo, iReaderID, sErr)
        End Function

        ''' <summary>
        ''' This is the batch form of MusterUser: the whole list goes in one message, and one
        ''' Boolean and one sErr cover the entire batch.
        ''' </summary>
        Public Function MusterUsers(lMusterActivities As List(Of MusterActivityData), ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryAPI.MusterUsers
            Return CType(Me.Channel, XPressEntry.IXPressEntryMusterAPI).MusterUsers(lMusterActivities, sErr)
        End Function

        ''' <summary>
        ''' Like CancelMuster and FinishMuster, this acts on one muster site by id and reports
        ''' through the Boolean result and sErr.
        ''' </summary>
        Public Function ResetMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryAPI.ResetMuster
            Return CType(Me.Channel, XPressEntry.IXPressEntryMusterAPI).ResetMuster(iMusterSiteID, sErr)
        End Function
#End Region

    End Class
#End Region

End Class
