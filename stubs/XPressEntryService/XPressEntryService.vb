' Stands in for the XPressEntry service (not rebuilt): IXPressEntryAPI with IRalvariaRFIDReaders on net.tcp, its data
' objects kept in SQLite (cDataStore), the subscribed clients' callback channels, the LDAP and OAuth operations handed
' to 010. The members that no part calls with a job of its own are in XPressEntryService.Plain.vb.
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports Ralvaria.Authentication
Imports XPressEntry

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, ConcurrencyMode:=ConcurrencyMode.Multiple, IncludeExceptionDetailInFaults:=True)>
Partial Public Class XPressEntryService
    Implements IXPressEntryAPI

    Public Shared m_store As cDataStore
    Private Shared ReadOnly m_clients As New Dictionary(Of String, IXPressEntryAPICallbacks)
    Private Shared ReadOnly m_sending As New Object
    Private Shared m_settings As New cSettingsVariables

#Region "Subscriptions and callbacks"
    Public Sub SubscribeClient(sName As String) Implements IXPressEntryCommonAPI.SubscribeClient
        SyncLock m_clients
            ' Clients are keyed by session id, so subscribing again from the same session replaces
            ' the earlier channel rather than adding a second one.
            m_clients(OperationContext.Current.SessionId) = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)()
        End SyncLock
        Console.WriteLine($"client subscribed: {sName}")
    End Sub

    Public Sub UnsubscribeClient() Implements IXPressEntryCommonAPI.UnsubscribeClient
        SyncLock m_clients
            m_clients.Remove(OperationContext.Current.SessionId)
        End SyncLock
    End Sub

    Public Sub SilentPing() Implements IXPressEntryCommonAPI.SilentPing
    End Sub

    ''' <summary>Calls every subscribed client but the caller; a client whose channel fails is dropped.</summary>
    Private Shared Sub Notify(callback As Action(Of IXPressEntryAPICallbacks))
        Dim sCaller = OperationContext.Current?.SessionId
        Dim lst As List(Of KeyValuePair(Of String, IXPressEntryAPICallbacks))
        SyncLock m_clients
            lst = m_clients.Where(Function(kv) kv.Key <> sCaller).ToList()
        End SyncLock
        For Each kv In lst
            Task.Run(Sub()
                         Try
                             ' One callback at a time: Mono's net.tcp listener writes every session's messages through one encoder,
                             ' and callbacks written at once take each other's dictionary strings, so the client can't read and drops them.
                             SyncLock m_sending
                                 callback(kv.Value)
                             End SyncLock
                         Catch ex As Exception
                             SyncLock m_clients
                                 m_clients.Remove(kv.Key)
                             End SyncLock
                         End Try
                     End Sub)
        Next
    End Sub

    Public Sub ShowErrorMessage(smsg As String) Implements IXPressEntryAPI.ShowErrorMessage
        Notify(Sub(c) c.OnShowErrorMessage(smsg))
    End Sub

    Public Sub XPEUDFsUpdated(lUDFs As List(Of UDFData)) Implements IXPressEntryAPI.XPEUDFsUpdated
        Notify(Sub(c) c.UDFsUpdated(lUDFs))
    End Sub
#End Region

#Region "Data objects"
    Private Shared Function TypeOrError(t As ApplicationDataTypes, ByRef sErr As String) As Type
        Dim tp = cDataStore.TypeOfData(t)
        If tp Is Nothing Then sErr = $"Unknown data type {t}"
        Return tp
    End Function

    Public Function FindDataObjects(tName As modXPEModelDataTypes.ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, ByRef sErr As String, Optional sFilterValue As String = "") As List(Of BaseData) Implements IXPressEntryAPI.FindDataObjects
        Dim tp = TypeOrError(tName, sErr)
        If tp Is Nothing Then Return Nothing
        Return m_store.Find(tp, sFilters, iLimit, iOffset, sOrder, sFilterValue, sErr)
    End Function

    Public Function GetDataObject(XPEType As modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As BaseData Implements IXPressEntryAPI.GetDataObject
        Dim tp = TypeOrError(XPEType, sErr)
        If tp Is Nothing Then Return Nothing
        Dim o = m_store.GetById(tp, iXPressEntryID)
        If o Is Nothing Then sErr = $"{tp.Name} {iXPressEntryID} not found"
        Return o
    End Function

    Public Function GetDataObjectByExternalID(XPEType As modXPEModelDataTypes.ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As BaseData Implements IXPressEntryAPI.GetDataObjectByExternalID
        Dim tp = TypeOrError(XPEType, sErr)
        If tp Is Nothing Then Return Nothing
        Return m_store.Find(tp, " WHERE external_id = @filter_value", 1, 0, "", sExternalID, sErr)?.FirstOrDefault()
    End Function

    Public Function GetDataObjectCount(tName As modXPEModelDataTypes.ApplicationDataTypes, sField As String, sFilters As String, ByRef sErr As String, Optional sFilterValue As String = "") As Integer Implements IXPressEntryAPI.GetDataObjectCount
        Dim tp = TypeOrError(tName, sErr)
        If tp Is Nothing Then Return -1
        Return m_store.Count(tp, sField, sFilters, sFilterValue, sErr)
    End Function

    Public Function UpdateOrCreateDataObject(ByRef oData As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.UpdateOrCreateDataObject
        If oData Is Nothing Then
            sErr = "No data object"
            Return False
        End If
        If Not m_store.Save(oData, sErr) Then Return False
        Dim lst As New List(Of BaseData) From {oData}
        Notify(Sub(c) c.DataObjectsChangedCallBack(lst))
        Return True
    End Function

    Public Sub DataObjectsUpdated(lst As List(Of BaseData)) Implements IXPressEntryAPI.DataObjectsUpdated
        Notify(Sub(c) c.DataObjectsChangedCallBack(lst))
    End Sub

    Public Function DeleteDataObject(XPEType As modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteDataObject
        Dim o = GetDataObject(XPEType, iXPressEntryID, sErr)
        ' Deleting only marks the row through SetDeleted; RestoreDataObject can clear that mark
        ' again.
        If o Is Nothing OrElse Not m_store.SetDeleted(o.GetType(), o.id, True, sErr) Then Return False
        Dim lst As New List(Of BaseData) From {o}
        Notify(Sub(c) c.DataObjectsDeletedCallBack(lst))
        Return True
    End Function

    Public Function DeleteDataObjectByExternal(XPEType As modXPEModelDataTypes.ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteDataObjectByExternal
        Dim o = GetDataObjectByExternalID(XPEType, sExternalID, sErr)
        If o Is Nothing Then
            If sErr = "" Then sErr = $"{XPEType} {sExternalID} not found"
            Return False
        End If
        Return DeleteDataObject(XPEType, o.id, sErr)
    End Function

    Public Function RestoreDataObject(XPEType As modXPEModelDataTypes.ApplicationDataTypes, bd As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.RestoreDataObject
        Dim tp = TypeOrError(XPEType, sErr)
        If tp Is Nothing OrElse bd Is Nothing OrElse Not m_store.SetDeleted(tp, bd.id, False, sErr) Then Return False
        Dim lst As New List(Of BaseData) From {m_store.GetById(tp, bd.id)}
        Notify(Sub(c) c.DataObjectsChangedCallBack(lst))
        Return True
    End Function

    Public Function GetDataObjectAndDepedencies(XPEType As modXPEModelDataTypes.ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, ByRef dataObj As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.GetDataObjectAndDepedencies
        Dim tp = TypeOrError(XPEType, sErr)
        If tp Is Nothing OrElse dataObj Is Nothing Then Return False
        ' bGetDeletedDependencies is not used, and only the object itself is loaded, with no
        ' dependent objects.
        Dim o = m_store.Find(tp, " WHERE id = @id" & If(bGetDeleted, "", " AND deleted_at IS NULL"), 1, 0, "", "", sErr, Nothing, m_store.IdParams(dataObj.id))?.FirstOrDefault()
        If o Is Nothing Then Return False
        dataObj = o
        Return True
    End Function
#End Region

#Region "Settings"
    Public Shared Sub LoadSettings()
        Dim s = NullToString(m_store.Db.ExecuteScalarQuery("SELECT value FROM settings WHERE name = 'xpe_settings'", "", Nothing, Nothing, ""))
        If s = "" Then Return
        Using r = Xml.XmlReader.Create(New StringReader(s))
            m_settings = CType(New DataContractSerializer(GetType(cSettingsVariables)).ReadObject(r), cSettingsVariables)
        End Using
    End Sub

    Public Function GetSettingsData() As SettingsData Implements IXPressEntryAPI.GetSettingsData
        Return New SettingsData(m_settings)
    End Function

    ''' <summary>Keeps the settings a client saved (in the settings table) and hands them to the other clients.</summary>
    Public Sub XPESettingsUpdated(settings As cSettingsVariables) Implements IXPressEntryAPI.XPESettingsUpdated
        Dim sw As New StringWriter
        Using w = Xml.XmlWriter.Create(sw)
            Call New DataContractSerializer(GetType(cSettingsVariables)).WriteObject(w, settings)
        End Using
        Dim prms As New List(Of DbParameter) From {m_store.Db.NewDbParameter("@v", DbType.String, sw.ToString())}
        m_store.Db.ExecuteNonQuery("INSERT OR REPLACE INTO settings (name, value, description) VALUES ('xpe_settings', @v, 'XPressEntry settings')", prms)
        m_settings = settings
        Notify(Sub(c) c.SettingsSaved(settings))
    End Sub
