Imports Org.BouncyCastle.Bcpg
Imports Org.BouncyCastle.Bcpg.OpenPgp
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Utilities.IO
Imports PGP = OpenPGP.OpenPGP

Public Class OpenPGPTests
    ''' <summary>
    ''' The field initializer runs for each instance, and xUnit builds a new instance for each test,
    ''' so every test writes into its own fresh folder.
    ''' </summary>
    Private ReadOnly dir As String = TestDirs.Make("pgp")

    Private Function Plain() As String
        ' Each call rewrites the same plain.txt, so names derived from it, such as plain.txt.pgp,
        ' land in the folder of the test that made them.
        Dim p As String = Path.Combine(dir, "plain.txt")
        File.WriteAllText(p, "secret text")
        Return p
    End Function

    ''' <summary>2048-bit RSA with the public exponent 65537.</summary>
    Private Shared Sub AssertStrongKey(publicKey As Stream)
        ' GetDecoderStream accepts both ASCII-armored and binary input, so the same check serves
        ' the .asc key file and the base64-decoded bytes.
        Dim key As PgpPublicKey = New PgpPublicKeyRing(PgpUtilities.GetDecoderStream(publicKey)).GetPublicKey()
        Assert.Equal(2048, key.BitStrength)
        Assert.Equal(65537, DirectCast(key.GetKey(), RsaKeyParameters).Exponent.IntValue)
    End Sub

    <Fact>
    Public Sub KeyFiles_RoundTrip_BinaryAndArmored()
        Dim priv As String = Path.Combine(dir, "priv.asc"), pub As String = Path.Combine(dir, "pub.asc")
        PGP.MakePublicPrivateRSAFile(priv, pub, "pw", "id")
        Using s As Stream = File.OpenRead(pub)
            AssertStrongKey(s)
        End Using
        Dim p As String = Plain()
        ' Binary round trip: encrypt to the public key file, then decrypt with the private key
        ' file and its passphrase.
        PGP.EncryptFileFromPubKeyPath(p & ".pgp", p, pub)
        PGP.DecryptFileWithPrivateKeyFile(p & ".pgp", p & ".out", priv, "pw".ToCharArray())
        Assert.Equal("secret text", File.ReadAllText(p & ".out"))

        ' The armored form is checked only by its header, and the same decrypt call must read it
        ' back.
        PGP.EncryptTorranorFile(p, p & ".asc", pub)
        Assert.StartsWith("-----BEGIN PGP MESSAGE-----", File.ReadAllText(p & ".asc"))
        PGP.DecryptFileWithPrivateKeyFile(p & ".asc", p & ".asc.out", priv, "pw".ToCharArray())
        Assert.Equal("secret text", File.ReadAllText(p & ".asc.out"))
    End Sub

    <Fact>
    Public Sub Base64Keys_RoundTrip_AndWrongPassphraseOrATamperedMessageFails()
        Dim pair As OpenPGP.StringifiedRSAPair = PGP.MakeStringifiedRSAPair("pw", "id")
        AssertStrongKey(New MemoryStream(Convert.FromBase64String(pair.PubKeyAsBase64)))
        Dim p As String = Plain()
        PGP.EncryptFile(p & ".pgp", p, pair.PubKeyAsBase64)
        PGP.DecryptFile(p & ".pgp", p & ".out", pair.PrivKeyAsB64, "pw".ToCharArray())
        Assert.Equal("secret text", File.ReadAllText(p & ".out"))
        ' A wrong passphrase may fail with any exception type, so the test only asserts that
        ' something is thrown.
        Assert.ThrowsAny(Of Exception)(Sub() PGP.DecryptFile(p & ".pgp", p & ".bad", pair.PrivKeyAsB64, "wrong".ToCharArray()))

        ' The last byte is the end of the integrity check: the text still decrypts, the check fails.
        Dim bytes As Byte() = File.ReadAllBytes(p & ".pgp")
        ' Flips the lowest bit of the final byte and leaves the length unchanged.
        bytes(bytes.Length - 1) = bytes(bytes.Length - 1) Xor CByte(1)
        File.WriteAllBytes(p & ".tampered", bytes)
        Assert.Throws(Of PgpException)(Sub() PGP.DecryptFile(p & ".tampered", p & ".tampered.out", pair.PrivKeyAsB64, "pw".ToCharArray()))
        ' A failed integrity check must leave no output file behind.
        Assert.False(File.Exists(p & ".tampered.out"))
    End Sub

    <Fact>
    Public Sub Sign_ThenVerify_AndAChangedTextFails()
        Dim pair As OpenPGP.StringifiedRSAPair = PGP.MakeStringifiedRSAPair("pw", "signer")
        Dim p As String = Plain()
        PGP.Sign(p, pair.PrivKeyAsB64, "pw")
        ' Verify reports through the console and runs from a changed current directory; both are
        ' restored in Finally so other tests see the originals.
        Dim out As New StringWriter, old As TextWriter = Console.Out, oldDir As String = Directory.GetCurrentDirectory()
        Console.SetOut(out)
        Directory.SetCurrentDirectory(Path.Combine(dir, ".."))
        Try
            PGP.Verify(p & ".pgp", pair.PubKeyAsBase64)
        Finally
            Console.SetOut(old)
            Directory.SetCurrentDirectory(oldDir)
        End Try
        Assert.Contains("signature verified.", out.ToString())

        ' The same message with one word changed inside it.
        Dim inner As Byte() = Streams.ReadAll(DirectCast(New PgpObjectFactory(File.ReadAllBytes(p & ".pgp")).NextPgpObject(), PgpCompressedData).GetDataStream())
        Dim latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        ' Latin-1 maps each byte to one character and back, so only the replaced word changes and
        ' every other byte, the signature included, survives as it was.
        inner = latin1.GetBytes(latin1.GetString(inner).Replace("secret text", "secret TEXT"))
        Using forged As Stream = File.Create(p & ".forged")
            ' Recompressing the edited packets gives a message whose signature no longer matches
            ' its text.
            Dim comp As New PgpCompressedDataGenerator(CompressionAlgorithmTag.ZLib)
            comp.Open(forged).Write(inner, 0, inner.Length)
            comp.Close()
        End Using
        Directory.SetCurrentDirectory(dir)
        Try
            Assert.Throws(Of PgpException)(Sub() PGP.Verify(p & ".forged", pair.PubKeyAsBase64))
        Finally
            Directory.SetCurrentDirectory(oldDir)
        End Try
        ' Signing must not alter the source file.
        Assert.Equal("secret text", File.ReadAllText(p))
    End Sub

    <Fact>
    Public Sub SharedConnectionFiles_HoldTheSameClientPair_ThatDecrypts()
        PGP.MakeSharedConnectionFile("Client A", dir)
        Dim master As Dictionary(Of String, String) = ReadPairs(Path.Combine(dir, "master_enc_info.xml"))
        Dim client As Dictionary(Of String, String) = ReadPairs(Path.Combine(dir, "client_enc_info.xml"))
        ' Every client field must match in both files.
        For Each k As String In {"client_password", "client_identity", "client_rsa_pub", "client_rsa_priv", "client_name", "master_rsa_pub"}
            Assert.Equal(master(k), client(k))
        Next
        ' The client file must not carry the master's private key.
        Assert.False(client.ContainsKey("master_rsa_priv"))
        Dim p As String = Plain()
        PGP.EncryptFile(p & ".pgp", p, client("client_rsa_pub"))
        ' Decrypting with the stored pair and password shows that the saved fields belong
        ' together.
        PGP.DecryptFile(p & ".pgp", p & ".out", client("client_rsa_priv"), client("client_password").ToCharArray())
        Assert.Equal("secret text", File.ReadAllText(p & ".out"))
    End Sub

    Private Shared Function ReadPairs(file As String) As Dictionary(Of String, String)
        Dim ds As New DataSet
        ds.ReadXml(file)
        Dim d As New Dictionary(Of String, String)
        ' ReadXml infers the tables, and only the first one is read; a repeated key keeps its last
        ' value.
        For Each r As DataRow In ds.Tables(0).Rows
            d(r("key").ToString()) = r("value").ToString()
        Next
        Return d
    End Function
End Class
