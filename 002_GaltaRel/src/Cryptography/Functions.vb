Option Compare Text

Imports GaltaRel.Helper
Imports ValraBex
Imports System.IO
Imports System.Security.Cryptography

Namespace Cryptography
Public Class Functions
    Inherits CryptographyHelper

    Public Shared Function GetFileHash(FileToGetFrom As String, Algorithm As AlgorithmEnums, Hashe As HASHEnums) As String

        If Hashe = HASHEnums.CRC32 Then
            Return GetCRC32(FileToGetFrom)
        End If

        Dim FileInput As FileStream = New FileStream(FileToGetFrom, FileMode.Open, FileAccess.Read)

        Dim HashByte() As Byte = Nothing
        Dim Error30 As Boolean = False
        Dim HashString As String = ""

        Try

            Select Case Hashe
                Case HASHEnums.SHA512
                    Dim HashObject As New SHA512Managed
                    HashByte = HashObject.ComputeHash(FileInput)
                Case HASHEnums.SHA384
                    Dim HashObject As New SHA384Managed
                    HashByte = HashObject.ComputeHash(FileInput)

                Case HASHEnums.SHA256
                    Dim HashObject As New SHA256Managed
                    HashByte = HashObject.ComputeHash(FileInput)

                Case HASHEnums.SHA1
                    Dim HashObject As New SHA1Managed
                    HashByte = HashObject.ComputeHash(FileInput)

                Case HASHEnums.MD5
                    Dim HashObject As New System.Security.Cryptography.MD5CryptoServiceProvider
                    HashByte = HashObject.ComputeHash(FileInput)
            End Select


        Catch ex As Exception
            Error30 = True
            Helper.RaiseMyEvent(Messkeys.Info, ConnectionTypes.Bin, LNG.Error30, ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            FileInput.Close()
            FileInput.Dispose()
            If Error30 = False Then
                HashString = BitConverter.ToString(HashByte).Replace("-", "").ToLower()
            End If
        End Try


        Return HashString

    End Function

    Public Shared Function GetCRC32(sFileName As String) As String
        '''How to create a quick CRC-32 algorithm – Suitable for smaller file sizes
        Dim sb() As Byte
        Dim len As Integer
        Dim l_crc32 As Integer
        Dim f As Integer, Code As Integer
        Dim iLookup As Integer

        LoadOptions()

        Try

            Dim fs As New System.IO.FileStream(sFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, 8192)
            l_crc32 = &HFFFFFFFF
            ReDim sb(OPT.BufferSize)
            len = fs.Read(sb, 0, OPT.BufferSize)

            Dim CrcTable(256) As Integer
            '''Initialising the algorithm is usually done once.  It merely creates the 256 entry
            '''look-up table based on the polynomial normally called the reversed version.
            For f = 0 To 255
                Code = f
                For Count = 8 To 1 Step -1
                    If (Code And 1) Then
                        Code = CInt(((Code And &HFFFFFFFE) \ 2L) And &H7FFFFFFF)
                        Code = Code Xor &HEDB88320
                    Else
                        Code = CInt(((Code And &HFFFFFFFE) \ 2L) And &H7FFFFFFF)
                    End If
                Next
                CrcTable(f) = Code
            Next

            While len > 0
                Dim Count As Integer
                For Count = 0 To len - 1
                    iLookup = (l_crc32 And &HFF) Xor sb(Count)
                    l_crc32 = ((l_crc32 And &HFFFFFF00) \ 256) And &HFFFFFF
                    l_crc32 = l_crc32 Xor CrcTable(iLookup)
                Next Count
                len = fs.Read(sb, 0, OPT.BufferSize)
            End While

            fs.Close()
            fs.Dispose()

            GetCRC32 = Hex$(Not l_crc32)

        Catch ex As Exception
            GetCRC32 = ""
        End Try

    End Function

    Public Shared Function GetKeySizes(Algorithm As AlgorithmEnums) As String()
        On Error Resume Next

        Dim KeySizeArray() As String = Nothing
        Dim LegalKeySizesVar() As KeySizes = Nothing

        Select Case Algorithm

            Case AlgorithmEnums.AES
                Dim objAlg As New System.Security.Cryptography.RijndaelManaged()

                LegalKeySizesVar = objAlg.LegalKeySizes
                KeySizeArray = New String() {"128", "192", "256"}

            Case AlgorithmEnums.DES
                Dim objAlg As New System.Security.Cryptography.DESCryptoServiceProvider()
                ''http://msdn.microsoft.com/en-us/library/system.security.cryptography.symmetricalgorithm.legalkeysizes.aspx
                ''changing your key length: The DES algorithm requires that the KeySizeValue property be changed automatically to the smallest allowed value larger than what you set it to. For example, if you set KeySizeValue to 62 bytes which equals 496 bits, then the value will automatically be changed to 448 bits which is the smallest value allowed which is larger than 496.
                LegalKeySizesVar = objAlg.LegalKeySizes
                ''so in code it need to be processed like that to recognize the key size
                KeySizeArray = New String() {"64"}

            Case AlgorithmEnums.TripleDES
                Dim objAlg As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
                LegalKeySizesVar = objAlg.LegalKeySizes
                ''http://msdn.microsoft.com/en-us/library/system.security.cryptography.symmetricalgorithm.legalkeysizes.aspx
                'changing your key length: The Triple DES algorithm requires that the KeySizeValue property be changed automatically to the smallest allowed value larger than what you set it to. For example, if you set KeySizeValue to 113 bytes then the value will automatically be changed to 128 bits which is the smallest value allowed which is larger than 112.
                KeySizeArray = New String() {"128", "192"}

            Case AlgorithmEnums.RC2
                Dim objAlg As New System.Security.Cryptography.RC2CryptoServiceProvider()
                LegalKeySizesVar = objAlg.LegalKeySizes
                ''http://msdn.microsoft.com/en-us/library/system.security.cryptography.symmetricalgorithm.legalkeysizes.aspx
                ''changing your key length: For RC2, KeySizeValue can be set to values ranging between 1 and 128 bytes. If you set KeySizeValue to a value that is outside this boundary, you will get an "Arguments are out of range" exception. If you set KeySizeValue to a value that will end on a 1/2 byte boundary, then the KeySizeValue property will automatically be changed to the next whole byte value. For example, if you set KeySizeValue to 76 bits, which is a 9.5 byte key, then the value will automatically be set to 80 bits, which ends on the next highest even byte number.
                KeySizeArray = New String() {"40", "64", "96", "128"}

        End Select

        Return KeySizeArray

    End Function


    Public Shared Function ConvertToAlgoritm(AlgString As String) As AlgorithmEnums
        On Error Resume Next

        If InStr(AlgString, "AES", CompareMethod.Text) > 0 Then
            Return AlgorithmEnums.AES
        ElseIf InStr(AlgString, "DES", CompareMethod.Text) > 0 And InStr(AlgString, "TripleDES", CompareMethod.Text) = 0 Then
            Return AlgorithmEnums.DES
        ElseIf InStr(AlgString, "TripleDES", CompareMethod.Text) > 0 Then
            Return AlgorithmEnums.TripleDES
        ElseIf InStr(AlgString, "RC2", CompareMethod.Text) > 0 Then
            Return AlgorithmEnums.RC2
        Else

        End If

    End Function

    Public Shared Function ConvertToHash(HashString As String) As HASHEnums
        On Error Resume Next

        If InStr(HashString, "CRC32", CompareMethod.Text) > 0 Then
            Return HASHEnums.CRC32
        ElseIf InStr(HashString, "SHA1", CompareMethod.Text) > 0 Then
            Return HASHEnums.SHA1
        ElseIf InStr(HashString, "SHA256", CompareMethod.Text) > 0 Then
            Return HASHEnums.SHA256
        ElseIf InStr(HashString, "SHA384", CompareMethod.Text) > 0 Then
            Return HASHEnums.SHA384
        ElseIf InStr(HashString, "SHA512", CompareMethod.Text) > 0 Then
            Return HASHEnums.SHA512
        ElseIf InStr(HashString, "MD5", CompareMethod.Text) > 0 Then
            Return HASHEnums.MD5
        Else

        End If

    End Function

    Public Shared Function GetTextHash(TextToGetFrom As String, Algorithm As AlgorithmEnums, Hashe As HASHEnums) As String

        If Hashe = HASHEnums.CRC32 Then
            RaiseMyEvent(Messkeys.Info, ConnectionTypes.InfoBar, SoftFunctions.SI(Messkeys.SoftBlocked, 29), LNG.NoSupCRC, 0, "", "", "", "", 0, 0)
            Return ""
        End If

        Dim HashByte() As Byte = Nothing
        Dim Error30 As Boolean = False
        Dim HashString As String = ""

        Dim TextChars() As Char = TextToGetFrom.ToCharArray()
        Dim TextCharsUB As Integer = TextChars.GetUpperBound(0)
        Dim TextCharBytes(0 To TextCharsUB) As Byte
        For X As Integer = 0 To TextChars.GetUpperBound(0)
            TextCharBytes(X) = CByte(Asc(TextChars(X)) And &HFF)
        Next
        Dim inputTextArray() As Byte = System.Text.Encoding.UTF8.GetBytes(TextToGetFrom)

        Try
            Helper.RaiseMyEvent(Messkeys.Info, ConnectionTypes.InfoBarBottom, LNG.CrtHash, 0, 0, "", "", "", "", 0, 0)

            Select Case Hashe
                Case HASHEnums.SHA512
                    Dim HashObject As New SHA512Managed
                    HashByte = HashObject.ComputeHash(inputTextArray)
                Case HASHEnums.SHA384
                    Dim HashObject As New SHA384Managed
                    HashByte = HashObject.ComputeHash(inputTextArray)

                Case HASHEnums.SHA256
                    Dim HashObject As New SHA256Managed
                    HashByte = HashObject.ComputeHash(inputTextArray)

                Case HASHEnums.SHA1
                    Dim HashObject As New SHA1Managed
                    HashByte = HashObject.ComputeHash(inputTextArray)

                Case HASHEnums.MD5
                    Dim HashObject As New System.Security.Cryptography.MD5CryptoServiceProvider
                    HashByte = HashObject.ComputeHash(inputTextArray)
            End Select

        Catch ex As Exception
            Error30 = True
            Helper.RaiseMyEvent(Messkeys.Info, ConnectionTypes.Bin, LNG.Error30, ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            If Error30 = False Then
                HashString = BitConverter.ToString(HashByte).Replace("-", "").ToLower()
            End If
        End Try

        Return HashString
    End Function

End Class
End Namespace
