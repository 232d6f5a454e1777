' Provides shared helpers that cut text between markers or positions, collapse whitespace, turn
' byte and integer arrays into delimited number text and parse that text back, and check number
' arrays for ranges, membership and counts. Option Compare Text makes every `=` and `>` string
' test here case-insensitive, and Option Strict Off permits the implicit conversions several
' methods rely on. Most methods run under On Error Resume Next, so a failing statement is skipped
' and the caller gets an empty string, a zero byte or a default result instead of an exception.
' Rows written by Convert2DimmByteArrayToNumbersString with "," and ":" parse back through
' ConvertStringTo2DimByteArray.
Option Compare Text
Option Explicit On
Option Strict Off

Imports System.Windows.Forms

''' <summary>
''' Tempstring, MarkerPosition and EndMarkerPosition are not locals, so every call to the text
''' parsers writes the same variables and a result must be used before the next call.
''' </summary>
Public Class DataRoutines
    ''' <summary>
    ''' Takes the characters from the 1-based EntryStartPosition up to but not including
    ''' EndPosition, then strips double quotes and trims; e.g. "abcdef", 2, 5 gives Mid(s, 2, 3) =
    ''' "bcd".
    ''' </summary>
    Public Shared Function StrBetweenPositions(ByRef StrToSearch As String, ByRef EntryStartPosition As Integer, ByRef EndPosition As Integer) As String
        ' If Mid rejects the arguments (start below 1 or EndPosition before the start), Tempstring
        ' keeps its empty value and "" is returned.
        On Error Resume Next
        Tempstring = String.Empty
        Tempstring = Mid(StrToSearch, EntryStartPosition, EndPosition - EntryStartPosition)
        Tempstring = Tempstring.Replace(Chr(34), vbNullString)
        Tempstring = Tempstring.Trim
        Return Tempstring
    End Function
    ''' <summary>
    ''' Returns the span from the start marker through the end of the end marker, both markers
    ''' included, with quotes removed; both searches ignore case.
    ''' </summary>
    Public Shared Function BetweenCharsIncluded(ByRef StrToSearch As String, ByRef ParseEntry As String, ByRef EndEntry As String) As String
        On Error Resume Next
        Tempstring = String.Empty
        ' StrToSearch is ByRef, so the caller's variable is replaced by its whitespace-squeezed
        ' form.
        StrToSearch = SqueezeWhiteSpaces(StrToSearch)
        Dim FirstPosition As Integer
        Dim LastPosition As Integer
        FirstPosition = InStr(StrToSearch, ParseEntry, CompareMethod.Text)
        If FirstPosition = 0 Then Return ""
        ' The end search starts at the start marker itself, so when both markers are the same text
        ' the end is found at FirstPosition and only the marker is returned.
        LastPosition = InStr(FirstPosition, StrToSearch, EndEntry, CompareMethod.Text)
        If LastPosition = 0 Then Return ""
        ' E.g. "a <b> c" with "<" and ">": FirstPosition=3, LastPosition=5, length 5-3+1=3, giving
        ' "<b>".
        Tempstring = Mid(StrToSearch, FirstPosition, LastPosition - FirstPosition + EndEntry.Length)
        Tempstring = Tempstring.Replace(Chr(34), vbNullString)
        Tempstring = Tempstring.Trim
        Return Tempstring
    End Function
    ''' <summary>
    ''' Removes each "^"-separated fragment of Elements from the squeezed text, ignoring case; e.g.
    ''' "a-b_c" with "-^_" gives "abc".
    ''' </summary>
    Public Shared Function CleanString(ByRef StrToClean As String, ByRef Elements As String) As String
        On Error Resume Next
        StrToClean = SqueezeWhiteSpaces(StrToClean)
        Dim s() As String
        Dim i As Integer
        s = Split(Elements, "^", , CompareMethod.Text)
        For i = 0 To s.Length - 1
            ' Fragments are removed one after another, so a removal can join text into a new match
            ' for a later fragment; the spaces left behind are not squeezed again, only the ends
            ' are trimmed.
            StrToClean = Replace(StrToClean, s(i), "", , , CompareMethod.Text)
        Next
        Return Trim(StrToClean)
    End Function
    Public Shared Function BetweenChars(ByRef StrToSearch As String, ByRef ParseEntry As String, ByRef EndEntry As String) As String
        On Error Resume Next
        Tempstring = String.Empty
        MarkerPosition = InStr(StrToSearch, ParseEntry, CompareMethod.Text)
        If MarkerPosition = 0 Then Return ""
        ' The end marker is searched only after the whole start marker. If it is missing,
        ' EndMarkerPosition is 0, the length below goes negative, Mid fails and "" is returned.
        EndMarkerPosition = InStr(MarkerPosition + ParseEntry.Length, StrToSearch, EndEntry, CompareMethod.Text)
        ' E.g. "id=[42]" with "[" and "]": MarkerPosition=4 and EndMarkerPosition=7, so Mid(s, 5, 2) = "42".
        Tempstring = Mid(StrToSearch, MarkerPosition + ParseEntry.Length, EndMarkerPosition - MarkerPosition - ParseEntry.Length)
        Tempstring = Tempstring.Replace(Chr(34), vbNullString)
        Tempstring = Tempstring.Trim
        Return Tempstring
    End Function
    ''' <summary>
    ''' No error handler: failures throw to the caller. InStr positions are 1-based while Substring
    ''' takes a 0-based index, which the arithmetic below converts.
    ''' </summary>
    Public Shared Function BetweenCharsAsFound(ByRef StrToSearch As String, ByRef ParseEntry As String, ByRef EndEntry As String) As String
        Dim FirstPosition As Integer
        Dim EndPosition As Integer
        Dim XTempStr As String = String.Empty
        FirstPosition = InStr(StrToSearch, ParseEntry, CompareMethod.Text)
        EndPosition = InStr(StrToSearch, EndEntry, CompareMethod.Text)
        ' Adding the marker length minus one turns the 1-based hit into the 0-based index just
        ' past the marker; e.g. "key=val;" with "=" gives 4+1-1=4, pointing at "v".
        If FirstPosition > 0 Then FirstPosition += ParseEntry.Length - 1
        ' With ";" at 1-based 8 the length is 8-1-4=3, so "val" is returned. A missing end marker
        ' takes the rest of the string, and a missing start marker leaves FirstPosition at 0.
        If EndPosition = 0 Then EndPosition = StrToSearch.Length - FirstPosition Else EndPosition = EndPosition - 1 - FirstPosition
        ' The end marker is searched from the start of the string, so an end marker lying before
        ' the start marker makes the length negative and Substring throws.
        XTempStr = StrToSearch.Substring(FirstPosition, EndPosition)
        XTempStr = XTempStr.Replace(Chr(34), vbNullString)
        XTempStr = XTempStr.Trim
        Return XTempStr
    End Function
    Public Shared Function BetweenQuotesChars(ByRef StrToSearch As String, ByRef EntrySkad As String) As String
        On Error Resume Next
        Tempstring = String.Empty
        Dim FirstPosition As Integer = 1
        Dim LastPosition As Integer = 0
        ' With no key, the text before the first double quote is returned; e.g. abc"def" gives
        ' "abc". With no quote at all, Mid gets length -1 and "" comes back.
        If EntrySkad = "" Then
            LastPosition = InStr(1, StrToSearch, Chr(34), CompareMethod.Text)
        Else
            MarkerPosition = InStr(StrToSearch, EntrySkad, CompareMethod.Text)
            If MarkerPosition = 0 Then Return ""
            ' Finds the first quote after the key, then the closing quote after it. For name="Bob"
            ' with key "name=": FirstPosition=6, LastPosition=10, and Mid(s, 6, 4) = "Bob with its
            ' opening quote, which the Replace below strips.
            FirstPosition = InStr(MarkerPosition + (EntrySkad).Length, StrToSearch, Chr(34), CompareMethod.Text)
            LastPosition = InStr(FirstPosition + 1, StrToSearch, Chr(34), CompareMethod.Text)
        End If
        Tempstring = Mid(StrToSearch, FirstPosition, LastPosition - FirstPosition)
        Tempstring = Tempstring.Replace(Chr(34), vbNullString)
        Tempstring = Tempstring.Trim
        Return Tempstring
    End Function
    ''' <summary>
    ''' System.Version compares each dotted part numerically, so "1.2" against "1.10" is negative.
    ''' If the first string cannot be parsed, the Return statement fails and the function falls
    ''' through with 0.
    ''' </summary>
    Public Shared Function VersionDataCompare(ByVal VersBaseToCompare As String, ByVal VersToCompareWith As String) As Short 'Returns -1 when Version Varialbe <   bigger 0 = VersionData >  equals:      
        On Error Resume Next
        Dim Version1 As Version = New Version(VersBaseToCompare)
        Dim Version2 As Version = New Version(VersToCompareWith)
        Return Version1.CompareTo(Version2) 'Returns -1 when Version Varialbe <   bigger 0 = VersionData >  equals:  0  
    End Function
    Public Shared Function EncodeByteArrayToString(ByVal Bytesy As Byte(), Optional ByVal SkadStart As Integer = 0, Optional ByVal Dlugosc As Integer = 0) As String
        On Error Resume Next
        Dim punkty As String
        If Dlugosc > 0 Then
            ' Decodes Dlugosc bytes starting at SkadStart; with no length the whole array is
            ' decoded. ASCII decoding turns bytes above 127 into "?".
            punkty = System.Text.Encoding.ASCII.GetString(Bytesy, SkadStart, Dlugosc)
            Return punkty
        End If
        punkty = System.Text.Encoding.ASCII.GetString(Bytesy)
        Return punkty
    End Function
    ''' <summary>
    ''' Formats each byte as decimal text. In enclose mode every number gets a delimiter on both
    ''' sides, e.g. {1,2} with "," gives ",1,,2,"; otherwise it gets one after it.
    ''' AddDelimterDivider is appended after every number.
    ''' </summary>
    Public Shared Function ConvertByteArrayToNumbersString(ByVal Bytesy As Byte(), Optional ByVal Delimiter As String = " ", Optional ByVal AddDelimterToEnds As String = "", Optional ByVal SkadStart As Integer = 0, Optional ByVal Dlugosc As Integer = 0, Optional ByVal EncloseNumber As Boolean = False, Optional ByVal AddDelimterDivider As String = "") As String
        On Error Resume Next
        Dim NumberToShow As String = ""
        Dim a1, a2, a3, a4 As Integer
        If EncloseNumber Then
            If Dlugosc > 0 Then
                ' Dlugosc is used as an inclusive end index, not a count: SkadStart=2, Dlugosc=4
                ' reads indexes 2, 3 and 4. An index past the array fails and that number is
                ' skipped.
                For a1 = SkadStart To Dlugosc
                    NumberToShow = NumberToShow & Delimiter & Bytesy(a1) & Delimiter
                    If AddDelimterDivider > "" Then
                        NumberToShow = NumberToShow & AddDelimterDivider
                    End If
                Next
            Else
                For a2 = 0 To Bytesy.Length - 1
                    NumberToShow = NumberToShow & Delimiter & Bytesy(a2) & Delimiter
                    If AddDelimterDivider > "" Then
                        NumberToShow = NumberToShow & AddDelimterDivider
                    End If
                Next
            End If
        Else
            If Dlugosc > 0 Then
                For a3 = SkadStart To Dlugosc
                    NumberToShow = NumberToShow & Bytesy(a3) & Delimiter
                    If AddDelimterDivider > "" Then
                        NumberToShow = NumberToShow & AddDelimterDivider
                    End If
                Next
            Else
                For a4 = 0 To Bytesy.Length - 1
                    NumberToShow = NumberToShow & Bytesy(a4) & Delimiter
                    If AddDelimterDivider > "" Then
                        NumberToShow = NumberToShow & AddDelimterDivider
                    End If
                Next
            End If
        End If
        ' A non-empty AddDelimterToEnds is appended and the trailing delimiter kept, e.g. "1,2,;".
        ' Otherwise, outside enclose mode, trailing characters found in Delimiter are trimmed as a
        ' set, giving "1,2".
        If AddDelimterToEnds > "" Then
            NumberToShow = NumberToShow & AddDelimterToEnds
        Else
            If Not EncloseNumber Then
                NumberToShow = NumberToShow.TrimEnd(Delimiter.ToCharArray)
            End If
        End If
        Return NumberToShow
    End Function
    ''' <summary>
    ''' Same layout, index and trimming rules as ConvertByteArrayToNumbersString, applied to Integer
    ''' values.
    ''' </summary>
    Public Shared Function ConvertIntegerArrayToNumbersString(ByVal Bytesy As Integer(), Optional ByVal Delimiter As String = " ", Optional ByVal AddDelimterToEnds As String = "", Optional ByVal SkadStart As Integer = 0, Optional ByVal Dlugosc As Integer = 0, Optional ByVal EncloseNumber As Boolean = False, Optional ByVal AddDelimterDivider As String = "") As String
        On Error Resume Next
        Dim NumberToShow As String = ""
        Dim a1, a2, a3, a4 As Integer
        If EncloseNumber Then
            If Dlugosc > 0 Then
                For a1 = SkadStart To Dlugosc
                    NumberToShow = NumberToShow & Delimiter & Bytesy(a1) & Delimiter
                    If AddDelimterDivider > "" Then
                        NumberToShow = NumberToShow & AddDelimterDivider
                    End If
                Next
            Else
                For a2 = 0 To Bytesy.Length - 1
                    NumberToShow = NumberToShow & Delimiter & Bytesy(a2) & Delimiter
                    If AddDelimterDivider > "" Then
                        NumberToShow = NumberToShow & AddDelimterDivider
                    End If
                Next
            End If
        Else
            If Dlugosc > 0 Then
                For a3 = SkadStart To Dlugosc
                    NumberToShow = NumberToShow & Bytesy(a3) & Delimiter
                    If AddDelimterDivider > "" Then
                        NumberToShow = NumberToShow & AddDelimterDivider
                    End If
                Next
            Else
                For a4 = 0 To Bytesy.Length - 1
                    NumberToShow = NumberToShow & Bytesy(a4) & Delimiter
                    If AddDelimterDivider > "" Then
                        NumberToShow = NumberToShow & AddDelimterDivider
                    End If
                Next
            End If
        End If
        If AddDelimterToEnds > "" Then
            NumberToShow = NumberToShow & AddDelimterToEnds
        Else
            If Not EncloseNumber Then
                NumberToShow = NumberToShow.TrimEnd(Delimiter.ToCharArray)
            End If
        End If
        Return NumberToShow
    End Function
    ''' <summary>
    ''' Formats a two-dimensional byte array row by row, ending each row with ":".
    ''' </summary>
    Public Shared Function Convert2DimmByteArrayToNumbersString(ByVal Bytesy As Byte(,), Optional ByVal Delimiter As String = " ", Optional ByVal AddDelimterToEnds As String = "", Optional ByVal SkadStart As Integer = 0, Optional ByVal Dlugosc As Integer = 0, Optional ByVal EncloseNumber As Boolean = False) As String
        On Error Resume Next
        Dim NumberToShow As String = ""
        Dim A1, B1, A2, B2 As Integer

        If EncloseNumber Then
            If Dlugosc > 0 Then
                ' With Dlugosc set, only column 0 of rows SkadStart through Dlugosc (inclusive) is
                ' written, and no ":" separators are added.
                For A1 = SkadStart To Dlugosc
                    NumberToShow = NumberToShow & Delimiter & Bytesy(A1, 0) & Delimiter
                Next
            Else
                ' E.g. {{1,2},{3,4}} with "," gives "1,2,:3,4,:". In enclose mode it gives
                ' ",1,,2,:,3,,4,:".
                For A1 = 0 To Bytesy.GetUpperBound(0)
                    For B1 = 0 To Bytesy.GetUpperBound(1)
                        NumberToShow = NumberToShow & Delimiter & Bytesy(A1, B1) & Delimiter
                    Next
                    NumberToShow = NumberToShow & ":"
                Next
            End If
        Else
            If Dlugosc > 0 Then
                For A2 = SkadStart To Dlugosc
                    NumberToShow = NumberToShow & Bytesy(A2, 0) & Delimiter
                Next
            Else
                For A2 = 0 To Bytesy.GetUpperBound(0)
                    For B2 = 0 To Bytesy.GetUpperBound(1)
                        NumberToShow = NumberToShow & Bytesy(A2, B2) & Delimiter
                    Next
                    NumberToShow = NumberToShow & ":"
                Next
            End If
        End If
        ' The trim below only removes delimiter characters, so a string that ends with ":" keeps
        ' its last delimiter before it.
        If AddDelimterToEnds > "" Then
            NumberToShow = NumberToShow & AddDelimterToEnds
        Else
            If Not EncloseNumber Then
                NumberToShow = NumberToShow.TrimEnd(Delimiter.ToCharArray)
            End If
        End If
        Return NumberToShow
    End Function

    ''' <summary>
    ''' Empty pieces from repeated delimiters are skipped. Empty input still returns a one-element
    ''' array holding 0.
    ''' </summary>
    Public Shared Function ConvertStringToByteArray(ByVal Numery As String, ByVal Delimiter As String) As Byte()
        On Error Resume Next
        Dim SStr As String()
        Dim A, LControl As Integer
        SStr = Split(Numery, Delimiter, , CompareMethod.Text)
        ConvertStringToByteArray = New Byte(0) {}
        LControl = 0
        For A = 0 To SStr.Length - 1
            If SStr(A) > vbNullString Then
                ReDim Preserve ConvertStringToByteArray(LControl)
                ' A piece that CByte rejects (non-numeric or above 255) skips SetValue, but the
                ' slot was already added and LControl still advances, so it stays 0; e.g.
                ' "1,,300,4" gives {1,0,4}.
                ConvertStringToByteArray.SetValue(CByte(SStr(A)), LControl)
                LControl += 1
            End If
        Next
    End Function
    Public Shared Function ConvertStringToByteArrayRange(ByVal Numery As String, ByVal Delimiter As String, ByVal StartPos As Short, ByVal EndPos As Short) As Byte() 'pomiedzy wskazanymi numerami
        On Error Resume Next
        Dim SStr As String()
        Dim A, LControl As Integer
        SStr = Split(Numery, Delimiter, , CompareMethod.Text)
        ConvertStringToByteArrayRange = New Byte(0) {}
        LControl = 0
        ' StartPos and EndPos are inclusive indexes into the split pieces, not character
        ' positions.
        For A = StartPos To EndPos
            If SStr(A) > vbNullString Then
                ReDim Preserve ConvertStringToByteArrayRange(LControl)
                ConvertStringToByteArrayRange.SetValue(CByte(SStr(A)), LControl)
                LControl += 1
            End If
        Next
    End Function
    Public Shared Function ConvertStringTo2DimByteArray(ByVal Numery As String, ByVal NumbersDelimiter As String, ByVal PicksDelimiter As String) As Byte(,)
        On Error Resume Next
        ' Numbers inside a row are always split on ",". PicksDelimiter separates the rows.
        Dim DelimiterStr As String = ","
        Dim SStr1, SStr2 As String()
        Dim B1, B2, LControl1, LControl2 As Integer
        ' Doubled commas, a leading comma and a trailing comma, ":" or comma are removed, so
        ' formatter output such as "1,2,:3,4,:" becomes "1,2,:3,4" before splitting.
        Numery = Replace(Numery, DelimiterStr & DelimiterStr, DelimiterStr, , , CompareMethod.Text)
        If Numery.StartsWith(DelimiterStr) Then Numery = Numery.TrimStart(DelimiterStr.ToCharArray)
        If Numery.EndsWith(DelimiterStr) Then Numery = Numery.TrimEnd(DelimiterStr.ToCharArray)
        If Numery.EndsWith(":") Then Numery = Numery.TrimEnd(":".ToCharArray)
        If Numery.EndsWith(DelimiterStr) Then Numery = Numery.TrimEnd(DelimiterStr.ToCharArray)

        ' The first pass trims each row's edge commas in place and records the widest row, which
        ' sets the column count of the result.
        SStr1 = Split(Numery, PicksDelimiter, , CompareMethod.Text)
        LControl1 = 0
        For B1 = 0 To SStr1.Length - 1
            If SStr1(B1).StartsWith(DelimiterStr) Then SStr1(B1) = SStr1(B1).TrimStart(DelimiterStr.ToCharArray)
            If SStr1(B1).EndsWith(DelimiterStr) Then SStr1(B1) = SStr1(B1).TrimEnd(DelimiterStr.ToCharArray)
            SStr2 = Split(SStr1(B1), DelimiterStr, , CompareMethod.Text)
            LControl1 = System.Math.Max(LControl1, SStr2.Length)
        Next
        ' The array is sized rows × widest row; e.g. "1,2:3" with ":" gives 2×2.
        ConvertStringTo2DimByteArray = New Byte(SStr1.Length - 1, LControl1 - 1) {}
        For B1 = 0 To SStr1.Length - 1
            LControl2 = 0
            SStr2 = Split(SStr1(B1), DelimiterStr, , CompareMethod.Text)
            For B2 = 0 To LControl1 - 1
                ' A shorter row has no piece at the higher columns, so the failed lookup leaves
                ' those cells 0; "1,2:3" becomes {{1,2},{3,0}}.
                ConvertStringTo2DimByteArray.SetValue(CByte(SStr2(B2)), B1, B2)
            Next
        Next
    End Function
    ''' <summary>
    ''' With Sortuj the comparison ignores element order, so {3,1} equals {1,3}. Arrays of different
    ''' lengths are never equal.
    ''' </summary>
    Public Shared Function ComparyByteArrays(ByVal Ary1() As Byte, ByVal Ary2() As Byte, ByVal Sortuj As Boolean) As Boolean
        On Error Resume Next
        If Ary1.Length <> Ary2.Length Then Return False
        If Sortuj Then
            ' Array.Sort works in place, so the caller's arrays come back sorted.
            Array.Sort(Ary1)
            Array.Sort(Ary2)
        End If
        For A As Integer = 0 To Ary1.Length - 1
            If Ary1(A) <> Ary2(A) Then Return False
        Next
        Return True
    End Function
    Public Shared Function SqueezeWhiteSpaces(ByVal StrToSqueeze As String) As String
        On Error Resume Next
        Tempstring = StrToSqueeze
        ' Every run of whitespace, including tabs and line breaks, becomes a single space; e.g. "a
        ' \t\n b " becomes "a b" after the trim.
        Tempstring = System.Text.RegularExpressions.Regex.Replace(Tempstring, "\s{1,}", " ")
        Tempstring = Tempstring.Trim.Trim(Char.Parse(" "))
        Return Tempstring
    End Function
    Public Shared Function IsDateValid(ByVal datetm As Date) As Boolean
        On Error Resume Next
        ' A Date argument is already a date, so IsDate returns True for it.
        Return IsDate(datetm)
    End Function
    Public Shared Function IsDateValid(ByVal dateStr As String) As Boolean
        On Error Resume Next
        If dateStr = vbNullString Or dateStr = "" Then Return False
        If Not IsDate(dateStr) Then Return False
        ' Option Strict Off lets the string convert to Date implicitly. The earlier IsDate check,
        ' which follows the current culture's date formats, keeps this conversion from failing.
        Dim datetm As Date = dateStr 'or DateTime.ParseExact or DateTime.TryParseExact methods (modern codes)
        Return IsDate(datetm)
    End Function
    ''' <summary>
    ''' Returns True on the first element equal to Value. If none matches, the function ends without
    ''' a Return and gives False.
    ''' </summary>
    Public Shared Function FindDuplicateValueInArray(ByVal Numy() As Byte, ByVal Value As Integer) As Boolean
        On Error Resume Next
        For I As Integer = 0 To Numy.Length - 1
            If Numy(I) = Value Then Return True
        Next
    End Function
    ''' <summary>
    ''' Each element is tested first for zero, then against the lower and higher bounds (inclusive,
    ''' -1 disables a bound), and the first failure is reported. E.g. {5,0,9} with lower 1 reports
    ''' the zero at index 1, not the range. Succes is set only after the whole array passes.
    ''' </summary>
    Public Shared Function FindZeroValueInArray(ByVal Numy() As Byte, Optional ByVal ValueLower As Integer = -1, Optional ByVal ValueHigher As Integer = -1) As Helper.ActionResults
        On Error Resume Next
        Dim ResultData As New Helper.ActionResults
        For I As Integer = 0 To Numy.Length - 1
            If Numy(I) = 0 Then
                ResultData.ReturnString = "Zero found in received numbers "
                ResultData.ReturnString2 = ""
                Return ResultData
            End If
            If ValueLower > -1 Then
                If Numy(I) < ValueLower Then
                    ResultData.ReturnString = "Drawings number is out of range "
                    ResultData.ReturnString2 = "received: " & Numy(I).ToString & "should be higher or equal to:  " & ValueLower.ToString
                    Return ResultData
                End If
            End If
            If ValueHigher > -1 Then
                If Numy(I) > ValueHigher Then
                    ResultData.ReturnString = "Drawings number is out of range "
                    ResultData.ReturnString2 = "received: " & Numy(I).ToString & "should be lower or equal to:  " & ValueHigher.ToString
                    Return ResultData
                End If
            End If
        Next
        ResultData.Succes = True
        Return ResultData
    End Function
    ''' <summary>
    ''' Bounds are inclusive and -1 disables a bound; an empty array returns True.
    ''' </summary>
    Public Shared Function FindIfValuesFitInArray(ByVal Numy() As Byte, Optional ByVal ValueLower As Integer = -1, Optional ByVal ValueHigher As Integer = -1) As Boolean
        On Error Resume Next
        For I As Integer = 0 To Numy.Length - 1
            If ValueLower > -1 Then If Numy(I) < ValueLower Then Return False
            If ValueHigher > -1 Then If Numy(I) > ValueHigher Then Return False
        Next
        Return True
    End Function
    Public Shared Function ArrayContains(ByVal Numy() As Byte, ByVal ValueToFind As Integer) As Boolean
        On Error Resume Next
        For I As Integer = 0 To Numy.Length - 1
            If Numy(I) = ValueToFind Then Return True
        Next
        Return False
    End Function
    Public Shared Function ArrayContains2Dimm(ByVal Numy(,) As Byte, ByVal PickOrBound As Short, ByVal ValueToFind As Integer) As Boolean
        On Error Resume Next
        ' Scans every column of the single row PickOrBound in the first dimension.
        For I As Integer = 0 To Numy.GetUpperBound(1)
            If Numy(PickOrBound, I) = ValueToFind Then Return True
        Next
        Return False
    End Function
    Public Shared Function FindDuplicateValueInArray(ByVal Numy As ArrayList, ByVal Value As Integer) As Boolean
        On Error Resume Next
        ' ArrayList.Contains compares boxed values with Equals, so only Integer items can match; a
        ' boxed Byte 5 does not equal Integer 5.
        Return Numy.Contains(Value)
    End Function
    ''' <summary>
    ''' Counts how often each byte occurs, in a SortedList keyed by byte value in ascending order;
    ''' e.g. {3,1,3} gives 1→1 and 3→2.
    ''' </summary>
    Public Shared Function AnalizeNumbersCountInArray(ByVal Numy() As Byte) As SortedList
        On Error Resume Next
        Dim Rejestracjatab As New SortedList
        Dim NumberCount As Integer
        For I As Integer = 0 To Numy.Length - 1
            If Not (Rejestracjatab.Contains(Numy(I))) Then
                Rejestracjatab.Add(Numy(I), 1)
            Else
                NumberCount = Rejestracjatab(Numy(I))
                NumberCount = NumberCount + 1
                Rejestracjatab(Numy(I)) = NumberCount
            End If
        Next
        Return Rejestracjatab
    End Function


    Public Class ArrayStringSorter
        Inherits LogicalSorter
        Implements IComparer
        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            ' Descending order is produced by swapping the arguments passed to CompareStrings.
            If OrderOfSort = SortOrder.Ascending Then Return CompareStrings(CStr(x), CStr(y), False)
            Return CompareStrings(CStr(y), CStr(x), False)
        End Function
        ''' <summary>
        ''' Left unset, this field is SortOrder.None, which is not Ascending, so the comparer sorts
        ''' in descending order.
        ''' </summary>
        Public OrderOfSort As SortOrder
    End Class

    ''' <summary>
    ''' An instance method, unlike the rest, so it needs a DataRoutines object. There is no error
    ''' handler, so Nothing throws from Regex.Matches.
    ''' </summary>
    Public Function WordsCount(ByVal value As String) As Integer
        ' Each match is a run of non-whitespace plus the whitespace after it, or a final run with
        ' none; leading whitespace joins the first match. E.g. "  one two " gives "  one " and
        ' "two ", so 2.
        Return System.Text.RegularExpressions.Regex.Matches(value, "(((^\s*)*\S+\s+)|(\S+))").Count
    End Function
End Class
