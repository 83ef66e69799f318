' Wraps the WinINet FTP API in module-level procedures that share one internet handle and one FTP
' session handle. FtpConnectServer must run first because it opens both handles. Every other
' public procedure raises error 9999 while lngInternetOpen is still zero. Otherwise it calls
' WinINet on lngInternetConnect and treats a zero return as failure, passing Err.LastDllError to
' SetErrAndRaise. FtpLs and FtpDir walk the current remote directory with FtpFindFirstFile and
' InternetFindNextFile and return one string per entry. Each public procedure's handler follows
' the same pattern: ErrorSave copies Err, any cleanup runs, and ErrorRaise re-raises the saved
' error to the caller.
Imports System.Runtime.InteropServices

Public Partial Module FtpNative
#Region " Declarations "
    ''' <summary>
    ''' Error code that the directory walks treat as a normal end of listing rather than a failure,
    ''' both when the first lookup finds nothing and when the next-entry call runs out.
    ''' </summary>
    Private Const ERROR_NO_MORE_FILES As Integer = 18
    Private Const ERROR_INTERNET_EXTENDED_ERROR As Integer = 12003
    Private Const FILE_ATTRIBUTE_READONLY = &H1
    Private Const FILE_ATTRIBUTE_HIDDEN = &H2
    Private Const FILE_ATTRIBUTE_SYSTEM = &H4
    ''' <summary>
    ''' Bit tested in dwFileAttributes to decide whether a listed entry gets a trailing "/".
    ''' </summary>
    Private Const FILE_ATTRIBUTE_DIRECTORY = &H10
    Private Const FILE_ATTRIBUTE_ARCHIVE = &H20
    Private Const FILE_ATTRIBUTE_NORMAL = &H80
    Private Const FILE_ATTRIBUTE_TEMPORARY = &H100
    Private Const FILE_ATTRIBUTE_COMPRESSED = &H800
    Private Const FILE_ATTRIBUTE_OFFLINE = &H1000
    Private Const FORMAT_MESSAGE_ALLOCATE_BUFFER = &H100
    Private Const FORMAT_MESSAGE_ARGUMENT_ARRAY = &H2000
    Private Const FORMAT_MESSAGE_FROM_HMODULE = &H800
    Private Const FORMAT_MESSAGE_FROM_STRING = &H400
    Private Const FORMAT_MESSAGE_FROM_SYSTEM = &H1000
    Private Const FORMAT_MESSAGE_IGNORE_INSERTS = &H200
    Private Const FORMAT_MESSAGE_MAX_WIDTH_MASK = &HFF
    ''' <summary>
    ''' Transfer-type values; FtpGet and FtpPut choose exactly one of these from their Boolean
    ''' argument.
    ''' </summary>
    Private Const FTP_TRANSFER_TYPE_BINARY = &H2
    Private Const FTP_TRANSFER_TYPE_ASCII = &H1
    ''' <summary>
    ''' ORed into the download flags so FtpGetFile fetches from the server instead of reusing a
    ''' cached copy.
    ''' </summary>
    Private Const INTERNET_FLAG_RELOAD = &H80000000
    Private Const INTERNET_FLAG_KEEP_CONNECTION = &H400000
    Private Const INTERNET_FLAG_MULTIPART = &H200000
    ''' <summary>
    ''' Only connection flag that FtpConnectServer sets, and only when passive mode is requested;
    ''' otherwise the flags stay 0.
    ''' </summary>
    Private Const INTERNET_FLAG_PASSIVE = &H8000000
    Private Const INTERNET_OPEN_TYPE_PRECONFIG = 0   ' use registry configuration
    Private Const INTERNET_OPEN_TYPE_DIRECT = 1    ' direct to net
    Private Const INTERNET_OPEN_TYPE_PROXY = 3     ' via named proxy
    Private Const INTERNET_INVALID_PORT_NUMBER = 0   ' use the protocol-specific default
    Private Const INTERNET_SERVICE_FTP = 1
    Private Const INTERNET_SERVICE_GOPHER = 2
    Private Const INTERNET_SERVICE_HTTP = 3
    Private Const LOAD_IGNORE_CODE_AUTHZ_LEVEL = &H10
    Private Const LOAD_LIBRARY_AS_DATAFILE = &H2
    Private Const LOAD_LIBRARY_AS_DATAFILE_EXCLUSIVE = &H40
    Private Const LOAD_LIBRARY_AS_IMAGE_RESOURCE = &H20
    Private Const LOAD_WITH_ALTERED_SEARCH_PATH = &H8
    ''' <summary>
    ''' Size in characters of the name buffers: the cFileName field and the FtpPwd buffer.
    ''' </summary>
    Private Const MAX_PATH = 260
    ''' <summary>
    ''' Used as the Err.Source of the "not connected" errors raised by the guards.
    ''' </summary>
    Private Const SourceFile = "modFtp"
    ''' <summary>
    ''' These Declare entries bind the ANSI "A" exports, so String arguments travel as single-byte
    ''' text. Handle-returning calls give zero on failure, and BOOL-returning calls give zero on
    ''' failure.
    ''' </summary>
    Private Declare Function InternetOpen Lib "wininet.dll" Alias "InternetOpenA" (ByVal sAgent As String, ByVal lAccessType As Integer, ByVal sProxyName As String, ByVal sProxyBypass As String, ByVal lFlags As Integer) As Integer
    Private Declare Function InternetConnect Lib "wininet.dll" Alias "InternetConnectA" (ByVal hInternetSession As Integer, ByVal sServerName As String, ByVal nServerPort As Integer, ByVal sUsername As String, ByVal sPassword As String, ByVal lService As Integer, ByVal lFlags As Integer, ByVal lContext As Integer) As Integer
    Private Declare Function InternetCloseHandle Lib "wininet.dll" (ByVal hInet As Integer) As Integer
    Private Declare Function FtpSetCurrentDirectory Lib "wininet.dll" Alias "FtpSetCurrentDirectoryA" (ByVal hFtpSession As Integer, ByVal lpszDirectory As String) As Integer
    Private Declare Function FtpGetCurrentDirectory Lib "wininet.dll" Alias "FtpGetCurrentDirectoryA" (ByVal hFtpSession As Integer, ByVal lpszCurrentDirectory As String, ByRef lpdwCurrentDirectory As Integer) As Integer
    Private Declare Function FtpCreateDirectory Lib "wininet.dll" Alias "FtpCreateDirectoryA" (ByVal hFtpSession As Integer, ByVal lpszDirectory As String) As Integer
    Private Declare Function FtpRemoveDirectory Lib "wininet.dll" Alias "FtpRemoveDirectoryA" (ByVal hFtpSession As Integer, ByVal lpszDirectory As String) As Integer
    ''' <summary>
    ''' Receives one directory entry from FtpFindFirstFile or InternetFindNextFile. The field order
    ''' and sizes follow the native layout, so fields must not be reordered or retyped.
    ''' </summary>
    Private Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim dwReserved0 As Integer
        Dim dwReserved1 As Integer
        ''' <summary>
        ''' Fixed inline buffer of MAX_PATH characters; the marshaller hands back the text only up
        ''' to the first null.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Dim cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Dim cAlternate As String
    End Structure
    ''' <summary>
    ''' The search handle returned here must later be released with InternetCloseHandle.
    ''' InternetFindNextFile then returns zero when no entries remain.
    ''' </summary>
    Private Declare Function FtpFindFirstFile Lib "wininet.dll" Alias "FtpFindFirstFileA" (ByVal hFtpSession As Integer, ByVal lpszSearchFile As String, ByRef lpFindFileData As WIN32_FIND_DATA, ByVal dwFlags As Integer, ByVal dwContent As Integer) As Integer
    Private Declare Function InternetFindNextFile Lib "wininet.dll" Alias "InternetFindNextFileA" (ByVal hFind As Integer, ByRef lpvFindData As WIN32_FIND_DATA) As Integer
    ''' <summary>
    ''' WinINet takes the remote name before the local name here, while FtpPutFile takes the local
    ''' name first.
    ''' </summary>
    Private Declare Function FtpGetFile Lib "wininet.dll" Alias "FtpGetFileA" (ByVal hFtpSession As Integer, ByVal lpszRemoteFile As String, ByVal lpszNewFile As String, ByVal fFailIfExists As Boolean, ByVal dwFlagsAndAttributes As Integer, ByVal dwFlags As Integer, ByVal dwContext As Integer) As Integer
    Private Declare Function FtpPutFile Lib "wininet.dll" Alias "FtpPutFileA" (ByVal hFtpSession As Integer, ByVal lpszLocalFile As String, ByVal lpszRemoteFile As String, ByVal dwFlags As Integer, ByVal dwContext As Integer) As Integer
    Private Declare Function FtpRenameFile Lib "wininet.dll" Alias "FtpRenameFileA" (ByVal hFtpSession As Integer, ByVal lpszExisting As String, ByVal lpszNew As String) As Integer
    Private Declare Function FtpDeleteFile Lib "wininet.dll" Alias "FtpDeleteFileA" (ByVal hFtpSession As Integer, ByVal lpszFileName As String) As Integer
    Private Declare Function InternetGetLastResponseInfo Lib "wininet.dll" Alias "InternetGetLastResponseInfoA" (ByRef lpdwError As Integer, ByVal lpszBuffer As String, ByRef lpdwBufferLength As Integer) As Integer
    Private Declare Function FileTimeToSystemTime Lib "kernel32.dll" (ByRef lpFiletime As FILETIME, ByRef lpSystemTime As SYSTEMTIME) As Integer
    Private Declare Function LoadLibraryEx Lib "kernel32.dll" Alias "LoadLibraryExA" (ByVal lpFileName As String, ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function FreeLibrary Lib "kernel32.dll" (ByVal hModule As Integer) As Integer
    Private Declare Function FormatMessage Lib "kernel32.dll" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByVal lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer
    ''' <summary>
    ''' Session state shared by the whole module. FtpConnectServer writes both fields, the guards
    ''' test lngInternetOpen, and the remote operations pass lngInternetConnect.
    ''' </summary>
    Private lngInternetOpen As Long, lngInternetConnect As Long
    ''' <summary>
    ''' Holds a copy of Err between ErrorSave and ErrorRaise so cleanup calls in a handler cannot
    ''' replace the error being reported.
    ''' </summary>
    Private ErrNumber As Long, ErrSource As String, ErrDescription As String, ErrHelpFile As String, ErrHelpContext As Long
    ''' <summary>
    ''' Two 32-bit halves of a 64-bit file time, as returned in the find data.
    ''' </summary>
    Private Structure FILETIME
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
        Dim wMilliseconds As Short
    End Structure
