Imports Xunit

''' <summary>The class's own self-test routines.</summary>
Public Class SelfTests
    <Fact>
    Public Sub SelfTestsLeaveTheKeyUnder000000()
        Dim RSA = Store.Fresh()
        Dim PrivateBlob As Byte() = {}, PublicBlob As Byte() = {}
        RSA.GenerateKeyPairBLOB(1024, PrivateBlob, PublicBlob)
        ' test2 takes the stored key to have the PIN 000000.
        RSA.Save_Certificate_And_KeyBlob(Vectors.certSrvBuf, PrivateBlob, "000000")
        RSA.test()
        RSA.test2()
        RSA.test3()
        ' After both PIN changes in test2, a new instance finds the key and the certificate as they were stored.
        Dim Reopened As New RawRSA.RSA_Class
        Assert.Equal(PrivateBlob, Reopened.PrivateKey("000000", False))
        Assert.Empty(Reopened.PrivateKey("123456"))
        Assert.Equal(Vectors.certSrvBuf, Reopened.Default_Certificate)
    End Sub
End Class
