' Shared numeric helpers for percentages, proportional size scaling, byte-unit conversion and
' formatting, time-string parsing, clamping, fixed-width range blocks, random integers and text
' measuring. The methods work independently, except that the three-argument ScaleBoundsSize builds
' on OfPercent and CurrencyToString writes its intermediate text to the shared
' Declarations.Tempstring. Each method starts with On Error Resume Next. A runtime error inside a
' Return expression therefore falls through to End Function, which returns the type's default (0,
' Nothing or an empty Size) instead of throwing.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Drawing

 
Public Class Mathematic

    ''' <summary>
    ''' Values follow declaration order: Bytes 0, KB 1, MB 2, GB 3, Auto 4, TB 5. Each unit step is
    ''' a factor of 1024.
    ''' </summary>
    Public Enum CurrencyMethoda
        Bytes
        KB
        MB
        GB
        Auto
        TB
    End Enum

    ''' <summary>
    ''' Returned by InRangePosition and FromRangePosition. All three fields stay 0 when no block
    ''' matches.
    ''' </summary>
    Public Structure RangeStruct
        Dim StartNumber As Integer
        Dim EndNumber As Integer
        Dim InBigRangePeriodPosition As Integer
    End Structure

    ''' <summary>
    ''' The private constructor stops instances from being created; every member is Shared.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Dividing Long by Long with / gives a Double, and CInt rounds halves to even: 1 of 8 gives
    ''' 12.5, which becomes 12, and 1 of 3 gives 33. An ofData of 0 yields Infinity or NaN, CInt
    ''' throws, and the method returns 0.
    ''' </summary>
    Public Shared Function PercentOf(ByVal percentValue As Long, ByVal ofData As Long) As Integer
        On Error Resume Next

        Return CInt((percentValue / ofData) * 100)

    End Function

    ''' <summary>
    ''' Decimal division by zero throws, so a zero ofData returns 0. The ByRef arguments are only
    ''' read, never changed.
    ''' </summary>
    Public Shared Function PercentOfCurr(ByRef percentValue As Decimal, ByRef ofData As Decimal) As Decimal
        On Error Resume Next

        Return ((percentValue / ofData) * 100D)

    End Function

    ''' <summary>
    ''' Double division does not throw, so a zero ofData returns Infinity or NaN as is.
    ''' </summary>
    Public Shared Function PercentOfDbl(ByRef percentValue As Double, ByRef ofData As Double) As Double
        On Error Resume Next

        Return (percentValue / ofData) * 100

    End Function

    ''' <summary>
    ''' The product is divided as a Double, then rounded: 25 percent of 640 gives 16000 / 100 = 160.
    ''' A result outside the Integer range makes CInt fail, and the method returns 0.
    ''' </summary>
    Public Shared Function OfPercent(ByVal DataPercent As Long, ByVal ofDataMax As Long) As Integer
        On Error Resume Next

        Return CInt((ofDataMax * DataPercent) / 100)

    End Function

    ''' <summary>
    ''' Decimal form of OfPercent without rounding: 12.5 percent of 80 gives 10.
    ''' </summary>
    Public Shared Function OfPercentCurr(ByRef DataPercent As Decimal, ByRef ofDataMax As Decimal) As Decimal
        On Error Resume Next

        Return ((ofDataMax * DataPercent) / 100D)

    End Function

    Public Shared Function OfPercentDbl(ByRef DataPercent As Double, ByRef ofDataMax As Double) As Double
        On Error Resume Next

        Return (ofDataMax * DataPercent) / 100

    End Function

    ''' <summary>
    ''' Fits the old size inside a PictureNewWidth by PictureNewHeight box while keeping its aspect
    ''' ratio. The result shrinks or enlarges as needed.
    ''' </summary>
    Public Shared Function ScaleBoundsSize(ByVal OldSizeWidth As Integer, ByVal OldSizeHeight As Integer, ByVal PictureNewWidth As Integer, ByVal PictureNewHeight As Integer) As Size
        On Error Resume Next

        Dim scaleFactor As Double
        Dim BoundsSizeReturn As Size

        ' The larger ratio wins, so both sides fit. For example, 800x600 into 400x400 gives ratios
        ' 2 and 1.5, so 2 is used and the result is 400x300. 200x100 into the same box gives 0.5,
        ' so the result is 400x200. A zero box side gives an Infinity factor and a 0x0 result.
        scaleFactor = Math.Max(OldSizeWidth / PictureNewWidth, OldSizeHeight / PictureNewHeight)

        BoundsSizeReturn.Width = CInt(OldSizeWidth / scaleFactor)
        BoundsSizeReturn.Height = CInt(OldSizeHeight / scaleFactor)

        Return BoundsSizeReturn

    End Function

    Public Shared Function ScaleBoundsSize(ByVal OldSizeWidth As Integer, ByVal OldSizeHeight As Integer, ByVal ScaleFactorPercent As Short) As Size
        On Error Resume Next

        Dim BoundsSizeReturn As Size

        Select Case ScaleFactorPercent

            ' A percentage below 100, including a negative one, goes through OfPercent. For
            ' example, 50 turns 800x600 into 400x300, and -50 gives -400x-300.
            Case Is < 100

                BoundsSizeReturn.Width = OfPercent(ScaleFactorPercent, OldSizeWidth)
                BoundsSizeReturn.Height = OfPercent(ScaleFactorPercent, OldSizeHeight)

            Case Is = 100

                BoundsSizeReturn.Width = OldSizeWidth
                BoundsSizeReturn.Height = OldSizeHeight

            Case Is > 100

                BoundsSizeReturn.Width = OfPercent(ScaleFactorPercent, OldSizeWidth)
                BoundsSizeReturn.Height = OfPercent(ScaleFactorPercent, OldSizeHeight)

        End Select

        Return BoundsSizeReturn

    End Function

    ''' <summary>
    ''' When DrobneOut is False, the value is formatted with two decimals and a trailing ".00" is
    ''' cut. When it is True, the value is rounded to a whole number. AddName appends the unit name.
    ''' </summary>
    Public Shared Function CurrencyToString(ByVal DrobneOut As Boolean, ByVal Numer As Decimal, ByVal Metoda As CurrencyMethoda, Optional ByVal AddName As Boolean = False) As String
        On Error Resume Next

        Dim TempStr As String

        Dim unitValue As Decimal

        Select Case Metoda

            Case CurrencyMethoda.Auto

                ' The limits are 1024, 1024² = 1048576, 1024³ and 1024⁴. Auto picks the largest
                ' unit the value reaches, for example 1536 becomes 1.5 in KB. Zero or negative
                ' values stay in Bytes.
                If Numer < 1024 Then '< 1KB Bytes
                    unitValue = Numer
                    Metoda = CurrencyMethoda.Bytes
                ElseIf Numer >= 1024 And Numer < 1048576 Then '< 1MB   KB
                    unitValue = Numer / 1024
                    Metoda = CurrencyMethoda.KB
                ElseIf Numer >= 1048576 And Numer < 1073741824L Then '24 < 1GB    MB
                    unitValue = Numer / 1024 / 1024
                    Metoda = CurrencyMethoda.MB
                ElseIf Numer >= 1073741824L And Numer < 1099511627776D Then
                    unitValue = Numer / 1024 / 1024 / 1024
                    Metoda = CurrencyMethoda.GB     '   GB
                ElseIf Numer >= 1099511627776D Then
                    unitValue = Numer / 1024 / 1024 / 1024 / 1024
                    Metoda = CurrencyMethoda.TB    '('24 > TB
                End If

            Case CurrencyMethoda.Bytes
                unitValue = Numer

            Case CurrencyMethoda.KB
                unitValue = Numer / 1024

            Case CurrencyMethoda.MB
                unitValue = Numer / 1024 / 1024

            Case CurrencyMethoda.GB
                unitValue = Numer / 1024 / 1024 / 1024

            Case CurrencyMethoda.TB
                unitValue = Numer / 1024 / 1024 / 1024 / 1024

        End Select

        If Not DrobneOut Then ' add digits
            ' FormatNumber follows the current culture and adds group separators.
            ' Declarations.Tempstring is overwritten by every call.
            Declarations.Tempstring = FormatNumber(unitValue, 2)

            ' Only a value ending in ".00" is trimmed. For example, 2048 in KB gives "2.00", which
            ' becomes "2", while 1536 gives "1.50" and keeps its decimals.
            If Right(Declarations.Tempstring, 3) = ".00" Then Declarations.Tempstring = Declarations.Tempstring.Replace(".00", "")

            TempStr = Declarations.Tempstring
        Else
            TempStr = FormatNumber(unitValue, 0)
        End If

        ' Under Auto, Metoda has already been replaced by the chosen unit, so the name shown is
        ' for example "KB", not "Auto".
        If AddName Then TempStr = TempStr & " " & Metoda.ToString

        Return TempStr

    End Function

    ''' <summary>
    ''' Each step between adjacent units multiplies or divides by 1024. For example, 1.5 GB to MB
    ''' gives 1536. Auto in either argument matches no Return, so the result is 0.
    ''' </summary>
    Public Shared Function ConvertBytes(ByVal Value As Double, ByVal FromSize As CurrencyMethoda, ByVal ToSize As CurrencyMethoda) As Double
        On Error Resume Next

        Select Case FromSize

            Case CurrencyMethoda.Bytes

                Select Case ToSize

                    Case CurrencyMethoda.Bytes
                        Return Value

                    Case CurrencyMethoda.KB
                        Return Value / 1024

                    Case CurrencyMethoda.MB
                        Return Value / 1024 / 1024

                    Case CurrencyMethoda.GB
                        Return Value / 1024 / 1024 / 1024

                    Case CurrencyMethoda.TB
                        Return Value / 1024 / 1024 / 1024 / 1024

                End Select

                    'Bytes to Kilobytes(KB): Bytes * 1/1024
                    'Bytes to Megabytes(MB): Bytes * 1/1048576
                    'Bytes to Gigabytes(GB): Bytes * 1/1073741824
                    'Bytes to Terabytes(TB): Bytes * 1/1099511627776
            Case CurrencyMethoda.KB

                Select Case ToSize

                    Case CurrencyMethoda.Bytes
                        Return Value * 1024

                    Case CurrencyMethoda.KB
                        Return Value

                    Case CurrencyMethoda.MB
                        Return Value / 1024

                    Case CurrencyMethoda.GB
                        Return Value / 1024 / 1024

                    Case CurrencyMethoda.TB
                        Return Value / 1024 / 1024 / 1024

                End Select
                    ' Kilobytes to Bytes(B): Kilobytes * 1024
                    ' Kilobytes to Megabytes(MB): Kilobytes * 1/1024
                    ' Kilobytes to Gigabytes(GB): Kilobytes * 1/1048576
                    ' Kilobytes to Terabytes(TB): Kilobytes * 1/1073741824
            Case CurrencyMethoda.MB

                Select Case ToSize

                    Case CurrencyMethoda.Bytes
                        Return Value * 1048576

                    Case CurrencyMethoda.KB
                        Return Value * 1024

                    Case CurrencyMethoda.MB
                        Return Value

                    Case CurrencyMethoda.GB
                        Return Value / 1024

                    Case CurrencyMethoda.TB
                        Return Value / 1024 / 1024

                End Select

            Case CurrencyMethoda.GB

                Select Case ToSize

                    Case CurrencyMethoda.Bytes
                        Return Value * 1073741824

                    Case CurrencyMethoda.KB
                        Return Value * 1048576

                    Case CurrencyMethoda.MB
                        Return Value * 1024

                    Case CurrencyMethoda.GB
                        Return Value

                    Case CurrencyMethoda.TB
                        Return Value / 1024

                End Select
                    '' Megabytes to Bytes(B): Megabytes * 1048576
                    '' Megabytes to Kilobytes(KB): Megabytes * 1024
                    '' Megabytes to Gigabytes(GB): Megabytes * 1/1024
                    '' Megabytes to Terabytes(TB): Megabytes * 1/1048576
            Case CurrencyMethoda.TB

                Select Case ToSize

                    Case CurrencyMethoda.Bytes
                        Return Value * 1099511627776

                    Case CurrencyMethoda.KB
                        Return Value * 1073741824

                    Case CurrencyMethoda.MB
                        Return Value * 1048576

                    Case CurrencyMethoda.GB
                        Return Value * 1024

                    Case CurrencyMethoda.TB
                        Return Value

                End Select

                    '' Gigabytes to Bytes(B): Gigabytes * 1073741824
                    '' Gigabytes to Kilobytes(KB): Gigabytes * 1048576
                    '' Gigabytes to Megabytes(MB): Gigabytes * 1024
                    '' Gigabytes to Terabytes(TB): Gigabytes * 1/1024

            Case Else
            End Select

    End Function

    ''' <summary>
    ''' Converts "h:m:s", "m:s" or plain seconds into a number of seconds. For example, "00:10:26"
    ''' gives 0·3600 + 10·60 + 26 = 626, and "1:30" gives 90.
    ''' </summary>
    Public Shared Function DecyTime(ByRef myTime As String) As Double

        On Error Resume Next

        '00:10:26
        Dim myNumbers() As String = Split(myTime, ":")

        ' Val reads only leading digits and gives 0 for an empty part. A string with four or more
        ' parts matches no case and returns 0.
        Select Case myNumbers.Length
            Case 0
                Return CDbl(-1)
            Case 1
                Return Val(myNumbers(0))
            Case 2
                Return Val(myNumbers(0)) * 60 + Val(myNumbers(1))
            Case 3
                Return Val(myNumbers(0)) * 3600 +
                       Val(myNumbers(1)) * 60 + Val(myNumbers(2))
        End Select

    End Function

    ''' <summary>
    ''' Clamps TestValue into the range, for example InRange(0, 150, 100) gives 100. The low limit
    ''' is checked first, so if LowLimit exceeds HighLimit, values at or below LowLimit return
    ''' LowLimit.
    ''' </summary>
    Public Shared Function InRange(ByVal LowLimit As Long, ByVal TestValue As Long, ByVal HighLimit As Long) As Long
        On Error Resume Next

        If TestValue <= LowLimit Then Return LowLimit '(acts like low limit)
        If TestValue >= HighLimit Then Return HighLimit  '(acts like high limit)
        Return TestValue

    End Function

    ''' <summary>
    ''' Both limits are inclusive: BetweenNumbers(1, 1, 5) is True.
    ''' </summary>
    Public Shared Function BetweenNumbers(ByVal LowLimit As Long, ByVal TestValue As Long, ByVal HighLimit As Long) As Boolean
        On Error Resume Next

        If TestValue >= LowLimit And TestValue <= HighLimit Then Return True '(so low or high limit and values in between will work)
        Return False

    End Function

    ''' <summary>
    ''' Walks blocks Periods wide from RangeSart and reports the first block holding NumberToFind,
    ''' numbered from 1. For example, 10 in 1 to 100 with Periods 10 falls in block 1, giving Start
    ''' 1, End 11, Position 1.
    ''' </summary>
    Public Shared Function InRangePosition(ByVal NumberToFind As Integer, ByVal RangeSart As Integer, ByVal RangeEnd As Integer, ByVal Periods As Integer) As RangeStruct
        On Error Resume Next

        Dim CurrentRangeStart As Integer
        Dim RangeCount As Integer
        Dim ReturnRangeStruct As New RangeStruct

        RangeCount = 1

        For CurrentRangeStart = RangeSart To RangeEnd Step Periods

            ' Both ends of a block are included, so a number on a boundary such as 11 belongs to
            ' the earlier block.
            If NumberToFind >= CurrentRangeStart AndAlso NumberToFind <= CurrentRangeStart + Periods Then

                ReturnRangeStruct.StartNumber = CurrentRangeStart
                ReturnRangeStruct.EndNumber = CurrentRangeStart + Periods
                ReturnRangeStruct.InBigRangePeriodPosition = RangeCount
                Exit For

            End If

            RangeCount += 1

        Next

        Return ReturnRangeStruct

    End Function

    ''' <summary>
    ''' Inverse lookup: block 3 of 1 to 100 with Periods 10 gives Start 21, End 30. Unlike
    ''' InRangePosition, EndNumber here is start + Periods - 1. A position past the last block
    ''' returns all zeros.
    ''' </summary>
    Public Shared Function FromRangePosition(ByVal PeriodPosition As Integer, ByVal RangeSart As Integer, ByVal RangeEnd As Integer, ByVal Periods As Integer) As RangeStruct
        On Error Resume Next

        Dim CurrentRangeStart As Integer
        Dim RangeCount As Integer
        Dim ReturnRangeStruct As New RangeStruct

        RangeCount = 1

        For CurrentRangeStart = RangeSart To RangeEnd Step Periods

            If PeriodPosition = RangeCount Then

                ReturnRangeStruct.StartNumber = CurrentRangeStart
                ReturnRangeStruct.EndNumber = CurrentRangeStart + Periods - 1
                ReturnRangeStruct.InBigRangePeriodPosition = RangeCount
                Exit For

            End If

            RangeCount += 1

        Next

        Return ReturnRangeStruct

    End Function

    ''' <summary>
    ''' Returns an integer from Lower to Upper inclusive. When LastRandom is 0 or more, it redraws
    ''' to avoid repeating that value.
    ''' </summary>
    Public Shared Function RandomNumber(ByVal Lower As Integer, ByVal Upper As Integer, Optional ByVal LastRandom As Integer = -1) As Integer
        On Error Resume Next

        Dim RandomIntIndex As Integer

        Randomize()

        ' The seed comes from the clock, so two calls within the same clock tick get the same seed
        ' and the same sequence.
        Dim TempRandom As New Random(CInt(DateTime.Now.Ticks Mod Integer.MaxValue))
        If LastRandom > -1 Then
            Dim Count As Integer = 0
            Do
                ' Next excludes its upper bound, hence Upper + 1. Upper = Integer.MaxValue
                ' overflows that sum, and Lower above Upper makes Next throw; in both cases the
                ' result stays 0.
                RandomIntIndex = TempRandom.Next(Lower, Upper + 1)
                Count += 1
            Loop Until RandomIntIndex <> LastRandom Or Count > 10
        Else
            RandomIntIndex = TempRandom.Next(Lower, Upper + 1)
        End If

        TempRandom = Nothing
        Return RandomIntIndex

    End Function

    ''' <summary>
    ''' A temporary Label exists only to supply a Graphics object for MeasureString with the given
    ''' font. It is disposed before returning.
    ''' </summary>
    Public Shared Function TextSize(ByVal SomeText As String, ByVal CurrentMaxLenght As Integer, ByVal fonto As Drawing.Font) As Size
        On Error Resume Next

        Dim NewWidth As Integer 'È obliczona szerokoœæ
        Dim tempText As New Windows.Forms.Label
        Dim tempsize As Size
        Dim myGraphic As Drawing.Graphics

        tempText.Text = SomeText
        myGraphic = tempText.CreateGraphics
        Dim TextMeasure As Drawing.SizeF = myGraphic.MeasureString(SomeText, fonto)
        ' The width is never below CurrentMaxLenght: a 120-pixel measurement with 150 passed in
        ' gives 150. The height is the measured height, rounded.
        NewWidth = CInt(Math.Max(TextMeasure.Width, CurrentMaxLenght))

        tempsize = New System.Drawing.Size(NewWidth, CInt(TextMeasure.Height))

        tempText.Dispose()
        tempText = Nothing

        Return tempsize

    End Function

End Class
