' Encrypts and decrypts the file and key given on the command line, then a line of text.
Module Example
    Sub Main(args As String())
        Dim sec As New CSecurity()
        AddHandler sec.CryptFileProgress, Sub(soFar, total) Console.WriteLine("progress: {0} of {1}", soFar, total)
        sec.EncryptFile(args(0), args(0) & ".enc", args(1))
        sec.DecryptFile(args(0) & ".enc", args(0) & ".dec", args(1))
        Console.WriteLine("original:  " & CSecurity.FileHashSHA512(args(0)))
        Console.WriteLine("decrypted: " & CSecurity.FileHashSHA512(args(0) & ".dec"))
        Dim key As String = CSecurity.RandomPasswd(16)
        Dim cipher As String = sec.Encrypt("a line of text", key)
        Console.WriteLine("key {0}: {1} -> {2}", key, cipher, sec.Decrypt(cipher, key))
    End Sub
End Module
