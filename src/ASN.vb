Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.IO
Imports Microsoft.Win32
''' <summary>
''' Converts RSA keys between CryptoAPI key blobs and DER structures built as hex text, and
''' generates key pairs that it saves as pk.dat and prk.dat under lpath. It also wraps a public key
''' into a certificate-shaped DER structure, and encrypts or decrypts byte arrays with TripleDES
''' using a length-prefixed frame. KeyBLOB2PEM and GetFakeCertifikate build DER by joining hex
''' strings and calling AddHEXHeader innermost-first, then turn the text into bytes with
''' Helper.HEX2Byte. Nearly every routine runs under On Error Resume Next, so failures show up as
''' False, zero or unchanged ByRef outputs rather than exceptions, and the nested Err.Number tests
''' decide whether a step counted. Module-level state is shared by all callers: the key-path cache,
''' the last public/private DER pair and the CertInStore re-entry flag.
''' </summary>
Module ASN
    ''' <summary>
    ''' Hex text of the last public-key SEQUENCE built by KeyBLOB2PEM; together with LastPrivatePEM
    ''' it lets a repeat call for the same key reuse the private DER instead of rebuilding it.
    ''' </summary>
    Private LastPublicHex As String = ""
    ''' <summary>
    ''' Private-key DER produced for LastPublicHex; it stays empty until KeyBLOB2PEM has built one.
    ''' </summary>
    Private LastPrivatePEM As Byte() = New Byte() {}
    ''' <summary>
    ''' Default 24-byte TripleDES key that S_EnCrypt and S_DeCrypt substitute when the caller's
    ''' Secret is Nothing, empty or all zero; both routines must substitute the same value for
    ''' decryption to succeed.
    ''' </summary>
    Private selravio As Byte() = New Byte() {&H1, &H2, &H3, &H4, _
                                           &H5, &H6, &H7, &H8, _
                                           &H9, &HA, &HB, &HC, _
                                           &HD, &HE, &HF, &H10, _
                                           &H11, &H12, &H13, &H14, _
                                           &H15, &H16, &H17, &H18}

    ''' <summary>
    ''' Default 8-byte IV used in place of a PIN that is Nothing, empty or all zero.
    ''' </summary>
    Private selravioIV As Byte() = New Byte() {&H1, &H2, &H3, &H4, _
                                             &H5, &H6, &H7, &H8}

