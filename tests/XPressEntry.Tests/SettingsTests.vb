' Checks change tracking in cSettingsVariables: setting a property records it in AllChanged only
' when the value differs. SerializeHash and DeserializeHash must round-trip that record through
' its text. A DataContractSerializer round trip of SettingsData must yield a copy that tracks its
' own changes. The guard page name helper and the enabled-page helper are checked as well.
Imports System.IO
Imports System.Runtime.Serialization

Public Class SettingsTests

    <Fact>
    Public Sub ChangesAreRecordedOnlyWhenTheValueChanges()
        Dim s As New cSettingsVariables()
        s.UDF1 = "Shirt"
        ' The second assignment repeats the value, yet only one change is held, with the value
        ' "Shirt".
        s.UDF1 = "Shirt"
        Assert.Equal("Shirt", s.AllChanged("UDF1"))
        s.ClearChanges()
        s.UDF1 = "Shirt"
        Assert.Equal(0, s.GetChangedSettings().Count)
    End Sub

    <Fact>
    Public Sub ChangeTableRoundTripsThroughItsText()
        Dim s As New cSettingsVariables(), sErr As String = ""
        s.UDF2 = "Size"
        Assert.True(s.SerializeHash(sErr), sErr)
        s.ClearChanges()
        Assert.True(s.DeserializeHash(sErr), sErr)
        Assert.Equal("Size", s.AllChanged("UDF2"))
        ' With the stored text emptied, DeserializeHash reports failure.
        s._sChangedSettings = ""
        Assert.False(s.DeserializeHash(sErr))
    End Sub

    <Fact>
    Public Sub SettingsTravelOverDataContractAndTrackChangesAfterwards()
        Dim s As New cSettingsVariables()
        s.UDF3 = "Dept"
        Dim ser As New DataContractSerializer(GetType(SettingsData))
        Dim received As SettingsData
        Using ms As New MemoryStream()
            ser.WriteObject(ms, New SettingsData(s))
            ms.Position = 0
            received = CType(ser.ReadObject(ms), SettingsData)
        End Using
        Dim copy As cSettingsVariables = received.GetSettingsVariables()
        Assert.Equal("Dept", copy.UDF3)
        Assert.Equal("Dept", copy.UDFWithType3.Name)
        copy.ClearChanges()
        copy.UDF3 = "Team"
        Assert.Equal("Team", copy.AllChanged("UDF3"))
    End Sub

    <Fact>
    Public Sub GuardPageHelpers()
        Assert.Equal("Add/Edit Info", GetClientFormName(GUARD_PAGES.ADD_EDIT_INFO))
        Assert.Equal("Map View", GetClientFormName(GUARD_PAGES.MAP_VIEW))
        Assert.Equal("Visitor", GetClientFormName(GUARD_PAGES.VISITOR))
        Dim bAll As Boolean
        ' "3;7" gives MUSTER and SETTINGS in that order, with bAll False. An empty setting gives
        ' no pages but sets bAll.
        Dim lst = GetEnabledListFromSettings(bAll, "3;7")
        Assert.False(bAll)
        Assert.Equal({GUARD_PAGES.MUSTER, GUARD_PAGES.SETTINGS}, lst.ToArray())
        Assert.Empty(GetEnabledListFromSettings(bAll, ""))
        Assert.True(bAll)
    End Sub

End Class
