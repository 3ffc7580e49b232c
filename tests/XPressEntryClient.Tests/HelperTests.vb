''' <summary>The client's helper functions, as its pages call them.</summary>
Public Class HelperTests
    ''' <summary>
    ''' Each search word becomes a group of LIKE tests over every field joined by OR, and the groups
    ''' are joined by AND; a field's spaces are trimmed and a quote inside a word is doubled.
    ''' </summary>
    <Fact>
    Public Sub CreateSqlWhereLikeJoinsWordsWithAndAndFieldsWithOr()
        Assert.Equal("([name] LIKE '%jo%' OR t.badge LIKE '%jo%') AND ([name] LIKE '%o''k%' OR t.badge LIKE '%o''k%')",
                     CreateSqlWhereLike(New List(Of String) From {"name", " t.badge"}, "jo o'k"))
        ' An empty search gives an empty string, not an empty group.
        Assert.Equal("", CreateSqlWhereLike(New List(Of String) From {"name"}, ""))
    End Sub

    <Fact>
    Public Sub FilterIndexGivesNameAndCutoffAndUnknownOnesFallBackToADay()
        Assert.Equal("4 Hours", GetNameFromCboFilterIndex(RECENT_FILTER_TIME.FOURHOURS))
        Assert.InRange(ConvertCboFilterIndexToDate(RECENT_FILTER_TIME.FOURHOURS), Now.AddHours(-4).AddSeconds(-5), Now.AddHours(-4))
        ' An index outside the enum falls back to the one-day filter for both its name and its
        ' cutoff.
        Assert.Equal("Day", GetNameFromCboFilterIndex(99))
        Assert.InRange(ConvertCboFilterIndexToDate(99), Now.AddDays(-1).AddSeconds(-5), Now.AddDays(-1))
    End Sub

    <Fact>
    Public Sub ParseURLPrefersAmpersandSectionsAndIgnoresCase()
        Assert.Equal("5", ParseURL("http://h/p?id=5&x=1", "id"))
        ' Keys match without regard to case, and the value from the ampersand section wins.
        Assert.Equal("2", ParseURL("http://h/p?ID=1&id=2", "Id"))
        ' The key must match whole, so idx is no match, and no match gives an empty string.
        Assert.Equal("", ParseURL("http://h/p?idx=1", "id"))
    End Sub
End Class
