Imports System.IO
Imports FtpClient

''' <summary>
''' Uses FtpNative as a caller would: FtpExample server user password [proxy] [passive]. Makes a
''' folder, sends a file, lists it, fetches it back, renames and deletes it, showing each result.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        ' The local file sits in the temp folder, and its ".back" twin receives the download. Both
        ' are deleted after the session, whether or not a step raised.
        Dim strLocal As String = Path.Combine(Path.GetTempPath(), "ftp-example.txt")
        Try
            ' A missing server, user or password argument raises inside the Try and is reported
            ' like an FTP error. The proxy defaults to empty, and passive mode is on only when the
            ' fifth argument is exactly "passive".
            FtpConnectServer(args(0), args(1), args(2), If(args.Length > 3, args(3), ""), args.Length > 4 AndAlso args(4) = "passive")
            Console.WriteLine("connected, current folder: " & FtpPwd())
            FtpMkdir("example")
            FtpCd("example")
            Console.WriteLine("made and entered: " & FtpPwd())
            File.WriteAllText(strLocal, "Hello from FtpNative" & vbCrLf)
            FtpPut(strLocal, "hello.txt")
            Console.WriteLine("sent hello.txt; dir (name,date,size):")
            For Each strEntry As String In FtpDir()
                Console.WriteLine("  " & strEntry)
            Next
            FtpGet(strLocal & ".back", "hello.txt")
            ' Passing no mode to FtpPut and FtpGet transfers in binary, so the fetched copy should
            ' match byte for byte.
            Console.WriteLine("fetched back, same bytes: " & File.ReadAllBytes(strLocal & ".back").SequenceEqual(File.ReadAllBytes(strLocal)))
            FtpRename("hello.txt", "renamed.txt")
            Console.WriteLine("renamed, ls: " & String.Join(" ", FtpLs()))
            FtpDelete("renamed.txt")
            Console.WriteLine("deleted, ls: " & String.Join(" ", FtpLs()))
            ' FtpRmdir names the folder relative to the current one, so the session steps back up
            ' first.
            FtpCd("..")
            FtpRmdir("example")
            Console.WriteLine("removed the folder, ls: " & String.Join(" ", FtpLs()))
        Catch ex As Exception
            ' Err.Number holds the number FtpNative passed to Err.Raise, for example 12003 with
            ' the server's reply as the message.
            Console.WriteLine("error " & Err.Number & ": " & ex.Message)
        End Try
        ' This sits outside the Try, so the handles are closed even after a failure.
        ' FtpDisconnectServer raises nothing when nothing is open.
        FtpDisconnectServer()
        File.Delete(strLocal)
        File.Delete(strLocal & ".back")
    End Sub
End Module
