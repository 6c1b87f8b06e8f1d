Imports PGP = OpenPGP.OpenPGP

Public Class OpenPGPTests
    Private ReadOnly dir As String = TestDirs.Make("pgp")

    Private Function Plain() As String
        Dim p As String = Path.Combine(dir, "plain.txt")
        File.WriteAllText(p, "secret text")
        Return p
    End Function

    <Fact>
    Public Sub KeyFiles_RoundTrip_BinaryAndArmored()
        Dim priv As String = Path.Combine(dir, "priv.asc"), pub As String = Path.Combine(dir, "pub.asc")
        PGP.MakePublicPrivateRSAFile(priv, pub, "pw", "id")
        Dim p As String = Plain()
        PGP.EncryptFileFromPubKeyPath(p & ".pgp", p, pub)
        PGP.DecryptFileWithPrivateKeyFile(p & ".pgp", p & ".out", priv, "pw".ToCharArray())
        Assert.Equal("secret text", File.ReadAllText(p & ".out"))

        PGP.EncryptTorranorFile(p, p & ".asc", pub)
        Assert.StartsWith("-----BEGIN PGP MESSAGE-----", File.ReadAllText(p & ".asc"))
        PGP.DecryptFileWithPrivateKeyFile(p & ".asc", p & ".asc.out", priv, "pw".ToCharArray())
        Assert.Equal("secret text", File.ReadAllText(p & ".asc.out"))
    End Sub

    <Fact>
    Public Sub Base64Keys_RoundTrip_AndWrongPassphraseFails()
        Dim pair As OpenPGP.StringifiedRSAPair = PGP.MakeStringifiedRSAPair("pw", "id")
        Dim p As String = Plain()
        PGP.EncryptFile(p & ".pgp", p, pair.PubKeyAsBase64)
        PGP.DecryptFile(p & ".pgp", p & ".out", pair.PrivKeyAsB64, "pw".ToCharArray())
        Assert.Equal("secret text", File.ReadAllText(p & ".out"))
        Assert.ThrowsAny(Of Exception)(Sub() PGP.DecryptFile(p & ".pgp", p & ".bad", pair.PrivKeyAsB64, "wrong".ToCharArray()))
    End Sub

    <Fact>
    Public Sub Sign_ThenVerify()
        Dim pair As OpenPGP.StringifiedRSAPair = PGP.MakeStringifiedRSAPair("pw", "signer")
        Dim p As String = Plain()
        PGP.Sign(p, pair.PrivKeyAsB64, "pw")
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
    End Sub

    <Fact>
    Public Sub SharedConnectionFiles_HoldTheSameClientPair_ThatDecrypts()
        PGP.MakeSharedConnectionFile("Client A", dir)
        Dim master As Dictionary(Of String, String) = ReadPairs(Path.Combine(dir, "master_enc_info.xml"))
        Dim client As Dictionary(Of String, String) = ReadPairs(Path.Combine(dir, "client_enc_info.xml"))
        For Each k As String In {"client_password", "client_identity", "client_rsa_pub", "client_rsa_priv", "client_name", "master_rsa_pub"}
            Assert.Equal(master(k), client(k))
        Next
        Assert.False(client.ContainsKey("master_rsa_priv"))
        Dim p As String = Plain()
        PGP.EncryptFile(p & ".pgp", p, client("client_rsa_pub"))
        PGP.DecryptFile(p & ".pgp", p & ".out", client("client_rsa_priv"), client("client_password").ToCharArray())
        Assert.Equal("secret text", File.ReadAllText(p & ".out"))
    End Sub

    Private Shared Function ReadPairs(file As String) As Dictionary(Of String, String)
        Dim ds As New DataSet
        ds.ReadXml(file)
        Dim d As New Dictionary(Of String, String)
        For Each r As DataRow In ds.Tables(0).Rows
            d(r("key").ToString()) = r("value").ToString()
        Next
        Return d
    End Function
End Class
