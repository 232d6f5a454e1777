Option Compare Text

Imports System.Security.Cryptography
Imports ValraBex.Helper

Namespace Cryptography
''' <summary>
''' Encrypts and decrypts text, byte arrays and files with AES (through RijndaelManaged), DES,
''' TripleDES or RC2, in CBC mode in every case, with the key and IV derived from the password by
''' CreateKey. CreateKey writes the shared V4, and each CreateEncryptor or CreateDecryptor call then
''' reads it, so CreateKey must run first for every stream. Array results land in the shared
''' FileByte and text results in ReturnString. Helper.ScanResponse is reset to Accepted when a
''' chunked run starts, polled after each chunk and set to Aborted on failure. Encrypted arrays and
''' files begin with a BinaryWriter header holding a marker, the algorithm and an encrypted copy of
''' the marker, which CheckOriginal decrypts to test the password.
''' </summary>
Friend Class Executors
    Inherits CryptographyHelper

#Region "Routines helper"
    ''' <summary>
    ''' Create a simple Key to use.
    ''' </summary>
    Private Function CreateKey(ByVal Algorithm As AlgorithmEnums, ByVal strPassword As String, ByVal Hashe As HASHEnums, ByVal KeySize As Integer) As Byte()
        '' Create a key based on strPassword and the salt.
        Dim k() As Byte = Nothing
        '' Convert the text to a byte array.
        Try
            ' Unicode here is UTF-16LE, two bytes per character, so a 6-character password becomes
            ' 12 bytes of PBKDF2 input.
            Dim bytPassword() As Byte = System.Text.Encoding.Unicode.GetBytes(strPassword)

            ' This event is raised before SaltStr is read, so the salt used below is whatever
            ' SaltStr holds once the event returns.
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Listing, 0, 0, 0, "", "", strPassword, "salt", 0, 0)
            ' The truncation is written back into the shared SaltStr, so later calls see at most
            ' 16 characters; in UTF-16 that is a salt of at most 32 bytes. Rfc2898DeriveBytes
            ' needs at least 8 salt bytes, which means at least 4 characters here, and throws
            ' ArgumentException with fewer.
            SaltStr = Left$(SaltStr, 16)
            Dim Salt() As Byte = System.Text.Encoding.Unicode.GetBytes(SaltStr)

            '' Make a key derivation object.
            Dim pdb As New Rfc2898DeriveBytes(bytPassword, Salt, 1000)

            '' Use that object to get a key.
            k = pdb.GetBytes(KeySize / 8)
            ' Rfc2898DeriveBytes is PBKDF2 with HMAC-SHA1 and 1000 iterations, and successive
            ' GetBytes calls continue the same output. With KeySize 256 the key is the first 32
            ' derived bytes (256 / 8, a floating division converted to Integer) and V4 is the next
            ' 16. Both depend only on the password and the salt, so deriving again from the same
            ' inputs reproduces the key and V4; decryption relies on this to find the IV.
            V4 = pdb.GetBytes(16)
        Catch ex As CryptographicException
            ' If the failure happens before the key bytes are taken, k stays Nothing, and every
            ' caller treats a Nothing key as a reason to abort.
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)
        End Try
        ' The key length is KeySize / 8 bytes, and each cipher checks it when its transform is
        ' created. DES accepts only 8 bytes (KeySize 64), TripleDES 16 or 24, RC2 5 to 16, and
        ' Rijndael 16, 24 or 32. Any other size throws there, and the caller's exception handler
        ' catches it.
        Return k
    End Function
    ''' <summary>
    ''' Encrypt the given bytes and return the result.
    ''' </summary>
    Private Function EncryptChunkData(ByVal vHeader As HeaderInfo, ByVal Pass As String, ByVal Dane() As Byte) As Byte()
        ' lgth is declared outside the Try so the Finally can test it; if wrapping Dane fails, it
        ' stays 0 and no progress-bar close event is sent.
        Dim lgth As Long
        ' msIN and outFileStream start as Nothing so the Finally closes only the streams that were
        ' actually created.
        Dim msIN As System.IO.MemoryStream = Nothing
        Dim blDoNotProceed As Boolean = False
        Dim outFileStream As CryptoStream = Nothing
        ' msOUT collects the ciphertext. It is created before the Try, so it always exists when
        ' the Finally runs.
        Dim msOUT As New System.IO.MemoryStream
        Dim DataToWrite() As Byte
        ' This is the chunk size for reads. It is capped at the input length below, so the scratch
        ' buffer is never larger than the data.
        Dim buffer As Integer = 4096
        ' Resetting the shared flag keeps an abort left over from an earlier run from stopping
        ' this one; the loop polls the flag after every chunk.
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        ' This is only a placeholder. A run that completes replaces it with msOUT's bytes, and any
        ' failure replaces it with Nothing in the Finally, so callers see either ciphertext or
        ' Nothing.
        ReDim DataToWrite(0)
        Try
            ' MemoryStream wraps Dane rather than copying it. A Nothing array throws here, the
            ' general catch handles it, and the method returns Nothing.
            msIN = New System.IO.MemoryStream(Dane)
            lgth = msIN.Length
            ' The 31-byte marker passed in from the array and file paths gives a buffer of 31
            ' instead of 4096. An empty input gives 0, an empty scratch array and a loop that
            ' never runs.
            If buffer > lgth Then
                buffer = CType(lgth, Integer)
            End If

            ' w(buffer - 1) has exactly buffer elements; for example, w(30) holds 31 bytes.
            Dim w(buffer - 1) As Byte

            ' msOUT is pre-filled with buffer zero bytes and then rewound, so the crypto output
            ' overwrites them from the start. Padded CBC output is always longer than its input,
            ' and buffer is at most the input length, so none of these zeros survive in the
            ' ciphertext.
            msOUT.Write(w, 0, w.Length)
            msOUT.Position = 0

            Dim bytesProcessed As Long = 0


            ' Progress events are raised only for inputs over 1,048,576 bytes (1 MiB), so the
            ' marker-sized inputs used elsewhere never open a bar.
            If lgth > 1048576 Then
                Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "openprogress", 0, 0)
            End If

            '' Define parameters used to create the crypto stream.

            Select Case vHeader.Alg
                ' AES runs through RijndaelManaged with its default 128-bit block and PKCS7
                ' padding. CreateKey must run before CreateEncryptor because CreateKey is what
                ' sets V4.
                Case AlgorithmEnums.AES
                    Dim alg As New RijndaelManaged
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    ' A Nothing key means the derivation failed. The GoTo leaves the Try, so the
                    ' Finally still runs: it marks the scan Aborted and sets DataToWrite to
                    ' Nothing before the label returns it.
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    ' CBC chains each block to the previous one, and the first block is chained to
                    ' V4.
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                ' DES uses 8-byte blocks and needs an 8-byte key, so KeySize must be 64 for the
                ' derived key to be accepted.
                Case AlgorithmEnums.DES
                    Dim alg As New DESCryptoServiceProvider
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                ' TripleDES uses 8-byte blocks and accepts 16- or 24-byte keys, so KeySize must be
                ' 128 or 192.
                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                ' RC2 uses 8-byte blocks and accepts keys of 5 to 16 bytes, so KeySize must be 40
                ' to 128 in steps of 8.
                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
            End Select

            '' Read from the input and write to the CryptoStream in chunks.
            Dim chunk As Integer
            '' Loop until we are at the end of the input or an error occurs.
            While bytesProcessed < lgth

                ' A MemoryStream returns fewer than buffer bytes only at the end. For example,
                ' 10,000 bytes in 4096-byte chunks arrive as 4096, 4096 and 1808.
                chunk = msIN.Read(w, 0, buffer)
                outFileStream.Write(w, 0, chunk)
                bytesProcessed += chunk
                ' The flag is checked after each chunk is written. On abort the loop ends early,
                ' but FlushFinalBlock and ToArray below still run, and the Finally then discards
                ' the partial result.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    blDoNotProceed = True
                    Exit While
                End If

                If lgth > 1048576 Then
                    ' This is the percentage of input consumed. For example, 2,097,152 bytes after
                    ' 256 chunks of 4096 gives 1,048,576 / 2,097,152 * 100 = 50. The Double result
                    ' is rounded by CType.
                    Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Progress, CType(bytesProcessed / lgth * 100, Integer), 0, 0, "", "", "", "", 0, 0)
                End If

            End While
            '' Flush the output stream.
            outFileStream.FlushFinalBlock()

            '' Close the output file.
            msOUT.Position = 0
            ' ToArray copies msOUT up to its Length, which is the larger of the pre-filled size
            ' and the number of bytes written.
            DataToWrite = msOUT.ToArray
            ' Closing the CryptoStream also closes msOUT, so the Close and Dispose calls on msOUT
            ' that follow are repeated closes, which streams allow.
            outFileStream.Close()
            outFileStream.Dispose()
            msIN.Close()
            msIN.Dispose()
            msOUT.Close()
            msOUT.Dispose()
        Catch cryptErr1 As CryptographicException
            blDoNotProceed = True
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, cryptErr1.Message, 0, "", "", "", "", 0, 0)
        Catch ex As System.Exception
            blDoNotProceed = True
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            ' This uses the same 1 MiB test as the open event, so a bar opened for this run is
            ' closed on every exit, including the GoTo.
            If lgth > 1048576 Then
                Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
            End If
            ' Only failed runs are cleaned up here, because a completed run already closed its
            ' streams inside the Try.
            If blDoNotProceed Then
                ' Setting the shared flag to Aborted lets callers see that this run failed.
                Helper.ScanResponse = Helper.ScanFilesResponse.Aborted
                If Not msIN Is Nothing Then
                    msIN.Close()
                    msIN.Dispose()
                End If
                If Not msOUT Is Nothing Then
                    msOUT.Close()
                    msOUT.Dispose()
                End If
                If Not outFileStream Is Nothing Then
                    outFileStream.Close()
                    outFileStream.Dispose()
                End If
                ' Any partial output becomes Nothing, the single failure value that callers test
                ' for.
                DataToWrite = Nothing
            End If
        End Try
