' Finds, loads and saves certificate files in a store folder whose path is kept in an HKLM value
' named CertificateStore, falling back to the folder of the executing assembly. Find_Certificate,
' Load_Certificate and Save_Certificate each resolve that folder through LoadCertDir_Reg. When the
' value is missing, LoadCertDir_Reg has SetCertDirDefault_Reg write a default built from
' CSP_InstallDir or ProgramFilesPath, and the caller calls LoadCertDir_Reg again. Module fields
' cache each resolved path, and AppPath gains a trailing backslash in place on first use. Registry
' helpers and InstallCOM, which copies a library into \Windows and registers it, share the same
' module. Every routine runs under On Error Resume Next, so failures show as False, empty or
' unchanged results instead of exceptions.
Imports RawRSA.ASN
Imports System.IO
Imports Microsoft.Win32

Module regi
    ''' <summary>
    ''' -1 means the UseSoftKey value has not been read yet; SoftKey replaces it on its first
    ''' successful read.
    ''' </summary>
    Private DoUseSoftKey As Long = -1

    ''' <summary>
    ''' Empty until ProgramFilesPath runs; afterwards it holds that function's result, ending in a
    ''' backslash.
    ''' </summary>
    Private ProgPathCache As String = ""
    ''' <summary>
    ''' Local folder of the executing assembly, derived from its CodeBase URI. Several routines
    ''' append "\" to it in place, so after first use it ends in a backslash.
    ''' </summary>
    Private AppPath = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName.CodeBase).LocalPath)

    ''' <summary>
    ''' Holds "true" while SetCertDirDefault_Reg runs, so a nested call returns without writing.
    ''' </summary>
    Private SetCertDirDefault_RegLock As String = ""

    ''' <summary>
    ''' CertName is ByRef and is rewritten for the caller: an empty name becomes "default.cer" and a
    ''' name without ".cer" (checked case-insensitively) gains it, so "alice" becomes "alice.cer".
    ''' Returns True when the file exists in the store folder or beside the application.
    ''' </summary>
    Public Function Find_Certificate(ByRef CertName As String) As Boolean
        On Error Resume Next

        Dim CertPath As String
        Find_Certificate = False

        CertPath = ""

        If CertName = "" Then CertName = "default.cer"

        If Not (CertName = "") Then
            If Not (Right(LCase(CertName), 4) = ".cer") Then CertName = CertName & ".cer"

            ' If the first lookup fails, a default is written, and the second call reads that
            ' newly written value back.
            If Not LoadCertDir_Reg(CertPath) Then SetCertDirDefault_Reg()

            If LoadCertDir_Reg(CertPath) Then
                ' The join relies on the store path ending in a backslash, as the default written
                ' by SetCertDirDefault_Reg does.
                CertPath = CertPath & CertName

                If System.IO.File.Exists(CertPath) Then
                    Find_Certificate = True
                Else
                    ' Not in the store, so the copy beside the application is accepted.
                    If Not (Right(AppPath, 1) = "\") Then AppPath = AppPath & "\"

                    If FileExists(AppPath & CertName) Then Find_Certificate = True
                End If
            Else
                If Not (Right(AppPath, 1) = "\") Then AppPath = AppPath & "\"

                If FileExists(AppPath & CertName) Then Find_Certificate = True
            End If
        End If

        Err.Clear()
    End Function
    ''' <summary>
    ''' Unlike Find_Certificate, an empty name returns False at once. A file counts only when
    ''' keys.CertificateSerial returns a non-empty serial for its bytes; otherwise cert is reset to
    ''' an empty array, so callers can test cert.Length.
    ''' </summary>
    Public Function Load_Certificate(ByRef CertName As String, ByRef cert() As Byte) As Boolean
        On Error Resume Next

        Dim CertPath As String
        ' An upper bound of -1 gives a zero-length array, used to clear cert after a rejected
        ' file.
        Dim nullCert(-1) As Byte
        Load_Certificate = False

        CertPath = ""

        If Not (CertName = "") Then
            If Not (Right(LCase(CertName), 4) = ".cer") Then CertName = CertName & ".cer"

            If Not LoadCertDir_Reg(CertPath) Then SetCertDirDefault_Reg()

            If LoadCertDir_Reg(CertPath) Then
                CertPath = CertPath & CertName

                If System.IO.File.Exists(CertPath) Then
                    ' The store copy wins; the application folder is checked only when the store
                    ' file is missing.
                    cert = GetByteCertificate(CertPath)

                    If cert.Length > 0 Then
                        If keys.CertificateSerial(cert) <> "" Then
                            Load_Certificate = True
                        Else : cert = nullCert
                        End If
                    End If
                Else
                    If Not (Right(AppPath, 1) = "\") Then AppPath = AppPath & "\"
                    If FileExists(AppPath & CertName) Then
                        cert = GetByteCertificate(AppPath & CertName)

                        If cert.Length > 0 Then
                            If keys.CertificateSerial(cert) <> "" Then
                                Load_Certificate = True
                            Else : cert = nullCert
                            End If
                        End If
                    End If
                End If
            Else
                If Not (Right(AppPath, 1) = "\") Then AppPath = AppPath & "\"
                If FileExists(AppPath & CertName) Then
                    cert = GetByteCertificate(AppPath & CertName)

                    If cert.Length > 0 Then
                        If keys.CertificateSerial(cert) <> "" Then
                            Load_Certificate = True
                        Else : cert = nullCert
                        End If
                    End If
                End If
            End If
        End If

        Err.Clear()
    End Function
    ''' <summary>
    ''' Writes only when the name is non-empty and keys.CertificateSerial can read a serial from
    ''' cert, and returns whether the file exists after writing. CertName gains ".cer" for the
    ''' caller, as in Find_Certificate.
    ''' </summary>
    Public Function Save_Certificate(ByRef CertName As String, ByRef cert() As Byte) As Boolean
        On Error Resume Next

        Dim CertPath As String
        Save_Certificate = False

        CertPath = ""

        If Not (CertName = "") Then
            If Not (keys.CertificateSerial(cert) = "") Then
                If Not (Right(LCase(CertName), 4) = ".cer") Then CertName = CertName & ".cer"

                If Not LoadCertDir_Reg(CertPath) Then
                    SetCertDirDefault_Reg()

                    ' Third fallback when no registry value can be set or read: a CertificateStore
                    ' folder under ProgramFilesPath.
                    If Not LoadCertDir_Reg(CertPath) Then CertPath = ProgramFilesPath() & "Selravio\CertificateStore\"
                End If

                ' Skips an empty or one-character path, which is too short to be a usable folder.
                If Len(CertPath) > 1 Then
                    If Not FolderExists(CertPath) Then Directory.CreateDirectory(CertPath)

                    ' Any existing file is removed first, so a failed write leaves no stale
                    ' certificate behind.
                    If System.IO.File.Exists(CertPath & CertName) Then System.IO.File.Delete(CertPath & CertName)

                    If SetByteCertificate(CertPath & CertName, cert) Then
                        Save_Certificate = FileExists(CertPath & CertName)
                    End If
                End If
            End If
        End If

        Err.Clear()
    End Function

    Private CSPInstallDir As String = ""
    ''' <summary>
    ''' Returns the install folder with a trailing backslash. A cached bare "\" or "/" is treated as
    ''' unset. When unset, the folder is read from InstallDir under the CSP key, or else taken from
    ''' the assembly folder, and cached.
    ''' </summary>
    Private ReadOnly Property CSP_InstallDir() As String
        Get
            On Error Resume Next

            If CSPInstallDir = "\" Then CSPInstallDir = ""
            If CSPInstallDir = "/" Then CSPInstallDir = ""

            If Not (CSPInstallDir = "") Then
                If Not (Right(CSPInstallDir, 1) = "\") Then CSPInstallDir = CSPInstallDir & "\"

                Return CSPInstallDir
            Else
                ' Trim turns a missing value, which RegReadHKLM returns as Nothing, into an empty
                ' string.
                CSPInstallDir = Trim(RegReadHKLM("Software\\Selravio\\CSP", "InstallDir"))

                If CSPInstallDir = "" Then CSPInstallDir = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName.CodeBase).LocalPath)

                If Not (CSPInstallDir = "") Then
                    If Not (Right(CSPInstallDir, 1) = "\") Then CSPInstallDir = CSPInstallDir & "\"
                End If

                If Not (CSPInstallDir = "") Then Return CSPInstallDir Else Return ""
            End If

            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Picks the top-level folder under which the default store is built, reading the
    ''' CertificateStore value, then CSP_InstallDir, then AppPath. The result is cached in
    ''' ProgPathCache, so the registry is consulted only on the first call.
    ''' </summary>
    Public Function ProgramFilesPath() As String
        On Error Resume Next

        Dim CertPath As String
        Dim ExeFullpath As String

        CertPath = ""
        ExeFullpath = ""

        ' Keeps a cached value usable for the callers' string joins by ensuring it ends in "\".
        If Not (ProgPathCache = "") Then
            If Not (Right(ProgPathCache, 1) = "\") Then ProgPathCache = ProgPathCache & "\"
        End If

        If ProgPathCache = "" Then
            ExeFullpath = Trim(RegReadHKLM("Software\\Selravio", "CertificateStore"))

            If Not (ExeFullpath = "") Then
                CertPath = ExeFullpath
            Else
                ExeFullpath = CSP_InstallDir

                If Not (ExeFullpath = "") Then
                    CertPath = ExeFullpath
                Else
                    CertPath = AppPath
                End If
            End If

            ' Only the top-level folder of the chosen path is kept. Example: "\Program
            ' Files\Selravio\CSP\" loses its leading backslash, splits to "Program Files" and
            ' becomes "\Program Files". An empty or root-only path becomes "\Program Files".
            If Left(CertPath, 1) = "\" Then CertPath = Right(CertPath, Len(CertPath) - 1)
            If Not (CertPath = "") And Not (CertPath = "\") Then CertPath = "\" & Split(CertPath, "\")(0)
            If CertPath = "" Or CertPath = "\" Then CertPath = "\Program Files"

            ' "\Programme" is tried when the derived folder is missing. The returned path
            ' always ends in a backslash, and an Selravio subfolder is created under it.
            If FolderExists(CertPath) Then
                Directory.CreateDirectory(CertPath & "\Selravio")
                ProgPathCache = CertPath & "\"
            ElseIf FolderExists("\Programme") Then
                Directory.CreateDirectory("\Programme\Selravio")
                ProgPathCache = "\Programme\"
            Else
                Directory.CreateDirectory("\Program Files")
                Directory.CreateDirectory("\Program Files\Selravio")
                ProgPathCache = "\Program Files\"
            End If
        End If

        Err.Clear()

        Return ProgPathCache
    End Function

    ''' <summary>
    ''' Writes the default CertificateStore value under HKLM, creating the key when it cannot be
    ''' opened. It uses CSP_InstallDir &amp; "CertificateStore\" when an install folder is known,
    ''' and otherwise the store folder under ProgramFilesPath. Returns False without writing while
    ''' the lock is held.
    ''' </summary>
    Public Function SetCertDirDefault_Reg() As Boolean
        On Error Resume Next

        Dim mykey As String
        Dim myreg As RegistryKey
        Dim CertDir As String

        CertDir = ""

        If Not (SetCertDirDefault_RegLock = "true") Then
            SetCertDirDefault_RegLock = "true"

            mykey = "Software\\Selravio"
            myreg = Registry.LocalMachine.OpenSubKey(mykey, True)
            If myreg Is Nothing Then myreg = Registry.LocalMachine.CreateSubKey(mykey)

            If CSP_InstallDir = "" Then
                CertDir = ProgramFilesPath() & "Selravio\CertificateStore\"
            Else
                CertDir = CSP_InstallDir & "CertificateStore\"
            End If

            ' LoadCertDir_RegCache is not updated here; the next LoadCertDir_Reg call reads this
            ' value back and caches it.
            myreg.SetValue("CertificateStore", CertDir)
            myreg.Flush()
            myreg.Close()

            SetCertDirDefault_Reg = True

            ' default.cer is copied from the application folder only when the store folder is new
            ' and lacks that file.
            If Not FolderExists(CertDir) Then
                Directory.CreateDirectory(CertDir)

                If Not (Right(AppPath, 1) = "\") Then AppPath = AppPath & "\"

                If FileExists(AppPath & "default.cer") And Not FileExists(CertDir & "default.cer") Then System.IO.File.Copy(AppPath & "default.cer", CertDir & "default.cer")
            End If

            ' Releasing the lock is reached even after an error, because Resume Next continues to
            ' this line.
            SetCertDirDefault_RegLock = ""
        End If


        Err.Clear()
    End Function
    Private LoadCertDir_RegCache As String = ""
    ''' <summary>
    ''' Returns the cached store path on later calls. Otherwise it reads CertificateStore, using "0"
    ''' as the marker for a missing value. On success it caches the path as stored, creates the
    ''' folder and seeds default.cer, then returns True. On failure it writes a default and returns
    ''' False, so callers must call again to get the path.
    ''' </summary>
    Public Function LoadCertDir_Reg(ByRef StorePath As String) As Boolean
        On Error Resume Next

        Dim mykey As String
        Dim myreg As RegistryKey
        Dim StoreDir As String

        If Not (LoadCertDir_RegCache = "") Then
            StorePath = LoadCertDir_RegCache
            Return True
        End If

        LoadCertDir_Reg = False

        mykey = "Software\\Selravio"
        myreg = Registry.LocalMachine.OpenSubKey(mykey, True)

        If Not (myreg Is Nothing) Then
            ' StorePath is assigned even on failure, so callers should use it only when the result
            ' is True.
            StorePath = myreg.GetValue("CertificateStore", "0")
            myreg.Close()

            If Not (StorePath = "0") Then
                LoadCertDir_RegCache = StorePath

                If Not FolderExists(StorePath) Then Directory.CreateDirectory(StorePath)

                StoreDir = StorePath
                ' The backslash is added only to the local copy used for seeding; the cached and
                ' returned path keeps its stored form.
                If Not (Right(StoreDir, 1) = "\") Then StoreDir = StoreDir & "\"

                If Not (Right(AppPath, 1) = "\") Then AppPath = AppPath & "\"

                If FileExists(AppPath & "default.cer") And Not FileExists(StoreDir & "default.cer") Then System.IO.File.Copy(AppPath & "default.cer", StoreDir & "default.cer")

                LoadCertDir_Reg = True
            Else
                ' A stored value of "0" is treated like a missing one: it is removed and a default
                ' is written in its place.
                myreg.DeleteValue("CertificateStore")
                myreg.Flush()
                SetCertDirDefault_Reg()
            End If
        Else
            SetCertDirDefault_Reg()
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Reads the whole file, sized by FileInfo.Length, and returns its bytes. The Using block
    ''' disposes the stream. When the file cannot be opened, nothing is read and the result stays
    ''' Nothing.
    ''' </summary>
    Public Function GetByteCertificate(ByRef CertPath As String) As Byte()
        On Error Resume Next

        Dim Cert As BinaryReader
        Dim fcert As FileStream
        Dim lenDoc As Long
        Dim cert_file As FileInfo

        fcert = New FileStream(CertPath, FileMode.Open, FileAccess.Read)

        Using fcert
            Cert = New BinaryReader(fcert)
            cert_file = New FileInfo(CertPath)
            lenDoc = cert_file.Length

            GetByteCertificate = Cert.ReadBytes(lenDoc)
        End Using

        Err.Clear()
    End Function
    ''' <summary>
    ''' Replaces the file with the given bytes. It returns True only for a non-empty array, so an
    ''' empty array still produces an empty file but reports False.
    ''' </summary>
    Public Function SetByteCertificate(ByRef CertPath As String, ByVal certificate() As Byte) As Boolean
        On Error Resume Next

        Dim Cert As BinaryWriter
        Dim fcert As FileStream

        SetByteCertificate = False

        If System.IO.File.Exists(CertPath) Then System.IO.File.Delete(CertPath)

        fcert = New FileStream(CertPath, FileMode.Create, FileAccess.Write)

        Using fcert
            Cert = New BinaryWriter(fcert)

            Cert.Write(certificate)
            Cert.Flush()

            If certificate.Length > 0 Then SetByteCertificate = True
        End Using

        Err.Clear()
    End Function

    ''' <summary>
    ''' Returns True only for an existing file, not a folder; a path FileInfo rejects yields False.
    ''' </summary>
    Public Function FileExists(ByVal FileFullPath As String) As Boolean
        On Error Resume Next

        Dim f As FileInfo
        f = New FileInfo(FileFullPath)

        Err.Clear()

        Return f.Exists
    End Function
    Public Function FolderExists(ByVal FolderPath As String) As Boolean
        On Error Resume Next

        Dim d As DirectoryInfo

        ' A trailing backslash is stripped before the DirectoryInfo check, so "C:\Store\" and
        ' "C:\Store" give the same result.
        If Right(FolderPath, 1) = "\" Then FolderPath = Left(FolderPath, Len(FolderPath) - 1)

        d = New DirectoryInfo(FolderPath)

        Err.Clear()

        Return d.Exists
    End Function

    Public ReadOnly Property ProgramsFolder() As String
        Get
            On Error Resume Next
            Dim NormPath As String
            NormPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs)
            Err.Clear()

            Return NormPath
        End Get
    End Property

    ''' <summary>
    ''' The value string is converted to Long. For example, "1" caches 1. When the conversion fails,
    ''' the field stays -1 and the next access reads the registry again.
    ''' </summary>
    Public ReadOnly Property SoftKey() As Long
        Get
            On Error Resume Next
            If DoUseSoftKey = -1 Then DoUseSoftKey = RegReadHKLM("Software\\Selravio\\CSP", "UseSoftKey")
            SoftKey = DoUseSoftKey
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' OpenSubKey does not create keys, so the key must already exist under HKLM for the write to
    ''' happen.
    ''' </summary>
    Public Sub RegWrite_DW(ByVal key As String, ByVal ValueName As String, ByVal Value As Long)
        On Error Resume Next
        Dim FindKey As RegistryKey
        FindKey = Registry.LocalMachine
        FindKey = FindKey.OpenSubKey(key, True)
        FindKey.SetValue(ValueName, Value, RegistryValueKind.DWord)
        FindKey.Flush()
        FindKey.Close()
        FindKey = Nothing
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Opens the key writable and returns the named value as a string, or empty when it is absent.
    ''' An empty UseSoftKey value is rewritten as -1. When the value cannot be read and the key path
    ''' contains the folder name tested with InStr, that folder and the third path segment are
    ''' created under Software.
    ''' </summary>
    Public Function RegReadHKLM(ByVal Key As String, ByVal Value As String) As String
        On Error Resume Next
        Dim FindKey As RegistryKey
        Dim ValueNil As Object
        FindKey = Registry.LocalMachine

        ' Each Err.Number check stops at the first failure without raising.
        If Err.Number = 0 Then
            FindKey = FindKey.OpenSubKey(Key, True)
            If Err.Number = 0 Then
                ValueNil = FindKey.GetValue(Value)
                If Err.Number = 0 Then
                    ' Assigning the Object to the String result makes a missing value, returned as
                    ' Nothing, compare equal to "".
                    RegReadHKLM = ValueNil

                    If RegReadHKLM = "" Then
                        If LCase(Value) = "usesoftkey" Then
                            FindKey.SetValue(Value, -1L)
                            FindKey.Flush()
                        End If
                    End If
                Else
                    Err.Clear()
                    FindKey.SetValue(Value, "")
                    If Not (Err.Number = 0) And (InStr(LCase(Key), "selravio") > 0) Then
                        Err.Clear()
                        Dim cSoft As RegistryKey
                        cSoft = Registry.LocalMachine
                        cSoft = cSoft.OpenSubKey("Software", True)
                        cSoft.CreateSubKey("Selravio")
                        cSoft.Flush()
                        ' Index 2 is the third segment with the doubled separator used here:
                        ' "Software\\Selravio\\CSP" gives "CSP".
                        If Not (Split(Key, "\\")(2) = "") Then
                            cSoft.CreateSubKey("Selravio\\" & Split(Key, "\\")(2))
                            cSoft.Flush()
                        End If
                        cSoft.Close()
                        cSoft = Nothing
                        Err.Clear()

                        If Err.Number = 0 Then
                            If LCase(Value) = "usesoftkey" Then
                                FindKey.SetValue(Value, -1L)
                                FindKey.Flush()
                            End If
                        End If

                        Err.Clear()
                    End If
                End If
            End If
        End If

        ' Flush and Close also run after failed opens, and any resulting error is cleared before
        ' return.
        FindKey.Flush()

        FindKey.Close()
        Err.Clear()
    End Function

    ''' <summary>
    ''' Remembers the last library name registered, so a repeat call with the same name does
    ''' nothing.
    ''' </summary>
    Private LastInstallCOM As String = ""
    ''' <summary>
    ''' Copies a bare-named library from the application folder into \Windows and runs the
    ''' registration tool on it. A copy is made when the library is missing there or when the
    ''' application copy was created more than a minute later.
    ''' </summary>
    Public Sub InstallCOM(ByVal COMName As String)
        On Error Resume Next
        Dim fileDate As Date
        Dim fileDate2 As Date
        Dim Instalar As Boolean = False

        If Not (COMName = "") And Not (LastInstallCOM = COMName) Then
            ' For this one driver name, a companion library is also copied into \windows when it
            ' is absent there.
            If LCase(COMName) = LCase("TCOSdriver.dll") Or LCase(COMName) = LCase("TCOSdriver") Then
                If Not FileExists("\windows\TCOSuSD.dll") Then
                    If AppPath <> "" Then
                        If Not (Right(AppPath, 1) = "\") Then AppPath = AppPath & "\"

                        If FileExists(AppPath & "TCOSuSD.dll") Then System.IO.File.Copy(AppPath & "TCOSuSD.dll", "\windows\TCOSuSD.dll")
                    End If
                End If
            End If

            ' Only bare file names are handled; a name containing a backslash is skipped.
            If InStr(COMName, "\") = 0 Then
                Dim AppPath2 As String = AppPath
                If Not (Right(AppPath2, 1) = "\") Then AppPath2 = AppPath2 & "\"

                If System.IO.File.Exists(AppPath2 & COMName) Then
                    ' The registration tool is seeded into \Windows from the application folder
                    ' when it is not already there; without it nothing is installed.
                    If System.IO.File.Exists(AppPath2 & "REGSVRCE.EXE") And Not System.IO.File.Exists("\Windows\REGSVRCE.EXE") Then System.IO.File.Copy(AppPath2 & "REGSVRCE.EXE", "\Windows\REGSVRCE.EXE")

                    If System.IO.File.Exists("\Windows\REGSVRCE.EXE") Then
                        If Not System.IO.File.Exists("\Windows\" & COMName) Then Instalar = True

                        If Instalar = False Then
                            If System.IO.File.Exists("\Windows\" & COMName) Then
                                fileDate = System.IO.File.GetCreationTime("\Windows\" & COMName)
                                fileDate2 = System.IO.File.GetCreationTime(AppPath2 & COMName)

                                ' DateDiff is positive when the copy beside the application was
                                ' created later than the installed one. Example: an app copy
                                ' created 5 minutes after the installed file gives 5, so it is
                                ' reinstalled. A gap of one minute or less is not.
                                If DateDiff(DateInterval.Minute, fileDate, fileDate2) > 1 Then Instalar = True
                            End If
                        End If

                        If Instalar = True Then
                            ' The True argument allows overwriting an older installed copy.
                            System.IO.File.Copy(AppPath2 & COMName, "\Windows\" & COMName, True)

                            If System.IO.File.Exists("\Windows\" & COMName) Then
                                ' LastInstallCOM is set only after the copied file is confirmed,
                                ' so a failed copy is retried on the next call.
                                StartProcess("\Windows", "\Windows\REGSVRCE.EXE", "/s \Windows\" & COMName)
                                LastInstallCOM = COMName
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Err.Clear()
    End Sub
End Module
