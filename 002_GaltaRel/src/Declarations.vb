''' <summary>
''' Holds one public string, Nothing until assigned, that any code in the project can read or set.
''' </summary>
Module Declarations
    Public Tempstring As String

End Module
