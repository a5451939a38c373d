' Stand-in for the device's TCOSdriver COM library (TCOSdriver.dll, types TCOSdriverLib.TCOSoperations and
' TCOSoperationsClass) and the smart card in its microSD slot: a simulated card with a flat file system.
' Setting: the environment variable TCOS_CARD names a folder with card.cer (X.509, DER), card.key (its RSA
' private key, DER RSAPrivateKey) and card.pin (text), read when the class is created. Unset, or files
' missing: Info answers -1, no card is present.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography.X509Certificates

Namespace TCOSdriverLib
    Public Interface TCOSoperations
        Function Info() As Integer
        Sub Reset()
        Function Open(ByRef ATR As Byte, ByRef ATRLength As Integer) As Integer
        Sub Close()
        Function SendAPDU(ByRef Command As Byte, ByVal CommandLength As Integer, ByRef Response As Byte, ByRef ResponseLength As Integer) As Integer
    End Interface

    Public Class TCOSoperationsClass
        Implements TCOSoperations

        Private Const ExtKeyAID As String = "D2760000030D01"
        Private ReadOnly CardATR As Byte() = {&H3B, &H80, &H80, &H1, &H1}
        Private Certificate As Byte() = Nothing
        Private PrivateKey As Byte() = Nothing
        Private PIN As String = ""
        Private Modulus As Byte() = {}
        Private Exponent As Byte() = {}
        Private Selected As String = ""
        Private PINVerified As Boolean = False

        Public Sub New()
            Dim Folder As String = Environment.GetEnvironmentVariable("TCOS_CARD")
            If String.IsNullOrEmpty(Folder) Then Return
            Try
                Certificate = File.ReadAllBytes(Path.Combine(Folder, "card.cer"))
                PrivateKey = File.ReadAllBytes(Path.Combine(Folder, "card.key"))
                PIN = File.ReadAllText(Path.Combine(Folder, "card.pin")).Trim()
                Dim Numbers = RSAhandlerLib.RawKey.Integers(PrivateKey)
                Modulus = RSAhandlerLib.RawKey.ToBytes(Numbers(1), RSAhandlerLib.RawKey.Size(Numbers(1)))
                Exponent = RSAhandlerLib.RawKey.ToBytes(Numbers(2), RSAhandlerLib.RawKey.Size(Numbers(2)))
            Catch ex As Exception
                Certificate = Nothing
            End Try
        End Sub

        Public Function Info() As Integer Implements TCOSoperations.Info
            Return If(Certificate Is Nothing, -1, 1)
        End Function
        Public Sub Reset() Implements TCOSoperations.Reset
            Selected = ""
            PINVerified = False
        End Sub
        Public Function Open(ByRef ATR As Byte, ByRef ATRLength As Integer) As Integer Implements TCOSoperations.Open
            If Certificate Is Nothing Then Return 1
            Reset()
            Unsafe.CopyBlock(ATR, CardATR(0), CUInt(CardATR.Length))
            ATRLength = CardATR.Length
            Return 0
        End Function
        Public Sub Close() Implements TCOSoperations.Close
            Reset()
        End Sub
        ''' <summary>ResponseLength comes in as the buffer's size and goes out as the count written: data, SW1, SW2.</summary>
        Public Function SendAPDU(ByRef Command As Byte, ByVal CommandLength As Integer, ByRef Response As Byte, ByRef ResponseLength As Integer) As Integer Implements TCOSoperations.SendAPDU
            If Certificate Is Nothing Or CommandLength < 4 Then Return 1
            Dim Answer As Byte() = Execute(RSAhandlerLib.RawKey.Read(Command, CommandLength))
            If Answer.Length > ResponseLength Then Return 2
            Unsafe.CopyBlock(Response, Answer(0), CUInt(Answer.Length))
            ResponseLength = Answer.Length
            Return 0
        End Function

        Private Function Execute(ByVal Apdu As Byte()) As Byte()
            Dim Data As Byte() = {}
            If Apdu.Length > 5 Then
                ' Short form: Lc in one byte; extended form: 00 and Lc in two bytes.
                Dim Start As Integer = If(Apdu(4) = 0, 7, 5)
                Dim Length As Integer = If(Apdu(4) = 0, Apdu(5) * 256 + Apdu(6), Apdu(4))
                Data = New Byte(Length - 1) {}
                Buffer.BlockCopy(Apdu, Start, Data, 0, Length)
            End If
            Select Case Apdu(1)
                Case &HA4
                    Dim Name As String = BitConverter.ToString(Data).Replace("-", "")
                    If Array.IndexOf({"3F00", "2F02", ExtKeyAID, "4331", "4E01"}, Name) < 0 Then Return Status(&H6A82)
                    Selected = Name
                    Return Status(&H9000)
                Case &HB0
                    Dim Content As Byte() = FileContent()
                    Dim Offset As Integer = Apdu(2) * 256 + Apdu(3)
                    If Offset >= Content.Length Then Return Status(&H6B00)
                    Dim Count As Integer = If(Apdu(Apdu.Length - 1) = 0, 256, Apdu(Apdu.Length - 1))
                    Dim Chunk(Math.Min(Count, Content.Length - Offset) - 1) As Byte
                    Buffer.BlockCopy(Content, Offset, Chunk, 0, Chunk.Length)
                    Return Status(&H9000, Chunk)
                Case &HB2
                    If Selected <> "4E01" Or Apdu(2) < 1 Or Apdu(2) > 2 Then Return Status(&H6A83)
                    Return Status(&H9000, If(Apdu(2) = 1, Modulus, Exponent))
                Case &H20
                    If Data.Length = 0 Then Return Status(&H63C3)
                    PINVerified = (Text.Encoding.ASCII.GetString(Data) = PIN)
                    Return Status(If(PINVerified, &H9000, &H63C2))
                Case &H22
                    Return Status(&H9000)
                Case &H2A
                    If Not PINVerified Then Return Status(&H6982)
                    If Apdu(2) = &H9E And Apdu(3) = &H9A Then Return Status(&H9000, PrivateOperation(SignatureBlock(Data)))
                    If Apdu(2) = &H80 And Apdu(3) = &H86 And Data.Length > 1 Then
                        Dim Cryptogram(Data.Length - 2) As Byte
                        Buffer.BlockCopy(Data, 1, Cryptogram, 0, Cryptogram.Length)
                        Return Status(&H9000, PrivateOperation(Cryptogram))
                    End If
                    Return Status(&H6A86)
            End Select
            Return Status(&H6D00)
        End Function
        Private Function FileContent() As Byte()
            If Selected = "4331" Then Return Certificate
            If Selected <> "2F02" Then Return New Byte() {}
            Dim Serial As Byte() = New X509Certificate(Certificate).GetSerialNumber()
            Array.Reverse(Serial)
            Dim Content(Serial.Length + 1) As Byte
            Content(0) = &H5A
            Content(1) = CByte(Serial.Length)
            Buffer.BlockCopy(Serial, 0, Content, 2, Serial.Length)
            Return Content
        End Function
        ''' <summary>PKCS#1 v1.5 type 1: 00 01, FF filler, 00, then the data, to the key length.</summary>
        Private Function SignatureBlock(ByVal Data As Byte()) As Byte()
            Dim Block(Modulus.Length - 1) As Byte
            For i As Integer = 1 To Block.Length - Data.Length - 2
                Block(i) = &HFF
            Next
            Block(1) = 1
            Buffer.BlockCopy(Data, 0, Block, Block.Length - Data.Length, Data.Length)
            Return Block
        End Function
        Private Function PrivateOperation(ByVal Block As Byte()) As Byte()
            Dim RSA As New RSAhandlerLib.RSAclass
            Dim Result(Modulus.Length - 1) As Byte
            RSA.LoadRSAPriKey(PrivateKey(0), PrivateKey.Length)
            RSA.RsaDecryptPriv(Block(0), Block.Length, Result(0), Result.Length)
            Return Result
        End Function
        Private Shared Function Status(ByVal Word As Integer, Optional ByVal Data As Byte() = Nothing) As Byte()
            If Data Is Nothing Then Data = New Byte() {}
            Dim Result(Data.Length + 1) As Byte
            Buffer.BlockCopy(Data, 0, Result, 0, Data.Length)
            Result(Data.Length) = CByte(Word >> 8)
            Result(Data.Length + 1) = CByte(Word And &HFF)
            Return Result
        End Function
    End Class
End Namespace