#Region "   Subfunction"
    ''' <summary>
    ''' Strips spaces and upper-cases the text before decoding, and writes that back to the caller
    ''' through ByRef; "0a 1b" becomes "0A1B" and then {&amp;H0A, &amp;H1B}.
    ''' </summary>
    Public Function Hex2Array(ByRef HexValue As String) As Byte()
        On Error Resume Next
        HexValue = UCase(Replace(HexValue, " ", ""))
        Hex2Array = Hex_2_Array(HexValue)
        Err.Clear()
    End Function
    ''' <summary>
    ''' Removes a PKCS#1 padding header in place. The array must start with 0 followed by block type
    ''' 1 or 2, and everything up to and including the first zero byte from index 2 on is dropped.
    ''' Example: {0,2,&amp;HAA,&amp;HBB,0,&amp;H11,&amp;H22} has its zero at index 4 and leaves
    ''' {&amp;H11,&amp;H22}. With no zero separator or a different header it returns False and
    ''' leaves the array untouched; a zero in the last byte yields an empty array and True.
    ''' </summary>
    Public Function strip_pkcs1_padding(ByRef Inputvalue As Byte()) As Boolean
        On Error Resume Next
        Dim pkcs() As Byte = {}
        Dim i As Long
        Dim ret As Boolean = False
        Err.Clear()
        If Inputvalue(0) = 0 And (Inputvalue(1) = 2 Or Inputvalue(1) = 1) Then
            ' Under On Error Resume Next a failing condition (array Nothing or shorter than two
            ' bytes) still falls into this block, so this check keeps such input from being
            ' processed.
            If Err.Number = 0 Then
                For i = 2 To Inputvalue.Length - 1
                    If Inputvalue(i) = 0 Then
                        ' Gives Length - i - 1 bytes: exactly the bytes after the separator at
                        ' index i.
                        ReDim pkcs(Inputvalue.Length - i - 2)
                        Buffer.BlockCopy(Inputvalue, i + 1, pkcs, 0, Inputvalue.Length - i - 1)
                        Inputvalue = pkcs
                        ret = True
                        Exit For
                    Else
                        If ret Then Exit For
                    End If
                Next
            End If
        End If
        Err.Clear()

        Return ret
    End Function
    ''' <summary>
    ''' Maps each byte to the character with that code via Chr, one character per byte; an empty
    ''' array returns False and leaves OutputString as it was.
    ''' </summary>
    Public Function ByteArray2String(ByRef InputArray As Byte(), ByRef OutputString As String) As Boolean
        On Error Resume Next
        Dim ret As Boolean = False
        ' Convert Bytearray to String
        Dim i As Long
        If InputArray.Length > 0 Then
            OutputString = ""
            ret = True
            For i = 0 To InputArray.Length - 1
                OutputString = OutputString & Chr(InputArray(i))
            Next i
        End If
        Err.Clear()
        Return ret
    End Function
    ''' <summary>
    ''' Produces two upper-case hex digits per byte separated by spaces, so {1, 171} gives "01 AB";
    ''' the trailing space is trimmed. An empty array returns False without clearing OutputString.
    ''' </summary>
    Public Function ByteArray2HEXString(ByRef InputArray As Byte(), ByRef OutputString As String) As Boolean
        On Error Resume Next
        Dim ret As Boolean = False
        ' Convert Bytearray to String
        Dim i As Long
        If InputArray.Length > 0 Then
            OutputString = ""
            ret = True
            For i = 0 To InputArray.Length - 1
                ' Prefixing "00" and keeping the right two characters zero-pads single-digit
                ' values, so 1 becomes "01".
                OutputString = OutputString & Right("00" & Hex(InputArray(i)), 2) & " "
            Next i
        End If
        OutputString = Trim(OutputString)
        Err.Clear()
        Return ret
    End Function
    ''' <summary>
    ''' Decodes two hex characters per byte with Val. An odd final character is ignored because the
    ''' count is Len \ 2, an empty string gives an empty array, and a pair Val cannot read yields 0.
    ''' </summary>
    Private Function Hex_2_Array(ByRef HexValue As String) As Byte()
        On Error Resume Next
        Dim ret(Len(HexValue) \ 2 - 1) As Byte
        Dim i As Long

        For i = 0 To Len(HexValue) \ 2 - 1
            ret(i) = Val("&H" + Mid(HexValue, i * 2 + 1, 2))
        Next i

        Hex_2_Array = ret
        Err.Clear()
    End Function

#End Region

#Region "   Globals"
    ''' <summary>
    ''' Path set through lpath; while it is empty the getter falls back to keys.KeyPath and then to
    ''' l_Path.
    ''' </summary>
    Private l_PathCache As String = "" 'Path to Key-Files
    ''' <summary>
    ''' Folder of the executing assembly, taken from its CodeBase URI converted to a local path.
    ''' </summary>
    Private l_Path As String = System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase).LocalPath)

    ''' <summary>
    ''' Folder for pk.dat and prk.dat. An explicitly set value wins, then keys.KeyPath, then the
    ''' assembly folder. The result always gets a trailing backslash so callers can append file
    ''' names directly.
    ''' </summary>
    Public Property lpath() As String
        Get
            On Error Resume Next
            If l_PathCache = "" Then
                lpath = keys.KeyPath
                If lpath = "" Then
                    lpath = l_Path
                End If
            Else
                lpath = l_PathCache
            End If
            If Right(lpath, 1) <> "\" Then lpath = lpath & "\"
            Err.Clear()
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            l_PathCache = Value
            Err.Clear()
        End Set
    End Property
#End Region

#Region "   Certstore"
    ''' <summary>
    ''' Re-entry flag for CertInStore: while it holds "true", further calls return True at once
    ''' without searching.
    ''' </summary>
    Private CertInStoreLock As String = ""
    ''' <summary>
    ''' Looks up the thumbprint, with spaces removed, in the current user's personal store. It
    ''' returns True only when the first match's hash string equals the thumbprint, compared
    ''' case-insensitively. The lock flag is set for the whole search and cleared at the end.
    ''' </summary>
    Public Function CertInStore(ByVal Finger As String) As Boolean
        On Error Resume Next
        Dim MobileCSP As String
        If CertInStoreLock = "true" Then Return True
        CertInStoreLock = "true"

        Dim objCert2Coll As X509Certificate2Collection
        Finger = Replace(Finger, " ", "")
        CertInStore = False
        Dim objStore As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        objStore.Open(OpenFlags.ReadOnly)
        objCert2Coll = objStore.Certificates.Find(X509FindType.FindByThumbprint, Finger, False)
        Err.Clear()
        ' Item(0) raises when nothing was found; the error is swallowed and the Err.Number test
        ' below keeps CertInStore False in that case.
        If UCase(Replace(objCert2Coll.Item(0).GetCertHashString, " ", "")) = UCase(Replace(Finger, " ", "")) Then
            If Err.Number = 0 Then
                CertInStore = True
            End If
        End If
        objCert2Coll = Nothing
        objStore.Close()
        objStore = Nothing
        ' The AppID value under the class-root key is read only when the certificate was not found
        ' and both files exist.
        If Not CertInStore Then
            If IO.File.Exists("\Windows\MobileCSP.dll") And IO.File.Exists("\Windows\MobileCSP.sig") Then
                Dim reg As Microsoft.Win32.RegistryKey
                Err.Clear()
                reg = Registry.ClassesRoot
                reg = reg.OpenSubKey("AppID\\MobileCSP.DLL", False)
                Dim regkey As Object = reg.GetValue("AppID")
                MobileCSP = Trim(regkey)
                reg.Close()
            End If
        End If

        CertInStoreLock = ""
        Err.Clear()
    End Function