#End Region

#Region "Badges and users"
    Public Function SaveOrUpdateBadge(bd As BadgeData, Optional ByRef sErr As String = "", Optional bDeleteBadge As Boolean = False, Optional ByRef iBadgeId As Integer = -1) As Boolean Implements IXPressEntryAPI.SaveOrUpdateBadge
        ' On the delete path, iBadgeId is never set, so it keeps the caller's value.
        If bDeleteBadge Then Return DeleteBadge(bd.id, sErr)
        Dim o As BaseData = bd
        If Not UpdateOrCreateDataObject(o, sErr) Then Return False
        iBadgeId = o.id
        Return True
    End Function

    Public Function DeleteBadge(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressEntryAPI.DeleteBadge
        Return DeleteDataObject(ApplicationDataTypes.BadgeData, iID, sErr)
    End Function

    Public Function GetBadges(iLimit As Integer, iOffset As Integer, iID As Integer, Optional ByRef sErr As String = "") As List(Of BadgeData) Implements IXPressEntryAPI.GetBadges
        Return m_store.Find(GetType(BadgeData), " WHERE deleted_at IS NULL" & If(iID > 0, " AND id = @id", ""), iLimit, iOffset, "id", "", sErr, Nothing, m_store.IdParams(iID))?.Cast(Of BadgeData).ToList()
    End Function

    Public Function GetUsers(iLimit As Integer, iOffset As Integer, Optional iID As Integer = -1, Optional ByRef sErr As String = "", Optional sFilter As String = "", Optional ByRef iTotalAvailable As Integer = -1, Optional bLoadUDFs As Boolean = False) As List(Of UserData) Implements IXPressEntryEvents.GetUsers
        Dim sWhere = " WHERE deleted_at IS NULL" & If(iID > 0, " AND id = @id", "")
        ' sFilter and bLoadUDFs are not used, so the count and the page cover every user that is
        ' not deleted.
        iTotalAvailable = m_store.Count(GetType(UserData), "", sWhere, "", sErr, m_store.IdParams(iID))
        Return m_store.Find(GetType(UserData), sWhere, iLimit, iOffset, "last_name, first_name", "", sErr, Nothing, m_store.IdParams(iID))?.Cast(Of UserData).ToList()
    End Function
#End Region

#Region "Readers, doors, handhelds"
    Private Shared Function Readers(sWhere As String, sValue As String, ByRef sErr As String) As List(Of ReaderData)
        Return m_store.Find(GetType(ReaderData), " WHERE deleted_at IS NULL" & sWhere, -1, 0, "id", sValue, sErr)?.Cast(Of ReaderData).ToList()
    End Function

    Public Function GetAllReaders(ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryAPI.GetAllReaders
        Return Readers("", "", sErr)
    End Function

    Public Function GetAllHandhelds(ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryAPI.GetAllHandhelds
        Return Readers(" AND reader_type = 'handheld'", "", sErr)
    End Function

    Public Function GetAllDoors(ByRef sErr As String) As List(Of DoorData) Implements IXPressEntryAPI.GetAllDoors
        Return m_store.Find(GetType(DoorData), " WHERE deleted_at IS NULL", -1, 0, "id", "", sErr)?.Cast(Of DoorData).ToList()
    End Function

    ''' <summary>Saves a reader for the client program, with its computer's name and its guid, and answers its id.</summary>
    Public Function FindOrCreateClientReader(sComputerName As String, sGuid As String, ByRef sReaderName As String) As Integer Implements IXPressEntryAPI.FindOrCreateClientReader
        Dim rdr As BaseData = New ReaderData
        ' Never looks up an existing reader by guid: each call saves a new reader row, even when
        ' one with the same guid is already stored.
        If Not SaveRow(rdr, "readers", "guid = @g, name = @n", "", m_store.Db.NewDbParameter("@g", DbType.String, sGuid), m_store.Db.NewDbParameter("@n", DbType.String, sComputerName)) Then Return -1
        sReaderName = sComputerName
        Return rdr.id
    End Function

    Public Function CreateReader(rdr As ReaderData, bCreateDoor As Boolean, ByRef iReaderID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.CreateReader
        Dim o As BaseData = rdr
        If Not UpdateOrCreateDataObject(o, sErr) Then Return False
        iReaderID = o.id
        Return True
    End Function

    ''' <summary>Saves a door of that name and answers it.</summary>
    Public Function FindOrCreateDoor(sName As String, sErr As String) As DoorData Implements IXPressEntryAPI.FindOrCreateDoor
        Dim d As BaseData = New DoorData
        ' Always saves a new door, even if one with that name exists. Because sErr is passed by
        ' value, a save error never reaches the caller.
        If Not SaveRow(d, "doors", "name = @n", sErr, m_store.Db.NewDbParameter("@n", DbType.String, sName)) Then Return Nothing
        Return CType(m_store.GetById(GetType(DoorData), d.id), DoorData)
    End Function

    ''' <summary>Saves a new object, then sets the columns of sSet (its values in prms) on its row.</summary>
    Private Shared Function SaveRow(o As BaseData, sTable As String, sSet As String, ByRef sErr As String, ParamArray prms() As DbParameter) As Boolean
        If Not m_store.Save(o, sErr) Then Return False
        Dim lst As List(Of DbParameter) = m_store.IdParams(o.id)
        lst.AddRange(prms)
        Return m_store.Db.ExecuteNonQuery($"UPDATE {sTable} SET {sSet} WHERE id = @id", lst, sErr) = 1
    End Function
#End Region

#Region "Activity, zones, muster, events"
    Public Function EnterExitUser(iUserID As Integer, sUserName As String, iBadgeID As Integer, sBadgeNo As String, bAccessGranted As Boolean, iReaderID As Integer, iDoorID As Integer, dtTimestamp As DateTime, bEntryDirection As Boolean, ByRef actRet As BadgeActivityData, sMessage As String, iOccupants As Integer, sDestination As String, sCompany As String, ByRef sErr As String, sFullData As String) As Boolean Implements IXPressEntryAPI.EnterExitUser
        Dim o As BaseData = New BadgeActivityData
        Dim db = m_store.Db
        ' iOccupants, sDestination, sCompany and sFullData are not written to the row.
        If Not SaveRow(o, "badge_activities", "user_id = @u, username = @un, badge_id = @b, badge_no = @bn, access_granted = @g, reader_id = @r, door_id = @d, timestamp = @t, entry = @e, message = @m", sErr,
                       db.NewDbParameter("@u", DbType.Int32, iUserID), db.NewDbParameter("@un", DbType.String, sUserName), db.NewDbParameter("@b", DbType.Int32, iBadgeID),
                       db.NewDbParameter("@bn", DbType.String, sBadgeNo), db.NewDbParameter("@g", DbType.Boolean, bAccessGranted), db.NewDbParameter("@r", DbType.Int32, iReaderID),
                       db.NewDbParameter("@d", DbType.Int32, iDoorID), db.NewDbParameter("@t", DbType.DateTime, dtTimestamp), db.NewDbParameter("@e", DbType.Boolean, bEntryDirection),
                       db.NewDbParameter("@m", DbType.String, sMessage)) Then Return False
        actRet = CType(m_store.GetById(GetType(BadgeActivityData), o.id), BadgeActivityData)
        Dim lst = New List(Of ActivityData) From {CType(m_store.Find(GetType(ActivityData), " WHERE id = @id", 1, 0, "", "", "", "badge_activities", m_store.IdParams(o.id))(0), ActivityData)}
        Notify(Sub(c) c.ActivityCreatedCallback(lst))
        Return True
    End Function

    Public Function GetBadgeActivity(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "") As List(Of ActivityData) Implements IXPressEntryAPI.GetBadgeActivity
        Return m_store.Find(GetType(ActivityData), " WHERE deleted_at IS NULL", iLimit, iOffset, "id DESC", "", sErr, "badge_activities")?.Cast(Of ActivityData).ToList()
    End Function

    Public Function GetZones(ByRef sErr As String) As List(Of ZoneData) Implements IXPressEntryEvents.GetZones
        Return m_store.Find(GetType(ZoneData), " WHERE deleted_at IS NULL", -1, 0, "id", "", sErr)?.Cast(Of ZoneData).ToList()
    End Function

    ''' <summary>Keeps each user's last zone and tells the clients who moved and that occupancies changed.</summary>
    Public Sub UserLastZoneHasChanged(lst As List(Of UserLastZoneData)) Implements IXPressEntryAPI.UserLastZoneHasChanged
        For Each ulz As BaseData In lst
            ' The result of each save is ignored, so the clients are notified even when a save
            ' fails.
            m_store.Save(ulz, "")
        Next
        Notify(Sub(c) c.UserZoneChanged(lst))
        Notify(Sub(c) c.ZoneOccupanciesChanged())
    End Sub

    Public Function GetZoneOccupantCount(iZoneID As Integer) As Integer Implements IXPressEntryAPI.GetZoneOccupantCount
        Return m_store.Count(GetType(UserLastZoneData), "DISTINCT user_id", " WHERE deleted_at IS NULL AND zone_id = @id", "", "", m_store.IdParams(iZoneID))
    End Function

    Public Function MusterUser(iMusterSiteID As Integer, iStartZoneID As Integer, iMusterZoneID As Integer, dtTime As Date, iUserID As Integer, sUsername As String, iBadgeID As Integer, sBadgeNo As String, iReaderID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryMusterAPI.MusterUser
        Dim o As BaseData = New MusterActivityData
        Dim db = m_store.Db
        Return SaveRow(o, "muster_activities", "muster_site_id = @s, start_zone_id = @sz, muster_zone_id = @mz, user_id = @u, badge_id = @b, reader_id = @r, timestamp = @t", sErr,
                       db.NewDbParameter("@s", DbType.Int32, iMusterSiteID), db.NewDbParameter("@sz", DbType.Int32, iStartZoneID), db.NewDbParameter("@mz", DbType.Int32, iMusterZoneID),
                       db.NewDbParameter("@u", DbType.Int32, iUserID), db.NewDbParameter("@b", DbType.Int32, iBadgeID), db.NewDbParameter("@r", DbType.Int32, iReaderID),
                       db.NewDbParameter("@t", DbType.DateTime, dtTime))
    End Function

    Public Function GetMusterActivities(iMusterSiteID As Integer, dtDate As Date, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData) Implements IXPressEntryMusterAPI.GetMusterActivities
        Return m_store.Find(GetType(MusterActivityData), " WHERE deleted_at IS NULL AND muster_site_id = @id AND timestamp >= @filter_value", iLimit, 0, "id", dtDate.ToString("yyyy-MM-dd HH:mm:ss"), sErr, Nothing, m_store.IdParams(iMusterSiteID))?.Cast(Of MusterActivityData).ToList()
    End Function

    Public Function ListEvents(sSearchVal As String, bIncludeArchived As Boolean, bOnlyUpcomingEvents As Boolean, ByRef sErr As String) As List(Of EventData) Implements IXPressEntryEvents.ListEvents
        ' bOnlyUpcomingEvents is not used; without bIncludeArchived, only the deleted_at check
        ' filters the events.
        Return m_store.Find(GetType(EventData), If(bIncludeArchived, "", " WHERE deleted_at IS NULL"), -1, 0, "id", sSearchVal, sErr)?.Cast(Of EventData).ToList()
    End Function

    Public Function SaveEvent(ByRef Ev As EventData, ByRef sErr As String) As Boolean Implements IXPressEntryEvents.SaveEvent
        If Not m_store.Save(Ev, sErr) Then Return False
        Dim iID = Ev.id
        Notify(Sub(c) c.EventModified(iID))
        Return True
    End Function

    Public Function LoadEvent(iEventID As Integer, ByRef sErr As String) As EventData Implements IXPressEntryEvents.LoadEvent
        Return CType(GetDataObject(ApplicationDataTypes.EventData, iEventID, sErr), EventData)
    End Function

    Public Function DeleteEvent(iEventID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryEvents.DeleteEvent
        If Not m_store.SetDeleted(GetType(EventData), iEventID, True, sErr) Then Return False
        Notify(Sub(c) c.EventModified(iEventID))
        Return True
    End Function
#End Region

#Region "Alarms"
    Public Function GetAlarms(sWhere As String, iLimit As Integer, iOffset As Integer) As DataSet Implements IXPressEntryAPI.GetAlarms
        Dim ds As New DataSet("alarms")
        Dim prms As New List(Of DbParameter) From {m_store.Db.NewDbParameter("@limit", DbType.Int32, iLimit), m_store.Db.NewDbParameter("@offset", DbType.Int32, iOffset)}
        Dim dt = m_store.Db.GetDataTableBySQL($"SELECT * FROM alarm_activities {sWhere} ORDER BY id DESC LIMIT @limit OFFSET @offset", prms)
        dt.TableName = "alarms"
        ds.Tables.Add(dt)
        Return ds
    End Function

    Public Function GetAlarmsCount(bAcknowledged As Boolean, sWhere As String, Optional ByRef sErr As String = "") As Integer Implements IXPressEntryAPI.GetAlarmsCount
        ' bAcknowledged is not used; only sWhere decides which alarms are counted.
        Return m_store.Count(GetType(AlarmActivityData), "", sWhere, "", sErr)
    End Function
#End Region

#Region "Logins, LDAP and OAuth (010)"
    ''' <summary>The role of the caller, read from the token that its JwtMessageInspector sent.</summary>
    Public Function GetLoggedInRole() As LoggedInUserRoleData Implements IXPressEntryAPI.GetLoggedInRole
        Dim h = OperationContext.Current.IncomingMessageHeaders
        Dim i = h.FindHeader("Authorization", "http://ralvaria.com/jwt")
        If i < 0 Then Return Nothing
        Dim res = InternalJwtTokenService.ValidateToken(h.GetHeader(Of String)(i).Replace("Bearer ", ""))
        Return If(res.IsValid, res.LoginInfo, Nothing)
    End Function

    Public Function GetLDAPGroups(config As LDAPConfigData, Optional sFilter As String = "") As List(Of LDAPGroup) Implements IXPressEntryAPI.GetLDAPGroups
        Return cLDAPService.GetDirectoryGroups(config, sFilter)
    End Function

    Public Function SyncLDAPServer(config As LDAPConfigData) As Boolean Implements IXPressEntryAPI.SyncLDAPServer
        Return cLDAPService.Sync(Me, config)
    End Function

    Public Function ConnectLDAPServer(config As LDAPConfigData) As Boolean Implements IXPressEntryAPI.ConnectLDAPServer
        Return cLDAPService.Connect(config)
    End Function

    Public Sub ReloadOAuthProviders() Implements IXPressEntryAPI.ReloadOAuthProviders
        cAuthService.ReloadOAuthProviders()
    End Sub

    Public Function GetOAuthProviderGroupsAsync(provider As Ralvaria.Authentication.OAuthConfigData, Optional groupIds As List(Of String) = Nothing, Optional searchFilter As String = Nothing) As Task(Of Ralvaria.Authentication.OAuthGroupsResult) Implements IXPressEntryAPI.GetOAuthProviderGroupsAsync
        Return cAuthService.GetOAuthProviderGroupsAsync(provider, groupIds, searchFilter)
    End Function

    Public Function SyncOAuthProviderAsync(provider As Ralvaria.Authentication.OAuthConfigData) As Task(Of Boolean) Implements IXPressEntryAPI.SyncOAuthProviderAsync
        Return cAuthService.SyncOAuthProvider(provider)
    End Function

    Public Sub RevokeTranslatorClient(clientId As Guid) Implements IXPressEntryAPI.RevokeTranslatorClient
        cAuthService.RevokeClientTokens(clientId)
    End Sub
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
