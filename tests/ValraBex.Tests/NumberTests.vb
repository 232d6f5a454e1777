Imports System.Globalization
Imports System.Threading
Imports DR = ValraBex.DataRoutines
Imports M = ValraBex.Mathematic
Imports CM = ValraBex.Mathematic.CurrencyMethoda

Public Class NumberTests

    <Fact>
    Public Sub V13_NumberListsAndArrays()
        Dim nums As Byte() = {5, 12, 33}
        Dim grid As Byte(,) = {{1, 2}, {3, 4}}
        Assert.Equal("5 12 33", DR.ConvertByteArrayToNumbersString(nums))
        Assert.Equal("12, 33", DR.ConvertByteArrayToNumbersString(nums, ", ", "", 1, 2))
        Assert.Equal(" 5  12  33 ", DR.ConvertByteArrayToNumbersString(nums, " ", "", 0, 0, True))
        Assert.Equal("1-300-;", DR.ConvertIntegerArrayToNumbersString({1, 300}, "-", ";"))
        Assert.Equal("1,2,:3,4,:", DR.Convert2DimmByteArrayToNumbersString(grid, ","))
        Assert.Equal(grid, DR.ConvertStringTo2DimByteArray("1,2,:3,4,:", ",", ":"))
        Assert.Equal(New Byte() {1, 2}, DR.ConvertStringToByteArray("1,,2,", ","))
        Assert.Equal(New Byte() {8, 15}, DR.ConvertStringToByteArrayRange("4,8,15,16", ",", 1, 2))
        Assert.Equal("AB", DR.EncodeByteArrayToString(New Byte() {65, 66, 67}, 0, 2))
        Assert.True(DR.ComparyByteArrays(New Byte() {3, 1, 2}, New Byte() {1, 2, 3}, True))
        Assert.False(DR.ComparyByteArrays(New Byte() {3, 1, 2}, New Byte() {1, 2, 3}, False))
        Assert.True(DR.FindDuplicateValueInArray(nums, 12))
        Assert.True(DR.FindDuplicateValueInArray(New ArrayList From {7, 9}, 9))
        Assert.True(DR.ArrayContains(nums, 33))
        Assert.Equal((True, False), (DR.ArrayContains2Dimm(grid, 1, 4), DR.ArrayContains2Dimm(grid, 0, 4)))
        Assert.True(DR.FindZeroValueInArray(nums, 5, 33).Succes)
        Assert.False(DR.FindIfValuesFitInArray(nums, 6))
        Dim counts As SortedList = DR.AnalizeNumbersCountInArray(New Byte() {7, 3, 7})
        Assert.Equal((2, 1, 2), (counts.Count, CInt(counts(CByte(3))), CInt(counts(CByte(7)))))
    End Sub

    <Fact>
    Public Sub FindZeroValueInArray_FirstFailingNumberDecides_ZeroBeforeRange()
        Dim tooHigh = DR.FindZeroValueInArray(New Byte() {5, 0}, 1, 4)
        Assert.Equal(("Drawings number is out of range ", "received: 5should be lower or equal to:  4", False), (tooHigh.ReturnString, tooHigh.ReturnString2, tooHigh.Succes))
        Assert.Equal("Zero found in received numbers ", DR.FindZeroValueInArray(New Byte() {0, 9}, 1, 4).ReturnString)
        Assert.Equal("received: 1should be higher or equal to:  2", DR.FindZeroValueInArray(New Byte() {1}, 2).ReturnString2)
    End Sub

    <Fact>
    Public Sub ConvertStringToByteArray_UnreadableNumberLeavesZeroInItsSlot()
        Assert.Equal(New Byte() {1, 0, 0, 3}, DR.ConvertStringToByteArray("1;x;300;3", ";"))
    End Sub

    <Fact>
    Public Sub V15_SizesAndArithmetic()
        Dim was As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            Assert.Equal("1.50 KB", M.CurrencyToString(False, 1536, CM.Auto, True))
            Assert.Equal("1.50", M.CurrencyToString(False, 1536, CM.KB))
        Finally
            Thread.CurrentThread.CurrentCulture = was
        End Try
        Assert.Equal(1536.0, M.ConvertBytes(1.5, CM.GB, CM.MB))
        Assert.Equal(12, M.PercentOf(25, 200))
        Assert.Equal(12.5D, M.PercentOfCurr(25D, 200D))
        Assert.Equal(12.5, M.PercentOfDbl(25.0, 200.0))
        Assert.Equal(50, M.OfPercent(25, 200))
        Assert.Equal(50D, M.OfPercentCurr(25D, 200D))
        Assert.Equal(50.0, M.OfPercentDbl(25.0, 200.0))
        Assert.Equal((10L, 1L, 5L), (M.InRange(1, 15, 10), M.InRange(1, -3, 10), M.InRange(1, 5, 10)))
        Assert.Equal((True, False), (M.BetweenNumbers(1, 10, 10), M.BetweenNumbers(1, 11, 10)))
        Dim found = M.InRangePosition(23, 1, 50, 10)
        Assert.Equal((21, 31, 3), (found.StartNumber, found.EndNumber, found.InBigRangePeriodPosition))
        Dim third = M.FromRangePosition(3, 1, 50, 10)
        Assert.Equal((21, 30, 3), (third.StartNumber, third.EndNumber, third.InBigRangePeriodPosition))
        Assert.Equal(New Size(800, 600), M.ScaleBoundsSize(1600, 1200, 800, 800))
        Assert.Equal(New Size(320, 240), M.ScaleBoundsSize(640, 480, 50S))
        Using f As New Font(FontFamily.GenericSansSerif, 10)
            Assert.Equal(500, M.TextSize("abc", 500, f).Width)
            Assert.InRange(M.TextSize("abc", 0, f).Width, 1, 499)
        End Using
        Assert.Equal((626.0, 90.0, 7.0), (M.DecyTime("00:10:26"), M.DecyTime("1:30"), M.DecyTime("7")))
        Dim draws = Enumerable.Range(0, 200).Select(Function(i) M.RandomNumber(3, 5)).Distinct().OrderBy(Function(v) v)
        Assert.Equal({3, 4, 5}, draws)
        Assert.InRange(Enumerable.Range(0, 20).Count(Function(i) M.RandomNumber(0, 1, 0) = 0), 0, 2)
    End Sub

    <Fact>
    Public Sub CurrencyToString_AutoPicksTheBandFromEachPowerOf1024()
        Dim was As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            Assert.Equal({"1,023 Bytes", "1 KB", "1 MB", "1 GB", "1 TB", "2 KB"},
                         {M.CurrencyToString(False, 1023, CM.Auto, True), M.CurrencyToString(False, 1024, CM.Auto, True),
                          M.CurrencyToString(False, 1048576, CM.Auto, True), M.CurrencyToString(False, 1073741824, CM.Auto, True),
                          M.CurrencyToString(False, 1099511627776D, CM.Auto, True), M.CurrencyToString(True, 1536, CM.Auto, True)})
        Finally
            Thread.CurrentThread.CurrentCulture = was
        End Try
    End Sub

    <Fact>
    Public Sub ErrorPaths_GiveZero()
        Assert.Equal(0.0, M.ConvertBytes(5, CM.Auto, CM.KB))
        Assert.Equal(0, M.PercentOf(5, 0))
        Assert.Equal(0D, M.PercentOfCurr(5D, 0D))
        Assert.Equal(0.0, M.DecyTime("1:2:3:4"))
    End Sub

    <Fact>
    Public Sub RangePositions_BoundaryBelongsToTheEarlierWindow_PositionOutsideGivesZeros()
        Dim edge = M.InRangePosition(11, 1, 50, 10)
        Assert.Equal((1, 11, 1), (edge.StartNumber, edge.EndNumber, edge.InBigRangePeriodPosition))
        Dim outside = M.FromRangePosition(6, 1, 50, 10)
        Assert.Equal((0, 0, 0), (outside.StartNumber, outside.EndNumber, outside.InBigRangePeriodPosition))
    End Sub

End Class
