Option Compare Text
''' <summary>
''' Holds the service's shared state as module-level Public members, so every part of the process
''' reads and writes the same values. It also holds constants and native declarations for the scan
''' engine and OS calls, plus helpers for files, hex conversion, encryption and Security Center
''' reporting.
''' </summary>
Module ModuleGral
    ''' <summary>
    ''' Declared without a type, so this is Object and every property and method call on it is
    ''' late-bound; activate and desactivate overwrite it on each call.
    ''' </summary>
    Public oAntiVirusProduct
    ''' <summary>
    ''' Update event codes. The specific failure variants (21, 22, 24, 29) sit in the 20s next to
    ''' the generic failure value 20, and the progress values (40 to 90) come after the start, done
    ''' and none values.
    ''' </summary>
    Public Const BD_UPD_EVENT_UPD_START = 0
    Public Const BD_UPD_EVENT_UPD_DONE = 10
    Public Const BD_UPD_EVENT_UPD_FAILED = 20
    Public Const BD_UPD_EVENT_UPD_FAILED_WITH403 = 21
    Public Const BD_UPD_EVENT_UPD_FAILED_WITH404 = 22
    Public Const BD_UPD_EVENT_UPD_FAILED_CANTCONTOSRV = 24
    Public Const BD_UPD_EVENT_UPD_FAILED_WITH202 = 29
    Public Const BD_UPD_EVENT_UPD_NONE = 30
    Public Const BD_UPD_EVENT_UPD_FILE_BEGIN = 40
    Public Const BD_UPD_EVENT_UPD_FILE_END = 50
    Public Const BD_UPD_EVENT_UPD_TOTAL_UPDATE_SIZE = 60
    Public Const BD_UPD_EVENT_UPD_DOWNLOADED_BYTES = 70
    Public Const BD_UPD_EVENT_UPD_MSG202 = 80
    Public Const BD_UPD_EVENT_UPD_IO_TIMEOUT = 81
    Public Const BD_UPD_EVENT_UPD_NR_FILES_TO_INSTALL = 90


    ''' <summary>
    ''' Used as SizeConst for the fixed-length cFileName buffer in WIN32_FIND_DATA, so that field is
    ''' always 260 characters inline.
    ''' </summary>
    Public Const MAX_PATH = 260
    Public fsInput As System.IO.FileStream
    Public fsOutput As System.IO.FileStream
    Public Const REG_OPTION_BACKUP_RESTORE = 4
    ''' <summary>
    ''' Sixteen bytes (indexes 0 to 15). encripto and decripto pass this array to TextEncryption, so
    ''' it must hold the same contents at encrypt time and at decrypt time or the round trip will
    ''' not match.
    ''' </summary>
    Public bytHash(15) As Byte

    Public Const REG_OPTION_VOLATILE = 1
    Public Const REG_OPTION_NON_VOLATILE = 0
    ''' <summary>
    ''' Returned by value from GetScanAlert and GetMonitorAlert, so the field order and Integer
    ''' widths must stay exactly as the native side lays them out; reordering fields would shift
    ''' every value.
    ''' </summary>
    Public Structure AlertaStruct
        Dim lenObjectstr As Integer
        Dim lenThreadstr As Integer
        Dim ThreadType As Integer
        Dim objecttype As Integer
        Dim ScanResult As Integer
        Dim objectX As Integer
        Dim ThreadInfo As Integer
    End Structure
    Public contadoreventos As Integer
    Public eventosProc As Integer
    Public contadoralertas As Integer
    Public alertaProc As Integer
    Public alerta As AlertaStruct
    Public HiddeRiskBar As Integer
    Public UpdatingB As Boolean
    Public Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure
    Private Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Integer
    End Structure
    ''' <summary>
    ''' The ANSI FindFirstFile and FindNextFile calls fill this structure directly. ByValTStr makes
    ''' both name fields inline character arrays of fixed size, matching the native layout, and
    ''' VBFixedString gives the same widths for VB file I/O.
    ''' </summary>
    Public Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim dwReserved0 As Integer
        Dim dwReserved1 As Integer
        <VBFixedString(MAX_PATH), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Public cFileName As String
        <VBFixedString(14), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternate As String
    End Structure

    ''' <summary>
    ''' Sends the text to an attached debugger through OutputDebugStringA; with no debugger attached
    ''' the call has no visible effect.
    ''' </summary>
    Declare Sub PrintDebug Lib "kernel32" Alias "OutputDebugStringA" (ByVal lpOutputString As String)
    Declare Function InternetGetConnectedState Lib "wininet" (ByVal lpdwFlags As Integer, ByVal dwReserved As Integer) As Boolean
    ''' <summary>
    ''' The caller must pass a String already padded to uSize characters, because the API writes
    ''' into that buffer; the return value is the number of characters written.
    ''' </summary>
    Declare Function GetSystemWow64Directory Lib "kernel32.dll" Alias "GetSystemWow64DirectoryA" (ByVal lpBuffer As String, ByVal uSize As Integer) As Integer
    Declare Function FindFirstFile Lib "kernel32" Alias "FindFirstFileA" (ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Declare Function FindNextFile Lib "kernel32" Alias "FindNextFileA" (ByVal hFindFile As Integer, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Declare Function FindClose Lib "kernel32" (ByVal hFindFile As Integer) As Integer
    Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    Declare Function GetShortPathName Lib "kernel32" Alias "GetShortPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal lBuffer As Integer) As Integer
    Declare Function MoveFileEx Lib "kernel32" Alias "MoveFileExA" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' The alias calls GetSystemDirectoryA despite the declared name, so the buffer receives the
    ''' system directory, not the Windows directory.
    ''' </summary>
    Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

    Public waitvar As Boolean
    Public UpdateError As Integer
    Public UpdOnRow As Integer
    Public UpdOnRowError As Integer
    Public engineup As Integer
    Public LastPatch As String
    ''' <summary>
    ''' All three names are Integer, because a single As clause in a VB.NET Dim list applies to
    ''' every preceding name.
    ''' </summary>
    Public pID, SID, CID As Integer
    Public NoActiv, Code As String
    Public ActMonitor As Integer
    Public idioma As Integer
    Public RegRes As Integer
    ''' <summary>
    ''' Address of the activation server that writereg asks; it points at this machine, where the
    ''' stand-in under stubs/activation answers.
    ''' </summary>
    Public ActivServer As String = "127.0.0.1"
    Public ActivPort As Integer = 8370
    Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    ''' <summary>
    ''' GetExitCodeProcess reports this value as the exit code while the process is still running. A
    ''' handle opened with PROCESS_QUERY_INFORMATION is enough to make that query.
    ''' </summary>
    Public Const STILL_ACTIVE = &H103
    Public Const PROCESS_QUERY_INFORMATION = 1024
    Public Const MOVEFILE_REPLACE_EXISTING = 1
    Public Const MOVEFILE_COPY_ALLOWED = 2
    Public Const MOVEFILE_DELAY_UNTIL_REBOOT = 4
    ''' <summary>
    ''' Equals MOVEFILE_DELAY_UNTIL_REBOOT (4) Or MOVEFILE_REPLACE_EXISTING (1): the move waits for
    ''' the next reboot and replaces any existing target.
    ''' </summary>
    Public Const MOVEFILE_DELAY_AND_REPLACE = 5
    Declare Function RegCloseKey Lib "advapi32.dll" (ByVal HKey As Long) As Long
    Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" (ByVal HKey As Long, ByVal lpSubKey As String) As Long
    Declare Function RegCreateKeyEx Lib "advapi32.dll" Alias "RegCreateKeyExA" (ByVal HKey As Long, ByVal lpSubKey As String, ByVal Reserved As Long, ByVal lpClass As String, ByVal dwOptions As Long, ByVal samDesired As Long, ByVal lpSecurityAttributes As Integer, ByVal phkResult As Long, ByVal lpdwDisposition As Long) As Long
    Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal HKey As Long, ByVal lpSubKey As String, ByVal Reserved As Long, ByVal samDesired As Long, ByVal phkResult As Long) As Long
    Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal HKey As Long, ByVal lpValueName As String, ByVal Reserved As Long, ByVal dwType As Long, ByVal lpData As Integer, ByVal cbData As Long) As Long
    Public Enum hKeyNames
        ''' <summary>
        ''' These literals do not fit a positive Integer, so as the enum's Integer base they are
        ''' negative values that keep the same bit pattern as the native handle constants.
        ''' </summary>
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
        HKEY_CURRENT_CONFIG = &H80000005
    End Enum

    ' Tipos de acceso
    Public Const STANDARD_RIGHTS_ALL = &H1F0000
    Public Const SYNCHRONIZE = &H100000
    Public Const READ_CONTROL = &H20000
    Public Const STANDARD_RIGHTS_READ = (READ_CONTROL)

    ' Claves de Registro
    Public Const STANDARD_RIGHTS_WRITE = (READ_CONTROL)
    Public Const KEY_CREATE_LINK = &H20
    Public Const KEY_CREATE_SUB_KEY = &H4
    Public Const KEY_ENUMERATE_SUB_KEYS = &H8
    Public Const KEY_NOTIFY = &H10
    Public Const KEY_QUERY_VALUE = &H1
    Public Const KEY_SET_VALUE = &H2
    ''' <summary>
    ''' (&amp;H20000 Or &amp;H1 Or &amp;H8 Or &amp;H10) And Not &amp;H100000 gives
    ''' &amp;H20019. Clearing SYNCHRONIZE has no effect here because none of the ORed rights include
    ''' it.
    ''' </summary>
    Public Const KEY_READ = ((STANDARD_RIGHTS_READ Or KEY_QUERY_VALUE Or KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY) And (Not SYNCHRONIZE))
    ''' <summary>
    ''' &amp;H20000 Or &amp;H2 Or &amp;H4 gives &amp;H20006.
    ''' </summary>
    Public Const KEY_WRITE = ((STANDARD_RIGHTS_WRITE Or KEY_SET_VALUE Or KEY_CREATE_SUB_KEY) And (Not SYNCHRONIZE))
    ''' <summary>
    ''' Identical to KEY_READ, because KEY_READ already has the SYNCHRONIZE bit clear.
    ''' </summary>
    Public Const KEY_EXECUTE = ((KEY_READ) And (Not SYNCHRONIZE))
    ''' <summary>
    ''' &amp;H1F0000 Or &amp;H3F gives &amp;H1F003F, and masking out SYNCHRONIZE
    ''' (&amp;H100000) leaves &amp;HF003F.
    ''' </summary>
    Public Const KEY_ALL_ACCESS = ((STANDARD_RIGHTS_ALL Or KEY_QUERY_VALUE Or KEY_SET_VALUE Or KEY_CREATE_SUB_KEY Or KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY Or KEY_CREATE_LINK) And (Not SYNCHRONIZE))

    ' Tipo de Datos en el Registro
    Public Const REG_DWORD = 4
    Public Const REG_NONE = (0)
    Public Const REG_SZ = (1)
    Public Const REG_EXPAND_SZ = (2)
    Public Const REG_BINARY = (3)
    ''' <summary>
    ''' Same value as REG_DWORD, so the two names can be used interchangeably.
    ''' </summary>
    Public Const REG_DWORD_LITTLE_ENDIAN = (4)
    Public Const REG_DWORD_BIG_ENDIAN = (5)
    Public Const REG_LINK = (6)
    Public Const REG_MULTI_SZ = (7)
    Public Const REG_RESOURCE_LIST = (8)
    Public Const REG_FULL_RESOURCE_DESCRIPTOR = (9)
    Public Const REG_RESOURCE_REQUIREMENTS_LIST = (10)

    Public UserNameT, PassPhraseT, strBuf, NoSerieT, diadeSemana, fechainicioT, fechafinalT, hora, emailT As String

    ''' <summary>
    ''' The first four names share the As Long and are Long; diadelmes and planificador are Integer.
    ''' </summary>
    Public ArchiveScan, MailboxScan, DeepScan, PacketScan As Long, diadelmes, planificador As Integer
    Public UserName, SerialVol, NoSerie, fechainicio, fechafinal, QuarenteneFolder, email As String
    Public DeleteFilesAfter, NotTryClean As Integer

    Public Updatingflag As Integer '0 no hay actualizacion, 1 primero actualiza, 2 segundo actualiza 
    Public Loadingflag As Boolean  'ya cargo todo
    Public UpdateProxy As Integer 'Proxy desactivado o activado
    Public IPProxy, PortProxy, DomainProxy, UserNameProxy, PasswordProxy As String
    Public caduced As Boolean
    Public flagpaused As Boolean
    Public Enum ScanRes
        vseScanResultNone = 0
        vseScanResultNotScanned = 1
        vseScanResultDamaged = 2
        vseScanResultEncrypted = 3
        vseScanResultUnsupportedType = 4
        vseScanResultMaximumArchiveDepth = 5
        vseScanResultFound = 6
        vseScanResultDisinfected = 7
        vseScanResultDeleted = 8
        vseScanResultPendingDelete = 9
        vseScanResultDisinfectionFailed = 10
        vseScanResultDeleteFailed = 11
        vseScanResultDeleteUnsafe = 12
        vseScanResultError = 13
        vseScanResultNoOpen = 14
        vseScanResultQuarantined = 15
        vseScanResultQuarantineFailed = 16
    End Enum
    ''' <summary>
    ''' Members 0 to 16 carry the same values as ScanRes. The two extra members at 2000 and 2001 sit
    ''' far above that range, so they cannot collide with any of those values.
    ''' </summary>
    Public Enum ScanResValue
        vseScanResultNone = 0
        vseScanResultNotScanned = 1
        vseScanResultDamaged = 2
        vseScanResultEncrypted = 3
        vseScanResultUnsupportedType = 4
        vseScanResultMaximumArchiveDepth = 5
        vseScanResultFound = 6
        vseScanResultDisinfected = 7
        vseScanResultDeleted = 8
        vseScanResultPendingDelete = 9
        vseScanResultDisinfectionFailed = 10
        vseScanResultDeleteFailed = 11
        vseScanResultDeleteUnsafe = 12
        vseScanResultError = 13
        vseScanResultNoOpen = 14
        vseScanResultQuarantined = 15
        vseScanResultQuarantineFailed = 16
        '-----------custome --------------
        OBJECT_STATUS_ULTRADEL = 2000
        OBJECT_STATUS_BOOTDEL = 2001
    End Enum
    '                                   Setup
    Public PassPhrase, lastscan, UpdateFrom, OtherLocation, DatabaseSource As String
    Public AutomaticUpdade, NotUpdates, RealtimeType, OndemmandType As Integer
    Public Enum CryptoAction
        ActionEncrypt = 1
        ActionDecrypt = 2
    End Enum
    'tipos de objetos que el escaneador puede devovler , porque son objetos binarios ademas de arhivos
    Public Const OBJECT_TYPE_FILE = 0
    Public Const OBJECT_TYPE_BOOT_SECTOR = 1
    Public Const OBJECT_TYPE_PROCESS = 2
    Public Const OBJECT_TYPE_REGISTRY_KEY = 3
    Public Const OBJECT_TYPE_COOKIE = 4
    Public Const OBJECT_TYPE_MIME_MESSAGE = 5
    Public Const OBJECT_TYPE_STREAM = 6

    Public Const OBJECT_STATUS_SCAN_FAILED = 0
    Public Const OBJECT_STATUS_CLEAN = 1
    Public Const OBJECT_STATUS_DISINFECTED = 2
    Public Const OBJECT_STATUS_INFECTED = 3
    Public Const OBJECT_STATUS_SUSPICIOUS = 4
    Public Const OBJECT_STATUS_DELETED = 5
    Public Const OBJECT_STATUS_MOVED = 6
    Public Const OBJECT_STATUS_HIDDEN = 7
    Public Const OBJECT_STATUS_UPDATEFAILED = 8
    Public Const OBJECT_STATUS_DELETED_REBOOT = 9
    ' Documento protegido por contrasena
    Public Const OBJECT_STATUS_PASSWORD_PROTECTED = 10
    Public Const OBJECT_STATUS_MOVED_REBOOT = 11

    Public Const THREAT_TYPE_VIRUS = 0
    Public Const THREAT_TYPE_SPYWARE = 1
    Public Const THREAT_TYPE_ADWARE = 2
    Public Const THREAT_TYPE_SPAM = 3
    Public Const THREAT_TYPE_ROOTKIT = 4
    Public Const THREAT_TYPE_DIALER = 5
    Public Const THREAT_TYPE_APP = 6
    ' expresion exagerada
    Public Const THREAT_TYPE_ARCHBOMB = 7
    'Prioridad de escaneo
    Public Const PRIORITY_NORMAL = 0
    Public Const PRIORITY_BELOW_NORMAL = 1
    Public Const PRIORITY_LOW = 2
    Public Const PRIORITY_ABOVE_NORMAL = 3
    Public Const PRIORITY_HIGH = 4
    '  Acciones posibles a realizar por el escaneador por comando
    Public Const SCAN_ACTION_DEFAULT = 0
    Public Const SCAN_ACTION_NONE = 1
    Public Const SCAN_ACTION_ABORT = 2
    Public Const SCAN_ACTION_DISINFECT = 3
    Public Const SCAN_ACTION_RENAME = 4
    Public Const SCAN_ACTION_DELETE = 5
    Public Const SCAN_ACTION_QUAR_COPY = 6
    Public Const SCAN_ACTION_QUAR_MOVE = 7
    Public Const SCAN_ACTION_QUAR_COPY_ARCH = 8
    Public Const SCAN_ACTION_QUAR_MOVE_ARCH = 9
    Public Const SCAN_ACTION_DISINFECT_ONLY = 10
    Public Const ACTION_Cuarentene = 99

    Public Const RKAPI_SCAN_FILES = 1
    Public Const RKAPI_SCAN_PROCESSES = 2

    ' Options ID for RKAPI_scan_control().
    Public Const optScanPacked = 25
    Public Const optScanArchives = 26
    Public Const optScanEmail = 27
    Public Const optDeepScan = 87
    Public Const optMaxArchiveFileSize = 71
    Public Const optStopScan = 56
    Public Const optSmartScan = 4078
    Public Const optUpdateEngines = 4077
    Public Const optScanSys = 76
    Public Const optScanProc = 80
    Public Const optScanCookies = 78
    Public Const optScanReg = 79

    ''' <summary>
    ''' Declare Unicode marshals String and StringBuilder arguments as UTF-16. Each StringBuilder
    ''' must be created with enough capacity before the call, because the native function writes its
    ''' text into that buffer.
    ''' </summary>
    Declare Unicode Function GetLastUpdateW Lib "monitor.dll" (ByVal Vstr As System.Text.StringBuilder) As Integer
    Declare Unicode Function GetScanName Lib "monitor.dll" (ByVal NumAlert As Integer, ByVal Vstr As System.Text.StringBuilder) As Integer
    Declare Unicode Function GetScanThread Lib "monitor.dll" (ByVal NumAlert As Integer, ByVal Vstr As System.Text.StringBuilder) As Integer
    Declare Unicode Function GetAlertThread Lib "monitor.dll" (ByVal NumAlert As Integer, ByVal Vstr As System.Text.StringBuilder) As Integer
    Declare Unicode Function GetAlertName Lib "monitor.dll" (ByVal NumAlert As Integer, ByVal Vstr As System.Text.StringBuilder) As Integer
    Declare Unicode Function LoadEngine Lib "monitor.dll" (ByVal Path As String) As Integer
    ''' <summary>
    ''' Declares without Unicode marshal strings as ANSI; these take no strings or only integers, so
    ''' the character set does not matter for them.
    ''' </summary>
    Declare Function UnLoadEngine Lib "monitor.dll" () As Integer
    ''' <summary>
    ''' Returns the structure by value, so its layout must match ScanFileStruct field for field; the
    ''' module-level ScanResult field has the same type to hold such a result.
    ''' </summary>
    Declare Unicode Function ScanFile Lib "monitor.dll" (ByVal val As String) As ScanFileStruct
    Declare Function GetSigns Lib "monitor.dll" () As Integer
    Declare Function GetScanAlert Lib "monitor.dll" (Value As Integer) As AlertaStruct
    Declare Function LoadMonitor Lib "monitor.dll" () As Integer
    Declare Function UnLoadMonitor Lib "monitor.dll" () As Integer
    Declare Function AskTotal Lib "monitor.dll" () As Integer
    Declare Function AskAlerts Lib "monitor.dll" () As Integer
    Declare Function SetArchives Lib "monitor.dll" (ByVal OnOff As Integer) As Integer
    Declare Unicode Function ScanFileAction Lib "monitor.dll" (ByVal ObjectName As String, ByVal PerformAccion As Integer) As ScanFileStruct
    ''' <summary>
    ''' Four sequential Integers. Changing the order or the types breaks every call that returns
    ''' this structure from the native engine.
    ''' </summary>
    Public Structure ScanFileStruct
        Dim scanStatus As Integer
        Dim threatType As Integer
        Dim alertas As Integer
        Dim objecttype As Integer
    End Structure
    Public ScanResult As ScanFileStruct
    Declare Function GetMonitorAlert Lib "monitor.dll" (ByVal Value As Integer) As AlertaStruct
    Declare Unicode Function AddListZone Lib "monitor.dll" (ByVal val As String) As Integer
    Declare Unicode Function SearchZone Lib "monitor.dll" (ByVal val As String) As Integer
    Declare Function SetGUIID Lib "monitor.dll" (ByVal val As Integer) As Integer
    Declare Function ReLoad Lib "monitor.dll" () As Integer
    ''' <summary>
    ''' Binds the native export named Update under the name UpdateA; both definition paths are
    ''' passed as UTF-16 strings.
    ''' </summary>
    Declare Unicode Function UpdateA Lib "monitor.dll" Alias "Update" (ByVal path_to_antiviri_def As String, ByVal path_to_aivsecon_def As String) As Integer
    Declare Function SetCurrentDirectory Lib "kernel32" Alias "SetCurrentDirectoryA" (ByVal lpPathName As String) As Integer
    ''' <summary>
    ''' Converts a long path to its short form through GetShortPathName, using a 165-character
    ''' null-filled buffer. The API returns how many characters it copied, so Left keeps exactly
    ''' those and drops the trailing nulls; a failed call returns 0 and gives an empty string. For
    ''' example, a short form of 11 characters returns 11, and the result is those 11 characters.
    ''' </summary>
    Function GetShortPath(ByVal strFileName As String) As String
        Dim lRetVal As Long, sShortPath As String
        ' Set up buffer area for API function call return 
        sShortPath = New String(Chr(0), 164 + 1)
        ' Call the function, passing the directory info. of 
        ' the "long" path, a buffer to receive the short path name, 
        ' and the buffer length. 
        lRetVal = GetShortPathName(strFileName, sShortPath, Len(sShortPath))
        ' If an error occurs, exit; otherwise strip the extra
        ' trailing characters from the passed buffer and use 
        ' as the function return value.
        GetShortPath = Left(sShortPath, lRetVal)
    End Function

    ''' <summary>
    ''' Adds one line to Zlist.dll in the application folder; OpenMode.Append creates the file if it
    ''' is missing. The return is 1 on success and -1 if any step raises an error.
    ''' </summary>
    Public Function WriteZoneAppend(ByVal txt As String) As Long
        On Error GoTo errhandler
        Dim fic As Integer
        ' FreeFile hands out a file number not currently open, so this handle cannot clash with
        ' other open VB file handles.
        fic = FreeFile
        FileOpen(fic, My.Application.Info.DirectoryPath & "\Zlist.dll", OpenMode.Append)
        PrintLine(fic, txt)
        FileClose(fic)
        WriteZoneAppend = 1
        Exit Function
