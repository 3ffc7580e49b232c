' Defines a WCF duplex client proxy, nested in the service interface class, whose every member
' forwards its call unchanged to the typed channel that DuplexClientBase exposes. The request goes
' to the remote XPressEntry service, and the reply comes back as the return value plus any ByRef
' outputs such as counts, IDs or error text. The proxy keeps no state of its own beyond the base
' class's channel, so validation, filtering and paging happen on the service side. Once that
' channel has faulted or closed, every forwarded call throws instead of returning.
Imports System.ServiceModel
Imports XPressEntry
Imports Ralvaria.Models

Partial Public Class cXPressEntryAPIServiceInterface
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryEventsCallbacks, IRalvariaRFIDCallbacks, IDisposable

#Region "Client"
    Partial Private Class XPressEntryAPIClient
        Inherits DuplexClientBase(Of IXPressEntryAPI)
        Implements IXPressEntryAPI

        ''' <summary>
        ''' These ten events exist because IXPressEntryAPI declares them and an Implements clause
        ''' needs a matching member for each. None of the forwarding methods below raise them, so a
        ''' handler attached here runs only if some other code raises the event.
        ''' </summary>
        Public Event OnSyncStatusChange As IXPressEntryAPI.OnSyncStatusChangeEventHandler Implements IXPressEntryAPI.OnSyncStatusChange
        Public Event OnAlarmEvents As IXPressEntryAPI.OnAlarmEventsEventHandler Implements IXPressEntryAPI.OnAlarmEvents
        Public Event OnDataManagerLoggedEvent As IXPressEntryAPI.OnDataManagerLoggedEventEventHandler Implements IXPressEntryAPI.OnDataManagerLoggedEvent
        Public Event OnLetsEncryptLoggedEvent As IXPressEntryAPI.OnLetsEncryptLoggedEventEventHandler Implements IXPressEntryAPI.OnLetsEncryptLoggedEvent
        Public Event OnZoneOccupanciesChanged As IXPressEntryAPI.OnZoneOccupanciesChangedEventHandler Implements IXPressEntryAPI.OnZoneOccupanciesChanged
        Public Event OnUserZoneChanged As IXPressEntryAPI.OnUserZoneChangedEventHandler Implements IXPressEntryAPI.OnUserZoneChanged
        Public Event OnDataUpdatedFromDataManagerOrImport As IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImportEventHandler Implements IXPressEntryAPI.OnDataUpdatedFromDataManagerOrImport
        Public Event OnMessageToClients As IXPressEntryAPI.OnMessageToClientsEventHandler Implements IXPressEntryAPI.OnMessageToClients
        Public Event OnReaderStatusChanged As IXPressEntryAPI.OnReaderStatusChangedEventHandler Implements IXPressEntryAPI.OnReaderStatusChanged
        Public Event OnReaderSetupOccurred As IXPressEntryAPI.OnReaderSetupOccurredEventHandler Implements IXPressEntryAPI.OnReaderSetupOccurred

        ''' <summary>
        ''' The Implements clause names IXPressEntryMusterAPI while the class implements
        ''' IXPressEntryAPI. The compiler accepts this only because IXPressEntryAPI inherits that
        ''' interface, and the same holds for the IXPressEntryEvents and IXPressEntryQuestionnaire
        ''' members below.
        ''' </summary>
        Public Function GetMusterCounts(ByVal iMusterSiteID As Integer, ByRef iScannedCount As Integer, ByRef iMissingCount As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.GetMusterCounts
            ' The ByRef variables are handed straight to the channel, so the values the service
            ' sends back for iScannedCount, iMissingCount and sErr land in the caller's own
            ' variables, and the Boolean is returned untouched.
            Return Me.Channel.GetMusterCounts(iMusterSiteID, iScannedCount, iMissingCount, sErr)
        End Function

        ''' <summary>
        ''' Reader IDs and the control code are sent without any check here, so an empty list or an
        ''' unrecognised code reaches the service as given and only the service decides the result.
        ''' </summary>
        Public Function SendHandheldControlMessage(ByVal lstReaderIDs As List(Of Integer), ByVal iControlMessage As Integer, ByVal iUserID As Integer, ByVal sMsg As String) As Boolean Implements IXPressEntryAPI.SendHandheldControlMessage
            Return Me.Channel.SendHandheldControlMessage(lstReaderIDs, iControlMessage, iUserID, sMsg)
        End Function

        Public Function DeleteEvent(ByVal iEventID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryEvents.DeleteEvent
            Return Me.Channel.DeleteEvent(iEventID, sErr)
        End Function

        ''' <summary>
        ''' The search text and both flags are not interpreted on the client, so the service does
        ''' all filtering and the returned list is whatever it selects.
        ''' </summary>
        Public Function ListEvents(ByVal sSearchVal As String, ByVal bIncludeArchived As Boolean, ByVal bOnlyUpcomingEvents As Boolean, ByRef sErr As String) As List(Of EventData) Implements IXPressEntryEvents.ListEvents
            Return Me.Channel.ListEvents(sSearchVal, bIncludeArchived, bOnlyUpcomingEvents, sErr)
        End Function

        Public Function LoadEvent(ByVal iEventID As Integer, ByRef sErr As String) As EventData Implements IXPressEntryEvents.LoadEvent
            Return Me.Channel.LoadEvent(iEventID, sErr)
        End Function

        ''' <summary>
        ''' Ev is ByRef and crosses a WCF channel, so after the call the caller's variable holds the
        ''' instance deserialized from the reply. Other references to the object that was passed in
        ''' do not see changes the service made while saving.
        ''' </summary>
        Public Function SaveEvent(ByRef Ev As EventData, ByRef sErr As String) As Boolean Implements IXPressEntryEvents.SaveEvent
            Return Me.Channel.SaveEvent(Ev, sErr)
        End Function

        Public Function GetCompanies(ByRef sErr As String) As List(Of CompanyData) Implements IXPressEntryEvents.GetCompanies
            Return Me.Channel.GetCompanies(sErr)
        End Function

        Public Function GetGroups(ByRef sErr As String) As List(Of GroupData) Implements IXPressEntryEvents.GetGroups
            Return Me.Channel.GetGroups(sErr)
        End Function

        Public Function GetUsersForGroups(ByVal lstGroupIDs As List(Of Integer), ByRef serr As String) As List(Of UserData) Implements IXPressEntryEvents.GetUsersForGroups
            Return Me.Channel.GetUsersForGroups(lstGroupIDs, serr)
        End Function

        Public Function GetZones(ByRef sErr As String) As List(Of ZoneData) Implements IXPressEntryEvents.GetZones
            Return Me.Channel.GetZones(sErr)
        End Function

        ''' <summary>
        ''' A DataTable returned over the channel is a deserialized copy, so editing its rows
        ''' changes nothing on the service until another call sends the change back.
        ''' </summary>
        Public Function ListEventActivities(ByVal iEventID As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryEvents.ListEventActivities
            Return Me.Channel.ListEventActivities(iEventID, sErr)
        End Function

        Public Function GetGroupUsers(ByRef sErr As String) As List(Of GroupUserData) Implements IXPressEntryEvents.GetGroupUsers
            Return Me.Channel.GetGroupUsers(sErr)
        End Function

        ''' <summary>
        ''' Deletion of the listed activity IDs is carried out entirely by the service, and any
        ''' failure detail comes back through sErr.
        ''' </summary>
        Public Function DeleteEventActivities(ByVal lstActivityIDs As List(Of Integer), ByRef sErr As String) As Boolean Implements IXPressEntryEvents.DeleteEventActivities
            Return Me.Channel.DeleteEventActivities(lstActivityIDs, sErr)
        End Function

        Public Function ListSpecificEventActivities(ByVal lst As List(Of Integer), ByRef sErr As String) As DataTable Implements IXPressEntryEvents.ListSpecificEventActivities
            Return Me.Channel.ListSpecificEventActivities(lst, sErr)
        End Function

        ''' <summary>
        ''' No result comes back from this call, so the caller learns of a problem only through an
        ''' exception raised by the channel.
        ''' </summary>
        Public Sub DownloadSMSDataNow() Implements IXPressEntryAPI.DownloadSMSDataNow
            Me.Channel.DownloadSMSDataNow()
        End Sub

        Public Sub AddToActivityQueue(ByVal lsEvents As List(Of String), ByVal sClient As String) Implements IXPressEntryAPI.AddToActivityQueue
            Me.Channel.AddToActivityQueue(lsEvents, sClient)
        End Sub

        ''' <summary>
        ''' When the caller omits the arguments, the -1 defaults are forwarded as-is, and how -1 is
        ''' treated is decided by the service.
        ''' </summary>
        Public Sub RunActivityAndLogPurge(Optional ByVal iAge As Integer = -1, Optional ByVal iSize As Integer = -1) Implements IXPressEntryAPI.RunActivityAndLogPurge
            Me.Channel.RunActivityAndLogPurge(iAge, iSize)
        End Sub

        Public Function GetReadersForTreeview(ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryAPI.GetReadersForTreeview
            Return Me.Channel.GetReadersForTreeview(sErr)
        End Function

        ''' <summary>
        ''' No error output is available here, so a failed lookup reaches the caller only as an
        ''' exception from the channel or as whatever integer the service chooses to return.
        ''' </summary>
        Public Function GetZoneOccupantCount(ByVal iZoneID As Integer) As Integer Implements IXPressEntryAPI.GetZoneOccupantCount
            Return Me.Channel.GetZoneOccupantCount(iZoneID)
        End Function

        ''' <summary>
        ''' lstZoneIDs, sFilter and iLimit are forwarded unchanged, so any limit or filter semantics
        ''' belong to the service.
        ''' </summary>
        Public Function GetZoneOccupants(ByVal lstZoneIDs As List(Of Integer), ByVal sFilter As String, ByVal iLimit As Integer, ByRef sErr As String) As List(Of UserData) Implements IXPressEntryAPI.GetZoneOccupants
            Return Me.Channel.GetZoneOccupants(lstZoneIDs, sFilter, iLimit, sErr)
        End Function

        ''' <summary>
        ''' Takes the same arguments as GetZoneOccupants but returns UserLastZoneData. Callers
        ''' switching between the two keep the same filtering and get a different result shape.
        ''' </summary>
        Public Function GetZoneOccupantsAsUserLastZoneData(ByVal lstZoneIDs As List(Of Integer), ByVal sFilter As String, ByVal iLimit As Integer, ByRef sErr As String) As List(Of UserLastZoneData) Implements IXPressEntryAPI.GetZoneOccupantsAsUserLastZoneData
            Return Me.Channel.GetZoneOccupantsAsUserLastZoneData(lstZoneIDs, sFilter, iLimit, sErr)
        End Function

        Public Function GetZoneLastChanged() As String Implements IXPressEntryAPI.GetZoneLastChanged
            Return Me.Channel.GetZoneLastChanged()
        End Function

        ''' <summary>
        ''' The limit and offset pass through unchanged, so paging depends entirely on how the
        ''' service applies them together with the filter type, IDs, text and cutoff time.
        ''' </summary>
        Public Function GetBadgeActivity(ByVal filterType As modXPEModelDataTypes.ApplicationDataTypes, ByVal lstFilterIDS As List(Of Integer), ByVal sFilterText As String, ByVal dMoreRecentThan As DateTime, ByVal iLimit As Integer, ByVal iOffset As Integer, ByRef sErr As String) As List(Of ActivityData) Implements IXPressEntryAPI.GetBadgeActivity
            Return Me.Channel.GetBadgeActivity(filterType, lstFilterIDS, sFilterText, dMoreRecentThan, iLimit, iOffset, sErr)
        End Function

        ''' <summary>
        ''' The parameter list matches GetBadgeActivity exactly, and only the result shape differs.
        ''' A change to one signature needs the same change in the other to keep callers
        ''' interchangeable.
        ''' </summary>
        Public Function GetBadgeActivityDataTable(ByVal filterType As modXPEModelDataTypes.ApplicationDataTypes, ByVal lstFilterIDS As List(Of Integer), ByVal sFilterText As String, ByVal dMoreRecentThan As DateTime, ByVal iLimit As Integer, ByVal iOffset As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetBadgeActivityDataTable
            Return Me.Channel.GetBadgeActivityDataTable(filterType, lstFilterIDS, sFilterText, dMoreRecentThan, iLimit, iOffset, sErr)
        End Function

        Public Function GetTempBadges(ByRef sErr As String) As DataTable Implements IXPressEntryAPI.GetTempBadges
            Return Me.Channel.GetTempBadges(sErr)
        End Function

        ''' <summary>
        ''' The user and badge IDs are not checked here, so an unknown ID produces whatever answer
        ''' and sErr text the service sends back.
        ''' </summary>
        Public Function SetTempBadgeToUser(ByVal iUserID As Integer, ByVal iBadgeID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.SetTempBadgeToUser
            Return Me.Channel.SetTempBadgeToUser(iUserID, iBadgeID, sErr)
        End Function

        Public Function GetNextBadge() As String Implements IXPressEntryAPI.GetNextBadge
            Return Me.Channel.GetNextBadge()
        End Function

        ''' <summary>
        ''' The VisitorData argument is ByRef, so the caller's variable receives the visitor object
        ''' that comes back in the reply.
        ''' </summary>
        Public Function AddVisitorToUser(ByVal iUserID As Integer, ByVal sFirstName As String, ByVal sLastName As String, ByVal iBadgeID As Integer, ByRef v As VisitorData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.AddVisitorToUser
            Return Me.Channel.AddVisitorToUser(iUserID, sFirstName, sLastName, iBadgeID, v, sErr)
        End Function

        Public Function DeleteVisitor(ByVal iVisitorID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteVisitor
            Return Me.Channel.DeleteVisitor(iVisitorID, sErr)
        End Function

        Public Function GetMusterActivities(ByVal iMusterSiteID As Integer, ByVal dtDate As DateTime, ByVal iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData) Implements IXPressEntryMusterAPI.GetMusterActivities
            Return Me.Channel.GetMusterActivities(iMusterSiteID, dtDate, iLimit, sErr)
        End Function

        Public Function GetMusters(ByRef sErr As String) As List(Of MusterData) Implements IXPressEntryMusterAPI.GetMusters
            Return Me.Channel.GetMusters(sErr)
        End Function

        ''' <summary>
        ''' If the caller omits sQRDecoded, Visual Basic supplies a temporary variable initialised
        ''' to an empty string, and any decoded text the service writes into it is discarded.
        ''' </summary>
        Public Function BuildReaderSetupData(ByVal iReaderID As Integer, Optional ByRef sQRDecoded As String = "") As String Implements IXPressEntryAPI.BuildReaderSetupData
            Return Me.Channel.BuildReaderSetupData(iReaderID, sQRDecoded)
        End Function

        ''' <summary>
        ''' iReaderID is ByRef, so the ID the service assigns to the new reader is written into the
        ''' caller's variable along with sErr.
        ''' </summary>
        Public Function CreateReader(ByVal rdr As ReaderData, ByVal bCreateDoor As Boolean, ByRef iReaderID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.CreateReader
            Return Me.Channel.CreateReader(rdr, bCreateDoor, iReaderID, sErr)
        End Function

        Public Function FindOrCreateDoor(ByVal sName As String, ByVal sErr As String) As DoorData Implements IXPressEntryAPI.FindOrCreateDoor
            Return Me.Channel.FindOrCreateDoor(sName, sErr)
        End Function

        ''' <summary>
        ''' The exit reason and reader ID travel with the user ID unchanged, and success is reported
        ''' only by the returned Boolean plus sErr.
        ''' </summary>
        Public Function ExitUser(ByVal iUserID As Integer, ByVal iReaderID As Integer, ByVal sReason As String, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.ExitUser
            Return Me.Channel.ExitUser(iUserID, iReaderID, sReason, sErr)
        End Function

        ''' <summary>
        ''' dtTo comes before dtFrom and sErr sits in the middle. Because both dates are DateTime
        ''' and are passed by position, reordering this signature without reordering the forwarded
        ''' call would swap the date range silently.
        ''' </summary>
        Public Function GetQuestionnaireHistory(ByVal lstActFormID As List(Of Integer), ByRef sErr As String, ByVal dtTo As DateTime, ByVal dtFrom As DateTime, Optional ByVal iUserID As Integer = -1, Optional ByVal iCompanyID As Integer = -1, Optional ByVal iReaderID As Integer = -1, Optional ByVal bAccessGrantedOnly As Boolean = False, Optional ByVal bShowDeleted As Boolean = False) As DataTable Implements IXPressEntryQuestionnaire.GetQuestionnaireHistory
            Return Me.Channel.GetQuestionnaireHistory(lstActFormID, sErr, dtTo, dtFrom, iUserID, iCompanyID, iReaderID, bAccessGrantedOnly, bShowDeleted)
        End Function

        ''' <summary>
        ''' Whether deleted forms are included is decided by the service from this flag, and the
        ''' client only relays the resulting table.
        ''' </summary>
        Public Function GetActivityFormFields(ByVal bRetrieveDeletedAtForms As Boolean, ByRef sErr As String) As DataTable Implements IXPressEntryQuestionnaire.GetActivityFormFields
            Return Me.Channel.GetActivityFormFields(bRetrieveDeletedAtForms, sErr)
        End Function
    End Class
#End Region

End Class
