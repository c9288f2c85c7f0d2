' Stand-in for the maker's IXVINOR_ClassLib, which is missing: only the members that PelbeTor's
' FTPClientHelper calls, doing real FTP through System.Net.FtpWebRequest.
Namespace Utilities.FTP

    Public Class FTPclient

        ''' <summary>"host" or "host:port"</summary>
        Public Property Hostname As String
        Public Property Username As String
        Public Property Password As String
        Public Property UsePassiveMode As Boolean = True
        Public Property UseSSL As Boolean
        Public Property CurrentDirectory As String = "/"
        ''' <summary>Number of attempts a request gets</summary>
        Public Property Retry As Integer = 1

        Public Function FtpCreateDirectory(ByVal path As String) As Boolean
            Return Send(path, Net.WebRequestMethods.Ftp.MakeDirectory, Function(r) True, Retry)
        End Function

        ''' <summary>With AllowRetry False the request is sent once, whatever Retry says.</summary>
        Public Function GetFileSize(ByVal filename As String, ByVal AllowRetry As Boolean) As Long
            Return Send(filename, Net.WebRequestMethods.Ftp.GetFileSize, Function(r) r.ContentLength, If(AllowRetry, Retry, 1))
        End Function

        Public Function GetFileDateTime(ByVal filename As String) As DateTime
            Return Send(filename, Net.WebRequestMethods.Ftp.GetDateTimestamp, Function(r) r.LastModified, Retry)
        End Function

        ''' <summary>False for a missing file (550); other errors are thrown.</summary>
        Public Function FtpFileExists(ByVal filename As String) As Boolean
            Try
                GetFileSize(filename, True)
                Return True
            Catch ex As Net.WebException When TryCast(ex.Response, Net.FtpWebResponse)?.StatusCode = Net.FtpStatusCode.ActionNotTakenFileUnavailable
                Return False
            End Try
        End Function

        Public Function FtpDelete(ByVal filename As String) As Boolean
            Return Send(filename, Net.WebRequestMethods.Ftp.DeleteFile, Function(r) True, Retry)
        End Function

        ' Sends one command on the file or folder, taken inside CurrentDirectory unless it starts
        ' with "/"; a failed attempt is sent again until the attempts are spent, then rethrown.
        Private Function Send(Of T)(ByVal name As String, ByVal method As String, ByVal read As Func(Of Net.FtpWebResponse, T), ByVal attempts As Integer) As T
            If Not name.StartsWith("/") Then name = CurrentDirectory.TrimEnd("/"c) & "/" & name
            Dim attempt As Integer = 0
            Do
                attempt += 1
                Try
                    Dim request = CType(Net.WebRequest.Create("ftp://" & Hostname & "/" & name.TrimStart("/"c)), Net.FtpWebRequest)
                    request.Method = method
                    request.Credentials = New Net.NetworkCredential(Username, Password)
                    request.UsePassive = UsePassiveMode
                    request.EnableSsl = UseSSL
                    Using response = CType(request.GetResponse(), Net.FtpWebResponse)
                        Return read(response)
                    End Using
                Catch When attempt < attempts
                End Try
            Loop
        End Function

    End Class

End Namespace