errhandler:
        WriteZoneAppend = -1
    End Function
    ''' <summary>
    ''' Same as WriteZoneAppend, except that OpenMode.Output truncates the file, so afterwards
    ''' Zlist.dll holds only this one line. To rebuild the list from scratch, send the first entry
    ''' here and later ones through WriteZoneAppend.
    ''' </summary>
    Public Function WriteZone(ByVal txt As String) As Long
        On Error GoTo errhandler
        Dim fic As Integer
        fic = FreeFile
        FileOpen(fic, My.Application.Info.DirectoryPath & "\Zlist.dll", OpenMode.Output)
        PrintLine(fic, txt)
        FileClose(fic)
        WriteZone = 1
        Exit Function
errhandler:
        WriteZone = -1
    End Function
    ''' <summary>
    ''' Loads the zone list that WriteZone and WriteZoneAppend keep in Zlist.dll into the engine,
    ''' one AddListZone per non-empty line. With no Zlist.dll there is nothing to load.
    ''' </summary>
    Public Sub LoadZone()
        On Error GoTo errhandler
        Dim fic As Integer, txt As String
        If Not My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\Zlist.dll") Then Exit Sub
        fic = FreeFile
        FileOpen(fic, My.Application.Info.DirectoryPath & "\Zlist.dll", OpenMode.Input)
        Do While Not EOF(fic)
            txt = LineInput(fic)
            If txt <> "" Then AddListZone(txt)
        Loop
        FileClose(fic)
        Exit Sub
errhandler:
        FileClose(fic)
    End Sub
    ''' <summary>
    ''' Loads the engine from the program folder. Loadingflag is True only while loading, so a
    ''' second start waits for this one; engineup is 0 when the engine is up and -1 when the
    ''' engine could not be loaded at all.
    ''' </summary>
    Public Sub LoaderSub()
        On Error GoTo errhandler
        Loadingflag = True
        engineup = LoadEngine(My.Application.Info.DirectoryPath)
        Loadingflag = False
        Exit Sub
