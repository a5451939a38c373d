Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
''' <summary>
''' Every public member first asks Connect_uSD whether a card is reachable; when one is, keys,
''' certificates and signing go through the uSD card application EXTKey, and otherwise they come
''' from the keys, ASN and Helper modules and the RSAhandlerLib.RSAclass object. Nearly every member
''' uses On Error Resume Next and clears Err before returning, so failures surface only as False, an
''' empty or {0} array, or the type's default value.
''' </summary>
Public Class RSA_Class

    ''' <summary>
    ''' Set only when PrivateKey is read with a card connected. Card decryption and signing fall
    ''' back to it when LastPrkPIN is empty.
    ''' </summary>
    Dim CardPIN As String = ""
    ''' <summary>
    ''' Last private key the software path read successfully. PrivateKey hands it out again when a
    ''' fresh read fails with the same PIN and format, so saving a new key blob or changing the PIN
    ''' empties it.
    ''' </summary>
    Dim LastPrk As Byte() = {}
    ''' <summary>
    ''' PIN that belongs with LastPrk. The card path also sets it, and card decryption and signing
    ''' try it first.
    ''' </summary>
    Dim LastPrkPIN As String = ""
    ''' <summary>
    ''' Format flag (PEM or not) of LastPrk; a cached key is reused only for a request in the same
    ''' format.
    ''' </summary>
    Dim LastPEM As Boolean = False
    ''' <summary>
    ''' True only while Sign runs. It makes the padding steps write the block header 0,1 (PKCS#1
    ''' signature block) instead of 0,2 (encryption block). Because Sign runs under On Error Resume
    ''' Next, its reset to False is reached even after an error.
    ''' </summary>
    Dim ActionIsSignature As Boolean = False
    Public Function GetRandom() As Byte
        ' With errors resumed, a failing Helper call leaves the function at its default value, 0
        ' here and Nothing for the array wrappers below.
        On Error Resume Next
        GetRandom = Helper.Get_Random
        Err.Clear()
    End Function
    Public Function Random_Bytes(ByVal Length As Long) As Byte()
        On Error Resume Next
        Random_Bytes = Helper.RandomBytes(Length)
        Err.Clear()
    End Function
    ''' <summary>
    ''' An empty thumbprint returns False without querying ASN.
    ''' </summary>
    Public Function IsCertInStore(ByVal Finger As String) As Boolean
        On Error Resume Next
        IsCertInStore = False
        If Not Finger = "" Then
            IsCertInStore = ASN.CertInStore(Finger)
        End If
        Err.Clear()
    End Function
    Public Function Save_Certificate_And_KeyBlob(ByRef NewCertificate() As Byte, ByRef NewPrivateKeyBlob() As Byte, ByRef PIN As String) As Boolean
        On Error Resume Next
        ' The three arguments are handed through by reference, so keys.SaveCertificateAndKeyBlob
        ' sees the caller's own variables.
        Save_Certificate_And_KeyBlob = keys.SaveCertificateAndKeyBlob(NewCertificate, NewPrivateKeyBlob, PIN)
        ' A new key blob makes the cached LastPrk stale, so it is emptied and the next PrivateKey
        ' read has to go to the store.
        If Save_Certificate_And_KeyBlob Then LastPrk = New Byte() {}
        Err.Clear()
    End Function
    ''' <summary>
    ''' The getter has side effects on the card path: it reads the EXTKey certificate, disconnects
    ''' the card, removes the software private key files from the store folder and rewrites
    ''' default.cer there. The folder then mirrors the card. Callers that connected earlier are
    ''' disconnected by this getter.
    ''' </summary>
    Public Property Default_Certificate As Byte()
        Get
            On Error Resume Next
            Dim strPath As String = ""
            If Connect_uSD() Then
                Default_Certificate = uSD.Certificate(uSD.Application.EXTKey, "")
                uSD.Disconnect()
                CertificateStorePath(strPath)
                If Not strPath = "" Then
                    ' The store path may lack a trailing backslash; one is added so the file names
                    ' below append to it.
                    If Not Right(strPath, 1) = "\" Then
                        strPath = strPath & "\"
                    End If
                    If IO.File.Exists(strPath & "PrivateKeyBLOB.dat") Then IO.File.Delete(strPath & "PrivateKeyBLOB.dat")
                    If IO.File.Exists(strPath & "PrivateASNKey.dat") Then IO.File.Delete(strPath & "PrivateASNKey.dat")
                    If IO.File.Exists(strPath & "default.cer") Then IO.File.Delete(strPath & "default.cer")
                    ' default.cer is rewritten from the card on every read, so ReadFile2ByteArray
                    ' and LoadCertificate see the card's certificate.
                    Helper.WriteByteArray2File(Default_Certificate, strPath & "default.cer")
                End If
            Else
                Default_Certificate = keys.Certificate
            End If
            Err.Clear()
        End Get
        Set(value As Byte())
            On Error Resume Next
            If Connect_uSD() Then
                keys.Certificate = uSD.Certificate(uSD.Application.EXTKey, "")
                value = keys.Certificate
                uSD.Disconnect()
            Else
                keys.Certificate = value
            End If
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Arrays shorter than 10 bytes, including an empty one, count as "no certificate" and are
    ''' replaced by Default_Certificate. On the card path that also refreshes default.cer. A serial
    ''' is therefore returned even for an empty argument.
    ''' </summary>
    Default Public ReadOnly Property Certificate_Serial(ByVal Certificate As Byte()) As String
        Get
            On Error Resume Next
            If Certificate.Count < 10 Then Certificate = Default_Certificate
            Certificate_Serial = keys.CertificateSerial(Certificate)
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' On the card path the key comes from the card's EXTKey application as modulus, exponent, blob
    ''' and PEM. ReturnPEM picks which form to return. The blob form is also written to pk.dat in
    ''' the store folder, or to the process's current directory when no store path is configured.
    ''' </summary>
    Public ReadOnly Property PublicKey(Optional ReturnPEM As Boolean = True) As Byte()
        Get
            On Error Resume Next
            Dim modulus As Byte() = {}, exponent As Byte() = {}, PublicKeyBlob As Byte() = {}, PublicKeyPEM As Byte() = {}
            Dim strPath As String = ""
            If Connect_uSD() Then
                CertificateStorePath(strPath)
                If strPath <> "" And Right(strPath, 1) <> "\" Then strPath = strPath & "\"
                If uSD.get_PublicKey(uSD.Application.EXTKey, "", modulus, exponent, PublicKeyBlob, PublicKeyPEM) Then
                    If ReturnPEM Then
                        PublicKey = PublicKeyPEM
                    Else
                        PublicKey = PublicKeyBlob
                        If PublicKeyBlob.Length > 0 Then
                            If IO.File.Exists(strPath & "pk.dat") Then IO.File.Delete(strPath & "pk.dat")
                            Helper.WriteByteArray2File(PublicKeyBlob, strPath & "pk.dat")
                        End If
                    End If
                Else
                    ' If the card cannot supply its public key, the software key is returned even
                    ' though a card is connected.
                    PublicKey = keys.Public_Key(ReturnPEM)
                End If
                ' Each card-path read removes the software private key files, so a software
                ' private key file does not remain in the store alongside the card.
                If Not strPath = "" Then
                    If Not Right(strPath, 1) = "\" Then
                        strPath = strPath & "\"
                    End If
                    If IO.File.Exists(strPath & "PrivateKeyBLOB.dat") Then IO.File.Delete(strPath & "PrivateKeyBLOB.dat")
                    If IO.File.Exists(strPath & "PrivateASNKey.dat") Then IO.File.Delete(strPath & "PrivateASNKey.dat")
                End If
                uSD.Disconnect()
            Else
                PublicKey = keys.Public_Key(ReturnPEM)
            End If
            Err.Clear()
        End Get
    End Property
    Public Function ChangePrivateKeyPIN(Optional ByVal OLDPin As String = "", Optional ByVal NewPIN As String = "") As Boolean
        On Error Resume Next
        ' Both PINs are optional and are passed through unchanged to keys.ChangePIN.
        ChangePrivateKeyPIN = keys.ChangePIN(OLDPin, NewPIN)
        ' The cache is emptied because PrivateKey hands out LastPrk whenever the requested PIN
        ' equals LastPrkPIN. Left in place, it would still answer to the old PIN after the change.
        If ChangePrivateKeyPIN Then LastPrk = New Byte() {}
        Err.Clear()
    End Function
    ''' <summary>
    ''' On the card path no key material is read. The PIN is remembered in CardPIN, LastPrkPIN and
    ''' uSD.LastPIN, and the PIN's characters come back as bytes, for example a six-character PIN
    ''' gives six bytes. The decrypt and sign methods turn a short Key array back into a PIN string,
    ''' which closes the loop. ReturnPEM is ignored there, and an empty PIN returns an empty array.
    ''' </summary>
    Public ReadOnly Property PrivateKey(Optional ByVal PIN As String = "", Optional ReturnPEM As Boolean = True) As Byte()

        Get
            On Error Resume Next
            Dim rbPrivateKey() As Byte = {}
            Dim bUsedPin As Boolean = False
            Dim bExTry As Boolean = False
            Dim rbPIN() As Byte = {}
            Dim lLoop As Long = 0
            Dim strPath As String = ""
            Err.Clear()
            If Connect_uSD() Then
                If Not PIN = "" Then

                    CardPIN = PIN
                    LastPrkPIN = PIN
                    uSD.LastPIN = PIN

                    ReDim rbPIN(Len(PIN) - 1)
                    For lLoop = 0 To Len(PIN) - 1
                        ' Asc gives each character's code, so the array holds one byte per PIN
                        ' character, in order.
                        rbPIN(lLoop) = Asc(Mid(PIN, lLoop + 1, 1))
                    Next

                    PrivateKey = rbPIN

                    ' Entering a PIN on the card path also removes the private key files and
                    ' pk.dat from the store folder.
                    CertificateStorePath(strPath)
                    If Not strPath = "" Then
                        If Not Right(strPath, 1) = "\" Then
                            strPath = strPath & "\"
                        End If
                        If IO.File.Exists(strPath & "PrivateKeyBLOB.dat") Then IO.File.Delete(strPath & "PrivateKeyBLOB.dat")
                        If IO.File.Exists(strPath & "PrivateASNKey.dat") Then IO.File.Delete(strPath & "PrivateASNKey.dat")
                        If IO.File.Exists(strPath & "pk.dat") Then IO.File.Delete(strPath & "pk.dat")
                    End If
                Else
                    PrivateKey = rbPrivateKey
                End If
            Else
                ' The software path treats a result longer than 10 bytes, read without an error,
                ' as a valid key. Anything else gets one more attempt after a 333 ms pause.
                PrivateKey = keys.Private_Key(PIN, ReturnPEM)
                If PrivateKey.Length > 10 Then
                    If Err.Number = 0 Then bUsedPin = True Else bUsedPin = False
                Else
                    bUsedPin = False
                End If
                If Not bUsedPin Then
                    Thread.Sleep(333)
                    PrivateKey = keys.Private_Key(PIN, ReturnPEM)
                End If
                Err.Clear()

                bExTry = True

                ' A successful read is cached together with its PIN and format, and bExTry is
                ' cleared so the fallback below is skipped.
                If PrivateKey.Length > 10 Then
                    If Err.Number = 0 Then
                        LastPrk = PrivateKey
                        LastPrkPIN = PIN
                        LastPEM = ReturnPEM
                        bExTry = False
                    End If
                End If
                Err.Clear()
                ' If both reads failed, the cached key is returned only when it was cached with
                ' the same PIN and the same ReturnPEM. For example, a key cached in PEM form is
                ' not returned for a request with ReturnPEM False.
                If bExTry Then
                    If LastPrk.Length > 10 Then
                        If Err.Number = 0 Then
                            If LastPEM = ReturnPEM Then
                                If LastPrkPIN = PIN Then
                                    PrivateKey = LastPrk
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Get
    End Property
    Public Function GenerateKeyPairBLOB(ByVal KeyLength As Integer, ByRef PrivateKeyBlob As Byte(), ByRef PublicKeyBlob As Byte()) As Long
        On Error Resume Next
        ' The pair comes back through the ByRef arrays. The Long result is what test1 compares
        ' with zero, and it is 0 when ASN raises an error.
        GenerateKeyPairBLOB = ASN.GenerateKeyPairBLOB(KeyLength, PrivateKeyBlob, PublicKeyBlob)
        Err.Clear()
    End Function
    Public Function KeyBLOB2PEM(ByRef PublicKeyBlob As Byte(), ByRef PublicKeyPEM As Byte(), ByRef PrivateKeyBlob As Byte(), ByRef PrivateKeyPEM As Byte()) As Boolean
        On Error Resume Next
        ' Converts both blobs to PEM in one call; all four arrays are ByRef and the PEM arrays
        ' receive the output.
        KeyBLOB2PEM = ASN.KeyBLOB2PEM(PublicKeyBlob, PublicKeyPEM, PrivateKeyBlob, PrivateKeyPEM)
        Err.Clear()
    End Function
    Public Function ReadFile2ByteArray(ByVal Path As String) As Byte()
        On Error Resume Next
        Dim rbResult() As Byte = {}
        ' Any path containing "default.cer", in any letter case, is answered from
        ' Default_Certificate rather than the disk. With a card that is the card's certificate,
        ' and the file gets rewritten as a side effect.
        If InStr(LCase(Path), "default.cer") > 0 Then
            ReadFile2ByteArray = Default_Certificate
        ElseIf IO.File.Exists(Path) Then
            ReadFile2ByteArray = Helper.ReadFile2ByteArray(Path)
        Else
            ' A missing file gives an empty array rather than Nothing.
            ReadFile2ByteArray = rbResult
        End If
        Err.Clear()
    End Function
    Public Function SaveStringToFile(ByVal Data As String, ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As Boolean
        On Error Resume Next
        ' ErrInfo is filled by Helper and is handed back through the ByRef parameter.
        SaveStringToFile = Helper.SaveStringToFile(Data, FullPath, ErrInfo)
        ' If regi does not find the file afterwards, the write is tried once more. The returned
        ' flag is the one from the last attempt.
        If Not regi.FileExists(FullPath) Then SaveStringToFile = Helper.SaveStringToFile(Data, FullPath, ErrInfo)
        Err.Clear()
    End Function
    Public Function WriteByteArray2File(ByVal DataBytes As Byte(), ByVal Path As String) As Boolean
        On Error Resume Next
        WriteByteArray2File = Helper.WriteByteArray2File(DataBytes, Path)
        ' Same one-retry pattern as SaveStringToFile, but existence is checked with
        ' IO.File.Exists.
        If Not IO.File.Exists(Path) Then WriteByteArray2File = Helper.WriteByteArray2File(DataBytes, Path)
        Err.Clear()
    End Function
    Public Function HEX2Byte(ByRef InputData As String) As Byte()
        On Error Resume Next
        ' InputData is ByRef only to pass it through; the conversion itself is Helper's, as are
        ' FormatHEXString and Byte2HEX below.
        HEX2Byte = Helper.HEX2Byte(InputData)
        Err.Clear()
    End Function
    Public Function FormatHEXString(ByVal HexData As String) As String
        On Error Resume Next
        FormatHEXString = Helper.FormatHEXString(HexData)
        Err.Clear()
    End Function
    Public Function Byte2HEX(ByRef B_Array As Byte()) As String
        On Error Resume Next
        Byte2HEX = Helper.Byte2HEX(B_Array)
        Err.Clear()
    End Function
    ''' <summary>
    ''' The result is a byte count, the same value that sizes the RSA result buffers. An error or a
    ''' reported length below 250 is replaced by 128, so 200 becomes 128 while 256 is kept.
    ''' </summary>
    Public Function KeyLength(ByRef cert As Byte()) As Long
        On Error Resume Next
        KeyLength = Helper.Keylength_cer(cert)
        If Not Err.Number = 0 Or KeyLength < 250 Then
            KeyLength = 128
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Key may be a certificate or some other key form. Building an X509Certificate only tests
    ''' whether it parses as a certificate. If it does not, a key for which KeyLength_PK reports no
    ''' length is replaced by the card's default certificate when a card connects. Otherwise
    ''' ASN.GetFakeCertifikate wraps the key, so Keylength_cer and LoadRSAPubKey always receive
    ''' certificate bytes.
    ''' </summary>
    Public Function RSAEncryptPUB_1(ByVal Key As Byte(), ByVal Data As Byte(), ByRef ResultData() As Byte) As Boolean
        On Error Resume Next
        Dim bKeys As Boolean = False
        Dim x509 As New X509Certificate(Key)
        If Err.Number() <> 0 Then
            ' AndAlso means the card is contacted only when the key has no usable length.
            If Helper.KeyLength_PK(Key) < 1 AndAlso Me.Connect_uSD Then
                Key = Me.Default_Certificate
                ' Default_Certificate already disconnects; this second disconnect leaves the card
                ' closed whatever happened in the getter.
                Me.Disconnect_uSD()
            Else
                Key = ASN.GetFakeCertifikate(Key)
            End If
        End If
        x509 = Nothing
        Err.Clear()
        ' This public variant always uses the rnd padding type, while the private RSAEncryptPUB
        ' lets the caller choose.
        Dim Datapadding As Helper.PaddingType = Helper.PaddingType.rnd

        Dim lKeylength As Long = Helper.Keylength_cer(Key)
        ' One byte per modulus byte. A length of 0 makes ResultBuffer(-1), which is an empty
        ' array.
        Dim ResultBuffer(lKeylength - 1) As Byte

        Dim dummy() As Byte = {0}
        Dim Res As Integer
        Dim Encrypted As Boolean
        Dim RSA As New RSAhandlerLib.RSAclass


        debug.Debug("RSAEncryptPUB Keylen: " & lKeylength)


        Encrypted = False

        ResultData = dummy
        ' Data that is already exactly one modulus long is encrypted as a raw block. Shorter data
        ' is padded to the modulus length, and outside signing the first two bytes are forced to
        ' 0,2. For example, 8 bytes under a 128-byte key become a 128-byte block starting 0,2
        ' before ASN.Normalize.
        If Not Data.Length = lKeylength Then
            Helper.PadData(Data, lKeylength, Datapadding)
            If Not ActionIsSignature Then
                Data(0) = 0
                Data(1) = 2
            End If
            ASN.Normalize(Data, lKeylength)
        End If


        Res = RSA.Info()
        RSA.InitializeKeys()
        ' A return of 0 means the key loaded. bKeys records this so that UnloadRSAkeys is called
        ' only for a key that was actually loaded.
        Res = RSA.LoadRSAPubKey(Key(0), Key.Length)
        If Res = 0 Then
            bKeys = True
        Else
            bKeys = False
            debug.Debug("Could not load/init key")
        End If
        Res = RSA.RsaEncryptPub(Data(0), Data.Length(), ResultBuffer(0), ResultBuffer.Length())
        ' Success needs the library to report exactly one modulus length of output and a buffer
        ' that is_not_null_array accepts. Otherwise ResultData keeps the {0} set at the start.
        If Res = lKeylength And Helper.is_not_null_array(ResultBuffer) Then
            Encrypted = True
            ResultData = ResultBuffer
        End If

        'Clear Sensitive Data
        Data = dummy
        ' Only this method's parameters are reset; the arrays were received ByVal.
        Key = dummy
        If bKeys Then RSA.UnloadRSAkeys()
        RSA = Nothing
        Err.Clear()

        RSAEncryptPUB_1 = Encrypted
    End Function
    ''' <summary>
    ''' After RSADecryptPRIV_1 succeeds, the card is probed again only to decide how to finish. A
    ''' card result is taken as is. A software result must start 0,2, be longer than 2 bytes, and
    ''' pass ASN.strip_pkcs1_padding. If the inner call fails, the function keeps its default False.
    ''' </summary>
    Public Function RSADecryptPrivate(ByVal Key As Byte(), ByVal Data As Byte(), ByRef ResultData() As Byte) As Boolean
        On Error Resume Next
        If RSADecryptPRIV_1(Key, Data, ResultData) Then
            If Me.Connect_uSD Then
                Me.Disconnect_uSD()
                RSADecryptPrivate = True
            Else
                If ResultData(0) = 0 And ResultData(1) = 2 Then
                    If ResultData.Length > 2 And Err.Number = 0 Then
                        If Not ASN.strip_pkcs1_padding(ResultData) Then
                            RSADecryptPrivate = False
                        Else
                            RSADecryptPrivate = True
                        End If
                    Else
                        RSADecryptPrivate = False
                    End If
                Else
                    RSADecryptPrivate = False
                End If
            End If
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' The key length comes from KeyLength_PK(Key). On the card path Key is usually the PIN bytes
    ''' from PrivateKey, so a length under 1000 is replaced by the modulus length read from the card
    ''' whenever the data needs padding. The PIN is then LastPrkPIN, else CardPIN, else Key as a
    ''' string when it is 4 to 11 bytes long.
    ''' </summary>
    Public Function RSADecryptPRIV_1(ByVal Key As Byte(), ByVal Data As Byte(), ByRef ResultData() As Byte) As Boolean
        On Error Resume Next
        Dim rbModulus() As Byte = {}
        Dim Datapadding As Helper.PaddingType = Helper.PaddingType.rnd
        Dim rbPubPEM() As Byte = {}
        Dim rbExpo() As Byte = {}, rbPubBLOB() As Byte = {}
        Dim lKeylength As Long = Helper.KeyLength_PK(Key)
        Dim dummy() As Byte = {0}
        Dim ResultBuffer(lKeylength - 1) As Byte
        Dim RSA As New RSAhandlerLib.RSAclass
        Dim bKeys As Boolean = False
        Dim strPass As String = ""
        Dim Res As Integer
        Dim Decrypted As Boolean = False

        ResultData = dummy


        If Me.Connect_uSD Then
            ' On the card path, only when signing is the padded block given the 0,1 header;
            ' otherwise PadData's own bytes are kept.
            If Not Data.Length = lKeylength Then
                If lKeylength < 1000 Then
                    If uSD.get_PublicKey(uSD.Application.EXTKey, "", rbModulus, rbExpo, rbPubBLOB, rbPubPEM) Then
                        lKeylength = rbModulus.Length
                    End If
                End If
                Helper.PadData(Data, lKeylength, Datapadding)
                If ActionIsSignature Then
                    Data(0) = 0
                    Data(1) = 1
                End If
                ASN.Normalize(Data, lKeylength)
            End If
            If strPass = "" Then strPass = LastPrkPIN
            If strPass = "" Then strPass = CardPIN
            If strPass = "" Then
                If (Key.Length > 3) And (Key.Length < 12) Then ASN.ByteArray2String(Key, strPass)
            End If
            Decrypted = uSD.Decrypt(uSD.Application.EXTKey, "", strPass, Data, ResultData)
            Disconnect_uSD()
        Else

            debug.Debug("RSADecryptPRIV Keylen: " & lKeylength & " / Databytes: " & Data.Length)
            If lKeylength = 0 Then debug.Debug("KeyBytes: " & Key.Length)

            ' Unlike RSADecryptPRIV, the software path never writes a signature header. Data that
            ' is already one key length is used untouched, for example a 128-byte ciphertext under
            ' a 128-byte key.
            If Not Data.Length = lKeylength Then
                Helper.PadData(Data, lKeylength, Datapadding)
                ASN.Normalize(Data, lKeylength)
            End If
            ' Decryption runs only when padding produced exactly one key length; any other length
            ' gives False without touching the library.
            If lKeylength = Data.Length Then

                Res = RSA.Info()
                RSA.InitializeKeys()
                Res = RSA.LoadRSAPriKey(Key(0), Key.Length)
                If Res = 0 Then
                    bKeys = True
                Else
                    bKeys = False
                    debug.Debug("Could not load/init key")
                End If
                If bKeys Then Res = RSA.RsaDecryptPriv(Data(0), Data.Length(), ResultBuffer(0), ResultBuffer.Length())
                Data = dummy
                Key = dummy
                ' A buffer that is_not_null_array accepts counts as decrypted; PKCS#1 unpadding is
                ' left to RSADecryptPrivate.
                If Helper.is_not_null_array(ResultBuffer) Then
                    ResultData = ResultBuffer
                    Decrypted = True
                End If
                If bKeys Then
                    RSA.UnloadRSAkeys()
                    bKeys = False
                End If
            Else
                Decrypted = False
            End If
            ' bKeys is reset after the first unload, so this second check unloads only if the
            ' block above did not.
            If bKeys Then
                RSA.UnloadRSAkeys()
                bKeys = False
            End If
            RSA = Nothing
        End If

        Err.Clear()
        RSADecryptPRIV_1 = Decrypted

    End Function
    ''' <summary>
    ''' Same flow as RSAEncryptPUB_1, but the padding type comes from the caller. ValidateSiganture
    ''' passes null so that a signature, already one modulus long, is processed without padding.
    ''' Outside Sign, a padded block still gets the 0,2 header.
    ''' </summary>
    Private Function RSAEncryptPUB(ByVal Key As Byte(), ByVal Data As Byte(), ByRef ResultData() As Byte, ByVal Datapadding As Helper.PaddingType) As Boolean
        On Error Resume Next
        Dim bKeys As Boolean = False
        Dim x509 As New X509Certificate(Key)
        If Err.Number() <> 0 Then
            If Helper.KeyLength_PK(Key) < 1 AndAlso Me.Connect_uSD Then
                Key = Me.Default_Certificate
                Me.Disconnect_uSD()
            Else
                Key = ASN.GetFakeCertifikate(Key)
            End If
        End If
        x509 = Nothing
        Err.Clear()
        Dim lKeylength As Long = Helper.Keylength_cer(Key)
        'Standard RSA 
        Dim ResultBuffer(lKeylength - 1) As Byte
        Dim dummy() As Byte = {0}, Res As Integer, Encrypted As Boolean
        Dim RSA As New RSAhandlerLib.RSAclass

        debug.Debug("RSAEncryptPUB Keylen: " & lKeylength)

        Encrypted = False
        ResultData = dummy
        If Not Data.Length = lKeylength Then
            Helper.PadData(Data, lKeylength, Datapadding)
            If Not ActionIsSignature Then
                Data(0) = 0
                Data(1) = 2
            End If
            ASN.Normalize(Data, lKeylength)
        End If
        Res = RSA.Info()
        RSA.InitializeKeys()
        Res = RSA.LoadRSAPubKey(Key(0), Key.Length)
        If Res = 0 Then
            bKeys = True
        Else
            bKeys = False
            debug.Debug("Could not load/init key")
        End If
        Res = RSA.RsaEncryptPub(Data(0), Data.Length(), ResultBuffer(0), ResultBuffer.Length())
        If Res = lKeylength And Helper.is_not_null_array(ResultBuffer) Then
            Encrypted = True
            ResultData = ResultBuffer
        End If

        'Clear Sensitive Data
        Data = dummy
        Key = dummy
        If bKeys Then RSA.UnloadRSAkeys()
        RSA = Nothing
        Err.Clear()

        RSAEncryptPUB = Encrypted
    End Function
    Public Sub Pad_Data(ByRef rawData As Byte(), ByVal Keylength As Integer, ByVal Padding As Integer)
        On Error Resume Next
        ' Padding arrives as an Integer and is handed to Helper.PadData unchanged; rawData is
        ' ByRef, so the padded result replaces the caller's array.
        Helper.PadData(rawData, Keylength, Padding)
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Signing back end used by Sign. It works like RSADecryptPRIV_1, but the padding comes from
    ''' the caller, and the software path also writes the 0,1 header while signing. Here a Key of 4
    ''' to 12 bytes may serve as the PIN, while RSADecryptPRIV_1 and Sign stop at 11.
    ''' </summary>
    Private Function RSADecryptPRIV(ByVal Key As Byte(), ByVal Data As Byte(), ByRef ResultData() As Byte, ByVal Datapadding As Helper.PaddingType) As Boolean
        On Error Resume Next
        Dim dummy() As Byte = {0}

        Dim lKeylength As Long = Helper.KeyLength_PK(Key)
        Dim rbExpo() As Byte = {}, rbPubBLOB() As Byte = {}, rbPubPEM() As Byte = {}
        Dim rbModulus() As Byte = {}
        Dim strPass As String = ""

        Dim ResultBuffer(lKeylength - 1) As Byte
        Dim RSA As New RSAhandlerLib.RSAclass
        Dim bKeys As Boolean = False, Res As Integer
        Dim Decrypted As Boolean = False

        Err.Clear()
        ResultData = dummy

        If Me.Connect_uSD Then
            ' A card modulus is fetched only when the data is not yet one key length and the key
            ' length from Key is under 1000.
            If Not Data.Length = lKeylength Then
                If lKeylength < 1000 Then
                    If uSD.get_PublicKey(uSD.Application.EXTKey, "", rbModulus, rbExpo, rbPubBLOB, rbPubPEM) Then
                        lKeylength = rbModulus.Length
                    End If
                End If
                Helper.PadData(Data, lKeylength, Datapadding)
                If ActionIsSignature Then
                    Data(0) = 0
                    Data(1) = 1
                End If
                ASN.Normalize(Data, lKeylength)
            End If
            ' PIN order: the PIN of the last PrivateKey call, then CardPIN, then the Key bytes
            ' themselves.
            If strPass = "" Then strPass = LastPrkPIN
            If strPass = "" Then strPass = CardPIN
            If strPass = "" Then
                If (Key.Length > 3) And (Key.Length < 13) Then ASN.ByteArray2String(Key, strPass)
            End If
            Decrypted = uSD.Decrypt(uSD.Application.EXTKey, "", strPass, Data, ResultData)
            Disconnect_uSD()
        Else

            debug.Debug("RSADecryptPRIV Keylen: " & lKeylength & " / Databytes: " & Data.Length)
            If lKeylength = 0 Then debug.Debug("KeyBytes: " & Key.Length)

            If Not Data.Length = lKeylength Then
                Helper.PadData(Data, lKeylength, Datapadding)
                If ActionIsSignature Then
                    Data(0) = 0
                    Data(1) = 1
                End If
                ASN.Normalize(Data, lKeylength)
            End If
            ' The private operation runs only on a block of exactly one key length; padding has to
            ' produce that, or the result is False.
            If lKeylength = Data.Length Then

                Res = RSA.Info()
                RSA.InitializeKeys()
                Res = RSA.LoadRSAPriKey(Key(0), Key.Length)
                If Res = 0 Then
                    bKeys = True
                Else
                    bKeys = False
                    debug.Debug("Could not load/init key")
                End If
                If bKeys Then Res = RSA.RsaDecryptPriv(Data(0), Data.Length(), ResultBuffer(0), ResultBuffer.Length())
                Data = dummy
                Key = dummy
                If Helper.is_not_null_array(ResultBuffer) Then
                    ResultData = ResultBuffer
                    Decrypted = True
                End If
                If bKeys Then
                    RSA.UnloadRSAkeys()
                    bKeys = False
                End If
            Else
                Decrypted = False
            End If
            If bKeys Then
                RSA.UnloadRSAkeys()
                bKeys = False
            End If
            RSA = Nothing
        End If

        Err.Clear()
        RSADecryptPRIV = Decrypted

    End Function
    ''' <summary>
    ''' The hash length picks the padding: 16 bytes md5, 20 sha1, 32 sha256, 36 shamd5, and anything
    ''' else rnd. The card signs through uSD.SignHash with the stored PIN. Without a card, the
    ''' padded hash goes through the private-key operation in RSADecryptPRIV. A failure returns an
    ''' empty array.
    ''' </summary>
    Public Function Sign(ByVal Hash As Byte(), ByVal PrivateKey As Byte()) As Byte()
        On Error Resume Next
        Dim ResultData() As Byte = {}
        Dim Hashdata() As Byte = {}
        Dim lHashLen As Long = Hash.Length
        Dim strPass As String = ""
        Dim dSHAResult() As Byte = {}
        Dim Datapadding As Helper.PaddingType
        ActionIsSignature = True

        Select Case lHashLen
            Case 16
                Datapadding = Helper.PaddingType.md5
            Case 20
                Datapadding = Helper.PaddingType.sha1
            Case 32
                Datapadding = Helper.PaddingType.sha256
            Case 36
                Datapadding = Helper.PaddingType.shamd5
            Case Else
                Datapadding = Helper.PaddingType.rnd
        End Select

        If Me.Connect_uSD Then
            If strPass = "" Then strPass = LastPrkPIN
            If strPass = "" Then strPass = CardPIN
            ' With no remembered PIN, a short PrivateKey array is read as PIN characters, matching
            ' what PrivateKey returns on the card path.
            If strPass = "" Then
                If (PrivateKey.Length > 3) And (PrivateKey.Length < 12) Then ASN.ByteArray2String(PrivateKey, strPass)
            End If
            ' For other lengths on the card path, Hash is checked for the tail of a DER
            ' DigestInfo: a 0 byte, tag 4 and a length byte, followed by that many hash bytes. For
            ' a 35-byte SHA-1 DigestInfo, bytes 12 to 14 are 0,4,20, so the last 20 bytes are
            ' kept. Each match replaces Hash, so later checks see the shorter array.
            If Not Hash.Length = 20 And Not Hash.Length = 32 And Not Hash.Length = 16 And Not Hash.Length = 36 Then
                If Hash.Length > 19 Then
                    If (Hash(Hash.Length - 19) = 0) And (Hash(Hash.Length - 18) = 4) And (Hash(Hash.Length - 17) = 16) Then
                        ReDim dSHAResult(15)
                        Buffer.BlockCopy(Hash, (Hash.Length - 16), dSHAResult, 0, 16)
                        Datapadding = Helper.PaddingType.md5
                        Hash = dSHAResult
                    End If
                End If
                If Hash.Length > 23 Then
                    If (Hash(Hash.Length - 23) = 0) And (Hash(Hash.Length - 22) = 4) And (Hash(Hash.Length - 21) = 20) Then
                        ReDim dSHAResult(19)
                        Buffer.BlockCopy(Hash, Hash.Length - 20, dSHAResult, 0, 20)
                        Datapadding = Helper.PaddingType.sha1
                        Hash = dSHAResult
                    End If
                End If
                If Hash.Length > 35 Then
                    If (Hash(Hash.Length - 35) = 0) And (Hash(Hash.Length - 34) = 4) And (Hash(Hash.Length - 33) = 32) Then
                        ReDim dSHAResult(31)
                        Buffer.BlockCopy(Hash, Hash.Length - 32, dSHAResult, 0, 32)
                        Datapadding = Helper.PaddingType.sha256
                        Hash = dSHAResult
                    End If
                End If
                If Hash.Length > 39 Then
                    If (Hash(Hash.Length - 39) = 0) And (Hash(Hash.Length - 38) = 4) And (Hash(Hash.Length - 37) = 36) Then
                        ReDim dSHAResult(35)
                        Buffer.BlockCopy(Hash, Hash.Length - 36, dSHAResult, 0, 36)
                        ' The 36-byte match records the padding type written here, and the hash
                        ' passed to SignHash is the extracted 36 bytes.
                        Datapadding = Helper.PaddingType.sha256
                        Hash = dSHAResult
                    End If
                End If
            End If
            If uSD.SignHash(uSD.Application.EXTKey, "", strPass, Hash, ResultData) Then
                Sign = ResultData
            Else
                Sign = Hashdata
            End If
        Else
            ' The software path does no DigestInfo extraction; Hash of any length goes to
            ' RSADecryptPRIV with the type chosen from its length.
            If RSADecryptPRIV(PrivateKey, Hash, ResultData, Datapadding) Then
                Sign = ResultData
            Else
                Sign = Hashdata
            End If
        End If
        ActionIsSignature = False
        Err.Clear()
    End Function
    ''' <summary>
    ''' The public-key operation on the signature recovers the padded block. Its tail is matched at
    ''' fixed offsets from the end: 4,16 means MD5, 4,20 means SHA-1, 4,32 means SHA-256, and a 0
    ''' byte 37 from the end means a bare 36-byte shamd5 value. For a 128-byte block with SHA-1,
    ''' bytes 106 and 107 are 4,20 and the hash is bytes 108 to 127.
    ''' </summary>
    Public Function ValidateSiganture(ByVal Signature As Byte(), ByVal PublicKey As Byte()) As Byte()
        On Error Resume Next
        Dim rbResult() As Byte = {}, temp() As Byte = {}, lLen As Long = 0
        Dim sigkindbuffer() As Byte = {}
        Dim sigkind As Helper.PaddingType = Helper.PaddingType.null
        If RSAEncryptPUB(PublicKey, Signature, rbResult, Helper.PaddingType.null) Then
            lLen = rbResult.Length
            If (rbResult(rbResult.Length - 18) = 4) And (rbResult(rbResult.Length - 17) = 16) Then
                ReDim sigkindbuffer(15)
                Buffer.BlockCopy(rbResult, (rbResult.Length - 16), sigkindbuffer, 0, 16)
                sigkind = Helper.PaddingType.md5
            ElseIf (rbResult(rbResult.Length - 22) = 4) And (rbResult(rbResult.Length - 21) = 20) Then
                ReDim sigkindbuffer(19)
                Buffer.BlockCopy(rbResult, (rbResult.Length - 20), sigkindbuffer, 0, 20)
                sigkind = Helper.PaddingType.sha1
            ElseIf (rbResult(rbResult.Length - 34) = 4) And (rbResult(rbResult.Length - 33) = 32) Then
                ReDim sigkindbuffer(31)
                Buffer.BlockCopy(rbResult, (rbResult.Length - 32), sigkindbuffer, 0, 32)
                sigkind = Helper.PaddingType.sha256
            ElseIf rbResult(rbResult.Length - 37) = 0 Then
                ReDim sigkindbuffer(35)
                Buffer.BlockCopy(rbResult, (rbResult.Length - 36), sigkindbuffer, 0, 36)
                sigkind = Helper.PaddingType.shamd5
            Else
                ' No known tail: the whole recovered block is returned, and because sigkind stays
                ' null the comparison below is skipped.
                sigkindbuffer = rbResult
            End If
            ' The hash counts only when the whole block is the signature padding that PadData builds for its kind.
            temp = sigkindbuffer
            Helper.PadData(temp, lLen, sigkind)
            If sigkind <> Helper.PaddingType.null And Not temp.SequenceEqual(rbResult) Then sigkindbuffer = New Byte() {}
            ValidateSiganture = sigkindbuffer
        Else
            ' When the public-key operation fails, temp is still the empty array it was declared
            ' as.
            ValidateSiganture = temp
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Runs the certificate and key calls in sequence without checking results and without error
    ''' trapping, so exceptions reach the caller. The PIN is changed from 000000 to 123456 and back,
    ''' so after a run where both changes succeed the key again opens with 000000.
    ''' </summary>
    Public Function test2() As Boolean
        Dim ResultData() As Byte = {}, ResultDataSK() As Byte = {}
        Dim ResultDataB() As Byte = {}, ResultDataSKB() As Byte = {}
        Dim ResultDataPIN() As Byte = {}, ResultDataSKPIN() As Byte = {}

        Dim cert() As Byte = {}
        Dim strSerial As String = ""
        Dim rbPRK() As Byte = {}
        Dim rbPubkey() As Byte = {}, rbPubBlob() As Byte = {}
        cert = Default_Certificate
        strSerial = Certificate_Serial(cert)
        Default_Certificate = cert
        ' Reads the software store directly through keys, bypassing the card check and the LastPrk
        ' cache.
        rbPRK = keys.Private_Key("000000", False)

        Dim rbcert() As Byte = {}

        Dim bLoad As Boolean = False
        bLoad = LoadCertificate("490000000000.cer", rbcert)
        bLoad = SaveCertificate("490000000000b.cer", rbcert)
        Dim strdum As String = ""

        If Save_Certificate_And_KeyBlob(cert, rbPRK, "000000") Then
            strdum = ""
        End If


        ResultData = PrivateKey("000000", False)
        ResultDataSK = PrivateKey("000000", True)

        If ChangePrivateKeyPIN("000000", "123456") Then
            ResultDataPIN = PrivateKey("123456", True)
            ResultDataSKPIN = PrivateKey("123456", False)
        End If

        If ChangePrivateKeyPIN("123456", "000000") Then
            ResultDataB = PrivateKey("000000", True)
            ResultDataSKB = PrivateKey("000000", False)
        End If

        rbPubkey = PublicKey(True)
        rbPubBlob = PublicKey(False)
    End Function
    ''' <summary>
    ''' Generates a key pair, converts it to PEM, then signs random hashes of 16, 20, 32 and 36
    ''' bytes and checks each one. Every rb variable ends as the recovered hash, or empty when
    ''' verification fails. With a card connected, Sign uses the card rather than the generated key.
    ''' </summary>
    Private Function test1() As Boolean
        On Error Resume Next
        Dim Pubkey() As Byte = {}, pubBLOB() As Byte = {}, pubPEM() As Byte = {}
        Dim HashMD5Data() As Byte = {}, HashSHA1Data() As Byte = {}, HashSHA256Data() As Byte = {}, HashMD5SHA1Data() As Byte = {}
        Dim rbMD5() As Byte = {}, rbSHA1() As Byte = {}, rbSHA256() As Byte = {}, rbMD5SHA1() As Byte = {}
        Dim prkBLOB() As Byte = {}, prkPEM() As Byte = {}, Data() As Byte = {}
        Data = {1, 1, 2, 3, 4, 5, 6, 7, 8, 9, 1, 1, 2, 3, 4, 5, 6, 7, 8, 9, 1, 1, 2, 3, 4, 5, 6, 7, 8, 9, 1, 1, 2, 3, 4, 5, 6, 7, 8, 9}
        HashSHA1Data = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 1, 2, 3, 4, 5, 6, 7, 8, 9, 20}
        HashSHA256Data = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31, 34}
        HashMD5Data = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16}
        HashMD5SHA1Data = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31, 32, 33, 34, 35, 36}
        ' The Long result of GenerateKeyPairBLOB counts as success when above zero; the conversion
        ' and the signing run only then.
        If GenerateKeyPairBLOB(1040, prkBLOB, Pubkey) > 0 Then

            If KeyBLOB2PEM(Pubkey, pubPEM, prkBLOB, prkPEM) Then
                pubBLOB = prkPEM
                Pubkey = pubPEM

                rbMD5 = {}
                rbSHA1 = {}
                rbSHA256 = {}
                rbMD5SHA1 = {}

                HashMD5Data = Helper.RandomBytes(16)
                rbMD5 = Sign(HashMD5Data, prkPEM)
                rbMD5 = ValidateSiganture(rbMD5, pubPEM)

                HashSHA1Data = Helper.RandomBytes(20)
                rbSHA1 = Sign(HashSHA1Data, prkPEM)
                rbSHA1 = ValidateSiganture(rbSHA1, pubPEM)

                HashSHA256Data = Helper.RandomBytes(32)
                rbSHA256 = Sign(HashSHA256Data, prkPEM)
                rbSHA256 = ValidateSiganture(rbSHA256, pubPEM)

                HashMD5SHA1Data = Helper.RandomBytes(36)
                rbMD5SHA1 = Sign(HashMD5SHA1Data, prkPEM)
                rbMD5SHA1 = ValidateSiganture(rbMD5SHA1, pubPEM)

            End If

            Err.Clear()
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Round trip through the public methods: check a PIN, load the default certificate (the
    ''' card's, when one connects), encrypt 8 bytes, then decrypt them. pin is passed as Key, in the
    ''' role PrivateKey's card path fills.
    ''' </summary>
    Public Function test() As Boolean

        Dim bValidPin As Boolean = Validate_PIN("123456")
        Dim pin() As Byte = {49, 50, 51, 52, 53, 54}
        Dim bLoadOK As Boolean = False, Pubkey() As Byte = {}
        Dim Data() As Byte = {}, ResultData() As Byte = {}, prvkey() As Byte = {}, bEncryptOK As Boolean = False, bDecryptOK As Boolean = False

        bLoadOK = LoadCertificate("default", Pubkey)

        Data = {1, 2, 3, 4, 5, 6, 7, 8}
        bEncryptOK = RSAEncryptPUB_1(Pubkey, Data, ResultData)
        bDecryptOK = RSADecryptPrivate(pin, ResultData, prvkey)

        Dim Keylen As Long = KeyLength(Pubkey)

    End Function
    ''' <summary>
    ''' Exercises the card through both the class methods and uSD directly, using EXTKey with the
    ''' key reference "81", and disconnects at the end. HashMD5Data holds 20 bytes, so Sign picks
    ''' the sha1 padding for it.
    ''' </summary>
    Public Function test3() As Boolean
        On Error Resume Next
        Dim Pubkey() As Byte = {}, AName(2) As Byte, prkPIN() As Byte = {}
        Dim ascertload As String = "", rbNoCert() As Byte = {}
        Dim PK_MY_PEM() As Byte = {}
        Dim uSDapp As uSD.Application
        Dim ExtCert() As Byte = {}, strCardSerial As String
        Dim PK_EXT_M() As Byte = {}, PK_EXT_EXP() As Byte = {}, PK_EXT_PEM() As Byte = {}, PK_EXT_BLOB() As Byte = {}

        'Hash dummies
        Dim HashMD5Data() As Byte = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 1, 2, 3, 4, 5, 6, 7, 8, 9, 20}
        Dim HashSHA1Data() As Byte = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31, 34}
        Dim HashSHA256Data() As Byte = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16}
        Dim HashMD5SHA1Data() As Byte = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31, 32, 33, 34, 35, 36}


        Dim Data() As Byte = {1, 1, 2, 3, 4, 5, 6, 7, 8, 9, 1, 1, 2, 3, 4, 5, 6, 7, 8, 9, 1, 1, 2, 3, 4, 5, 6, 7, 8, 9, 1, 1, 2, 3, 4, 5, 6, 7, 8, 9}
        Dim ResultData() As Byte = {}
        Dim bEncryptOK As Boolean = False, bDecryptOK As Boolean = False

        Dim rbPublicPEM() As Byte = {}, rbPrivatePEM() As Byte = {}, rbPubToVerify() As Byte = {}, rbSiganture() As Byte = {}
        rbPrivatePEM = Me.PrivateKey("123456")
        rbPublicPEM = Me.PublicKey
        bEncryptOK = RSAEncryptPUB(rbPublicPEM, Data, ResultData, Helper.PaddingType.rnd)
        ' ResultData is passed both ByVal as the input and ByRef as the output. The input
        ' reference is taken at call time, so resetting ResultData inside does not change the
        ' ciphertext being decrypted.
        bDecryptOK = RSADecryptPRIV(rbPrivatePEM, ResultData, ResultData, Helper.PaddingType.rnd)

        'Vollständig Test
        rbSiganture = Me.Sign(HashMD5Data, rbPrivatePEM)
        rbPubToVerify = Me.ValidateSiganture(rbSiganture, rbPublicPEM)

        Pubkey = Me.Default_Certificate
        Me.Default_Certificate = Pubkey
        ascertload = Me.Certificate_Serial(rbNoCert)
        strCardSerial = uSD.CardSerial
        uSDapp = uSD.Application.EXTKey
        ExtCert = uSD.Certificate(uSDapp, "81")
        PK_MY_PEM = Me.PublicKey
        PK_EXT_PEM = Me.PublicKey(False)
        uSD.get_PublicKey(uSDapp, "81", PK_EXT_M, PK_EXT_EXP, PK_EXT_BLOB, PK_EXT_PEM)

        AName(0) = 9
        AName(1) = 1
        AName(2) = 2
        ' Encrypts three bytes for the card certificate and has the card decrypt them with the
        ' fixed PIN.
        If RSAEncryptPUB_1(ExtCert, AName, ResultData) Then
            uSD.Decrypt(uSD.Application.EXTKey, "81", "123456", ResultData, prkPIN)
        End If
        ' Each card signature is run back through the public-key operation with shamd5 padding;
        ' only the last flag is kept in bEncryptOK.
        If uSD.SignHash(uSD.Application.EXTKey, "81", "123456", HashMD5Data, rbSiganture) Then
            bEncryptOK = Me.RSAEncryptPUB(ExtCert, rbSiganture, ResultData, Helper.PaddingType.shamd5)
        End If
        If uSD.SignHash(uSD.Application.EXTKey, "81", "123456", HashSHA1Data, rbSiganture) Then
            bEncryptOK = Me.RSAEncryptPUB(ExtCert, rbSiganture, ResultData, Helper.PaddingType.shamd5)
        End If
        If uSD.SignHash(uSD.Application.EXTKey, "81", "123456", HashSHA256Data, rbSiganture) Then
            bEncryptOK = Me.RSAEncryptPUB(ExtCert, rbSiganture, ResultData, Helper.PaddingType.shamd5)
        End If
        If uSD.SignHash(uSD.Application.EXTKey, "81", "123456", HashMD5SHA1Data, rbSiganture) Then
            bEncryptOK = Me.RSAEncryptPUB(ExtCert, rbSiganture, ResultData, Helper.PaddingType.shamd5)
        End If

        uSD.Disconnect()
        Err.Clear()
    End Function
    ''' <summary>
    ''' An empty name means default.cer. With a card, any name containing "default" reads the card's
    ''' certificate and succeeds when it is longer than 10 bytes; other names, and every name
    ''' without a card, go to regi.Load_Certificate.
    ''' </summary>
    Public Function LoadCertificate(ByVal CertName As String, ByRef cert As Byte()) As Boolean
        On Error Resume Next
        If CertName = "" Then CertName = "default.cer"
        LoadCertificate = False
        If Me.Connect_uSD Then
            If InStr(LCase(CertName), "default") > 0 Then
                cert = uSD.Certificate(uSD.Application.EXTKey, "")
                If cert.Length > 10 Then LoadCertificate = True
            Else
                LoadCertificate = regi.Load_Certificate(CertName, cert)
            End If
            Me.Disconnect_uSD()
        Else
            LoadCertificate = regi.Load_Certificate(CertName, cert)
        End If
        Err.Clear()
    End Function
    Public Function FindCertificate(ByVal CertName As String) As Boolean
        On Error Resume Next
        If CertName = "" Then CertName = "default.cer"
        ' Names without a dot get ".cer" appended, so "default" and "" both become default.cer.
        If InStr(CertName, ".") = 0 Then CertName = CertName & ".cer"
        FindCertificate = regi.Find_Certificate(CertName)
        ' A default certificate missing from the store still counts as found when a card connects,
        ' because the card supplies it.
        If (Not FindCertificate) And (LCase(CertName) = "default.cer") Then
            If Me.Connect_uSD Then
                Me.Disconnect_uSD()
                FindCertificate = True
            End If
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' With a card, only PINs of 4 to 14 characters are sent to the card for checking, and shorter
    ''' or longer ones are False. Without a card the PIN must unlock a non-PEM private key of at
    ''' least 50 bytes, which may be the LastPrk cached under that PIN.
    ''' </summary>
    Public Function Validate_PIN(ByVal PIN As String) As Boolean
        On Error Resume Next
        Dim rbPrkBlob() As Byte = {}
        Validate_PIN = False
        If Me.Connect_uSD Then
            If Len(PIN) > 3 And Len(PIN) < 15 Then Validate_PIN = uSD.ValidatePIN(PIN)
        Else
            Validate_PIN = LoadPrivateKeyBlob(rbPrkBlob, PIN)
            If rbPrkBlob.Length < 50 Then Validate_PIN = False
        End If
        Err.Clear()
    End Function
    Public Function LoadPrivateKeyBlob(ByRef PrkBlob As Byte(), ByVal PIN As String) As Boolean
        On Error Resume Next
        Dim tempPrk() As Byte
        Dim rbEmpty() As Byte = {}
        ' PrivateKey is read in non-PEM form. On the card path it returns the PIN's bytes, so any
        ' PIN of 4 or more characters produces a result longer than 3 bytes.
        tempPrk = PrivateKey(PIN, False)
        Err.Clear()
        LoadPrivateKeyBlob = False
        ' PrkBlob is emptied first, so a failure never leaves an earlier key in the caller's
        ' array.
        PrkBlob = rbEmpty
        If tempPrk.Length > 3 Then
            If Err.Number = 0 Then
                LoadPrivateKeyBlob = True
                PrkBlob = tempPrk
            End If
        End If
        Err.Clear()
    End Function
    Public Function SaveCertificate(ByRef CertName As String, ByRef cert As Byte()) As Boolean
        On Error Resume Next
        ' CertName is ByRef. The caller's name is restored after the empty-name default, so ""
        ' stays "" for the caller.
        Dim dummyname As String = CertName
        If CertName = "" Then CertName = "default.cer"
        SaveCertificate = regi.Save_Certificate(CertName, cert)
        CertName = dummyname
        Err.Clear()
    End Function
    Public Function CertificateStorePath(ByRef StorePath As String) As Boolean
        On Error Resume Next
        ' StorePath is filled by regi.LoadCertDir_Reg. Default_Certificate, PublicKey and
        ' PrivateKey skip their file deletes and writes when it comes back empty.
        CertificateStorePath = regi.LoadCertDir_Reg(StorePath)
        Err.Clear()
    End Function
    Public Sub Install_COM(ByVal COMFileName As String)
        On Error Resume Next
        regi.InstallCOM(COMFileName)
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Each new instance registers both COM libraries. Errors are resumed, so construction does not
    ''' throw when registration fails.
    ''' </summary>
    Public Sub New()
        On Error Resume Next
        Install_COM("RSAhandler.dll")
        Install_COM("TCOSDriver.dll")
        Err.Clear()
    End Sub
End Class
#Region "uSD"
Partial Public Class RSA_Class
    ''' <summary>
    ''' Errors from uSD.Disconnect are swallowed, so card paths call it unconditionally after their
    ''' work.
    ''' </summary>
    Function Disconnect_uSD() As Object
        On Error Resume Next
        uSD.Disconnect()
        Err.Clear()
    End Function
    ''' <summary>
    ''' Connects only when uSD is not already connected. The outcome is judged from uSD.Connected
    ''' plus a nonempty CardATR, not from Connect2Card's return, so an existing connection also
    ''' counts. Every card-or-software decision in the class goes through here, and most card paths
    ''' disconnect afterwards, so each call usually connects anew.
    ''' </summary>
    Function Connect_uSD() As Boolean
        On Error Resume Next
        Dim bStatus As Boolean = False
        Connect_uSD = False
        If Not uSD.Connected Then bStatus = uSD.Connect2Card
        If uSD.Connected And Not uSD.CardATR = "" Then Connect_uSD = True
        Err.Clear()
    End Function
End Class
#End Region
