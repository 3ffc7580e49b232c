''' <summary>The data object jobs through 002: create/update, find, get, count, delete and restore, seen by a second client.</summary>
<Collection("service")>
Public Class DataObjectTests
    ''' <summary>
    ''' The running service, shared by every class in the "service" collection and handed in by
    ''' xUnit.
    ''' </summary>
    Private ReadOnly m_svc As ServiceFixture

    Public Sub New(svc As ServiceFixture)
        m_svc = svc
    End Sub

    <Fact>
    Public Sub DataObjectRoundTrip()
        Using api = m_svc.NewClient("editor"), other = m_svc.NewClient("watcher")
            Dim changed As New List(Of BaseData), deleted As New List(Of BaseData)
            AddHandler other.DataObjectsChanged, Sub(l) changed.AddRange(l)
            AddHandler other.DataObjectsDeleted, Sub(l) deleted.AddRange(l)
            ' The watcher connects before any edit so it receives the changed and deleted events
            ' raised below.
            other.GetXPEAPIClient(False)
            Dim sErr As String = ""
            Dim o As BaseData = New UserData With {.first_name = "Bob", .last_name = "Guard"}
            ' Creating fills in o.id. The second call carries that id, so it updates the same row
            ' instead of adding a new one.
            Assert.True(api.UpdateOrCreateDataObject(o, sErr), sErr)
            Dim iID = o.id
            Assert.True(iID > 0)
            CType(o, UserData).last_name = "Gate"
            Assert.True(api.UpdateOrCreateDataObject(o, sErr), sErr)
            Assert.Equal(iID, o.id)

            ' @filter_value is bound to the trailing argument, "Gate".
            Dim found = api.FindDataObjects(ApplicationDataTypes.UserData, " WHERE deleted_at IS NULL AND last_name = @filter_value", 10, 0, "id", sErr, "Gate")
            Assert.Equal("Bob", CType(Assert.Single(found), UserData).first_name)
            Assert.Equal("Gate", CType(api.GetDataObject(ApplicationDataTypes.UserData, iID, sErr), UserData).last_name)
            Assert.Equal(1, api.GetDataObjectCount(ApplicationDataTypes.UserData, "", " WHERE last_name = @filter_value", sErr, "Gate"))
            WaitFor(Function() changed.Any(Function(c) c.id = iID))

            Assert.True(api.DeleteDataObject(ApplicationDataTypes.UserData, iID, sErr), sErr)
            ' Once deleted_at is set, the row no longer matches, and the watcher must then see the
            ' delete event.
            Assert.Empty(api.FindDataObjects(ApplicationDataTypes.UserData, " WHERE deleted_at IS NULL AND last_name = 'Gate'", 10, 0, "", sErr))
            WaitFor(Function() deleted.Any(Function(c) c.id = iID))
            ' Restore needs only the id; afterwards the row matches deleted_at IS NULL again.
            Assert.True(api.RestoreDataObject(ApplicationDataTypes.UserData, New UserData With {.id = iID}, sErr), sErr)
            Assert.Equal(1, api.GetDataObjectCount(ApplicationDataTypes.UserData, "", " WHERE deleted_at IS NULL AND last_name = 'Gate'", sErr))
        End Using
    End Sub
End Class