#End Region
    ''' Stabilisce una connessione a un server FTP.
    ''' Il nome del server.
    ''' Il nome utente.
    ''' La password.
    ''' Il server proxy, l'indirizzo di rete oppure è un valore che rappresenta il nome di uno o più server proxy da utilizzare onnettersi a server FTP.
    ''' Se è "true" stabilisce la modalità di connessione passiva, FTP. 
    Public Sub FtpConnectServer(ByVal strServer As String, ByVal strUser As String, ByVal strPswd As String, Optional ByVal strProxy As String = "", Optional ByVal blnPassive As Boolean = False)
        On Error GoTo ErrorHandler
        Dim lngFlags As Long
        ' A non-empty strProxy opens through that named proxy; an empty one opens a direct
        ' connection with no proxy. The agent string is always "WININET".
        If strProxy <> "" Then lngInternetOpen = InternetOpen("WININET", INTERNET_OPEN_TYPE_PROXY, strProxy, "", 0) Else lngInternetOpen = InternetOpen("WININET", INTERNET_OPEN_TYPE_DIRECT, "", "", 0)
        ' A zero handle means InternetOpen failed. Err.LastDllError holds the system error code
        ' captured right after the Declare call.
        If lngInternetOpen = 0 Then
            SetErrAndRaise(Err.LastDllError)
            Exit Sub
        End If
        lngFlags = 0
        ' Example: blnPassive True gives flags = &H8000000 (passive); False leaves 0, which is
        ' active mode.
        If blnPassive Then lngFlags = INTERNET_FLAG_PASSIVE
        ' Port 0 (INTERNET_INVALID_PORT_NUMBER) lets WinINet use the FTP default port. The context
        ' value is 0, so no callback context is attached.
        lngInternetConnect = InternetConnect(lngInternetOpen, strServer, INTERNET_INVALID_PORT_NUMBER, strUser, strPswd, INTERNET_SERVICE_FTP, lngFlags, 0)
        If lngInternetConnect = 0 Then
            SetErrAndRaise(Err.LastDllError)
            Exit Sub
        End If
