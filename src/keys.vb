Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Module keys
    Private MasterPIN As String = "1234"
    Private AppPath = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath)

    Private PrivateASNKeyPath As String = ""
    Private PrivateBlobKeyPath As String = ""
    Private PublicKeyPath As String = ""

    ''' <summary>
    ''' Encrypts ClearData with a raw RSA public key given as modulus and exponent, using PKCS#1
    ''' v1.5 padding because the OAEP flag is False. It returns True only when no error was raised
    ''' and the ciphertext is as long as the modulus. On any failure EncryptedData is set to an
    ''' empty array, so callers can test either the result or the length.
    ''' </summary>
    Public Function PublicKeyEncryption(ByVal ClearData() As Byte, ByRef Modulus() As Byte, ByRef Exponent() As Byte, ByRef EncryptedData() As Byte) As Boolean
        On Error Resume Next
        Dim DummyArray() As Byte = {}
        ' The key size is taken from the modulus, e.g. a 256-byte modulus gives 2048 bits;
        ' ImportParameters then replaces the generated key with the imported public part.
        Dim RSAprovider As RSACryptoServiceProvider = New RSACryptoServiceProvider(Modulus.Length * 8)
        Dim rsap As RSAParameters = New RSAParameters
        PublicKeyEncryption = False

        ' Empty clear data, modulus or exponent skips encryption entirely and returns False with
        ' an empty EncryptedData.
        If ClearData.Length > 0 And Modulus.Length > 0 And Exponent.Length > 0 Then
            rsap.Modulus = Modulus
            rsap.Exponent = Exponent
            RSAprovider.ImportParameters(rsap)

            ' Earlier errors are cleared here so that the Err.Number test below reflects only the
            ' Encrypt call.
            Err.Clear()
            EncryptedData = RSAprovider.Encrypt(ClearData, False)

            ' RSA output always fills the modulus, e.g. 128 bytes for a 1024-bit key, so any other
            ' length is treated as failure.
            If Err.Number = 0 And EncryptedData.Length = Modulus.Length Then
                PublicKeyEncryption = True
            Else
                EncryptedData = DummyArray
                PublicKeyEncryption = False
            End If
        Else
            EncryptedData = DummyArray
            PublicKeyEncryption = False
        End If

        Err.Clear()

    End Function
    ''' <summary>
    ''' Cached result of KeyPath; the first Get fills it, and it is read back on every later Get
    ''' until the setter replaces it.
    ''' </summary>
    Private Key_Path As String = ""

    ''' <summary>
    ''' Resolves the folder that holds the key and certificate files. The order is the cached value,
    ''' then regi.LoadCertDir_Reg (tried twice if the first call fails), then the CertificateStore
    ''' registry value, then the assembly folder. A non-empty result always ends with a backslash,
    ''' and it is cached in Key_Path.
    ''' </summary>
    Public Property KeyPath()
        Get
            Dim Cert_Path As String = ""

            If Key_Path <> "" Then Cert_Path = Key_Path

            If Cert_Path = "" Then
                If Not regi.LoadCertDir_Reg(Cert_Path) Then regi.LoadCertDir_Reg(Cert_Path)
            End If

            ' A trailing backslash is needed because every caller appends bare file names such as
            ' "pk.dat" straight onto this path.
            If Cert_Path <> "" Then If Right(Cert_Path, 1) <> "\" Then Cert_Path = Cert_Path & "\"

            If Cert_Path = "" Then Cert_Path = Trim(regi.RegReadHKLM("Software\\Selravio", "CertificateStore"))
            If Cert_Path = "" Then Cert_Path = AppPath

            If Cert_Path <> "" Then If Right(Cert_Path, 1) <> "\" Then Cert_Path = Cert_Path & "\"

            ' The assembly folder is normally non-empty, so after the first read the registry
            ' lookups are not repeated.
            Key_Path = Cert_Path

            Err.Clear()
            Return Cert_Path
        End Get
        Set(ByVal Value)
            On Error Resume Next

            ' The value is stored as given; a missing trailing backslash is added on the next Get,
            ' not here.
            Key_Path = Value

            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Reads pk.dat from the key folder and returns it either as stored (ReturnPEM False) or
    ''' converted by ASN.KeyBLOB2PEM (ReturnPEM True). A missing or empty file, or a failed
    ''' conversion, yields an empty array. pk.dat is written by Private_Key on its blob path and by
    ''' SaveCertificateAndKeyBlob.
    ''' </summary>
    Public ReadOnly Property Public_Key(Optional ByVal ReturnPEM As Boolean = True) As Byte()
        Get
            On Error Resume Next
            Dim PubKeyBlob() As Byte = {}
            Dim PubKey() As Byte = {}
            Dim DummyArray() As Byte = {}
            Dim RawData() As Byte

            RawData = DummyArray
            PublicKeyPath = (KeyPath + "pk.dat")

            If File.Exists(PublicKeyPath) Then
                PubKeyBlob = ReadFile2ByteArray(PublicKeyPath)
                Err.Clear()

                If PubKeyBlob.Length > 0 Then
                    If Err.Number = 0 Then
                        If Not ReturnPEM Then
                            RawData = PubKeyBlob
                        Else
                            ' Only the public pair of KeyBLOB2PEM is used here; the shared empty
                            ' array is passed for both private arguments.
                            If ASN.KeyBLOB2PEM(PubKeyBlob, PubKey, DummyArray, DummyArray) Then
                                If PubKey.Length > 0 Then
                                    If Err.Number = 0 Then
                                        RawData = PubKey
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            Err.Clear()
            Return RawData
        End Get
    End Property
    ''' <summary>
    ''' Returns the decrypted private key, either in its ASN form (ReturnPEM True) or as the stored
    ''' key blob. Before decrypting, it imports a pending key from prk.input, or from prk.dat copied
    ''' to prk.input, into the two PIN-encrypted files. It deletes prk.input after a successful
    ''' decrypt, and prk.dat once both encrypted files exist. Any failure returns an empty array.
    ''' </summary>
    Public ReadOnly Property Private_Key(ByVal PIN As String, Optional ByVal ReturnPEM As Boolean = True) As Byte()
        Get
            On Error Resume Next
            Dim PrivKeyBlob() As Byte = {}
            Dim DummyArray() As Byte = {}
            Dim PrivKeyASN() As Byte = {}
            Dim PubKeyBlob() As Byte = {}
            ' One byte per PIN digit, eight slots, e.g. "4071" fills slots 0 to 3 with 4, 0, 7, 1.
            ' PIN_pwd is declared here and passed with it to every S_EnCrypt and S_DeCrypt call.
            Dim PIN_array(7) As Byte
            Dim PIN_pwd(23) As Byte
            Dim EncryptedPrivKey() As Byte = {}
            Dim x As Long = 0
            Dim i As Long = 0
            Dim KeyStatus As Boolean = False
            Dim RawData() As Byte
            Dim ASN_Priv As Byte() = {}
            Dim RSAObj As RSACryptoServiceProvider
            Dim rsaParams As RSAParameters

            RawData = DummyArray

            If Len(PIN) > 8 Then PIN = Left(PIN, 8)
            ' CheckPIN empties a PIN containing any non-digit, e.g. "12a4", so the next line then
            ' substitutes MasterPIN.
            CheckPIN(PIN)

            If PIN = "" Then PIN = MasterPIN

            If PIN <> "" Then
                For x = 1 To Len(PIN)
                    ' CheckPIN has already ensured each character is a digit, so each CLng gives 0
                    ' to 9 and fits the Byte slot.
                    PIN_array(x - 1) = CLng(Mid(PIN, x, 1))
                Next

                PrivateASNKeyPath = (KeyPath + "PrivateASNKey.dat")
                PrivateBlobKeyPath = (KeyPath + "PrivateKeyBLOB.dat")

                KeyStatus = False
                ' The loop runs a single pass: KeyStatus becomes True only if both encrypted key
                ' files already exist, otherwise it waits 99 ms.
                For i = 0 To 0
                    If Not KeyStatus Then
                        If File.Exists(PrivateASNKeyPath) And File.Exists(PrivateBlobKeyPath) Then
                            KeyStatus = True
                            Exit For
                        Else
                            Thread.Sleep(99)
                        End If
                    Else
                        Exit For
                    End If
                Next
                Err.Clear()

                'test for cards
                If File.Exists(KeyPath + "prk.input") Then 'if card safe
                    ' The presence of prk.input marks a key waiting to be imported. Removing the
                    ' old encrypted files and pk.dat forces the import below to rewrite them, and
                    ' lets the blob path rebuild pk.dat.
                    If File.Exists(PrivateASNKeyPath) Then File.Delete(PrivateASNKeyPath)
                    If File.Exists(PrivateBlobKeyPath) Then File.Delete(PrivateBlobKeyPath)
                    If File.Exists(KeyPath + "pk.dat") Then File.Delete(KeyPath + "pk.dat")
                    KeyStatus = False
                End If

                If Not KeyStatus Then
                    debug.Debug("One of private key files is missing!")

                    ' prk.dat is promoted to prk.input only when no import file is already
                    ' waiting.
                    If Not File.Exists(KeyPath + "prk.input") Then 'if card safe
                        If File.Exists(KeyPath + "prk.dat") Then
                            File.Copy(KeyPath + "prk.dat", KeyPath + "prk.input")
                        End If
                    End If

                    If File.Exists(KeyPath + "prk.input") Then  'Card
                        PrivKeyBlob = ReadFile2ByteArray(KeyPath + "prk.input")

                        If PrivKeyBlob.Length > 0 Then
                            ' The blob form is encrypted with the current PIN and written only if
                            ' the output exceeds 10 bytes and no error is pending.
                            If ASN.S_EnCrypt(PrivKeyBlob, EncryptedPrivKey, PIN_pwd, PIN_array) Then
                                If EncryptedPrivKey.Length > 10 Then
                                    If Err.Number = 0 Then WriteByteArray2File(EncryptedPrivKey, PrivateBlobKeyPath)
                                End If
                            End If

                            ' The ASN form is derived from the same blob and must pass
                            ' KeyLength_PK before it is encrypted and written. The two files are
                            ' written independently, so one can exist without the other.
                            If ASN.KeyBLOB2PEM(DummyArray, DummyArray, PrivKeyBlob, PrivKeyASN) Then
                                If KeyLength_PK(PrivKeyASN) > 0 Then
                                    If ASN.S_EnCrypt(PrivKeyASN, EncryptedPrivKey, PIN_pwd, PIN_array) Then
                                        If EncryptedPrivKey.Length > 10 Then
                                            If Err.Number = 0 Then WriteByteArray2File(EncryptedPrivKey, PrivateASNKeyPath)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                Err.Clear()

                ' ReturnPEM chooses which encrypted file is decrypted: the ASN file for PEM
                ' output, otherwise the blob file.
                If ReturnPEM Then
                    If File.Exists(PrivateASNKeyPath) Then
                        PrivKeyBlob = ReadFile2ByteArray(PrivateASNKeyPath)

                        If PrivKeyBlob.Length > 10 Then
                            If ASN.S_DeCrypt(PrivKeyBlob, ASN_Priv, PIN_pwd, PIN_array) Then
                                If KeyLength_PK(ASN_Priv) > 0 Then
                                    If Err.Number = 0 Then
                                        ' prk.input is removed only after a successful decrypt, so
                                        ' a failed attempt leaves it to trigger a fresh import on
                                        ' the next call.
                                        If File.Exists(KeyPath + "prk.input") Then File.Delete(KeyPath + "prk.input") 'delete card if not in card
                                        RawData = ASN_Priv
                                    End If
                                End If
                            End If
                        End If
                    Else
                        debug.Debug("Key not found")
                    End If
                ElseIf File.Exists(PrivateBlobKeyPath) Then
                    Err.Clear()
                    PrivKeyBlob = ReadFile2ByteArray(PrivateBlobKeyPath)

                    If PrivKeyBlob.Length > 10 Then
                        If Err.Number = 0 Then
                            If ASN.S_DeCrypt(PrivKeyBlob, ASN_Priv, PIN_pwd, PIN_array) Then
                                ' The decrypted blob is loaded into a new RSA provider as a check.
                                ' It is accepted only when the modulus is over 1000 bits: a
                                ' 1024-bit key passes and a 512-bit key fails.
                                RSAObj = New RSACryptoServiceProvider
                                RSAObj.ImportCspBlob(ASN_Priv)
                                rsaParams = RSAObj.ExportParameters(True)
                                PubKeyBlob = RSAObj.ExportCspBlob(False)

                                If Err.Number = 0 Then
                                    If rsaParams.Modulus.Length * 8 > 1000 Then
                                        If Err.Number = 0 Then

                                            If File.Exists(KeyPath + "prk.input") Then File.Delete(KeyPath + "prk.input") 'delete card if not in card
                                            RawData = ASN_Priv

                                            Err.Clear()

                                            ' This is where pk.dat is recreated after an import
                                            ' deleted it, from the public-only blob exported
                                            ' above.
                                            If Not File.Exists(KeyPath + "pk.dat") Then
                                                If PubKeyBlob.Length > 10 Then
                                                    If Err.Number = 0 Then WriteByteArray2File(PubKeyBlob, KeyPath + "pk.dat")
                                                End If
                                            End If

                                        End If
                                    End If
                                End If

                                rsaParams = Nothing
                                ' Clear releases the provider's key material once the checks are
                                ' done.
                                RSAObj.Clear()
                                RSAObj = Nothing
                            End If
                        End If
                    End If
                Else
                    debug.Debug("Key not found")

                End If
            End If

            ' Runs whatever the outcome above; prk.dat is dropped only when both encrypted files
            ' are present.
            If File.Exists(KeyPath + "prk.dat") Then
                If File.Exists(PrivateASNKeyPath) And File.Exists(PrivateBlobKeyPath) Then
                    File.Delete(KeyPath + "prk.dat")
                End If
            End If

            Err.Clear()
            Return RawData
        End Get
    End Property
    ''' <summary>
    ''' Re-encrypts both stored private key forms under a new PIN. It decrypts them with the old PIN
    ''' through Private_Key, writes ".new" copies, and replaces the originals only after both copies
    ''' are written. It returns True only when both final key files are found within about five
    ''' seconds.
    ''' </summary>
    Public Function ChangePIN(ByVal OLDPin As String, ByVal NewPIN As String) As Boolean
        On Error Resume Next
        Dim PrivKeyASN() As Byte = {}
        Dim PrivKeyBlob() As Byte = {}
        Dim NEW_PIN_array(7) As Byte
        Dim NEW_PIN_pwd(23) As Byte
        Dim EncryptedPrivKey1() As Byte = {}
        Dim EncryptedPrivKey2() As Byte = {}
        Dim x As Long = 0
        ChangePIN = False

        ' Assigning KeyPath goes through its setter, so the folder with its backslash is written
        ' back into the cached value.
        If KeyPath <> "" Then If Right(KeyPath, 1) <> "\" Then KeyPath = KeyPath + "\"

        PrivateASNKeyPath = (KeyPath + "PrivateASNKey.dat")
        PrivateBlobKeyPath = (KeyPath + "PrivateKeyBLOB.dat")

        If Len(OLDPin) > 8 Then OLDPin = Left(OLDPin, 8)
        CheckPIN(OLDPin)

        If Len(NewPIN) > 8 Then NewPIN = Left(NewPIN, 8)
        CheckPIN(NewPIN)

        ' An empty old PIN, including one emptied by CheckPIN, ends the call with False, while an
        ' empty new PIN falls back to MasterPIN.
        If OLDPin <> "" Then
            If OLDPin = "" Then OLDPin = MasterPIN
            If NewPIN = "" Then NewPIN = MasterPIN

            ' Asking for the same PIN again changes nothing and returns False.
            If OLDPin <> NewPIN Then
                ' Both calls may trigger the import logic in Private_Key; both forms must come
                ' back non-empty to continue.
                PrivKeyASN = Private_Key(OLDPin)
                PrivKeyBlob = Private_Key(OLDPin, False)

                If PrivKeyASN.Length > 0 And PrivKeyBlob.Length > 0 Then
                    If Err.Number = 0 Then
                        For x = 1 To Len(NewPIN)
                            NEW_PIN_array(x - 1) = CLng(Mid(NewPIN, x, 1))
                        Next

                        If ASN.S_EnCrypt(PrivKeyASN, EncryptedPrivKey1, NEW_PIN_pwd, NEW_PIN_array) Then
                            If ASN.S_EnCrypt(PrivKeyBlob, EncryptedPrivKey2, NEW_PIN_pwd, NEW_PIN_array) Then
                                If EncryptedPrivKey2.Length > 0 And EncryptedPrivKey1.Length > 0 Then
                                    If Err.Number = 0 Then
                                        'Make the switch once both new files are written
                                        If WriteByteArray2File(EncryptedPrivKey1, PrivateASNKeyPath + ".new") And WriteByteArray2File(EncryptedPrivKey2, PrivateBlobKeyPath + ".new") Then
                                            ' The originals are deleted only after both ".new"
                                            ' files are reported written, then the loop waits up
                                            ' to 50 x 100 ms for the deletions to show.
                                            If File.Exists(PrivateASNKeyPath) Then File.Delete(PrivateASNKeyPath)
                                            If File.Exists(PrivateBlobKeyPath) Then File.Delete(PrivateBlobKeyPath)

                                            For x = 1 To 50
                                                If Not File.Exists(PrivateASNKeyPath) And Not File.Exists(PrivateBlobKeyPath) Then
                                                    Exit For
                                                End If
                                                Thread.Sleep(100)
                                            Next

                                            ' File.Move fails if the target still exists, which is
                                            ' why the deletion wait above comes first.
                                            File.Move(PrivateASNKeyPath + ".new", PrivateASNKeyPath)
                                            File.Move(PrivateBlobKeyPath + ".new", PrivateBlobKeyPath)
                                        End If

                                        ' Polls up to 50 times, 100 ms apart, for both key files;
                                        ' success sets the result.
                                        For x = 1 To 50
                                            If File.Exists(PrivateASNKeyPath) And File.Exists(PrivateBlobKeyPath) Then
                                                ChangePIN = True
                                                Exit For
                                            End If
                                            Thread.Sleep(100)
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    debug.Debug("One Key empty")
                End If
            End If
        End If

        Err.Clear()
    End Function
    ''' <summary>
    ''' Normalises a PIN in place: it cuts it to eight characters, then tries CLng on each
    ''' character. The first one that raises an error empties the whole PIN, e.g. "12 4" becomes "".
    ''' An empty PIN stays empty and callers then use MasterPIN.
    ''' </summary>
    Private Sub CheckPIN(ByRef PIN As String)
        On Error Resume Next
        Dim TestVal As String

        If Len(PIN) > 8 Then PIN = Left(PIN, 8)

        For x As Long = 1 To Len(PIN)
            Err.Clear()
            TestVal = CLng(Mid(PIN, x, 1))

            If Err.Number <> 0 Then
                PIN = ""
                Err.Clear()
                Exit For
            End If
        Next

        Err.Clear()
    End Sub
    Public Property Certificate() As Byte()
        Get
            On Error Resume Next
            Dim Cert() As Byte = {}

            If KeyPath <> "" Then If Right(KeyPath, 1) <> "\" Then KeyPath = KeyPath + "\"

            ' The getter returns the bytes of default.cer from the key folder, or an empty array
            ' when the file is absent.
            If File.Exists(KeyPath + "default.cer") Then
                Cert = ReadFile2ByteArray(KeyPath + "default.cer")
                Err.Clear()

                If Cert.Length > 100 Then
                    If Err.Number = 0 Then
                        Certificate = Cert
                    End If
                End If
            End If

            Return Cert

        End Get
        Set(ByVal value As Byte())
            On Error Resume Next

            If KeyPath <> "" Then If Right(KeyPath, 1) <> "\" Then KeyPath = KeyPath + "\"

            Err.Clear()
            ' The file is replaced only for input over 100 bytes that parses as a certificate with
            ' a serial number; anything else leaves the existing file untouched.
            If value.Length > 100 Then
                If Err.Number = 0 Then
                    If CertificateSerial(value) <> "" Then
                        If File.Exists(KeyPath + "default.cer") Then File.Delete(KeyPath + "default.cer")
                        WriteByteArray2File(value, KeyPath + "default.cer")
                    End If
                End If
            End If

            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Parses the bytes as an X.509 certificate and returns its serial number as hex, upper-cased
    ''' with spaces removed, e.g. "0a 1b" becomes "0A1B". Input of 100 bytes or less, or a failed
    ''' parse, returns an empty string.
    ''' </summary>
    Public ReadOnly Property CertificateSerial(ByVal Certificate() As Byte) As String
        Get
            On Error Resume Next
            Dim Serial As String = ""

            If KeyPath <> "" Then If Right(KeyPath, 1) <> "\" Then KeyPath = KeyPath + "\"

            If Certificate.Length > 100 Then
                If Err.Number = 0 Then
                    Dim certs As X509Certificate = New X509Certificate(Certificate)

                    If certs.GetSerialNumberString() <> "" Then
                        If Err.Number = 0 Then
                            Serial = Replace(UCase(certs.GetSerialNumberString()), " ", "")
                        End If
                    End If

                    certs = Nothing
                End If
            End If

            Err.Clear()
            Return Serial
        End Get
    End Property
    ''' <summary>
    ''' Installs a new certificate and private key blob. It derives the public blob, public PEM and
    ''' ASN private form from the blob, encrypts both private forms with the PIN, and removes every
    ''' old key and certificate file before writing the new set. It then copies the certificate to
    ''' the registry's install folder and passes its hash to ASN.CertInStore. PIN is ByRef, so the
    ''' caller's variable receives the truncated or MasterPIN value.
    ''' </summary>
    Public Function SaveCertificateAndKeyBlob(ByRef NewCertificate() As Byte, ByRef NewPrivateKeyBlob() As Byte, ByRef PIN As String) As Boolean
        On Error Resume Next
        Dim EncryptedKeyBlob1() As Byte = {}
        Dim EncryptedKeyBlob2() As Byte = {}
        Dim RetValue As String = ""
        Dim x As Long = 0
        Dim PrivKeyASN() As Byte = {}
        Dim PubKeyBlob() As Byte = {}
        Dim PubKeyPEM() As Byte = {}
        Dim PW_array(7) As Byte
        Dim PIN_pwd(23) As Byte
        SaveCertificateAndKeyBlob = False

        PrivateASNKeyPath = (KeyPath + "PrivateASNKey.dat")
        PrivateBlobKeyPath = (KeyPath + "PrivateKeyBLOB.dat")

        Err.Clear()

        If NewCertificate.Length > 10 And NewPrivateKeyBlob.Length > 10 Then
            If Len(PIN) > 8 Then PIN = Left(PIN, 8)
            CheckPIN(PIN)
            If PIN = "" Then PIN = MasterPIN

            ' Same digit-per-byte layout as in Private_Key, so files written here decrypt there
            ' with the same PIN.
            For x = 1 To Len(PIN)
                PW_array(x - 1) = CLng(Mid(PIN, x, 1))
            Next

            ' The certificate must parse and yield a serial before anything is derived or deleted.
            If CertificateSerial(NewCertificate) <> "" Then
                If ASN.KeyBLOB2PEM(PubKeyBlob, PubKeyPEM, NewPrivateKeyBlob, PrivKeyASN) Then

                    Err.Clear()

                    ' All derived parts must be present; the ASN private form must also pass
                    ' KeyLength_PK below before encryption.
                    If PubKeyBlob.Length > 10 And PubKeyPEM.Length > 0 And NewPrivateKeyBlob.Length > 10 And PrivKeyASN.Length > 10 Then
                        If Err.Number = 0 Then
                            If KeyLength_PK(PrivKeyASN) > 0 Then
                                If ASN.S_EnCrypt(PrivKeyASN, EncryptedKeyBlob1, PIN_pwd, PW_array) Then
                                    If ASN.S_EnCrypt(NewPrivateKeyBlob, EncryptedKeyBlob2, PIN_pwd, PW_array) Then

                                        Err.Clear()
                                        If EncryptedKeyBlob1.Length > 0 And EncryptedKeyBlob2.Length > 0 And PubKeyBlob.Length > 0 And NewCertificate.Length > 0 Then
                                            If Err.Number = 0 Then
                                                ' All five files are deleted, then deleted again
                                                ' after a 500 ms pause, so nothing from the previous
                                                ' key set is left.
                                                If File.Exists(PrivateASNKeyPath) Then File.Delete(PrivateASNKeyPath)
                                                If File.Exists(PrivateBlobKeyPath) Then File.Delete(PrivateBlobKeyPath)
                                                If File.Exists(KeyPath + "pk.dat") Then File.Delete(KeyPath + "pk.dat")
                                                If File.Exists(KeyPath + "prk.dat") Then File.Delete(KeyPath + "prk.dat")
                                                If File.Exists(KeyPath + "default.cer") Then File.Delete(KeyPath + "default.cer")

                                                Thread.Sleep(500)

                                                If File.Exists(PrivateASNKeyPath) Then File.Delete(PrivateASNKeyPath)
                                                If File.Exists(PrivateBlobKeyPath) Then File.Delete(PrivateBlobKeyPath)
                                                If File.Exists(KeyPath + "pk.dat") Then File.Delete(KeyPath + "pk.dat")
                                                If File.Exists(KeyPath + "prk.dat") Then File.Delete(KeyPath + "prk.dat")
                                                If File.Exists(KeyPath + "default.cer") Then File.Delete(KeyPath + "default.cer")

                                                Thread.Sleep(500)

                                                ' And does not short-circuit, so every write is
                                                ' attempted, and the result is False if any one of
                                                ' the four fails.
                                                Dim Written As Boolean = WriteByteArray2File(EncryptedKeyBlob1, PrivateASNKeyPath)
                                                Written = WriteByteArray2File(EncryptedKeyBlob2, PrivateBlobKeyPath) And Written
                                                Written = WriteByteArray2File(PubKeyBlob, KeyPath + "pk.dat") And Written
                                                Written = WriteByteArray2File(NewCertificate, KeyPath + "default.cer") And Written
                                                ' The install folder is joined to the file name as
                                                ' read, so the copy lands correctly only if the
                                                ' registry value ends with a separator.
                                                RetValue = regi.RegReadHKLM("Software\\Selravio\\CSP", "InstallDir")

                                                If RetValue <> "" Then
                                                    If regi.FileExists(RetValue + "default.cer") Then File.Delete(RetValue + "default.cer")
                                                    WriteByteArray2File(NewCertificate, RetValue + "default.cer")
                                                End If

                                                Thread.Sleep(500)

                                                Err.Clear()
                                                ' GetCertHashString gives the SHA-1 thumbprint as
                                                ' hex. The registration and the extra copy above do
                                                ' not affect the returned result.
                                                Dim Cert_Com As New X509Certificate2(NewCertificate)
                                                ASN.CertInStore(Cert_Com.GetCertHashString())
                                                Cert_Com = Nothing
                                                Err.Clear()
                                                SaveCertificateAndKeyBlob = Written
                                                Err.Clear()
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Err.Clear()
    End Function

End Module
