''' <summary>
''' Cryptography jobs G20 to G23 through GaltaRel.Cryptography, with ArchCryptHost answering the
''' password ("pass") and salt ("salt") requests as a program does.
''' </summary>
Public Class CryptographyTests

    Private Const Pass As String = "correct horse"

    Private Shared Function NewHeader(ByVal Alg As AlgorithmEnums, ByVal KeySize As Short) As HeaderInfo
        Dim hd As New HeaderInfo
        hd.Alg = Alg
        hd.Hashe = HASHEnums.MD5
        hd.KeySize = KeySize
        hd.Proceed = True
        Return hd
    End Function

    Private Shared Function Encrypt(ByVal Plain As String, ByVal Target As String, ByVal Header As HeaderInfo) As Boolean
        Return Cryptography.Cryptography.FileEncrypting(Plain, Pass, False, FileProcessingMethod.FileToFile, Target, Header, True).Succes
    End Function

    Private Shared Function Decrypt(ByVal Enc As String, ByVal Target As String, ByVal Password As String) As Boolean
        Return Cryptography.Cryptography.FileDecrypting(Enc, Password, FileProcessingMethod.FileToFile, True, Nothing, False, False, Target, True, False).Succes
    End Function

    <Fact>
    Public Sub G20_FileEncryptedAndDecryptedBack_WithEveryAlgorithm()
        Using h As New ArchCryptHost()
            Dim plain As String = h.MakeFile("plain.bin", 5000)
            For Each alg As AlgorithmEnums In [Enum].GetValues(GetType(AlgorithmEnums))
                Dim size As String = Cryptography.Functions.GetKeySizes(alg).Last()
                Dim tag As String = alg.ToString() & size
                Dim enc As String = IO.Path.Combine(h.Root, tag & ".enc")
                Dim dec As String = IO.Path.Combine(h.Root, tag & ".dec")
                Assert.True(Encrypt(plain, enc, NewHeader(alg, CShort(size))), tag & " encrypt")
                Assert.True(Decrypt(enc, dec, Pass), tag & " decrypt")
                Assert.True(ArchCryptHost.SameBytes(plain, dec), tag & " bytes")
            Next
            ' Opening a container asks the host for the password ("pass") and decrypts it for viewing.
            Dim view As String = IO.Path.Combine(h.Root, "view.bin")
            h.PassAnswer = Pass
            Dim st As FileCryptStatus = Cryptography.Cryptography.CheckEncryptedToOpen(IO.Path.Combine(h.Root, "AES256.enc"), FileProcessingMethod.FileToFile, view)
            Assert.True(st.IsEncrypted AndAlso st.ProceedToOpen, "CheckEncryptedToOpen")
            Assert.True(ArchCryptHost.SameBytes(plain, view), "CheckEncryptedToOpen bytes")
            st = Cryptography.Cryptography.CheckEncryptedToOpen(plain, FileProcessingMethod.FileToFile, view)
            Assert.True(Not st.IsEncrypted AndAlso st.ProceedToOpen AndAlso st.OutPath = plain, "plain file opens as it is")
        End Using
    End Sub

    <Fact>
    Public Sub G21_TextAndByteArrays_EncryptedAndDecryptedBack()
        Using h As New ArchCryptHost()
            Dim text As String = "Zażółć gęślą jaźń - " & New String("x"c, 300)
            Assert.True(Cryptography.Cryptography.TextEncrypting(text, Pass, True, FileProcessingMethod.DataToText), "TextEncrypting")
            Dim cipher As String = ReturnString
            Assert.False(cipher.Contains("gęślą"))
            Assert.True(Cryptography.Cryptography.TextDecrypting(cipher, Pass, FileProcessingMethod.DataToText), "TextDecrypting")
            Assert.Equal(text, ReturnString)

            Dim data(2999) As Byte
            Call New Random(7).NextBytes(data)
            Assert.True(Cryptography.Cryptography.DataEncrypting(data, Pass, True, FileProcessingMethod.DataToArray, ""), "DataEncrypting")
            Dim enc As Byte() = FileByte
            Assert.False(enc.Skip(enc.Length - data.Length).SequenceEqual(data))
            Assert.True(Cryptography.Cryptography.DataDecrypting(enc, Pass, FileProcessingMethod.DataToArray), "DataDecrypting")
            Assert.Equal(data, FileByte)
        End Using
    End Sub

    <Fact>
    Public Sub G22_HeaderRead_FromFileBytesAndText()
        Using h As New ArchCryptHost()
            Dim plain As String = h.MakeFile("plain.bin", 100)
            Dim enc As String = IO.Path.Combine(h.Root, "plain.enc")
            Dim hd As HeaderInfo = NewHeader(AlgorithmEnums.TripleDES, 192)
            hd.Hashe = HASHEnums.SHA256
            Assert.True(Encrypt(plain, enc, hd))
            Dim r As HeaderInfo = ReadHeader(enc, Security.Cryptography.CryptoStreamMode.Read, False, False)
            Assert.True(r.Existing AndAlso r.Proceed)
            Assert.Equal(AlgorithmEnums.TripleDES, r.Alg)
            Assert.Equal(HASHEnums.SHA256, r.Hashe)
            Assert.Equal(192S, r.KeySize)
            Assert.Equal(100, r.SourceLenght)
            Assert.Equal("Never", r.ExpireDate)
            ' Encrypting a container a second time is refused.
            Assert.False(ReadHeader(enc, Security.Cryptography.CryptoStreamMode.Write, False, False).Proceed)

            hd = NewHeader(AlgorithmEnums.RC2, 64)
            hd.Hashe = HASHEnums.SHA1
            Assert.True(Cryptography.Cryptography.DataEncrypting(IO.File.ReadAllBytes(plain), Pass, False, FileProcessingMethod.DataToArray, "", hd))
            For Each got As HeaderInfo In {ReadHeader(FileByte, Security.Cryptography.CryptoStreamMode.Read, False, False),
                                          ReadHeader(True, Security.Cryptography.CryptoStreamMode.Read, False, False),
                                          ReadHeader(True, Text.Encoding.UTF8.GetString(FileByte), Security.Cryptography.CryptoStreamMode.Read, False, False)}
                Assert.True(got.Existing AndAlso got.Proceed)
                Assert.Equal(AlgorithmEnums.RC2, got.Alg)
                Assert.Equal(HASHEnums.SHA1, got.Hashe)
                Assert.Equal(64S, got.KeySize)
                Assert.Equal(100, got.SourceLenght)
            Next

            ' A plain file has no header: it may be encrypted, not decrypted.
            r = ReadHeader(plain, Security.Cryptography.CryptoStreamMode.Read, False, False)
            Assert.False(r.Existing OrElse r.Proceed)
            Assert.True(ReadHeader(plain, Security.Cryptography.CryptoStreamMode.Write, False, False).Proceed)
        End Using
    End Sub

    <Fact>
    Public Sub G23_HashesAndCrc32_MatchKnownValues()
        Using h As New ArchCryptHost()
            Dim f As String = IO.Path.Combine(h.Root, "abc.txt")
            IO.File.WriteAllText(f, "abc")
            Dim known As New Dictionary(Of HASHEnums, String) From {
                {HASHEnums.MD5, "900150983cd24fb0d6963f7d28e17f72"},
                {HASHEnums.SHA1, "a9993e364706816aba3e25717850c26c9cd0d89d"},
                {HASHEnums.SHA256, "ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad"},
                {HASHEnums.SHA384, "cb00753f45a35e8bb5a03d699ac65007272c32ab0eded1631a8b605a43ff5bed8086072ba1e7cc2358baeca134c825a7"},
                {HASHEnums.SHA512, "ddaf35a193617abacc417349ae20413112e6fa4e89a97ea20a9eeee64b55d39a2192992a274fc1a836ba3c23a3feebbd454d4423643ce80e2a9ac94fa54ca49f"}}
            For Each kv In known
                Assert.Equal(kv.Value, Cryptography.Functions.GetFileHash(f, AlgorithmEnums.AES, kv.Key))
                Assert.Equal(kv.Value, Cryptography.Functions.GetTextHash("abc", AlgorithmEnums.AES, kv.Key))
                Assert.Equal(kv.Key, Cryptography.Functions.ConvertToHash(kv.Key.ToString()))
            Next
            ' A character the ANSI code page of a double-byte culture holds in two bytes.
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Try
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ja-JP")
                Assert.Equal("00110af8b4393ef3f72c50be5b332bec", Cryptography.Functions.GetTextHash("日本語", AlgorithmEnums.AES, HASHEnums.MD5))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
            Assert.Equal("352441C2", Cryptography.Functions.GetCRC32(f))
            Assert.Equal("352441C2", Cryptography.Functions.GetFileHash(f, AlgorithmEnums.AES, HASHEnums.CRC32))
            Assert.Equal(HASHEnums.CRC32, Cryptography.Functions.ConvertToHash("CRC32"))
            Assert.Equal({"128", "192", "256"}, Cryptography.Functions.GetKeySizes(AlgorithmEnums.AES))
            Assert.Equal({"64"}, Cryptography.Functions.GetKeySizes(AlgorithmEnums.DES))
            Assert.Equal({"128", "192"}, Cryptography.Functions.GetKeySizes(AlgorithmEnums.TripleDES))
            Assert.Equal({"40", "64", "96", "128"}, Cryptography.Functions.GetKeySizes(AlgorithmEnums.RC2))
            For Each alg As AlgorithmEnums In [Enum].GetValues(GetType(AlgorithmEnums))
                Assert.Equal(alg, Cryptography.Functions.ConvertToAlgoritm(alg.ToString()))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Password_WrongShortOrCancelled_IsRefused()
        Using h As New ArchCryptHost()
            Dim plain As String = h.MakeFile("plain.bin", 500)
            Dim enc As String = IO.Path.Combine(h.Root, "plain.enc")
            Dim dec As String = IO.Path.Combine(h.Root, "plain.dec")
            Assert.True(Encrypt(plain, enc, NewHeader(AlgorithmEnums.AES, 256)))
            Assert.False(Decrypt(enc, dec, "wrong password"))
            Assert.False(IO.File.Exists(dec))
            h.PassAnswer = "cancel"
            Assert.False(Decrypt(enc, dec, ""))
            Assert.False(Cryptography.Cryptography.FileEncrypting(plain, "1234567", False, FileProcessingMethod.FileToFile, IO.Path.Combine(h.Root, "short.enc"), NewHeader(AlgorithmEnums.AES, 256), True).Succes)
            Assert.False(IO.File.Exists(IO.Path.Combine(h.Root, "short.enc")))
            Assert.True(IO.File.Exists(enc), "a refused decryption keeps the container")
        End Using
    End Sub

    <Fact>
    Public Sub Expiry_ExpiredOrClockSetBack_IsRefusedEverywhere_ValidOneOpens()
        Using h As New ArchCryptHost()
            Dim plain As String = h.MakeFile("plain.bin", 500)
            Dim make As Func(Of String, Date, Date, String) =
                Function(name, expires, made)
                    Dim hd As HeaderInfo = NewHeader(AlgorithmEnums.AES, 128)
                    hd.Expire = True
                    hd.ExpireDate = expires.ToShortDateString()
                    hd.Tag = made.ToShortDateString()
                    Dim enc As String = IO.Path.Combine(h.Root, name)
                    Assert.True(Encrypt(plain, enc, hd))
                    Return enc
                End Function
            Dim expired As String = make("expired.enc", Today.AddDays(-1), Today.AddDays(-10))
            Dim setBack As String = make("setback.enc", Today.AddDays(10), Today.AddDays(1))
            Dim valid As String = make("valid.enc", Today.AddDays(10), Today)
            h.PassAnswer = Pass
            For Each enc As String In {expired, setBack}
                Assert.False(Decrypt(enc, enc & ".dec", Pass), enc)
                Assert.False(Cryptography.Cryptography.FileDecrypting(enc, Pass, FileProcessingMethod.FileToArray, True, Nothing, False, False, "", True, False).Succes, enc & " to array")
                Assert.False(Cryptography.Cryptography.CheckEncryptedToOpen(enc, FileProcessingMethod.FileToFile, enc & ".view").ProceedToOpen, enc & " open")
                Assert.False(IO.File.Exists(enc & ".dec") OrElse IO.File.Exists(enc & ".view"), enc & " left plain output")
            Next
            Assert.True(Decrypt(valid, valid & ".dec", Pass))
            Assert.True(ArchCryptHost.SameBytes(plain, valid & ".dec"))

            ' The same rule for a container held in memory.
            Dim mem As HeaderInfo = NewHeader(AlgorithmEnums.AES, 128)
            mem.Expire = True
            mem.ExpireDate = Today.AddDays(-1).ToShortDateString()
            mem.Tag = Today.AddDays(-10).ToShortDateString()
            Assert.True(Cryptography.Cryptography.DataEncrypting(IO.File.ReadAllBytes(plain), Pass, False, FileProcessingMethod.DataToArray, "", mem))
            Dim box As Byte() = FileByte
            Assert.False(Cryptography.Cryptography.DataDecrypting(box, Pass, FileProcessingMethod.DataToArray), "array to array")
            Assert.False(Cryptography.Cryptography.DataDecrypting(box, Pass, FileProcessingMethod.DataToFile, IO.Path.Combine(h.Root, "fromarray.bin")), "array to file")
            Assert.False(IO.File.Exists(IO.Path.Combine(h.Root, "fromarray_DECRYPTED.bin")) AndAlso IO.File.ReadAllBytes(IO.Path.Combine(h.Root, "fromarray_DECRYPTED.bin")).Length > 0, "array to file left plain output")
        End Using
    End Sub

    <Fact>
    Public Sub FileToArrayAndText_DecryptToThePlainContent()
        Using h As New ArchCryptHost()
            Dim plain As String = IO.Path.Combine(h.Root, "plain.txt")
            IO.File.WriteAllText(plain, "line one" & vbLf & New String("z"c, 1000))
            Dim enc As String = IO.Path.Combine(h.Root, "plain.enc")
            Assert.True(Encrypt(plain, enc, NewHeader(AlgorithmEnums.AES, 256)))
            Assert.True(Cryptography.Cryptography.FileDecrypting(enc, Pass, FileProcessingMethod.FileToArray, True, Nothing, False, False, "", True, False).Succes)
            Assert.Equal(IO.File.ReadAllBytes(plain), FileByte)
            Dim r As ValraBex.Helper.ActionResults = Cryptography.Cryptography.FileDecrypting(enc, Pass, FileProcessingMethod.FileToText, True, Nothing, False, False, "", True, False)
            Assert.Equal(IO.File.ReadAllText(plain), r.ReturnString)
            Assert.True(r.Succes, "FileToText")
        End Using
    End Sub

    <Fact>
    Public Sub FileEncryptedToArray_DecryptsBackToTheFile_ExpiryKept()
        Using h As New ArchCryptHost()
            Dim plain As String = h.MakeFile("plain.bin", 3000)
            Assert.True(Cryptography.Cryptography.FileEncrypting(plain, Pass, True, FileProcessingMethod.FileToArray, "", Nothing, True).Succes, "FileToArray")
            Assert.True(Cryptography.Cryptography.DataDecrypting(FileByte, Pass, FileProcessingMethod.DataToArray), "DataDecrypting")
            Assert.Equal(IO.File.ReadAllBytes(plain), FileByte)
            Dim asText As ValraBex.Helper.ActionResults = Cryptography.Cryptography.FileEncrypting(plain, Pass, True, FileProcessingMethod.FileToText, "", Nothing, True)
            Assert.True(asText.Succes, "FileToText")
            ' The text holds the container byte for byte, so the text decryption reads it back.
            Assert.True(Cryptography.Cryptography.TextDecrypting(asText.ReturnString, Pass, FileProcessingMethod.DataToArray), "TextDecrypting")
            Assert.Equal(IO.File.ReadAllBytes(plain), FileByte)
            Assert.True(Cryptography.Cryptography.TextDecrypting(asText.ReturnString, Pass, FileProcessingMethod.DataToFile, IO.Path.Combine(h.Root, "fromtext.bin")), "TextDecrypting to file")
            Assert.True(ArchCryptHost.SameBytes(plain, IO.Path.Combine(h.Root, "fromtext_DECRYPTED.bin")))
            Dim hd As HeaderInfo = NewHeader(AlgorithmEnums.AES, 128)
            hd.Expire = True
            hd.ExpireDate = Today.AddDays(-1).ToShortDateString()
            hd.Tag = Today.AddDays(-10).ToShortDateString()
            Assert.True(Cryptography.Cryptography.FileEncrypting(plain, Pass, False, FileProcessingMethod.FileToArray, "", hd, True).Succes)
            Assert.False(Cryptography.Cryptography.DataDecrypting(FileByte, Pass, FileProcessingMethod.DataToArray), "expired")
        End Using
    End Sub

    <Fact>
    Public Sub HeaderVersion4_ArrayWrittenToFile_IsReadAndDecryptedBack()
        Using h As New ArchCryptHost()
            Dim data(999) As Byte
            Call New Random(3).NextBytes(data)
            ' The array writers name their output beside the given path (name_ENCRYPTED.ext).
            Dim v4 As String = IO.Path.Combine(h.Root, "v4_ENCRYPTED.bin")
            Assert.True(Cryptography.Cryptography.DataEncrypting(data, Pass, True, FileProcessingMethod.DataToFile, IO.Path.Combine(h.Root, "v4.bin")))
            Dim r As HeaderInfo = ReadHeader(v4, Security.Cryptography.CryptoStreamMode.Read, False, False)
            Assert.True(r.Existing AndAlso r.Proceed AndAlso r.Header.EndsWith("4"))
            Assert.Equal(AlgorithmEnums.AES, r.Alg)
            Assert.Equal(256S, r.KeySize)
            Assert.True(Cryptography.Cryptography.FileDecrypting(v4, Pass, FileProcessingMethod.FileToArray, True, Nothing, False, False, "", True, False).Succes)
            Assert.Equal(data, FileByte)
            Assert.True(Cryptography.Cryptography.DataDecrypting(IO.File.ReadAllBytes(v4), Pass, FileProcessingMethod.DataToFile, IO.Path.Combine(h.Root, "back.bin")))
            Assert.Equal(data, IO.File.ReadAllBytes(IO.Path.Combine(h.Root, "back_DECRYPTED.bin")))
        End Using
    End Sub

    <Fact>
    Public Sub CheckEncryptedToOpen_WithoutRedirect_KeepsTheContainer()
        Using h As New ArchCryptHost()
            Dim plain As String = h.MakeFile("plain.bin", 700)
            Assert.True(Encrypt(plain, IO.Path.Combine(h.Root, "box.enc"), NewHeader(AlgorithmEnums.AES, 256)))
            Dim container As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(h.Root, "box.enc"))
            h.PassAnswer = Pass
            ' With no redirect the viewing copy would go to the container's own path.
            Cryptography.Cryptography.CheckEncryptedToOpen(IO.Path.Combine(h.Root, "box.enc"), FileProcessingMethod.FileToFile)
            Assert.Equal(container, IO.File.ReadAllBytes(IO.Path.Combine(h.Root, "box.enc")))
        End Using
    End Sub

End Class
