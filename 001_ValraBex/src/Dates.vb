Option Compare Text
''' <summary>
''' Base of WorldLocalization: the orders of day, month and year a short date pattern can have.
''' </summary>
Public Class Dates

    Public Enum pribenixDateFormats
        dmy
        mdy
        ymd
        md
    End Enum

End Class
