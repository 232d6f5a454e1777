Option Compare Text

Imports GaltaRel.Helper
Imports ValraBex
Imports System
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Namespace Cryptography
Public MustInherit Class CryptographyHelper
    Public V4() As Byte

    ''' <summary>
    ''' The first three members are numbered explicitly and the last three continue implicitly, so
    ''' DataToFile, DataToArray and DataToText get the values 3, 4 and 5.
    ''' </summary>
    Public Enum FileProcessingMethod
        FileToFile = 0
        FileToArray = 1
        FileToText = 2

        DataToFile
        DataToArray
        DataToText
    End Enum

    Public Enum AlgorithmEnums
        AES = 0
        DES = 1
        TripleDES = 2
        RC2 = 3
    End Enum

    ''' <summary>
    ''' The order matters only to callers that convert stored names or numbers back into these
    ''' members; CRC32 is 0 and MD5 is 5.
    ''' </summary>
    Public Enum HASHEnums
        CRC32 = 0
        SHA1 = 1
        SHA256 = 2
        SHA384 = 3
        SHA512 = 4
        MD5 = 5
    End Enum

    ''' <summary>
    ''' Holds the settings that LoadOptions reads from the registry; Algorithm and Hashe are kept as
    ''' text rather than as the enums above.
    ''' </summary>
    Public Structure CryptographyOptions

        Dim OverwriteSource As Boolean
        Dim OverwriteTarget As Boolean

        Dim BufferSize As Integer

        Dim Algorithm As String
        Dim Hashe As String
        Dim KeySize As Short

    End Structure

    ''' <summary>
    ''' Shared by every caller in the process, and only filled once LoadOptions has run; until then
    ''' its fields keep their default values.
    ''' </summary>
    Protected Friend Shared OPT As CryptographyOptions

    ''' <summary>
    ''' Filled by the ReadHeader overloads; fields beyond Header, Existing and Proceed are only set
    ''' when a recognised header marker is found, and the expiry, tag and source length fields only
    ''' for the marker ending in 5.
    ''' </summary>
    Public Structure HeaderInfo
        Dim Existing As Boolean
        Dim Header As String
        Dim Alg As AlgorithmEnums
        Dim Hashe As HASHEnums
        Dim KeySize As Short
        Dim SourceLenght As Integer

        Dim Proceed As Boolean 'flag indicating if further encrypt or decrypt allowed

        Dim Expire As Boolean
        Dim ExpireDate As String

        Dim Tag As String

        Dim Original() As Byte
        ''' <summary>
        ''' The stream offset just past the header, so the encrypted payload can be read from this
        ''' position onward.
        ''' </summary>
        Dim AfterHeaderPosition As Integer
    End Structure

    Public Structure FileCryptStatus

        Dim IsEncrypted As Boolean
        Dim ProceedToOpen As Boolean
        Dim OutPath As String

    End Structure

    Public Shared SaltStr As String

    ''' <summary>
    ''' Read by the ReadHeader overload that takes UseSharedFileByte, which inspects only the first
    ''' 500 bytes.
    ''' </summary>
    Public Shared FileByte() As Byte

    Public Shared ReturnString As String

    ''' <summary>
    ''' Tryb Write means the caller wants to encrypt, so a file that already has a header is
    ''' refused; any other mode means decrypt, so a file without a header is refused. Each refusal
    ''' can raise both an info bar message and a message box, depending on the two flags.
    ''' </summary>
    Private Shared Function HeaderStatus(FilePath As String, vHeader As HeaderInfo, Tryb As System.Security.Cryptography.CryptoStreamMode, GiveMessage As Boolean, GiveInfo As Boolean) As Boolean

        On Error Resume Next


        If Tryb = Security.Cryptography.CryptoStreamMode.Write Then
            If vHeader.Existing = True Then
                If GiveInfo = True Then
                    Helper.RaiseMyEvent(Messkeys.Info, ConnectionTypes.InfoBar, LNG.NoHeaderButHas, FilePath, 0, "", "", "", "", 0, 0)
                End If
                If GiveMessage = True Then
                    Helper.RaiseMyEvent(Messkeys.Info, ConnectionTypes.UseMessageBox, LNG.NoHeaderButHas, FilePath, 0, "", "", "", "", 0, 0)
                End If
                Return False
            End If
        Else
            If vHeader.Existing = False Then
                If GiveInfo = True Then
                    Helper.RaiseMyEvent(Messkeys.Info, ConnectionTypes.InfoBar, LNG.HasHeaderButNo, FilePath, 0, "", "", "", "", 0, 0)
                End If
                If GiveMessage = True Then
                    Helper.RaiseMyEvent(Messkeys.Info, ConnectionTypes.UseMessageBox, LNG.HasHeaderButNo, FilePath, 0, "", "", "", "", 0, 0)
                End If
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Each option falls back to its default when the registry has no value, for example a buffer
    ''' of 19456 bytes (19 times 1024), AES, MD5 and a 256-bit key; with On Error Resume Next a
    ''' failed read leaves that field unchanged.
    ''' </summary>
    Protected Friend Shared Sub LoadOptions()

        On Error Resume Next

        OPT.BufferSize = Reg.GetValue(True, "Options\Cryptography", "BufferSize", 19456)
        OPT.Algorithm = Reg.GetValue(True, "Options\Cryptography", "Algorithm", "AES")
        OPT.Hashe = Reg.GetValue(True, "Options\Cryptography", "Hash", "MD5")
        OPT.KeySize = Reg.GetValue(True, "Options\Cryptography", "KeySize", 256)
        OPT.OverwriteSource = Reg.GetValue(True, "Options\Cryptography", "OverwriteSource", False)
        OPT.OverwriteTarget = Reg.GetValue(True, "Options\Cryptography", "OverwriteTarget", False)

    End Sub


    ''' <summary>
    ''' Web paths return an empty header with Proceed False, while a missing file returns Proceed
    ''' True only when encrypting, since a new target can always be written.
    ''' </summary>
    Public Shared Function ReadHeader(FilePath As String, Tryb As System.Security.Cryptography.CryptoStreamMode, GiveMessage As Boolean, GiveInfo As Boolean) As HeaderInfo

        On Error Resume Next

        Dim BinaryReaderObj As BinaryReader
        Dim Result As HeaderInfo = New CryptographyHelper.HeaderInfo

        If Files.Info.IfWebPath(FilePath) = True Then
            Return Result
        End If

        If My.Computer.FileSystem.FileExists(FilePath) Then
            'nothing
        Else
            If Tryb = System.Security.Cryptography.CryptoStreamMode.Write Then
                Result.Proceed = True 'allow to encrypt
            End If
            Return Result
        End If

        Dim FSObj = New FileStream(FilePath, FileMode.Open, FileAccess.Read)

        If FSObj Is Nothing Then
            If Tryb = System.Security.Cryptography.CryptoStreamMode.Write Then
                Result.Proceed = True 'allow to encrypt
            End If
            Return Result
        End If

        BinaryReaderObj = New BinaryReader(FSObj)

        ' The header begins with a length-prefixed string; the marker test below uses InStr, so it
        ' matches anywhere in that string and ignores case.
        Result.Header = BinaryReaderObj.ReadString

        ' Marker 4 layout: algorithm name, hash name, key size, then a UInt32 length followed by
        ' that many bytes of Original.
        If InStr(Result.Header, "IxvonixFileManagerCryptography4", CompareMethod.Text) > 0 Then

            Result.Existing = True

            Result.Alg = Functions.ConvertToAlgoritm(BinaryReaderObj.ReadString)
            Result.Hashe = Functions.ConvertToHash(BinaryReaderObj.ReadString)
            Result.KeySize = BinaryReaderObj.ReadUInt32

            Dim OriginalLeng As Integer = BinaryReaderObj.ReadUInt32
            Result.Original = BinaryReaderObj.ReadBytes(OriginalLeng)

            Result.AfterHeaderPosition = FSObj.Position

        End If

        ' Marker 5 layout adds the source length, an expiry flag, an expiry date and a tag between
        ' the key size and Original, so the read order here must match the order the header was
        ' written in.
        If InStr(Result.Header, "IxvonixFileManagerCryptography5", CompareMethod.Text) > 0 Then

            Result.Existing = True

            Result.Alg = Functions.ConvertToAlgoritm(BinaryReaderObj.ReadString)
            Result.Hashe = Functions.ConvertToHash(BinaryReaderObj.ReadString)
            Result.KeySize = BinaryReaderObj.ReadUInt32

            Result.SourceLenght = BinaryReaderObj.ReadUInt32

            Result.Expire = BinaryReaderObj.ReadBoolean
            Result.ExpireDate = BinaryReaderObj.ReadString

            Result.Tag = BinaryReaderObj.ReadString

            Dim OriginalLeng As Integer = BinaryReaderObj.ReadUInt32
            Result.Original = BinaryReaderObj.ReadBytes(OriginalLeng)

            Result.AfterHeaderPosition = FSObj.Position

        End If

        ' The file is closed before HeaderStatus runs, so the caller can reopen it for the actual
        ' encryption or decryption.
        BinaryReaderObj = Nothing
        FSObj.Close()
        FSObj.Dispose()

        ' Proceed starts as True and is cleared only when HeaderStatus refuses the requested
        ' direction.
        Result.Proceed = True 'allow to proceed
        If HeaderStatus(FilePath, Result, Tryb, GiveMessage, GiveInfo) = False Then
            Result.Proceed = False
        Else

        End If

        Return Result
    End Function

    Public Shared Function ReadHeader(vArray() As Byte, Tryb As System.Security.Cryptography.CryptoStreamMode, GiveMessage As Boolean, GiveInfo As Boolean) As HeaderInfo

        On Error Resume Next

        Dim BinaryReaderObj As BinaryReader
        Dim Result As HeaderInfo = New CryptographyHelper.HeaderInfo

        'read 500 bytes only
        Dim nArray(0 To 501 - 1) As Byte
        ' For a 300-byte input the array is resized to indices 0 to 300, which is 301 elements,
        ' and 300 bytes are copied, leaving one zero byte at the end; a 1000-byte input copies its
        ' first 500 bytes into the 501-element array.
        If vArray.Length <= 500 Then
            ReDim nArray(0 To vArray.Length)
            Array.Copy(vArray, nArray, vArray.Length)

        Else
            Array.Copy(vArray, nArray, 500)
        End If

        Dim vMemoryStream As New IO.MemoryStream(nArray)

        If vMemoryStream Is Nothing Then
            Return Result
        End If

        BinaryReaderObj = New BinaryReader(vMemoryStream)

        ' With On Error Resume Next, a failed read here leaves Header empty, so neither marker
        ' matches and Existing stays False.
        Result.Header = BinaryReaderObj.ReadString

        If InStr(Result.Header, "IxvonixFileManagerCryptography4", CompareMethod.Text) > 0 Then

            Result.Existing = True

            Result.Alg = Functions.ConvertToAlgoritm(BinaryReaderObj.ReadString)
            Result.Hashe = Functions.ConvertToHash(BinaryReaderObj.ReadString)
            Result.KeySize = BinaryReaderObj.ReadUInt32


            Dim OriginalLeng As Integer = BinaryReaderObj.ReadUInt32
            Result.Original = BinaryReaderObj.ReadBytes(OriginalLeng)

            Result.AfterHeaderPosition = vMemoryStream.Position

        End If


        If InStr(Result.Header, "IxvonixFileManagerCryptography5", CompareMethod.Text) > 0 Then

            Result.Existing = True

            Result.Alg = Functions.ConvertToAlgoritm(BinaryReaderObj.ReadString)
            Result.Hashe = Functions.ConvertToHash(BinaryReaderObj.ReadString)
            Result.KeySize = BinaryReaderObj.ReadUInt32

            Result.SourceLenght = BinaryReaderObj.ReadUInt32

            Result.Expire = BinaryReaderObj.ReadBoolean
            Result.ExpireDate = BinaryReaderObj.ReadString

            Result.Tag = BinaryReaderObj.ReadString

            Dim OriginalLeng As Integer = BinaryReaderObj.ReadUInt32
            Result.Original = BinaryReaderObj.ReadBytes(OriginalLeng)

            Result.AfterHeaderPosition = vMemoryStream.Position

        End If

        BinaryReaderObj = Nothing
        vMemoryStream.Close()
        vMemoryStream.Dispose()

        Result.Proceed = True 'allow to proceed
        ' No path is available for byte data, so any message raised is given an empty file name.
        If HeaderStatus("", Result, Tryb, GiveMessage, GiveInfo) = False Then
            Result.Proceed = False
        End If
        Return Result
    End Function

    ''' <summary>
    ''' UseSharedFileByte is never read; it only gives this overload a distinct signature, and the
    ''' bytes always come from the shared FileByte field.
    ''' </summary>
    Public Shared Function ReadHeader(UseSharedFileByte As Boolean, Tryb As System.Security.Cryptography.CryptoStreamMode, GiveMessage As Boolean, GiveInfo As Boolean) As HeaderInfo

        On Error Resume Next

        Dim Result As HeaderInfo = New CryptographyHelper.HeaderInfo


        'USE ARRAY OF FileByte
        Dim vFileByte(0 To 501 - 1) As Byte
        ' Same 500-byte truncation as the byte-array overload, which trims the copy again before
        ' parsing it.
        If FileByte.Length <= 500 Then
            ReDim vFileByte(0 To FileByte.Length)
            Array.Copy(FileByte, vFileByte, FileByte.Length)
        Else
            Array.Copy(FileByte, vFileByte, 500)
        End If

        '''Start reading bytes
        Return ReadHeader(vFileByte, Tryb, GiveMessage, GiveInfo)


    End Function

    ''' <summary>
    ''' UseText is never read and only separates this overload from the others; TextString is the
    ''' data that gets parsed.
    ''' </summary>
    Public Shared Function ReadHeader(UseText As Boolean, TextString As String, Tryb As System.Security.Cryptography.CryptoStreamMode, GiveMessage As Boolean, GiveInfo As Boolean) As HeaderInfo

        On Error Resume Next

        Dim Result As HeaderInfo = New CryptographyHelper.HeaderInfo

        'create byte array of string
        Dim TextStringByte() As Byte = System.Text.Encoding.GetEncoding(28591).GetBytes(TextString)

        'read 500 bytes only
        Dim vFileByte(0 To 501 - 1) As Byte
        If TextStringByte.Length <= 500 Then
            ReDim vFileByte(0 To TextStringByte.Length)
            Array.Copy(TextStringByte, vFileByte, TextStringByte.Length)
        Else
            Array.Copy(TextStringByte, vFileByte, 500)
        End If

        '''Start reading bytes
        Return ReadHeader(vFileByte, Tryb, GiveMessage, GiveInfo)


    End Function


End Class
End Namespace
