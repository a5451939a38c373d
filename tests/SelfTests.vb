Imports Xunit

''' <summary>Job 20: the class's own self-test routines.</summary>
Public Class SelfTests
    <Fact>
    Public Sub SelfTestsRunToTheirEnd()
        Dim RSA = Store.Fresh()
        Dim PrivateBlob As Byte() = {}, PublicBlob As Byte() = {}
        RSA.GenerateKeyPairBLOB(1024, PrivateBlob, PublicBlob)
        ' test2 takes the stored key to have the PIN 000000.
        RSA.Save_Certificate_And_KeyBlob(Vectors.certSrvBuf, PrivateBlob, "000000")
        RSA.test()
        RSA.test2()
        RSA.test3()
    End Sub
End Class
