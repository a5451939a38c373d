Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Xunit

''' <summary>Encryption, decryption, signing a hash and recovering it, in software.</summary>
Public Class CryptoTests
    ''' <summary>
    ''' "RawRSA text" is 11 bytes in UTF-8. This length fixes where the text sits in a 128-byte
    ''' block.
    ''' </summary>
    Private ReadOnly Text As Byte() = Encoding.UTF8.GetBytes("RawRSA text")

    <Fact>
    Public Sub EncryptWithCertificateOrPublicKeyAndDecrypt()
        Dim RSA = Store.Fresh()
        Dim PublicKey As Byte() = New X509Certificate(Vectors.certSrvBuf).GetPublicKey()
        ' Encryption is expected to work both with the whole certificate and with only its public
        ' key bytes, as GetPublicKey returns them.
        For Each Key As Byte() In {Vectors.certSrvBuf, PublicKey}
            Dim Encrypted As Byte() = {}, Decrypted As Byte() = {}
            Assert.True(RSA.RSAEncryptPUB_1(Key, Text, Encrypted))
            ' The server key is 1024 bits, so each cryptogram is 128 bytes; HelperTests expects
            ' KeyLength 128 for this certificate.
            Assert.Equal(128, Encrypted.Length)
            Assert.True(RSA.RSADecryptPrivate(Vectors.privkeySrvBuf, Encrypted, Decrypted))
            Assert.Equal(Text, Decrypted)
            ' RSADecryptPRIV_1 leaves the PKCS#1 block whole: 00 02, filler, 00, the text.
            Assert.True(RSA.RSADecryptPRIV_1(Vectors.privkeySrvBuf, Encrypted, Decrypted))
            Assert.Equal(128, Decrypted.Length)
            Assert.Equal(New Byte() {0, 2}, Decrypted.Take(2))
            ' With 11 text bytes, the text fills positions 117 to 127, since 128 - 11 = 117.
            Assert.Equal(Text, Decrypted.Skip(128 - Text.Length))
        Next
    End Sub

    <Fact>
    Public Sub WrongPrivateKeyDoesNotGiveTheText()
        Dim RSA = Store.Fresh()
        Dim PrivateBlob As Byte() = {}, PublicBlob As Byte() = {}, PublicPEM As Byte() = {}, PrivatePEM As Byte() = {}
        Store.NewKeyPair(RSA, PrivateBlob, PublicBlob, PublicPEM, PrivatePEM)
        Dim Encrypted As Byte() = {}, Decrypted As Byte() = {}
        RSA.RSAEncryptPUB_1(Vectors.certSrvBuf, Text, Encrypted)
        ' The key made here is not the certificate's key. The return value is ignored; only a
        ' wrong output is checked.
        RSA.RSADecryptPrivate(PrivatePEM, Encrypted, Decrypted)
        Assert.NotEqual(Text, Decrypted)
    End Sub

    <Fact>
    Public Sub SignAndRecoverEachHashLength()
        Dim RSA = Store.Fresh()
        ' 16, 20 and 32 are the digest lengths of MD5, SHA-1 and SHA-256. 36 matches padding code
        ' 15, which Pad_Data uses with no DigestInfo prefix.
        For Each Length As Integer In {16, 20, 32, 36}
            Dim Hash As Byte() = RSA.Random_Bytes(Length)
            Dim Signature As Byte() = RSA.Sign(Hash, Vectors.privkeySrvBuf)
            Assert.Equal(128, Signature.Length)
            Assert.Equal(Hash, RSA.ValidateSiganture(Signature, Vectors.certSrvBuf))
        Next
        ' A block without the signature's padding, 00 01 and FF filler, gives no hash.
        Dim Block As Byte() = RSA.Random_Bytes(20), Forged As Byte() = {}
        ' Padding code 1 builds a signature block. Setting byte 1 to 2 breaks its 00 01 header,
        ' and the raw private operation then forges a "signature" over it.
        RSA.Pad_Data(Block, 128, 1)
        Block(1) = 2
        Assert.True(RSA.RSADecryptPRIV_1(Vectors.privkeySrvBuf, Block, Forged))
        Assert.Empty(RSA.ValidateSiganture(Forged, Vectors.certSrvBuf))
    End Sub

    <Fact>
    Public Sub SignatureAndCryptogramAreStandardPkcs1()
        Dim RSA = Store.Fresh()
        Dim PrivateBlob As Byte() = {}, PublicBlob As Byte() = {}, PublicPEM As Byte() = {}, PrivatePEM As Byte() = {}
        Store.NewKeyPair(RSA, PrivateBlob, PublicBlob, PublicPEM, PrivatePEM)
        Dim CSP As New RSACryptoServiceProvider
        CSP.ImportCspBlob(PrivateBlob)
        Dim Hash As Byte() = SHA1.Create().ComputeHash(Text)
        ' PKCS#1 v1.5 signatures are deterministic, so the bytes can be compared directly.
        ' Encryption uses random filler, so it is checked by decrypting instead.
        Assert.Equal(CSP.SignHash(Hash, CryptoConfig.MapNameToOID("SHA1")), RSA.Sign(Hash, PrivatePEM))
        Dim Encrypted As Byte() = {}
        Assert.True(RSA.RSAEncryptPUB_1(PublicPEM, Text, Encrypted))
        ' False selects PKCS#1 v1.5 padding rather than OAEP.
        Assert.Equal(Text, CSP.Decrypt(Encrypted, False))
    End Sub
End Class
