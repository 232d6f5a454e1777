Option Compare Text
Option Explicit On

''' <summary>
''' Natural-order comparison of strings: runs of digits compare by their numeric value, so "file2"
''' sorts before "file10". The class is abstract, so it cannot be created directly.
''' </summary>
Public MustInherit Class LogicalSorter
    ''' <summary>
    ''' Returns a negative number, zero or a positive number. zeroesFirst decides whether leading
    ''' zeroes in a digit run count before its value. On Error Resume Next skips an index that is
    ''' out of range instead of raising an error.
    ''' </summary>
    Public Function CompareStrings(ByVal s1 As String, ByVal s2 As String, ByVal zeroesFirst As Boolean) As Integer
        On Error Resume Next
        Dim c1 As Char
        Dim c2 As Char
        Dim i1 As Integer
        Dim i2 As Integer
        Dim c1Char As Boolean
        Dim c2Char As Boolean

        ' Only the first character is checked with IsLetterOrDigit, so a string that starts with a
        ' symbol sorts before one that starts with a letter or digit, e.g. "_b" before "a".
        Dim c1Digit As Boolean = Char.IsLetterOrDigit(s1(0))
        Dim c2Digit As Boolean = Char.IsLetterOrDigit(s2(0))

        If (c1Digit AndAlso Not c2Digit) Then Return 1
        If (Not c1Digit AndAlso c2Digit) Then Return -1

        i1 = 0
        i2 = 0

        Dim result As Integer = 0

        While (True)

            ' get the current character
            c1 = s1.Chars(i1)
            c2 = s2.Chars(i2)

            c1Digit = Char.IsDigit(c1)
            c2Digit = Char.IsDigit(c2)

            ' For two non-digits, letters compare without regard to case, two non-letters compare
            ' by character code, and a non-letter sorts before a letter.
            If (Not c1Digit AndAlso Not c2Digit) Then
                c1Char = Char.IsLetter(c1)
                c2Char = Char.IsLetter(c2)

                If (c1Char AndAlso c2Char) Then
                    result = Char.ToUpper(c1).ToString().CompareTo(Char.ToUpper(c2).ToString())
                    If (result <> 0) Then Return result
                ElseIf (Not c1Char AndAlso Not c2Char) Then
                    result = c1.CompareTo(c2)
                    If (result <> 0) Then Return result
                Else
                    If Not c1Char AndAlso c2Char Then Return -1
                    If c1Char AndAlso Not c2Char Then Return 1
                End If

            ElseIf (c1Digit AndAlso c2Digit) Then
                ' CompareNum moves i1 and i2 to the last digit of each run, so the increments
                ' below step past the whole number.
                result = CompareNum(s1, i1, s2, i2, zeroesFirst)
                If (result <> 0) Then Return result
            ElseIf (c1Digit) Then
                Return -1
            ElseIf (c2Digit) Then
                Return 1
            End If

            i1 += 1
            i2 += 1

            ' When one string runs out first and every compared position was equal, the shorter
            ' string sorts first.
            If (i1 >= s1.Length AndAlso i2 >= s2.Length) Then
                ' we are done
                Return 0
            ElseIf (i1 >= s1.Length) Then
                ' s1 is shorter
                Return -1
            ElseIf (i2 >= s2.Length) Then
                ' s2 is shorter
                Return 1
            End If
        End While

        Return 0
    End Function

    ' REF, return parameter i1 and i2
    Private Function CompareNum(ByVal s1 As String, ByRef i1 As Integer, ByVal s2 As String, ByRef i2 As Integer, ByVal zeroesFirst As Boolean) As Integer
        On Error Resume Next
        ' With zeroesFirst, the run with more leading zeroes wins. Otherwise the number with more
        ' significant digits wins, then the first differing digit, then more leading zeroes sorts
        ' first. Example: "007" vs "7" gives -1.
        Dim nzStart1 As Integer = i1
        Dim nzStart2 As Integer = i2
        Dim end1 As Integer = i1
        Dim end2 As Integer = i2

        ScanNumEnd(s1, i1, end1, nzStart1)
        ScanNumEnd(s2, i2, end2, nzStart2)

        Dim start1 As Integer = i1
        i1 = end1 - 1
        Dim start2 As Integer = i2
        i2 = end2 - 1

        ' Example: "09" vs "1" gives -1 here because of the leading zero, although without
        ' zeroesFirst 9 beats 1.
        If (zeroesFirst) Then
            Dim nzLength1 As Integer = nzStart1 - start1
            Dim nzLength2 As Integer = nzStart2 - start2

            If (nzLength1 > nzLength2) Then Return -1
            If (nzLength1 < nzLength2) Then Return 1
        End If

        ' These lengths leave out leading zeroes, so a longer run is the larger number, e.g. "120"
        ' over "99".
        Dim Length1 As Integer = end1 - nzStart1
        Dim Length2 As Integer = end2 - nzStart2

        If (Length1 < Length2) Then Return -1
        If (Length1 > Length2) Then Return 1

        Dim j As Integer = nzStart1
        Dim k As Integer = nzStart2

        ' The significant lengths are equal here, so k stays inside s2's run while j walks to s1's
        ' last digit.
        While (j <= i1)
            Dim result As Integer = s1(j).CompareTo(s2(k))
            If (result <> 0) Then Return result
            j += 1
            k += 1
        End While

        ' The values are equal, so the run with more leading zeroes sorts first.
        Dim fullLength1 As Integer = end1 - start1
        Dim fullLength2 As Integer = end2 - start2

        If (fullLength1 = fullLength2) Then Return 0
        If (fullLength1 > fullLength2) Then Return -1

        Return 1
    End Function

    ' REF, return parameter nzStart and end
    Private Sub ScanNumEnd(ByVal s As String, ByVal Start As Integer, ByRef [end] As Integer, ByRef nzStart As Integer)
        On Error Resume Next
        ' Start is passed ByVal, so the caller's index is not changed. end becomes one past the
        ' last digit, and nzStart becomes the first non-zero digit, or end if every digit is zero.
        nzStart = Start
        [end] = Start

        Dim countZeroes As Boolean = True

        While (Char.IsDigit(s, [end]))
            If (countZeroes AndAlso s.Chars([end]).Equals("0"c)) Then
                nzStart += 1
            Else
                countZeroes = False
            End If

            [end] += 1
            ' Stopping at the end of the string keeps IsDigit from being asked for an index past
            ' it.
            If ([end] >= s.Length) Then
                Return
            End If
        End While
    End Sub
End Class