' The label is reached after the Finally, whether the run completed, failed or jumped here because
' the key was missing.
BrakPrzetwarzania:
        Return DataToWrite
    End Function
    ''' <summary>
    ''' Decrypt the given chunk
    ''' </summary>
    Private Function DecryptChunkData(ByVal vHeader As HeaderInfo, ByVal Pass As String, ByVal Dane() As Byte, Optional ByVal ThrottleSize As Integer = 0) As Byte()
        Dim lgth As Long
        Dim msIN As System.IO.MemoryStream = Nothing
        Dim blDoNotProceed As Boolean = False
        Dim outFileStream As CryptoStream = Nothing
        ' msOUT receives the plaintext, and its pre-fill below decides the length of the returned
        ' array.
        Dim msOUT As New System.IO.MemoryStream
        Dim DataToWrite() As Byte
        Dim buffer As Integer = 4096
        ' As in EncryptChunkData, the run starts as Accepted and the loop polls the flag after
        ' each chunk.
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        ' This placeholder is replaced either by the decrypted bytes or, on failure, by Nothing.
        ReDim DataToWrite(0)
        Try
            msIN = New System.IO.MemoryStream(Dane)
            lgth = msIN.Length
            ' buffer becomes min(4096, ciphertext length), for example 32 for the encrypted
            ' 32-byte marker.
            If buffer > lgth Then
                buffer = CType(lgth, Integer)
            End If

            Dim w(buffer - 1) As Byte

            ' Decrypted output is shorter than its input, so the zero pre-fill is only partly
            ' overwritten. For example, 32 bytes of ciphertext give 31 bytes of marker, and the
            ' returned array keeps 32 bytes with a trailing zero. Inputs over 4096 bytes get only
            ' 4096 zeros, which a valid plaintext of that size covers.
            msOUT.Write(w, 0, w.Length)
            msOUT.Position = 0

            Dim bytesProcessed As Long = 0


            ' The same 1 MiB threshold as in the encrypt path decides whether a progress bar
            ' opens.
            If lgth > 1048576 Then
                Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "openprogress", 0, 0)
            End If

            '' Define parameters used to create the crypto stream.

            Select Case vHeader.Alg
                ' This is the same key derivation used for encryption. With the same password and
                ' SaltStr it reproduces the key and V4 the data was encrypted with, and
                ' CreateDecryptor reverses the CBC chain.
                Case AlgorithmEnums.AES
                    Dim alg As New RijndaelManaged
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    ' As in EncryptChunkData, the GoTo still runs the Finally, which returns
                    ' Nothing and marks the scan Aborted.
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If

                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)


                ' DES again needs KeySize 64. A header carrying any other size makes
                ' CreateDecryptor throw, and the method returns Nothing.
                Case AlgorithmEnums.DES
                    Dim alg As New DESCryptoServiceProvider
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If

                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
                ' TripleDES accepts KeySize 128 or 192 here, the same as on encryption.
                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If

                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
                ' RC2 accepts KeySize 40 to 128 here, the same as on encryption.
                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If

                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
            End Select

            '' Read from the input and write to the CryptoStream in chunks.
            Dim chunk As Integer
            '' Loop until we are at the end of the input or an error occurs.
            While bytesProcessed < lgth

                ' The decryptor holds back the last block until FlushFinalBlock, because only then
                ' can it check and strip the padding.
                chunk = msIN.Read(w, 0, buffer)
                outFileStream.Write(w, 0, chunk)
                bytesProcessed += chunk
                ' On abort, the flush and the copy below still run, but the Finally replaces the
                ' result with Nothing.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    blDoNotProceed = True
                    Exit While
                End If

                If lgth > 1048576 Then
                    ' This is the same rounded percentage as in the encrypt path, raised only for
                    ' inputs over 1 MiB.
                    Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Progress, CType(bytesProcessed / lgth * 100, Integer), 0, 0, "", "", "", "", 0, 0)
                End If
            End While
            '' Flush the output stream.
            outFileStream.FlushFinalBlock()

            '' Close the output file.
            msOUT.Position = 0
            ' The copy keeps any pre-fill zeros that lie past the plaintext. CheckOriginal
            ' searches the decoded text with InStr, which finds the marker regardless of such
            ' trailing zeros.
            DataToWrite = msOUT.ToArray

            outFileStream.Close()
            outFileStream.Dispose()
            msIN.Close()
            msIN.Dispose()
            msOUT.Close()
            msOUT.Dispose()
        Catch cryptErr1 As CryptographicException
            ' A wrong password usually surfaces here: the last decrypted block fails the PKCS7
            ' padding check in FlushFinalBlock, and the method returns Nothing.
            blDoNotProceed = True
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, cryptErr1.Message, 0, "", "", "", "", 0, 0)
        Catch ex As System.Exception
            blDoNotProceed = True
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            ' This closes a bar that was opened above for inputs over 1 MiB.
            If lgth > 1048576 Then
                Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
            End If
            ' Cleanup runs only after a failure. DataToWrite becomes Nothing, which CheckOriginal
            ' reports as message code 92.
            If blDoNotProceed Then
                Helper.ScanResponse = Helper.ScanFilesResponse.Aborted
                If Not msIN Is Nothing Then
                    msIN.Close()
                    msIN.Dispose()
                End If
                If Not msOUT Is Nothing Then
                    msOUT.Close()
                    msOUT.Dispose()
                End If
                If Not outFileStream Is Nothing Then
                    outFileStream.Close()
                    outFileStream.Dispose()
                End If
                DataToWrite = Nothing
            End If
        End Try
' This is the common exit after the Finally, including the missing-key GoTo.
BrakPrzetwarzania:
        Return DataToWrite
    End Function

    ''' <summary>
    ''' Returns True only when an expiring header is within its date window and the header's
    ''' encrypted marker decrypts with Pass to text containing the first 10 characters of the
    ''' header's marker. Each refusal raises its own message code and returns False, and any
    ''' exception becomes code 75 and False. Callers run this before opening any output, so a
    ''' refused password or date writes nothing.
    ''' </summary>
    Private Function CheckOriginal(ByVal vHeader As HeaderInfo, ByVal Pass As String) As Boolean
        Try
            ' The dates are checked only when the header says the data expires.
            If vHeader.Expire Then
                ' Date.Parse uses the current culture, so ExpireDate must be a date string that
                ' culture can read. A value such as "Never" fails to parse, and the catch returns
                ' False.
                Dim DataDeadline As Date = CDate(Date.Parse(vHeader.ExpireDate))
                ' DateDiff counts whole days from today to the deadline. A deadline of yesterday
                ' gives -1 and is refused with code 96, while a deadline of today gives 0 and
                ' still passes.
                If DateDiff(DateInterval.Day, Today, DataDeadline) < 0 Then
                    Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Validation, 96, 0, 0, "", "", "", "", 0, 0)
                    Return False
                End If

                ' Tag is read as a start date here: if today is before it, DateDiff is negative
                ' and the data is refused with code 97. A Tag that doesn't convert to a date makes
                ' CDate throw, and the catch returns False.
                If DateDiff(DateInterval.Day, CDate(vHeader.Tag), Today) < 0 Then
                    Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Validation, 97, 0, 0, "", "", "", "", 0, 0)
                    Return False
                End If
            End If

            ' This decrypts the marker stored in the header with the key derived from Pass. It
            ' also re-derives V4, and the body's own key derivation later recomputes the same
            ' value.
            Dim nl() As Byte = DecryptChunkData(vHeader, Pass, vHeader.Original, 0)
            ' Nothing means that either the key could not be derived or the decryption failed,
            ' typically because of a wrong password; both are reported as code 92.
            If nl Is Nothing Then
                Helper.RaiseMyEvent(Messkeys.LogError, ConnectionTypes.Action, 92, 0, 0, "", "", "", "", 0, 0)
                Return False
            End If
            ' The decrypted bytes may carry trailing zeros from DecryptChunkData's pre-fill, and
            ' these become NUL characters in the string.
            Dim nazwapliku As String = System.Text.Encoding.UTF8.GetString(nl)
            ' This is a case-insensitive search for the first 10 characters of the header's
            ' marker. The two markers this class writes, ending in 4 and in 5, share those
            ' characters, so data carrying either marker passes this test.
            If InStr(nazwapliku, Left(vHeader.Header, 10), CompareMethod.Text) = 0 Then
                Helper.RaiseMyEvent(Messkeys.LogError, ConnectionTypes.Action, 92, 0, 0, "", "", "", "", 0, 0)
                Return False
            End If
            Return True
        Catch ex As System.Exception
            ' Any exception, including an unparsable date, becomes code 75 and a refusal.
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Convert the passed bytes.
    ''' </summary>
    ''' <param name="TextToProcess">Tekst to encrypt/decrypt</param>
    ''' <returns>Byte encrypted/decrypted </returns>
    Friend Function CryptographyArrayToArray(ByVal TextToProcess As String, ByRef TargetArray() As Byte, ByVal Pass As String, ByVal Tryb As Security.Cryptography.CryptoStreamMode, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean
        ' On Error Resume Next means that a failure in GetBytes leaves b as Nothing and still
        ' calls the byte overload. A failure inside that call makes this function return its
        ' default value, False.
        On Error Resume Next
        ' Decrypt input is converted with code page 28591 (ISO-8859-1), which maps each character
        ' from U+0000 to U+00FF to one byte, so raw ciphertext held one byte per character
        ' converts back exactly. Text to encrypt goes through UTF-8 instead, so "é" becomes two
        ' bytes, C3 A9.
        Dim b() As Byte = If(Tryb = CryptoStreamMode.Read, System.Text.Encoding.GetEncoding(28591), System.Text.Encoding.UTF8).GetBytes(TextToProcess)
        ' The converted data ends up in the shared FileByte; the Boolean result only reports
        ' success.
        Return CryptographyArrayToArray(b, Pass, Tryb, DoCheckHeader, vHeader, RedirectPath)
    End Function
    ''' <summary>
    ''' Convert the passed bytes.
    ''' </summary>
    ''' <param name="UseSharedFileByte">True the TextToProcess is not used and use FileByte</param>
    ''' <param name="TextToProcess">Tekst to encrypt/decrypt</param>
    ''' <returns>Byte encrypted/decrypted </returns>
    Friend Function CryptographyArrayToArray(ByVal UseSharedFileByte As Boolean, ByVal TextToProcess As String, ByVal Pass As String, ByVal Tryb As Security.Cryptography.CryptoStreamMode, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean
        ' As in the string overload, any failure inside returns False.
        On Error Resume Next
        ' Processes the shared FileByte. The byte overload replaces FileByte with its output once
        ' a run gets past FlushFinalBlock, so the caller loads FileByte, calls this method and
        ' reads the result back from FileByte.
        Return CryptographyArrayToArray(FileByte, Pass, Tryb, DoCheckHeader, vHeader, RedirectPath)
    End Function

    ''' <summary>
    ''' Encrypts SourceArray into a header followed by ciphertext, or decrypts a header-prefixed
    ''' SourceArray back to the original bytes. The result goes to FileByte, and the method returns
    ''' True on success. Decryption must first pass CheckOriginal. Both paths pre-size msOUT, stream
    ''' through a CryptoStream in chunks while polling Helper.ScanResponse, and raise progress and
    ''' status events.
    ''' </summary>
    Friend Function CryptographyArrayToArray(ByVal SourceArray() As Byte, ByVal Pass As String, ByVal Tryb As Security.Cryptography.CryptoStreamMode, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean

        Dim HaveReadHeader As HeaderInfo
        ' With DoCheckHeader the header is parsed from SourceArray itself; otherwise the caller's
        ' vHeader is used as given. In both cases a Proceed of False returns False before any
        ' stream is opened or event raised.
        If DoCheckHeader Then
            HaveReadHeader = ReadHeader(SourceArray, Tryb, False, True)
            If Not HaveReadHeader.Proceed Then
                Return False
            End If
        Else
            HaveReadHeader = vHeader
            If Not HaveReadHeader.Proceed Then
                Return False
            End If
        End If

        ' Only decryption is gated here, so a wrong password or an expired header fails before
        ' FileByte is touched.
        If Tryb = CryptoStreamMode.Read Then
            If Not CheckOriginal(HaveReadHeader, Pass) Then
                Return False
            End If
        End If

        Dim msIN As System.IO.MemoryStream = Nothing
        Dim msOUT As New System.IO.MemoryStream
        Dim blDoNotProceed As Boolean = False
        Dim outFileStream As CryptoStream = Nothing
        ' Resetting the flag keeps an abort from an earlier run from stopping this one;
        ' EncryptChunkData, called below, resets it again itself.
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Try
            ' IIf picks message code 73 for encryption and 74 for decryption.
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Operation, IIf(Tryb = CryptoStreamMode.Write, 73, 74), SourceArray, 0, "", "", "", "", 0, 0)

            '' Open the input stream.
            msIN = New System.IO.MemoryStream(SourceArray)

            ' The chunk size is capped at the input length so that small arrays are read in a
            ' single chunk; for example, a BufferSize of 65,536 and a 100-byte source give 100.
            Dim buffer As Integer = OPT.BufferSize
            If buffer > SourceArray.Length Then buffer = SourceArray.Length
            ' ReadBuffer(buffer) has buffer + 1 elements, and reads request only buffer bytes, so
            ' the last element is never filled.
            Dim ReadBuffer(buffer) As Byte


            Dim bytesProcessed As Long = 0
            ' This is the total input length, including the header on decrypt, and progress is
            ' measured against it.
            Dim lgth As Long = msIN.Length

            ' A bar opens only for inputs over 1 MiB, while the Finally sends the close event
            ' whatever the size.
            If lgth > 1048576 Then
                Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "openprogress", 0, 0)
            End If

            If Tryb = CryptoStreamMode.Write Then
                ' These defaults are written into the header when the caller left the fields
                ' empty: "Never" for the expiry date and Helper.SoftName for the tag.
                If HaveReadHeader.ExpireDate Is Nothing Then HaveReadHeader.ExpireDate = "Never"
                If HaveReadHeader.Tag Is Nothing Then HaveReadHeader.Tag = Helper.SoftName
                ' The header is built in a separate stream whose final position gives its length,
                ' which is then used to lay out msOUT. 500 is only the initial capacity; the
                ' stream grows if needed.
                Dim msHead As New IO.MemoryStream(500)
                Dim binaryWriterHead As New IO.BinaryWriter(msHead)
                '-------------------------------------------------------------------------------------
                binaryWriterHead.Write("IxvonixFileManagerCryptography5")
                ' BinaryWriter writes each string as a 7-bit-encoded length prefix followed by its
                ' UTF-8 bytes. The algorithm is stored by enum name, so "AES" takes 4 bytes. The
                ' field order here is the data format, so any change must be mirrored wherever
                ' these headers are read.
                binaryWriterHead.Write(HaveReadHeader.Alg.ToString)
                binaryWriterHead.Write(HaveReadHeader.Hashe.ToString)
                ' KeySize and the source length are written as 4-byte little-endian UInt32 values;
                ' a negative KeySize makes the conversion throw OverflowException.
                binaryWriterHead.Write(CType(HaveReadHeader.KeySize, UInt32))
                ' The original length lets decryption trim the zero pre-fill from its output back
                ' to exactly this many bytes.
                binaryWriterHead.Write(CType(SourceArray.Length, UInt32))
                ' Expire takes one byte, and ExpireDate and Tag follow as length-prefixed strings.
                binaryWriterHead.Write(HaveReadHeader.Expire)
                binaryWriterHead.Write(HaveReadHeader.ExpireDate)
                binaryWriterHead.Write(HaveReadHeader.Tag)

                ' The marker is ASCII, so UTF-8 gives 31 bytes, which CBC with PKCS7 pads to 32
                ' for both 16-byte and 8-byte block ciphers.
                Dim OriginalNazwaPlikuArray() As Byte = System.Text.Encoding.UTF8.GetBytes("IxvonixFileManagerCryptography5")
                ' This encrypted copy lets CheckOriginal test a password later without touching
                ' the body. It uses the same key and V4 as the body, because both come from
                ' CreateKey with the same password and SaltStr.
                Dim OriginalNazwaPliku() As Byte = EncryptChunkData(HaveReadHeader, Pass, OriginalNazwaPlikuArray)
                ' A Nothing result means the encryption failed. The GoTo still runs the Finally,
                ' which marks the scan Aborted before False is returned.
                If OriginalNazwaPliku Is Nothing Then
                    blDoNotProceed = True
                    GoTo BrakPrzetwarzania
                End If
                ' The length prefix tells a reader how many encrypted marker bytes follow; for
                ' example, 4 bytes holding 32 are followed by the 32 bytes.
                binaryWriterHead.Write(CType(OriginalNazwaPliku.Length, UInt32))
                binaryWriterHead.Write(OriginalNazwaPliku)
                ' Dropping the writer without closing it leaves msHead open. BinaryWriter passes
                ' each write straight through to its stream, so msHead already holds every field.
                binaryWriterHead = Nothing
                ' After the writes, msHead.Position equals the header's length in bytes.
                Dim OdczytanaNaglowek As Integer = CType(msHead.Position, Int32)
                msHead.Position = 0
                ' msOUT is pre-sized with zeros to the header length plus the source length; for
                ' example, a 100-byte source and a 120-byte header give 220 bytes. The AES output
                ' of 112 bytes then ends at byte 232, past the pre-fill, so no zeros remain.
                Dim FilePlusHead(SourceArray.Length - 1 + OdczytanaNaglowek) As Byte
                msOUT.Write(FilePlusHead, 0, FilePlusHead.Length)
                ' Rewinding makes the header land at offset 0, with the ciphertext starting right
                ' after it.
                msOUT.Position = 0
                Dim Head(OdczytanaNaglowek - 1) As Byte
                ' The header is copied out of msHead, which was rewound just above.
                msHead.Read(Head, 0, OdczytanaNaglowek)
                msOUT.Write(Head, 0, Head.Length)
                FilePlusHead = Nothing
                msHead.Close()
                msHead.Dispose()
                Select Case HaveReadHeader.Alg
                    Case AlgorithmEnums.AES
                        Dim alg As New RijndaelManaged
                        ' PKCS7 is also SymmetricAlgorithm's default padding, which the other
                        ' cases rely on, so all four ciphers pad the same way.
                        alg.Padding = PaddingMode.PKCS7
                        ' This re-derives the key and V4. They equal the ones EncryptChunkData
                        ' used for the marker as long as SaltStr hasn't changed in between.
                        Dim Key() As Byte = CreateKey(HaveReadHeader.Alg, Pass, HaveReadHeader.Hashe, HaveReadHeader.KeySize)
                        If Key Is Nothing Then
                            blDoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC


                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msOUT, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)

                    ' The DES branch needs KeySize 64 for the derived key to be accepted.
                    Case AlgorithmEnums.DES
                        Dim alg As New DESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(HaveReadHeader.Alg, Pass, HaveReadHeader.Hashe, HaveReadHeader.KeySize)
                        If Key Is Nothing Then
                            blDoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msOUT, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)

                    ' The TripleDES branch needs KeySize 128 or 192.
                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(HaveReadHeader.Alg, Pass, HaveReadHeader.Hashe, HaveReadHeader.KeySize)
                        If Key Is Nothing Then
                            blDoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msOUT, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)

                    ' The RC2 branch needs KeySize 40 to 128.
                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim Key() As Byte = CreateKey(HaveReadHeader.Alg, Pass, HaveReadHeader.Hashe, HaveReadHeader.KeySize)
                        If Key Is Nothing Then
                            blDoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msOUT, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)

                End Select
            Else
                '-------------------------------------------------------------------------------------
                msIN.Position = HaveReadHeader.AfterHeaderPosition
                ' The header bytes count as processed, so the loop reads only the ciphertext. The
                ' count begins at the header length, for example 120 of 232 bytes, so the
                ' percentages reported cover only the remaining 112.
                bytesProcessed = HaveReadHeader.AfterHeaderPosition

                ' msOUT is pre-sized to the ciphertext length, for example 232 - 120 = 112 zero
                ' bytes. The 100 decrypted bytes overwrite only the first 100, and the trim after
                ' the loop removes the remaining 12.
                Dim PlustHead(SourceArray.Length - 1 - HaveReadHeader.AfterHeaderPosition) As Byte
                msOUT.Write(PlustHead, 0, PlustHead.Length)
                msOUT.Position = 0
                PlustHead = Nothing
                Select Case HaveReadHeader.Alg
                    Case AlgorithmEnums.AES
                        Dim alg As New RijndaelManaged
                        ' This uses the same PKCS7 padding as the encrypt path; if the two sides
                        ' padded differently, FlushFinalBlock would reject the last block.
                        alg.Padding = PaddingMode.PKCS7

                        ' This is the same derivation used when the data was encrypted, so a
                        ' matching password and SaltStr give back the original key and V4.
                        Dim Key() As Byte = CreateKey(HaveReadHeader.Alg, Pass, HaveReadHeader.Hashe, HaveReadHeader.KeySize)
                        If Key Is Nothing Then
                            blDoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If

                        alg.Mode = CipherMode.CBC
                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)


                    ' DES, TripleDES and RC2 decrypt with the same key-size limits as on
                    ' encryption: 64; 128 or 192; and 40 to 128.
                    Case AlgorithmEnums.DES
                        Dim alg As New DESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(HaveReadHeader.Alg, Pass, HaveReadHeader.Hashe, HaveReadHeader.KeySize)
                        If Key Is Nothing Then
                            blDoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)

                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(HaveReadHeader.Alg, Pass, HaveReadHeader.Hashe, HaveReadHeader.KeySize)
                        If Key Is Nothing Then
                            blDoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)

                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim Key() As Byte = CreateKey(HaveReadHeader.Alg, Pass, HaveReadHeader.Hashe, HaveReadHeader.KeySize)
                        If Key Is Nothing Then
                            blDoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
                End Select
            End If
            '' Read from the input and write to the CryptoStream in chunks.
            Dim chunk As Integer
            '' Loop until we are at the end of the input or an error occurs.

            While bytesProcessed < lgth

                ' The next chunk is read from the current position, which on decrypt starts after
                ' the header.
                chunk = msIN.Read(ReadBuffer, 0, buffer)
                outFileStream.Write(ReadBuffer, 0, chunk)
                bytesProcessed += chunk

                ' On abort the loop ends, but FlushFinalBlock and the FileByte copy below still
                ' run. FileByte then holds output for only the chunks processed, while the method
                ' returns False.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    blDoNotProceed = True
                    Exit While
                End If

                ' Progress is raised after every chunk here, whatever the input size. For example,
                ' 200,000 bytes read in 65,536-byte chunks report 33, 66, 98 and 100.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Progress, CType(bytesProcessed / lgth * 100, Integer), 0, 0, "", "", "", "", 0, 0)


            End While



            '' Flush the output stream.
            outFileStream.FlushFinalBlock()

            '' Close the output file.
            msOUT.Position = 0

            ' This is the only place the result replaces the shared FileByte, so a failure before
            ' this point leaves FileByte as it was.
            FileByte = msOUT.ToArray

            ' Only headers whose marker ends in 5 record the source length, so only they are
            ' trimmed; Option Compare Text makes this comparison case-insensitive. Other headers
            ' keep msOUT's full length, including any leftover zeros.
            If Tryb = CryptoStreamMode.Read AndAlso HaveReadHeader.Header = "IxvonixFileManagerCryptography5" Then
                ' ReDim Preserve cuts FileByte to SourceLenght bytes, for example from 112 down to
                ' 100.
                ReDim Preserve FileByte(HaveReadHeader.SourceLenght - 1)

            End If

            ' Closing the CryptoStream also closes msOUT; FileByte was already copied out above.
            outFileStream.Close()
            outFileStream.Dispose()
            msIN.Close()
            msIN.Dispose()
            msOUT.Close()
            msOUT.Dispose()
        Catch cryptErr1 As CryptographicException
            ' Both handlers flag the failure and log code 75 with the exception text.
            blDoNotProceed = True
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, cryptErr1.Message, 0, "", "", "", "", 0, 0)
        Catch ex As System.Exception
            blDoNotProceed = True
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            ' The close event is sent on every exit, including the GoTo paths and inputs under 1
            ' MiB that never opened a bar.
            Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
            If Not blDoNotProceed Then
                ' Status code 92 reports a finished encryption and 93 a finished decryption.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Status, IIf(Tryb = CryptoStreamMode.Write, 92, 93), "", 0, "", "", "", "", 0, 0)
            Else
                ' After a failure, the shared flag is set to Aborted and any streams the run left
                ' open are closed.
                Helper.ScanResponse = Helper.ScanFilesResponse.Aborted
                If Not msIN Is Nothing Then
                    msIN.Close()
                    msIN.Dispose()
                End If
                If Not msOUT Is Nothing Then
                    msOUT.Close()
                    msOUT.Dispose()
                End If
                If Not outFileStream Is Nothing Then
                    outFileStream.Close()
                    outFileStream.Dispose()
                End If

            End If
        End Try
