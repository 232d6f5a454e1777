Namespace Picture
''' <summary>
''' Holds the picture part of Files.Info.FileExtendedInformation.
''' </summary>
Public Class PictureInfo
    Public Structure PicturePopertiesStruct
        Dim Size As Size
    End Structure
End Class
End Namespace