ExitProc:
        Exit Sub
' On any failure during connect, the error is saved first. FtpDisconnectServer then runs before
' the original error is re-raised, so that call cannot overwrite it.
ErrorHandler:
        ErrorSave()
        FtpDisconnectServer()
        ErrorRaise()
        Resume ExitProc
    End Sub
    ''' Imposta il percorso del server FTP al **path** percorso specificato.
    ''' Percorso che deve essere impostato sul server FTP. 
    ''' Il nome del percorso può essere un percorso relativo o assoluto.
    Public Sub FtpCd(ByVal strDir As String)
        On Error GoTo ErrorHandler
        Dim lngRetro As Long
        ' Guard repeated in every remote operation: with no internet handle, it raises error 9999
        ' with source "modFtp" instead of calling WinINet.
        If lngInternetOpen = 0 Then
            Err.Raise(9999, SourceFile, "It is not connected to the ftp server")
            Exit Sub
        End If
        ' The path may be relative or absolute; the server resolves it against the session's
        ' current directory.
        lngRetro = FtpSetCurrentDirectory(lngInternetConnect, strDir)
        If lngRetro = 0 Then
            SetErrAndRaise(Err.LastDllError)
            Exit Sub
        End If
ExitProc:
        Exit Sub
ErrorHandler:
        ErrorSave()
        ErrorRaise()
        Resume ExitProc
    End Sub
    ''' Restituisce il percorso corrente sul server FTP.
    Public Function FtpPwd() As String
        On Error GoTo ErrorHandler
        Dim lngRetro As Long, tmpCurrentDirectory As String
        Dim lngLength As Integer
        FtpPwd = ""
        If lngInternetOpen = 0 Then
            Err.Raise(9999, SourceFile, "It is not connected to the ftp server")
            Exit Function
        End If
        ' Preallocates MAX_PATH null characters for WinINet to fill. lngLength is passed by
        ' reference, carrying the buffer size in and the written length out.
        tmpCurrentDirectory = New String(Chr(0), MAX_PATH)
        lngLength = MAX_PATH
        lngRetro = FtpGetCurrentDirectory(lngInternetConnect, tmpCurrentDirectory, lngLength)
        If lngRetro = 0 Then
            SetErrAndRaise(Err.LastDllError)
            Exit Function
        End If
        ' Cuts the buffer at the first null. Example: "/pub" followed by nulls puts the first null
        ' at position 5, so Left(..., 4) returns "/pub".
        FtpPwd = Left(tmpCurrentDirectory, InStr(1, tmpCurrentDirectory, New String(Chr(0), 1)) - 1)
