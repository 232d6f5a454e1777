' Encrypts and decrypts files, text and byte arrays through Shared entry points that all follow
' the same order: load options, read or build a header, get and check a password, then pass the
' work to a new Executors instance chosen by the processing method. A header whose Proceed flag is
' false ends the call before any prompt. An empty password is asked for by raising an AskInput
' event, and the answer is read back from the shared SaltStr. Array and text results pass through
' the shared FileByte buffer, so calls that use it must not overlap. With Option Compare Text,
' string comparisons here ignore case, including the check for "cancel".
Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports ValraBex.Helper
Imports ValraBex.SoftFunctions

Namespace Cryptography
''' <summary>
''' Every member is Shared, so the state these methods touch, such as FileByte, SaltStr and
''' ScanResponse, is common to all callers and not held per object.
''' </summary>
Public Class Cryptography
    Inherits CryptographyHelper

#Region "File Process Functions"


    Shared Function CheckEncryptedToOpen(ByVal vFile As String, ByVal FileMehod As FileProcessingMethod, Optional ByVal RedirectPath As String = "") As FileCryptStatus
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Read the header of the file and check it                                '
        'if the encryption header exists                                         '
        'it means is an encrypted file                                           '
        'So show user a dialog to enter the password for decrypt the file        '
        'else the file is opened with its original content                       '
        'only used in simple files opening to view or edit for the first time    '
        'this function return a structure with the output path,                  '
        'the encrypted flag and the flag status if the file is ready to open     '
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        On Error Resume Next
        Dim vHeader As HeaderInfo
        Dim FileStatus As FileCryptStatus
        ' OutPath starts as the input path, and nothing later in this method changes it.
        FileStatus.OutPath = vFile

        ''thank of the speed we will directly read the file header
        ''rather than using reading from the open connection
        vHeader = ReadHeader(vFile, CryptoStreamMode.Read, False, False)
        If vHeader.Existing Then
            FileStatus.IsEncrypted = True
            ' The empty password makes FileDecrypting prompt the user. CheckHeader False makes it
            ' reuse the header just read instead of reading the file again. OnlyForViewing True
            ' only matters in the file-to-file mode.
            Dim DialogRes = FileDecrypting(vFile:=vFile,
                                            vPass:="",
                                            FileMehod:=FileMehod,
                                            CheckHeader:=False,
                                            vHeader:=vHeader,
                                            GiveMess:=True,
                                            GiveInfo:=False,
                                            RedirectPath:=RedirectPath,
                                            QuiteAction:=False,
                                            OnlyForViewing:=True)
            ' If the prompt is cancelled or CheckPass rejects the password, FileDecrypting returns
            ' its result before any executor runs, and that result's Succes is what ProceedToOpen
            ' takes.
            FileStatus.ProceedToOpen = DialogRes.Succes
        Else
            ' A plain file needs no decrypted bytes, so the shared buffer is emptied and bytes
            ' left by an earlier call are not taken as this file's content.
            FileByte = Nothing
            FileStatus.IsEncrypted = False
            FileStatus.ProceedToOpen = True
        End If
        Return FileStatus
    End Function

    ''' <summary>
    ''' Encrypts a file into FileByte, into another file, or into Latin-1 text, as FileMehod
    ''' selects. The header written comes from the options as version 4 when UseDefaultOptions is
    ''' set, and otherwise from vHeader, which this method only reads.
    ''' </summary>
    Shared Function FileEncrypting(vFile As String,
        vPass As String,
        UseDefaultOptions As Boolean,
        FileMehod As FileProcessingMethod,
        RedirectPath As String,
        ByRef vHeader As HeaderInfo,
        QuiteAction As Boolean) As ActionResults
        On Error Resume Next
        LoadOptions()

        Dim Proceed As New ActionResults
        ' The two flags passed to ReadHeader are always opposite values taken from QuiteAction.
        Dim NewHeader As HeaderInfo = ReadHeader(vFile, CryptoStreamMode.Write, Not QuiteAction, QuiteAction)
        ' Only Proceed is used from the header read out of the file; the next step replaces the
        ' whole header.
        If Not NewHeader.Proceed Then Return Proceed
        If UseDefaultOptions Then
            NewHeader = GetHeaderFromOptions(4)
        Else
            NewHeader = vHeader
        End If
        ' An empty password is requested by clearing SaltStr and raising AskInput, and the
        ' handler's answer is read back from SaltStr. Because of Option Compare Text, an answer of
        ' "Cancel" or "CANCEL" also aborts.
        If vPass = "" Then
            SaltStr = ""
            RaiseMyEvent(Messkeys.AskInput, ConnectionTypes.AskInputBox, 0, 0, 0, "", "", "", "pass", 0, 0)
            If SaltStr = "cancel" Then
                Return Proceed
            Else
                vPass = SaltStr
            End If
        End If

        ' CheckPass raises its own error messages, so this line only needs to return the result
        ' object untouched.
        If Not CheckPass(vPass) Then Return Proceed

        Dim CryptInstance As New Executors
        ' A FileMehod outside these three cases matches nothing, and the untouched Proceed is
        ' returned.
        Select Case FileMehod
            Case FileProcessingMethod.FileToArray
                Proceed = CryptInstance.EncryptFileToArray(vFile, vPass, NewHeader)
            Case FileProcessingMethod.FileToFile
                Proceed = CryptInstance.CryptographyFileToFile(vFile, vPass, CryptoStreamMode.Write, False, NewHeader,
                                                                RedirectPath, False)
            Case FileProcessingMethod.FileToText
                ' The encrypted bytes arrive in the shared FileByte and are returned as Latin-1
                ' text, one character per byte, as TextDecrypting reads them back. The buffer is
                ' then cleared so the next call starts empty.
                Dim ProceedToConvert = CryptInstance.EncryptFileToArray(vFile, vPass, NewHeader)
                If ProceedToConvert.Succes Then
                    Proceed.Succes = True
                    Proceed.ReturnString = System.Text.Encoding.GetEncoding(28591).GetString(FileByte)
                    FileByte = Nothing
                    Return Proceed
                Else
                    Return Proceed
                End If
        End Select
        CryptInstance = Nothing
        Return Proceed
    End Function

    ''' <summary>
    ''' CheckHeader chooses between reading the header from vFile here and taking the one the caller
    ''' passes in. CheckEncryptedToOpen uses the second way to hand over the header it already read.
    ''' </summary>
    Shared Function FileDecrypting(vFile As String, vPass As String, FileMehod As FileProcessingMethod, CheckHeader As Boolean, vHeader As HeaderInfo, GiveMess As Boolean,
                                    GiveInfo As Boolean, RedirectPath As String, QuiteAction As Boolean, OnlyForViewing As Boolean) As ActionResults
        On Error Resume Next
        LoadOptions()

        Dim Proceed As New ActionResults
        Dim NewHeader As HeaderInfo
        If CheckHeader Then
            NewHeader = ReadHeader(vFile, CryptoStreamMode.Read, True, False)
        Else
            NewHeader = vHeader
        End If
        ' A header that cannot proceed ends the call before the user is asked for a password.
        If Not NewHeader.Proceed Then Return Proceed
        ' Same prompt sequence as in FileEncrypting, with SaltStr as the channel for the answer.
        If vPass = "" Then
            SaltStr = ""
            RaiseMyEvent(Messkeys.AskInput, ConnectionTypes.AskInputBox, 0, 0, 0, "", "", "", "pass", 0, 0)
            If SaltStr = "cancel" Then
                Return Proceed
            Else
                vPass = SaltStr
            End If
        End If

        If Not CheckPass(vPass) Then Return Proceed

        Dim DecryptInstance As New Executors
        Select Case FileMehod
            Case FileProcessingMethod.FileToArray
                Proceed = DecryptInstance.DecryptFileToArray(vFile, vPass, NewHeader)
            Case FileProcessingMethod.FileToFile
                ' OnlyForViewing is passed on only in this mode; the array and text modes ignore
                ' it.
                Proceed = DecryptInstance.CryptographyFileToFile(vFile, vPass, CryptoStreamMode.Read,
                                                                    False, NewHeader, RedirectPath, OnlyForViewing)
            Case FileProcessingMethod.FileToText
                Dim ProceedToConvert = DecryptInstance.DecryptFileToArray(vFile, vPass, NewHeader)
                If ProceedToConvert.Succes Then
                    Proceed.Succes = True
                    ' Decrypted bytes are read as UTF-8, while FileEncrypting's text output uses
                    ' Latin-1. Plaintext bytes that are not valid UTF-8 therefore come back as
                    ' replacement characters in ReturnString.
                    Proceed.ReturnString = System.Text.Encoding.UTF8.GetString(FileByte)
                    FileByte = Nothing
                    Return Proceed
                Else
                    Return Proceed
                End If
        End Select
        DecryptInstance = Nothing
        Return Proceed
    End Function

    ''' <summary>
    ''' Builds a header from OPT's algorithm, hash and key size. Each public entry point calls
    ''' LoadOptions before it reaches this method.
    ''' </summary>
    Private Shared Function GetHeaderFromOptions(hederVersion As Byte) As HeaderInfo
        On Error Resume Next
        Dim vHeader As New HeaderInfo
        vHeader.Alg = Functions.ConvertToAlgoritm(OPT.Algorithm)
        vHeader.Hashe = Functions.ConvertToHash(OPT.Hashe)
        vHeader.KeySize = OPT.KeySize
        ' Version 4 sets only the header string. Version 5 also marks the header as never expiring
        ' and tags it with today's date. Any other version leaves the header string unset, yet
        ' Proceed still returns True.
        Select Case hederVersion
            Case 4
                vHeader.Header = "IxvonixFileManagerCryptography4"
            Case 5
                vHeader.Header = "IxvonixFileManagerCryptography5"
                vHeader.Expire = False
                vHeader.ExpireDate = "Never"
                ' The tag uses the current culture's long date format, so headers built on
                ' different days or machines carry different tags.
                vHeader.Tag = Today.Date.ToLongDateString
        End Select
        vHeader.Proceed = True
        Return vHeader

    End Function

    ''' <summary>
    ''' Returns False and sets ScanResponse to Aborted in two cases: a password that is null or only
    ''' whitespace, and a password shorter than eight characters. Each case raises its own messages.
    ''' </summary>
    Protected Friend Shared Function CheckPass(pass As String) As Boolean
        On Error Resume Next
        Dim ShortPassMessage As String
        ' Or evaluates both sides even when pass is Nothing; this causes no error because Trim of
        ' Nothing returns an empty string.
        If pass Is Nothing Or Trim(pass) = "" Then
            RaiseMyEvent(Messkeys.Error_1, ConnectionTypes.ActiveX, 126, 88, 0, "", "", "", "", 0, 0)
            ScanResponse = ScanFilesResponse.Aborted
            Return False
        End If
        ' Length counts the untrimmed text. For example, seven spaces followed by one letter gives
        ' 8 and passes, while a seven-letter password gives 7 and fails.
        If pass.Length < 8 Then
            ShortPassMessage = SI(Messkeys.Error_1, 130)
            ' The message text holds an asterisk placeholder, which is filled with the same
            ' minimum of 8 used in the check above.
            ShortPassMessage = ShortPassMessage.Replace("*", "8")
            RaiseMyEvent(Messkeys.Error_1, ConnectionTypes.SinglePass, ShortPassMessage, 0, 0, "", "", "", "", "", 0)
            RaiseMyEvent(Messkeys.Error_1, ConnectionTypes.Information, 88, 0, 0, "", "", "", "", "", 0)
            ScanResponse = ScanFilesResponse.Aborted
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region "Text Processing Functions"

    ''' <summary>
    ''' Encrypts a string into FileByte, into a file, or into another string. The default header
    ''' here is version 5, while FileEncrypting uses version 4.
    ''' </summary>
    Public Shared Function TextEncrypting(TextToEncrypt As String, vPass As String, UseDefaultOptions As Boolean, FileMehod As FileProcessingMethod,
                         Optional ByVal vOutFile As String = "", Optional ByVal RedirectPath As String = "", Optional ByRef vHeader As HeaderInfo = Nothing) As Boolean

        On Error Resume Next
        LoadOptions()

        ' ReadHeader receives the text itself. As in the file methods, its result only acts as a
        ' Proceed check before the header is replaced.
        Dim NewHeader As HeaderInfo = ReadHeader(True, TextToEncrypt, CryptoStreamMode.Write, True, False)
        If Not NewHeader.Proceed Then Return False
        If UseDefaultOptions Then
            NewHeader = GetHeaderFromOptions(5)
        Else
            NewHeader = vHeader
        End If
        If vPass = "" Then
            SaltStr = ""
            RaiseMyEvent(Messkeys.AskInput, ConnectionTypes.AskInputBox, 0, 0, 0, "", "", "", "pass", 0, 0)
            If SaltStr = "cancel" Then
                Return False
            Else
                vPass = SaltStr
            End If
        End If
        If Not CheckPass(vPass) Then Return False
        Dim CryptInstance As New Executors
        Dim bollSucces As Boolean = False
        Select Case FileMehod
            Case FileProcessingMethod.DataToArray
                ' The shared FileByte is handed to the executor as the output array for this mode.
                bollSucces = CryptInstance.CryptographyArrayToArray(TextToEncrypt, FileByte, vPass, CryptoStreamMode.Write,
                                     False, NewHeader, RedirectPath)
            Case FileProcessingMethod.DataToFile
                bollSucces = CryptInstance.EncryptArrayToFile(TextToEncrypt, vOutFile,
                                             vPass, False, NewHeader, RedirectPath)
            Case FileProcessingMethod.DataToText
                ' This output is later decrypted by TextDecrypting with a header rebuilt from the
                ' options, so both sides need the same option settings for algorithm, hash and key
                ' size.
                bollSucces = CryptInstance.CryptographyTextToText(TextToEncrypt, vPass, CryptoStreamMode.Write, NewHeader)
        End Select
        CryptInstance = Nothing
        Return bollSucces
    End Function

    ''' <summary>
    ''' Has no UseDefaultOptions switch because, apart from DataToText, the header read from the
    ''' input decides the settings.
    ''' </summary>
    Public Shared Function TextDecrypting(TextToDecrypt As String, vPass As String, FileMehod As FileProcessingMethod,
                         Optional ByVal vOutFile As String = "", Optional ByVal RedirectPath As String = "", Optional ByRef vHeader As HeaderInfo = Nothing) As Boolean
        On Error Resume Next
        LoadOptions()
        ' Decryption takes its settings from the header in the input. DataToText output carries
        ' none, so its settings come from the options, as TextEncrypting's defaults do.
        Dim NewHeader As HeaderInfo = If(FileMehod = FileProcessingMethod.DataToText, GetHeaderFromOptions(5), ReadHeader(True, TextToDecrypt, CryptoStreamMode.Read, True, False))
        If Not NewHeader.Proceed Then Return False
        ' Same prompt sequence as the other entry points: SaltStr is cleared, AskInput is raised,
        ' and "cancel" in any case aborts.
        If vPass = "" Then
            SaltStr = ""
            RaiseMyEvent(Messkeys.AskInput, ConnectionTypes.AskInputBox, 0, 0, 0, "", "", "", "pass", 0, 0)
            If SaltStr = "cancel" Then
                Return False
            Else
                vPass = SaltStr
            End If
        End If
        If Not CheckPass(vPass) Then Return False
        Dim DecryptInstance As New Executors
        Dim bollSucces As Boolean = False
        Select Case FileMehod
            Case FileProcessingMethod.DataToArray
                ' The decrypted result goes through the shared FileByte, as in TextEncrypting's
                ' DataToArray branch.
                bollSucces = DecryptInstance.CryptographyArrayToArray(TextToDecrypt, FileByte, vPass, CryptoStreamMode.Read,
                                                                        False, NewHeader, RedirectPath)
            Case FileProcessingMethod.DataToFile
                bollSucces = DecryptInstance.DecryptArrayToFile(TextToDecrypt, vOutFile,
                                                                vPass, False, NewHeader, RedirectPath)
            Case FileProcessingMethod.DataToText
                bollSucces = DecryptInstance.CryptographyTextToText(TextToDecrypt, vPass, CryptoStreamMode.Read, NewHeader)
        End Select
        DecryptInstance = Nothing
        Return bollSucces
    End Function

#End Region

#Region "Array Processing Functions"

    ''' <summary>
    ''' Byte-array version of TextEncrypting, with only array and file outputs. Any other FileMehod
    ''' leaves bollSucces False.
    ''' </summary>
    Public Shared Function DataEncrypting(InputArray() As Byte, vPass As String, UseDefaultOptions As Boolean,
                                        FileMehod As FileProcessingMethod, vOutFile As String, Optional ByRef vHeader As HeaderInfo = Nothing, Optional RedirectPath As String = "") As Boolean
        On Error Resume Next
        LoadOptions()
        ' The input array is checked for a header only to get the Proceed flag; the header used
        ' afterwards comes from the options or from vHeader.
        Dim NewHeader As HeaderInfo = ReadHeader(InputArray, CryptoStreamMode.Write, True, False)
        If Not NewHeader.Proceed Then Return False
        If UseDefaultOptions Then
            NewHeader = GetHeaderFromOptions(5)
        Else
            NewHeader = vHeader
        End If
        If vPass = "" Then
            SaltStr = ""
            RaiseMyEvent(Messkeys.AskInput, ConnectionTypes.AskInputBox, 0, 0, 0, "", "", "", "pass", 0, 0)
            If SaltStr = "cancel" Then
                Return False
            Else
                vPass = SaltStr
            End If
        End If
        If Not CheckPass(vPass) Then Return False
        Dim CryptInstance As New Executors
        Dim bollSucces As Boolean = False
        Select Case FileMehod
            Case FileProcessingMethod.DataToArray
                ' This overload receives no output array, unlike the DataToArray branch of
                ' TextEncrypting.
                bollSucces = CryptInstance.CryptographyArrayToArray(InputArray, vPass, CryptoStreamMode.Write,
                                        False, NewHeader, "")
            Case FileProcessingMethod.DataToFile
                bollSucces = CryptInstance.EncryptArrayToFile(InputArray, vOutFile, vPass,
                                                                False, NewHeader, RedirectPath)
        End Select
        CryptInstance = Nothing
        Return bollSucces
    End Function

    ''' <summary>
    ''' Settings always come from the header read out of InputArray; unlike TextDecrypting, there is
    ''' no fallback to the options.
    ''' </summary>
    Public Shared Function DataDecrypting(InputArray() As Byte, vPass As String, FileMehod As FileProcessingMethod,
                                     Optional vOutFile As String = "", Optional RedirectPath As String = "", Optional ByRef vHeader As HeaderInfo = Nothing) As Boolean
        On Error Resume Next
        LoadOptions()
        Dim NewHeader As HeaderInfo = ReadHeader(InputArray, CryptoStreamMode.Read, True, False)
        If Not NewHeader.Proceed Then Return False
        ' Same prompt sequence as the other entry points, with the answer read back from SaltStr.
        If vPass = "" Then
            SaltStr = ""
            RaiseMyEvent(Messkeys.AskInput, ConnectionTypes.AskInputBox, 0, 0, 0, "", "", "", "pass", 0, 0)
            If SaltStr = "cancel" Then
                Return False
            Else
                vPass = SaltStr
            End If
        End If
        If Not CheckPass(vPass) Then Return False
        Dim DecryptInstance As New Executors
        Dim bollSucces As Boolean = False
        ' As in DataEncrypting, only the array and file modes are handled, and any other method
        ' returns False.
        Select Case FileMehod
            Case FileProcessingMethod.DataToArray
                bollSucces = DecryptInstance.CryptographyArrayToArray(InputArray, vPass, CryptoStreamMode.Read,
                            False, NewHeader, RedirectPath)
            Case FileProcessingMethod.DataToFile
                bollSucces = DecryptInstance.DecryptArrayToFile(InputArray, vOutFile,
                                vPass, False, NewHeader, RedirectPath)
        End Select
        DecryptInstance = Nothing
        Return bollSucces
    End Function

#End Region

End Class
End Namespace
