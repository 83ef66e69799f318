Imports System.IO
Imports System.Net.Sockets
Imports FtpClient
Imports Xunit

''' <summary>
''' Debian's pyftpdlib on 127.0.0.1 port 21, WinINet's default, serving a new temporary folder,
''' and Debian's ftp-proxy in front of it on port 2121.
''' </summary>
Public Class FtpServer
    Implements IDisposable
    ''' <summary>
    ''' pyftpdlib is started with these credentials, and every test logs in with them.
    ''' </summary>
    Public Const User As String = "tester", Password As String = "secret"
    ''' <summary>
    ''' The name is unique for each fixture. The proxy's configuration goes in the sibling file Root
    ''' &amp; ".conf", so it is not served.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ftp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server, proxy As Process

    Public Sub New()
        Directory.CreateDirectory(Root)
        ' -w grants write permission, so the put, mkdir, rename and delete tests can change the
        ' tree. Standard error is read asynchronously on the next lines, so the server's log
        ' cannot fill the pipe and stall it.
        Dim info As New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 21 -w -d " & Root & " -u " & User & " -P " & Password) With {
            .UseShellExecute = False, .RedirectStandardError = True}
        server = Process.Start(info)
        server.BeginErrorReadLine()
        ' The lines are joined with LF, and the trailing empty string makes the file end in a
        ' newline.
        File.WriteAllText(Root & ".conf", String.Join(vbLf, "[-Global-]", "AllowMagicUser yes", "Listen 127.0.0.1", "Port 2121", "User nobody", "Group nogroup", ""))
        proxy = Process.Start("/usr/sbin/ftp-proxy", "-d -n -f " & Root & ".conf")
        ' Both processes start in the background, so the constructor returns only once each port
        ' accepts a connection.
        WaitForPort(21)
        WaitForPort(2121)
    End Sub

    ''' <summary>
    ''' It tries up to 100 times, 100 ms apart, for about 10 seconds. If the port never opens, it
    ''' returns quietly and the first test fails instead.
    ''' </summary>
    Private Shared Sub WaitForPort(ByVal intPort As Integer)
        For intTry As Integer = 1 To 100
            Try
                ' Connecting and closing straight away is enough, because success alone shows that
                ' the listener is up.
                Using client As New TcpClient("127.0.0.1", intPort)
                End Using
                Exit Sub
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        proxy.Kill()
        Directory.Delete(Root, True)
        File.Delete(Root & ".conf")
    End Sub
End Class