ExitProc:
        Exit Function
ErrorHandler:
        ErrorSave()
        ErrorRaise()
        Resume ExitProc
    End Function
    ''' Crea una nuova cartella sul server FTP.
    ''' Nome della directory da creare.
    Public Sub FtpMkdir(ByVal strDir As String)
        On Error GoTo ErrorHandler
        Dim lngRetro As Long
        If lngInternetOpen = 0 Then
            Err.Raise(9999, SourceFile, "It is not connected to the ftp server")
            Exit Sub
        End If
        ' Asks the server to create the directory, relative to the current remote directory unless
        ' strDir is absolute.
        lngRetro = FtpCreateDirectory(lngInternetConnect, strDir)
        If lngRetro = 0 Then
            SetErrAndRaise(Err.LastDllError)
            Exit Sub
        End If
ExitProc:
        Exit Sub
ErrorHandler:
        ErrorSave()
        ErrorRaise()
        Resume ExitProc
    End Sub
    ''' Rimuove una cartella, purché sia vuota, dal server FTP.
    ''' Nome della cartella da eliminare.
    Public Sub FtpRmdir(ByVal strDir As String)
        On Error GoTo ErrorHandler
        Dim lngRetro As Long
        If lngInternetOpen = 0 Then
            Err.Raise(9999, SourceFile, "It is not connected to the ftp server")
            Exit Sub
        End If
        ' The server decides whether the directory can be removed; any zero return is reported
        ' through SetErrAndRaise.
        lngRetro = FtpRemoveDirectory(lngInternetConnect, strDir)
        If lngRetro = 0 Then
            SetErrAndRaise(Err.LastDllError)
            Exit Sub
        End If
