' Stand-in for the device's RSAhandler COM library (RSAhandler.dll, type RSAhandlerLib.RSAclass):
' raw RSA (no padding) with one loaded key, done with System.Numerics.BigInteger.ModPow.
' Each ByRef ... As Byte is the first element of the caller's array, as COM hands a pointer.
Imports System.Numerics
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography.X509Certificates

Namespace RSAhandlerLib
    Public Class RSAclass
        Private Modulus As BigInteger = BigInteger.Zero
        Private Exponent As BigInteger = BigInteger.Zero

        Public Function Info() As Integer
            Return 0
        End Function
        Public Sub InitializeKeys()
            UnloadRSAkeys()
        End Sub
        Public Sub UnloadRSAkeys()
            Modulus = BigInteger.Zero
            Exponent = BigInteger.Zero
        End Sub
        ''' <summary>Loads modulus and public exponent from an X.509 certificate in DER; 0 on success.</summary>
        Public Function LoadRSAPubKey(ByRef Key As Byte, ByVal Length As Integer) As Integer
            Try
                Dim Numbers = RawKey.Integers(New X509Certificate(RawKey.Read(Key, Length)).GetPublicKey())
                Return Load(Numbers(0), Numbers(1))
            Catch ex As Exception
                Return 1
            End Try
        End Function
        ''' <summary>Loads modulus and private exponent from an RSAPrivateKey in DER; 0 on success.</summary>
        Public Function LoadRSAPriKey(ByRef Key As Byte, ByVal Length As Integer) As Integer
            Try
                Dim Numbers = RawKey.Integers(RawKey.Read(Key, Length))
                Return Load(Numbers(1), Numbers(3))
            Catch ex As Exception
                Return 1
            End Try
        End Function
        Public Function RsaEncryptPub(ByRef Data As Byte, ByVal Length As Integer, ByRef Result As Byte, ByVal ResultLength As Integer) As Integer
            Return Compute(Data, Length, Result, ResultLength)
        End Function
        Public Function RsaDecryptPriv(ByRef Data As Byte, ByVal Length As Integer, ByRef Result As Byte, ByVal ResultLength As Integer) As Integer
            Return Compute(Data, Length, Result, ResultLength)
        End Function

        Private Function Load(ByVal NewModulus As BigInteger, ByVal NewExponent As BigInteger) As Integer
            If NewModulus.Sign <= 0 Or NewExponent.Sign <= 0 Then Return 2
            Modulus = NewModulus
            Exponent = NewExponent
            Return 0
        End Function
        ''' <summary>Data^Exponent mod Modulus, written big-endian and left-padded to the modulus length;
        ''' returns the count of bytes written, or a negative code.</summary>
        Private Function Compute(ByRef Data As Byte, ByVal Length As Integer, ByRef Result As Byte, ByVal ResultLength As Integer) As Integer
            If Modulus.IsZero Then Return -1
            Dim Size As Integer = RawKey.Size(Modulus)
            If ResultLength < Size Or Length < 1 Then Return -2
            Dim Output = RawKey.ToBytes(BigInteger.ModPow(RawKey.ToNumber(RawKey.Read(Data, Length)), Exponent, Modulus), Size)
            Unsafe.CopyBlock(Result, Output(0), CUInt(Size))
            Return Size
        End Function
    End Class

    ''' <summary>Key reading and number conversion shared by the stand-ins.</summary>
    Friend Module RawKey
        Friend Function Read(ByRef First As Byte, ByVal Length As Integer) As Byte()
            Dim Result(Length - 1) As Byte
            Unsafe.CopyBlock(Result(0), First, CUInt(Length))
            Return Result
        End Function
        ''' <summary>The INTEGERs directly inside a DER SEQUENCE (RSAPublicKey or RSAPrivateKey).</summary>
        Friend Function Integers(ByVal Der As Byte()) As List(Of BigInteger)
            Dim Result As New List(Of BigInteger)
            Dim Position As Integer = 0
            Header(Der, Position)
            While Position < Der.Length
                Dim Tag As Byte = Der(Position)
                Dim Length As Integer = Header(Der, Position)
                If Tag = 2 Then
                    Dim Content(Length - 1) As Byte
                    Buffer.BlockCopy(Der, Position, Content, 0, Length)
                    Result.Add(ToNumber(Content))
                End If
                Position += Length
            End While
            Return Result
        End Function
        ''' <summary>Skips a tag and its length at Position and returns the length.</summary>
        Private Function Header(ByVal Der As Byte(), ByRef Position As Integer) As Integer
            Dim Length As Integer = Der(Position + 1)
            Position += 2
            If Length > 127 Then
                Dim Count As Integer = Length - 128
                Length = 0
                For i As Integer = 1 To Count
                    Length = Length * 256 + Der(Position)
                    Position += 1
                Next
            End If
            Return Length
        End Function
        ''' <summary>An unsigned big-endian number.</summary>
        Friend Function ToNumber(ByVal BigEndian As Byte()) As BigInteger
            Dim Little(BigEndian.Length) As Byte
            For i As Integer = 0 To BigEndian.Length - 1
                Little(i) = BigEndian(BigEndian.Length - 1 - i)
            Next
            Return New BigInteger(Little)
        End Function
        ''' <summary>Unsigned big-endian bytes, left-padded with zeros to Length.</summary>
        Friend Function ToBytes(ByVal Number As BigInteger, ByVal Length As Integer) As Byte()
            Dim Little As Byte() = Number.ToByteArray()
            Dim Result(Length - 1) As Byte
            For i As Integer = 0 To Math.Min(Little.Length, Length) - 1
                Result(Length - 1 - i) = Little(i)
            Next
            Return Result
        End Function
        ''' <summary>The count of bytes of a positive number, without a sign byte.</summary>
        Friend Function Size(ByVal Number As BigInteger) As Integer
            Dim Little As Byte() = Number.ToByteArray()
            Return If(Little(Little.Length - 1) = 0, Little.Length - 1, Little.Length)
        End Function
    End Module
End Namespace
