Public Partial Module FtpNative
    ''' <summary>
    ''' Closes the connect and open handles that are set and clears both, so every later call
    ''' raises 9999. Raises nothing, since FtpConnectServer's error handler calls it between
    ''' ErrorSave and ErrorRaise.
    ''' </summary>
    Public Sub FtpDisconnectServer()
        If lngInternetConnect <> 0 Then InternetCloseHandle(lngInternetConnect)
        If lngInternetOpen <> 0 Then InternetCloseHandle(lngInternetOpen)
        lngInternetConnect = 0
        lngInternetOpen = 0
    End Sub
    ''' <summary>
    ''' Raises the error with its text: the server's last reply for ERROR_INTERNET_EXTENDED_ERROR,
    ''' otherwise the message that wininet.dll's module or the system holds for the number.
    ''' </summary>
    Private Sub SetErrAndRaise(ByVal lngError As Long)
        Dim strText As String, lngLength As Integer, lngCode As Integer, lngModule As Integer
        If lngError = ERROR_INTERNET_EXTENDED_ERROR Then
            ' The first call only asks for the length of the reply.
            lngLength = 0
            InternetGetLastResponseInfo(lngCode, "", lngLength)
            lngLength = lngLength + 1
            strText = New String(Chr(0), lngLength)
            InternetGetLastResponseInfo(lngCode, strText, lngLength)
        Else
            lngModule = LoadLibraryEx("wininet.dll", 0, LOAD_LIBRARY_AS_DATAFILE)
            strText = New String(Chr(0), 1024)
            lngLength = FormatMessage(FORMAT_MESSAGE_FROM_HMODULE Or FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS, lngModule, lngError, 0, strText, Len(strText), 0)
            If lngModule <> 0 Then FreeLibrary(lngModule)
        End If
        Err.Raise(lngError, , Left(strText, lngLength))
    End Sub
    ''' <summary>
    ''' The date and time of a FILETIME as text with no comma in it, since FtpDir joins its fields
    ''' with commas.
    ''' </summary>
    Private Function GetStrDTime(ByRef udtFileTime As FILETIME) As String
        Dim udtSystemTime As SYSTEMTIME
        FileTimeToSystemTime(udtFileTime, udtSystemTime)
        GetStrDTime = New Date(udtSystemTime.wYear, udtSystemTime.wMonth, udtSystemTime.wDay, udtSystemTime.wHour, udtSystemTime.wMinute, udtSystemTime.wSecond).ToString("yyyy-MM-dd HH:mm:ss")
    End Function
End Module
