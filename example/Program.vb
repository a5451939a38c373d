' The library's example: the host's part of a program that uses RawRSA.RSA_Class.
' Arguments: a store folder (new or empty), a PIN (digits), a text.
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Drives the library once from the command line. It records the store folder in the registry,
''' makes a 1024-bit key pair, takes the private key under the PIN and the public key, encrypts and
''' decrypts the text, then signs the text's SHA-1 hash and recovers that hash. Each result is
''' printed. Fewer than three arguments give a usage line and exit code 2; otherwise the exit code
''' is 0.
''' </summary>
Module Program
    Function Main(ByVal Args As String()) As Integer
        If Args.Length < 3 Then
            Console.WriteLine("usage: Example <store folder> <PIN> <text>")
            Return 2
        End If
        ' Trailing slashes of either kind are trimmed and one backslash is added, so "keys/" and
        ' "keys" both become the full path ending in "keys\".
        Dim Store As String = IO.Path.GetFullPath(Args(0)).TrimEnd("/"c, "\"c) & "\"
        Dim PIN As String = Args(1)
        ' What the device's installer writes: the store folder, ending in \.
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Selravio")
            Key.SetValue("CertificateStore", Store)
        End Using

        Dim RSA As New RawRSA.RSA_Class
        Dim PrivateBlob As Byte() = {}, PublicBlob As Byte() = {}
        Console.WriteLine("key pair: " & RSA.GenerateKeyPairBLOB(1024, PrivateBlob, PublicBlob) & " bits")
        Dim PrivateKey As Byte() = RSA.PrivateKey(PIN)
        Dim PublicKey As Byte() = RSA.PublicKey()
        Console.WriteLine("private key: " & PrivateKey.Length & " bytes, public key: " & PublicKey.Length & " bytes")

        Dim Encrypted As Byte() = {}, Decrypted As Byte() = {}
        Dim Text As Byte() = Encoding.UTF8.GetBytes(Args(2))
        Console.WriteLine("encrypted: " & RSA.RSAEncryptPUB_1(PublicKey, Text, Encrypted) & ", " & Encrypted.Length & " bytes")
        Console.WriteLine("decrypted: " & RSA.RSADecryptPrivate(PrivateKey, Encrypted, Decrypted) & ", " & Encoding.UTF8.GetString(Decrypted))

        ' The same hex on the "SHA-1 hash" and "recovered hash" lines shows that the signature
        ' carries this hash.
        Dim Hash As Byte() = SHA1.Create().ComputeHash(Text)
        Dim Signature As Byte() = RSA.Sign(Hash, PrivateKey)
        Console.WriteLine("SHA-1 hash:       " & RSA.Byte2HEX(Hash))
        Console.WriteLine("signature:        " & Signature.Length & " bytes")
        Console.WriteLine("recovered hash:   " & RSA.Byte2HEX(RSA.ValidateSiganture(Signature, PublicKey)))
        Return 0
    End Function
End Module