' This label is the target of the GoTo paths. The result is True only when no step set the failure
' flag.
BrakPrzetwarzania:
        Return Not blDoNotProceed
    End Function

    ''' <summary>
    ''' Convert the passed text.
    ''' </summary>
    ''' <param name="TekstToProcess">Tekst to encrypt/decrypt</param>
    ''' <returns>Text encrypted/decrypted</returns>
    Public Function CryptographyTextToText(ByVal TekstToProcess As String, ByVal Pass As String, ByVal Tryb As Security.Cryptography.CryptoStreamMode, ByVal vHeader As HeaderInfo) As Boolean
        Dim msIN As System.IO.MemoryStream = Nothing
        Dim outFileStream As CryptoStream = Nothing
        Dim DoNotProceed As Boolean = False
        Dim DataToWrite() As Byte
        Dim DataToRead() As Byte
        Try
            ' Message code 78 announces a text encryption and 79 a text decryption.
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Operation, IIf(Tryb = CryptoStreamMode.Write, 78, 79), 0, 0, "", "", "", "", 0, 0)
            If Tryb = CryptoStreamMode.Write Then
                ' The plaintext is encoded as UTF-8, and decryption decodes it with UTF-8 below,
                ' so any Unicode text round-trips.
                DataToRead = System.Text.Encoding.UTF8.GetBytes(TekstToProcess)
                ' On this path msIN is the output rather than the input: an empty, growable stream
                ' with the plaintext length as its initial capacity, which collects the
                ' ciphertext.
                msIN = New System.IO.MemoryStream(DataToRead.Length)
                Select Case vHeader.Alg
                    ' Unlike the array and file paths, text output carries no header, so the same
                    ' Alg, KeySize, password and SaltStr must be supplied again to decrypt it.
                    Case AlgorithmEnums.AES
                        Dim alg As New RijndaelManaged
                        Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        ' The GoTo passes through the Finally, which clears ReturnString before
                        ' False is returned.
                        If Key Is Nothing Then
                            DoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If

                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msIN, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)

                    ' DES, TripleDES and RC2 have the same key-size limits as elsewhere; a KeySize
                    ' that doesn't fit makes the encryptor throw, and the catch handles it.
                    Case AlgorithmEnums.DES
                        Dim alg As New DESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If Key Is Nothing Then
                            DoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msIN, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)

                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If Key Is Nothing Then
                            DoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msIN, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)

                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If Key Is Nothing Then
                            DoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(msIN, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                End Select

                ' The whole plaintext is written in one call, and FlushFinalBlock then adds the
                ' padded last block; for example, the 5 bytes of "hello" become one 16-byte AES
                ' block.
                outFileStream.Write(DataToRead, 0, DataToRead.Length)
                outFileStream.FlushFinalBlock()
                ' ToArray copies only the bytes written to the growable stream, so no leftover
                ' zeros appear on this path.
                DataToWrite = msIN.ToArray
                outFileStream.Close()
                outFileStream.Dispose()
                msIN.Close()
                msIN.Dispose()
                ' Base64 makes the ciphertext printable: 16 bytes become 24 characters.
                ReturnString = Convert.ToBase64String(DataToWrite)
            Else
                ' The input must be Base64 of the kind produced above. Malformed Base64 throws
                ' FormatException, and the general catch turns it into a failure with an empty
                ' ReturnString.
                DataToRead = Convert.FromBase64String(TekstToProcess)
                ' msIN wraps the decoded ciphertext, and a decrypting CryptoStream reads from it.
                msIN = New System.IO.MemoryStream(DataToRead)
                Select Case vHeader.Alg
                    ' AES relies on the default PKCS7 padding, the same as the encrypt path above.
                    Case AlgorithmEnums.AES
                        Dim alg As New RijndaelManaged

                        Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If Key Is Nothing Then
                            DoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying input stream.
                        ''  2. The decryptor object.
                        ''  3. CryptoStreamMode.Read.
                        outFileStream = New CryptoStream(msIN, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Read)
                    Case AlgorithmEnums.DES
                        Dim alg As New DESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If Key Is Nothing Then
                            DoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying input stream.
                        ''  2. The decryptor object.
                        ''  3. CryptoStreamMode.Read.
                        outFileStream = New CryptoStream(msIN, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Read)
                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If Key Is Nothing Then
                            DoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If

                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying input stream.
                        ''  2. The decryptor object.
                        ''  3. CryptoStreamMode.Read.
                        outFileStream = New CryptoStream(msIN, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Read)

                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If Key Is Nothing Then
                            DoNotProceed = True
                            GoTo BrakPrzetwarzania
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying input stream.
                        ''  2. The decryptor object.
                        ''  3. CryptoStreamMode.Read.
                        outFileStream = New CryptoStream(msIN, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Read)
                End Select
                ' The decrypted bytes are read back into DataToRead itself, which is large enough
                ' because a plaintext is never longer than its ciphertext. NumBytes, the count
                ' this single Read returns, is taken as the plaintext length.
                Dim NumBytes As Integer = outFileStream.Read(DataToRead, 0, DataToRead.Length)
                outFileStream.Close()
                outFileStream.Dispose()
                msIN.Close()
                msIN.Dispose()
                ' Only the first NumBytes bytes are decoded, so whatever remains of the ciphertext
                ' after them is ignored.
                ReturnString = System.Text.Encoding.UTF8.GetString(DataToRead, 0, NumBytes)
            End If
        Catch cryptErr1 As CryptographicException
            ' The handler closes whatever was opened before logging code 75; the Finally clears
            ' ReturnString.
            DoNotProceed = True
            If Not outFileStream Is Nothing Then
                outFileStream.Close()
                outFileStream.Dispose()
            End If
            If Not msIN Is Nothing Then
                msIN.Close()
                msIN.Dispose()
            End If
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, cryptErr1.Message, 0, "", "", "", "", 0, 0)

        Catch ex As System.Exception
            ' Any other exception, such as a key size the cipher rejects, gets the same cleanup.
            DoNotProceed = True
            If Not outFileStream Is Nothing Then
                outFileStream.Close()
                outFileStream.Dispose()
            End If
            If Not msIN Is Nothing Then
                msIN.Close()
                msIN.Dispose()
            End If
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)


        Finally
            If Not DoNotProceed Then
                ' Status code 80 reports a finished text encryption and 81 a finished decryption.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Status, IIf(Tryb = CryptoStreamMode.Write, 80, 81), 0, 0, "", "", "", "", 0, 0)
            Else
                ' After any failure ReturnString is emptied, so callers never receive partial
                ' text.
                ReturnString = ""
            End If
        End Try
BrakPrzetwarzania:
        ' The result is True when neither path flagged a failure.
        Return Not DoNotProceed
    End Function
    ''' <summary>
    ''' The string is converted to UTF-8 and passed to the byte-array overload; On Error Resume Next
    ''' turns any failure there into a False return.
    ''' </summary>
    Public Function EncryptArrayToFile(ByVal TeksToEncrypt As String, ByVal FileToWrite As String, ByVal Pass As String, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean
        On Error Resume Next
        Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(TeksToEncrypt)
        Return EncryptArrayToFile(b, FileToWrite, Pass, DoCheckHeader, vHeader, RedirectPath)
    End Function
    ''' <summary>
    ''' This is the decrypt counterpart: code page 28591 turns each character into exactly one byte,
    ''' matching how CryptographyArrayToArray converts ciphertext held in a string.
    ''' </summary>
    Public Function DecryptArrayToFile(ByVal TeksToDncrypt As String, ByVal FileToWrite As String, ByVal Pass As String, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean
        On Error Resume Next
        Dim b() As Byte = System.Text.Encoding.GetEncoding(28591).GetBytes(TeksToDncrypt)
        Return DecryptArrayToFile(b, FileToWrite, Pass, DoCheckHeader, vHeader, RedirectPath)
    End Function
    ''' <summary>
    ''' Encrypts or decrypts a file into another file and returns an ActionResults whose Succes
    ''' gives the outcome and whose ReturnString holds the output path once the header checks pass.
    ''' It picks the target name, writes a header with the marker ending in 5 when encrypting, and
    ''' streams the body through a CryptoStream. On success it may remove the source and move the
    ''' output onto the source's name; a failed run deletes the target unless its path is the source
    ''' path.
    ''' </summary>
    Friend Function CryptographyFileToFile(ByVal FileToEncrypt As String, ByVal Pass As String, ByVal Tryb As Security.Cryptography.CryptoStreamMode, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, ByVal RedirectPath As String, ByVal OnlyForViewing As Boolean) As ActionResults
        ' The early exits below return this as constructed, before Succes is set.
        Dim Result As New ActionResults
        Dim PosledniInfo As HeaderInfo

        ' With DoCheckHeader the header is read from the file on disk; otherwise vHeader is used
        ' as given. A Proceed of False returns before the file is opened.
        If DoCheckHeader Then
            PosledniInfo = ReadHeader(FileToEncrypt, Tryb, False, True)
            If Not PosledniInfo.Proceed Then
                Return Result
            End If
        Else
            PosledniInfo = vHeader
            If Not PosledniInfo.Proceed Then
                Return Result
            End If
        End If
        ' Decryption first checks the dates and the password, so a refused file leaves no output
        ' file behind.
        If Tryb = CryptoStreamMode.Read Then
            If Not CheckOriginal(PosledniInfo, Pass) Then
                Return Result
            End If
        End If
        Dim fsIn As System.IO.FileStream = Nothing
        Dim fsOut As System.IO.FileStream = Nothing
        Dim MianaPliku As String = ""
        Dim outFileStream As CryptoStream = Nothing
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted

        ' Succes is set to True up front. Every failure below sets it back to False, and the
        ' Finally uses it to choose between cleanup and rename.
        Result.Succes = True
        Try
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Operation, IIf(Tryb = CryptoStreamMode.Write, 73, 74), FileToEncrypt, 0, "", "", "", "", 0, 0)
            '' Open the input stream.
            fsIn = New System.IO.FileStream(FileToEncrypt, IO.FileMode.Open, IO.FileAccess.Read)
            ' The first two parts returned by Files.MiscFileRoutines.ParsePath, joined with the
            ' file name, give the default target path.
            Dim Tablica As Collections.Specialized.StringCollection = Files.MiscFileRoutines.ParsePath(FileToEncrypt, True)

            MianaPliku = Tablica(0) & Tablica(1) & System.IO.Path.GetFileName(FileToEncrypt)
            ' A non-empty RedirectPath replaces that target; VB treats Nothing as an empty string
            ' in this comparison.
            If RedirectPath > "" Then MianaPliku = RedirectPath
            ' When only viewing, the target path is used as computed, with no renaming or
            ' overwrite check.
            If Not OnlyForViewing Then
                If Tryb = CryptoStreamMode.Write Then
                    ' If the target already exists, encryption writes next to it as
                    ' name_ENCRYPTED.ext; for example, report.txt becomes report_ENCRYPTED.txt.
                    If My.Computer.FileSystem.FileExists(MianaPliku) Then MianaPliku = Tablica(0) + Tablica(1) + System.IO.Path.GetFileNameWithoutExtension(FileToEncrypt) + "_ENCRYPTED" + IO.Path.GetExtension(FileToEncrypt)
                    ' A leftover decrypt suffix is dropped: report_DECRYPTED.txt first becomes
                    ' report_DECRYPTED_ENCRYPTED.txt and then report_ENCRYPTED.txt.
                    If InStr(MianaPliku, "_DECRYPTED", CompareMethod.Text) > 0 Then MianaPliku = MianaPliku.Replace("_DECRYPTED", "")
                Else
                    ' This mirrors the encryption case: if the target exists, report_ENCRYPTED.txt
                    ' becomes report_ENCRYPTED_DECRYPTED.txt, and the next line reduces it to
                    ' report_DECRYPTED.txt.
                    If My.Computer.FileSystem.FileExists(MianaPliku) Then MianaPliku = Tablica(0) + Tablica(1) + System.IO.Path.GetFileNameWithoutExtension(FileToEncrypt) + "_DECRYPTED" + IO.Path.GetExtension(FileToEncrypt)
                    If InStr(MianaPliku, "_ENCRYPTED", CompareMethod.Text) > 0 Then MianaPliku = MianaPliku.Replace("_ENCRYPTED", "")
                End If
                ' If the chosen name still exists and either overwriting isn't allowed or the file
                ' expires, Files.MiscFileRoutines.IncFileName supplies the name instead. Not binds
                ' tighter than Or, so the test reads (Not OPT.OverwriteTarget) Or Expire.
                If My.Computer.FileSystem.FileExists(MianaPliku) Then
                    If Not OPT.OverwriteTarget Or PosledniInfo.Expire Then
                        MianaPliku = Files.MiscFileRoutines.IncFileName(MianaPliku)
                    End If
                End If
            End If

            ' OpenOrCreate followed by SetLength(0) empties any existing file at the target, so a
            ' shorter output leaves no tail of the old content.
            fsOut = New System.IO.FileStream(MianaPliku, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
            fsOut.SetLength(0)
            '' Buffer for reading and writing.
            Dim buffer As Integer = OPT.BufferSize
            ' ReadBuffer(buffer) holds buffer + 1 bytes, and the reads ask for OPT.BufferSize,
            ' which equals buffer, so the array always has room.
            Dim ReadBuffer(buffer) As Byte

            Dim bytesProcessed As Long = 0
            ' lgth is the length of the whole input file, including the header on decrypt.
            Dim lgth As Long = fsIn.Length

            If lgth > 1048576 Then
                Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "openprogress", 0, 0)
            End If

            If Tryb = CryptoStreamMode.Write Then
                ' These are the same header defaults as on the array path.
                If PosledniInfo.ExpireDate Is Nothing Then PosledniInfo.ExpireDate = "Never"
                If PosledniInfo.Tag Is Nothing Then PosledniInfo.Tag = Helper.SoftName
                ' The header goes straight into fsOut ahead of the ciphertext. BinaryWriter passes
                ' each write through to the same stream, so the order on disk is header first,
                ' then body.
                Dim binaryWriterHead As New IO.BinaryWriter(fsOut)
                '-------------------------------------------------------------------------------------
                binaryWriterHead.Write("IxvonixFileManagerCryptography5")
                binaryWriterHead.Write(PosledniInfo.Alg.ToString)
                binaryWriterHead.Write(PosledniInfo.Hashe.ToString)
                binaryWriterHead.Write(CType(PosledniInfo.KeySize, UInt32))
                ' The input length is stored as a UInt32, so a file of 4,294,967,296 bytes or more
                ' overflows here and the run fails.
                binaryWriterHead.Write(CType(lgth, UInt32))
                binaryWriterHead.Write(PosledniInfo.Expire)
                binaryWriterHead.Write(PosledniInfo.ExpireDate)
                binaryWriterHead.Write(PosledniInfo.Tag)
                ' The same 31-byte marker is encrypted to 32 bytes and stored for CheckOriginal.
                Dim OriginalNazwaPlikuArray() As Byte = System.Text.Encoding.UTF8.GetBytes("IxvonixFileManagerCryptography5")
                Dim OriginalNazwaPliku() As Byte = EncryptChunkData(PosledniInfo, Pass, OriginalNazwaPlikuArray)
                ' On failure the GoTo still runs the Finally, which closes and deletes the partly
                ' written target and marks the scan Aborted.
                If OriginalNazwaPliku Is Nothing Then
                    Result.Succes = False
                    GoTo PrzerwijPracę
                End If
                binaryWriterHead.Write(CType(OriginalNazwaPliku.Length, UInt32))
                binaryWriterHead.Write(OriginalNazwaPliku)
                binaryWriterHead = Nothing

                Select Case PosledniInfo.Alg
                    ' AES relies on the default PKCS7 padding, the same padding the array path
                    ' sets explicitly.
                    Case AlgorithmEnums.AES
                        Dim alg As New RijndaelManaged
                        Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)

                        If Key Is Nothing Then
                            Result.Succes = False
                            GoTo PrzerwijPracę
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(fsOut, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                    ' DES needs KeySize 64; TripleDES and RC2 below take 128 or 192 and 40 to 128.
                    Case AlgorithmEnums.DES
                        Dim alg As New DESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)

                        If Key Is Nothing Then
                            Result.Succes = False
                            GoTo PrzerwijPracę
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(fsOut, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)
                        If Key Is Nothing Then
                            Result.Succes = False
                            GoTo PrzerwijPracę
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(fsOut, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)

                        If Key Is Nothing Then
                            Result.Succes = False
                            GoTo PrzerwijPracę
                        End If
                        alg.Mode = CipherMode.CBC

                        '' Create a CryptoStream. Pass:
                        ''  1. The underlying output stream.
                        ''  2. The encryptor object.
                        ''  3. CryptoStreamMode.Write.
                        outFileStream = New CryptoStream(fsOut, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                End Select
            Else

                ' Skipping the header and counting it as processed makes the loop stop at the end
                ' of the file and starts the progress count at the header's share.
                fsIn.Position = PosledniInfo.AfterHeaderPosition
                bytesProcessed = PosledniInfo.AfterHeaderPosition
                ' There is no pre-fill on this path, so the output file ends up exactly as long as
                ' the plaintext and needs no trim.
                Select Case PosledniInfo.Alg
                    Case AlgorithmEnums.AES
                        Dim alg As New RijndaelManaged
                        Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)
                        If Key Is Nothing Then
                            Result.Succes = False
                            GoTo PrzerwijPracę
                        End If
                        alg.Mode = CipherMode.CBC
                        ' With CryptoStreamMode.Write on a decryptor, ciphertext is pushed in and
                        ' plaintext is written out to fsOut.
                        outFileStream = New CryptoStream(fsOut, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
                    Case AlgorithmEnums.DES
                        Dim alg As New DESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)
                        If Key Is Nothing Then
                            Result.Succes = False
                            GoTo PrzerwijPracę
                        End If

                        alg.Mode = CipherMode.CBC

                        outFileStream = New CryptoStream(fsOut, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)
                        If Key Is Nothing Then
                            Result.Succes = False
                            GoTo PrzerwijPracę
                        End If
                        alg.Mode = CipherMode.CBC


                        outFileStream = New CryptoStream(fsOut, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)
                        If Key Is Nothing Then
                            Result.Succes = False
                            GoTo PrzerwijPracę
                        End If
                        alg.Mode = CipherMode.CBC


                        outFileStream = New CryptoStream(fsOut, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
                End Select
            End If
            '' Read from the input and write to the CryptoStream in chunks.
            Dim chunk As Integer
            '' Loop until we are at the end of the input or an error occurs.

            While bytesProcessed < lgth
                ' A FileStream may return fewer bytes than requested, and only the returned count
                ' is written.
                chunk = fsIn.Read(ReadBuffer, 0, OPT.BufferSize)
                outFileStream.Write(ReadBuffer, 0, chunk)
                bytesProcessed += chunk

                ' On abort the flush still runs, so the target receives partial output, and the
                ' Finally then deletes it because Succes is False.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Result.Succes = False
                    Exit While
                End If
                ' Progress is raised after every chunk, regardless of the file's size.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Progress, CType(bytesProcessed / lgth * 100, Integer), 0, 0, "", "", "", "", 0, 0)
            End While
            '' Flush the output stream.
            outFileStream.FlushFinalBlock()
            '' Close the output file.

            outFileStream.Close()
            outFileStream.Dispose()
            fsIn.Close()
            fsIn.Dispose()
            fsOut.Close()
            fsOut.Dispose()
            ' Setting the references to Nothing makes the Finally skip streams that are already
            ' closed.
            fsIn = Nothing
            fsOut = Nothing
            outFileStream = Nothing

            If Tryb = CryptoStreamMode.Write Then
                ' Assigning Attributes replaces the whole attribute set with this single flag, so
                ' flags such as ReadOnly or Hidden are not kept.
                My.Computer.FileSystem.GetFileInfo(MianaPliku).Attributes = IO.FileAttributes.Encrypted

            End If


        Catch cryptErr1 As CryptographicException
            ' The failure is recorded in Succes, and the Finally removes the target.
            Result.Succes = False
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, cryptErr1.Message, 0, "", "", "", "", 0, 0)
        Catch ex As System.Exception
            Result.Succes = False
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)

        Finally
            ' The close event is sent on every exit, even when no bar was opened.
            Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
            ' Streams left open by a failure or a GoTo are closed here, before the target file is
            ' deleted below.
            If Not fsIn Is Nothing Then
                fsIn.Close()
                fsIn.Dispose()
            End If
            If Not fsOut Is Nothing Then
                fsOut.Close()
                fsOut.Dispose()
            End If
            If Not outFileStream Is Nothing Then
                outFileStream.Close()
                outFileStream.Dispose()
            End If
            If Result.Succes Then
                If Not OnlyForViewing Then
                    ' With OPT.OverwriteSource set and a file that doesn't expire, the source is
                    ' removed and the output is moved onto its name.
                    If OPT.OverwriteSource And Not PosledniInfo.Expire Then
                        If Tryb = CryptoStreamMode.Write Then
                            ' Encryption removes the plaintext source with Files.Action's Shred,
                            ' while decryption simply deletes the encrypted source.
                            With New Files.Action
                                .Shred(FileToEncrypt, True, False)
                            End With
                        Else
                            Dim filey As New IO.FileInfo(FileToEncrypt)
                            filey.Delete()
                        End If
                        ' Every _ENCRYPTED and _DECRYPTED is removed from the source path,
                        ' ignoring case, to get the final name; for example, decrypting
                        ' report_ENCRYPTED.txt ends as report.txt.
                        Dim newnazwa As String = FileToEncrypt
                        newnazwa = Replace(newnazwa, "_ENCRYPTED", "", 1, , CompareMethod.Text)
                        newnazwa = Replace(newnazwa, "_DECRYPTED", "", 1, , CompareMethod.Text)
                        ' The output is moved onto that name, and MianaPliku follows it so that
                        ' the event and ReturnString report the final path.
                        Files.Action.PribenixShellRename(MianaPliku, newnazwa)
                        MianaPliku = newnazwa
                    End If
                End If
                ' A shell event is raised carrying the output's full path and its file name.
                Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Shell, 0, 0, 0, "", "", "", "filecryptography", (MianaPliku), System.IO.Path.GetFileName(MianaPliku))
                ' Status code 76 reports a finished encryption and 77 a finished decryption,
                ' naming the source file.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Status, IIf(Tryb = CryptoStreamMode.Write, 76, 77), FileToEncrypt, 0, "", "", "", "", 0, 0)
            Else
                ' After a failure the shared flag is set to Aborted.
                Helper.ScanResponse = Helper.ScanFilesResponse.Aborted
                ' The target is deleted only when one was chosen and its path differs from the
                ' source's, so a failure doesn't delete the input through its own path.
                If MianaPliku > "" And MianaPliku <> FileToEncrypt Then
                    Dim TargetFile As New IO.FileInfo(MianaPliku)
                    TargetFile.Delete()
                End If
            End If
        End Try
PrzerwijPracę:
        ' This runs after the Finally and after the GoTo exits, so ReturnString holds the last
        ' chosen target, even for a failed run.
        Result.ReturnString = MianaPliku
        Return Result
    End Function
    ''' <summary>
    ''' Encrypt the file into the shared array, with the header the array path writes.
    ''' </summary>
    Friend Function EncryptFileToArray(ByVal FileToEncrypt As String, ByVal Pass As String, ByRef vHeader As HeaderInfo) As ActionResults
        Dim Result As New ActionResults
        Try
            ' The whole file is read into memory and encrypted with vHeader as given, without
            ' ReadHeader; the header plus ciphertext ends up in FileByte.
            Result.Succes = CryptographyArrayToArray(IO.File.ReadAllBytes(FileToEncrypt), Pass, CryptoStreamMode.Write, False, vHeader)
        Catch ex As System.Exception
            ' Errors such as a missing file land here, and Succes then stays as constructed.
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)
            Helper.ScanResponse = Helper.ScanFilesResponse.Aborted
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Decrypts an encrypted file into the shared FileByte, using a header the caller has already
    ''' read, whose AfterHeaderPosition marks where the ciphertext starts. CheckOriginal runs first,
    ''' so a wrong password or an expired header returns before the file is opened. The plaintext is
    ''' written straight into FileByte through a fixed-size MemoryStream and then trimmed to the
    ''' bytes written.
    ''' </summary>
    Friend Function DecryptFileToArray(ByVal FileToDecrypt As String, ByVal Pass As String, ByRef vHeader As HeaderInfo) As ActionResults
        Dim Result As New ActionResults
        If Not CheckOriginal(vHeader, Pass) Then
            Return Result
        End If
        Dim fsIn As System.IO.FileStream = Nothing
        Dim msOUT As System.IO.MemoryStream = Nothing
        Dim outFileStream As CryptoStream = Nothing
        Try
            Helper.ScanResponse = Helper.ScanFilesResponse.Accepted

            Result.Succes = True
            ' Code 74 announces a decryption, as on the other paths.
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Operation, 74, FileToDecrypt, 0, "", "", "", "", 0, 0)
            '' Open the input stream.
            fsIn = New System.IO.FileStream(FileToDecrypt, IO.FileMode.Open, IO.FileAccess.Read)
            Dim lgth As Long = fsIn.Length
            Dim buffer As Integer = OPT.BufferSize
            Dim ReadBuffer(buffer) As Byte
            ' Reading starts past the header, and the progress count starts there too.
            Dim bytesProcessed As Long = vHeader.AfterHeaderPosition
            fsIn.Position = bytesProcessed

            ' ReDim FileByte(n) creates n + 1 bytes, one more than the ciphertext length, and a
            ' plaintext is never longer than its ciphertext, so it always fits. The conversion to
            ' Integer overflows for a body over 2,147,483,647 bytes, and the run fails.
            ReDim FileByte(CType(lgth - bytesProcessed, Integer))
            ' A MemoryStream built over an existing array can't grow and writes straight into that
            ' array, so the decryptor fills FileByte directly.
            msOUT = New System.IO.MemoryStream(FileByte)

            If lgth > 1048576 Then
                Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "openprogress", 0, 0)
            End If

            '-------------------------------------------------------------------------------------
            Select Case vHeader.Alg
                ' The key and V4 are re-derived from Pass and SaltStr; CheckOriginal has already
                ' shown that this password decrypts the marker.
                Case AlgorithmEnums.AES
                    Dim alg As New RijndaelManaged
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If Key Is Nothing Then
                        Result.Succes = False
                        GoTo PrzerwijPracę
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)

                ' DES, TripleDES and RC2 take the same key sizes as on encryption.
                Case AlgorithmEnums.DES
                    Dim alg As New DESCryptoServiceProvider
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If Key Is Nothing Then
                        Result.Succes = False
                        GoTo PrzerwijPracę
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If Key Is Nothing Then
                        Result.Succes = False
                        GoTo PrzerwijPracę
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)

                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim Key() As Byte = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If Key Is Nothing Then
                        Result.Succes = False
                        GoTo PrzerwijPracę
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(msOUT, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
            End Select
            '-------------------------------------------------------------------------------------

            '' Read from the input and write to the CryptoStream in chunks.
            Dim chunk As Integer
            '' Loop until we are at the end of the input or an error occurs.

            While bytesProcessed < lgth
                ' Reads ask for up to OPT.BufferSize bytes, and ReadBuffer has one spare element.
                chunk = fsIn.Read(ReadBuffer, 0, OPT.BufferSize)
                outFileStream.Write(ReadBuffer, 0, chunk)
                bytesProcessed += chunk

                ' On abort the flush still runs and FileByte keeps a partial result, but Succes is
                ' False.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Result.Succes = False
                    Exit While
                End If
                ' Progress is raised after every chunk, measured over the whole file length.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Progress, CType(bytesProcessed / lgth * 100, Integer), 0, 0, "", "", "", "", 0, 0)
            End While
            '' Flush the output stream.
            outFileStream.FlushFinalBlock()
            '' Close the output file.
            fsIn.Close()
            ' FileByte is trimmed to the plaintext length; for example, a 112-byte body in a
            ' 113-byte array that decrypts to 100 bytes leaves Position at 100 and FileByte at 100
            ' bytes. This must happen before the CryptoStream is closed, because closing it also
            ' closes msOUT, whose Position can't be read afterwards. ReDim Preserve copies into a
            ' new array, so FileByte no longer shares msOUT's buffer.
            ReDim Preserve FileByte(CType(msOUT.Position - 1, Int32))
            outFileStream.Close()
            outFileStream.Dispose()
            fsIn.Dispose()
            msOUT.Dispose()
            ' Setting the references to Nothing keeps the Finally from closing these streams a
            ' second time.
            fsIn = Nothing
            msOUT = Nothing
            outFileStream = Nothing
        Catch cryptErr1 As CryptographicException
            ' A failure before the trim leaves FileByte as the pre-sized buffer, holding whatever
            ' had been decrypted into it.
            Result.Succes = False
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, cryptErr1.Message, 0, "", "", "", "", 0, 0)
        Catch ex As System.Exception
            Result.Succes = False
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)

        Finally
            ' The close event is sent on every exit, even when no bar was opened.
            Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
            If Not fsIn Is Nothing Then
                fsIn.Close()
                fsIn.Dispose()
            End If
            If Not outFileStream Is Nothing Then
                outFileStream.Close()
                outFileStream.Dispose()
            End If
            If Not msOUT Is Nothing Then
                msOUT.Close()
                msOUT.Dispose()
            End If
            If Result.Succes Then
                ' Status code 77 reports a finished decryption of the file.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Status, 77, FileToDecrypt, 0, "", "", "", "", 0, 0)
            Else
                ' After a failure the shared flag is set to Aborted.
                Helper.ScanResponse = Helper.ScanFilesResponse.Aborted
            End If
        End Try
PrzerwijPracę:
        ' The label is reached after the Finally on every path, including the missing-key GoTo.
        Return Result
    End Function
    ''' <summary>
    ''' Encrypts a byte array into a new file named after FileToWrite with an _ENCRYPTED suffix,
    ''' writing a header with the marker ending in 4 ahead of the ciphertext. Input bytes before the
    ''' header's AfterHeaderPosition are skipped. Returns True on success.
    ''' </summary>
    Friend Function EncryptArrayToFile(ByVal ArrayToEncrypt() As Byte, ByVal FileToWrite As String, ByVal Pass As String, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean
        ' ReadHeader on the target path in write mode serves only as a gate: when it refuses,
        ' nothing is written. Its result is replaced below.
        Dim PosledniInfo As HeaderInfo = ReadHeader(FileToWrite, CryptoStreamMode.Write, False, True)
        If Not PosledniInfo.Proceed Then
            Return False
        End If
        If DoCheckHeader Then
            ' With DoCheckHeader the header is parsed from the input array, and its
            ' AfterHeaderPosition decides how many leading bytes are skipped.
            PosledniInfo = ReadHeader(ArrayToEncrypt, CryptoStreamMode.Read, False, False)
        Else
            PosledniInfo = vHeader
            If Not PosledniInfo.Proceed Then
                Return False
            End If
        End If

        Dim fsIn As System.IO.MemoryStream = Nothing
        Dim fsOut As System.IO.FileStream = Nothing
        Dim MianaPliku As String = ""
        Dim blDoNotProceed As Boolean = False
        Dim outFileStream As CryptoStream = Nothing
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Try
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Operation, 90, FileToWrite, 0, "", "", "", "", 0, 0)
            '' Open the input stream.
            fsIn = New System.IO.MemoryStream(ArrayToEncrypt)
            ' Only the local parameter is cleared; fsIn still holds the array.
            ArrayToEncrypt = Nothing
            ' The leading bytes up to AfterHeaderPosition are skipped, so a header already present
            ' in the input is left out of the encryption.
            fsIn.Position = PosledniInfo.AfterHeaderPosition
            Dim Tablica As Collections.Specialized.StringCollection = Files.MiscFileRoutines.ParsePath(FileToWrite, True)
            ' An existing _ENCRYPTED is stripped before one is added, so notes_ENCRYPTED.txt stays
            ' notes_ENCRYPTED.txt instead of getting a doubled suffix.
            If InStr(FileToWrite, "_ENCRYPTED", CompareMethod.Text) > 0 Then FileToWrite = FileToWrite.Replace("_ENCRYPTED", "")
            MianaPliku = Tablica(0) + Tablica(1) + System.IO.Path.GetFileNameWithoutExtension(FileToWrite) + "_ENCRYPTED" + IO.Path.GetExtension(FileToWrite)

            ' A decrypt suffix is dropped too: notes_DECRYPTED.txt becomes
            ' notes_DECRYPTED_ENCRYPTED.txt and then notes_ENCRYPTED.txt.
            If InStr(MianaPliku, "_DECRYPTED", CompareMethod.Text) > 0 Then MianaPliku = MianaPliku.Replace("_DECRYPTED", "")
            ' There is no existence check on this path; OpenOrCreate with SetLength(0) replaces
            ' any file already at that name.
            fsOut = New System.IO.FileStream(MianaPliku, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)

            fsOut.SetLength(0)
            '' Buffer for reading and writing.
            Dim buffer As Integer = OPT.BufferSize
            Dim ReadBuffer(buffer) As Byte

            ' Counting the skipped bytes as processed keeps the loop bound and the progress
            ' percentage aligned with fsIn.Length.
            Dim bytesProcessed As Long = PosledniInfo.AfterHeaderPosition
            Dim lgth As Long = fsIn.Length

            If lgth > 1048576 Then
                Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "openprogress", 0, 0)
            End If

            ' This layout holds the marker, algorithm, hash name and key size, then the encrypted
            ' marker. Unlike the header with the marker ending in 5, it has no source length,
            ' expiry flag, expiry date or tag, so there is no source length to trim decrypted
            ' output by.
            Dim binaryWriterHead As New IO.BinaryWriter(fsOut)
            '-------------------------------------------------------------------------------------
            binaryWriterHead.Write("IxvonixFileManagerCryptography4")
            binaryWriterHead.Write(PosledniInfo.Alg.ToString)
            binaryWriterHead.Write(PosledniInfo.Hashe.ToString)
            binaryWriterHead.Write(CType(PosledniInfo.KeySize, UInt32))
            Dim OriginalNazwaPlikuArray() As Byte = System.Text.Encoding.UTF8.GetBytes("IxvonixFileManagerCryptography4")
            ' The 31-byte marker becomes 32 encrypted bytes, which are stored below for
            ' CheckOriginal.
            Dim OriginalNazwaPliku() As Byte = EncryptChunkData(PosledniInfo, Pass, OriginalNazwaPlikuArray)
            ' On failure the GoTo still runs the Finally, which closes the target with whatever
            ' header bytes reached it; this method does not delete that file.
            If OriginalNazwaPliku Is Nothing Then
                blDoNotProceed = True
                GoTo BrakPrzetwarzania
            End If
            binaryWriterHead.Write(CType(OriginalNazwaPliku.Length, UInt32))
            binaryWriterHead.Write(OriginalNazwaPliku)
            binaryWriterHead = Nothing

            Select Case PosledniInfo.Alg
                ' AES relies on the default PKCS7 padding.
                Case AlgorithmEnums.AES
                    Dim alg As New RijndaelManaged
                    Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)

                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(fsOut, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                ' DES needs KeySize 64; TripleDES and RC2 below take 128 or 192 and 40 to 128.
                Case AlgorithmEnums.DES
                    Dim alg As New DESCryptoServiceProvider
                    Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)

                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(fsOut, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(fsOut, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)

                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(fsOut, alg.CreateEncryptor(Key, V4), CryptoStreamMode.Write)
            End Select

            '-------------------------------------------------------------------------------------

            '' Read from the input and write to the CryptoStream in chunks.
            Dim chunk As Integer
            '' Loop until we are at the end of the input or an error occurs.
            While bytesProcessed < lgth
                ' Up to OPT.BufferSize bytes are read from the array, and only the returned count
                ' is encrypted.
                chunk = fsIn.Read(ReadBuffer, 0, OPT.BufferSize)
                outFileStream.Write(ReadBuffer, 0, chunk)
                bytesProcessed += chunk
                ' On abort the partial output is flushed and stays on disk, and the method returns
                ' False.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    blDoNotProceed = True
                    Exit While
                End If

                ' Progress is raised after every chunk; because the count begins at the skipped
                ' bytes, it ends at 100.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Progress, CType(bytesProcessed / lgth * 100, Integer), 0, 0, "", "", "", "", 0, 0)
            End While
            '' Flush the output stream.
            outFileStream.FlushFinalBlock()

            '' Close the output file.

            outFileStream.Close()
            outFileStream.Dispose()
            fsIn.Close()
            fsIn.Dispose()
            fsOut.Close()
            fsOut.Dispose()
            ' Setting the references to Nothing stops the Finally from closing these streams
            ' again.
            fsOut = Nothing
            fsIn = Nothing
            outFileStream = Nothing

            ' All attributes of the new file are replaced with the single Encrypted flag.
            My.Computer.FileSystem.GetFileInfo(MianaPliku).Attributes = IO.FileAttributes.Encrypted
        Catch cryptErr1 As CryptographicException
            ' Both handlers set the failure flag and log code 75 with the exception text.
            blDoNotProceed = True
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, cryptErr1.Message, 0, "", "", "", "", 0, 0)
        Catch ex As System.Exception
            blDoNotProceed = True
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)

        Finally
            ' The close event is sent on every exit, even when no bar was opened.
            Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
            If Not fsIn Is Nothing Then
                fsIn.Close()
                fsIn.Dispose()
            End If
            If Not fsOut Is Nothing Then
                fsOut.Close()
                fsOut.Dispose()
            End If
            If Not outFileStream Is Nothing Then
                outFileStream.Close()
                outFileStream.Dispose()
            End If

            If Not blDoNotProceed Then
                ' Status code 92 names the target path the caller passed, not the suffixed file
                ' actually written.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Status, 92, FileToWrite, 0, "", "", "", "", 0, 0)
            Else
                ' After a failure the shared flag is set to Aborted.
                Helper.ScanResponse = Helper.ScanFilesResponse.Aborted

            End If
        End Try
