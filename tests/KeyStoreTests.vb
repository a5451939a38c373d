Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

''' <summary>Key pairs, the PIN-protected store and the certificates.</summary>
Public Class KeyStoreTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so these fields never carry keys from one test
    ''' to another.
    ''' </summary>
    Private PrivateBlob As Byte() = {}, PublicBlob As Byte() = {}, PrivatePEM As Byte() = {}, PublicPEM As Byte() = {}

    ''' <summary>A new key pair, stored with the server certificate under the PIN 2468.</summary>
    Private Function Stored() As RawRSA.RSA_Class
        Dim RSA = Store.Fresh()
        Store.NewKeyPair(RSA, PrivateBlob, PublicBlob, PublicPEM, PrivatePEM)
        Assert.True(RSA.Save_Certificate_And_KeyBlob(Vectors.certSrvBuf, PrivateBlob, "2468"))
        Return RSA
    End Function

    <Fact>
    Public Sub GenerateKeyPairWritesStoreFilesWhenAbsent()
        Dim RSA = Store.Fresh()
        ' A request for 512 bits is expected to come back as a 1024-bit key.
        Assert.Equal(1024L, RSA.GenerateKeyPairBLOB(512, PrivateBlob, PublicBlob))
        Dim CSP As New RSACryptoServiceProvider
        CSP.ImportCspBlob(PrivateBlob)
        ' The public blob must equal the public part exported from the private blob.
        Assert.Equal(CSP.ExportCspBlob(False), PublicBlob)
        Assert.Equal(PublicBlob, File.ReadAllBytes(Store.StoreFile("pk.dat")))
        Assert.Equal(PrivateBlob, File.ReadAllBytes(Store.StoreFile("prk.dat")))
        Dim OtherPrivate As Byte() = {}, OtherPublic As Byte() = {}
        ' A second generation must leave prk.dat as it was; the store files are written only when
        ' absent.
        RSA.GenerateKeyPairBLOB(1024, OtherPrivate, OtherPublic)
        Assert.Equal(PrivateBlob, File.ReadAllBytes(Store.StoreFile("prk.dat")))
    End Sub

    <Fact>
    Public Sub KeyBlobsToDer()
        Dim RSA = Store.Fresh()
        RSA.GenerateKeyPairBLOB(1024, PrivateBlob, PublicBlob)
        Assert.True(RSA.KeyBLOB2PEM(PublicBlob, PublicPEM, PrivateBlob, PrivatePEM))
        Dim CSP As New RSACryptoServiceProvider
        CSP.ImportCspBlob(PrivateBlob)
        Dim Key As RSAParameters = CSP.ExportParameters(True)
        ' The public key in DER is SEQUENCE 30 81 89 (137 bytes). It holds the INTEGER 02 81 81 00
        ' with the 128-byte modulus, where the 00 keeps the set top bit from reading as a sign,
        ' and 02 03 with the 3-byte exponent: 4 + 128 + 2 + 3 = 137.
        Dim Numbers As String = "02818100" & RSA.Byte2HEX(Key.Modulus) & "0203" & RSA.Byte2HEX(Key.Exponent)
        Assert.Equal("308189" & Numbers, RSA.Byte2HEX(PublicPEM))
        ' "3082025" means a SEQUENCE with a two-byte length between 0x0250 and 0x025F, i.e. 592 to
        ' 607 bytes.
        Assert.StartsWith("3082025", RSA.Byte2HEX(PrivatePEM))
        ' 02 01 00 is version 0, and the modulus and public exponent must follow it directly.
        Assert.Contains("020100" & Numbers, RSA.Byte2HEX(PrivatePEM))
        Assert.Contains(RSA.Byte2HEX(Key.D), RSA.Byte2HEX(PrivatePEM))
    End Sub

    <Fact>
    Public Sub StoredKeyOpensWithItsPin()
        Dim RSA = Stored()
        Assert.Equal(Vectors.certSrvBuf, RSA.Default_Certificate)
        Assert.Equal(PrivatePEM, RSA.PrivateKey("2468"))
        ' PrivateKey gives DER by default, and the CSP blob when False is passed.
        Assert.Equal(PrivateBlob, RSA.PrivateKey("2468", False))
        Assert.True(RSA.Validate_PIN("2468"))
        Dim Blob As Byte() = {}
        Assert.True(RSA.LoadPrivateKeyBlob(Blob, "2468"))
        Assert.Equal(PrivateBlob, Blob)
        ' The file on disk must differ from the plain blob.
        Assert.NotEqual(PrivateBlob, File.ReadAllBytes(Store.StoreFile("PrivateKeyBLOB.dat")))
        ' A certificate file that can't be written makes the save fail.
        File.Delete(Store.StoreFile("default.cer"))
        Directory.CreateDirectory(Store.StoreFile("default.cer"))
        Try
            Assert.False(RSA.Save_Certificate_And_KeyBlob(Vectors.certSrvBuf, PrivateBlob, "2468"))
        Finally
            Directory.Delete(Store.StoreFile("default.cer"))
        End Try
    End Sub

    <Fact>
    Public Sub WrongPinGivesNoKey()
        Dim RSA = Stored()
        Assert.Empty(RSA.PrivateKey("1357"))
        Assert.False(RSA.Validate_PIN("1357"))
        Dim Blob As Byte() = {1}
        Assert.False(RSA.LoadPrivateKeyBlob(Blob, "1357"))
        ' The array starts with one byte, so an empty result shows a failed load clears it.
        Assert.Empty(Blob)
    End Sub

    <Fact>
    Public Sub GeneratedKeyIsPutUnderThePinOnFirstUse()
        Dim RSA = Store.Fresh()
        Store.NewKeyPair(RSA, PrivateBlob, PublicBlob, PublicPEM, PrivatePEM)
        Assert.Equal(PrivatePEM, RSA.PrivateKey("9753"))
        ' The first PrivateKey call after generation must remove prk.dat. Fresh instances then
        ' find the key only under 9753.
        Assert.False(File.Exists(Store.StoreFile("prk.dat")))
        Assert.Equal(PrivateBlob, New RawRSA.RSA_Class().PrivateKey("9753", False))
        Assert.Empty(New RawRSA.RSA_Class().PrivateKey("1357"))
    End Sub

    <Fact>
    Public Sub ChangePin()
        Dim RSA = Stored()
        ' A wrong old PIN must change nothing; 2468 still has to validate afterwards.
        Assert.False(RSA.ChangePrivateKeyPIN("1357", "8642"))
        Assert.True(RSA.Validate_PIN("2468"))
        Assert.True(RSA.ChangePrivateKeyPIN("2468", "8642"))
        Assert.False(RSA.Validate_PIN("2468"))
        ' A new instance shows that the new PIN was written to the store, not only held in memory.
        Dim Later As New RawRSA.RSA_Class
        Assert.Equal(PrivatePEM, Later.PrivateKey("8642"))
        Assert.Equal(PrivateBlob, Later.PrivateKey("8642", False))
        Assert.Empty(Later.PrivateKey("2468"))
    End Sub

    <Fact>
    Public Sub PublicKeyFromTheStore()
        Dim RSA = Stored()
        Assert.Equal(PublicBlob, RSA.PublicKey(False))
        Assert.Equal(PublicPEM, RSA.PublicKey())
        File.Delete(Store.StoreFile("pk.dat"))
        ' The public key comes from pk.dat, so once that file is deleted the result is expected to
        ' be empty.
        Assert.Empty(RSA.PublicKey())
    End Sub

    <Fact>
    Public Sub DefaultCertificateAndSerial()
        Dim RSA = Store.Fresh()
        RSA.Default_Certificate = Vectors.certSrvBuf
        Assert.Equal(Vectors.certSrvBuf, File.ReadAllBytes(Store.StoreFile("default.cer")))
        Assert.Equal(Vectors.certSrvBuf, RSA.Default_Certificate)
        Assert.Equal(Vectors.certSrvBuf, RSA.ReadFile2ByteArray("default.cer"))
        Assert.Equal("1234567890", RSA.Certificate_Serial(Vectors.certSrvBuf))
        ' Empty bytes are expected to give the default certificate's serial.
        Assert.Equal("1234567890", RSA.Certificate_Serial(New Byte() {}))
        ' Bytes without a readable serial don't replace it.
        RSA.Default_Certificate = New Byte(200) {}
        Assert.Equal(Vectors.certSrvBuf, RSA.Default_Certificate)
    End Sub

    <Fact>
    Public Sub NamedCertificates()
        Dim RSA = Store.Fresh()
        Dim StorePath As String = ""
        Assert.True(RSA.CertificateStorePath(StorePath))
        ' The store path is the test folder with a trailing backslash, the same form the example
        ' writes to the registry.
        Assert.Equal(Store.Folder & "\", StorePath)
        Assert.True(RSA.SaveCertificate("server", Vectors.certSrvBuf))
        Assert.True(File.Exists(Store.StoreFile("server.cer")))
        Assert.True(RSA.FindCertificate("server"))
        Dim Loaded As Byte() = {}
        Assert.True(RSA.LoadCertificate("server", Loaded))
        Assert.Equal(Vectors.certSrvBuf, Loaded)
    End Sub

    <Fact>
    Public Sub MissingOrUnreadableCertificates()
        Dim RSA = Store.Fresh()
        Dim Loaded As Byte() = {}
        Assert.False(RSA.FindCertificate("missing"))
        Assert.False(RSA.LoadCertificate("missing", Loaded))
        ' Bytes that are not a certificate are refused before any file is written.
        Assert.False(RSA.SaveCertificate("bad", New Byte() {1, 2, 3}))
        Assert.False(File.Exists(Store.StoreFile("bad.cer")))
        ' A file that exists but doesn't parse makes the load fail and leaves Loaded empty.
        File.WriteAllBytes(Store.StoreFile("bad.cer"), New Byte(200) {})
        Assert.False(RSA.LoadCertificate("bad", Loaded))
        Assert.Empty(Loaded)
    End Sub

    <Fact>
    Public Sub CertificateInTheUsersStore()
        Dim RSA = Store.Fresh()
        Dim Certificate As New X509Certificate2(Vectors.CAcertSrvBuf)
        ' The certificate is removed in Finally so the user's store ends as it began. After that,
        ' the lookup and an empty thumbprint are both expected to fail.
        Using UserStore As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            UserStore.Open(OpenFlags.ReadWrite)
            UserStore.Add(Certificate)
            Try
                Assert.True(RSA.IsCertInStore(Certificate.Thumbprint))
            Finally
                UserStore.Remove(Certificate)
            End Try
        End Using
        Assert.False(RSA.IsCertInStore(Certificate.Thumbprint))
        Assert.False(RSA.IsCertInStore(""))
    End Sub
End Class
