''' <summary>
''' A key pair as OpenPGP.MakeStringifiedRSAPair exports it: the public key ring and the secret
''' key ring, each base64 encoded.
''' </summary>
Public Class StringifiedRSAPair
    Public ReadOnly PubKeyAsBase64 As String
    Public ReadOnly PrivKeyAsB64 As String

    Public Sub New(pPubKeyAsBase64 As String, pPrivKeyAsB64 As String)
        PubKeyAsBase64 = pPubKeyAsBase64
        PrivKeyAsB64 = pPrivKeyAsB64
    End Sub
End Class