errhandler:
        engineup = -1
        Loadingflag = False
    End Sub
    ''' <summary>
    ''' Deletes the file now, clearing a read-only attribute first; a file that cannot be deleted
    ''' stays where it is, and the caller checks for it afterwards.
    ''' </summary>
    Public Sub ultradelete(ByVal Path As String)
        On Error Resume Next
        SetAttr(Path, FileAttribute.Normal)
        System.IO.File.Delete(Path)
    End Sub
    ''' <summary>
    ''' Asks Windows to delete the file at the next reboot: MoveFileEx with no new name and
    ''' MOVEFILE_DELAY_UNTIL_REBOOT. Like the caller, it does not wait for an answer.
    ''' </summary>
    Public Sub DestroyOnReboot(ByVal Path As String)
        On Error Resume Next
        MoveFileEx(Path, vbNullString, MOVEFILE_DELAY_UNTIL_REBOOT)
    End Sub
    ''' <summary>
    ''' Appends one line to the service's logbook, LogBook.log in the application folder: the time,
    ''' the message and the event, separated by "|".
    ''' </summary>
    Public Sub AddEvent(ByVal Mensaje As String, ByVal Evento As String)
        On Error GoTo errhandler
        Dim fic As Integer
        fic = FreeFile
        FileOpen(fic, My.Application.Info.DirectoryPath & "\LogBook.log", OpenMode.Append)
        PrintLine(fic, Format(Now, "dd/MM/yyyy HH:mm:ss") & "|" & Mensaje & "|" & Evento)
        FileClose(fic)
        Exit Sub
