''' <summary>
''' Exercises CSecurity: string encryption with each provider, text, stream and file hashes, random
''' passwords, and file encryption in the current and older formats. Each instance makes its own
''' random directory under the temp path. NewFile places files there, and EncryptedFile builds a
''' plain file plus its encrypted copy, so decryption tests start from known input. Expected digests
''' and ciphertexts are fixed Base64 strings the outputs must match exactly.
''' </summary>
Public Class SecurityTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh directory and file
    ''' names can repeat across tests.
    ''' </summary>
    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Function NewFile(name As String, data As Byte()) As String
        Dim p As String = Path.Combine(Dir, name)
        ' With Nothing, only the path is returned, so an output file can be named before it
        ' exists.
        If data IsNot Nothing Then File.WriteAllBytes(p, data)
        Return p
    End Function

    Private Function EncryptedFile(name As String, text As String, key As String) As String
        Dim enc As String = NewFile(name & ".enc", Nothing)
        ' The text is stored as ASCII, so decrypted output is compared through Encoding.ASCII.
        Call New CSecurity().EncryptFile(NewFile(name, Encoding.ASCII.GetBytes(text)), enc, key)
        Return enc
    End Function

    <Fact>
    Public Sub StringEncryptionRoundTripsAndRejectsBadKeys()
        Dim sec As New CSecurity()
        Dim cipher As String = sec.Encrypt("Hello, wörld € 日本", "k3y-text")
        Assert.NotEqual("Hello, wörld € 日本", cipher)
        Assert.Equal("Hello, wörld € 日本", sec.Decrypt(cipher, "k3y-text"))
        ' A fixed ciphertext under key "k" pins the default provider's output, so existing
        ' ciphertext must keep decrypting.
        Assert.Equal("café", sec.Decrypt("1P5il4d2/K68hCxNSaI0dA==", "k"))
        ' Nothing as text gives Nothing back, while an empty key raises CryptographicException.
        Assert.Null(sec.Encrypt(Nothing, "k3y-text"))
        Assert.Throws(Of CryptographicException)(Function() sec.Encrypt("text", ""))
        Dim wrong As String = Nothing
        ' A wrong key may throw on bad padding or return garbage, so both outcomes are accepted as
        ' long as the text is not recovered.
        Try
            wrong = sec.Decrypt(cipher, "other-key")
        Catch ex As CryptographicException
        End Try
        Assert.NotEqual("Hello, wörld € 日本", wrong)
    End Sub

    <Theory>
    <InlineData(CSecurity.SymmectricProviders.DES, 8)>
    <InlineData(CSecurity.SymmectricProviders.RC2, 8)>
    <InlineData(CSecurity.SymmectricProviders.TripleDES, 8)>
    <InlineData(CSecurity.SymmectricProviders.Rijndael, 16)>
    Public Sub EachProviderEncryptsWithItsOwnAlgorithm(provider As CSecurity.SymmectricProviders, blockBytes As Integer)
        Dim sec As New CSecurity(provider)
        Dim cipher As String = sec.Encrypt("abc", "key1")
        ' Three plain bytes pad up to one block, so the decoded length is the block size: 8 for
        ' DES, RC2 and TripleDES, and 16 for Rijndael.
        Assert.Equal(blockBytes, Convert.FromBase64String(cipher).Length)
        Assert.Equal("abc", sec.Decrypt(cipher, "key1"))
    End Sub

    <Fact>
    Public Sub GivenAlgorithmIsUsed()
        ' A given algorithm object must produce the same ciphertext as the TripleDES enum choice,
        ' so encryption is deterministic for a given key and text.
        Dim given As New CSecurity(New TripleDESCryptoServiceProvider)
        Assert.Equal(New CSecurity(CSecurity.SymmectricProviders.TripleDES).Encrypt("abc", "key1"), given.Encrypt("abc", "key1"))
    End Sub

    <Fact>
    Public Sub RandomPasswdIsLowerCaseWithADigitAndLeadingLetter()
        For n As Integer = 1 To 200
            Dim pwd As String = CSecurity.RandomPasswd(8)
            ' Over 200 tries, every password must start with a lower-case letter, use only
            ' lower-case letters and digits, and contain at least one digit.
            Assert.Matches("^[a-z][a-z0-9]{7}$", pwd)
            Assert.Matches("[0-9]", pwd)
        Next
        ' With True as the second argument, at least one of 400 three-character passwords must
        ' begin with a digit.
        Assert.Contains(Enumerable.Range(0, 400).Select(Function(n) CSecurity.RandomPasswd(3, True)), Function(p) Char.IsDigit(p(0)))
    End Sub

    <Fact>
    Public Sub TextHashesAreBase64OfTheUtf16Text()
        Assert.Equal("CUM+EJS2VrC1KDWZPgNmte==", CSecurity.ComputeHash(MD5.Create(), "secret"))
        Assert.Equal("mt5DVBldiTF8CcYk2QOqAqRmLW1=", CSecurity.SHA1ComputeHash("secret"))
        Assert.Equal("s6gpcGd3BVhm5OAcFx4PlWLcuDJp2WPQrRskR9JBAaD=", CSecurity.SHA256ComputeHash("secret"))
        Assert.Equal("2YTmx6mUH3ail2hHCazS0b430n1eDBcQRs9jPFRCiQtNmNCKKABQjk0gzrWzZml87p3xPOPm9kZIsJ/1Fd96Mk==", CSecurity.SHA512Hash("secret"))
    End Sub

    <Fact>
    Public Sub SHA1CompareMatchesOnlyTheHashedText()
        ' Comparison is case-sensitive, because the hash is taken over the exact text.
        Assert.True(CSecurity.SHA1Compare("secret", "mt5DVBldiTF8CcYk2QOqAqRmLW1="))
        Assert.False(CSecurity.SHA1Compare("Secret", "mt5DVBldiTF8CcYk2QOqAqRmLW1="))
    End Sub

    <Fact>
    Public Sub FileAndStreamHashes()
        Dim data As Byte() = Encoding.ASCII.GetBytes("hello")
        Dim hex As String = CSecurity.FileHashSHA512(NewFile("h.txt", data))
        ' File hashes are hex bytes joined by dashes, so 64 bytes give 64 pairs plus 63 dashes,
        ' 191 characters, while the stream hash is Base64.
        Assert.StartsWith("9b-71-d2-24-", hex)
        Assert.Equal(64 * 3 - 1, hex.Length)
        Assert.Equal("m3HSJL1i83hdltRq0+o9czGb+8KJDKra4t/3JRlnPKcjI8PZm6XBHXx6zG4UuMXaDEZjR1wuXDre9G9zvN7AQw==", CSecurity.SHA512Hash(New MemoryStream(data)))
    End Sub

    <Fact>
    Public Sub FileEncryptionStoresHashMarkerAndRoundTrips()
        ' The bound 100000 gives 100001 bytes, and seeding Random with 1 makes the content
        ' repeatable.
        Dim plain(100000) As Byte
        Call New Random(1).NextBytes(plain)
        Dim sec As New CSecurity()
        Dim enc As String = NewFile("p.enc", Nothing)
        Assert.True(sec.EncryptFile(NewFile("p.bin", plain), enc, "file-key"))
        Dim stored As Byte() = File.ReadAllBytes(enc)
        ' The encrypted file starts with the 64-byte SHA-512 of the plain data, followed by the
        ' ASCII marker D-ENCRYPT at offset 64.
        Assert.Equal(SHA512.Create().ComputeHash(plain), stored.Take(64).ToArray())
        Assert.Equal("D-ENCRYPT", Encoding.ASCII.GetString(stored, 64, 9))
        Assert.True(sec.DecryptFile(enc, NewFile("p.out", Nothing), "file-key"))
        Assert.Equal(plain, File.ReadAllBytes(Path.Combine(Dir, "p.out")))
    End Sub

    <Fact>
    Public Sub FileDecryptionErrors()
        Dim sec As New CSecurity()
        Dim enc As String = EncryptedFile("e.txt", "some plain text", "file-key")
        Dim out As String = NewFile("e.out", {1})
        Assert.ThrowsAny(Of Exception)(Function() sec.DecryptFile(enc, out, "wrong-key"))
        ' Passing False as the fourth argument must also fail here, even with the right key.
        Assert.ThrowsAny(Of Exception)(Function() sec.DecryptFile(enc, out, "file-key", False))
        Assert.ThrowsAny(Of Exception)(Function() sec.DecryptFile(NewFile("missing", Nothing), NewFile("m.out", Nothing), "file-key"))
        Dim tampered As Byte() = File.ReadAllBytes(enc)
        ' Flipping one bit of the stored hash must raise HashInvalidException, so the stored hash
        ' is checked on decryption.
        tampered(0) = tampered(0) Xor CByte(1)
        Assert.Throws(Of CSecurity.HashInvalidException)(Function() sec.DecryptFile(NewFile("t.enc", tampered), out, "file-key"))
    End Sub

    <Fact>
    Public Sub DecryptFileToMemoryFillsANewStream()
        ' ms starts as Nothing, and the call must hand back a filled stream in it.
        Dim ms As MemoryStream = Nothing
        Assert.True(New CSecurity().DecryptFileToMemory(EncryptedFile("m.txt", "to memory", "k"), ms, "k"))
        Assert.Equal("to memory", Encoding.ASCII.GetString(ms.ToArray()))
        ' Rewinding and reading the first byte shows the stream is readable and holds the text
        ' from its start.
        ms.Position = 0
        Assert.Equal(AscW("t"c), ms.ReadByte())
    End Sub

    <Theory>
    <InlineData(5)>
    <InlineData(70000)>
    Public Sub OlderFormatIsReadByBothDecryptions(size As Integer)
        Dim plain(size - 1) As Byte
        Call New Random(2).NextBytes(plain)
        Dim sec As New CSecurity()
        Dim enc As String = NewFile("o.enc", Nothing)
        Assert.True(sec.EncryptFileOLD(NewFile("o.bin", plain), enc, "pass2"))
        ' The older layout is 16 leading bytes plus the data padded to whole 16-byte blocks, with
        ' a full block added when none is partial: 5 bytes give 16+16=32, and 70000 give
        ' 16+4376*16=70032.
        Assert.Equal(16 + (size \ 16 + 1) * 16, New FileInfo(enc).Length)
        Assert.True(sec.DecryptFileOLD(enc, NewFile("o1", Nothing), "pass2"))
        ' DecryptFile also reads this layout, so it must tell it apart from the hash-and-marker
        ' format.
        Assert.True(sec.DecryptFile(enc, NewFile("o2", Nothing), "pass2"))
        Assert.Equal(plain, File.ReadAllBytes(Path.Combine(Dir, "o1")))
        Assert.Equal(plain, File.ReadAllBytes(Path.Combine(Dir, "o2")))
    End Sub

    <Fact>
    Public Sub ProgressIsRaisedUpToTheEndOfAnEncryption()
        Dim sec As New CSecurity()
        Dim events As New List(Of Long())
        AddHandler sec.CryptFileProgress, Sub(soFar, total) events.Add({soFar, total})
        Dim plain(50000) As Byte
        sec.EncryptFile(NewFile("g.bin", plain), NewFile("g.enc", Nothing), "k")
        Assert.NotEmpty(events)
        ' The last event reports all 50001 bytes as both done and total.
        Assert.Equal(New Long() {plain.Length, plain.Length}, events.Last())
    End Sub
End Class