ExitProc:
        Exit Sub
ErrorHandler:
        ErrorSave()
        ErrorRaise()
        Resume ExitProc
    End Sub
    ''' Restituisce l'elenco dei nomi delle directory sul server FTP.
    ''' Restituisce un array contenente i nomi di directory e file sul server FTP.
    Public Function FtpLs() As String()
        On Error GoTo ErrorHandler
        Dim lngRetro As Long, lngHandle As Long
        Dim udtWFD As WIN32_FIND_DATA
        Dim tmpString() As String
        ' Starts as a zero-length array, so an empty remote directory returns {} rather than
        ' Nothing.
        FtpLs = New String() {}
        If lngInternetOpen = 0 Then
            Err.Raise(9999, SourceFile, "It is not connected to the ftp server")
            Exit Function
        End If
        ' Reset to zero so the error handler can tell whether a search handle was opened and needs
        ' closing.
        lngHandle = 0
        udtWFD.cFileName = New String(Chr(0), MAX_PATH)
        ' Lists every entry of the current remote directory with pattern "*.*", no flags and
        ' context 0.
        lngHandle = FtpFindFirstFile(lngInternetConnect, "*.*", udtWFD, 0, 0)
        ' A zero handle with ERROR_NO_MORE_FILES means the directory is empty, so the procedure
        ' exits with the empty array. Any other code is raised as an error.
        If lngHandle = 0 Then
            If Err.LastDllError <> ERROR_NO_MORE_FILES Then
                SetErrAndRaise(Err.LastDllError)
            End If
            Exit Function
        End If
        ReDim tmpString(0)
        tmpString(UBound(tmpString)) = udtWFD.cFileName
        ' Directories are marked with a trailing slash. Example: a folder "docs" becomes "docs/",
        ' while a file "a.txt" stays "a.txt".
        If (udtWFD.dwFileAttributes And FILE_ATTRIBUTE_DIRECTORY) = FILE_ATTRIBUTE_DIRECTORY Then tmpString(UBound(tmpString)) = tmpString(UBound(tmpString)) & "/"
        ' The return value is reassigned after each append, so it always holds every entry read so
        ' far.
        FtpLs = tmpString
        Do
            ' The name buffer is refilled with nulls before each call so no text from the previous
            ' entry remains.
            udtWFD.cFileName = New String(Chr(0), MAX_PATH)
            lngRetro = InternetFindNextFile(lngHandle, udtWFD)
            If lngRetro = 0 Then
                If Err.LastDllError <> ERROR_NO_MORE_FILES Then
                    SetErrAndRaise(Err.LastDllError)
                End If
                Exit Do
            End If
            ' ReDim Preserve grows the array by one slot and keeps the earlier names.
            ReDim Preserve tmpString(UBound(tmpString) + 1)
            tmpString(UBound(tmpString)) = udtWFD.cFileName
            If (udtWFD.dwFileAttributes And FILE_ATTRIBUTE_DIRECTORY) = FILE_ATTRIBUTE_DIRECTORY Then tmpString(UBound(tmpString)) = tmpString(UBound(tmpString)) & "/"
            FtpLs = tmpString
        Loop While lngRetro <> 0
        ' Releases the search handle once the walk ends normally.
        InternetCloseHandle(lngHandle)
ExitProc:
        Exit Function
