Imports DR = ValraBex.DataRoutines

Public Class TextTests

    <Fact>
    Public Sub V12_TextHelpers()
        Assert.Equal("12", DR.StrBetweenPositions("a=12;", 3, 5))
        Assert.Equal("42", DR.BetweenChars("id=[42]", "[", "]"))
        Assert.Equal("<b>", DR.BetweenCharsIncluded("x <b> y", "<", ">"))
        Assert.Equal("Bob", DR.BetweenCharsAsFound("Name: Bob;", "Name:", ";"))
        Assert.Equal("abc", DR.BetweenQuotesChars("x name=""abc"" y=""d""", "name="))
        Assert.Equal("The Song", DR.CleanString("The  Song (Remix) [HD]", "(Remix)^[HD]"))
        Assert.Equal("1 2", DR.SqueezeWhiteSpaces("  1" & vbTab & vbTab & "2 "))
        Assert.Equal(3, New DR().WordsCount("a b  c"))
        Assert.Equal(1S, DR.VersionDataCompare("1.10", "1.9"))
        Assert.True(DR.IsDateValid("2020-02-29"))
        Assert.False(DR.IsDateValid("2021-02-29"))
    End Sub

    <Fact>
    Public Sub Markers_IgnoreCase_SameMarkerOpensAndCloses_EndSoughtAfterStart_MissingGivesEmpty()
        Assert.Equal("x", DR.BetweenChars("<B>x</b>", "<b>", "</B>"))
        Assert.Equal("a", DR.BetweenChars("|a|", "|", "|"))
        Assert.Equal("<b>", DR.BetweenCharsIncluded(">a <b>", "<", ">"))
        Assert.Equal("", DR.BetweenCharsIncluded("a <b", "<", ">"))
        Assert.Equal("", DR.BetweenQuotesChars("x=""1""", "y="))
        Assert.Equal("before", DR.BetweenQuotesChars("before""after""", ""))
    End Sub

    <Fact>
    Public Sub IsDateValidRefusesEmpty()
        Assert.False(DR.IsDateValid(""))
    End Sub

    <Fact>
    Public Sub V14_NaturalSortAscendingAndDescending()
        Dim names As String() = {"file10.txt", "File2.txt", "file1.txt", "_notes", "2020 report"}
        Array.Sort(names, New DR.ArrayStringSorter With {.OrderOfSort = SortOrder.Ascending})
        Assert.Equal({"_notes", "2020 report", "file1.txt", "File2.txt", "file10.txt"}, names)
        Array.Sort(names, New DR.ArrayStringSorter)
        Assert.Equal({"file10.txt", "File2.txt", "file1.txt", "2020 report", "_notes"}, names)
    End Sub

    <Fact>
    Public Sub CompareStrings_ZeroesFirstPutsPaddedNumbersFirst_EqualValuesLongerFirst()
        Dim sorter As New DR.ArrayStringSorter
        Assert.Equal(1, sorter.CompareStrings("a02", "a1", False))
        Assert.Equal(-1, sorter.CompareStrings("a02", "a1", True))
        Assert.Equal(-1, sorter.CompareStrings("a01", "a1", False))
        Assert.Equal(0, sorter.CompareStrings("A1b", "a1B", False))
    End Sub

End Class
