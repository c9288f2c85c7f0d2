' FTPClientHelper's jobs against the vsftpd that stubs/ftp-server.sh serves on localhost:2121.
Public Class FTPClientHelperTests

    Private Const Server As String = "localhost:2121"
    ''' <summary>
    ''' Files written under this local path are expected to appear under /pub on the server, which
    ''' Helper sets as the working folder.
    ''' </summary>
    Private Const Served As String = "/srv/pelbetor-ftp/pub/"

    ' Puts a new five-byte file straight into the served folder pub/ or a subfolder of it.
    Private Shared Function NewFile(Optional ByVal folder As String = "") As String
        ' A GUID in "N" format is 32 hex digits with no hyphens, so each call makes a fresh name;
        ' "hello" is the five bytes that the size tests expect.
        Dim name As String = Guid.NewGuid().ToString("N") & ".txt"
        File.WriteAllText(Served & folder & name, "hello")
        Return name
    End Function

    Private Shared Function Helper(Optional ByVal host As String = Server, Optional ByVal pUseSSL As Boolean = False) As PelbeTor.FTPClientHelper
        ' The working folder "/pub" lets tests pass bare file names that resolve inside Served.
        Return New PelbeTor.FTPClientHelper(host, "anonymous", "x", True, pUseSSL, "", "/pub")
    End Function

    <Fact>
    Public Sub SetParams_PointsTheHelperAtTheServerAndFolder()
        Dim ftp As New PelbeTor.FTPClientHelper()
        ftp.SetParams(Server, "anonymous", "x", pFTP_CurrentDirectory:="/pub")
        ' The test expects SetParams to add a trailing slash to the folder.
        Assert.Equal("/pub/", ftp.FTP_CurrentDirectory)
        Assert.True(ftp.FTPFileExist(NewFile()))
    End Sub

    <Fact>
    Public Sub FTPMkDir_MakesTheFolderAndThrowsWhenItExists()
        Dim ftp = Helper()
        Dim name As String = Guid.NewGuid().ToString("N")
        Assert.True(ftp.FTPMkDir(name))
        Assert.True(Directory.Exists(Served & name))
        ' Making the same folder a second time must raise WebException rather than return False.
        Assert.Throws(Of Net.WebException)(Function() ftp.FTPMkDir(name))
    End Sub

    <Fact>
    Public Sub FTPGetFileSize_ReadsTheSizeAndZeroOrThrowsForAMissingFile()
        Dim ftp = Helper()
        Assert.Equal(5L, ftp.FTPGetFileSize(NewFile()))
        ' With the default retry flag a missing file reads as size 0, while passing False lets the
        ' server's error through.
        Assert.Equal(0L, ftp.FTPGetFileSize("missing.txt"))
        Assert.Throws(Of Net.WebException)(Function() ftp.FTPGetFileSize("missing.txt", False))
    End Sub

    <Fact>
    Public Sub FTPGetFileDateTime_ReadsTheFileTime()
        Dim name As String = NewFile()
        Dim time As New DateTime(2025, 3, 4, 5, 6, 7, DateTimeKind.Utc)
        File.SetLastWriteTimeUtc(Served & name, time)
        ' The result is converted to UTC before comparing, so the time zone it is returned in does
        ' not matter.
        Assert.Equal(time, Helper().FTPGetFileDateTime(name).ToUniversalTime())
    End Sub

    <Fact>
    Public Sub FTPFileExist_TellsAFileThatIsThereFromAMissingOne()
        Dim ftp = Helper()
        Assert.True(ftp.FTPFileExist(NewFile()))
        Assert.False(ftp.FTPFileExist("missing.txt"))
    End Sub

    <Fact>
    Public Sub FTPDelete_DeletesInTheWorkingFolderOrAnotherAndKeepsTheWorkingFolder()
        Dim ftp = Helper()
        Dim name As String = NewFile(), other As String = NewFile("other/")
        Assert.True(ftp.FTPDelete(name))
        Assert.True(ftp.FTPDelete(other, "/pub/other"))
        Assert.False(File.Exists(Served & name) OrElse File.Exists(Served & "other/" & other))
        Assert.Equal("/pub/", ftp.FTP_CurrentDirectory)
    End Sub

    <Fact>
    Public Sub CurrentDirectory_IsTheFolderThatNamesAreTakenIn()
        Dim ftp = Helper()
        ftp.FTP_CurrentDirectory = "/pub/other"
        Assert.Equal("/pub/other/", ftp.FTP_CurrentDirectory)
        Assert.True(ftp.FTPFileExist(NewFile("other/")))
        ftp.SetCurrentDirectory("/pub")
        ' Unlike the property, SetCurrentDirectory is expected to keep the folder without adding a
        ' trailing slash.
        Assert.Equal("/pub", ftp.FTP_CurrentDirectory)
        Assert.True(ftp.FTPFileExist(NewFile()))
    End Sub

    <Fact>
    Public Sub UseSSL_RunsTheJobOverTLS()
        Dim name As String = NewFile()
        Assert.Equal(5L, Helper(, True).FTPGetFileSize(name))
        ' The certificate names "localhost", so TLS to the same server under its address fails.
        Assert.ThrowsAny(Of Exception)(Function() Helper("127.0.0.1:2121", True).FTPGetFileSize(name))
    End Sub

    <Fact>
    Public Sub AutoRetry_IsTheNumberOfAttempts()
        ' Port 0 makes the system pick a free port, which is read back from LocalEndpoint when the
        ' helper is built.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim attempts As Integer = 0
        ' Each connection is counted, then closed before the FTP greeting.
        Threading.Tasks.Task.Run(Sub()
                                     Try
                                         Do
                                             Dim client = listener.AcceptTcpClient()
                                             ' Interlocked is used because the accept task counts
                                             ' while the test thread reads the count.
                                             Threading.Interlocked.Increment(attempts)
                                             client.Close()
                                         Loop
                                     Catch ex As Net.Sockets.SocketException
                                     End Try
                                 End Sub)
        Dim ftp = Helper("localhost:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port)
        ftp.AutoRetry = 3
        ' With AutoRetry 3 the date request opens three connections before the WebException
        ' surfaces.
        Assert.Throws(Of Net.WebException)(Function() ftp.FTPGetFileDateTime("a.txt"))
        Assert.Equal(3, attempts)
        ' A size is asked for once, and a folder made in a single attempt that puts AutoRetry back.
        Assert.Throws(Of Net.WebException)(Function() ftp.FTPGetFileSize("a.txt"))
        Assert.Throws(Of Net.WebException)(Function() ftp.FTPMkDir("d"))
        ' 3 + 1 for the size request + 1 for the folder request gives 5.
        Assert.Equal(5, attempts)
        Assert.Equal(3, ftp.AutoRetry)
        ' Stopping the listener makes AcceptTcpClient throw SocketException, which ends the accept
        ' loop.
        listener.Stop()
    End Sub

End Class