ErrorHandler:
        ErrorSave()
        ' Closes the search handle only if FtpFindFirstFile had returned one, then re-raises the
        ' saved error.
        If lngHandle <> 0 Then InternetCloseHandle(lngHandle)
        ErrorRaise()
        Resume ExitProc
    End Function
    ''' Restituisce un elenco delle cartelle sul server FTP.
    ''' Restituisce un array contenente i nomi di directory e file sul server FTP, seguiti da data di modifica e dimensione in Byte.
    Public Function FtpDir() As String()
        On Error GoTo ErrorHandler
        Dim lngRetro As Long, lngHandle As Long
        Dim udtWFD As WIN32_FIND_DATA
        Dim tmpString() As String
        ' Same walk as FtpLs, but each entry becomes "name[/],lastWriteTime,size".
        FtpDir = New String() {}
        If lngInternetOpen = 0 Then
            Err.Raise(9999, SourceFile, "It is not connected to the ftp server")
            Exit Function
        End If
        lngHandle = 0
        udtWFD.cFileName = New String(Chr(0), MAX_PATH)
        lngHandle = FtpFindFirstFile(lngInternetConnect, "*.*", udtWFD, 0, 0)
        If lngHandle = 0 Then
            If Err.LastDllError <> ERROR_NO_MORE_FILES Then
                SetErrAndRaise(Err.LastDllError)
            End If
            Exit Function
        End If
        ReDim tmpString(0)
        tmpString(UBound(tmpString)) = udtWFD.cFileName
        If (udtWFD.dwFileAttributes And FILE_ATTRIBUTE_DIRECTORY) = FILE_ATTRIBUTE_DIRECTORY Then tmpString(UBound(tmpString)) = tmpString(UBound(tmpString)) & "/"
        ' Appends the last-write time, formatted by GetStrDTime from the entry's FILETIME, after a
        ' comma.
        tmpString(UBound(tmpString)) = tmpString(UBound(tmpString)) & "," & GetStrDTime(udtWFD.ftLastWriteTime)
        ' Appends the size from nFileSizeLow alone. Example: a 1024-byte file "r.txt" ends as
        ' "r.txt,<time>,1024".
        tmpString(UBound(tmpString)) = tmpString(UBound(tmpString)) & "," & udtWFD.nFileSizeLow
        FtpDir = tmpString
        Do
            udtWFD.cFileName = New String(Chr(0), MAX_PATH)
            lngRetro = InternetFindNextFile(lngHandle, udtWFD)
            If lngRetro = 0 Then
                If Err.LastDllError <> ERROR_NO_MORE_FILES Then
                    SetErrAndRaise(Err.LastDllError)
                End If
                Exit Do
            End If
            ReDim Preserve tmpString(UBound(tmpString) + 1)
            tmpString(UBound(tmpString)) = udtWFD.cFileName
            If (udtWFD.dwFileAttributes And FILE_ATTRIBUTE_DIRECTORY) = FILE_ATTRIBUTE_DIRECTORY Then tmpString(UBound(tmpString)) = tmpString(UBound(tmpString)) & "/"
            ' Same time and size formatting as for the first entry, so every element has three
            ' comma-separated parts.
            tmpString(UBound(tmpString)) = tmpString(UBound(tmpString)) & "," & GetStrDTime(udtWFD.ftLastWriteTime)
            tmpString(UBound(tmpString)) = tmpString(UBound(tmpString)) & "," & udtWFD.nFileSizeLow
            FtpDir = tmpString

        Loop While lngRetro <> 0
        InternetCloseHandle(lngHandle)
ExitProc:
        Exit Function
ErrorHandler:
        ErrorSave()
        ' Releases the search handle on failure, as in FtpLs, before the original error is
        ' re-raised.
        If lngHandle <> 0 Then InternetCloseHandle(lngHandle)
        ErrorRaise()
        Resume ExitProc
    End Function
    ''' Consente di ottenere un file dal server FTP.
    ''' Specifica il percorso completo e il nome file locale dove verrà archiviato il file.
    ''' Specifica il percorso completo e il nome file remoto su un sito Internet.
    ''' Se è **True** indica un trasferimento binario, in caso contrario se è **False** indica un tipo di trasferimento ASCII.
    Public Sub FtpGet(ByVal strLocalPath As String, ByVal strRemotePath As String, Optional ByVal blnBinari As Boolean = True)
        On Error GoTo ErrorHandler
        Dim lngRetro As Long, lngFlags As Long
        If lngInternetOpen = 0 Then
            Err.Raise(9999, SourceFile, "It is not connected to the ftp server")
            Exit Sub
        End If
        ' Binary is the default; only an explicit False switches to ASCII mode.
        lngFlags = FTP_TRANSFER_TYPE_BINARY
        If blnBinari = False Then lngFlags = FTP_TRANSFER_TYPE_ASCII
        ' fFailIfExists False allows an existing local file to be overwritten. The new file is
        ' created with normal attributes. Example: binary gives flags &H2 Or &H80000000, combining
        ' binary transfer with a forced reload.
        lngRetro = FtpGetFile(lngInternetConnect, strRemotePath, strLocalPath, False, FILE_ATTRIBUTE_NORMAL, lngFlags Or INTERNET_FLAG_RELOAD, 0)
        If lngRetro = 0 Then
            SetErrAndRaise(Err.LastDllError)
            Exit Sub
        End If