errhandler:
        FileClose(fic)
    End Sub
    ''' <summary>
    ''' Keeps the GUI's scan-window settings, as the GUI sends them, in CnfWdns.cnf in the
    ''' application folder; each call replaces the previous ones.
    ''' </summary>
    Public Sub writeCnfWdns(ByVal txt As String)
        On Error GoTo errhandler
        Dim fic As Integer
        fic = FreeFile
        FileOpen(fic, My.Application.Info.DirectoryPath & "\CnfWdns.cnf", OpenMode.Output)
        PrintLine(fic, txt)
        FileClose(fic)
        Exit Sub
errhandler:
        FileClose(fic)
    End Sub
    ''' <summary>
    ''' Keeps the GUI's last-scan text in lastscan and in LastScan.log in the application folder.
    ''' </summary>
    Public Sub writeLastScan(ByVal txt As String)
        On Error GoTo errhandler
        Dim fic As Integer
        lastscan = txt
        fic = FreeFile
        FileOpen(fic, My.Application.Info.DirectoryPath & "\LastScan.log", OpenMode.Output)
        PrintLine(fic, txt)
        FileClose(fic)
        Exit Sub
errhandler:
        FileClose(fic)
    End Sub
    ''' <summary>
    ''' Encrypts with a TextEncryption built from the module-level bytHash, then turns the cipher
    ''' bytes into uppercase hex text so the result can be stored as a plain string. decripto
    ''' reverses this path.
    ''' </summary>
    Public Function encripto(ByVal strdata As String) As String
        Dim bytCipherText() As Byte
        Dim objTextEncryption As TextEncryption
        objTextEncryption = New TextEncryption(bytHash)

        bytCipherText = objTextEncryption.Encrypt(strdata)

        encripto = BinaryToHex(bytCipherText)
    End Function
    ''' <summary>
    ''' The inverse of encripto: the hex text becomes bytes through HexToBinary and is then
    ''' decrypted with a TextEncryption built from the same bytHash. The input must be hex produced
    ''' by encripto with matching bytHash contents.
    ''' </summary>
    Public Function decripto(ByVal strdata As String) As String
        Dim bytCipherText() As Byte
        Dim objTextEncryption As TextEncryption
        objTextEncryption = New TextEncryption(bytHash)

        bytCipherText = HexToBinary(strdata)
        decripto = objTextEncryption.Decrypt(bytCipherText)
    End Function
    ''' <summary>
    ''' Takes Object so any value can be passed. Only arrays pass the VarType test; anything else
    ''' returns an empty string, and an empty array also gives an empty string because UBound is -1
    ''' and the loop never runs.
    ''' </summary>
    Public Function BinaryToHex(ByRef vaBinaryValue As Object) As String

        Dim iLoop As Long
        Dim sHex As String
        Dim sTemp As String

        Const ncTwoCharacters As Short = 2

        sTemp = ""

        If (VarType(vaBinaryValue) And VariantType.Array) = VariantType.Array Then
            For iLoop = 0 To UBound(vaBinaryValue)
                ' Hex of a byte gives one or two digits, so single digits get a leading zero to
                ' keep each byte at exactly two characters. For example, bytes 10 and 255 become
                ' "0AFF".
                sHex = Hex(CInt(vaBinaryValue(iLoop)))
                If Len(sHex) = 1 Then sHex = "0" & sHex
                sTemp = sTemp & Left(sHex, ncTwoCharacters)
            Next iLoop
        End If

        BinaryToHex = sTemp

    End Function

    ''' <summary>
    ''' Expects an even number of hex digits, as BinaryToHex produces. Each pair becomes one byte,
    ''' so "0AFF" has length 4, the upper bound is 4/2-1 = 1, and the result is {10, 255}. An empty
    ''' string gives a zero-length array.
    ''' </summary>
    Public Function HexToBinary(ByRef sHexValue As String) As Byte()

        Dim iLoop As Long
        Dim abytBinaryData() As Byte

        ' Redimension the binary array
        ReDim abytBinaryData((Len(sHexValue) / 2) - 1)

        'Populate the binary array with data from hex value
        For iLoop = 0 To Len(sHexValue) - 1 Step 2
            ' Val parses the two digits as a hex literal; for iLoop 2, "FF" goes to index 2/2 = 1
            ' as 255.
            abytBinaryData((iLoop / 2)) = CByte(Val("&H" & sHexValue.Substring(iLoop, 2)))
        Next iLoop

        HexToBinary = abytBinaryData
    End Function

    ''' <summary>
    ''' Derives a 32-byte key from the password: each character's ANSI code becomes one byte, that
    ''' byte array is hashed with SHA-512 (64 bytes), and the first 32 bytes (indexes 0 to &amp;H1F)
    ''' are kept. The same password always yields the same key.
    ''' </summary>
    Public Function CreateKey(ByVal strPassword As String) As Byte()

        Dim strTemp() As Char
        Dim intLength, iLoop As Integer
        Dim bytTemp() As Byte
        Dim bytKey() As Byte

        ' Convert password into byte array
        strTemp = strPassword.ToCharArray
        ' GetUpperBound returns the length minus one, so ReDim with it gives exactly one byte per
        ' character.
        intLength = strTemp.GetUpperBound(0)
        ReDim bytTemp(intLength)
        For iLoop = 0 To intLength
            bytTemp(iLoop) = Asc(strTemp(iLoop))
        Next

        ' Generate hash value from password byte array. As we
        ' using Rijndael, the key should be 256-bits (32-bytes) 
        ' in length.
        Dim objHashAlg As New System.Security.Cryptography.SHA512Managed
        ' This local bytHash is separate from the module-level field of the same name and shadows
        ' it inside this function.
        Dim bytHash() As Byte = objHashAlg.ComputeHash(bytTemp)
        ReDim bytKey(0 To &H1F)
        For iLoop = 0 To &H1F
            bytKey(iLoop) = bytHash(iLoop)
        Next

        CreateKey = bytKey

    End Function

    ''' <summary>
    ''' Uses the same password-to-bytes and SHA-512 steps as CreateKey, but takes bytes &amp;H20 to
    ''' &amp;H2F (32 to 47) of the hash. The 16-byte IV therefore never overlaps the key bytes 0 to
    ''' 31 from the same password.
    ''' </summary>
    Public Function CreateIV(ByVal strPassword As String) As Byte()

        Dim strTemp() As Char
        Dim intLength, iLoop As Integer
        Dim bytTemp() As Byte
        Dim bytIV() As Byte

        ' Convert password into byte array
        strTemp = strPassword.ToCharArray
        intLength = strTemp.GetUpperBound(0)
        ReDim bytTemp(intLength)
        For iLoop = 0 To intLength
            bytTemp(iLoop) = Asc(strTemp(iLoop))
        Next

        ' Generate hash value from password byte array. As we
        ' using Rijndael, the IV key should be 128-bits or 256-bits
        ' in length. In this instance, we are generating it as
        ' 128-bits
        Dim objHashAlg As New System.Security.Cryptography.SHA512Managed
        Dim bytHash() As Byte = objHashAlg.ComputeHash(bytTemp)
        ReDim bytIV(0 To &HF)
        For iLoop = &H20 To &H2F
            ' Subtracting &H20 shifts the hash indexes 32 to 47 onto IV indexes 0 to 15.
            bytIV(iLoop - &H20) = bytHash(iLoop)
        Next
        CreateIV = bytIV

    End Function
    ''' <summary>
    ''' Reports the product to Windows Security Center as up to date with on-access scanning
    ''' enabled. It spawns a new AntiVirusProduct instance in the root\SecurityCenter WMI namespace,
    ''' fills its properties, and writes it with Put_.
    ''' </summary>
    Public Sub activate()
        oAntiVirusProduct = GetObject("winmgmts:{impersonationLevel=impersonate}!\\.\root\SecurityCenter:AntiVirusProduct").Spawninstance_()
        ' Both activate and desactivate write the same instanceGuid, so they set the state of one
        ' Security Center entry instead of creating separate ones.
        oAntiVirusProduct.instanceGuid = "{385C2AD3-E043-4696-9BD2-961867F4734F}"
        oAntiVirusProduct.DisplayName = "ZalriRa Antivirus 4"
        oAntiVirusProduct.productUptoDate = True
        oAntiVirusProduct.onAccessScanningEnabled = True
        oAntiVirusProduct.Put_()
    End Sub
    ''' <summary>
    ''' Mirror of activate that writes the same entry with productUptoDate and
    ''' onAccessScanningEnabled both False, so Security Center shows the product as out of date and
    ''' not scanning on access.
    ''' </summary>
    Public Sub desactivate()
        oAntiVirusProduct = GetObject("winmgmts:{impersonationLevel=impersonate}!\\.\root\SecurityCenter:AntiVirusProduct").Spawninstance_()
        oAntiVirusProduct.instanceGuid = "{385C2AD3-E043-4696-9BD2-961867F4734F}"
        oAntiVirusProduct.DisplayName = "ZalriRa Antivirus 4"
        oAntiVirusProduct.productUptoDate = False
        oAntiVirusProduct.onAccessScanningEnabled = False
        oAntiVirusProduct.Put_()
    End Sub

End Module
