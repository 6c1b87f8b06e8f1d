''' <summary>
''' Shows 001's jobs end to end in a folder given on the command line (default: pgp-example).
''' </summary>
Module Program
    Sub Main(args As String())
        Dim dir As String = Path.GetFullPath(If(args.Length > 0, args(0), "pgp-example"))
        Directory.CreateDirectory(dir)

        OpenPGP.OpenPGP.MakeSharedConnectionFile("Example Client", dir)
        Console.WriteLine("Shared connection files: master_enc_info.xml, client_enc_info.xml in " & dir)

        Dim plain As String = Path.Combine(dir, "message.txt")
        File.WriteAllText(plain, "Hello from the OpenPGP example.")

        ' Key pair as files, encrypt to the public key file and decrypt with the private key file.
        Dim priv As String = Path.Combine(dir, "private.asc"), pub As String = Path.Combine(dir, "public.asc")
        OpenPGP.OpenPGP.MakePublicPrivateRSAFile(priv, pub, "file-pass", "example@file")
        OpenPGP.OpenPGP.EncryptFileFromPubKeyPath(plain & ".file.pgp", plain, pub)
        OpenPGP.OpenPGP.DecryptFileWithPrivateKeyFile(plain & ".file.pgp", plain & ".file.out", priv, "file-pass".ToCharArray())
        Console.WriteLine("Key files round trip: " & File.ReadAllText(plain & ".file.out"))

        ' Armored, to the same public key file.
        OpenPGP.OpenPGP.EncryptTorranorFile(plain, plain & ".asc", pub)
        OpenPGP.OpenPGP.DecryptFileWithPrivateKeyFile(plain & ".asc", plain & ".asc.out", priv, "file-pass".ToCharArray())
        Console.WriteLine("Armored round trip: " & File.ReadAllText(plain & ".asc.out"))

        ' Key pair as base64 strings.
        Dim pair As OpenPGP.StringifiedRSAPair = OpenPGP.OpenPGP.MakeStringifiedRSAPair("b64-pass", "example@b64")
        OpenPGP.OpenPGP.EncryptFile(plain & ".b64.pgp", plain, pair.PubKeyAsBase64)
        OpenPGP.OpenPGP.DecryptFile(plain & ".b64.pgp", plain & ".b64.out", pair.PrivKeyAsB64, "b64-pass".ToCharArray())
        Console.WriteLine("Base64 keys round trip: " & File.ReadAllText(plain & ".b64.out"))

        ' Sign, then verify; Verify writes the signed content to the working folder.
        OpenPGP.OpenPGP.Sign(plain, pair.PrivKeyAsB64, "b64-pass")
        Directory.SetCurrentDirectory(dir)
        OpenPGP.OpenPGP.Verify(plain & ".pgp", pair.PubKeyAsBase64)
    End Sub
End Module
