Imports IXVINOR_ClassLib

''' <summary>
''' FTPClientHelper - Classe de gestion de client et de serveur Ftp inétgrant une gestion Retry
''' </summary>
Public Class FTPClientHelper

#Region " Déclaration "

    ''' <summary>
    ''' Classe Client FTP
    ''' </summary>
    Public cnFTP As New Utilities.FTP.FTPclient

    'Propriétés 
    ''' <summary>Paramètre d'indication de transfert</summary>
    Public Delegate Sub dlgFTPNotify(ByVal pVal As Integer, ByVal pMax As Integer)

    Public LastErrorMessage As String

    Private _Local_CurrentDirectory As String

#End Region

#Region " Propriétés "

    ''' <summary>Définition du répertoire local actif</summary>
    Public Property Local_CurrentDirectory() As String
        Get
            Return _Local_CurrentDirectory
        End Get
        Set(ByVal value As String)
            _Local_CurrentDirectory = value
        End Set
    End Property

    ''' <summary>Définition du répertoire actif du serveur ftp</summary>
    Public Property FTP_CurrentDirectory() As String
        Get
            Return cnFTP.CurrentDirectory
        End Get
        Set(ByVal value As String)
            cnFTP.CurrentDirectory = value
            ' The stored folder always ends with a slash, so "data" becomes "data/" and "/" stays
            ' "/".
            If Not cnFTP.CurrentDirectory.EndsWith("/") Then cnFTP.CurrentDirectory &= "/"
        End Set
    End Property

    ''' <summary>Définition du mode d'effacement du fichier sur le serveur lors de la réception sur le client</summary>
    Private _AutoDeleteOnGet As Boolean = False
    Public Property AutoDeleteOnGet() As Boolean
        Get
            Return _AutoDeleteOnGet
        End Get
        Set(ByVal value As Boolean)
            _AutoDeleteOnGet = value
        End Set
    End Property

    ''' <summary>Définition du mode d'écrasement du fichier localement lors de la réception sur le client</summary>
    Private _AutoOverwrite As Boolean = True
    Public Property AutoOverwrite() As Boolean
        Get
            Return _AutoOverwrite
        End Get
        Set(ByVal value As Boolean)
            _AutoOverwrite = value
        End Set
    End Property

    ''' <summary>Définition du mode de retry automatique lors d'une connexion ou d'un transfert </summary>
    Public Property AutoRetry() As Integer
        Get
            Return cnFTP.Retry
        End Get
        Set(ByVal value As Integer)
            cnFTP.Retry = value
        End Set
    End Property
#End Region

#Region " Méthodes "

    ''' <summary>création de la class avec positionnement des paramètres nécessaire à la connexion</summary>
    Public Sub New(Optional ByVal pServer As String = "", Optional ByVal pUserName As String = "", Optional ByVal pPassword As String = "", Optional ByVal pPassiveMode As Boolean = True, Optional ByVal pUseSSL As Boolean = False, Optional ByVal pLocal_CurrentDirectory As String = "", Optional ByVal pFTP_CurrentDirectory As String = "/", Optional ByVal pAutoDeleteOnGet As Boolean = False)
        Me.SetParams(pServer, pUserName, pPassword, pPassiveMode, pUseSSL, pLocal_CurrentDirectory, pFTP_CurrentDirectory, pAutoDeleteOnGet)
    End Sub

    ''' <summary>
    ''' Every call resets all the passed settings; AutoDeleteOnGet falls back to False when omitted,
    ''' while AutoOverwrite and the retry count stay unchanged.
    ''' </summary>
    Public Sub SetParams(ByVal pServer As String, ByVal pUserName As String, ByVal pPassword As String, Optional ByVal pPassiveMode As Boolean = True, Optional ByVal pUseSSL As Boolean = False, Optional ByVal pLocal_CurrentDirectory As String = "", Optional ByVal pFTP_CurrentDirectory As String = "/", Optional ByVal pAutoDeleteOnGet As Boolean = False)
        cnFTP.Hostname = pServer
        cnFTP.Username = pUserName
        cnFTP.Password = pPassword
        cnFTP.UsePassiveMode = pPassiveMode
        cnFTP.UseSSL = pUseSSL
        Me.Local_CurrentDirectory = pLocal_CurrentDirectory
        ' The property setter is used on purpose so the trailing slash is added.
        Me.FTP_CurrentDirectory = pFTP_CurrentDirectory
        Me.AutoDeleteOnGet = pAutoDeleteOnGet
    End Sub

    Public Function FTPMkDir(ByVal pRep As String) As Boolean
        'Création d'un répertoire distant sans retry
        Dim lOldRetry As Integer
        lOldRetry = Me.cnFTP.Retry
        ' Directory creation makes a single attempt; the Finally block puts the previous retry
        ' count back even when the call throws.
        Me.cnFTP.Retry = 1
        Try
            Return Me.cnFTP.FtpCreateDirectory(pRep)
        Finally
            Me.cnFTP.Retry = lOldRetry
        End Try
    End Function
    ''' <summary>
    ''' Unlike FTP_CurrentDirectory, this sets the folder as given, without adding a trailing slash.
    ''' </summary>
    Public Sub SetCurrentDirectory(ByVal pRepertoire As String)
        'redéfinit le répertoire courant pour le Put
        Me.cnFTP.CurrentDirectory = pRepertoire
    End Sub
    Public Function FTPGetFileSize(ByVal FileName As String, Optional ByVal ZeroIfNotExist As Boolean = True) As Long
        'Return FTP's file size.
        'Return 0 if the file doesn't exist and ZeroIfNotExist is set
        Try
            Return cnFTP.GetFileSize(FileName, False)
        Catch ex As Exception
            ' Only an error whose message contains "(550)" is turned into 0; any other failure, or
            ' ZeroIfNotExist set to False, rethrows with the original stack. A missing file and an
            ' empty file both give 0.
            If ZeroIfNotExist AndAlso ex.Message.Contains("(550)") Then
                Return 0
            Else
                Throw
            End If
        End Try
    End Function
    Public Function FTPGetFileDateTime(ByVal FileName As String) As DateTime
        'Return FTP's file date and time
        Return cnFTP.GetFileDateTime(FileName)
    End Function
    Public Function FTPFileExist(ByVal FileName As String) As Boolean
        'Return True if the FTP file exists
        Return cnFTP.FtpFileExists(FileName)

    End Function

    Public Function FTPDelete(ByVal pFichier As String, Optional ByVal pRepertoire As String = "") As Boolean
        'Efface un fichier distant
        If pRepertoire = "" Then
            Return Me.cnFTP.FtpDelete(pFichier)
        Else
            Dim lOldRepertoire As String
            ' The caller's folder is saved and put back after a delete that returns, so deleting
            ' in another folder leaves the working folder as it was.
            lOldRepertoire = Me.cnFTP.CurrentDirectory
            Me.cnFTP.CurrentDirectory = pRepertoire
            Dim lRet As Boolean
            lRet = Me.cnFTP.FtpDelete(pFichier)
            Me.cnFTP.CurrentDirectory = lOldRepertoire
            Return lRet
        End If
    End Function

#End Region

End Class
