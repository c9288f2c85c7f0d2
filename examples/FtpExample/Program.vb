' Example: runs one FTPClientHelper job against an FTP server and prints its result.
Module Program

    Function Main(ByVal args As String()) As Integer
        ' The job name is the fifth argument and NAME the sixth, so fewer than six arguments print
        ' the usage and exit with 2; FOLDER is an optional seventh.
        If args.Length < 6 Then
            Console.WriteLine("usage: FtpExample.exe SERVER USER PASSWORD TLS(True|False) mkdir|size|date|exists|delete NAME [FOLDER]")
            Return 2
        End If
        ' Boolean.Parse ignores letter case but throws FormatException on any other text, and this
        ' line sits outside the Try, so a bad TLS flag is not turned into an exit code.
        Dim ftp As New PelbeTor.FTPClientHelper(args(0), args(1), args(2), pUseSSL:=Boolean.Parse(args(3)))
        Dim name As String = args(5)
        Try
            Select Case args(4)
                Case "mkdir" : Console.WriteLine(ftp.FTPMkDir(name))
                Case "size" : Console.WriteLine(ftp.FTPGetFileSize(name))
                Case "date" : Console.WriteLine(ftp.FTPGetFileDateTime(name))
                Case "exists" : Console.WriteLine(ftp.FTPFileExist(name))
                ' Without a seventh argument an empty folder is passed.
                Case "delete" : Console.WriteLine(ftp.FTPDelete(name, If(args.Length > 6, args(6), "")))
                Case Else
                    Console.WriteLine("unknown job: " & args(4))
                    Return 2
            End Select
        Catch ex As Net.WebException
            ' Exit codes: 0 on success, 1 when the FTP request fails, 2 for bad usage or an
            ' unknown job.
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

End Module
