Namespace Picture
''' <summary>
''' Both functions return a new 32-bit ARGB bitmap and leave the given one unchanged.
''' </summary>
Public Class PictureEdit
    ''' <summary>
    ''' The background colour, read from the lower-left pixel as Bitmap.MakeTransparent does, becomes
    ''' transparent wherever it occurs.
    ''' </summary>
    Public Shared Function MakeTransp(ByVal Bmp As Bitmap) As Bitmap
        Dim B As New Bitmap(Bmp)
        B.MakeTransparent()
        Return B
    End Function
    ''' <summary>
    ''' Centres the picture on a transparent square whose side is the longer side of the picture. The
    ''' picture itself keeps every pixel, so dark areas of a video frame stay opaque.
    ''' </summary>
    Public Shared Function MakeTranspForSquare(ByVal Bmp As Bitmap) As Bitmap
        Dim Side As Integer = Math.Max(Bmp.Width, Bmp.Height)
        Dim B As New Bitmap(Side, Side, Imaging.PixelFormat.Format32bppArgb)
        Using G As Graphics = Graphics.FromImage(B)
            G.DrawImage(Bmp, (Side - Bmp.Width) \ 2, (Side - Bmp.Height) \ 2, Bmp.Width, Bmp.Height)
        End Using
        Return B
    End Function
End Class
End Namespace
