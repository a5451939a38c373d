Imports System.IO
Imports Xunit

''' <summary>Random bytes, hex text, files, key length and padding.</summary>
Public Class HelperTests
    <Fact>
    Public Sub RandomBytesAreNonzeroAndNew()
        Dim RSA = Store.Fresh()
        Dim First As Byte() = RSA.Random_Bytes(32)
        Assert.Equal(32, First.Length)
        ' Nonzero bytes can serve as type 2 filler, where a zero would end the padding early; the
        ' Pad_Data test checks this for code 7.
        Assert.DoesNotContain(CByte(0), First)
        ' Two 32-byte draws are practically never equal, so equality would mean the generator
        ' repeats itself.
        Assert.NotEqual(First, RSA.Random_Bytes(32))
        Assert.NotEqual(CByte(0), RSA.GetRandom())
    End Sub

    <Fact>
    Public Sub HexTextAndBytes()
        Dim RSA = Store.Fresh()
        ' Spaces are skipped and both letter cases are read.
        Assert.Equal(New Byte() {&HA, &HFF, &H12}, RSA.HEX2Byte("0a FF12"))
        Assert.Equal("0AFF12", RSA.Byte2HEX(New Byte() {&HA, &HFF, &H12}))
        ' The output is upper case, with a space between byte pairs.
        Assert.Equal("0A FF 12", RSA.FormatHEXString("0aff12"))
    End Sub

    <Fact>
    Public Sub OddHexTextLosesItsLastDigit()
        Dim RSA = Store.Fresh()
        Assert.Equal(New Byte() {&HA, &HFF}, RSA.HEX2Byte("0A FF 1"))
        ' FormatHEXString gives an empty string for an odd digit count, unlike HEX2Byte, which
        ' only drops the last digit.
        Assert.Equal("", RSA.FormatHEXString("0AF"))
        Assert.Equal("", RSA.Byte2HEX(New Byte() {}))
    End Sub

    <Fact>
    Public Sub FilesRoundTrip()
        Dim RSA = Store.Fresh()
        Dim Name As String = Store.StoreFile("data.bin")
        Assert.True(RSA.WriteByteArray2File(New Byte() {1, 2, 3}, Name))
        Assert.Equal(New Byte() {1, 2, 3}, RSA.ReadFile2ByteArray(Name))
        Assert.True(RSA.SaveStringToFile("RawRSA", Store.StoreFile("text.txt")))
        Assert.Equal("RawRSA", File.ReadAllText(Store.StoreFile("text.txt")))
        Assert.Empty(RSA.ReadFile2ByteArray(Store.StoreFile("missing.bin")))
        ' An empty array is refused, and no file is created for it.
        Assert.False(RSA.WriteByteArray2File(New Byte() {}, Store.StoreFile("empty.bin")))
        Assert.False(File.Exists(Store.StoreFile("empty.bin")))
    End Sub

    <Fact>
    Public Sub KeyLengthOfCertificatesAndKeys()
        Dim RSA = Store.Fresh()
        Dim PrivateBlob As Byte() = {}, PublicBlob As Byte() = {}, PublicPEM As Byte() = {}, PrivatePEM As Byte() = {}
        ' KeyLength counts bytes: 128 for this 1024-bit certificate and 256 for a 2048-bit key.
        Assert.Equal(128L, RSA.KeyLength(Vectors.certSrvBuf))
        RSA.GenerateKeyPairBLOB(2048, PrivateBlob, PublicBlob)
        ' Only the public blob is converted here; the private input is left empty.
        Assert.True(RSA.KeyBLOB2PEM(PublicBlob, PublicPEM, New Byte() {}, PrivatePEM))
        Assert.Equal(256L, RSA.KeyLength(PublicPEM))
        ' Unreadable bytes count as a 1024-bit key.
        Assert.Equal(128L, RSA.KeyLength(New Byte() {1, 2, 3}))
        ' A certificate that doesn't parse is read from its key's algorithm pattern on.
        Dim Broken As Byte() = Vectors.certSrvBuf.Clone()
        ' A DER certificate begins with the SEQUENCE tag 30. A 31 there makes the parse fail, so
        ' the length must come from the key's algorithm pattern.
        Broken(0) = &H31
        Assert.Equal(128L, RawRSA.Helper.Keylength_cer(Broken))
    End Sub

    <Fact>
    Public Sub PadDataFillerLayouts()
        Dim RSA = Store.Fresh()
        Dim Data As Byte() = RSA.Random_Bytes(20)
        Dim FF As Byte() = Data.Clone(), Random As Byte() = Data.Clone(), Plain As Byte() = Data.Clone()
        ' Padding FF, 7 and 0 give FF filler, random nonzero filler and zero filler. The 20 data
        ' bytes land at 108..127 (128 - 20), and byte 107 is a zero separator.
        RSA.Pad_Data(FF, 128, &HFF)
        RSA.Pad_Data(Random, 128, 7)
        RSA.Pad_Data(Plain, 128, 0)
        For Each Block As Byte() In {FF, Random, Plain}
            Assert.Equal(128, Block.Length)
            Assert.Equal(Data, Block.Skip(108).ToArray())
        Next
        ' With code FF the block has no 00 01 header: bytes 0..106 are all FF.
        Assert.Equal(Enumerable.Repeat(CByte(&HFF), 107).Concat({CByte(0)}), FF.Take(108))
        Assert.DoesNotContain(CByte(0), Random.Take(107))
        Assert.Equal(0, Random(107))
        Assert.Equal(New Byte(107) {}, Plain.Take(108).ToArray())
    End Sub

    ''' <summary>
    ''' Each code gives 00 01, FF filler, 00, then the prefix and the hash. For code 1 the tail is
    ''' 15 + 20 = 35 bytes, so FF fills bytes 2..91, byte 92 is zero and the tail fills 93..127.
    ''' </summary>
    <Theory>
    <InlineData(5, "3020300C06082A864886F70D020505000410", 16)>
    <InlineData(1, "3021300906052B0E03021A05000414", 20)>
    <InlineData(2, "3031300D060960864801650304020105000420", 32)>
    <InlineData(15, "", 36)>
    Public Sub PadDataDigestLayouts(ByVal Padding As Integer, ByVal Prefix As String, ByVal HashLength As Integer)
        Dim RSA = Store.Fresh()
        Dim Hash As Byte() = RSA.Random_Bytes(HashLength)
        Dim Data As Byte() = Hash.Clone()
        RSA.Pad_Data(Data, 128, Padding)
        ' For code 15 the empty prefix string gives no bytes, so the tail is the bare hash.
        Dim Tail As Byte() = RSA.HEX2Byte(Prefix).Concat(Hash).ToArray()
        Dim Expected(127) As Byte
        Expected(1) = 1
        For i As Integer = 2 To 126 - Tail.Length
            Expected(i) = &HFF
        Next
        Tail.CopyTo(Expected, 128 - Tail.Length)
        Assert.Equal(Expected, Data)
    End Sub
End Class
