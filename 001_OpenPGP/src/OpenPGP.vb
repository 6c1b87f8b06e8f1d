Imports System.IO
Imports Org.BouncyCastle.Bcpg
Imports Org.BouncyCastle.Bcpg.OpenPgp
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Utilities.IO

''' <summary>
''' Wraps the BouncyCastle OpenPGP classes to generate RSA key pairs, sign and verify files, and
''' encrypt and decrypt files, all through shared members. ExportKeyPair writes a key pair either as
''' armored files or as binary packets. The binary form is returned as Base64 strings, which Sign,
''' Verify, EncryptFile and DecryptFile turn back into key streams through B64ToStream. The public
''' sign, verify, encrypt and decrypt entry points only open files or decode keys, then hand off to
''' private routines that do the packet work. MakeSharedConnectionFile combines two generated pairs
''' with random strings from StrongPassword and writes them as key/value XML tables.
''' </summary>
Public Class OpenPGP

    ''' <summary>
    ''' Sixty-two candidate characters: upper case letters, lower case letters and digits.
    ''' StrongPassword draws every character of its output from this set.
    ''' </summary>
    Private Shared ReadOnly picklist As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
    ''' <summary>
    ''' One SecureRandom instance, shared by every StrongPassword call for the life of the process.
    ''' </summary>
    Shared r As New SecureRandom

    ''' <summary>
    ''' Generates fresh credentials and two RSA key pairs, then writes two XML files into
    ''' pDirectory. master_enc_info.xml holds every generated secret. client_enc_info.xml holds only
    ''' the client's own secrets, the outgoing FTP account, the master public key and fixed
    ''' settings. WriteXml replaces existing files of those names.
    ''' </summary>
    Public Shared Sub MakeSharedConnectionFile(pClientName As String, pDirectory As String)
        ' Each of the four values is a separate 32-character random string. StrongPassword returns
        ' a character array, so it is wrapped back into a String.
        Dim masterPassword As String = New String(StrongPassword())
        Dim masterIdentity As String = New String(StrongPassword())
        Dim clientPassword As String = New String(StrongPassword())
        Dim clientIdentity As String = New String(StrongPassword())
        ' Each pair's secret key is locked with its own password and carries its identity as user
        ' id. Generating two 2048-bit keys is the slow part of this method.
        Dim masterKeyPair As StringifiedRSAPair = MakeStringifiedRSAPair(masterPassword, masterIdentity)
        Dim clientKeyPair As StringifiedRSAPair = MakeStringifiedRSAPair(clientPassword, clientIdentity)

        '1.  Build the table to store master revelant information
        Dim tbl As New DataTable : Dim row As DataRow
        ' Every setting is one row holding a name and a value, both stored as String.
        tbl.Columns.Add("key", GetType(System.String), "") : tbl.Columns.Add("value", GetType(System.String), "")

        row = tbl.NewRow : row("key") = "master_password"
        row("value") = masterPassword : tbl.Rows.Add(row)

        row = tbl.NewRow : row("key") = "master_identity"
        row("value") = masterIdentity : tbl.Rows.Add(row)

        row = tbl.NewRow : row("key") = "client_password"
        row("value") = clientPassword : tbl.Rows.Add(row)

        row = tbl.NewRow : row("key") = "client_identity"
        row("value") = clientIdentity : tbl.Rows.Add(row)

        ' Key material is stored as the Base64 text from MakeStringifiedRSAPair, the same form
        ' that Sign, Verify, EncryptFile and DecryptFile accept.
        row = tbl.NewRow : row("key") = "master_rsa_pub"
        row("value") = masterKeyPair.PubKeyAsBase64 : tbl.Rows.Add(row)

        row = tbl.NewRow : row("key") = "master_rsa_priv"
        row("value") = masterKeyPair.PrivKeyAsB64 : tbl.Rows.Add(row)

        row = tbl.NewRow : row("key") = "client_rsa_pub"
        row("value") = clientKeyPair.PubKeyAsBase64 : tbl.Rows.Add(row)

        row = tbl.NewRow : row("key") = "client_rsa_priv"
        row("value") = clientKeyPair.PrivKeyAsB64 : tbl.Rows.Add(row)

        row = tbl.NewRow : row("key") = "client_name"
        row("value") = pClientName : tbl.Rows.Add(row)

        ' The user name is "out_" plus the first five characters of a new random string,
        ' lowercased. For example, a string starting "Qm7xT" gives "out_qm7xt". tFtp and tFtpPwd
        ' are kept in variables so the client table can repeat the same values.
        row = tbl.NewRow() : Dim tFtp As String = "out_" & New String(StrongPassword()).ToLower().Substring(0, 5)
        row("key") = "out_ftp_user"
        row("value") = tFtp : tbl.Rows.Add(row)

        ' "F!" followed by eight lowercased random characters, ten characters in all.
        row = tbl.NewRow() : Dim tFtpPwd As String = "F!" & New String(StrongPassword()).ToLower.Substring(0, 8)
        row("key") = "out_ftp_pwd"
        row("value") = tFtpPwd : tbl.Rows.Add(row)

        ' The incoming account is generated inline and written only to the master table; the
        ' client table gets no in_ftp rows.
        row = tbl.NewRow() : row("key") = "in_ftp_user"
        row("value") = "in_" & New String(StrongPassword()).ToLower().Substring(0, 5) : tbl.Rows.Add(row)

        row = tbl.NewRow() : row("key") = "in_ftp_pwd"
        row("value") = "F!" & New String(StrongPassword()).ToLower.Substring(0, 8) : tbl.Rows.Add(row)

        ' The fingerprint and host are fixed text, identical on every call.
        row = tbl.NewRow()
        row("key") = "ftp_fp"
        row("value") = "ssh-dss 1024 59:47:ac:14:c6:dc:7d:23:c8:c2:dd:05:d4:c3:81:28"
        tbl.Rows.Add(row)

        row = tbl.NewRow()
        row("key") = "ftp_host"
        row("value") = "transferserver1.example"
        tbl.Rows.Add(row)

        Dim ds As New DataSet()
        ds.Tables.Add(tbl)
        ds.WriteXml(Path.Combine(pDirectory, "master_enc_info.xml")) 'write this out so that its cached somewhere on the hard drive

        ' A reduced copy for the client side. It repeats the client secrets and the outgoing
        ' account but leaves out the master password, the master identity and the master private
        ' key.
        Dim tblClient As New DataTable : Dim rowClient As DataRow
        tblClient.Columns.Add("key", GetType(System.String), "") : tblClient.Columns.Add("value", GetType(System.String), "")
        rowClient = tblClient.NewRow()
        rowClient("key") = "ftp_fp"
        rowClient("value") = "ssh-dss 1024 59:47:ac:14:c6:dc:7d:23:c8:c2:dd:05:d4:c3:81:28"
        tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow()
        ' This ftp_host row holds a different value from the master table's ftp_host.
        rowClient("key") = "ftp_host"
        rowClient("value") = "transfer.example"
        tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow
        rowClient("key") = "client_password"
        rowClient("value") = clientPassword : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "client_identity"
        rowClient("value") = clientIdentity : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "client_rsa_pub"
        rowClient("value") = clientKeyPair.PubKeyAsBase64 : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "client_rsa_priv"
        rowClient("value") = clientKeyPair.PrivKeyAsB64 : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "client_name"
        rowClient("value") = pClientName : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "out_ftp_user"
        rowClient("value") = tFtp : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "out_ftp_pwd"
        rowClient("value") = tFtpPwd : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "master_rsa_pub"
        rowClient("value") = masterKeyPair.PubKeyAsBase64 : tblClient.Rows.Add(rowClient)

        ' The rows from here down are constant settings, written unchanged on every call.
        rowClient = tblClient.NewRow : rowClient("key") = "UserID"
        rowClient("value") = "YOUR_USER_ID" : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "Password"
        rowClient("value") = "YOUR_PASSWORD" : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "channelProtocol"
        rowClient("value") = "HTTP" : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "Server"
        rowClient("value") = "REPORTS.EXAMPLE" : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "Port"
        rowClient("value") = "8124" : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "Algorithm"
        rowClient("value") = "DES" : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "doNotEncryptChannel"
        ' The Integer 0 is stored as the text "0" because the value column is typed String.
        rowClient("value") = 0 : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "ReportSpecPK"
        rowClient("value") = "5091c22e-6e7d-4019-87c3-4bca9c3af4f8" : tblClient.Rows.Add(rowClient)

        rowClient = tblClient.NewRow : rowClient("key") = "DomainPK"
        rowClient("value") = "ffffffff-0000-0000-0000-000000000002" : tblClient.Rows.Add(rowClient)

        Dim clientDS As New DataSet
        clientDS.Tables.Add(tblClient)
        clientDS.WriteXml(Path.Combine(pDirectory, "client_enc_info.xml")) 'write this out so that its cached somewhere on the hard drive

    End Sub

    ''' <summary>
    ''' Generates one RSA key pair and writes it as two ASCII-armored OpenPGP files. The secret key
    ''' is encrypted under password and carries identity as its user id.
    ''' </summary>
    Public Shared Sub MakePublicPrivateRSAFile(pPrivateFile As String, pPublicFile As String, password As String, identity As String)
        Dim kpg As IAsymmetricCipherKeyPairGenerator = GeneratorUtilities.GetKeyPairGenerator("RSA")
        ' Public exponent 0x10001 (65537), a 2048-bit modulus and certainty 25 for the prime
        ' tests. MakeStringifiedRSAPair uses the same settings.
        kpg.Init(New RsaKeyGenerationParameters(Org.BouncyCastle.Math.BigInteger.ValueOf(&H10001), New SecureRandom(), 2048, 25))
        Dim key As AsymmetricCipherKeyPair = kpg.GenerateKeyPair()

        If System.IO.File.Exists(pPrivateFile) Then System.IO.File.Delete(pPrivateFile)
        If System.IO.File.Exists(pPublicFile) Then System.IO.File.Delete(pPublicFile)

        Dim pubOut As FileStream = New FileStream(pPublicFile, FileMode.Create)
        Dim privateOut As FileStream = New FileStream(pPrivateFile, FileMode.Create)
        ' Passing True for armor makes ExportKeyPair wrap each stream and close the armored
        ' wrapper, which writes the armor trailer.
        ExportKeyPair(privateOut, pubOut, key.Public, key.[Private], identity, password, True)
        pubOut.Flush()
        pubOut.Close()
        privateOut.Flush()
        privateOut.Close()
    End Sub

    ''' <summary>
    ''' Generates keys the same way as MakePublicPrivateRSAFile, but writes the packets unarmored
    ''' into memory and returns them as two Base64 strings.
    ''' </summary>
    Public Shared Function MakeStringifiedRSAPair(password As String, identity As String) As StringifiedRSAPair
        Dim kpg As IAsymmetricCipherKeyPairGenerator = GeneratorUtilities.GetKeyPairGenerator("RSA")
        kpg.Init(New RsaKeyGenerationParameters(Org.BouncyCastle.Math.BigInteger.ValueOf(&H10001), New SecureRandom(), 2048, 25))
        Dim key As AsymmetricCipherKeyPair = kpg.GenerateKeyPair()

        Dim pubOut As New MemoryStream
        Dim privateOut As New MemoryStream

        ' With armor False, ExportKeyPair closes neither stream, so ToArray returns the complete
        ' binary key packets.
        ExportKeyPair(privateOut, pubOut, key.Public, key.[Private], identity, password, False)
        Return New StringifiedRSAPair(Convert.ToBase64String(pubOut.ToArray()), Convert.ToBase64String(privateOut.ToArray()))
    End Function

    ''' <summary>
    ''' Decodes Base64 key text into a stream positioned at its start. Invalid Base64 throws
    ''' FormatException.
    ''' </summary>
    Private Shared Function B64ToStream(pBase64 As String) As MemoryStream
        Dim ba() As Byte = Convert.FromBase64String(pBase64)
        Return New MemoryStream(ba)
    End Function

    ''' <summary>
    ''' Writes a signed, compressed, unarmored copy next to the input, named as the input plus
    ''' ".pgp"; File.Create overwrites any existing file of that name. The key text must parse as a
    ''' secret key ring holding a signing key.
    ''' </summary>
    Public Shared Sub Sign(pInputFile As String, pPrivateBase64RSA As String, password As String)
        Using fos As Stream = File.Create(pInputFile & ".pgp")
            SignFile(pInputFile, B64ToStream(pPrivateBase64RSA), fos, password.ToCharArray(), False, True)
        End Using
    End Sub

    ''' <summary>
    ''' Checks a file produced by Sign against a Base64 public key. VerifyFile writes the content
    ''' out on success and throws PgpException on failure.
    ''' </summary>
    Public Shared Sub Verify(pInputFile As String, pPublicBase64RSA As String)
        Dim fis As Stream = File.OpenRead(pInputFile)
        VerifyFile(fis, B64ToStream(pPublicBase64RSA))
        fis.Close()
    End Sub

    ''' <summary>
    ''' Output packets are a one-pass signature, a literal packet holding the file bytes, then the
    ''' signature itself, all inside one ZLib packet when compress is True. VerifyFile reads them
    ''' back in exactly this order.
    ''' </summary>
    Private Shared Sub SignFile(fileName As String, keyIn As Stream, outputStream As Stream, pass As Char(), armor As Boolean, compress As Boolean)
        If armor Then
            outputStream = New ArmoredOutputStream(outputStream)
        End If

        Dim pgpSec As PgpSecretKey = ReadSecretKey(keyIn)
        ' The passphrase is checked here, before any packet is written to the output.
        Dim pgpPrivKey As PgpPrivateKey = pgpSec.ExtractPrivateKey(pass)
        ' Uses the key's own algorithm with a SHA-1 digest, and signs the document as binary.
        Dim sGen As New PgpSignatureGenerator(pgpSec.PublicKey.Algorithm, HashAlgorithmTag.Sha1)

        sGen.InitSign(PgpSignature.BinaryDocument, pgpPrivKey)

        ' Only the first user id is attached, as the signer user id subpacket. A key with no user
        ' ids gets no hashed subpackets.
        For Each str As String In pgpSec.PublicKey.GetUserIds()
            Dim spGen As New PgpSignatureSubpacketGenerator()

            spGen.SetSignerUserId(False, str)
            sGen.SetHashedSubpackets(spGen.Generate())

            Exit For
        Next

        Dim cOut As Stream = outputStream
        Dim comData As PgpCompressedDataGenerator = Nothing

        If compress Then
            comData = New PgpCompressedDataGenerator(CompressionAlgorithmTag.ZLib)
            cOut = comData.Open(cOut)
        End If

        Dim bOut As New BcpgOutputStream(cOut)

        ' The one-pass header goes ahead of the data, so a reader can hash the literal bytes while
        ' streaming them.
        sGen.GenerateOnePassVersion(False).Encode(bOut)

        Dim fIn As New FileInfo(fileName)
        Dim lGen As New PgpLiteralDataGenerator()
        ' The literal packet records the file's name, length and last write time from FileInfo.
        ' VerifyFile later uses that name for its output file.
        Dim lOut As Stream = lGen.Open(bOut, PgpLiteralData.Binary, fIn)

        Dim fs As FileStream = fIn.OpenRead
        Dim ch As Integer

        ' Each byte goes into both the literal packet and the signature hash, so the signature
        ' covers exactly the stored bytes.
        ch = fs.ReadByte()

        Do While ch >= 0
            lOut.WriteByte(CByte(ch))
            sGen.Update(CByte(ch))

            ch = fs.ReadByte()
        Loop

        fs.Close()
        ' The literal generator is closed before the signature packet is encoded, so the signature
        ' follows the complete literal packet.
        lGen.Close()

        sGen.Generate().Encode(bOut)

        ' Closing the compressor finishes the compressed packet before the outer streams are
        ' closed.
        If comData IsNot Nothing Then
            comData.Close()
        End If

        cOut.Close()
        outputStream.Close()
    End Sub

    ''' <summary>
    ''' Accepts armored or binary input through GetDecoderStream, but expects a compressed packet
    ''' first, as Sign produces. Any other layout fails on the DirectCast.
    ''' </summary>
    Private Shared Sub VerifyFile(inputStream As Stream, keyIn As Stream)
        inputStream = PgpUtilities.GetDecoderStream(inputStream)
        Dim pgpFact As New PgpObjectFactory(inputStream)
        Dim c As PgpCompressedData = DirectCast(pgpFact.NextPgpObject(), PgpCompressedData)
        pgpFact = New PgpObjectFactory(c.GetDataStream())
        Dim p1 As PgpOnePassSignatureList = DirectCast(pgpFact.NextPgpObject(), PgpOnePassSignatureList)
        ' Only the first one-pass signature, and below only the first signature, are checked.
        Dim ops As PgpOnePassSignature = p1(0)
        Dim p2 As PgpLiteralData = DirectCast(pgpFact.NextPgpObject(), PgpLiteralData)
        Dim dIn As Stream = p2.GetInputStream()
        ' The public key is looked up by the key id recorded in the one-pass packet.
        Dim pgpRing As New PgpPublicKeyRingBundle(PgpUtilities.GetDecoderStream(keyIn))
        Dim key As PgpPublicKey

        key = pgpRing.GetPublicKey(ops.KeyId)

        ' The content is buffered in memory and written to disk only after the signature checks
        ' out, so a failed check leaves no output file.
        Dim fos As New MemoryStream

        ops.InitVerify(key)

        Dim ch As Integer

        Do
            ch = dIn.ReadByte()
            If ch < 0 Then
                Exit Do
            End If
            ops.Update(CByte(ch))
            fos.WriteByte(CByte(ch))
        Loop

        fos.Close()
        Dim p3 As PgpSignatureList = DirectCast(pgpFact.NextPgpObject(), PgpSignatureList)
        Dim firstSig As PgpSignature = p3(0)

        If ops.Verify(firstSig) Then
            ' Writes to the current directory under the name stored in the literal packet, with
            ' any directory part stripped; an existing file is overwritten.
            File.WriteAllBytes(Path.GetFileName(p2.FileName), fos.ToArray())
            System.Console.Out.WriteLine("signature verified.")
        Else
            System.Console.Out.WriteLine("signature verification failed.")
            Throw New PgpException("signature verification failed.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the first secret key marked as a signing key, scanning rings and keys in bundle
    ''' order. Armored and binary input are both accepted.
    ''' </summary>
    Private Shared Function ReadSecretKey(input As Stream) As PgpSecretKey
        Dim pgpSec As New PgpSecretKeyRingBundle(PgpUtilities.GetDecoderStream(input))

        For Each keyRing As PgpSecretKeyRing In pgpSec.GetKeyRings()
            For Each key As PgpSecretKey In keyRing.GetSecretKeys()
                If key.IsSigningKey Then
                    Return key
                End If
            Next
        Next

        Throw New ArgumentException("Can't find signing key in key ring.")
    End Function

    ''' <summary>
    ''' Wraps the RSA pair in a self-certified OpenPGP secret key for identity, with the private
    ''' part encrypted by CAST5 under passPhrase. The secret key is written to secretOut and its
    ''' public key to publicOut.
    ''' </summary>
    Private Shared Sub ExportKeyPair(secretOut As Stream, publicOut As Stream, ByVal publicKey As AsymmetricKeyParameter, ByVal privateKey As AsymmetricKeyParameter, identity As String, ByVal passPhrase As Char(), armor As Boolean)
        If armor Then
            secretOut = New ArmoredOutputStream(secretOut)
        End If

        ' The creation time is the current UTC time.
        Dim secretKey As New PgpSecretKey(PgpSignature.DefaultCertification, PublicKeyAlgorithmTag.RsaGeneral, _
                 publicKey, privateKey, DateTime.UtcNow, identity, _
                 SymmetricKeyAlgorithmTag.Cast5, passPhrase, Nothing, Nothing, New SecureRandom())

        secretKey.Encode(secretOut)

        ' With armor, the secret wrapper is closed to write its trailer before the public output
        ' is wrapped. Without armor, neither stream is closed and the caller must close them.
        If armor Then
            secretOut.Close()
            publicOut = New ArmoredOutputStream(publicOut)
        End If

        ' The public key comes from this secret key, so it carries the same user id certification.
        Dim key As PgpPublicKey = secretKey.PublicKey
        key.Encode(publicOut)

        If armor Then
            publicOut.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reads the public key from a file. The argument order is input then output, and armor
    ''' defaults to True. The variants below take output first and default armor to False.
    ''' </summary>
    Public Shared Sub EncryptTorranorFile(inputFileName As String, outputFileName As String, pubKeyFile As String, Optional armor As Boolean = True, Optional withIntegrityCheck As Boolean = True)
        Dim encKey As PgpPublicKey = ReadPublicKey(pubKeyFile)

        Dim out As Stream = File.Create(outputFileName)

        EncryptFile(out, inputFileName, encKey, armor, withIntegrityCheck)

        out.Close()
    End Sub

    Public Shared Sub EncryptFileFromPubKeyPath(outputFileName As String, inputFileName As String, pathToPubKey As String, Optional armor As Boolean = False, Optional withIntegrityCheck As Boolean = True)
        Dim encKey As PgpPublicKey = ReadPublicKey(pathToPubKey)

        Dim out As Stream = File.Create(outputFileName)

        EncryptFile(out, inputFileName, encKey, armor, withIntegrityCheck)

        out.Close()
    End Sub

    ''' <summary>
    ''' Same as EncryptFileFromPubKeyPath, except that the public key arrives as Base64 text.
    ''' </summary>
    Public Shared Sub EncryptFile(outputFileName As String, inputFileName As String, BASE64PubKey As String, Optional armor As Boolean = False, Optional withIntegrityCheck As Boolean = True)
        Dim encKey As PgpPublicKey = ReadPublicKey(B64ToStream(BASE64PubKey))

        Dim out As Stream = File.Create(outputFileName)

        EncryptFile(out, inputFileName, encKey, armor, withIntegrityCheck)

        out.Close()
    End Sub

    Private Shared Function ReadPublicKey(fileName As String) As PgpPublicKey
        Using keyIn As Stream = File.OpenRead(fileName)
            Return ReadPublicKey(keyIn)
        End Using
    End Function

    ''' <summary>
    ''' Returns the first encryption-capable key across all rings in the bundle. For keys made by
    ''' ExportKeyPair, the single RSA general key qualifies.
    ''' </summary>
    Private Shared Function ReadPublicKey(input As Stream) As PgpPublicKey
        Dim pgpPub As New PgpPublicKeyRingBundle(PgpUtilities.GetDecoderStream(input))

        For Each keyRing As PgpPublicKeyRing In pgpPub.GetKeyRings()
            For Each key As PgpPublicKey In keyRing.GetPublicKeys()
                If key.IsEncryptionKey Then
                    Return key
                End If
            Next
        Next

        Throw New ArgumentException("Can't find encryption key in key ring.")
    End Function

    ''' <summary>
    ''' The whole file is first compressed into memory, so the encrypted packet can be opened with
    ''' its exact length. Memory use therefore grows with the compressed size of the file.
    ''' </summary>
    Private Shared Sub EncryptFile(outputStream As Stream, fileName As String, encKey As PgpPublicKey, armor As Boolean, withIntegrityCheck As Boolean)
        If armor Then
            outputStream = New ArmoredOutputStream(outputStream)
        End If

        Try
            Dim bytes As Byte() = CompressFile(fileName, CompressionAlgorithmTag.Zip)

            ' Uses a CAST5 session key encrypted to encKey. withIntegrityCheck adds a modification
            ' detection code, which DecryptFile checks.
            Dim encryptedDataGenerator As New PgpEncryptedDataGenerator(SymmetricKeyAlgorithmTag.Cast5, withIntegrityCheck, New SecureRandom())
            encryptedDataGenerator.AddMethod(encKey)

            Dim cOut As Stream = encryptedDataGenerator.Open(outputStream, bytes.Length)

            cOut.Write(bytes, 0, bytes.Length)
            cOut.Close()

            ' Only the armor wrapper is closed here; the caller still closes the underlying file
            ' stream.
            If armor Then
                outputStream.Close()
            End If
        Catch e As PgpException
            System.Console.Error.WriteLine(e)

            Dim underlyingException As Exception = e.InnerException

            If underlyingException IsNot Nothing Then
                System.Console.Error.WriteLine(underlyingException.Message)
                System.Console.Error.WriteLine(underlyingException.StackTrace)
            End If
            Throw e
        End Try
    End Sub

    Public Shared Sub DecryptFileWithPrivateKeyFile(inputFileName As String, outputFileName As String, privKeyFile As String, password As Char())
        Using fin As Stream = File.OpenRead(inputFileName), keyIn As Stream = File.OpenRead(privKeyFile)
            DecryptFile(fin, keyIn, password, outputFileName)
        End Using
    End Sub

    ''' <summary>
    ''' Decrypts to outputFileName using a Base64 secret key and its passphrase. The file name
    ''' stored inside the message is ignored.
    ''' </summary>
    Public Shared Sub DecryptFile(inputFileName As String, outputFileName As String, privKeyAsBase64 As String, password As Char())
        Using fin As Stream = File.OpenRead(inputFileName)
            DecryptFile(fin, B64ToStream(privKeyAsBase64), password, outputFileName)
        End Using
    End Sub

    ''' <summary>
    ''' Unwraps the layers in order: an optional marker packet, then the encrypted data list, then
    ''' decryption with the first recipient found in the bundle. After that comes optional
    ''' compression, and finally the literal data is written to defaultFileName.
    ''' </summary>
    Private Shared Sub DecryptFile(inputStream As Stream, keyIn As Stream, passwd As Char(), defaultFileName As String)
        inputStream = PgpUtilities.GetDecoderStream(inputStream)

        Try
            Dim pgpF As New PgpObjectFactory(inputStream)
            Dim o As PgpObject = pgpF.NextPgpObject()

            '
            ' the first object might be a PGP marker packet.
            '
            Dim enc As PgpEncryptedDataList

            If TypeOf o Is PgpEncryptedDataList Then
                enc = DirectCast(o, PgpEncryptedDataList)
            Else
                enc = DirectCast(pgpF.NextPgpObject(), PgpEncryptedDataList)
            End If

            '
            ' find the secret key
            '
            Dim privateKey As PgpPrivateKey = Nothing
            Dim pbe As PgpPublicKeyEncryptedData = Nothing
            Dim pgpSec As New PgpSecretKeyRingBundle(PgpUtilities.GetDecoderStream(keyIn))

            ' Tries recipients in order and stops at the first whose key id has a secret key in
            ' the bundle.
            For Each pked As PgpPublicKeyEncryptedData In enc.GetEncryptedDataObjects()
                privateKey = FindSecretKey(pgpSec, pked.KeyId, passwd)

                If privateKey IsNot Nothing Then
                    pbe = pked
                    Exit For
                End If
            Next

            If privateKey Is Nothing Then
                Throw New ArgumentException("secret key for message not found.")
            End If

            ' The decrypted stream is parsed again as packets, which may be compressed or may be
            ' literal data directly.
            Dim clear As Stream = pbe.GetDataStream(privateKey)
            Dim plainFact As New PgpObjectFactory(clear)
            Dim message As PgpObject = plainFact.NextPgpObject()

            If TypeOf message Is PgpCompressedData Then
                Dim cData As PgpCompressedData = DirectCast(message, PgpCompressedData)
                Dim pgpFact As New PgpObjectFactory(cData.GetDataStream())

                message = pgpFact.NextPgpObject()
            End If

            If TypeOf message Is PgpLiteralData Then
                Dim ld As PgpLiteralData = DirectCast(message, PgpLiteralData)

                ' The output is written before the integrity check below, because that check can
                ' run only after the data stream has been read to its end.
                Dim fOut As Stream = File.Create(defaultFileName)
                Dim unc As Stream = ld.GetInputStream()
                Streams.PipeAll(unc, fOut)
                unc.Close()
                fOut.Close()
            ElseIf TypeOf message Is PgpOnePassSignatureList Then
                Throw New PgpException("encrypted message contains a signed message - not literal data.")
            Else
                Throw New PgpException("message is not a simple encrypted file - type unknown.")
            End If

            If pbe.IsIntegrityProtected() Then
                ' On a failed check, the already written output is deleted before throwing, so no
                ' unverified file remains.
                If Not pbe.Verify() Then
                    File.Delete(defaultFileName)
                    Throw New PgpException("message failed integrity check")
                Else
                    System.Console.Error.WriteLine("message integrity check passed")
                End If
            Else
                ' Messages without integrity protection are still accepted; this is only noted on
                ' standard error.
                System.Console.Error.WriteLine("no message integrity check")
            End If
        Catch e As PgpException
            System.Console.Error.WriteLine(e)

            Dim underlyingException As Exception = e.InnerException

            If underlyingException IsNot Nothing Then
                System.Console.Error.WriteLine(underlyingException.Message)
                System.Console.Error.WriteLine(underlyingException.StackTrace)
            End If
            Throw e
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the id is not in the bundle; otherwise unlocks the key with pass.
    ''' </summary>
    Private Shared Function FindSecretKey(pgpSec As PgpSecretKeyRingBundle, keyID As Long, pass As Char()) As PgpPrivateKey
        Dim pgpSecKey As PgpSecretKey = pgpSec.GetSecretKey(keyID)

        If pgpSecKey Is Nothing Then
            Return Nothing
        End If

        Return pgpSecKey.ExtractPrivateKey(pass)
    End Function

    ''' <summary>
    ''' Returns a compressed packet wrapping a binary literal packet with the file's name and
    ''' contents. Closing the generator completes the packet, so ToArray returns it whole.
    ''' </summary>
    Private Shared Function CompressFile(fileName As String, algorithm As CompressionAlgorithmTag) As Byte()
        Dim bOut As New MemoryStream()
        Dim comData As New PgpCompressedDataGenerator(algorithm)

        PgpUtilities.WriteFileToLiteralData(comData.Open(bOut), PgpLiteralData.Binary, New FileInfo(fileName))

        comData.Close()

        Return bOut.ToArray()
    End Function

    ''' <summary>
    ''' Builds a 32-character string from picklist, choosing each character independently with the
    ''' shared SecureRandom. That gives about 190 bits of randomness (32 × log2 62, about 32 ×
    ''' 5.95). The String is returned through the Char() return type.
    ''' </summary>
    Public Shared Function StrongPassword() As Char()
        Dim s As String = ""
        For x As Integer = 0 To 31
            s &= picklist.Substring(r.Next(picklist.Length), 1)
        Next
        Return s
    End Function
End Class
