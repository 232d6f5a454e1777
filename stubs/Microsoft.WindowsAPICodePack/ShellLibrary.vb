' Stand-in for the Windows API Code Pack shell libraries. A library is a plain text file
' <name>.library-ms in the Libraries known folder: one folder path a line, the first being the
' default save folder, and a line "#pinned" when it is pinned to the navigation pane.
Imports System.IO
Imports System.Windows.Forms

Namespace Microsoft.WindowsAPICodePack.Shell

    Public Class ShellLibrary
        Private Const PinnedLine As String = "#pinned"
        Private ReadOnly libFile As String
        Private ReadOnly isReadOnly As Boolean
        Private ReadOnly folders As New List(Of String)

        Public Property IsPinnedToNavigationPane As Boolean

        ' Creates the library; an existing one is replaced only when overwrite is True.
        Public Sub New(libraryName As String, overwrite As Boolean)
            libFile = FileOf(libraryName)
            If File.Exists(libFile) AndAlso Not overwrite Then Throw New IOException("Library already exists: " & libraryName)
            Directory.CreateDirectory(Path.GetDirectoryName(libFile))
            Save()
        End Sub

        Private Sub New(libraryName As String, isReadOnly As Boolean, lines As String())
            libFile = FileOf(libraryName)
            Me.isReadOnly = isReadOnly
            For Each line In lines
                If line = PinnedLine Then
                    IsPinnedToNavigationPane = True
                ElseIf line <> "" Then
                    folders.Add(line)
                End If
            Next
        End Sub

        Public Shared Function Load(libraryName As String, isReadOnly As Boolean) As ShellLibrary
            Return New ShellLibrary(libraryName, isReadOnly, File.ReadAllLines(FileOf(libraryName)))
        End Function

        Private Shared Function FileOf(libraryName As String) As String
            Return Path.Combine(KnownFolders.Libraries.Path, libraryName & ".library-ms")
        End Function

        Friend Shared Function FoldersOf(libraryFile As String) As String()
            Return Array.FindAll(File.ReadAllLines(libraryFile), Function(l) l <> "" AndAlso l <> PinnedLine)
        End Function

        Public ReadOnly Property DefaultSaveFolder As String
            Get
                Return If(folders.Count = 0, "", folders(0))
            End Get
        End Property

        Public Function Contains(folderPath As String) As Boolean
            Return folders.Contains(Norm(folderPath))
        End Function

        Public Sub Add(folderPath As String)
            If Not Directory.Exists(folderPath) Then Throw New DirectoryNotFoundException(folderPath)
            If Not Contains(folderPath) Then folders.Add(Norm(folderPath))
        End Sub

        Public Function Remove(folderPath As String) As Boolean
            Return folders.Remove(Norm(folderPath))
        End Function

        ' Writes the changes back to the library file unless it was loaded read-only.
        Public Sub Close()
            If Not isReadOnly Then Save()
        End Sub

        Private Sub Save()
            Dim lines As New List(Of String)(folders)
            If IsPinnedToNavigationPane Then lines.Insert(0, PinnedLine)
            File.WriteAllLines(libFile, lines)
        End Sub

        Private Shared Function Norm(folderPath As String) As String
            Dim full = Path.GetFullPath(folderPath)
            Return If(full.Length > 1, full.TrimEnd(Path.DirectorySeparatorChar), full)
        End Function

        ' A plain dialog: the library's folders one a line; on OK the existing ones are saved.
        ' The window handle and allowAllLocations are not used here.
        Public Shared Function ShowManageLibraryUI(libraryName As String, windowHandle As IntPtr, title As String, instruction As String, allowAllLocations As Boolean) As DialogResult
            Dim lib1 = Load(libraryName, False)
            Using f As New Form(), box As New TextBox(), ok As New Button(), tip As New Label()
                f.Text = title : f.Size = New Drawing.Size(480, 320)
                tip.Text = If(instruction = "", "Folders of the library, one a line:", instruction) : tip.Dock = DockStyle.Top
                box.Multiline = True : box.ScrollBars = ScrollBars.Both : box.Dock = DockStyle.Fill
                box.Lines = lib1.folders.ToArray()
                ok.Text = "OK" : ok.DialogResult = DialogResult.OK : ok.Dock = DockStyle.Bottom
                f.Controls.AddRange(New Control() {box, tip, ok})
                Dim result = f.ShowDialog()
                If result = DialogResult.OK Then
                    lib1.folders.Clear()
                    For Each line In box.Lines
                        If Directory.Exists(line.Trim()) Then lib1.Add(line.Trim())
                    Next
                    lib1.Close()
                End If
                Return result
            End Using
        End Function
    End Class

End Namespace
