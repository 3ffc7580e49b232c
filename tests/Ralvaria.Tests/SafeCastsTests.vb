' Checks that each NullTo helper turns DBNull, Nothing or unparsable text into its fallback and
' passes convertible values through converted.
Imports Ralvaria.Models

Public Class SafeCastsTests

    <Fact>
    Public Sub NullToConversionsFallBackOnDBNullAndBadText()
        ' The default fallback differs by helper: -1 here, "" for strings, False for booleans.
        Assert.Equal(-1, NullToInteger(DBNull.Value))
        Assert.Equal(7, NullToInt("7"))
        Assert.Equal(3, NullToInteger("abc", 3))
        Assert.Equal("", NullToString(DBNull.Value))
        Assert.Equal("12", NullToString(12))
        Assert.True(NullToBool("True"))
        Assert.True(NullToBool("x", True))
        Assert.False(NullToBool(DBNull.Value))
        Assert.Equal(2.5, NullToDouble("2.5"))
        Assert.Equal(0.0, NullToDouble(Nothing))
        Assert.Null(NullToNothingDate(DBNull.Value))
    End Sub

End Class
