Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module clsSecurity
    Public Class CSecurity
        ' allows selection of the symmectric encryption algorthims supported
        ' by .NET Framework.  Rijndael is the original AES finalist
        ' algorthim and is more recent and therefore preferred over DES
        ' and other algorithms.
        Public Enum SymmectricProviders
            DES = 0             ' preceeds Rijndael
            RC2                 ' preceeds Rijndael
            Rijndael = 2        ' the original AES finalist algorthim
            TripleDES           ' pre-dates Rijndael and considered less secure
        End Enum

        Private Const BUFFSZ As Integer = 4096
        ' method provides the encryption algorithm class.  This separate method
        ' allows the algorthim provider to be changed if the Private variable
        ' is changed or if logic is provided to alter the provider type based
        ' on some metric.  NOTE that changing the provider type will also
        ' invalidate all previously encrypted data with the analog provider's
        ' data!  This code takes a conservative, bound approach and only allows
        ' code changes to modify Private variable from Rijndael as the provider.
        Private m_Provider As SymmectricProviders = SymmectricProviders.Rijndael
        Private m_Algorithm As SymmetricAlgorithm = Nothing

        Public Sub New()
            ' use default provider
        End Sub

        Public Sub New(Algorithm As SymmetricAlgorithm)
            m_Algorithm = Algorithm
        End Sub

        Public Sub New(Provider As SymmectricProviders)
            Select Case Provider
                Case SymmectricProviders.DES
                    m_Provider = SymmectricProviders.DES
                Case SymmectricProviders.RC2
                    m_Provider = SymmectricProviders.RC2
                Case SymmectricProviders.TripleDES
                    m_Provider = SymmectricProviders.TripleDES
            End Select
        End Sub

        ' will create and configure (if needed) the enryption algorithm provider
        ' in form of a SymmetricAlgorithm, then return it to the caller.
        Private Function getProvider() As SymmetricAlgorithm
            If m_Algorithm Is Nothing Then
                Select Case m_Provider
                    Case SymmectricProviders.DES
                        m_Algorithm = New DESCryptoServiceProvider
                    Case SymmectricProviders.RC2
                        m_Algorithm = New RC2CryptoServiceProvider
                    Case SymmectricProviders.TripleDES
                        m_Algorithm = New TripleDESCryptoServiceProvider
                    Case Else
                        m_Algorithm = New RijndaelManaged
                        ' provide common padding scheme to make
                        ' decryption compatible from other sources
                        m_Algorithm.Padding = PaddingMode.PKCS7
                End Select
            End If
            Return m_Algorithm
        End Function

        ''' <summary>
        ''' Encrypt a string using a provided key string.  The key string needs to
        ''' be somewhat long to increase the key space and needs to contain both alpha
        ''' and numeric to represent a strong key.  CSecurity.RandomPasswd has been
        ''' provided as a random key generation routine that is capable of suppling a
        ''' random key that is formatted sufficent to key the encrypt method.
        ''' </summary>
        ''' <param name="text">
        '''     String text to be encrypted
        ''' </param>
        ''' <param name="key">
        '''     Key string text to be used to key the encryption operation
        ''' </param>
        ''' <returns>
        '''     String text provided is encrypted using CSecurity default encryption
        '''     algorithm provider
        ''' </returns>
        Public Function Encrypt(text As String, key As String) As String
            If text = Nothing Then Return Nothing
            Dim Algorithm As SymmetricAlgorithm = getProvider()
            setupSymmAlg(Algorithm, key)
            Dim enc As Encoding = Encoding.UTF8
            Dim input() As Byte = enc.GetBytes(text)
            Return Convert.ToBase64String(Transform(input, Algorithm.CreateEncryptor))
        End Function

        ''' <summary>
        ''' Decrypt a string using a provided key string.  The key string needs to
        ''' be somewhat long to increase the key space and needs to contain both alpha
        ''' and numeric to represent a strong key.  CSecurity.RandomPasswd has been
        ''' provided as a random key generation routine that is capable of suppling a
        ''' random key that is formatted sufficently to key the encrypt method.
        ''' </summary>
        ''' <param name="text">
        '''     Encyrpted string text to be decrypted
        ''' </param>
        ''' <param name="key">
        '''     Key string text to be used to key the decryption operation
        ''' </param>
        ''' <returns>
        ''' Decrypted string text
        ''' </returns>
        Public Function Decrypt(text As String, key As String) As String
            If text = Nothing Then Return Nothing
            Dim Algorithm As SymmetricAlgorithm = getProvider()
            setupSymmAlg(Algorithm, key)
            Dim input() As Byte = Convert.FromBase64String(text)
            Dim ret() As Byte = Transform(input, Algorithm.CreateDecryptor())
            Try
                Return New UTF8Encoding(False, True).GetString(ret)
            Catch de As DecoderFallbackException
                ' text encrypted as ISO-8859-1 before Encrypt used UTF-8
                Return Encoding.GetEncoding("ISO-8859-1").GetString(ret)
            End Try
        End Function

        Private Sub setupSymmAlg(ByRef Algorithm As SymmetricAlgorithm, key As String)
            Algorithm.Key = getKey(key, Algorithm.KeySize)
            Algorithm.IV = getKey(key, Algorithm.BlockSize)
        End Sub

        ''' <summary>
        ''' Encrypt or decrypt a byte array using the algorithm supplied in
        ''' the CryptoTransform paramter.  This is a private function presented
        ''' to CSecurity areas of the code that will encrypt and decrypt.
        ''' </summary>
        ''' <param name="input">
        '''     Byte array to be encrypted/decrypted
        ''' </param>
        ''' <param name="CryptoTransform">
        '''     An instantiation of the SymmetricAlgorithm through the
        '''     CreateEncryptor or CreatDecryptor method.  It is very
        '''     important to match encrypt with encrypter and decryptors
        '''     with decrypters.
        ''' </param>
        ''' <returns>
        '''     Encrypted or decrypted byte array
        ''' </returns>
        Private Function Transform(input As Byte(), CryptoTransform As ICryptoTransform) As Byte()
            ' create the necessary streams
            Dim memStream As MemoryStream = New MemoryStream
            Dim cryptStream As CryptoStream = New CryptoStream(memStream,
                CryptoTransform, CryptoStreamMode.Write)
            ' transform the bytes as requested
            cryptStream.Write(input, 0, input.Length)
            cryptStream.FlushFinalBlock()
            ' Read the memory stream and convert it back into byte array
            memStream.Position = 0
            Dim result(CType(memStream.Length - 1, Integer)) As Byte
            memStream.Read(result, 0, result.Length)
            ' close and release the streams
            memStream.Close()
            cryptStream.Close()
            ' hand back the encrypted buffer
            Return result
        End Function

        ''' <summary>
        ''' Function to generate a strong key from a provided key text.  This
        ''' function uses a hash computed by the MD5 CSP from .NET
        ''' Framework as salt and then uses the Rfc2898DeriveBytes class to implement the
        ''' PKCS #5 v2.0 (Password Based Key Derivation Function #2) standard
        ''' </summary>
        ''' <param name="KeyText">
        '''     A string key used to build the strong key
        ''' </param>
        ''' <param name="MaxKeyLength">
        '''     The maximum length for the strong key be created.  This 
        '''     value is usually the KeySize property of the
        '''     SymmetricAlgorithm, expressed in bits; it is converted to
        '''     bytes here.  128 bits is sixteen (16) bytes while 256 bits is
        '''     thirty two (32) bytes.
        ''' </param>
        ''' <returns>
        '''     The strong key.
        ''' </returns>
        Private Function getKey(KeyText As String, MaxKeyLength As Integer) As Byte()
            If (KeyText.Length = 0) Then
                Throw New CryptographicException(
                    "CSecurity: The specified key was empty.")
            End If
            If MaxKeyLength = 0 Then
                Throw New CryptographicException("CSecurity: The specified " &
                    "maximum key length was zero.")
            End If
            Dim hasher As HashAlgorithm = New MD5CryptoServiceProvider
            Dim de As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(KeyText,
                hasher.ComputeHash(Encoding.ASCII.GetBytes(KeyText)))
            Return de.GetBytes(CInt(MaxKeyLength / 8))
        End Function

        ''' <summary>
        ''' Create a random password string value based on the length provided by
        ''' the PwdLength parameter.  The random password string, of a sufficent
        ''' length, may be used to key an encyption/decryption scheme.
        ''' </summary>
        ''' <param name="PwdLength">
        '''     An integer value that defines the length of the random
        '''     string to be created
        ''' </param>
        ''' <param name="FirstCharCanBeNumeric">
        '''     A boolean value to determine whether the first
        '''     character can be a numeric value.  If TRUE, the first
        '''     character may be numeric, if FALSE, the first
        '''     character of the random string returned will be alpha.  This
        '''     parameter is optional and defaults to FALSE.
        ''' </param>
        ''' <returns>
        '''     A random string of length defined by PwdLength.  If 
        '''     FirstCharCanBeNumeric is FALSE, the first character of the random
        '''     string will be Chr(97) to Chr(122).  If FirstCharCanBeNumeric is 
        '''     TRUE, the first Character may be Chr(48) to chr(57)
        ''' </returns>
        Public Shared Function RandomPasswd(PwdLength As Integer, Optional FirstCharCanBeNumeric As Boolean = False) As String
            Dim RandObj As RandomNumberGenerator = RandomNumberGenerator.Create()
            Dim i As Integer
            Dim PasswdStr As String = ""
            Dim PwdHasNum As Boolean = False
            For i = 1 To PwdLength
                If (SecureNext(RandObj, 1, PwdLength + 1) = PwdLength And (FirstCharCanBeNumeric Or i > 1)) Then
                    PwdHasNum = True
                    PasswdStr = PasswdStr & Chr(SecureNext(RandObj, 48, 58))
                ElseIf (Not PwdHasNum And i = PwdLength) Then
                    PasswdStr = PasswdStr & Chr(SecureNext(RandObj, 48, 58))
                Else
                    PasswdStr = PasswdStr & Chr(SecureNext(RandObj, 97, 123))
                End If
            Next
            Return PasswdStr
        End Function

        ' returns a uniformly distributed value from minValue up to, but not including, maxValue
        Private Shared Function SecureNext(rng As RandomNumberGenerator, minValue As Integer, maxValue As Integer) As Integer
            Dim range As UInteger = CUInt(maxValue - minValue)
            If range = 0 Then Return minValue
            Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod range)
            Dim buf(3) As Byte
            Dim value As UInteger
            Do
                rng.GetBytes(buf)
                value = BitConverter.ToUInt32(buf, 0)
            Loop While value >= limit
            Return minValue + CInt(value Mod range)
        End Function

        Public Shared Function ComputeHash(Algorithm As HashAlgorithm, Text As String) As String
            Dim enc As UnicodeEncoding = New UnicodeEncoding
            Dim bytHash As Byte() = Algorithm.ComputeHash(enc.GetBytes(Text))
            enc = Nothing
            Return Convert.ToBase64String(bytHash)
        End Function

        Public Shared Function SHA1ComputeHash(_Text As String) As String
            Dim enc As UnicodeEncoding = New UnicodeEncoding
            Dim sha As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider
            Dim bytHash As Byte() = sha.ComputeHash(enc.GetBytes(_Text))
            enc = Nothing
            Return Convert.ToBase64String(bytHash)
        End Function

        Public Shared Function SHA256ComputeHash(_Text As String) As String
            Dim enc As UnicodeEncoding = New UnicodeEncoding
            Dim sha As SHA256Managed = New SHA256Managed
            Dim bytHash As Byte() = sha.ComputeHash(enc.GetBytes(_Text))
            enc = Nothing
            Return Convert.ToBase64String(bytHash)
        End Function

        Public Shared Function SHA1Compare(_Text As String, _Hash As String) As Boolean
            Dim enc As UnicodeEncoding = New UnicodeEncoding
            Dim sha As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider
            Dim strHash As String
            Dim bytHash As Byte() = sha.ComputeHash(enc.GetBytes(_Text))
            strHash = Convert.ToBase64String(bytHash)
            Return _Hash.Equals(strHash)
        End Function

        Public Shared Function SHA1CopyDBField(_ConnStr As String, _OldField As String,
                                               _HashField As String, _DBTable As String) As Integer
            Dim sConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_ConnStr)
            Dim oldValues As New List(Of String)
            Dim sRead As SqlClient.SqlDataReader = Nothing
            sConn.Open()
            Try
                Dim selectPasswordsCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(
                    "select distinct " & _OldField & " from " & _DBTable & " where " & _OldField & " is not null", sConn)
                sRead = selectPasswordsCmd.ExecuteReader

                Do While sRead.Read
                    If Not IsDBNull(sRead(_OldField)) Then
                        oldValues.Add(CStr(sRead(_OldField)))
                    End If
                Loop
                sRead.Close()
                SHA1CopyDBField = 0
                For Each oldValue As String In oldValues
                    Dim updatePasswordsCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(
                        "update " & _DBTable & " set " & _HashField & " = @hash where " & _OldField & " = @old", sConn)
                    updatePasswordsCmd.Parameters.AddWithValue("@hash", SHA1ComputeHash(oldValue))
                    updatePasswordsCmd.Parameters.AddWithValue("@old", oldValue)
                    SHA1CopyDBField += updatePasswordsCmd.ExecuteNonQuery
                Next
            Finally
                sConn.Close()
            End Try

            sConn = Nothing
            sRead = Nothing
        End Function

        Public Shared Function FileHashSHA512(FileName As String) As String
            Dim sha512Hasher As New SHA512Managed
            Dim fs As FileStream = File.OpenRead(FileName)
            Dim hash() As Byte = sha512Hasher.ComputeHash(fs)
            fs.Close()
            Return BitConverter.ToString(hash).ToLower
        End Function

        Public Shared Function SHA512Hash(ByRef ms As MemoryStream) As String
            Dim sha512Hasher As New SHA512Managed
            Return Convert.ToBase64String(sha512Hasher.ComputeHash(ms.ToArray))
        End Function
        Public Shared Function SHA512Hash(ByVal data As String) As String
            Dim sha512Hasher As New SHA512Managed
            Dim enc As UnicodeEncoding = New UnicodeEncoding
            Return Convert.ToBase64String(sha512Hasher.ComputeHash(enc.GetBytes(data)))
        End Function

        Protected Enum CryptDirection
            DECRYPT
            ENCRYPT
        End Enum

        Public Class HashInvalidException
            Inherits Exception
            Public Sub New(message As String)
                MyBase.New(message)
            End Sub
        End Class

        Public Event CryptFileProgress(SoFar As Long, Total As Long)

        Protected Function Crypt(_CryptDir As CryptDirection, _inStream As Stream, _outStream As Stream, _Key As String) As Boolean
            Dim cryptoTransform As ICryptoTransform = Nothing
            Dim cs As CryptoStream = Nothing
            Dim buff(BUFFSZ) As Byte
            Dim CryptSuccess As Boolean = False
            Dim sa As SymmetricAlgorithm = getProvider()
            Dim FutureException As Exception = Nothing
            Dim sha512Hasher As SHA512 = SHA512.Create
            Dim HashLength As Integer = CInt(sha512Hasher.HashSize / 8)
            Dim InStreamHash(HashLength) As Byte
            Try
                ' set up symmetric algorithm
                sa.Key = getKey(_Key, sa.KeySize)
                ' while decrypting, better grab the IV from the file and use CreateDecryptor.
                ' while encrypting, time to create the IV, write it, and use CreateEncryptor.
                If _CryptDir = CryptDirection.DECRYPT Then
                    ' check to see if the input stream is encrypted.  If so, read the hash.
                    If _inStream.Length > HashLength Then
                        _inStream.Read(InStreamHash, 0, HashLength)
                        Dim TestMagic("D-ENCRYPT".Length) As Byte
                        _inStream.Read(TestMagic, 0, "D-ENCRYPT".Length)
                        If Encoding.ASCII.GetString(TestMagic, 0, "D-ENCRYPT".Length) <> "D-ENCRYPT" Then
                            _inStream.Seek(0, SeekOrigin.Begin)
                            InStreamHash = Nothing
                        End If
                    Else
                        InStreamHash = Nothing
                    End If
                    Dim cryptIV((sa.BlockSize / 8) - 1) As Byte
                    _inStream.Read(cryptIV, 0, cryptIV.Length)
                    sa.IV = cryptIV
                    cryptoTransform = sa.CreateDecryptor()
                Else
                    ' assign a fresh random IV to the algorithm and create the ICryptoTransform.
                    sa.GenerateIV()
                    ' create the hash, write the hash, write the IV.  Seek in the
                    ' input stream to 0
                    InStreamHash = sha512Hasher.ComputeHash(_inStream)
                    _outStream.Write(InStreamHash, 0, HashLength)
                    _outStream.Write(Encoding.ASCII.GetBytes("D-ENCRYPT"), 0, "D-ENCRYPT".Length)
                    _inStream.Seek(0, SeekOrigin.Begin)
                    _outStream.Write(sa.IV, 0, sa.IV.Length)
                    cryptoTransform = sa.CreateEncryptor()
                End If
                ' create the CryptoStream; it leaves _outStream open for the caller
                cs = New CryptoStream(_outStream, cryptoTransform, CryptoStreamMode.Write, True)
                Dim MillisecondUpdate As Integer = 300
                Dim LastProgressTick As Long = 0
                Dim BytesRead As Long = 0
                Dim ChunkBytesRead As Integer = 0
                Do
                    ChunkBytesRead = _inStream.Read(buff, 0, BUFFSZ)
                    If ChunkBytesRead = 0 Then Exit Do
                    BytesRead += ChunkBytesRead
                    cs.Write(buff, 0, ChunkBytesRead)
                    If LastProgressTick <> 0 AndAlso BytesRead <> _inStream.Length Then
                        If (DateTime.Now.Ticks - LastProgressTick) / TimeSpan.TicksPerMillisecond < MillisecondUpdate Then Continue Do
                    End If
                    RaiseEvent CryptFileProgress(BytesRead, _inStream.Length)
                    LastProgressTick = DateTime.Now.Ticks
                Loop
                cs.FlushFinalBlock()
                If (_CryptDir = CryptDirection.DECRYPT) AndAlso (InStreamHash IsNot Nothing) Then
                    ' validate the InStreamHash against the decrypted stream hash
                    _outStream.Seek(0, SeekOrigin.Begin)
                    Dim decryptHash() As Byte = sha512Hasher.ComputeHash(_outStream)
                    Dim matched As Boolean = True
                    For i = 0 To HashLength - 1
                        If decryptHash.Length <= i OrElse InStreamHash.Length <= i OrElse decryptHash(i) <> InStreamHash(i) Then
                            matched = False
                            Exit For
                        End If
                    Next
                    If Not matched Then
                        Throw New HashInvalidException("The decrypted stream's hash does not match the original; do not trust the decrypted data.")
                    End If
                End If
                CryptSuccess = True
            Catch e As Exception
                FutureException = e
            Finally
                Try
                    If cs IsNot Nothing Then
                        cs.Close()
                        cs.Dispose()
                        cs = Nothing
                    End If
                Catch ce As Security.Cryptography.CryptographicException
                    If FutureException Is Nothing Then FutureException = New Exception("Error closing cryptographic stream.  This is most likely due to an incorrect password/key.", ce)
                Catch ee As Exception
                    If FutureException Is Nothing Then FutureException = New Exception("Error closing cryptographic stream.  This may be due to an incorrect password/key." & Environment.NewLine & "Exception message: " & ee.Message, ee)
                End Try
                If cryptoTransform IsNot Nothing Then
                    cryptoTransform.Dispose()
                    cryptoTransform = Nothing
                End If
            End Try
            If FutureException IsNot Nothing Then Throw FutureException
            Return CryptSuccess
        End Function

        ''' <summary>
        ''' Encrypt or decrypt a file to a provided memory stream, using an algorithm
        ''' determined by the CSecurity code and wholly based on a supplied Key parameter.
        ''' </summary>
        ''' <param name="_CryptDir">
        ''' Governs whether we are encrypting or decrypting.
        ''' </param>
        ''' <param name="_inFile">
        ''' Input file to be used as the encryption/decryption source.
        ''' </param>
        ''' <param name="_outStream">
        ''' Memory stream where the encrypted/decrypted data is written.  A new MemoryStream is
        ''' created if none is passed.
        ''' </param>
        ''' <param name="_Key">
        ''' Encrypt/decrypt key to be supplied to the CSecurity methods and which used as the key to the
        ''' defined algorithm provider class.
        ''' </param>
        ''' <returns>
        ''' A boolean value indicating whether the encyprtion/decryption was successful (True) or unsuccessful (False)
        ''' </returns>
        Protected Function CryptFileToMemory(_CryptDir As CryptDirection, _inFile As String, ByRef _outStream As MemoryStream, _Key As String) As Boolean
            Dim fs As FileStream = Nothing
            Dim CryptSuccess As Boolean = False
            Dim FutureException As Exception = Nothing
            Try
                ' take care of factory conditions. Initilize new file handles.
                If _outStream Is Nothing Then _outStream = New MemoryStream
                ' Get the data into a stream. 
                fs = New FileStream(_inFile, FileMode.Open, FileAccess.Read)
                CryptSuccess = Crypt(_CryptDir, fs, _outStream, _Key)
            Catch e As Exception
                FutureException = e
            Finally
                If Not IsNothing(fs) Then
                    fs.Close()
                    fs.Dispose()
                    fs = Nothing
                End If
            End Try
            If FutureException IsNot Nothing Then Throw FutureException
            Return CryptSuccess
        End Function

        ''' <summary>
        ''' Encrypt or decrypt an input file with specified key and output to output file
        ''' </summary>
        ''' <param name="_CryptDir">
        ''' Governs whether we are encrypting or decrypting.
        ''' </param>
        ''' <param name="_inFile">
        ''' Input file to be encrypted or decrypted.
        ''' </param>
        ''' <param name="_outFile">
        ''' Output file which will be created/overwritten EXACTLY as specified.  This routine will not
        ''' create subdirectories that may be needed to make _outFile into a valid, unambigious path.
        ''' </param>
        ''' <param name="_Key">
        ''' Key that will be expanded to cryptographic requirements by this call. (Persumably)
        ''' adequate key material is provided and this need no be strengthened.
        ''' </param>
        ''' <param name="_Overwrite">
        ''' A boolean value to indicate whether (TRUE) the output file should be overwritten
        ''' or (FALSE) to be created and expected to fail if the file already exists.  True
        ''' is the default.
        ''' </param>
        ''' <returns></returns>
        Protected Function CryptFiles(_CryptDir As CryptDirection, _inFile As String, _outFile As String, _Key As String, Optional _Overwrite As Boolean = True) As Boolean
            Dim fs As FileStream = Nothing
            Dim fso As FileStream = Nothing
            Dim CryptSuccess As Boolean = False
            Dim FutureException As Exception = Nothing
            Try
                Try
                    ' take care of factory conditions. Initilize new file handles.
                    If _Overwrite Then
                        fso = New FileStream(_outFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                    Else
                        fso = New FileStream(_outFile, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.None)
                    End If
                    fs = New FileStream(_inFile, FileMode.Open, FileAccess.Read)
                Catch ioe As IOException
                    If fso IsNot Nothing Then
                        Throw New Exception("Error opening input file for " & IIf(_CryptDir = CryptDirection.DECRYPT, "decryption", "encryption") & "." & Environment.NewLine &
                                            Environment.NewLine & ioe.Message, ioe)
                    Else
                        Throw New Exception("Error creating and opening output file for " & IIf(_CryptDir = CryptDirection.DECRYPT, "decryption", "encryption") & "." & Environment.NewLine &
                                            Environment.NewLine & ioe.Message, ioe)
                    End If
                End Try
                CryptSuccess = Crypt(_CryptDir, fs, fso, _Key)
            Catch e As Exception
                FutureException = e
            Finally
                If Not IsNothing(fso) Then
                    fso.Close()
                    fso.Dispose()
                    fso = Nothing
                End If
                If Not IsNothing(fs) Then
                    fs.Close()
                    fs.Dispose()
                    fs = Nothing
                End If
            End Try
            If FutureException IsNot Nothing Then Throw FutureException
            Return CryptSuccess
        End Function

        Public Function DecryptFile(_inFile As String, _outFile As String,
                                    _Key As String, Optional _Overwrite As Boolean = True) As Boolean
            Return CryptFiles(CryptDirection.DECRYPT, _inFile, _outFile, _Key, _Overwrite)
        End Function

        Public Function DecryptFileToMemory(_inFile As String, ByRef _outStream As MemoryStream,
                                            _Key As String) As Boolean
            Return CryptFileToMemory(CryptDirection.DECRYPT, _inFile, _outStream, _Key)
        End Function

        Public Function EncryptFile(_inFile As String, _outFile As String,
                                    _Key As String, Optional _Overwrite As Boolean = True) As Boolean
            Return CryptFiles(CryptDirection.ENCRYPT, _inFile, _outFile, _Key, _Overwrite)
        End Function

        Protected Function CryptFilesOLD(_CryptDir As CryptDirection, _inFile As String, _outFile As String, _Key As String, Optional _Overwrite As Boolean = True) As Boolean
            Dim cryptoTransform As ICryptoTransform
            Dim cs As CryptoStream = Nothing
            Dim fs As FileStream = Nothing       ' this is the input stream
            Dim fso As FileStream = Nothing       ' this is the output stream
            Dim bytesRead As Integer             ' this holds the bytes read in Stream i/o
            Dim buff(BUFFSZ) As Byte             ' this is the buffer for the i/o
            Dim sa As SymmetricAlgorithm = getProvider()   ' get the provider
            Dim cryptIV((sa.BlockSize / 8) - 1) As Byte ' read/write the IV
            Dim CryptSuccess As Boolean = False
            Dim key() As Byte = getKey(_Key, sa.KeySize)
            If IsNothing(key) Then
                Throw New Exception("The encryption/decryption key is not set.")
            End If
            If key.Length <> sa.KeySize / 8 Then
                Throw New Exception("Key space does not match Symmetric Algorithm key space requirements.")
            End If
            Try
                ' take care of factory conditions. Initilize new file handles.
                If _Overwrite Then
                    fso = New FileStream(_outFile, FileMode.Create, FileAccess.Write, FileShare.None)
                Else
                    fso = New FileStream(_outFile, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                End If
                ' Get the data into a stream. 
                fs = File.OpenRead(_inFile)
                Dim fi As FileInfo = New FileInfo(_inFile)
                sa.Key = key
                ' while decrypting, better grab the IV from the file and use CreateDecryptor.
                ' while encrypting, time to create the IV, write it, and use CreateEncryptor.
                If _CryptDir = CryptDirection.DECRYPT Then
                    ' grab the IV.
                    fs.Read(cryptIV, 0, CInt(sa.BlockSize / 8))
                    sa.IV = cryptIV
                    cryptoTransform = sa.CreateDecryptor()
                Else
                    ' create the IV and write it to output
                    sa.GenerateIV()
                    fso.Write(sa.IV, 0, CInt(sa.BlockSize / 8))
                    cryptoTransform = sa.CreateEncryptor()
                End If

                ' Open the Output Stream / Encrypter
                cs = New CryptoStream(fso, cryptoTransform, CryptoStreamMode.Write)

                Dim incrCtl As Integer = 0
                Dim chunksPerPct As Integer = Convert.ToInt32(Math.Ceiling(fi.Length / (BUFFSZ * 1000)))

                bytesRead = fs.Read(buff, 0, BUFFSZ)
                Dim byteSoFar As Int64 = 0

                While bytesRead > 0
                    byteSoFar += bytesRead
                    incrCtl += 1
                    cs.Write(buff, 0, bytesRead)
                    If incrCtl >= chunksPerPct Then
                        RaiseEvent CryptFileProgress(byteSoFar, fi.Length)
                        incrCtl = 0
                    End If
                    Array.Clear(buff, 0, buff.Length)
                    bytesRead = fs.Read(buff, 0, BUFFSZ)
                End While

                cs.FlushFinalBlock()
                CryptSuccess = True
            Catch ex As Exception
                ' errors leave CryptSuccess False
            Finally
                If Not IsNothing(cs) Then
                    Try
                        cs.Close()
                    Catch ce As CryptographicException
                        ' the final block failed above (most likely a wrong key)
                    End Try
                End If
                If Not IsNothing(fs) Then
                    fs.Close()
                End If
                If Not IsNothing(fso) Then
                    fso.Close()
                End If
            End Try
            Return CryptSuccess
        End Function

        Public Function DecryptFileOLD(_inFile As String, _outFile As String,
                                    _Key As String, Optional _Overwrite As Boolean = True) As Boolean
            Return CryptFilesOLD(CryptDirection.DECRYPT, _inFile, _outFile, _Key, _Overwrite)
        End Function

        Public Function EncryptFileOLD(_inFile As String, _outFile As String,
                                    _Key As String, Optional _Overwrite As Boolean = True) As Boolean
            Return CryptFilesOLD(CryptDirection.ENCRYPT, _inFile, _outFile, _Key, _Overwrite)
        End Function
    End Class
End Module
