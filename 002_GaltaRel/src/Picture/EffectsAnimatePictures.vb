' Holds one integer setting for each picture transition effect, such as chessboard, fade, spiral
' and the split styles. Every setting starts at 40, and callers change them one at a time through
' matching Styl_ properties before the effects are used. Each property only has a setter, so a
' caller cannot read a value back through this class's public members. Any style that is never set
' keeps the default of 40.
Option Compare Text
Option Strict Off
Namespace Picture
Public Class EffectsAnimatePictures
    ''' <summary>
    ''' Each effect field is initialised to 40 when the object is built, and it keeps that value
    ''' until its own Styl_ setter runs.
    ''' </summary>
    Private BottomLeftToTopRight As Int32 = 40
    Private BottomRightToTopLeft As Int32 = 40
    Private ChessBoard As Int32 = 40
    Private ChessHorizontal As Int32 = 40
    Private Panorama As Int32 = 40
    Private Maximize As Int32 = 40
    Private LeftToRight As Int32 = 40
    Private Fade2Images As Int32 = 40
    Private Fade As Int32 = 40
    Private Elliptical As Int32 = 40
    Private DownToTop As Int32 = 40
    Private Circular As Int32 = 40
    Private ChessVertical As Int32 = 40
    Private RighTotLeft As Int32 = 40
    Private Rectangular As Int32 = 40

    ''' <summary>
    ''' PanoramaVertical and PanoramaHorizontal are separate fields from Panorama, so setting one of
    ''' the three leaves the other two unchanged.
    ''' </summary>
    Private PanoramaVertical As Int32 = 40
    Private PanoramaHorizontal As Int32 = 40

    ''' <summary>
    ''' SplitBoom gets its own value, independent of SplitVertical, SplitHorizontal and
    ''' SplitQuarter.
    ''' </summary>
    Private SplitBoom As Int32 = 40

    Private Rotate As Int32 = 40

    Private SpiralBoom As Int32 = 40
    Private Spin As Int32 = 40
    Private Spiral As Int32 = 40
    Private TopLeftToBottomRight As Int32 = 40
    Private TopRightToBottomLeft As Int32 = 40
    Private TopToDown As Int32 = 40
    Private SplitVertical As Int32 = 40
    Private SplitQuarter As Int32 = 40
    Private SplitHorizontal As Int32 = 40

    ''' <summary>
    ''' Each setter stores the incoming value exactly as given, with no range check, so zero,
    ''' negative or very large numbers are kept unchanged and overwrite the default of 40.
    ''' </summary>
    Public WriteOnly Property Styl_BottomLeftToTopRight() As Int32
        Set(ByVal value As Int32)
            BottomLeftToTopRight = value
        End Set
    End Property
    Public WriteOnly Property Styl_BottomRightToTopLeft() As Int32
        Set(ByVal value As Int32)
            BottomRightToTopLeft = value
        End Set
    End Property
    Public WriteOnly Property Styl_ChessBoard() As Int32
        Set(ByVal value As Int32)
            ChessBoard = value
        End Set
    End Property
    Public WriteOnly Property Styl_ChessHorizontal() As Int32
        Set(ByVal value As Int32)
            ChessHorizontal = value
        End Set
    End Property
    ''' <summary>
    ''' Styl_RighTotLeft writes the field spelled RighTotLeft; both names match each other as
    ''' written.
    ''' </summary>
    Public WriteOnly Property Styl_RighTotLeft() As Int32
        Set(ByVal value As Int32)
            RighTotLeft = value
        End Set
    End Property
    Public WriteOnly Property Styl_Rectangular() As Int32
        Set(ByVal value As Int32)
            Rectangular = value
        End Set
    End Property
    Public WriteOnly Property Styl_PanoramaVertical() As Int32
        Set(ByVal value As Int32)
            PanoramaVertical = value
        End Set
    End Property
    Public WriteOnly Property Styl_PanoramaHorizontal() As Int32
        Set(ByVal value As Int32)
            PanoramaHorizontal = value
        End Set
    End Property
    Public WriteOnly Property Styl_Panorama() As Int32
        Set(ByVal value As Int32)
            Panorama = value
        End Set
    End Property
    Public WriteOnly Property Styl_Maximize() As Int32
        Set(ByVal value As Int32)
            Maximize = value
        End Set
    End Property
    Public WriteOnly Property Styl_LeftToRight() As Int32
        Set(ByVal value As Int32)
            LeftToRight = value
        End Set
    End Property
    ''' <summary>
    ''' Fade2Images and Fade are separate fields, so a value given to one has no effect on the
    ''' other.
    ''' </summary>
    Public WriteOnly Property Styl_Fade2Images() As Int32
        Set(ByVal value As Int32)
            Fade2Images = value
        End Set
    End Property
    Public WriteOnly Property Styl_Fade() As Int32
        Set(ByVal value As Int32)
            Fade = value
        End Set
    End Property
    Public WriteOnly Property Styl_Elliptical() As Int32
        Set(ByVal value As Int32)
            Elliptical = value
        End Set
    End Property
    Public WriteOnly Property Styl_DownToTop() As Int32
        Set(ByVal value As Int32)
            DownToTop = value
        End Set
    End Property
    Public WriteOnly Property Styl_Circular() As Int32
        Set(ByVal value As Int32)
            Circular = value
        End Set
    End Property
    ''' <summary>
    ''' Styl_ChessVertical sets only ChessVertical; ChessBoard and ChessHorizontal keep their own
    ''' values.
    ''' </summary>
    Public WriteOnly Property Styl_ChessVertical() As Int32
        Set(ByVal value As Int32)
            ChessVertical = value
        End Set
    End Property

    Public WriteOnly Property Styl_TopLeftToBottomRight() As Int32
        Set(ByVal value As Int32)
            TopLeftToBottomRight = value
        End Set
    End Property
    Public WriteOnly Property Styl_TopRightToBottomLeft() As Int32
        Set(ByVal value As Int32)
            TopRightToBottomLeft = value
        End Set
    End Property
    Public WriteOnly Property Styl_TopToDown() As Int32
        Set(ByVal value As Int32)
            TopToDown = value
        End Set
    End Property
    Public WriteOnly Property Styl_SplitVertical() As Int32
        Set(ByVal value As Int32)
            SplitVertical = value
        End Set
    End Property
    Public WriteOnly Property Styl_SplitQuarter() As Int32
        Set(ByVal value As Int32)
            SplitQuarter = value
        End Set
    End Property
    Public WriteOnly Property Styl_SplitHorizontal() As Int32
        Set(ByVal value As Int32)
            SplitHorizontal = value
        End Set
    End Property

    ''' <summary>
    ''' The boom-style setters follow the same pattern as the others: a plain assignment with no
    ''' validation.
    ''' </summary>
    Public WriteOnly Property Styl_SplitBoom() As Int32
        Set(ByVal value As Int32)
            SplitBoom = value
        End Set
    End Property

    Public WriteOnly Property Styl_SpiralBoom() As Int32
        Set(ByVal value As Int32)
            SpiralBoom = value
        End Set
    End Property
    Public WriteOnly Property Styl_Spiral() As Int32
        Set(ByVal value As Int32)
            Spiral = value
        End Set
    End Property
    Public WriteOnly Property Styl_Spin() As Int32
        Set(ByVal value As Int32)
            Spin = value
        End Set
    End Property
    ''' <summary>
    ''' Like every other Styl_ property, Rotate can be set again at any time, and the most recent
    ''' assignment replaces the previous value.
    ''' </summary>
    Public WriteOnly Property Styl_Rotate() As Int32
        Set(ByVal value As Int32)
            Rotate = value
        End Set
    End Property

End Class
End Namespace
