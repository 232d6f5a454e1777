' Stand-in for the Windows API Code Pack shell items: a ShellObject here is a file, folder or
' known folder of this machine, with the few properties the project reads taken from the file itself.
Imports System.Drawing
Imports System.IO

Namespace Microsoft.WindowsAPICodePack.Shell

    Public Class ShellObject
        Implements IDisposable

        Public ReadOnly Property ParsingName As String
        Public ReadOnly Property Name As String

        Friend Sub New(parsingName As String, name As String)
            Me.ParsingName = parsingName
            Me.Name = name
        End Sub

        ' A path of an existing file or folder, or the parsing name of a known folder.
        Public Shared Function FromParsingName(parsingName As String) As ShellObject
            Dim known = KnownFolderHelper.FromParsingName(parsingName)
            If known IsNot Nothing Then Return CType(known, ShellObject)
            If Not File.Exists(parsingName) AndAlso Not Directory.Exists(parsingName) Then
                Throw New ArgumentException("No file or folder: " & parsingName)
            End If
            Dim full = Path.GetFullPath(parsingName)
            If full.Length > 1 Then full = full.TrimEnd(Path.DirectorySeparatorChar)
            Dim n = Path.GetFileName(full)
            Return New ShellObject(full, If(n = "", full, n))
        End Function

        Public ReadOnly Property Parent As ShellObject
            Get
                If ParsingName.StartsWith("::") Then Return CType(KnownFolders.Desktop, ShellObject)
                Dim p = Directory.GetParent(ParsingName)
                Return If(p Is Nothing, Nothing, FromParsingName(p.FullName))
            End Get
        End Property

        Public ReadOnly Property Properties As ShellProperties
            Get
                Return New ShellProperties(ParsingName)
            End Get
        End Property

        Public ReadOnly Property Thumbnail As ShellThumbnail
            Get
                Return New ShellThumbnail()
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ShellProperties
        Private ReadOnly path As String
        Friend Sub New(path As String)
            Me.path = path
        End Sub
        Public ReadOnly Property [System] As ShellSystemProperties
            Get
                Return New ShellSystemProperties(path)
            End Get
        End Property
    End Class

    ' Each value is read from the file when asked for.
    Public Class ShellSystemProperties
        Public ReadOnly Property FileExtension As ShellProperty(Of String)
        Public ReadOnly Property FileAttributes As ShellProperty(Of UInteger)
        Public ReadOnly Property ItemTypeText As ShellProperty(Of String)

        Friend Sub New(p As String)
            FileExtension = New ShellProperty(Of String)(Function() Path.GetExtension(p))
            FileAttributes = New ShellProperty(Of UInteger)(Function() CUInt(File.GetAttributes(p)))
            ItemTypeText = New ShellProperty(Of String)(
                Function()
                    If Directory.Exists(p) Then Return "File folder"
                    Dim ext = Path.GetExtension(p)
                    Return If(ext = "", "File", ext.Substring(1).ToUpperInvariant() & " File")
                End Function)
        End Sub
    End Class

    Public Class ShellProperty(Of T)
        Private ReadOnly reader As Func(Of T)
        Friend Sub New(reader As Func(Of T))
            Me.reader = reader
        End Sub
        Public ReadOnly Property Value As T
            Get
                Return reader()
            End Get
        End Property
    End Class

    ' Blank placeholder bitmaps of the usual thumbnail sizes.
    Public Class ShellThumbnail
        Public ReadOnly Property MediumBitmap As Bitmap
            Get
                Return New Bitmap(96, 96)
            End Get
        End Property
        Public ReadOnly Property LargeBitmap As Bitmap
            Get
                Return New Bitmap(256, 256)
            End Get
        End Property
        Public ReadOnly Property ExtraLargeBitmap As Bitmap
            Get
                Return New Bitmap(1024, 1024)
            End Get
        End Property
    End Class

    Public Class ShellObjectCollection
        Private ReadOnly list As New List(Of ShellObject)
        Private ReadOnly onClear As Action

        Friend Sub New(items As IEnumerable(Of ShellObject), Optional onClear As Action = Nothing)
            list.AddRange(items)
            Me.onClear = onClear
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ShellObject
            Get
                Return list(index)
            End Get
        End Property

        Public Function Contains(item As ShellObject) As Boolean
            Return list.Contains(item)
        End Function

        ' Clearing a browser's SelectedItems also deselects its items.
        Public Sub Clear()
            list.Clear()
            If onClear IsNot Nothing Then onClear()
        End Sub
    End Class

End Namespace