#End Region

#Region "   System"
    ''' <summary>
    ''' Launches a process without waiting for it and without the shell, and logs the outcome
    ''' through debug.Debug. Exceptions are caught and logged, so they never reach the caller.
    ''' </summary>
    Public Sub StartProcess(ByVal WorkingDir As String, ByVal ProcessExeFullPath As String, ByVal Parameter As String)
        Dim CertErr As String
        Try
            Dim CertProcess As New System.Diagnostics.Process
            If WorkingDir <> "" Then
                ' A trailing backslash is removed from the working directory; an empty one is
                ' replaced by the assembly folder on the next line.
                If Right(WorkingDir, 1) = "\" Then WorkingDir = Left(WorkingDir, Len(WorkingDir) - 1)
            End If
            If WorkingDir = "" Then WorkingDir = System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase).LocalPath)
            If ProcessExeFullPath <> "" Then
                Err.Clear()
                ' A name without any backslash skips the existence check, so a bare executable
                ' name is passed to Process.Start as it is.
                If File.Exists(ProcessExeFullPath) Or InStr(ProcessExeFullPath, "\") = 0 Then
                    If Err.Number = 0 Then
                        Threading.Thread.Sleep(100)
                        CertProcess.EnableRaisingEvents = False
                        CertProcess.StartInfo.FileName = ProcessExeFullPath
                        If WorkingDir <> "" Then If WorkingDir.Length > 0 Then CertProcess.StartInfo.WorkingDirectory = WorkingDir
                        If Parameter <> "" Then If Parameter.Length > 0 Then CertProcess.StartInfo.Arguments = Parameter
                        CertProcess.StartInfo.UseShellExecute = False
                        CertProcess.Start()
                        ' Dispose releases only the Process object; the started program keeps
                        ' running.
                        CertProcess.Dispose()
                        debug.Debug("Started: " & ProcessExeFullPath & " " & Parameter)
                    Else
                        debug.Debug("Could not start process " & ProcessExeFullPath & ": " & Err.Number & " " & Err.Description)
                    End If
                Else
                    debug.Debug("Could not start/file note found: " & ProcessExeFullPath)
                End If
            Else
                debug.Debug("Startprocess is empty")
            End If
        Catch ex As Exception
            CertErr = ex.Message
            debug.Debug("Error StartProcess " & ProcessExeFullPath & ": " & CertErr)
        End Try
    End Sub
    ''' <summary>
    ''' Fits a big-endian byte array to exactly Length bytes. Shorter input is left-padded with
    ''' zeros and longer input keeps its rightmost bytes, so {1,2} fitted to 4 gives {0,0,1,2} and
    ''' {1,2,3,4,5} fitted to 4 gives {2,3,4,5}.
    ''' </summary>
    Public Sub Normalize(ByRef Data() As Byte, ByVal Length As Long)
        On Error Resume Next
        Dim TempData() As Byte
        If Data.Length <> Length Then
            ReDim TempData(Length - 1)
            If Data.Length < Length Then
                Buffer.BlockCopy(Data, 0, TempData, TempData.Length - Data.Length, Data.Length)
                Data = TempData
            Else
                Buffer.BlockCopy(Data, Data.Length - TempData.Length, TempData, 0, TempData.Length)
                Data = TempData
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Builds a CryptoAPI public-key blob from a modulus and exponent and returns True when the
    ''' exported blob is longer than 10 bytes. The exponent first loses up to ten leading zero
    ''' bytes, and the shortened value is written back through ByRef, so {0,0,1,0,1} becomes
    ''' {1,0,1}.
    ''' </summary>
    Public Function MakePublicBlob(ByRef Modulus() As Byte, ByRef Exponent() As Byte, ByRef PKBlob() As Byte) As Boolean
        On Error Resume Next
        Dim i As Long = 0
        Dim ret As Boolean = False
        ' This key size only sets the provider's initial key; ImportParameters then replaces it
        ' with the given modulus.
        Dim rsa As New RSACryptoServiceProvider(Modulus.Length * 8)
        Dim RSAParam As New RSAParameters
        Dim Exp As String = ""

        ByteArray2HEXString(Exponent, Exp)
        Exp = Replace(Exp, " ", "")
        ' Works on the hex text two characters at a time, so each pass removes one leading zero
        ' byte.
        For i = 1 To 10
            If Left(Exp, 2) = "00" Then
                Exp = Right(Exp, Len(Exp) - 2)
            Else
                Exit For
            End If
        Next i
        Exponent = Hex2Array(Exp)

        RSAParam.Modulus = Modulus
        RSAParam.Exponent = Exponent
        If Err.Number = 0 Then
            rsa.ImportParameters(RSAParam)
            If Err.Number = 0 Then
                PKBlob = rsa.ExportCspBlob(False)
                If PKBlob.Length > 10 And Err.Number = 0 Then
                    If Err.Number = 0 Then
                        ret = True
                    End If
                Else

                End If
            End If
        End If
        Err.Clear()
        Return ret
    End Function
    ''' <summary>
    ''' Generates an RSA pair of at least 1024 bits and returns both CryptoAPI blobs through ByRef.
    ''' The function value is the modulus size in bits (a 256-byte modulus gives 2048), or 0 on
    ''' error. When either pk.dat or prk.dat is missing under lpath, both files are written with the
    ''' new blobs, replacing whichever one existed.
    ''' </summary>
    Public Function GenerateKeyPairBLOB(ByVal KeyLength As Integer, ByRef PrivateKeyBlob() As Byte, ByRef PublicKeyBlob() As Byte) As Long
        On Error Resume Next
        Dim PrivateKeyPEM, PublicKeyPEM As Byte()
        GenerateKeyPairBLOB = 0
        If KeyLength < 1024 Then KeyLength = 1024
        Err.Clear()
        Dim lRSA As New RSACryptoServiceProvider(KeyLength)
        Dim RSAParam As RSAParameters = lRSA.ExportParameters(True) ' Create PrivateKey + PublicKey 
        ' True includes the private parameters; False exports only the public part.
        PrivateKeyPEM = lRSA.ExportCspBlob(True)
        PublicKeyPEM = lRSA.ExportCspBlob(False)
        PrivateKeyBlob = PrivateKeyPEM
        PublicKeyBlob = PublicKeyPEM
        If Err.Number = 0 Then
            GenerateKeyPairBLOB = RSAParam.Modulus.Length * 8
            If Err.Number <> 0 Then GenerateKeyPairBLOB = 0
        End If
        If GenerateKeyPairBLOB > 0 Then
            If Not File.Exists(lpath & "pk.dat") Or Not File.Exists(lpath & "prk.dat") Then
                Helper.WriteByteArray2File(PublicKeyBlob, lpath & "pk.dat")
                Helper.WriteByteArray2File(PrivateKeyBlob, lpath & "prk.dat")
            End If
        End If
        ' Resetting the structure drops this local copy of the private values.
        RSAParam = New RSAParameters
        lRSA = Nothing
        Err.Clear()
    End Function
    ''' <summary>
    ''' Reads the bytes as little-endian: each byte's hex is placed in front of the text so far, so
    ''' {&amp;H10,&amp;H20} becomes "2010", which is 8208. An empty array gives 0.
    ''' </summary>
    Public Function ByteArray2Long(ByRef Data() As Byte) As Long
        On Error Resume Next
        Dim test As String = ""
        Dim i As Long
        For i = 0 To Data.Length - 1
            test = Right("00" & Hex(Data(i)), 2) & test
        Next i
        If test = "" Then
            ByteArray2Long = 0
        Else
            ByteArray2Long = Val("&H" & test)
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Converts CryptoAPI key blobs into DER byte arrays. PublicKeyPEM receives SEQUENCE{modulus,
    ''' exponent}; with a valid private blob, PrivateKeyPEM receives SEQUENCE{0, n, e, d, p, q, dp,
    ''' dq, inverseQ}. A private blob is preferred, and a missing public blob is derived from it and
    ''' saved as pk.dat when that file is absent. Returns True when a DER result was produced.
    ''' </summary>
    Public Function KeyBLOB2PEM(ByRef PublicKeyBlob() As Byte, ByRef PublicKeyPEM() As Byte, ByRef PrivateKeyBlob() As Byte, ByRef PrivateKeyPEM() As Byte) As Boolean
        On Error Resume Next
        Dim PrivateKeyOK, PublicKeyOK As Boolean
        Dim PrivateKeySize As Long = 0
        Dim Exponent As Long = 0
        Dim modul, dp, dq, invq, d, p, q, exp, pub, pem As String

        Dim rsa As New RSACryptoServiceProvider
        Dim RSAParam As RSAParameters
        exp = ""
        modul = ""
        pub = ""
        pem = ""
        d = ""
        p = ""
        q = ""
        dp = ""
        dq = ""
        invq = ""
        KeyBLOB2PEM = False
        PrivateKeyOK = False
        PublicKeyOK = False

        Err.Clear()
        ' A private blob, when present, supplies all parameters; otherwise only the public
        ' parameters are available.
        If PrivateKeyBlob.Length > 0 Then
            rsa.ImportCspBlob(PrivateKeyBlob)
            RSAParam = rsa.ExportParameters(True)
        Else
            rsa.ImportCspBlob(PublicKeyBlob)
            RSAParam = rsa.ExportParameters(False)
        End If
        Err.Clear()
        If PrivateKeyBlob.Length > 0 Then
            ' Accepts the private blob only when its type byte and the four magic bytes at offsets
            ' 8 to 11 match what ExportCspBlob writes for an RSA private key.
            If PrivateKeyBlob(0) = 7 And PrivateKeyBlob(8) = 82 And PrivateKeyBlob(9) = 83 And PrivateKeyBlob(10) = 65 And PrivateKeyBlob(11) = 50 Then
                If Err.Number = 0 Then
                    PrivateKeyOK = True
                    PublicKeyOK = True
                    PrivateKeySize = RSAParam.Modulus.Length * 8
                    Exponent = ByteArray2Long(RSAParam.Exponent)
                    ' A missing or too short public blob is exported from the imported private
                    ' key, so both outputs describe the same key.
                    If PublicKeyBlob.Length < 10 Then PublicKeyBlob = rsa.ExportCspBlob(False)
                    If Not File.Exists(lpath & "pk.dat") Then
                        If PublicKeyBlob.Length > 10 Then
                            If Err.Number = 0 Then
                                Helper.WriteByteArray2File(PublicKeyBlob, lpath & "pk.dat")
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
        ' Runs only when no private blob was accepted, because an accepted private blob has
        ' already set Exponent.
        If PublicKeyBlob.Length > 0 And Exponent = 0 Then
            ' Same header test as above, using the type byte and magic of a public-key blob.
            If PublicKeyBlob(0) = 6 And PublicKeyBlob(8) = 82 And PublicKeyBlob(9) = 83 And PublicKeyBlob(10) = 65 And PublicKeyBlob(11) = 49 Then
                If Err.Number = 0 Then
                    PublicKeyOK = True
                    PrivateKeySize = RSAParam.Modulus.Length * 8
                    Exponent = ByteArray2Long(RSAParam.Exponent)
                End If
            End If
        End If
        Err.Clear()
        If PrivateKeySize > 0 And Exponent <> 0 And (PublicKeyOK = True Or PrivateKeyOK = True) Then
            Err.Clear()
            If RSAParam.Modulus.Length > 0 Then
                If Err.Number = 0 Then
                    modul = Replace(Helper.Byte2HEX(RSAParam.Modulus), " ", "")
                    ' DER INTEGERs are signed, so a leading byte above 127 gets a 00 byte to keep
                    ' the value positive; a 256-byte modulus starting with &HC0 becomes 257
                    ' content bytes.
                    If RSAParam.Modulus(0) > 127 Then modul = "00" & modul
                    AddHEXHeader(modul, "02")
                End If
            End If
            Err.Clear()
            If RSAParam.Exponent.Length > 0 Then
                If Err.Number = 0 Then
                    ' No sign byte is added to the exponent, unlike the other integers.
                    exp = Replace(Helper.Byte2HEX(RSAParam.Exponent), " ", "")
                    AddHEXHeader(exp, "02")
                End If
            End If
            pub = modul & exp
            AddHEXHeader(pub, "30")
            PublicKeyPEM = Helper.HEX2Byte(pub)
            If PrivateKeyOK = False Then
                'create only PublicKey PEM
                KeyBLOB2PEM = True
            End If

            If PrivateKeyOK Then
                'create PEM FILE
                If LastPublicHex <> "" And pub = LastPublicHex And LastPrivatePEM.Length > 0 Then
                    PrivateKeyPEM = LastPrivatePEM
                    KeyBLOB2PEM = True
                Else
                    ' Recorded before the private fields are built; LastPrivatePEM is only set
                    ' once the full structure exists.
                    LastPublicHex = pub
                    Err.Clear()
                    If RSAParam.D.Length > 0 Then
                        If Err.Number = 0 Then
                            d = Replace(Helper.Byte2HEX(RSAParam.D), " ", "")
                            If RSAParam.D(0) > 127 Then d = "00" & d
                            AddHEXHeader(d, "02")
                        End If
                    End If
                    Err.Clear()
                    If RSAParam.P.Length > 0 Then
                        If Err.Number = 0 Then
                            p = Replace(Helper.Byte2HEX(RSAParam.P), " ", "")
                            If RSAParam.P(0) > 127 Then p = "00" & p
                            AddHEXHeader(p, "02")
                        End If
                    End If
                    Err.Clear()
                    If RSAParam.Q.Length > 0 Then
                        If Err.Number = 0 Then
                            q = Replace(Helper.Byte2HEX(RSAParam.Q), " ", "")
                            If RSAParam.Q(0) > 127 Then q = "00" & q
                            AddHEXHeader(q, "02")
                        End If
                    End If
                    Err.Clear()
                    If RSAParam.DP.Length > 0 Then
                        If Err.Number = 0 Then
                            dp = Replace(Helper.Byte2HEX(RSAParam.DP), " ", "")
                            If RSAParam.DP(0) > 127 Then dp = "00" & dp
                            AddHEXHeader(dp, "02")
                        End If
                    End If
                    Err.Clear()
                    If RSAParam.DQ.Length > 0 Then
                        If Err.Number = 0 Then
                            dq = Replace(Helper.Byte2HEX(RSAParam.DQ), " ", "")
                            If RSAParam.DQ(0) > 127 Then dq = "00" & dq
                            AddHEXHeader(dq, "02")
                        End If
                    End If
                    Err.Clear()
                    If RSAParam.InverseQ.Length > 0 Then
                        If Err.Number = 0 Then
                            invq = Replace(Helper.Byte2HEX(RSAParam.InverseQ), " ", "")
                            If RSAParam.InverseQ(0) > 127 Then invq = "00" & invq
                            AddHEXHeader(invq, "02")
                        End If
                    End If

                    ' "020100" is the INTEGER 0 version field that opens the private-key SEQUENCE;
                    ' the fields follow in this fixed order.
                    pem = "020100" & modul & exp & d & p & q & dp & dq & invq
                    AddHEXHeader(pem, "30")
                    PrivateKeyPEM = Helper.HEX2Byte(pem)
                    LastPrivatePEM = PrivateKeyPEM
                    KeyBLOB2PEM = True
                End If
            End If
        End If
        rsa = Nothing
        RSAParam = New RSAParameters

        Err.Clear()
    End Function
    ''' <summary>
    ''' Prepends a DER tag and length to hex text in place. Lengths below 128 bytes take one length
    ''' byte; longer ones take 81, 82 or 83 followed by one to three length bytes. Example: 257
    ''' content bytes give length text "0101", which is two bytes, so tag 02 becomes "02820101".
    ''' Empty text gets no header, and content needing more than three length bytes is left
    ''' unchanged.
    ''' </summary>
    Private Sub AddHEXHeader(ByRef DataHEX As String, ByVal TypeHEX As String)
        On Error Resume Next
        Dim temp, LengthHEX As Long
        LengthHEX = Len(DataHEX) \ 2
        If LengthHEX > 0 Then
            If LengthHEX < 128 Then
                DataHEX = Right("00" & TypeHEX, 2) & Right("00" & Hex(LengthHEX), 2) & DataHEX
            Else
                ' The hex text of the length is padded to an even number of digits so its byte
                ' count can be taken.
                Dim ltemp As String = Hex(LengthHEX)
                If Len(ltemp) Mod 2 <> 0 Then ltemp = "0" & ltemp
                temp = Len(ltemp) \ 2
                Select Case temp
                    Case 1
                        DataHEX = Right("00" & TypeHEX, 2) & "81" & ltemp & DataHEX
                    Case 2
                        DataHEX = Right("00" & TypeHEX, 2) & "82" & ltemp & DataHEX
                    Case 3
                        DataHEX = Right("00" & TypeHEX, 2) & "83" & ltemp & DataHEX
                End Select
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Wraps the given key bytes into a certificate-shaped DER structure. The key gets a 00
    ''' unused-bits byte and a BIT STRING header, then a fixed algorithm prefix, and is wrapped in a
    ''' SEQUENCE. That SEQUENCE goes between the fixed org block and a fixed extensions block inside
    ''' another SEQUENCE. The constant trailer seq is appended and the whole is wrapped in an outer
    ''' SEQUENCE; the trailer does not depend on the key.
    ''' </summary>
    Public Function GetFakeCertifikate(ByRef PublicKey() As Byte) As Byte()
        On Error Resume Next
        Dim test As String = ""
        Dim org, seq, rsaEncryption As String

        'Fake Header and Footer For Certification
        Dim m_Modulus As String = Replace(Helper.Byte2HEX(PublicKey), " ", "")
        org = "A003020102020120300D06092A864886F70D01010505003081813123302106035504030C1A4D617472697853534C2053616D706C6520536572766572204341310B300906035504060C025553310B300906035504080C0257413110300E06035504070C0753656174746C65311F301D060355040A0C1650656572536563204E6574776F726B732C20496E632E310D300B060355040B0C0454657374301E170D3130303330323138303630315A170D3133303330313138303630315A3081943136303406035504030C2D4D617472697853534C2053616D706C65204365727420497373756564206279204341636572745372762E70656D310B300906035504060C025553310B300906035504080C0257413110300E06035504070C0753656174746C65311F301D060355040A0C1650656572536563204E6574776F726B732C20496E632E310D300B060355040B0C0454657374"
        rsaEncryption = ""
        seq = "300D06092A864886F70D0101050500038181006CAFB31B5B80B926D63F71D7C69505E37A78B9347CDAE636FB65A724BEA82A0AD79051316DDD6E8A887E87E908B54FD73C5447650CBABD2BE7378E61882161A76EF5155FDD1790916DA522321F5E1CB4E0CCCF0E4AB71C99789F50736B9FAB73AB2A2FBAE614D67368149D75343906ECE34FC4C26D5EC4A0334743269A01D849"

        m_Modulus = "00" & m_Modulus
        ' Each AddHEXHeader call must come after the step that completes its content, because the
        ' length is measured from the text as it stands.
        AddHEXHeader(m_Modulus, "03")
        rsaEncryption = "300D06092A864886F70D0101010500" & m_Modulus
        AddHEXHeader(rsaEncryption, "30")

        rsaEncryption = org & rsaEncryption & "A3133011300F0603551D1301010104053003010100"
        AddHEXHeader(rsaEncryption, "30")
        test = rsaEncryption & seq

        AddHEXHeader(test, "30")


        GetFakeCertifikate = Helper.HEX2Byte(test)
        Err.Clear()
    End Function
#End Region

#Region "   Encrypt"
    ''' <summary>
    ''' Encrypts with TripleDES under a 24-byte key and 8-byte IV taken from Secret and PIN,
    ''' zero-padded or truncated, with defaults when either is Nothing, empty or all zero. The
    ''' plaintext is framed as the decimal digits of the input length, one digit value per byte,
    ''' then &amp;HFF, then the data, zero-filled to a multiple of 24 bytes; S_DeCrypt parses this
    ''' frame. Returns True with the cipher text, or False.
    ''' </summary>
    Public Function S_EnCrypt(ByRef InputData() As Byte, ByRef OutPutData() As Byte, ByVal Secret() As Byte, ByVal PIN() As Byte) As Boolean
        On Error Resume Next
        Dim Counter As Long = 0
        Dim Data() As Byte
        Dim EMPTY() As Byte = {}
        Dim Pad1() As Byte
        Dim Pad2() As Byte
        Dim L1 As String
        Dim StreamEncrypt As New MemoryStream
        Dim Length As Long = 0
        Dim DesAlg As TripleDESCryptoServiceProvider
        Dim cs As CryptoStream
        Dim Laenge As Integer
        Dim EMPTY1 As Boolean = True
        Dim EMPTY2 As Boolean = True
        Dim SuccessEncrypt As Boolean = False

        S_EnCrypt = False
        ReDim Pad1(23)
        ReDim Pad2(7)

        Err.Clear()
        ' If Secret is Nothing the Length test raises and execution resumes inside the block, so
        ' the Err.Number test sends it to the Else branch that installs the default key.
        If Secret.Length > 0 Then
            If Err.Number = 0 Then
                For Counter = 0 To Secret.Length - 1
                    If Secret(Counter) <> 0 Then EMPTY1 = False : Exit For
                Next
            Else
                Secret = selravio
                Err.Clear()
            End If
        End If
        ' A zero-length or all-zero Secret also falls back to the default key.
        If EMPTY1 Then Secret = selravio
        Err.Clear()
        If PIN.Length > 0 Then
            If Err.Number = 0 Then
                For Counter = 0 To PIN.Length - 1
                    If PIN(Counter) <> 0 Then EMPTY2 = False : Exit For
                Next
            Else
                PIN = selravioIV
                Err.Clear()
            End If
        End If
        If EMPTY2 Then PIN = selravioIV
        If Secret.Length < Pad1.Length Then
            Buffer.BlockCopy(Secret, 0, Pad1, 0, Secret.Length)
        Else
            Buffer.BlockCopy(Secret, 0, Pad1, 0, Pad1.Length)
        End If
        If PIN.Length < Pad2.Length Then
            Buffer.BlockCopy(PIN, 0, Pad2, 0, PIN.Length)
        Else
            Buffer.BlockCopy(PIN, 0, Pad2, 0, Pad2.Length)
        End If
        L1 = InputData.Length
        ' Example: a 5-byte input has L1 = "5", giving 5 + 1 + 1 = 7 bytes, which is rounded up to
        ' 24 below.
        Length = InputData.Length + 1 + Len(L1)

        If Length Mod 24 <> 0 Then
            Length = Length + (24 - Length Mod 24)
        End If

        ReDim Data(Length - 1)
        For Counter = 0 To Len(L1) - 1
            ' Each digit is stored as its numeric value 0 to 9, not its character code, so no
            ' digit byte can equal the &HFF marker.
            Data(Counter) = CByte(Mid(L1, Counter + 1, 1))
        Next
        Data(Len(L1)) = &HFF
        Buffer.BlockCopy(InputData, 0, Data, Len(L1) + 1, InputData.Length)
        ' Every third key byte (indices 2, 5, ..., 23) is overwritten with an IV byte, so the
        ' effective key depends on PIN as well; S_DeCrypt repeats this step exactly.
        For Counter = 0 To 7
            Pad1(((Counter + 1) * 3) - 1) = Pad2(Counter)
        Next
        DesAlg = New TripleDESCryptoServiceProvider
        ' The provider's default mode and padding apply; with PKCS7 padding a 24-byte frame
        ' produces 32 bytes of cipher text.
        cs = New CryptoStream(StreamEncrypt, DesAlg.CreateEncryptor(Pad1, Pad2), CryptoStreamMode.Write)
        cs.Write(Data, 0, Data.Length)
        cs.FlushFinalBlock()
        ReDim OutPutData(StreamEncrypt.Length - 1)
        StreamEncrypt.Position = 0
        Laenge = StreamEncrypt.Read(OutPutData, 0, StreamEncrypt.Length)
        ' The output is accepted only when the whole stream was read back.
        If Not Laenge = StreamEncrypt.Length Or Not OutPutData.Length = Laenge Then
            OutPutData = EMPTY
        Else
            SuccessEncrypt = True
        End If

        cs.Close()
        Err.Clear()
        Return SuccessEncrypt
    End Function
    ''' <summary>
    ''' Reverses S_EnCrypt: it derives the same key and IV, decrypts, reads the length digits before
    ''' the first &amp;HFF and copies that many bytes from after the marker. Returns True only when
    ''' the frame parses and the copy succeeds; otherwise OutPutData may hold the raw decrypted
    ''' buffer or be empty.
    ''' </summary>
    Public Function S_DeCrypt(ByRef InputData() As Byte, ByRef OutPutData() As Byte, ByVal Secret() As Byte, ByVal PIN() As Byte) As Boolean
        On Error Resume Next
        Dim Counter As Long = 0
        Dim EMPTY() As Byte = {}
        Dim Pad1(23) As Byte
        Dim Pad2() As Byte
        Dim StreamDecrypt As New MemoryStream
        Dim DesAlg As TripleDESCryptoServiceProvider
        Dim cs As CryptoStream
        Dim data2() As Byte
        Dim Laenge As Integer
        Dim L1 As String = ""
        Dim Length As Long = 0
        Dim EMPTY1 As Boolean = True
        Dim EMPTY2 As Boolean = True
        Dim SuccessDeCrypt As Boolean = False

        ReDim Pad2(7)
        Err.Clear()
        If Secret.Length > 0 Then
            If Err.Number = 0 Then
                For Counter = 0 To Secret.Length - 1
                    If Secret(Counter) <> 0 Then EMPTY1 = False : Exit For
                Next
            Else
                Secret = selravio
                Err.Clear()
            End If
        End If
        If EMPTY1 Then Secret = selravio
        Err.Clear()
        If PIN.Length > 0 Then
            If Err.Number = 0 Then
                For Counter = 0 To PIN.Length - 1
                    If PIN(Counter) <> 0 Then EMPTY2 = False : Exit For
                Next
            Else
                PIN = selravioIV
                Err.Clear()
            End If
        End If
        If EMPTY2 Then PIN = selravioIV
        If Secret.Length < Pad1.Length Then
            Buffer.BlockCopy(Secret, 0, Pad1, 0, Secret.Length)
        Else
            Buffer.BlockCopy(Secret, 0, Pad1, 0, Pad1.Length)
        End If
        If PIN.Length < Pad2.Length Then
            Buffer.BlockCopy(PIN, 0, Pad2, 0, PIN.Length)
        Else
            Buffer.BlockCopy(PIN, 0, Pad2, 0, Pad2.Length)
        End If
        For Counter = 0 To 7
            Pad1(((Counter + 1) * 3) - 1) = Pad2(Counter)
        Next
        DesAlg = New TripleDESCryptoServiceProvider
        ' Must use exactly the encryptor's key and IV; a different Secret or PIN typically makes
        ' FlushFinalBlock fail on padding, and the swallowed error ends in False.
        cs = New CryptoStream(StreamDecrypt, DesAlg.CreateDecryptor(Pad1, Pad2), CryptoStreamMode.Write)
        cs.Write(InputData, 0, InputData.Length)
        cs.FlushFinalBlock()
        ReDim OutPutData(StreamDecrypt.Length - 1)
        StreamDecrypt.Position = 0
        Laenge = StreamDecrypt.Read(OutPutData, 0, StreamDecrypt.Length)
        If Not Laenge = StreamDecrypt.Length Or Not OutPutData.Length = Laenge Then
            OutPutData = EMPTY
        Else
            For Counter = 0 To OutPutData.Length - 1
                ' The length digits are values 0 to 9, so the first &HFF found is the marker.
                If OutPutData(Counter) = &HFF Then
                    Length = Counter
                    Exit For
                End If
            Next
            ' More than 15 digits before the marker is treated as no valid frame.
            If Length > 15 Then Length = 0
            If Not Length = 0 Then
                For Counter = 0 To Length - 1
                    ' Byte values are appended as decimal text, so {1, 2, &HFF, ...} gives "12".
                    L1 = L1 & OutPutData(Counter)
                    If Len(L1) > 15 Then L1 = ""
                Next
            End If
            If L1 <> "" Then
                ' A recorded length of 0 produces an empty array, and the call returns False.
                ReDim data2(CLng(L1) - 1)
                If data2.Length > 0 Then
                    Err.Clear()
                    ' A length larger than the bytes after the marker makes BlockCopy fail; the
                    ' swallowed error leaves SuccessDeCrypt False.
                    Buffer.BlockCopy(OutPutData, Length + 1, data2, 0, CLng(L1))
                    If Err.Number = 0 Then
                        OutPutData = data2
                        SuccessDeCrypt = True
                    End If
                End If
            End If
        End If
        cs.Close()
        Err.Clear()
        Return SuccessDeCrypt
    End Function
#End Region
End Module
