Namespace Picture
''' <summary>
''' Turns an image into bytes for a table column: the PNG encoding of the image.
''' </summary>
Public Class ImageConvert
    Public Shared Function BmpToBytes(ByVal Img As Image) As Byte()
        Using ms As New IO.MemoryStream
            Img.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray
        End Using
    End Function
End Class
End Namespace