ExitProc:
        Exit Sub
ErrorHandler:
        ErrorSave()
        ErrorRaise()
        Resume ExitProc
    End Sub
    ''' Memorizza un file su un server FTP.
    ''' Specifica il percorso completo e il nome file locale del file da trasferire al server.
    ''' Percorso completo e nome file remoto sul server.
    ''' Se è **True** indica un trasferimento binario, in caso contrario se è **False** indica un tipo di trasferimento ASCII.
    Public Sub FtpPut(ByVal strLocalPath As String, ByVal strRemotePath As String, Optional ByVal blnBinari As Boolean = True)
        On Error GoTo ErrorHandler
        Dim lngRetro As Long, lngFlags As Long
        If lngInternetOpen = 0 Then
            Err.Raise(9999, SourceFile, "It is not connected to the ftp server")
            Exit Sub
        End If
        lngFlags = FTP_TRANSFER_TYPE_BINARY
        If blnBinari = False Then lngFlags = FTP_TRANSFER_TYPE_ASCII
        ' Uploads with the chosen transfer type. Unlike FtpGet, it adds no reload flag and passes
        ' the local path first.
        lngRetro = FtpPutFile(lngInternetConnect, strLocalPath, strRemotePath, lngFlags, 0)
        If lngRetro = 0 Then
            SetErrAndRaise(Err.LastDllError)
            Exit Sub
        End If
ExitProc:
        Exit Sub
ErrorHandler:
        ErrorSave()
        ErrorRaise()
        Resume ExitProc
    End Sub
    ''' Rinomina un file.
    ''' Percorso completo e nome file remoto del file da rinominare.
    ''' Percorso completo e nome file remoto del nome di file rinominato.
    Public Sub FtpRename(ByVal strOld As String, ByVal strNew As String)
        On Error GoTo ErrorHandler
        Dim lngRetro As Long
        If lngInternetOpen = 0 Then
            Err.Raise(9999, SourceFile, "It is not connected to the ftp server")
            Exit Sub
        End If
        ' Both names are resolved by the server, relative to the current remote directory unless
        ' absolute.
        lngRetro = FtpRenameFile(lngInternetConnect, strOld, strNew)
        If lngRetro = 0 Then
            SetErrAndRaise(Err.LastDllError)
            Exit Sub
        End If
ExitProc:
        Exit Sub
ErrorHandler:
        ErrorSave()
        ErrorRaise()
        Resume ExitProc
    End Sub
    ''' Consente di eliminare un file.
    ''' Percorso completo e nome del file remoto da eliminare.
    Public Sub FtpDelete(ByVal strFile As String)
        On Error GoTo ErrorHandler
        Dim lngRetro As Long
        If lngInternetOpen = 0 Then
            Err.Raise(9999, SourceFile, "It is not connected to the ftp server")
            Exit Sub
        End If
        ' A zero return covers every failure reported by WinINet, and each one goes through
        ' SetErrAndRaise.
        lngRetro = FtpDeleteFile(lngInternetConnect, strFile)
        If lngRetro = 0 Then
            SetErrAndRaise(Err.LastDllError)
            Exit Sub
        End If
ExitProc:
        Exit Sub
ErrorHandler:
        ErrorSave()
        ErrorRaise()
        Resume ExitProc
    End Sub
    ''' <summary>
    ''' Must run first in each handler, before any cleanup, so the values that ErrorRaise reports
    ''' are those of the original failure.
    ''' </summary>
    Private Sub ErrorSave()
        ErrNumber = Err.Number
        ErrSource = Err.Source
        ErrDescription = Err.Description
        ErrHelpFile = Err.HelpFile
        ErrHelpContext = Err.HelpContext
    End Sub
    ''' <summary>
    ''' Raises again with all five saved properties, so the caller sees the original number, source,
    ''' description and help data.
    ''' </summary>
    Private Sub ErrorRaise()
        Err.Raise(ErrNumber, ErrSource, ErrDescription, ErrHelpFile, ErrHelpContext)
    End Sub
End Module
