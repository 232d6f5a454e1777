' Creates and checks folders. CreateNewFolder asks IsAccessible whether the base folder can be
' used, steers creation away from the Libraries root on Windows 7, and reports the outcome through
' Helper.RaiseMyEvent. IfDirDontExistCreate makes sure the folder part of a path exists. IsFolder
' decides whether a path names a directory by combining the shell API with file system checks.
' IsPermission reads a folder's access rules and leaves its reason in ActionState.ReturnString.
' Option Compare Text makes string = and Select Case comparisons case-insensitive in this file.
Option Compare Text
Imports System.IO
Imports Microsoft.WindowsAPICodePack.Shell
Imports ValraBex
Imports ValraBex.Helper

Partial Public Class Folders

    ''' <summary>
    ''' IsFolder uses this Ansi shell helper and treats a non-zero result as a directory.
    ''' </summary>
    Private Declare Ansi Function PathIsDirectory Lib "shlwapi" Alias "PathIsDirectoryA" (ByVal pszPath As String) As Integer

    ''' <summary>
    ''' Succes, Proceed and ReturnString are set only when the new directory is seen on disk
    ''' afterwards. Early exits return RetStruct with those fields untouched. Under On Error Resume
    ''' Next, a failing call moves on to the next statement instead of throwing.
    ''' </summary>
    Public Shared Function CreateNewFolder(BaseFolderPath As String) As ActionResults
        On Error Resume Next
        Dim RetStruct As New ActionResults
        Dim RFT As String = IO.Path.Combine(BaseFolderPath, "New Folder")
        Dim newFolder As String = Files.MiscFileRoutines.IncDirName(RFT)
        ' Passing True lets IsAccessible show messages and offer to create a missing base folder
        ' before anything else happens.
        If IsAccessible(BaseFolderPath, True) = False Then Return RetStruct
        If SystemProcs.MyComputer.OS = SystemProcs.MyComputer.KomputerSystem.Win7 Then
            If Libraries.IsLibraryPath(BaseFolderPath) Then
                ' At the Libraries root the user is asked whether to create a library instead. A
                ' No answer returns without creating anything. After a Yes, execution still
                ' continues to the CreateDirectory step below.
                If BaseFolderPath.Equals(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Libraries.Path) Then
                    If SoftFunctions.Message(Messkeys.NewFolder, 193, 194, 0, vbYesNo + vbInformation + vbDefaultButton2, 0) = vbYes Then
                        With New Libraries : .CreateLibrary() : End With
                    Else
                        Return RetStruct
                    End If
                Else
                    With New Libraries
                        ' Inside a library, GetDefaultSaveLocation supplies the path to use. If
                        ' that path is the Libraries root itself, the user is informed and nothing
                        ' is created.
                        newFolder = .GetDefaultSaveLocation(newFolder)
                    End With
                    If newFolder.Equals(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Libraries.Path) Then
                        SoftFunctions.Message(Messkeys.NewFolder, 193, 196, 197, vbInformation, 0)
                        Return RetStruct
                    End If
                End If
            End If
        End If

        ' Success is judged by DirectoryExists afterwards, not by the call itself, because On
        ' Error Resume Next swallows any error CreateDirectory raises.
        My.Computer.FileSystem.CreateDirectory(newFolder)
        If My.Computer.FileSystem.DirectoryExists(newFolder) Then
            Call Helper.RaiseMyEvent(Messkeys.NewFolder, ConnectionTypes.Information, SoftFunctions.SI(Messkeys.NewFolder, 71), newFolder, 0, "", "", "", "", 0, 0)
            RetStruct.Succes = True
            RetStruct.Proceed = True
            RetStruct.ReturnString = newFolder
            CreateNewFolder = RetStruct
            Exit Function
        Else
            Call Helper.RaiseMyEvent(Messkeys.NewFolder, ConnectionTypes.Information, SoftFunctions.SI(Messkeys.NewFolder, 74), newFolder, 0, "", "", "", "", 0, 0)
        End If

    End Function

    ''' <summary>
    ''' Returns the directory that now exists for FilePath, or an empty string after raising an
    ''' error event. A path with an extension is treated as a file and its parent is used, so
    ''' C:\a\b.txt gives C:\a while C:\a\b is used as it is.
    ''' </summary>
    Public Shared Function IfDirDontExistCreate(FilePath As String) As String
        Dim r As String = FilePath
        Try
            If System.IO.Path.HasExtension(FilePath) Then
                r = System.IO.Path.GetDirectoryName(FilePath)
            Else
                r = FilePath
            End If
            If Not My.Computer.FileSystem.DirectoryExists(r) Then
                ' If a file without an extension already holds that name, the folder is created
                ' under a name from IncFileName instead, and that changed path is what gets
                ' returned.
                If My.Computer.FileSystem.FileExists(r) And System.IO.Path.HasExtension(r) = False Then
                    r = Files.MiscFileRoutines.IncFileName(r)
                    My.Computer.FileSystem.CreateDirectory(r)
                Else
                    My.Computer.FileSystem.CreateDirectory(r)
                End If
            End If
        Catch ex As Exception
            Call Helper.RaiseMyEvent(Messkeys.NewFolder, ConnectionTypes.Errors, 193, ex.Message, 0, "", "", "", "", 0, 0)
            r = ""
        End Try
        IfDirDontExistCreate = r
    End Function

    ''' <summary>
    ''' Every bare Exit Function leaves the default False. Archive extensions are refused before any
    ''' disk access, and shell namespace paths beginning with ::{ are accepted unchecked.
    ''' </summary>
    Public Shared Function IsFolder(vPath As String) As Boolean
        On Error Resume Next
        Select Case LCase(System.IO.Path.GetExtension(vPath))
            Case ".zip", ".cab", ".tib", ".tar"
                Exit Function
        End Select
        If vPath.StartsWith("::{") Then IsFolder = True : Exit Function
        ' A UNC path is accepted when either the shell API check or DirectoryExists succeeds.
        ' Otherwise it is False.
        If vPath.StartsWith("\\") Then
            If PathIsDirectory(vPath) = 1 Then Return True
            If My.Computer.FileSystem.DirectoryExists(vPath) Then IsFolder = True : Exit Function
            IsFolder = False : Exit Function
        Else
            If PathIsDirectory(vPath) Then IsFolder = True : Exit Function
            ' A local path with an extension can only be accepted by the shell API check.
            ' DirectoryExists is consulted only for paths without an extension.
            If Not System.IO.Path.HasExtension(vPath) Then
                If My.Computer.FileSystem.DirectoryExists(vPath) Then IsFolder = True
            End If
        End If
    End Function

    ''' <summary>
    ''' With GiveErrorInfo the function shows messages and, for a missing local folder, offers to
    ''' create it. Without it, a local path is accessible exactly when DirectoryExists is true. An
    ''' empty path is False and a ::{ namespace path is True.
    ''' </summary>
    Public Shared Function IsAccessible(vPath As String, Optional GiveErrorInfo As Boolean = True) As Boolean
        On Error Resume Next
        If vPath = "" Then Return False
        If vPath.StartsWith("\\") Then
            ' A UNC path needs an available network and an existing directory. Creating the
            ' directory is never offered for UNC paths.
            If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable = False Then
                If GiveErrorInfo Then Call SoftFunctions.Message(Messkeys.NewFolder, 6, 0, 0, vbInformation, 0)
                Return False
            End If
            If Not IO.Directory.Exists(vPath) Then
                If GiveErrorInfo Then Call SoftFunctions.Message(Messkeys.NewFolder, 4, vPath, 0, vbInformation, 0)
                Return False
            Else
                Return True
            End If
        ElseIf vPath.StartsWith("::{") Then
            Return True
        End If


        ' The drive type is read from the path root. Unknown drives, drives with no root
        ' directory, and CD-ROM drives are all refused with a message.
        Dim dri As IO.DriveInfo = New DriveInfo(System.IO.Path.GetPathRoot(vPath))
        If dri Is Nothing Then
            If GiveErrorInfo Then Call SoftFunctions.Message(Messkeys.NewFolder, 74, vPath, 0, vbCritical, 0)
            Return False

        End If

        Select Case dri.DriveType
            Case DriveType.Unknown, DriveType.NoRootDirectory
                If GiveErrorInfo Then Call SoftFunctions.Message(Messkeys.NewFolder, 74, vPath, 0, vbCritical, 0)
                Return False
            Case DriveType.CDRom
                If GiveErrorInfo Then Call SoftFunctions.Message(Messkeys.ErrorsMSG, 103, 104, 0, vbInformation, 0)
                Return False
            Case Else
                If GiveErrorInfo Then
                    If Not My.Computer.FileSystem.DirectoryExists(vPath) Then
                        If SystemProcs.MyComputer.OS = SystemProcs.MyComputer.KomputerSystem.Win7 Then
                            Dim fol As String = Microsoft.WindowsAPICodePack.Shell.KnownFolders.Libraries.Path
                            ' On Windows 7 a missing path under the Libraries folder is accepted
                            ' without asking the user.
                            If vPath.StartsWith(fol) Then
                                Return True
                            End If
                        End If

                        If SoftFunctions.Message(Messkeys.NewFolder, 119, vPath, 120, vbInformation + vbYesNo, 0) = vbNo Then
                            Return False
                        Else
                            ' On a Yes answer the folder is created and control falls through to
                            ' the final Return True.
                            My.Computer.FileSystem.CreateDirectory(vPath)
                        End If
                    End If
                Else : Return My.Computer.FileSystem.DirectoryExists(vPath)
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Reads both explicit and inherited rules as NTAccount identities and returns True as soon as
    ''' any rule is of type Allow, whatever its identity or rights. Any exception gives False.
    ''' </summary>
    Public Shared Function IsPermission(vFolder As String) As Boolean
        ' ActionState.ReturnString is shared state. It starts with this default text, is
        ' overwritten by an exception message on failure, and is sent in the error event whenever
        ' the result is False.
        ActionState.ReturnString = "Unauthorized Access"
        Dim allowed As Boolean = False
        Try
            Dim acl As System.Security.AccessControl.AuthorizationRuleCollection _
                = System.IO.Directory.GetAccessControl(vFolder).GetAccessRules( _
                    True, _
                    True, _
                    GetType(System.Security.Principal.NTAccount))
            ' An empty rule collection leaves allowed False, which raises the error event with the
            ' default text.
            If acl.Count > 0 Then
                Dim ar As System.Security.AccessControl.FileSystemAccessRule
                For Each ar In acl
                    If ar.AccessControlType.Equals( _
                        System.Security.AccessControl.AccessControlType.Allow) Then
                        allowed = True
                        Exit For
                    End If
                Next ar
            End If
        Catch ex As System.UnauthorizedAccessException
            allowed = False
            ActionState.ReturnString = ex.Message
        Catch ex As Exception
            allowed = False
            ActionState.ReturnString = ex.Message
        End Try
        If allowed = False Then
            Call Helper.RaiseMyEvent(Messkeys.NewFolder, ConnectionTypes.Errors, 150, ActionState.ReturnString, 0, "", "", "", "", 0, 0)
        End If
        Return allowed
    End Function
End Class
