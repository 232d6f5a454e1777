' Holds shared scratch state: a temporary string and two integer marker positions.
Option Compare Text

Imports System.Windows.Forms
Module Declarations
    Public Tempstring As String
    Public MarkerPosition As Integer
    Public EndMarkerPosition As Integer
End Module
