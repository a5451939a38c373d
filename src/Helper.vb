' Gathers the byte-level helpers used elsewhere in the program. PadData fills a block of key
' length around a payload and passes the result to ASN.Normalize. Keylength_cer and KeyLength_PK
' work out a modulus length in bytes from a certificate or a DER-encoded key; the rest convert
' between bytes, hex text and files. Keylength_cer chains Byte2HEX, a text search and HEX2Byte
' before calling KeyLength_PK. FormatHEXString and FormatPIN share module-level caches of their
' last input and output. All routines except SaveStringToFile run under On Error Resume Next, so
' failures give default results rather than exceptions.
Option Explicit On

Imports System.IO
Imports System.Text

Module Helper
    ''' <summary>
    ''' Selects the layout built by PadData. PKCS1 has no Case there, so passing it leaves rawData
    ''' unchanged.
    ''' </summary>
    Enum PaddingType
        sha256 = 2
        sha1 = 1
        PKCS1 = &H3
        md5 = &H5
        rnd = &H7
        shamd5 = &HF
        FF = &HFF
        null = 0
    End Enum
    ''' <summary>
    ''' Replaces rawData, passed ByRef, with a new block of Keylength bytes: the payload is
    ''' right-aligned, and padding plus one 00 separator go in front of it. The null case instead
    ''' normalizes rawData in place.
    ''' </summary>
    Sub PadData(ByRef rawData As Byte(), ByVal Keylength As Integer, ByVal Padding As PaddingType)
        On Error Resume Next
        Dim i As Long
        Dim OIDbytes As Byte() = New Byte() {}
        Dim StringData As String
        ' Result starts as Keylength zero bytes, and every layout overwrites it. Keylength 0 gives
        ' an empty array.
        Dim Result As Byte() = New Byte(Keylength - 1) {}
        Select Case Padding
            Case PaddingType.FF
                For i = 0 To Result.Length - 1
                    Result(i) = &HFF
                Next i
                Buffer.BlockCopy(rawData, 0, Result, Result.Length - rawData.Length, rawData.Length)
                ' With Keylength 8 and 3 payload bytes, the payload fills indexes 5 to 7 and index
                ' 4 becomes 00, giving FF FF FF FF 00 d1 d2 d3.
                Result(Result.Length - rawData.Length - 1) = &H0
                ASN.Normalize(Result, Keylength)
                rawData = Result
            Case PaddingType.rnd
                For i = 0 To Result.Length - 1
                    ' Get_Random never returns 0, so the random filler before the separator holds
                    ' no zero byte.
                    Result(i) = Get_Random()
                Next i
                Buffer.BlockCopy(rawData, 0, Result, Result.Length - rawData.Length, rawData.Length)
                Result(Result.Length - rawData.Length - 1) = &H0
                ASN.Normalize(Result, Keylength)
                rawData = Result
            Case PaddingType.null
                ASN.Normalize(rawData, Keylength)
            Case PaddingType.shamd5
                ' The payload is first normalized to 36 bytes. The block is then 00 01, FF filler,
                ' one 00 and the payload; with Keylength 128 the 00 sits at index 91 and the
                ' payload fills 92 to 127.
                ASN.Normalize(rawData, 36)
                For i = 0 To Result.Length - 1
                    Select Case i
                        Case 0
                            Result(i) = &H0
                        Case 1
                            Result(i) = &H1
                        Case Else
                            If i = Result.Length - 1 - rawData.Length Then
                                Result(i) = &H0
                            Else
                                Result(i) = &HFF
                            End If
                    End Select
                Next i
                Buffer.BlockCopy(rawData, 0, Result, Result.Length - rawData.Length, rawData.Length)
                rawData = Result
            Case PaddingType.md5, PaddingType.sha1, PaddingType.sha256
                Select Case Padding
                    Case PaddingType.md5
                        ' Each hash case pairs a fixed hex prefix with the digest length given to
                        ' ASN.Normalize: 16, 20 or 32 bytes.
                        StringData = "30 20 30 0c 06 08 2a 86 48 86 f7 0d 02 05 05 00 04 10"
                        OIDbytes = HEX2Byte(StringData)
                        ASN.Normalize(rawData, 16)
                    Case PaddingType.sha1
                        StringData = "30 21 30 09 06 05 2b 0e 03 02 1a 05 00 04 14"
                        OIDbytes = HEX2Byte(StringData)
                        ASN.Normalize(rawData, 20)
                    Case PaddingType.sha256
                        StringData = "30 31 30 0d 06 09 60 86 48 01 65 03 04 02 01 05 00 04 20"
                        OIDbytes = HEX2Byte(StringData)
                        ASN.Normalize(rawData, 32)
                End Select
                For i = 0 To Result.Length - 1
                    Select Case i
                        Case 0
                            Result(i) = &H0
                        Case 1
                            Result(i) = &H1
                        Case Else
                            ' The separator sits just before the prefix. For Keylength 128, a
                            ' 20-byte digest and a 15-byte prefix, index 92 is 00, the prefix
                            ' fills 93 to 107 and the digest fills 108 to 127.
                            If i = Result.Length - 1 - rawData.Length - OIDbytes.Length Then
                                Result(i) = &H0
                            Else
                                Result(i) = &HFF
                            End If
                    End Select
                Next i
                Buffer.BlockCopy(OIDbytes, 0, Result, Result.Length - rawData.Length - OIDbytes.Length, OIDbytes.Length)
                Buffer.BlockCopy(rawData, 0, Result, Result.Length - rawData.Length, rawData.Length)
                ' The assembled block, not just the payload, is normalized to Keylength before it
                ' replaces rawData.
                ASN.Normalize(Result, Keylength)
                rawData = Result
        End Select
        ' Errors raised by any copy or index above are cleared here, so callers see no Err state.
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Returns the server private-key buffer from RawRSA.TestVectors when PrivateKey is True,
    ''' otherwise the server certificate buffer. If construction fails, the value stays an empty
    ''' array.
    ''' </summary>
    Public ReadOnly Property TestVector(ByVal PrivateKey As Boolean) As Byte()
        Get
            On Error Resume Next
            Dim TV As New RawRSA.TestVectors
            TestVector = New Byte() {}
            If PrivateKey = True Then
                TestVector = TV.privkeySrvBuf
            Else
                TestVector = TV.certSrvBuf
            End If
            TV = Nothing
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Returns the CA certificate buffer from RawRSA.TestVectors, or an empty array if reading it
    ''' fails.
    ''' </summary>
    Public ReadOnly Property TestCA() As Byte()
        Get
            On Error Resume Next
            Dim TV As New RawRSA.TestVectors
            TestCA = New Byte() {}
            TestCA = TV.CAcertSrvBuf
            TV = Nothing
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' True only when Data holds at least one nonzero byte; an empty or all-zero array gives False.
    ''' The scan stops at the first nonzero byte.
    ''' </summary>
    Public Function is_not_null_array(ByRef Data As Byte()) As Boolean
        On Error Resume Next
        Dim vhCount As Long
        is_not_null_array = False
        Err.Clear()
        If Data.Length > 0 Then
            If Err.Number = 0 Then
                For vhCount = 0 To Data.Length - 1
                    If Not Data(vhCount) = 0 Then
                        If Err.Number = 0 Then is_not_null_array = True
                        Err.Clear()
                        Exit For
                    End If
                Next vhCount
            End If
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Reads the modulus length in bytes from a DER key by walking its length bytes. The starting
    ''' value of 256 is overwritten by size, which stays 0 when no branch matches.
    ''' </summary>
    Public Function KeyLength_PK(ByRef PublicKey() As Byte) As Long
        On Error Resume Next
        Dim size_back As Long
        Dim i As Long
        Dim pos As Long
        Dim size As Long
        Dim DerCorrect As Boolean
        KeyLength_PK = &H100
        ' Byte 1 is the outer length byte. A long form (81, 82 or 83) means 1 to 3 length bytes
        ' follow, so pos skips them plus the next tag and lands on the first INTEGER's length
        ' byte. Any other value leaves pos at 0.
        Select Case PublicKey(1)
            Case &H81
                pos = 4
            Case &H82
                pos = 5
            Case &H83
                pos = 6
        End Select
        ' A long-form length makes size the content length and size_back the index of its first
        ' content byte.
        Select Case PublicKey(pos)
            Case &H81
                size_back = pos + 2
                size = PublicKey(pos + 1)
            Case &H82
                size_back = pos + 3
                ' Each byte is padded to two hex digits before concatenation, so 82 01 01 reads as
                ' &H0101 = 257.
                size = Val("&H" & Right("00" & Hex(PublicKey(pos + 1)), 2) & Right("00" & Hex(PublicKey(pos + 2)), 2))
            Case &H83
                size_back = pos + 4
                size = Val("&H" & Right("00" & Hex(PublicKey(pos + 1)), 2) & Right("00" & Hex(PublicKey(pos + 2)), 2) & Right("00" & Hex(PublicKey(pos + 3)), 2))
            Case Else
                ' A short length under 10 followed two bytes later by tag 02 is taken as a small
                ' first integer; the length byte of the next INTEGER is read at pos+3.
                If PublicKey(pos) < 10 Then
                    If PublicKey(pos + 2) = 2 Then
                        'PK ist vom Typ: C/C++(ABA.CDS)
                        i = pos + 3
                        Select Case PublicKey(i)
                            Case &H81
                                size_back = i + 2
                                size = PublicKey(i + 1)
                            Case &H82
                                size_back = i + 3
                                size = Val("&H" & Right("00" & Hex(PublicKey(i + 1)), 2) & Right("00" & Hex(PublicKey(i + 2)), 2))
                            Case &H83
                                size_back = i + 4
                                size = Val("&H" & Right("00" & Hex(PublicKey(i + 1)), 2) & Right("00" & Hex(PublicKey(i + 2)), 2) & Right("00" & Hex(PublicKey(i + 3)), 2))
                        End Select
                    Else
                        'is vermutlich vom Typ: Certificate-signature-request (just header)
                        'jetzt suchen wir nach 300D06092A864886F70D0101010500 
                        '                      300D06092A864886F70D01010105000381
                        '                      300D06092A864886F70D0101050400
                        '                      300D06092A864886F70D0101040500
                        i = pos
                        DerCorrect = False
                        While i <= PublicKey.Length - 1
                            ' Only bytes 0 to 3 and 13 to 14 of the 15-byte pattern are compared.
                            ' On a match, pos is set to its final 00 byte.
                            If (PublicKey(i) = &H30 And PublicKey(i + 1) = &HD And PublicKey(i + 2) = &H6 And PublicKey(i + 3) = &H9 And PublicKey(i + 13) = &H5 And PublicKey(i + 14) = &H0) Then
                                DerCorrect = True
                                pos = i + 14
                                Exit While
                            End If
                            i += 1
                        End While
                        If DerCorrect = True Then
                            DerCorrect = False
                            i = pos
                            While i <= PublicKey.Length - 1
                                ' Looks for a one-byte INTEGER (02 01 xx) followed by tag 02.
                                ' Adding 4 moves i onto that second INTEGER's length byte.
                                If (PublicKey(i) = &H2 And PublicKey(i + 1) = &H1 And PublicKey(i + 3) = &H2) Then
                                    i += 4
                                    DerCorrect = True
                                    Exit While
                                End If
                                i += 1
                            End While
                            If DerCorrect = True Then
                                DerCorrect = False
                                Select Case PublicKey(i)
                                    Case &H81
                                        DerCorrect = True
                                        size_back = i + 2
                                        size = PublicKey(i + 1)
                                    Case &H82
                                        DerCorrect = True
                                        size_back = i + 3
                                        size = Val("&H" & Right("00" & Hex(PublicKey(i + 1)), 2) & Right("00" & Hex(PublicKey(i + 2)), 2))
                                    Case &H83
                                        DerCorrect = True
                                        size_back = i + 4
                                        size = Val("&H" & Right("00" & Hex(PublicKey(i + 1)), 2) & Right("00" & Hex(PublicKey(i + 2)), 2) & Right("00" & Hex(PublicKey(i + 3)), 2))
                                End Select
                            End If
                        End If
                    End If
                End If
        End Select
        ' A leading 00 is the sign byte of a positive integer, not part of the modulus. 02 82 01
        ' 01 00 … gives 257 - 1 = 256.
        If PublicKey(size_back) = 0 Then size -= 1
        KeyLength_PK = size
        Err.Clear()
    End Function
    ''' <summary>
    ''' Returns the modulus length in bytes, as computed by KeyLength_PK. The key bytes come from
    ''' the parsed certificate, or from a text search when parsing fails, or else the whole input is
    ''' used.
    ''' </summary>
    Public Function Keylength_cer(ByRef Certificate As Byte()) As Long
        On Error Resume Next
        Dim x509v3 As System.Security.Cryptography.X509Certificates.X509Certificate
        Dim PublicKey As Byte()

        Dim DERhex As String

        Keylength_cer = &H80
        Err.Clear()
        x509v3 = New System.Security.Cryptography.X509Certificates.X509Certificate(Certificate)
        If Err.Number = 0 Then
            ' For a certificate that parses, GetPublicKey gives the encoded public key that
            ' KeyLength_PK then walks.
            PublicKey = x509v3.GetPublicKey()
            Err.Clear()
        Else
            'Einfache DER-Kodierung
            DERhex = RawRSA.Byte2HEX(Certificate)
            ' Byte2HEX output is upper case with no spaces, so pos indexes DERhex directly. pos is
            ' 1-based and is 0 when the pattern is not found. The key starts after the pattern, the
            ' BIT STRING's one length byte and its 00 byte of unused bits.
            Dim pos As Long = InStr(UCase(Replace(DERhex, " ", "")), "300D06092A864886F70D01010105000381")
            If pos > 0 Then
                'fake vertifikat gefunden
                debug.Debug("Key is fake Certificate")
                DERhex = Mid(DERhex, pos + Len("300D06092A864886F70D01010105000381") + 4)
                PublicKey = RawRSA.HEX2Byte(DERhex)
            Else
                ' With no parse and no pattern match, the input is treated as a bare key.
                PublicKey = Certificate
            End If
        End If
        Err.Clear()
        Keylength_cer = KeyLength_PK(PublicKey)
        x509v3 = Nothing
        Err.Clear()
    End Function
    ''' <summary>
    ''' Deletes any existing file, then writes Data. Returns True even when Data or FullPath is
    ''' empty and nothing is written; an exception returns False and puts its message in ErrInfo.
    ''' </summary>
    Public Function SaveStringToFile(ByVal Data As String, ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As Boolean
        SaveStringToFile = False
        Try
            If Data <> "" AndAlso FullPath <> "" Then
                ' Up to 10 delete attempts, 10 ms apart. Writing proceeds even if the file still
                ' exists, and StreamWriter then overwrites it.
                For i As Long = 1 To 10
                    If File.Exists(FullPath) Then
                        File.Delete(FullPath)
                        If File.Exists(FullPath) = False Then Exit For
                        Threading.Thread.Sleep(10)
                    Else
                        Exit For
                    End If
                Next i
                Dim sr As StreamWriter = New StreamWriter(FullPath)
                sr.AutoFlush = True
                sr.Write(Data)
                sr.Flush()
                sr.Close()
                sr = Nothing
            End If
            SaveStringToFile = True
        Catch ex As Exception
            ErrInfo = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the whole file as bytes. A missing or zero-length file gives an empty array; a
    ''' missing file is also logged through debug.Debug.
    ''' </summary>
    Public Function ReadFile2ByteArray(ByVal Path As String) As Byte()
        On Error Resume Next
        Dim Result As Byte() = New Byte() {}
        Err.Clear()
        If File.Exists(Path) Then
            Dim fi As System.IO.FileInfo = New System.IO.FileInfo(Path)
            Dim bytesize As Long
            Dim fhx As FileStream = fi.OpenRead
            bytesize = fhx.Length
            If bytesize > 0 Then
                Dim fdata2(bytesize - 1) As Byte
                fhx.Read(fdata2, 0, bytesize)
                Result = fdata2
            End If
            fhx.Close()
        Else
            debug.Debug("File does not exist: " & Path)
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Returns False for empty data or a write that fails. Otherwise it returns True once the file
    ''' is seen to exist, polling up to 11 times, 100 ms apart.
    ''' </summary>
    Public Function WriteByteArray2File(ByVal DataBytes() As Byte, ByVal Path As String) As Boolean
        On Error Resume Next
        Dim myFileStream As FileStream
        WriteByteArray2File = False
        If DataBytes.Length > 0 Then
            If Path <> "" Then
                ' An existing file is deleted only when Path contains a separator. FileMode.Create
                ' truncates it in either case.
                If InStr(Path, "\") > 0 Or InStr(Path, "/") > 0 Then
                    If File.Exists(Path) Then File.Delete(Path)
                End If
            End If
            myFileStream = New FileStream(Path, FileMode.Create)
            myFileStream.Write(DataBytes, 0, DataBytes.Length)
            myFileStream.Flush()
            myFileStream.Close()
            ' An empty Path or a failed write sets Err here, so the function returns False without
            ' polling.
            If Err.Number <> 0 Then Err.Clear() : Return False
            myFileStream.Flush()
            myFileStream = Nothing
            Err.Clear()
            For i As Integer = 0 To 10
                If WriteByteArray2File = False Then
                    WriteByteArray2File = File.Exists(Path)
                    If WriteByteArray2File = True Then Exit For
                    Threading.Thread.Sleep(100)
                Else
                    Exit For
                End If
            Next i
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Strips spaces and parses each pair of characters as one byte, so "0A FF 1" becomes 0A FF. A
    ''' trailing odd character is dropped.
    ''' </summary>
    Public Function HEX2Byte(ByRef InputData As String) As Byte()
        On Error Resume Next
        Dim TempStr As String
        Dim tempAsc As Long
        Dim varByteArray() As Byte
        TempStr = Replace(InputData, " ", "")
        ' Encoding Len\2 NUL characters as ASCII yields a zeroed array of exactly that many bytes.
        varByteArray = System.Text.Encoding.ASCII.GetBytes("".PadLeft(Len(TempStr) \ 2, Chr(0)))
        For tempAsc = 0 To (Len(TempStr) \ 2) - 1
            varByteArray(tempAsc) = Val("&H" & Mid(TempStr, (tempAsc * 2) + 1, 2))
        Next tempAsc
        TempStr = ""
        Return varByteArray
    End Function

    ''' <summary>
    ''' Concatenates two upper-case hex digits per byte, with no separators. {10, 255} gives "0AFF";
    ''' an empty array gives "".
    ''' </summary>
    Public Function Byte2HEX(ByRef B_Array As Byte()) As String
        On Error Resume Next
        Dim i As Long
        Dim Result As String = ""
        If B_Array.Length > 0 Then
            For i = 0 To B_Array.Length - 1
                Result += UCase(Right("00" & Hex(B_Array(i)).PadLeft(2, "0"), 2))
            Next i
        End If
        Err.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' These fields cache FormatHEXString's last input and result for every caller in the module.
    ''' Only a successful result is cached.
    ''' </summary>
    Private LastHexData As String
    Private LastInputHex As String
    ''' <summary>
    ''' Produces upper-case pairs separated by single spaces, so "0aff12" gives "0A FF 12". Empty or
    ''' odd-length input, or a pair that is not hex, gives "".
    ''' </summary>
    Public Function FormatHEXString(ByVal HexData As String) As String
        On Error Resume Next
        Dim TempStr As String
        Dim i As Long
        Dim goErr As Boolean
        Dim TempVal As Byte
        Dim TempHex As String
        Dim Result As String = ""
        TempStr = ""
        TempVal = 0
        TempHex = ""
        ' A repeat of the last non-empty input returns the cached result without checking it
        ' again.
        If LastHexData <> "" And LastInputHex = HexData And HexData <> "" Then
            FormatHEXString = LastHexData
        Else
            LastHexData = ""
            LastInputHex = HexData
            goErr = False
            FormatHEXString = ""
            TempStr = Replace(UCase(HexData), " ", "")
            If TempStr <> "" And Len(TempStr) Mod 2 = 0 Then
                For i = 0 To (Len(TempStr) \ 2) - 1
                    Err.Clear()
                    TempHex = Mid(TempStr, (i * 2) + 1, 2)
                    If TempHex <> "" Then
                        TempVal = Val("&H" & TempHex)
                        ' UCase has already run, so lower-case digits pass; the Like test rejects
                        ' pairs that Val would partly accept.
                        If Err.Number = 0 And TempHex Like "[0-9A-F][0-9A-F]" Then
                            Result &= TempHex & " "
                        Else
                            goErr = True
                            Exit For
                        End If
                    Else
                        goErr = True
                        Exit For
                    End If
                Next i
            Else
                goErr = True
            End If
            If TempStr <> "" And goErr = False Then
                FormatHEXString = Trim(Result)
                LastHexData = FormatHEXString
            End If
            TempStr = ""
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' These fields cache FormatPIN's last input and output. They are updated only when the
    ''' conversion succeeds.
    ''' </summary>
    Private FormatPINIn As String
    Private FormatPinOut As String
    ''' <summary>
    ''' Turns each character into its code as two hex digits, separated by spaces, so "12 34"
    ''' becomes "31 32 33 34". Empty input returns Nothing.
    ''' </summary>
    Public Function FormatPIN(ByVal PinData As String) As String
        On Error Resume Next
        Dim i As Long
        Dim TempStr As String
        Dim TempHex As String
        Dim goErr As Boolean
        TempStr = ""
        TempHex = ""
        i = 0
        goErr = False
        If FormatPINIn <> "" And FormatPinOut <> "" And FormatPINIn = PinData Then
            FormatPIN = FormatPinOut
        Else
            FormatPinOut = ""
            FormatPINIn = PinData
            PinData = Replace(PinData, " ", "")
            If PinData <> "" Then
                For i = 0 To Len(PinData) - 1
                    ' Only the last two hex digits of a code above FF are kept.
                    TempHex = Right("00" & Hex(Asc(Mid(PinData, i + 1, 1))).PadLeft(2, "0"), 2)
                    If TempHex <> "" Then
                        TempStr = TempStr & TempHex & " "
                    Else
                        goErr = True
                        Exit For
                    End If
                Next i
            Else
                goErr = True
            End If
            If TempStr <> "" And goErr = False Then
                FormatPIN = Trim(TempStr)
                FormatPinOut = FormatPIN
            End If
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Returns one nonzero random byte, using a new RNGCryptoServiceProvider on each call.
    ''' </summary>
    Function Get_Random() As Byte
        On Error Resume Next
        Dim RndBytes(0) As Byte
        Dim rnd = New System.Security.Cryptography.RNGCryptoServiceProvider
        rnd.GetNonZeroBytes(RndBytes)
        Get_Random = RndBytes(0)
        Err.Clear()
    End Function
    Sub ReverseByteArray(ByRef DataBytes As Byte())
        ' 1 2 3 4
        '1|2|3|4 -> 4 3 2 1
        On Error Resume Next
        ' Builds a reversed copy and assigns it to DataBytes only if no error was raised, so a
        ' failed copy leaves the caller's array as it was. An empty array stays empty.
        Dim result(DataBytes.Length - 1) As Byte
        Dim i As Long
        Err.Clear()
        For i = 0 To DataBytes.Length - 1
            result(DataBytes.Length - i - 1) = DataBytes(i)
        Next i
        If Err.Number = 0 Then
            DataBytes = result
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Returns Length random bytes, none of them zero. Length 0 gives an empty array.
    ''' </summary>
    Public Function RandomBytes(ByVal Length As Long) As Byte()
        On Error Resume Next
        Dim Result(Length - 1) As Byte
        Dim rnd = New System.Security.Cryptography.RNGCryptoServiceProvider
        rnd.GetNonZeroBytes(Result)
        rnd = Nothing
        Return Result
    End Function
End Module