BrakPrzetwarzania:
        ' The result is True unless some step flagged a failure.
        Return Not blDoNotProceed
    End Function

    ''' <summary>
    ''' Decrypts a header-prefixed byte array into a new file named after FileToWrite with a
    ''' _DECRYPTED suffix. The header comes from the array or from vHeader, and CheckOriginal must
    ''' accept the dates and the password before the target is created. Returns True on success.
    ''' </summary>
    Friend Function DecryptArrayToFile(ByVal ArrayToDecrypt() As Byte, ByVal FileToWrite As String, ByVal Pass As String, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean
        ' This is the same target-path gate as in EncryptArrayToFile: a refusal returns False
        ' before anything else happens.
        Dim PosledniInfo As HeaderInfo = ReadHeader(FileToWrite, CryptoStreamMode.Write, False, True)
        If Not PosledniInfo.Proceed Then
            Return False
        End If

        If DoCheckHeader Then
            ' The header parsed from the array supplies the algorithm, the key size and the
            ' position where the ciphertext starts.
            PosledniInfo = ReadHeader(ArrayToDecrypt, CryptoStreamMode.Read, False, False)
        Else
            PosledniInfo = vHeader
            If Not PosledniInfo.Proceed Then
                Return False
            End If
        End If
        ' A wrong password or an expiry outside its window is refused here, before anything is
        ' written.
        If Not CheckOriginal(PosledniInfo, Pass) Then
            Return False
        End If

        Dim fsIn As System.IO.MemoryStream = Nothing
        Dim fsOut As System.IO.FileStream = Nothing
        Dim MianaPliku As String = ""
        Dim blDoNotProceed As Boolean = False
        Dim outFileStream As CryptoStream = Nothing
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Try
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Operation, 91, FileToWrite, 0, "", "", "", "", 0, 0)
            '' Open the input stream.
            fsIn = New System.IO.MemoryStream(ArrayToDecrypt)
            ' Only the local parameter is cleared; fsIn still holds the data.
            ArrayToDecrypt = Nothing
            Dim Tablica As Collections.Specialized.StringCollection = Files.MiscFileRoutines.ParsePath(FileToWrite, True)
            If InStr(MianaPliku, "_DECRYPTED", CompareMethod.Text) > 0 Then MianaPliku = MianaPliku.Replace("_DECRYPTED", "")
            ' For example, notes.txt becomes notes_DECRYPTED.txt.
            MianaPliku = Tablica(0) + Tablica(1) + System.IO.Path.GetFileNameWithoutExtension(FileToWrite) + "_DECRYPTED" + IO.Path.GetExtension(FileToWrite)

            ' An encrypt suffix is dropped: notes_ENCRYPTED.txt becomes
            ' notes_ENCRYPTED_DECRYPTED.txt and then notes_DECRYPTED.txt.
            If InStr(MianaPliku, "_ENCRYPTED", CompareMethod.Text) > 0 Then MianaPliku = MianaPliku.Replace("_ENCRYPTED", "")
            ' Together with SetLength(0) below, this truncates and replaces any existing file with
            ' this name.
            fsOut = New System.IO.FileStream(MianaPliku, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)

            fsOut.SetLength(0)
            '' Buffer for reading and writing.
            Dim buffer As Integer = OPT.BufferSize
            Dim ReadBuffer(buffer) As Byte

            Dim bytesProcessed As Long = 0
            Dim lgth As Long = fsIn.Length

            If lgth > 1048576 Then
                Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "openprogress", 0, 0)
            End If
            ' Reading starts at the ciphertext, and the skipped header counts toward progress.
            fsIn.Position = PosledniInfo.AfterHeaderPosition
            bytesProcessed = PosledniInfo.AfterHeaderPosition


            Select Case PosledniInfo.Alg
                ' Without a pre-filled buffer, the file receives exactly the plaintext bytes, so
                ' no length trim is needed here.
                Case AlgorithmEnums.AES
                    Dim alg As New RijndaelManaged
                    Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If

                    ' CBC runs with V4 re-derived from the same password and SaltStr used to
                    ' encrypt.
                    alg.Mode = CipherMode.CBC
                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(fsOut, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)


                ' DES needs KeySize 64, TripleDES 128 or 192, and RC2 40 to 128.
                Case AlgorithmEnums.DES
                    Dim alg As New DESCryptoServiceProvider
                    Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(fsOut, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)

                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(fsOut, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)

                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim Key() As Byte = CreateKey(PosledniInfo.Alg, Pass, PosledniInfo.Hashe, PosledniInfo.KeySize)
                    If Key Is Nothing Then
                        blDoNotProceed = True
                        GoTo BrakPrzetwarzania
                    End If
                    alg.Mode = CipherMode.CBC

                    '' Create a CryptoStream. Pass:
                    ''  1. The underlying output stream.
                    ''  2. The encryptor object.
                    ''  3. CryptoStreamMode.Write.
                    outFileStream = New CryptoStream(fsOut, alg.CreateDecryptor(Key, V4), CryptoStreamMode.Write)
            End Select

            '' Read from the input and write to the CryptoStream in chunks.
            Dim chunk As Integer
            '' Loop until we are at the end of the input or an error occurs.

            While bytesProcessed < lgth

                ' The decryptor keeps the last block back until FlushFinalBlock checks and strips
                ' its padding.
                chunk = fsIn.Read(ReadBuffer, 0, OPT.BufferSize)
                outFileStream.Write(ReadBuffer, 0, chunk)
                bytesProcessed += chunk
                ' On abort the partial plaintext is flushed and left on disk, and the method
                ' returns False.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    blDoNotProceed = True
                    Exit While
                End If

                ' Progress is raised after every chunk, measured over the whole array including
                ' the header.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Progress, CType(bytesProcessed / lgth * 100, Integer), 0, 0, "", "", "", "", 0, 0)

            End While
            '' Flush the output stream.
            outFileStream.FlushFinalBlock()

            '' Close the output file.

            outFileStream.Close()
            outFileStream.Dispose()
            fsIn.Close()
            fsIn.Dispose()
            fsOut.Close()
            fsOut.Dispose()
            ' Setting the references to Nothing stops the Finally from closing these streams
            ' again.
            fsOut = Nothing
            fsIn = Nothing
            outFileStream = Nothing


            ' As on the encrypt path, the output's attributes are replaced with the single
            ' Encrypted flag.
            My.Computer.FileSystem.GetFileInfo(MianaPliku).Attributes = IO.FileAttributes.Encrypted

        Catch cryptErr1 As CryptographicException
            ' Padding errors from FlushFinalBlock, for example from damaged ciphertext, arrive
            ' here as a CryptographicException.
            blDoNotProceed = True
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, cryptErr1.Message, 0, "", "", "", "", 0, 0)
        Catch ex As System.Exception
            blDoNotProceed = True
            Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Action, 75, ex.Message, 0, "", "", "", "", 0, 0)

        Finally
            ' The close event is sent on every exit, even when no bar was opened.
            Helper.RaiseMyEvent(Messkeys.OPEN_close_progressbar, ConnectionTypes.Listing, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
            If Not fsIn Is Nothing Then
                fsIn.Close()
                fsIn.Dispose()
            End If
            If Not fsOut Is Nothing Then
                fsOut.Close()
                fsOut.Dispose()
            End If
            If Not outFileStream Is Nothing Then
                outFileStream.Close()
                outFileStream.Dispose()
            End If

            If Not blDoNotProceed Then
                ' Status code 93 names the caller's target path, not the suffixed file actually
                ' written.
                Helper.RaiseMyEvent(Messkeys.LogInfo, ConnectionTypes.Status, 93, FileToWrite, 0, "", "", "", "", 0, 0)
            Else
                ' After a failure the shared flag is set to Aborted.
                Helper.ScanResponse = Helper.ScanFilesResponse.Aborted
            End If
        End Try
BrakPrzetwarzania:
        ' The result is True unless some step flagged a failure.
        Return Not blDoNotProceed
    End Function
#End Region
End Class
End Namespace