''' <summary>
''' Each test starts connected in active mode, in a folder of its own on the server (Here).
''' </summary>
Public Class FtpNativeTests
    Implements IClassFixture(Of FtpServer), IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets fresh GUIDs. Here is the test's
    ''' server folder seen through the local file system, and Local is scratch space for uploads and
    ''' downloads.
    ''' </summary>
    Private ReadOnly Here As String, Local As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub New(ByVal server As FtpServer)
        Dim strFolder As String = Guid.NewGuid().ToString("N")
        ' The server serves Root, so tests arrange and check server files directly through Here.
        ' FtpCd with the bare folder name reaches it from the login folder.
        Here = Path.Combine(server.Root, strFolder)
        Directory.CreateDirectory(Here)
        Directory.CreateDirectory(Local)
        ' This uses the default empty proxy and active mode.
        FtpConnectServer("127.0.0.1", FtpServer.User, FtpServer.Password)
        FtpCd(strFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' FtpNative keeps a single module-level session, so each test must close it. Here is left
        ' in place and goes when the fixture deletes Root.
        FtpDisconnectServer()
        Directory.Delete(Local, True)
    End Sub

    ''' <summary>The number and text of the error that the call raises.</summary>
    Private Shared Function RaisedBy(ByVal action As Action) As String
        Try
            action()
        Catch
            ' Err.Raise in FtpNative fills Err.Number and Err.Description, giving text such as
            ' "12003 530 ...".
            Return Err.Number & " " & Err.Description
        End Try
        ' This distinct text makes an assertion fail readably when the call raised nothing.
        Return "nothing raised"
    End Function

    <Fact>
    Public Sub WrongPasswordRaisesTheServersReplyAndLeavesNoSession()
        FtpDisconnectServer()
        ' 12003 is WinINet's extended error, so its text is the server's last reply, here 530. The
        ' failed connect must leave no handle open, which is why FtpPwd then raises 9999.
        Assert.StartsWith("12003 530", RaisedBy(Sub() FtpConnectServer("127.0.0.1", FtpServer.User, "wrong")))
        Assert.StartsWith("9999 ", RaisedBy(Sub() FtpPwd()))
    End Sub

    <Fact>
    Public Sub UnknownServerRaisesWininetsMessage()
        FtpDisconnectServer()
        ' 12007 is not the extended error, so its text comes from FormatMessage using
        ' wininet.dll's messages.
        Assert.Equal("12007 The server name could not be resolved.", RaisedBy(Sub() FtpConnectServer("nosuch.invalid", FtpServer.User, FtpServer.Password)))
    End Sub

    <Fact>
    Public Sub AfterDisconnectEveryCallRaises9999()
        FtpDisconnectServer()
        Assert.Equal("9999 It is not connected to the ftp server", RaisedBy(Sub() FtpLs()))
        ' The call raises 9999 even though the local file "a" does not exist.
        Assert.StartsWith("9999 ", RaisedBy(Sub() FtpPut(Path.Combine(Local, "a"), "a")))
    End Sub

    <Fact>
    Public Sub CdAndPwd()
        Directory.CreateDirectory(Path.Combine(Here, "docs"))
        FtpCd("docs")
        ' Server paths are rooted at Root, which appears as "/".
        Assert.Equal("/" & Path.GetFileName(Here) & "/docs", FtpPwd())
        Assert.StartsWith("12003 550", RaisedBy(Sub() FtpCd("missing")))
    End Sub

    <Fact>
    Public Sub MkdirAndRmdir()
        FtpMkdir("made")
        Assert.True(Directory.Exists(Path.Combine(Here, "made")))
        FtpRmdir("made")
        Assert.False(Directory.Exists(Path.Combine(Here, "made")))
    End Sub

    <Fact>
    Public Sub LsMarksFoldersAndGivesAnEmptyArrayForAnEmptyFolder()
        Directory.CreateDirectory(Path.Combine(Here, "sub"))
        File.WriteAllText(Path.Combine(Here, "a.txt"), "a")
        ' FtpLs marks folders with a trailing "/". The entries are sorted because the server's
        ' order is not relied on.
        Assert.Equal({"a.txt", "sub/"}, FtpLs().OrderBy(Function(s) s))
        FtpCd("sub")
        Assert.Empty(FtpLs())
    End Sub

    <Fact>
    Public Sub PassiveModeTakesAListing()
        File.WriteAllText(Path.Combine(Here, "p.txt"), "p")
        FtpDisconnectServer()
        FtpConnectServer("127.0.0.1", FtpServer.User, FtpServer.Password, "", True)
        FtpCd(Path.GetFileName(Here))
        Assert.Equal({"p.txt"}, FtpLs())
    End Sub

    <Fact>
    Public Sub ProxyCarriesTheSessionAndAClosedOneRefuses()
        File.WriteAllText(Path.Combine(Here, "p.txt"), "p")
        FtpDisconnectServer()
        ' Nothing listens on port 2122, and 12029 is WinINet's error for a failed connection.
        Assert.StartsWith("12029 ", RaisedBy(Sub() FtpConnectServer("127.0.0.1", FtpServer.User, FtpServer.Password, "127.0.0.1:2122")))
        FtpConnectServer("127.0.0.1", FtpServer.User, FtpServer.Password, "127.0.0.1:2121")
        FtpCd(Path.GetFileName(Here))
        Assert.Equal({"p.txt"}, FtpLs())
    End Sub

    <Fact>
    Public Sub DirGivesNameDateAndSize()
        ' New Byte(1233) gives 1234 bytes, because VB array bounds are upper indexes. The write
        ' time is set in UTC, and the expected text below zeroes the seconds.
        Dim strFile As String = Path.Combine(Here, "data.bin"), dtmWrite As Date = Date.UtcNow.AddHours(-2)
        File.WriteAllBytes(strFile, New Byte(1233) {})
        File.SetLastWriteTimeUtc(strFile, dtmWrite)
        Directory.CreateDirectory(Path.Combine(Here, "sub"))
        Dim strEntries() As String = FtpDir().OrderBy(Function(s) s).ToArray()
        ' "data.bin," sorts before "sub/,", so the file comes first.
        Assert.Equal("data.bin," & dtmWrite.ToString("yyyy-MM-dd HH:mm") & ":00,1234", strEntries(0))
        Assert.StartsWith("sub/,", strEntries(1))
    End Sub

    <Fact>
    Public Sub PutAndGetBinaryKeepEveryByte()
        ' All 256 byte values are included, CR and LF among them, so any conversion would show.
        Dim bytData(255) As Byte
        For intByte As Integer = 0 To 255
            bytData(intByte) = CByte(intByte)
        Next
        File.WriteAllBytes(Path.Combine(Local, "all.bin"), bytData)
        FtpPut(Path.Combine(Local, "all.bin"), "all.bin")
        Assert.Equal(bytData, File.ReadAllBytes(Path.Combine(Here, "all.bin")))
        FtpGet(Path.Combine(Local, "back.bin"), "all.bin")
        Assert.Equal(bytData, File.ReadAllBytes(Path.Combine(Local, "back.bin")))
    End Sub

    <Fact>
    Public Sub PutAndGetAsciiConvertLineEnds()
        File.WriteAllText(Path.Combine(Local, "text.txt"), "one" & vbCrLf & "two" & vbCrLf)
        ' False selects ASCII mode, so CRLF becomes LF on the server and turns back into CRLF on
        ' download.
        FtpPut(Path.Combine(Local, "text.txt"), "text.txt", False)
        Assert.Equal("one" & vbLf & "two" & vbLf, File.ReadAllText(Path.Combine(Here, "text.txt")))
        FtpGet(Path.Combine(Local, "back.txt"), "text.txt", False)
        Assert.Equal("one" & vbCrLf & "two" & vbCrLf, File.ReadAllText(Path.Combine(Local, "back.txt")))
    End Sub

    <Fact>
    Public Sub RenameMovesTheFile()
        File.WriteAllText(Path.Combine(Here, "old.txt"), "x")
        FtpRename("old.txt", "new.txt")
        Assert.False(File.Exists(Path.Combine(Here, "old.txt")))
        Assert.Equal("x", File.ReadAllText(Path.Combine(Here, "new.txt")))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheFileAndAMissingOneRaisesTheServersReply()
        File.WriteAllText(Path.Combine(Here, "gone.txt"), "x")
        FtpDelete("gone.txt")
        Assert.False(File.Exists(Path.Combine(Here, "gone.txt")))
        ' Deleting the now-missing file raises the server's 550 reply.
        Assert.StartsWith("12003 550", RaisedBy(Sub() FtpDelete("gone.txt")))
    End Sub
End Class
