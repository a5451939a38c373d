Imports System.IO

''' <summary>
''' Drives a smart card through the TCOSdriver COM object. Each command is an ISO 7816 APDU built as
''' a hex string, turned into bytes by ASN.Hex2Array and sent through SendAPDU, which connects on
''' demand. All calls share module-level state: ATR marks a live connection, LastAPP records the
''' selected card application, PINValidated and LastPIN carry PIN verification between calls, and
''' caches hold the serial number, map file, certificate and last key length. Signing and decryption
''' select the application, verify the PIN, read the public key for its length, set the security
''' environment, then issue the cryptographic command. Failures come back as empty arrays or False
''' rather than exceptions.
''' </summary>
Friend Module uSD
    ''' <summary>
    ''' Card applications that can be selected; None (-1) means the master file or nothing is
    ''' selected, and CurrentApplication maps LastAPP onto these values.
    ''' </summary>
    Public Enum Application
        None = -1
        MSCP = 0
        TCKEY = 1
        EXTKey = 2
    End Enum

    ''' <summary>
    ''' PIN from the last successful verification; Decrypt and SignHash reuse it when called with a
    ''' blank PIN, and it is cleared whenever a verify or cryptographic command fails.
    ''' </summary>
    Public LastPIN As String = ""

    ''' <summary>
    ''' Folder of the running assembly, used by Connect2Card to find a TCOSuSD.dll to copy; a
    ''' trailing backslash is appended the first time it is needed.
    ''' </summary>
    Private AppPath = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase).LocalPath)
    ''' <summary>
    ''' COM driver instance; it is Nothing until Connect2Card creates it and again after Disconnect,
    ''' so calls on it before then raise errors that the error handlers swallow.
    ''' </summary>
    Private uSD_Class As TCOSdriverLib.TCOSoperations
    ''' <summary>
    ''' Hex text of the card's answer-to-reset with any trailing 9000/9001 removed; a non-empty
    ''' value is the only thing the Connected property checks.
    ''' </summary>
    Private ATR As String = ""
    Private BackupATR As String = ""
    ''' <summary>
    ''' Makes the Connected property register TCOSdriver.dll only on its first read.
    ''' </summary>
    Private LibRegistered As Boolean = False
    ''' <summary>
    ''' 0 once a driver object exists or a card has answered, -1 after a failed attempt; no code
    ''' shown here reads it.
    ''' </summary>
    Private CardType As Integer = -1

    ''' <summary>
    ''' Two identifiers are tried for the MSCP application, so cards answering to either one are
    ''' accepted.
    ''' </summary>
    Private Const MSCP_AID1 As String = "D2760000030B01"
    Private Const MSCP_AID2 As String = "4D534350"
    Private Const TCKEY_AID As String = "D2760000030C01"
    Private Const EXTKEY_AID As String = "D2760000030D01"

    ''' <summary>
    ''' Name of the selected application ("MSCP", "TCKEY", "EXTKEY") or empty; every select of the
    ''' master file or Reset clears it, so the next command reselects.
    ''' </summary>
    Private LastAPP As String = ""
    ''' <summary>
    ''' Status code of the last failed driver SendAPDU call, zeroed on success; MF and SerialNumber
    ''' use a non-zero value to decide whether to Reset the card.
    ''' </summary>
    Private LastError As Long = 0
    ''' <summary>
    ''' Upper index of the receive buffers, so SendAPDU and Connect2Card allocate 513 bytes each.
    ''' </summary>
    Private Const MaxResponseLength As Integer = 512
    ''' <summary>
    ''' Serial or card ID found by CardID or SerialNumber; an empty string means it must be read
    ''' again, and Reset, Disconnect and a lost connection clear it.
    ''' </summary>
    Private SerialNumberCache As String
    ''' <summary>
    ''' Recursion guard so the reconnect inside SerialNumber, which itself ends up reading the
    ''' serial again, happens only once per outer call.
    ''' </summary>
    Private SerialNumberReconnect As Boolean = False

    ''' <summary>
    ''' Content of file 80FF; TSEC_MAP treats anything shorter than 10 bytes as not yet cached.
    ''' </summary>
    Private MapCache() As Byte = New Byte() {}
    ''' <summary>
    ''' Last certificate that passed Certificate's checks, valid only while CertificateFile and
    ''' CertificateKeyApp match the request.
    ''' </summary>
    Private CertificateCache() As Byte = New Byte() {}
    Private CertificateFile As String = ""
    Private CertificateKeyApp As Application = Application.None

    ''' <summary>
    ''' True after a VERIFY returned 9000; it is reset on PIN errors, on failed cryptographic
    ''' commands and by Reset, which also happens on Disconnect.
    ''' </summary>
    Private PINValidated As Boolean = False
    ''' <summary>
    ''' Bit length of the last modulus read by get_PublicKey, together with the application and key
    ''' file it came from; SignHash reuses it only when all three match.
    ''' </summary>
    Private LastKeylen As Integer = 0
    Private LastKeylenFile As String = ""
    Private LastkeylenApp As Application = Application.None
    ''' <summary>
    ''' Holds "true" while MF is running so that re-entrant calls through SendAPDU and Connect2Card
    ''' do not select the master file again.
    ''' </summary>
    Private MFLock As String
    Private ReadOnly Property CurrentApplication() As Application
        Get
            ' Any LastAPP text other than the three known names, including empty, yields None.
            Dim CA As Application = Application.None
            Select Case LastAPP
                Case "MSCP"
                    CA = Application.MSCP
                Case "TCKEY"
                    CA = Application.TCKEY
                Case "EXTKEY"
                    CA = Application.EXTKey
                Case Else
                    CA = Application.None
            End Select
            Return CA
        End Get
    End Property
    Public ReadOnly Property Connected() As Boolean
        Get
            ' The check is cheap and never talks to the card; the one-time COM registration
            ' happens here, and any error from it is discarded.
            On Error Resume Next
            If LibRegistered = False Then
                LibRegistered = True
                regi.InstallCOM("TCOSdriver.dll")
            End If
            Err.Clear()
            ' A stale ATR still reports True; only Connect2Card probes the driver and clears ATR
            ' when the card is gone.
            If ATR <> "" Then
                Connected = True
                Exit Property
            Else
                Connected = False
                Exit Property
            End If
        End Get
    End Property
    ''' <summary>
    ''' Soft-resets the card through the driver and forgets all state tied to the current card
    ''' session.
    ''' </summary>
    Private Sub Reset()
        On Error Resume Next
        Err.Clear()
        ' Info is read as a liveness test; when uSD_Class is Nothing the call errors, Err.Number
        ' is non-zero, and nothing is reset.
        If uSD_Class.Info > -1 Then
            If Err.Number = 0 Then
                PINValidated = False
                LastAPP = ""
                SerialNumberCache = ""
                uSD_Class.Reset()
            End If
        End If
        Err.Clear()
    End Sub
    Public ReadOnly Property CardATR() As String
        Get
            On Error Resume Next
            If Connected Then
                Err.Clear()
                CardATR = ATR
                Exit Property
            Else
                Err.Clear()
                CardATR = ""
                Exit Property
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns to the master file before closing so the next session starts from a known selection;
    ''' does nothing when no ATR is recorded.
    ''' </summary>
    Public Sub Disconnect()
        On Error Resume Next
        If ATR <> "" Then
            PINValidated = False
            MF()
            SerialNumberCache = ""
            Reset()
            LastAPP = ""
            uSD_Class.Close()
            uSD_Class = Nothing
            ATR = ""
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Selects the MSCP application by trying up to four SELECT-by-AID commands, stopping at the
    ''' first one that answers with exactly 9000.
    ''' </summary>
    Private Function SelectMSCP() As Boolean
        On Error Resume Next
        ' SELECT with P1 04 (by DF name) and P2 0C (no response data); the Lc byte and the AID are
        ' appended below.
        Dim SelectAPP As String = "00A4040C"
        Dim CommandOK As Boolean = False

        Dim Cmd() As Byte = New Byte() {}
        Dim Response() As Byte = New Byte() {}
        Dim Result As String = ""
        Dim AppSelected As Boolean = False
        Dim FB As Boolean = False


        If Not Connected Then Connect2Card()
        If Connected Then

            If CommandOK = False Then
                ' Lc is the AID length in bytes: a 14-digit AID gives 7, written as "07", so the
                ' APDU reads 00A4040C07 followed by the AID.
                Result = Replace(SelectAPP & Right("00" & Hex(Len(MSCP_AID1) / 2), 2) & MSCP_AID1, " ", "", 1)
                Cmd = ASN.Hex2Array(Result)
                If Cmd.Length > 0 Then
                    Response = SendAPDU(Cmd)
                    ' The status word 144,0 is 0x90 0x00, the ISO 7816 success code; any longer
                    ' response is treated as failure.
                    If Response.Length = 2 And Response(0) = 144 And Response(1) = 0 Then
                        FB = True
                        AppSelected = True
                        LastAPP = "MSCP"
                    End If
                End If
            End If
            If AppSelected = False Then
                Result = Replace(SelectAPP & Right("00" & Hex(Len(MSCP_AID2) / 2), 2) & MSCP_AID2, " ", "", 1)
                Cmd = ASN.Hex2Array(Result)
                If Cmd.Length > 0 Then
                    Response = SendAPDU(Cmd)
                    If Response.Length = 2 And Response(0) = 144 And Response(1) = 0 Then
                        FB = True
                        AppSelected = True
                        LastAPP = "MSCP"
                    End If
                End If
            End If

            ' Same two identifiers again, but after selecting the master file, for when the
            ' current selection prevents a direct select.
            If AppSelected = False Then
                MF()
                Result = Replace(SelectAPP & Right("00" & Hex(Len(MSCP_AID1) / 2), 2) & MSCP_AID1, " ", "", 1)
                Cmd = ASN.Hex2Array(Result)
                If Cmd.Length > 0 Then
                    Response = SendAPDU(Cmd)
                    If Response.Length = 2 And Response(0) = 144 And Response(1) = 0 Then
                        FB = True
                        AppSelected = True
                        LastAPP = "MSCP"
                    End If
                End If
            End If
            If AppSelected = False Then
                MF()
                Result = Replace(SelectAPP & Right("00" & Hex(Len(MSCP_AID2) / 2), 2) & MSCP_AID2, " ", "", 1)
                Cmd = ASN.Hex2Array(Result)
                If Cmd.Length > 0 Then
                    Response = SendAPDU(Cmd)
                    If Response.Length = 2 And Response(0) = 144 And Response(1) = 0 Then
                        FB = True
                        AppSelected = True
                        LastAPP = "MSCP"
                    End If
                End If
            End If

        End If
        ' On total failure LastAPP is cleared so CurrentApplication does not report a stale
        ' application.
        If AppSelected = False Then
            LastAPP = ""
        End If
        Err.Clear()
        Return FB

    End Function

    ''' <summary>
    ''' Selects the requested application unless LastAPP already says it is selected. None selects
    ''' the master file and still returns False.
    ''' </summary>
    Public Function SelectCardApplication(ByVal AppID As Application) As Boolean
        On Error Resume Next
        Dim Result As Boolean = False
        If Not CurrentApplication = AppID Then
            Select Case AppID
                Case Application.EXTKey
                    Result = SelectEXTKey()
                Case Application.MSCP
                    Result = SelectMSCP()
                Case Application.TCKEY
                    Result = SelectTCKey()
                Case Else
                    MF()
            End Select
        Else
            Result = True
        End If
        Err.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Tries the TCKEY identifier once from the current selection, then once more after selecting
    ''' the master file.
    ''' </summary>
    Private Function SelectTCKey() As Boolean
        On Error Resume Next
        Dim SelectAPP As String = "00A4040C"

        Dim Cmd() As Byte = New Byte() {}
        Dim Response() As Byte = New Byte() {}
        Dim Result As String = ""
        Dim AppSelected As Boolean = False
        Dim FB As Boolean = False


        If Not Connected Then Connect2Card()
        If Connected Then

            ' Same APDU layout as in SelectMSCP: 00A4040C, a one-byte length, then the AID.
            Result = Replace(SelectAPP & Right("00" & Hex(Len(TCKEY_AID) / 2), 2) & TCKEY_AID, " ", "", 1)
            Cmd = ASN.Hex2Array(Result)
            If Cmd.Length > 0 Then
                Response = SendAPDU(Cmd)
                If Response.Length = 2 And Response(0) = 144 And Response(1) = 0 Then
                    FB = True
                    AppSelected = True
                    LastAPP = "TCKEY"
                End If
            End If
            If AppSelected = False Then
                MF()
                Result = Replace(SelectAPP & Right("00" & Hex(Len(TCKEY_AID) / 2), 2) & TCKEY_AID, " ", "", 1)
                Cmd = ASN.Hex2Array(Result)
                If Cmd.Length > 0 Then
                    Response = SendAPDU(Cmd)
                    If Response.Length = 2 And Response(0) = 144 And Response(1) = 0 Then
                        FB = True
                        AppSelected = True
                        LastAPP = "TCKEY"
                    End If
                End If
            End If
        End If

        If AppSelected = False Then
            LastAPP = ""
        End If
        Err.Clear()
        Return FB

    End Function
    ''' <summary>
    ''' Same two-attempt pattern as SelectTCKey, applied to the EXTKEY identifier.
    ''' </summary>
    Private Function SelectEXTKey() As Boolean
        On Error Resume Next
        Dim SelectAPP As String = "00A4040C"

        Dim Cmd() As Byte = New Byte() {}
        Dim Response() As Byte = New Byte() {}
        Dim Result As String = ""
        Dim AppSelected As Boolean = False
        Dim FB As Boolean = False

        If Not Connected Then Connect2Card()
        If Connected Then

            Result = Replace(SelectAPP & Right("00" & Hex(Len(EXTKEY_AID) / 2), 2) & EXTKEY_AID, " ", "", 1)
            Cmd = ASN.Hex2Array(Result)
            If Cmd.Length > 0 Then
                Response = SendAPDU(Cmd)
                If Response.Length = 2 And Response(0) = 144 And Response(1) = 0 Then
                    FB = True
                    AppSelected = True
                    LastAPP = "EXTKEY"
                End If
            End If
            If AppSelected = False Then
                MF()
                Result = Replace(SelectAPP & Right("00" & Hex(Len(EXTKEY_AID) / 2), 2) & EXTKEY_AID, " ", "", 1)
                Cmd = ASN.Hex2Array(Result)
                If Cmd.Length > 0 Then
                    Response = SendAPDU(Cmd)
                    If Response.Length = 2 And Response(0) = 144 And Response(1) = 0 Then
                        FB = True
                        AppSelected = True
                        LastAPP = "EXTKEY"
                    End If
                End If
            End If
        End If
        If AppSelected = False Then
            LastAPP = ""
        End If
        Err.Clear()
        Return FB

    End Function

    ''' <summary>
    ''' Sends an ISO 7816 VERIFY (00 20 00 00) with the PIN as single-byte characters. A blank PIN
    ''' clears validation state and returns False; a PIN already validated in this session returns
    ''' True without talking to the card.
    ''' </summary>
    Public Function ValidatePIN(ByVal PIN As String) As Boolean
        On Error Resume Next
        Dim Command As String = "00200000"
        Dim Hexpassword As String = ""
        Dim Cmd() As Byte = New Byte() {}
        Dim j As Long = 0
        Dim Response() As Byte = New Byte() {}
        Dim PCount As Long = 0
        Dim FB As Boolean = False
        ' A blank PIN also resets the card and returns to the master file, dropping the session's
        ' access rights.
        If PIN = "" Then
            PINValidated = False
            Reset()
            MF()
        End If
        If PINValidated Then
            Return True
        End If

        ' Queries the retry counter first; the PIN is sent only when PinCounter does not return a
        ' negative value.
        PCount = PinCounter()
        If PCount > -1 And PIN <> "" Then
            For j = 1 To Len(PIN)
                ' Each character becomes two hex digits of its code, so "1234" becomes 31323334.
                Hexpassword = Hexpassword & Right("00" & Hex(Asc(Mid(PIN, j, 1))), 2)
            Next
            If Not Hexpassword = "" Then
                ' Lc is the character count, so the example above produces 0020000004 31323334.
                Command = Command & Right("00" & Hex(Len(PIN)), 2) & Hexpassword
                If Not Connected Then Connect2Card()
                If Connected Then
                    Cmd = ASN.Hex2Array(Command)
                    Response = SendAPDU(Cmd)
                    If Response.Length = 2 Then
                        ' Only exact 9000 marks the PIN as validated; any other status, including
                        ' a wrong-PIN counter status, clears LastPIN.
                        If Response(0) = 144 And Response(1) = 0 Then
                            LastPIN = PIN
                            FB = True
                            PINValidated = True
                        Else
                            debug.debug("PIN Wrong")
                            LastPIN = ""
                            PIN = ""
                        End If
                    Else
                        LastPIN = ""
                        PIN = ""
                    End If
                Else
                    LastPIN = ""
                    PIN = ""
                End If
            Else
                LastPIN = ""
                PIN = ""
            End If
        End If
        Err.Clear()
        Return FB
    End Function
    ''' <summary>
    ''' Sends VERIFY without data, which asks the card for its remaining tries without consuming
    ''' one. It returns the low nibble of a 63Cx status, or 0 for any other response.
    ''' </summary>
    Private Function PinCounter() As Long
        On Error Resume Next
        Dim Command As String = "00200000"
        Dim Cmd() As Byte = New Byte() {}
        Dim Response() As Byte = New Byte() {}
        Dim PCounter As String = ""
        Dim PinCount As Long = 0
        If Not Connected Then Connect2Card()
        If Connected Then
            Cmd = ASN.Hex2Array(Command)
            Response = SendAPDU(Cmd)
            If Response.Count = 2 Then
                ' 99 is 0x63; with a second byte of, for example, 0xC3, PCounter is "C3" and the
                ' count returned is 3.
                If Response(0) = 99 Then
                    PCounter = Right("00" & UCase(Hex(Response(1))), 2)
                    debug.debug("PIN Counter: " & PCounter)
                    If Left(PCounter, 1) = "C" Then
                        Err.Clear()

                        PCounter = Right(Trim(PCounter), 1)
                        PinCount = Val("&H" & PCounter)
                        If Err.Number <> 0 Then PinCount = 0
                    End If
                End If
            End If
        End If
        Err.Clear()
        Return PinCount
    End Function
    ''' <summary>
    ''' Decrypts a cryptogram with a key of the EXTKEY or TCKEY application and returns the unpadded
    ''' plaintext in ClearData. Other applications return False without sending anything.
    ''' </summary>
    Public Function Decrypt(ByVal KeyApp As Application, ByVal KeyID As String, ByVal PIN As String, ByRef EncryptedData() As Byte, ByRef ClearData() As Byte) As Boolean
        On Error Resume Next

        Dim SelectCMD As String = ""
        Dim Cmd() As Byte = New Byte() {}
        Dim Rsp() As Byte = New Byte() {}

        Dim String_EncryptedData As String = ""
        Dim FB As Boolean
        PIN = Trim(PIN)
        ' A blank PIN falls back to the previous one, and the PIN used is stored as LastPIN for
        ' later calls.
        If PIN = "" And Not LastPIN = "" Then
            PIN = LastPIN
        End If
        LastPIN = PIN

        If KeyApp = Application.EXTKey Or KeyApp = Application.TCKEY Then
            If CurrentApplication <> KeyApp Then SelectCardApplication(KeyApp)
            PIN = Replace(PIN, " ", "", 1)
            If Not PIN = "" Then
                If Not PINValidated Then ValidatePIN(PIN)
            End If
            If KeyID = "" Then
                ' Default key references: 81 for EXTKEY and 84 for TCKEY.
                If KeyApp = Application.EXTKey Then KeyID = "81"
                If KeyApp = Application.TCKEY Then KeyID = "84"
            End If
            ' MANAGE SECURITY ENVIRONMENT set for confidentiality (B8) with a one-byte key
            ' reference under tag 84; its response is not checked.
            SelectCMD = Replace("00 22 41 B8 03 84 01" & KeyID, " ", "", 1)
            Cmd = ASN.Hex2Array(SelectCMD)
            Rsp = SendAPDU(Cmd)
            ' PERFORM SECURITY OPERATION, decipher (P1 80, P2 86).
            SelectCMD = "002A8086"

            ASN.ByteArray2HEXString(EncryptedData, String_EncryptedData)
            ' The leading 81 becomes the first data byte, so Lc is the cryptogram length plus one.
            String_EncryptedData = "81" & Replace(String_EncryptedData, " ", "", 1)

            ' Short APDU when the cryptogram is under 256 bytes: 128 bytes give Lc 81 and Le 00.
            ' At 256 bytes the data is 257 bytes, so an extended APDU is built as 00 0101 followed
            ' by the data and Le 0000.
            If Len(String_EncryptedData) \ 2 - 1 < 256 Then
                SelectCMD = SelectCMD & Right("00" & Hex(Len(String_EncryptedData) \ 2), 2) & String_EncryptedData & "00"
            Else
                SelectCMD = SelectCMD & "00" & Right("0000" & Hex(Len(String_EncryptedData) \ 2), 4) & String_EncryptedData & "0000"
            End If

            Cmd = ASN.Hex2Array(SelectCMD)
            Rsp = SendAPDU(Cmd)
            ' The last two bytes must be 90 00; the plaintext is everything before them.
            If Rsp(Rsp.Length - 1) = 0 And Rsp(Rsp.Length - 2) = 144 Then
                If Rsp.Length > 2 And Err.Number = 0 Then
                    ReDim ClearData(0 To Rsp.Length - 3)
                    Buffer.BlockCopy(Rsp, 0, ClearData, 0, Rsp.Length - 2)
                    ' Success additionally requires ASN.strip_pkcs1_padding to accept and strip
                    ' the padding in ClearData.
                    If ASN.strip_pkcs1_padding(ClearData) Then
                        FB = True
                    End If
                Else
                    ' A failed decipher is treated as lost authorisation: the PIN must be verified
                    ' and supplied again.
                    PINValidated = False
                    LastPIN = ""
                End If
            Else
                PINValidated = False
                LastPIN = ""
            End If
        End If
        Err.Clear()
        Return FB
    End Function
    ''' <summary>
    ''' Signs a precomputed hash with a card key and returns the raw signature. It needs a hash of
    ''' at least 16 bytes, a validated PIN and a known key length above 1000 bits; otherwise it
    ''' returns False with Signature left empty.
    ''' </summary>
    Public Function SignHash(ByVal KeyApp As Application, ByVal KeyID As String, ByVal PIN As String, ByRef Hash() As Byte, ByRef Signature() As Byte) As Boolean
        On Error Resume Next
        Dim Cmd() As Byte = New Byte() {}
        Dim rsp() As Byte = New Byte() {}
        Dim SelectCMD As String = ""

        Dim String_hash As String = ""
        Dim SourceHash() As Byte = Hash
        Dim Publickey_Exponent() As Byte = New Byte() {}
        Dim Publickey_Modulus() As Byte = New Byte() {}
        Dim Keylen As Integer = 0

        Dim PKblob() As Byte = New Byte() {}
        Dim PKPem() As Byte = New Byte() {}

        Dim CardKeyID As String = ""

        Dim FB As Boolean = False
        Dim Sig() As Byte = New Byte() {}

        ' Signature starts as an empty array so callers never receive their old buffer on failure.
        Signature = rsp

        PIN = Trim(PIN)
        If PIN = "" And Not LastPIN = "" Then
            PIN = LastPIN
        End If
        LastPIN = PIN

        If SourceHash.Length > 15 Then

            If CurrentApplication <> KeyApp Then SelectCardApplication(KeyApp)
            PIN = Replace(PIN, " ", "", 1)
            If Not PIN = "" Then
                If Not PINValidated Then ValidatePIN(PIN)
            End If
            If KeyID = "" Then
                If KeyApp = Application.EXTKey Then KeyID = "81"
                If KeyApp = Application.TCKEY Then KeyID = "84"
            End If

            ' Maps the key reference to the public-key file that describes it: EXTKEY 81–85 map to
            ' 4E01–4E05, TCKEY 84 maps to 4E03, and anything else leaves CardKeyID empty.
            If KeyApp = Application.EXTKey Then
                If KeyID = "81" Then CardKeyID = "4E01"
                If KeyID = "82" Then CardKeyID = "4E02"
                If KeyID = "83" Then CardKeyID = "4E03"
                If KeyID = "84" Then CardKeyID = "4E04"
                If KeyID = "85" Then CardKeyID = "4E05"
            End If
            If KeyApp = Application.TCKEY Then
                If KeyID = "84" Then CardKeyID = "4E03"
            End If
            If PINValidated Then
                ' Reuses the cached key length only when it came from the same application and key
                ' file; otherwise the public key is read, which refreshes the cache.
                If LastKeylen > 10 And LastkeylenApp = KeyApp And LastKeylenFile = CardKeyID Then
                    Keylen = LastKeylen
                End If
                If Keylen < 1000 Then get_PublicKey(KeyApp, CardKeyID, Publickey_Modulus, Publickey_Exponent, PKblob, PKPem)
                If LastKeylen > 1000 And LastkeylenApp = KeyApp And LastKeylenFile = CardKeyID Then
                    Keylen = LastKeylen
                End If
                ' Without a key length above 1000 bits the signature command is never sent,
                ' because its Le depends on that length.
                If Keylen > 1000 Then
                    ' MANAGE SECURITY ENVIRONMENT for digital signature (B6) with the key
                    ' reference under tag 84.
                    SelectCMD = Replace("00 22 41 B6 03 84 01" & KeyID, " ", "", 1)
                    Cmd = ASN.Hex2Array(SelectCMD)
                    rsp = SendAPDU(Cmd)
                    ' PERFORM SECURITY OPERATION, compute digital signature (P1 9E, P2 9A).
                    SelectCMD = "002A9E9A"
                    ASN.ByteArray2HEXString(SourceHash, String_hash)
                    String_hash = Replace(String_hash, " ", "", 1)

                    ' The hash length picks the algorithm: 16, 20 and 32 bytes get the DER
                    ' DigestInfo header for MD5, SHA-1 and SHA-256, while other lengths, such as
                    ' 36-byte MD5+SHA1, are sent bare.
                    Select Case SourceHash.Length
                        Case 16 'md5
                            String_hash = Replace("30 20 30 0c 06 08 2a 86 48 86 f7 0d 02 05 05 00 04 10" & String_hash, " ", "", 1)
                        Case 20 'sha1
                            String_hash = Replace("30 21 30 09 06 05 2b 0e 03 02 1a 05 00 04 14" & String_hash, " ", "", 1)
                        Case 32 ' SHA256
                            String_hash = Replace("30 31 30 0d 06 09 60 86 48 01 65 03 04 02 01 05 00 04 20" & String_hash, " ", "", 1)
                        Case 36 ' MD5 + SHA1
                            String_hash = Replace(String_hash, " ", "", 1)
                        Case Else
                            String_hash = Replace(String_hash, " ", "", 1)
                    End Select

                    ' Le is the key length in bytes. For 1024 bits Le is 128 ("80") in a short
                    ' APDU; 2048 bits gives 256 ("100", three digits), so an extended APDU with a
                    ' three-byte Lc and a two-byte Le 0100 is built.
                    If Len(Hex(Keylen \ 8)) < 3 Then
                        SelectCMD = SelectCMD & Right("00" & Hex(Len(String_hash) \ 2), 2) & String_hash & Right("00" & Hex(Keylen \ 8), 2)
                    Else
                        SelectCMD = SelectCMD & "00" & Right("0000" & Hex(Len(String_hash) \ 2), 4) & String_hash & Right("00" & Hex(Keylen \ 8), 4)
                    End If
                    Cmd = ASN.Hex2Array(SelectCMD)

                    ' Errors from the earlier steps are cleared so the Err.Number test below
                    ' reflects only this send.
                    Err.Clear()

                    rsp = SendAPDU(Cmd)

                    If rsp(rsp.Length - 1) = 0 And rsp(rsp.Length - 2) = 144 Then
                        If rsp.Length > 2 And Err.Number = 0 Then
                            ReDim Sig(0 To rsp.Length - 3)
                            Buffer.BlockCopy(rsp, 0, Sig, 0, rsp.Length - 2)
                            FB = True
                            Signature = Sig
                        Else
                            PINValidated = False
                            LastPIN = ""
                        End If
                    Else
                        PINValidated = False
                        LastPIN = ""
                    End If
                End If
            End If
        End If


        Err.Clear()
        Return FB
    End Function
    ''' <summary>
    ''' Selects the master file and file 2F00 and reads records 0 through 10, converting each to
    ''' text. The results are not kept, and the function always returns False.
    ''' </summary>
    Public Function Read_EF_DIR() As Boolean
        On Error Resume Next
        Dim rsp() As Byte = New Byte() {}
        Dim i As Long = 0

        Dim result As String = ""
        Dim FB As Boolean = False

        If Not Connected Then Connect2Card()
        If Connected Then

            MF()

            If Select_SimpleFile("2F00") Then
                For i = 0 To 10
                    rsp = ReadRecord(i)
                    ASN.ByteArray2String(rsp, result)
                    ASN.ByteArray2HEXString(rsp, result)
                Next
            End If
        End If
        Err.Clear()
        Return FB
    End Function
    ''' <summary>
    ''' Reads an RSA public key from the EXTKEY or TCKEY application (record 1 modulus, record 2
    ''' exponent) and builds a key blob and PEM through ASN. A successful read also records the key
    ''' length used by SignHash.
    ''' </summary>
    Public Function get_PublicKey(ByVal KeyApp As Application, ByVal FileID As String, ByRef Modulus() As Byte, ByRef Exponent() As Byte, ByRef PKBlob() As Byte, ByRef PKPEM() As Byte) As Boolean
        On Error Resume Next
        Dim PrivateKeyBlob As Byte() = New Byte() {}
        Dim PrivateKeyPEM As Byte() = New Byte() {}
        Dim FB As Boolean = False
        If KeyApp = Application.EXTKey Or KeyApp = Application.TCKEY Then
            If Not Connected Then Connect2Card()
            FileID = UCase(Replace(FileID, " ", "", 1))
            ' An empty file ID defaults to the first key file of each application: 4E01 for
            ' EXTKEY, 4E03 for TCKEY.
            If FileID = "" Then
                If KeyApp = Application.EXTKey Then
                    FileID = "4E01"
                Else
                    FileID = "4E03"
                End If
            End If

            If KeyApp = Application.EXTKey Then
                ' For EXTKEY a two-digit key reference such as "82" is turned into its file ID
                ' "4E02".
                If Len(FileID) = 2 Then
                    If Left(FileID, 1) = "8" Then
                        FileID = "4E0" & Right(FileID, 1)
                    End If
                End If
            End If

            If Connected And SelectCardApplication(KeyApp) Then
                If Select_SimpleFile(FileID) Then
                    Modulus = ReadRecord(1)
                    Exponent = ReadRecord(2)
                    If Modulus.Length > 0 And Exponent.Length > 0 Then
                        If Err.Number = 0 Then
                            If ASN.MakePublicBlob(Modulus, Exponent, PKBlob) Then
                                If ASN.KeyBLOB2PEM(PKBlob, PKPEM, PrivateKeyBlob, PrivateKeyPEM) Then
                                    FB = True
                                    If Modulus.Length > 10 Then
                                        ' A 256-byte modulus gives LastKeylen 2048; moduli of 10
                                        ' bytes or fewer leave the cache untouched.
                                        LastKeylen = Modulus.Length * 8
                                        LastkeylenApp = KeyApp
                                        LastKeylenFile = FileID
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        End If
        Err.Clear()
        Return FB
    End Function

    ''' <summary>
    ''' Reads a record that may exceed one response, using the odd-instruction READ RECORD (B3) with
    ''' an offset data object under tag 54. The pieces are joined into a 10 KB buffer of at most 40
    ''' chunks.
    ''' </summary>
    Public Function ReadLongRecord(ByVal RecordNumber As Long) As Byte()
        On Error Resume Next
        Dim ReadCmd As String = "00B3xx04LCData00"
        Dim RecPos As Long
        Dim RecPosStr As String
        Dim Tagcontent As String = ""
        Dim Cmd() As Byte = New Byte() {}
        Dim ResponseStr As String = ""
        Dim i As Long = 0
        Dim TagLen As Long = 0
        RecPos = 0
        RecPosStr = "00"
        Dim DataOffset As Long = 0
        Dim RecData(0 To 1024 * 10) As Byte
        Dim TIndex As Long = 0
        Dim Rsp() As Byte = New Byte() {}
        Dim ReturnARR() As Byte = New Byte() {}

        If Not Connected Then Connect2Card()
        If Connected Then

            For i = 1 To 40
                ReadCmd = "00B3xx04LCData00"
                RecPosStr = Hex(RecPos)
                ' The position is padded to an even number of hex digits so it forms whole bytes:
                ' position 5 becomes "05" and the object becomes 540105.
                If Len(RecPosStr) Mod 2 Then RecPosStr = "0" & RecPosStr
                Tagcontent = "54" & Right("00" & Hex(Len(RecPosStr) \ 2), 2) & RecPosStr

                ReadCmd = Replace(ReadCmd, "xx", Right("00" & Hex(RecordNumber), 2))
                ReadCmd = Replace(ReadCmd, "LC", Right("00" & Hex(Len(Tagcontent) \ 2), 2))
                ReadCmd = Replace(ReadCmd, "Data", Tagcontent)
                Cmd = ASN.Hex2Array(ReadCmd)
                Rsp = SendAPDU(Cmd)
                If Rsp.Length > 4 Then
                    ' A chunk is accepted only with status 9000 and a leading tag 0x53 (83).
                    If Rsp(Rsp.Length - 1) = 0 And Rsp(Rsp.Length - 2) = 144 And Rsp(0) = 83 Then
                        ASN.ByteArray2HEXString(Rsp, ResponseStr)
                        ' BER length decoding: 0x81 means one length byte follows, 0x82 means two,
                        ' and any other value is the length itself; TIndex is where the data
                        ' starts.
                        If Rsp(1) = 129 Then
                            TagLen = Rsp(2)
                            TIndex = 3
                        ElseIf Rsp(1) = 130 Then
                            TagLen = CInt("&H" & Right("00" & Hex(Rsp(2)), 2) & Right("00" & Hex(Rsp(3)), 2))
                            TIndex = 4
                        Else
                            TagLen = Rsp(1)
                            TIndex = 2
                        End If

                        Buffer.BlockCopy(Rsp, TIndex, RecData, DataOffset, TagLen)
                        DataOffset = DataOffset + TagLen
                        ' Another chunk is requested only when this response held at least 254
                        ' bytes besides the status and tag header, and the tag header plus data
                        ' reached 255 bytes; any shorter chunk ends the read.
                        If Rsp.Length - 4 >= 254 Then
                            If TagLen + TIndex >= 255 Then

                            Else
                                Exit For
                            End If

                        Else
                            Exit For
                        End If

                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If
                ASN.ByteArray2HEXString(Rsp, ResponseStr)

                RecPos = RecPos + 1
            Next
        End If
        ' When nothing was read, a single zero byte is returned instead of an empty array.
        If DataOffset < 1 Then
            DataOffset = 1
        End If
        ReDim ReturnARR(0 To DataOffset - 1)
        Buffer.BlockCopy(RecData, 0, ReturnARR, 0, DataOffset)
        ASN.ByteArray2HEXString(ReturnARR, ResponseStr)
        ReadLongRecord = ReturnARR
        Err.Clear()
    End Function
    ''' <summary>
    ''' Plain READ RECORD by number (P2 04 means P1 is the record number) with Le 00. It returns the
    ''' record without its status bytes, or an empty array on any failure.
    ''' </summary>
    Private Function ReadRecord(ByVal RecordNumber As Long) As Byte()
        On Error Resume Next
        Dim ReadCmd As String = ""

        Dim Cmd() As Byte = New Byte() {}
        Dim Rsp() As Byte = New Byte() {}
        ReadRecord = Rsp
        ReadCmd = "00B2xx0400"

        If Not Connected Then Connect2Card()
        ReadCmd = Replace(ReadCmd, "xx", Right("00" & Hex(RecordNumber), 2))
        Cmd = ASN.Hex2Array(ReadCmd)
        If Cmd.Length > 0 And Connected Then
            Rsp = SendAPDU(Cmd)
            If Rsp.Length > 2 Then
                If Err.Number = 0 Then
                    If Rsp(Rsp.Length - 1) = 0 And Rsp(Rsp.Length - 2) = 144 Then

                        Dim Rsp2() As Byte = New Byte() {}
                        ReDim Rsp2(0 To Rsp.Length - 3)

                        Buffer.BlockCopy(Rsp, 0, Rsp2, 0, Rsp.Length - 2)
                        ReadRecord = Rsp2
                    Else
                        ReadRecord = New Byte() {}
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Ensures a driver object exists and a card has been opened, returning True when an ATR is
    ''' available. The local Connected variable shadows the property and only tracks whether the
    ''' driver answered Info.
    ''' </summary>
    Public Function Connect2Card() As Boolean
        On Error Resume Next
        Dim sATR As String = ""
        Dim ret As Boolean
        Dim Connected As Boolean = False

        Dim CardATR(0 To MaxResponseLength) As Byte
        Dim ATRLen As Integer = 0
        Dim ISOPort As Integer = 0

        ' When uSD_Class is Nothing this call raises an error that is resumed over: ISOPort stays
        ' 0, so the first branch is taken and Err.Number steers it into creating a new object.
        ISOPort = uSD_Class.Info()
        If ISOPort > -1 Then
            If Err.Number = 0 Then
                CardType = 0
                Connected = True
            Else
                LastAPP = ""
                uSD_Class = New TCOSdriverLib.TCOSoperationsClass
                If Err.Number = 0 Then
                    CardType = 0
                    Reset()
                    ISOPort = uSD_Class.Info()
                    If ISOPort > -1 Then
                        If Err.Number = 0 Then
                            Connected = True
                        End If
                    End If
                Else
                    ' Creating the COM object failed: the helper DLL is copied into the Windows
                    ' folder if it is missing there, the driver is registered, and creation is
                    ' tried once more.
                    CardType = -1

                    If regi.FileExists("\windows\TCOSuSD.dll") = False Then
                        If AppPath <> "" Then
                            If Right(AppPath, 1) <> "\" Then
                                AppPath = AppPath & "\"
                            End If
                            If regi.FileExists(AppPath & "TCOSuSD.dll") Then
                                File.Copy(AppPath & "TCOSuSD.dll", "\windows\TCOSuSD.dll")
                            End If
                        End If
                    End If
                    Err.Clear()
                    regi.InstallCOM("TCOSdriver.dll")
                    Err.Clear()
                    LastAPP = ""
                    uSD_Class = New TCOSdriverLib.TCOSoperationsClass
                    If Err.Number = 0 Then
                        CardType = 0
                        Reset()
                        ISOPort = uSD_Class.Info()
                        If ISOPort > -1 Then
                            If Err.Number = 0 Then
                                Connected = True
                            End If
                        End If
                    End If
                End If
            End If
        Else
            LastAPP = ""
            uSD_Class = New TCOSdriverLib.TCOSoperationsClass
            If Err.Number = 0 Then
                CardType = 0
                Reset()
                ISOPort = uSD_Class.Info()
                If ISOPort > -1 Then
                    If Err.Number = 0 Then
                        Connected = True
                    End If
                End If
            Else
                CardType = -1

                If regi.FileExists("\windows\TCOSuSD.dll") = False Then
                    If AppPath <> "" Then
                        If Right(AppPath, 1) <> "\" Then
                            AppPath = AppPath & "\"
                        End If
                        If regi.FileExists(AppPath & "TCOSuSD.dll") Then
                            File.Copy(AppPath & "TCOSuSD.dll", "\windows\TCOSuSD.dll")
                        End If
                    End If
                End If
                Err.Clear()
                regi.InstallCOM("TCOSdriver.dll")
                Err.Clear()
                uSD_Class = New TCOSdriverLib.TCOSoperationsClass
                If Err.Number = 0 Then
                    Reset()
                    CardType = 0
                    ISOPort = uSD_Class.Info()
                    If ISOPort > -1 Then
                        If Err.Number = 0 Then
                            Connected = True
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
        If Connected Then
            ' An existing ATR is trusted only if Info still succeeds. Otherwise the ATR and serial
            ' cache are dropped and the card is opened again below.
            If Not ATR = "" Then
                If uSD_Class.Info() < 0 Then
                    ATR = ""
                End If
                If Err.Number <> 0 Then
                    ATR = ""
                End If
                If ATR = "" Then
                    CardType = -1
                    SerialNumberCache = ""
                End If
                Err.Clear()
            End If
            If ATR = "" Then
                ' Open fills CardATR and ATRLen; a non-zero return triggers one Reset and a second
                ' attempt.
                ISOPort = uSD_Class.Open(CardATR(0), ATRLen)
                If ISOPort <> 0 Then
                    Reset()
                    ISOPort = 0
                    ISOPort = uSD_Class.Open(CardATR(0), ATRLen)
                End If

                If ISOPort = 0 And ATRLen > 0 Then
                    sATR = ""
                    For ISOPort = 0 To ATRLen - 1
                        ' The ATR bytes become an uppercase hex string, two digits per byte.
                        sATR = sATR & Right("00" & Hex(CardATR(ISOPort)), 2)
                    Next ISOPort
                    If Not sATR = "" Then
                        ' Some readers append a status word to the ATR; a trailing 9000 or 9001 is
                        ' removed so the stored ATR is the card's alone.
                        If Right(sATR, 4) = "9000" Or Right(sATR, 4) = "9001" Then
                            sATR = Left(sATR, Len(sATR) - 4)
                        End If
                        CardType = 0
                        ATR = sATR
                        BackupATR = sATR
                        If Not ATR = "" Then
                            MF()
                            ' With ATR now set, Connected is True, so reading the serial here does
                            ' not recurse back into opening the card.
                            SerialNumberCache = CardSerial

                            ret = True
                        End If
                    End If
                Else
                    CardType = -1
                    uSD_Class.Close()
                End If
            Else
                CardType = 0
                ret = True
            End If
        Else
            SerialNumberCache = ""
            ret = False
            CardType = -1
            ATR = ""
        End If
        Err.Clear()
        Return ret
    End Function
    ''' <summary>
    ''' Prefers the card ID from the MSCP application and falls back to the file-based serial number
    ''' when that is empty.
    ''' </summary>
    Public ReadOnly Property CardSerial() As String
        Get
            On Error Resume Next
            Dim ID As String = CardID
            CardSerial = ID
            If ID = "" Then CardSerial = SerialNumber
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Contents of file 80FF in the MSCP application, read once and then served from MapCache; a
    ''' failed read returns Nothing.
    ''' </summary>
    Public ReadOnly Property TSEC_MAP() As Byte()
        Get
            On Error Resume Next
            Dim Result() As Byte = New Byte() {}
            If MapCache.Length < 10 Then
                If Not Connected Then Connect2Card()
                If Connected Then
                    If Not LastAPP = "MSCP" Then SelectMSCP()
                    If LastAPP = "MSCP" Then
                        If Select_SimpleFile("80FF") Then
                            Result = ReadBinary()
                            MapCache = Result
                            Err.Clear()
                            Return Result
                        End If
                    End If
                End If
            Else
                Return MapCache
            End If
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Reads file 80FE of the MSCP application on every call, without caching.
    ''' </summary>
    Private ReadOnly Property TSEC_KEY() As Byte()
        Get
            On Error Resume Next
            Dim Result() As Byte = New Byte() {}
            If Not Connected Then Connect2Card()
            If Connected Then
                If Not LastAPP = "MSCP" Then SelectMSCP()
                If LastAPP = "MSCP" Then
                    If Select_SimpleFile("80FE") Then
                        Result = ReadBinary()
                        Err.Clear()
                        Return Result
                    End If

                End If
            End If
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Returns record ID of file 5345 in the MSCP application, or Nothing when the file cannot be
    ''' selected.
    ''' </summary>
    Private ReadOnly Property EF_SE(ByVal ID As Long) As Byte()
        Get
            On Error Resume Next
            Dim Result() As Byte = New Byte() {}
            If Not Connected Then Connect2Card()
            If Connected Then
                If Not LastAPP = "MSCP" Then SelectMSCP()
                If LastAPP = "MSCP" Then
                    If Select_SimpleFile("5345") Then
                        Result = ReadRecord(ID)
                        Err.Clear()
                        Return Result
                    End If

                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reads file 80FD of the MSCP application on every call.
    ''' </summary>
    Public ReadOnly Property TSEC_FID() As Byte()
        Get
            On Error Resume Next
            Dim Result() As Byte = New Byte() {}
            If Not Connected Then Connect2Card()
            If Connected Then
                If Not LastAPP = "MSCP" Then SelectMSCP()
                If LastAPP = "MSCP" Then
                    If Select_SimpleFile("80FD") Then
                        Result = ReadBinary()
                        Err.Clear()
                        Return Result
                    End If

                End If
            End If
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Reads a certificate file and accepts it only if it contains the modulus of the matching
    ''' public key. Key references 81–84 map to files 4331–4334, and an empty ID means 4331.
    ''' </summary>
    Public ReadOnly Property Certificate(ByVal KeyApp As Application, ByVal FileID As String) As Byte()
        Get
            On Error Resume Next
            Dim Result() As Byte = New Byte() {}
            Dim File_cert() As Byte = New Byte() {}
            Dim Modulus As Byte() = New Byte() {}
            Dim Exponent As Byte() = New Byte() {}
            Dim PKblob() As Byte = New Byte() {}
            Dim PKPem() As Byte = New Byte() {}
            Dim tmp As String = ""
            Dim Key As String = ""
            If FileID = "81" Then FileID = "4331"
            If FileID = "82" Then FileID = "4332"
            If FileID = "83" Then FileID = "4333"
            If FileID = "84" Then FileID = "4334"

            If KeyApp = Application.EXTKey Or KeyApp = Application.TCKEY Then
                If Not Connected Then Connect2Card()
                If Connected And SelectCardApplication(KeyApp) Then
                    FileID = UCase(Replace(FileID, " ", "", 1))
                    If FileID = "" Then FileID = "4331"

                    ' The file is read first; a cache hit below then replaces what was read with
                    ' the cached copy.
                    If Select_SimpleFile(FileID) Then File_cert = ReadBinary()
                    If CertificateCache.Length > 100 And Not CertificateFile = "" And CertificateFile = FileID And CertificateKeyApp = KeyApp Then
                        File_cert = CertificateCache
                    Else
                        ' Each certificate file is paired with a key file: EXTKEY 4331–4334 use
                        ' 4E01–4E04, TCKEY uses 4E03–4E06.
                        Select Case FileID
                            Case "4331"
                                If KeyApp = Application.EXTKey Then get_PublicKey(KeyApp, "4E01", Modulus, Exponent, PKblob, PKPem)
                                If KeyApp = Application.TCKEY Then get_PublicKey(KeyApp, "4E03", Modulus, Exponent, PKblob, PKPem)
                            Case "4332"
                                If KeyApp = Application.EXTKey Then get_PublicKey(KeyApp, "4E02", Modulus, Exponent, PKblob, PKPem)
                                If KeyApp = Application.TCKEY Then get_PublicKey(KeyApp, "4E04", Modulus, Exponent, PKblob, PKPem)
                            Case "4333"
                                If KeyApp = Application.EXTKey Then get_PublicKey(KeyApp, "4E03", Modulus, Exponent, PKblob, PKPem)
                                If KeyApp = Application.TCKEY Then get_PublicKey(KeyApp, "4E05", Modulus, Exponent, PKblob, PKPem)
                            Case "4334"
                                If KeyApp = Application.EXTKey Then get_PublicKey(KeyApp, "4E04", Modulus, Exponent, PKblob, PKPem)
                                If KeyApp = Application.TCKEY Then get_PublicKey(KeyApp, "4E06", Modulus, Exponent, PKblob, PKPem)


                        End Select
                        If Modulus.Length > 10 And File_cert.Length > 10 Then
                            ASN.ByteArray2HEXString(File_cert, tmp)
                            ASN.ByteArray2HEXString(Modulus, Key)

                            If Not tmp = "" And Not Key = "" Then
                                ' The modulus must appear verbatim in the certificate's hex text;
                                ' otherwise the empty Result is returned. The check is skipped
                                ' when either side is 10 bytes or shorter.
                                If InStr(tmp, Key) = 0 Then
                                    File_cert = Result
                                End If
                            End If

                        End If

                        ' Only results longer than 100 bytes are cached, matching the length the
                        ' cache test requires.
                        If File_cert.Length > 100 Then
                            CertificateCache = File_cert
                            CertificateFile = FileID
                            CertificateKeyApp = KeyApp
                        End If
                    End If
                    Return File_cert
                End If
            End If
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Card ID from file 8003 of the MSCP application, cached in SerialNumberCache; every failure
    ''' path falls back to SerialNumber.
    ''' </summary>
    Private ReadOnly Property CardID() As String
        Get
            On Error Resume Next
            Dim Result() As Byte = New Byte() {}
            Dim i As Long = 0
            Dim sResult As String = ""
            Dim sResult2 As String = ""
            If SerialNumberCache = "" Then
                If Not Connected Then Connect2Card()
                If Connected Then
                    If Not LastAPP = "MSCP" Then SelectMSCP()
                    If LastAPP = "MSCP" Then
                        If Select_SimpleFile("8003") Then
                            Result = ReadBinary()


                            If ASN.ByteArray2HEXString(Result, sResult) Then
                                sResult2 = Replace(sResult, " ", "", 1)
                            End If

                            If sResult2 = "" Then
                                CardID = SerialNumber
                                Exit Property
                            End If

                            ' Drops the last byte, keeps at most the final 16 bytes, then strips
                            ' up to 16 leading zero bytes. For example, 000012AB34FF becomes
                            ' 000012AB34 and then 12AB34.
                            sResult2 = Left(sResult2, Len(sResult2) - 2)

                            If sResult2.Length > 32 Then sResult2 = Right(sResult2, 32)

                            If Left(sResult2, 2) = "00" Then
                                For i = 1 To 16
                                    If Left(sResult2, 2) = "00" Then
                                        sResult2 = Right(sResult2, Len(sResult2) - 2)
                                    Else
                                        Exit For
                                    End If
                                Next i
                            End If
                            ' An ID made only of zeros is treated as absent.
                            If Replace(sResult2, "0", "", 1) = "" Then

                                CardID = SerialNumber
                                Exit Property
                            End If
                            CardID = sResult2
                            SerialNumberCache = sResult2
                        Else
                            CardID = SerialNumber
                            Exit Property
                        End If
                    Else
                        CardID = SerialNumber
                        Exit Property
                    End If
                Else
                    CardID = SerialNumber
                    Exit Property
                End If
            Else
                CardID = SerialNumberCache
                Exit Property
            End If
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Serial number from file 2F02 under the master file, taken from a tag 5A object and cached in
    ''' SerialNumberCache.
    ''' </summary>
    Private ReadOnly Property SerialNumber() As String
        Get
            On Error Resume Next
            Dim ReadBinaryResp() As Byte
            Dim sSerial As String
            If SerialNumberCache = "" Then
                MF()
                If Select_SimpleFile("2F02") Then
                    ReadBinaryResp = ReadBinary()
                    If ReadBinaryResp.Length > 2 Then
                        sSerial = Replace(UCase(Byte2HEX(ReadBinaryResp)), " ", "", 1)
                        If sSerial <> "" Then
                            If Left(sSerial, 2) = "5A" Then
                                ' The byte after tag 5A gives the value length: in 5A0A... the
                                ' length is 0x0A, so 20 hex digits starting at the fifth character
                                ' are taken, then cut to 18 digits.
                                sSerial = Mid(sSerial, 5, Val("&H" & Mid(sSerial, 3, 2)) * 2)
                                sSerial = Left(sSerial, 18)
                                If sSerial <> "" Then
                                    SerialNumberCache = sSerial
                                End If
                            End If
                        End If
                    End If
                Else
                    ' If the master file could not be selected, the card is reset after a
                    ' transport error and then reconnected once, and the read is retried.
                    If LastError <> 0 Then
                        Reset()
                    End If
                    ' Connect2Card asks for the serial again; that inner call doesn't reconnect once more.
                    If Not SerialNumberReconnect Then
                        SerialNumberReconnect = True
                        Disconnect()
                        Connect2Card()
                        SerialNumberReconnect = False
                    End If
                    If Select_SimpleFile("2F02") Then
                        ReadBinaryResp = ReadBinary()
                        If ReadBinaryResp.Length > 2 Then
                            sSerial = Replace(UCase(Byte2HEX(ReadBinaryResp)), " ", "", 1)
                            If sSerial <> "" Then
                                If Left(sSerial, 2) = "5A" Then
                                    ' Same tag 5A decoding as above, but the retry path does not
                                    ' truncate to 18 digits.
                                    sSerial = Mid(sSerial, 5, Val("&H" & Mid(sSerial, 3, 2)) * 2)
                                    If sSerial <> "" Then
                                        SerialNumberCache = sSerial
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            Else
                SerialNumber = SerialNumberCache
                Exit Property
            End If
            Err.Clear()
            SerialNumber = SerialNumberCache
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' READ BINARY in chunks with the offset in P1/P2 and Le 00, gathered into a 10 KB buffer for
    ''' up to 40 reads.
    ''' </summary>
    Private Function ReadBinary() As Byte()
        On Error Resume Next
        Dim ReadCmd As String = "00B0xxyy00"
        Dim BalCount As Long
        Dim Response(0 To 1024 * 10) As Byte
        Dim i As Long = 0
        Dim ReadAgain As Boolean = False
        Dim Cmd() As Byte = New Byte() {}
        Dim Rsp() As Byte = New Byte() {}
        Dim ReadStr As String = ""
        Dim TruncatedResp() As Byte = New Byte() {}

        For i = 1 To 40
            ' The running byte count is the next offset: 300 becomes 012C, so P1 is 01 and P2 is
            ' 2C.
            Dim xx As String = Left(Right("0000" & Hex(BalCount), 4), 2)
            Dim yy As String = Right(Right("0000" & Hex(BalCount), 4), 2)
            Dim InsertStr As String = Replace(Replace(ReadCmd, "xx", xx, 1), "yy", yy, 1)
            Cmd = ASN.Hex2Array(InsertStr)
            If Cmd.Length > 0 Then
                Rsp = SendAPDU(Cmd)
                If Rsp.Length > 2 Then
                    If Err.Number = 0 Then
                        If Rsp(Rsp.Length - 1) = 0 And Rsp(Rsp.Length - 2) = 144 Then
                            Buffer.BlockCopy(Rsp, 0, Response, BalCount, ((Rsp.Length - 2)))
                            BalCount = BalCount + Rsp.Length - 2
                            ' A chunk that, together with the total so far, stays under 255 bytes
                            ' ends the read. Once the total reaches 255, reading continues until a
                            ' non-9000 status, an all-00 or all-FF chunk, or the 40-read limit.
                            If BalCount >= 255 Or Rsp.Length - 2 >= 255 Then
                                ASN.ByteArray2HEXString(Rsp, ReadStr)
                                ReadStr = UCase(Replace(ReadStr, " ", "", 1))
                                ReadStr = Left(ReadStr, Len(ReadStr) - 4)

                                If Replace(ReadStr, "0", "", 1) = "" Then
                                    Exit For
                                End If
                                If Replace(ReadStr, "F", "", 1) = "" Then
                                    Exit For
                                End If
                            Else
                                Exit For
                            End If


                        Else
                            ReadAgain = False
                            Exit For
                        End If
                    Else
                        ReadAgain = False
                        Exit For
                    End If
                Else
                    ReadAgain = False
                    Exit For

                End If
            End If
        Next
        ' The result is trimmed to the bytes actually received.
        ReDim TruncatedResp(0 To BalCount - 1)
        Buffer.BlockCopy(Response, 0, TruncatedResp, 0, BalCount)
        ASN.ByteArray2HEXString(TruncatedResp, ReadStr)
        ReadBinary = TruncatedResp
        Err.Clear()
    End Function
    ''' <summary>
    ''' Selects the master file and clears LastAPP so the next application call reselects. If the
    ''' select fails at transport level, the card is reset and the select retried once.
    ''' </summary>
    Private Sub MF()
        On Error Resume Next
        If Not MFLock = "true" Then
            MFLock = "true"
            LastAPP = ""
            Select_SimpleFile("3F00")
            If LastError <> 0 Then
                LastError = 0
                Reset()
                Select_SimpleFile("3F00")
            End If
            MFLock = ""
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' SELECT of a file ID with P2 0C (no response data). 3F00 uses P1 00 (master file); any other
    ''' ID uses P1 02 (elementary file under the current directory). Returns True only on status
    ''' 9000.
    ''' </summary>
    Private Function Select_SimpleFile(ByVal Path As String) As Boolean
        On Error Resume Next
        Dim SelectCMD As String = ""
        Dim cmd() As Byte = New Byte() {}
        Dim Rsp() As Byte = New Byte() {}
        Dim FB As Boolean = False
        Path = Trim(Replace(Path, " ", "", 1))
        SelectCMD = "00A4xx0C"
        If Not Path = "" Then
            If Path = "3F00" Then SelectCMD = Replace(SelectCMD, "xx", "00", 1) Else SelectCMD = Replace(SelectCMD, "xx", "02", 1)
            ' Lc is half the hex length: 2F02 gives 02, so the APDU is 00A4020C022F02.
            SelectCMD = Replace(SelectCMD & Right("00" & Hex(Len(Path) / 2), 2) & Path, " ", "", 1)
            cmd = ASN.Hex2Array(SelectCMD)
            If cmd.Length > 0 Then
                Rsp = SendAPDU(cmd)
                If Rsp.Length > 0 Then
                    If Err.Number = 0 Then

                        If Rsp(Rsp.Length - 1) = 0 And Rsp(Rsp.Length - 2) = 144 Then

                            FB = True
                        End If

                    End If
                End If
            End If

        End If
        Return FB
    End Function
    ''' <summary>
    ''' Sends one APDU through the driver, connecting first if needed. Returns the full response
    ''' including the status word, or an empty array on driver error, empty input or no connection.
    ''' </summary>
    Private Function SendAPDU(ByRef pbCmd() As Byte) As Byte()
        On Error Resume Next
        Dim ReturnARR() As Byte = New Byte() {}
        Dim RetLength As Integer = 0
        Dim Response(0 To MaxResponseLength) As Byte
        Dim SCError As Integer = 0
        SendAPDU = ReturnARR
        Err.Clear()
        If pbCmd.Length > 0 Then
            If Err.Number = 0 Then

                If Not Connected Then Connect2Card()

                If Connected Then
                    ' RetLength goes in as the buffer size and comes back as the number of bytes
                    ' the card returned.
                    RetLength = Response.Length

                    SCError = uSD_Class.SendAPDU(pbCmd(0), pbCmd.Length, Response(0), RetLength)


                    If SCError = 0 And RetLength > 0 Then
                        LastError = 0
                        Err.Clear()
                        ReDim ReturnARR(0 To RetLength - 1)
                        Buffer.BlockCopy(Response, 0, ReturnARR, 0, RetLength)
                        ' If copying fails, a one-byte array is returned so callers still get a
                        ' non-empty response.
                        If Err.Number <> 0 Then ReDim ReturnARR(0 To 0)
                        SendAPDU = ReturnARR
                        Err.Clear()
                    Else
                        ' The driver status is kept for MF and SerialNumber, which reset the card
                        ' when it is non-zero.
                        LastError = SCError
                        SendAPDU = ReturnARR
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Function
End Module
