' Manages Windows shell libraries through the Windows API Code Pack: it reads a library's default
' save folder, adds and removes folders, creates and deletes libraries and opens the manage
' dialog. Each per-library method first turns a path under the known Libraries folder into a bare
' library name with GetLibName, then loads that library writable, changes it and closes it. Folder
' lists come from the shared collections cFoldersCol and cFilesCol, so they must be filled before
' AddFolder or DeleteFolderFromLibrary runs. Outcomes go out through RaiseMyEvent, and the Success
' event fires in Finally only while the return flag is still True.
Option Compare Text

Imports System.IO
Imports Microsoft.WindowsAPICodePack.Shell
Imports ValraBex
Imports ValraBex.Helper
Imports ValraBex.SoftFunctions
Imports ValraBex.DataRoutines

Public Class Libraries
    Public Function GetDefaultSaveLocation(vLibraryPath As String) As String
        ' Any failure here, such as a name that loads no library, is skipped, so the function then
        ' returns Nothing instead of raising.
        On Error Resume Next
        Dim cShellLibrary As Microsoft.WindowsAPICodePack.Shell.ShellLibrary
        Dim vValue As String
        Dim vLibName As String

        vLibName = GetLibName(vLibraryPath)
        ' The False argument opens the library writable, the same way every other method here
        ' loads it.
        cShellLibrary = Microsoft.WindowsAPICodePack.Shell.ShellLibrary.Load(vLibName, False)

        vValue = cShellLibrary.DefaultSaveFolder
        cShellLibrary.Close()

        GetDefaultSaveLocation = vValue

    End Function

    Public Function AddFolder(vLibraryPath As String) As Boolean
        Dim xK As Integer

        Dim cShellLibrary As Microsoft.WindowsAPICodePack.Shell.ShellLibrary
        Dim vLibName As String

        Dim vDestinationFolder As String = ""
        AddFolder = True

        Try

            vLibName = GetLibName(vLibraryPath)

            cShellLibrary = Microsoft.WindowsAPICodePack.Shell.ShellLibrary.Load(vLibName, False)

            ' The collection is read 1-based, from 1 to Count, so it behaves like a VB Collection
            ' rather than a zero-based list.
            For xK = 1 To cFoldersCol.Count
                vDestinationFolder = cFoldersCol(xK)

                ' The Contains check stops a folder already in the library from being added a
                ' second time.
                If cShellLibrary.Contains(vDestinationFolder) = False Then
                    cShellLibrary.Add(vDestinationFolder)
                End If

            Next

            cShellLibrary.Close()

        Catch ex As Exception
            AddFolder = False
            RaiseMyEvent(Messkeys.Main, ConnectionTypes.Information, SI(Messkeys.Main, 74), ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            ' Only the last folder taken from cFoldersCol appears in the success message, even
            ' when several were added.
            If AddFolder Then

                RaiseMyEvent(Messkeys.Main, ConnectionTypes.Success, SI(Messkeys.Folders, 104), vDestinationFolder, 0, "", "", "", "", 0, 0)
            Else
            End If
        End Try

    End Function
    Public Function DeleteFolderFromLibrary(vLibraryPath As String) As Boolean
        Dim vDestinationFolder As String = ""
        Dim xK As Integer

        Dim cShellLibrary As Microsoft.WindowsAPICodePack.Shell.ShellLibrary
        Dim vLibName As String

        Dim larrARRAY As ArrayList

        DeleteFolderFromLibrary = True

        Try

            ' Paths outside the known Libraries folder are turned down with a message before any
            ' library is loaded.
            If IsLibraryPath(vLibraryPath) = False Then
                SoftFunctions.Message(Messkeys.Folders, 103, 0, 0, MsgBoxStyle.Exclamation, 0)
                DeleteFolderFromLibrary = False
                Exit Function
            Else
            End If

            RaiseMyEvent(Messkeys.Main, ConnectionTypes.Information, SI(Messkeys.Libraries, 89), 0, 0, "", "", "", "", 0, 0)

            vLibName = GetLibName(vLibraryPath)

            cShellLibrary = Microsoft.WindowsAPICodePack.Shell.ShellLibrary.Load(vLibName, False)
            larrARRAY = New ArrayList

            For xK = 1 To cFilesCol.Count
                vDestinationFolder = cFilesCol(xK)

                ' A file entry is reduced to its parent folder. Example: C:\A\x.txt becomes C:\A.
                If Folders.IsFolder(vDestinationFolder) = False Then
                    vDestinationFolder = My.Computer.FileSystem.GetParentPath(vDestinationFolder)
                End If

                ' larrARRAY records folders already handled, so two files in C:\A lead to one
                ' Remove of C:\A. The result then holds the Remove outcome of the last distinct
                ' folder.
                If larrARRAY.Contains(vDestinationFolder) = False Then
                    DeleteFolderFromLibrary = cShellLibrary.Remove(vDestinationFolder)

                    larrARRAY.Add(vDestinationFolder)
                End If
            Next

            cShellLibrary.Close()

            larrARRAY = Nothing

        Catch ex As Exception
            DeleteFolderFromLibrary = False
            ' The failure message names the folder being handled when the exception was thrown.
            RaiseMyEvent(Messkeys.Main, ConnectionTypes.Failure, SI(Messkeys.Libraries, 3) & " - " & Path.GetFileName(vDestinationFolder), ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            If DeleteFolderFromLibrary Then
                RaiseMyEvent(Messkeys.Main, ConnectionTypes.Success, SI(Messkeys.General, 134), 0, 0, "", "", "", "", 0, 0)
            Else
            End If

        End Try

    End Function

    Public Shared Function IsLibraryPath(vPath As String) As Boolean
        On Error Resume Next

        Dim vLibrariesPath As String


        vLibrariesPath = Microsoft.WindowsAPICodePack.Shell.KnownFolders.Libraries.Path

        ' If vPath is Nothing, the error is skipped and the function keeps its default result of
        ' False.
        If vPath.StartsWith(vLibrariesPath) Then
            IsLibraryPath = True
        Else
        End If
    End Function

    Public Shared Function GetLibraryPath() As String
        On Error Resume Next

        ' If the known-folder lookup fails, the error is skipped and the result is Nothing.
        GetLibraryPath = Microsoft.WindowsAPICodePack.Shell.KnownFolders.Libraries.Path
    End Function

    Public Function CreateLibrary() As Boolean
        Dim vNewName As String = ""

        Dim cShellLibrary As Microsoft.WindowsAPICodePack.Shell.ShellLibrary

        CreateLibrary = True

        SoftFunctions.SetInputDialog(SoftName, SI(Messkeys.Libraries, 168), "", False, 0, 0)

        ' Cancelling the prompt returns False without raising any event.
        If InputDialogSet.Accepted Then
            vNewName = InputDialogSet.UserAnswer
        Else
            Return False
        End If

        Try
            ' The second argument asks the constructor not to overwrite, so an existing name
            ' throws and ends up as the Failure event.
            cShellLibrary = New Microsoft.WindowsAPICodePack.Shell.ShellLibrary(vNewName, False)
            cShellLibrary.IsPinnedToNavigationPane = True
            cShellLibrary.Close()
        Catch ex As Exception
            CreateLibrary = False
            RaiseMyEvent(Messkeys.Main, ConnectionTypes.Failure, SI(Messkeys.General, 11), ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            If CreateLibrary Then
                RaiseMyEvent(Messkeys.Main, ConnectionTypes.Success, SI(Messkeys.Libraries, 166), vNewName, 0, "", "", "", "", 0, 0)
            Else
            End If
        End Try

    End Function

    Public Function DeleteLibrary(SelectedLib As ShellFileInfo) As Boolean
        Dim vLibName As String
        Dim vRemovedLib As String

        DeleteLibrary = True

        vLibName = GetLibName(SelectedLib.Path)

        ' Option Compare Text makes this match case-insensitive, so "music" gets the built-in
        ' warning too. Both prompts default to No.
        Select Case vLibName
            Case "Music", "Audio", "Video", "Documents", "Pictures"
                If SoftFunctions.Message(Messkeys.Libraries, 170, 169, vLibName, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, 0) = vbNo Then
                    Return False
                End If

            Case Else
                If SoftFunctions.Message(Messkeys.Libraries, 169, vLibName, 0, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, 0) = vbNo Then
                    Return False
                End If
        End Select

        Try
            ' Deleting the .library-ms file removes the library. File.Delete does not throw for a
            ' missing file, so an unknown name still reports success.
            vRemovedLib = Path.Combine(KnownFolders.Libraries.Path, vLibName & ".library-ms")
            File.Delete(vRemovedLib)
        Catch ex As Exception
            DeleteLibrary = False
            RaiseMyEvent(Messkeys.Main, ConnectionTypes.Failure, SI(Messkeys.General, 11), ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            If DeleteLibrary Then
                RaiseMyEvent(Messkeys.Main, ConnectionTypes.Success, SI(Messkeys.Libraries, 167), vLibName, 0, "", "", "", "", 0, 0)
            Else
            End If
        End Try
    End Function

    Public Sub ShowUI(vPath As String)
        On Error Resume Next

        Dim vLibName As String
        vLibName = GetLibName(vPath)

        ' An empty name, for example from a path that is not a library file, raises message 102
        ' and opens no dialog.
        If vLibName = "" Then
            RaiseMyEvent(Messkeys.Folders, ConnectionTypes.Information, 102, 0, 0, "", "", "", "", 0, 0)
            Exit Sub
        End If

        ' The dialog is owned by ProcessorHwnd and uses the library name as its title.
        Microsoft.WindowsAPICodePack.Shell.ShellLibrary.ShowManageLibraryUI(vLibName, ProcessorHwnd, vLibName, "", True)
    End Sub

    Private Function GetLibName(vPath As String) As String
        On Error Resume Next

        Dim vStr As String
        Dim vChar1 As String
        Dim vChar2 As String

        ' Prefixing the marker lets the name be cut out between two markers. Example:
        ' "<Libraries>\Music.library-ms" becomes "library-ms\Music.library-ms", then
        ' "library-msMusic.library-ms" once every \ and / is removed.
        vStr = "library-ms" & vPath.Replace(KnownFolders.Libraries.Path, "")
        ' Subfolders merge into the name. Example: "<Libraries>\Sub\X.library-ms" becomes
        ' "library-msSubX.library-ms".
        vStr = vStr.Replace("\", "").Replace("/", "")

        vChar1 = "library-ms"
        vChar2 = ".library-ms"

        GetLibName = BetweenChars(vStr, vChar1, vChar2)

    End Function
End Class
