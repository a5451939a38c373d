Imports System.IO
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host's part for the tests: a temporary registry and store folder, set once before the library's
''' first call, as the device's installer sets them.
''' </summary>
Friend Module Store
    Friend ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "rawrsa-tests-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly Folder As String = Prepare()

    Private Function Prepare() As String
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Dim StoreFolder As String = Path.Combine(Root, "store")
        Directory.CreateDirectory(StoreFolder)
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Selravio")
            Key.SetValue("CertificateStore", StoreFolder & "\")
        End Using
        Return StoreFolder
    End Function

    ''' <summary>An empty store, no card, and a new RSA_Class.</summary>
    Friend Function Fresh() As RawRSA.RSA_Class
        Environment.SetEnvironmentVariable("TCOS_CARD", Nothing)
        For Each Name As String In Directory.GetFiles(Folder)
            File.Delete(Name)
        Next
        Return New RawRSA.RSA_Class
    End Function

    ''' <summary>A new key pair as CSP blobs and in DER.</summary>
    Friend Sub NewKeyPair(ByVal RSA As RawRSA.RSA_Class, ByRef PrivateBlob As Byte(), ByRef PublicBlob As Byte(), ByRef PublicPEM As Byte(), ByRef PrivatePEM As Byte())
        RSA.GenerateKeyPairBLOB(1024, PrivateBlob, PublicBlob)
        RSA.KeyBLOB2PEM(PublicBlob, PublicPEM, PrivateBlob, PrivatePEM)
    End Sub

    Friend Function StoreFile(ByVal Name As String) As String
        Return Path.Combine(Folder, Name)
    End Function

    Friend ReadOnly Property Vectors As New RawRSA.TestVectors
End Module
