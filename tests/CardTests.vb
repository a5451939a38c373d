Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Xunit

''' <summary>The smart card in the microSD slot, simulated by the TCOSdriverLib stand-in.</summary>
Public Class CardTests
    <Fact>
    Public Sub CallsGoToTheCardWhileOneIsPresent()
        Dim RSA = Store.Fresh()
        Dim Card As String = Path.Combine(Store.Root, "card")
        Directory.CreateDirectory(Card)
        File.WriteAllBytes(Path.Combine(Card, "card.cer"), Vectors.certSrvBuf)
        File.WriteAllBytes(Path.Combine(Card, "card.key"), Vectors.privkeySrvBuf)
        File.WriteAllText(Path.Combine(Card, "card.pin"), "4711")
        Dim Text As Byte() = Encoding.UTF8.GetBytes("RawRSA on the card")
        Dim Hash As Byte() = SHA1.Create().ComputeHash(Text)
        Dim OtherBlob As Byte() = {}, OtherPublicBlob As Byte() = {}, OtherPublic As Byte() = {}, OtherPrivate As Byte() = {}
        ' This second key pair is made in software before the card is switched on. Its public key
        ' is used later as a key that is not the card's.
        Store.NewKeyPair(RSA, OtherBlob, OtherPublicBlob, OtherPublic, OtherPrivate)
        Environment.SetEnvironmentVariable("TCOS_CARD", Card)
        Try
            Assert.True(RSA.Connect_uSD())
            ' A wrong PIN opens nothing on the card.
            Assert.False(RSA.Validate_PIN("0815"))
            Assert.Empty(RSA.Sign(Hash, RSA.PrivateKey("0815")))
            RSA.Disconnect_uSD()

            Assert.True(RSA.Validate_PIN("4711"))
            Dim Key As Byte() = RSA.PrivateKey("4711")
            Assert.Equal(Vectors.certSrvBuf, RSA.Default_Certificate)
            Assert.Equal(New X509Certificate(Vectors.certSrvBuf).GetPublicKey(), RSA.PublicKey())
            Assert.Equal(Hash, RSA.ValidateSiganture(RSA.Sign(Hash, Key), Vectors.certSrvBuf))
            Dim Encrypted As Byte() = {}, Decrypted As Byte() = {}
            Assert.True(RSA.RSAEncryptPUB_1(Vectors.certSrvBuf, Text, Encrypted))
            Assert.True(RSA.RSADecryptPrivate(Key, Encrypted, Decrypted))
            Assert.Equal(Text, Decrypted)
            Dim Loaded As Byte() = {}
            Assert.True(RSA.LoadCertificate("default", Loaded))
            Assert.Equal(Vectors.certSrvBuf, Loaded)
            Assert.True(RSA.FindCertificate("default"))
            ' Another public key is used as given, and the card can't decrypt for it.
            Assert.True(RSA.RSAEncryptPUB_1(OtherPublic, Text, Encrypted))
            Dim Other As New RSACryptoServiceProvider
            Other.ImportCspBlob(OtherBlob)
            Assert.Equal(Text, Other.Decrypt(Encrypted, False))
            ' The card key can't undo an encryption made for the other key, so this decryption is
            ' expected to fail.
            Assert.False(RSA.RSADecryptPrivate(Key, Encrypted, Decrypted))
            RSA.Disconnect_uSD()
        Finally
            ' Clearing the variable in Finally keeps the card away from later tests. It is also
            ' why the connect after the Try block is expected to find no card.
            Environment.SetEnvironmentVariable("TCOS_CARD", Nothing)
        End Try
        Assert.False(RSA.Connect_uSD())
    End Sub
End Class
