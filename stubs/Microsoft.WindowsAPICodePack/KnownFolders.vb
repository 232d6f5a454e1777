' Stand-in for the Windows API Code Pack known folders, mapped to this machine's folders (XDG user
' folders under $HOME and Environment.GetFolderPath). A folder with no counterpart here has no path
' and a "::{id}" parsing name; such a folder lists nothing.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Microsoft.WindowsAPICodePack.Shell

    Public Interface IKnownFolder
        ReadOnly Property Path As String
        ReadOnly Property PathExists As Boolean
        ReadOnly Property CanonicalName As String
        ReadOnly Property LocalizedName As String
        ReadOnly Property FolderId As Guid
    End Interface

    Friend Class KnownFolder
        Inherits ShellObject
        Implements IKnownFolder

        Public ReadOnly Property Path As String Implements IKnownFolder.Path
        Public ReadOnly Property CanonicalName As String Implements IKnownFolder.CanonicalName
        Public ReadOnly Property LocalizedName As String Implements IKnownFolder.LocalizedName
        Public ReadOnly Property FolderId As Guid Implements IKnownFolder.FolderId

        ' The id is made from the canonical name, so it is the same on every run.
        Friend Sub New(canonical As String, localized As String, path As String, id As Guid)
            MyBase.New(If(path = "", "::{" & id.ToString().ToUpperInvariant() & "}", path), localized)
            Me.Path = path
            CanonicalName = canonical
            LocalizedName = localized
            FolderId = id
        End Sub

        Public ReadOnly Property PathExists As Boolean Implements IKnownFolder.PathExists
            Get
                Return Directory.Exists(Path) OrElse File.Exists(Path)
            End Get
        End Property
    End Class

    Public NotInheritable Class KnownFolders
        Private Shared ReadOnly All As New List(Of IKnownFolder)
        Private Shared ReadOnly Home As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        Private Shared ReadOnly LibrariesPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Libraries")

        Public Shared ReadOnly Desktop As IKnownFolder = Make("Desktop", "Desktop", Xdg("DESKTOP", "Desktop"))
        Public Shared ReadOnly Computer As IKnownFolder = Make("MyComputerFolder", "Computer", Path.GetPathRoot(Home))
        Public Shared ReadOnly Network As IKnownFolder = Make("Network", "Network", "")
        Public Shared ReadOnly UserProfiles As IKnownFolder = Make("UserProfiles", "Users", Path.GetDirectoryName(Home))
        Public Shared ReadOnly Documents As IKnownFolder = Make("Personal", "Documents", Xdg("DOCUMENTS", "Documents"))
        Public Shared ReadOnly Downloads As IKnownFolder = Make("Downloads", "Downloads", Xdg("DOWNLOAD", "Downloads"))
        Public Shared ReadOnly Pictures As IKnownFolder = Make("My Pictures", "Pictures", Xdg("PICTURES", "Pictures"))
        Public Shared ReadOnly Music As IKnownFolder = Make("My Music", "Music", Xdg("MUSIC", "Music"))
        Public Shared ReadOnly Videos As IKnownFolder = Make("My Video", "Videos", Xdg("VIDEOS", "Videos"))
        Public Shared ReadOnly Templates As IKnownFolder = Make("Templates", "Templates", Xdg("TEMPLATES", "Templates"))
        Public Shared ReadOnly PublicPictures As IKnownFolder = Make("CommonPictures", "Public Pictures", Path.Combine(Xdg("PUBLICSHARE", "Public"), "Pictures"))
        Public Shared ReadOnly PublicMusic As IKnownFolder = Make("CommonMusic", "Public Music", Path.Combine(Xdg("PUBLICSHARE", "Public"), "Music"))
        Public Shared ReadOnly PublicVideos As IKnownFolder = Make("CommonVideo", "Public Videos", Path.Combine(Xdg("PUBLICSHARE", "Public"), "Videos"))
        Public Shared ReadOnly Playlists As IKnownFolder = Make("Playlists", "Playlists", Path.Combine(Xdg("MUSIC", "Music"), "Playlists"))
        Public Shared ReadOnly Libraries As IKnownFolder = Make("Libraries", "Libraries", LibrariesPath)
        Public Shared ReadOnly DocumentsLibrary As IKnownFolder = Make("DocumentsLibrary", "Documents", Path.Combine(LibrariesPath, "Documents.library-ms"))
        Public Shared ReadOnly PicturesLibrary As IKnownFolder = Make("PicturesLibrary", "Pictures", Path.Combine(LibrariesPath, "Pictures.library-ms"))
        Public Shared ReadOnly MusicLibrary As IKnownFolder = Make("MusicLibrary", "Music", Path.Combine(LibrariesPath, "Music.library-ms"))
        Public Shared ReadOnly VideosLibrary As IKnownFolder = Make("VideosLibrary", "Videos", Path.Combine(LibrariesPath, "Videos.library-ms"))
        Public Shared ReadOnly RecycleBin As IKnownFolder = Make("RecycleBin", "Recycle Bin", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Trash", "files"))
        Public Shared ReadOnly Contacts As IKnownFolder = Make("Contacts", "Contacts", Path.Combine(Home, "Contacts"))
        Public Shared ReadOnly Ringtones As IKnownFolder = Make("Ringtones", "Ringtones", "")
        Public Shared ReadOnly Games As IKnownFolder = Make("Games", "Games", "")
        Public Shared ReadOnly Favorites As IKnownFolder = Make("Favorites", "Favorites", Environment.GetFolderPath(Environment.SpecialFolder.Favorites))
        Public Shared ReadOnly Cookies As IKnownFolder = Make("Cookies", "Cookies", Environment.GetFolderPath(Environment.SpecialFolder.Cookies))
        Public Shared ReadOnly History As IKnownFolder = Make("History", "History", Environment.GetFolderPath(Environment.SpecialFolder.History))
        Public Shared ReadOnly CDBurning As IKnownFolder = Make("CD Burning", "CD Burning", Environment.GetFolderPath(Environment.SpecialFolder.CDBurning))

        Private Shared Function Make(canonical As String, localized As String, folder As String) As IKnownFolder
            Dim id As New Guid(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(canonical)))
            Dim k As New KnownFolder(canonical, localized, folder, id)
            All.Add(k)
            Return k
        End Function

        ' An XDG user folder from ~/.config/user-dirs.dirs, else the usual folder under $HOME.
        Private Shared Function Xdg(key As String, fallback As String) As String
            Dim dirs = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "user-dirs.dirs")
            If File.Exists(dirs) Then
                For Each line In File.ReadAllLines(dirs)
                    If line.StartsWith("XDG_" & key & "_DIR=") Then
                        Return line.Substring(line.IndexOf("="c) + 1).Trim(""""c).Replace("$HOME", Home)
                    End If
                Next
            End If
            Return Path.Combine(Home, fallback)
        End Function

        Friend Shared Function Find(parsingName As String) As IKnownFolder
            Return All.Find(Function(k) CType(k, ShellObject).ParsingName = parsingName)
        End Function
    End Class

    Public NotInheritable Class KnownFolderHelper
        ' The known folder with this parsing name, or Nothing when the name is no known folder.
        Public Shared Function FromParsingName(parsingName As String) As IKnownFolder
            Return KnownFolders.Find(parsingName)
        End Function
    End Class

End Namespace
