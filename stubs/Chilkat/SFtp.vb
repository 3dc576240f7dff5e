' Stands in for Chilkat.SFtp, SFtpDir and SFtpFile: an SFTP session through SSH.NET, once unlocked (see Unlock.vb).
Imports System.IO
Imports Renci.SshNet

Public Class SFtp
    Private m_blnUnlocked As Boolean
    Private m_strHost As String
    Private m_intPort As Integer
    Private m_client As SftpClient
    Public Property ConnectTimeoutMs As Integer
    Public Property IdleTimeoutMs As Integer
    Public Property LastErrorText As String = ""

    Public Function UnlockComponent(strCode As String) As Boolean
        LastErrorText = NotUnlocked
        Return m_blnUnlocked
    End Function

    Private Function Run(action As Action) As Boolean
        If Not m_blnUnlocked Then
            LastErrorText = NotUnlocked
            Return False
        End If
        Try
            action()
            Return True
        Catch ex As Exception
            LastErrorText = ex.Message
            Return False
        End Try
    End Function

    Public Function Connect(strHost As String, intPort As Integer) As Boolean
        Return Run(Sub()
                       m_strHost = strHost
                       m_intPort = intPort
                   End Sub)
    End Function

    Public Function AuthenticatePw(strUser As String, strPassword As String) As Boolean
        Return Run(Sub()
                       m_client = New SftpClient(m_strHost, m_intPort, strUser, strPassword)
                       If ConnectTimeoutMs > 0 Then m_client.ConnectionInfo.Timeout = TimeSpan.FromMilliseconds(ConnectTimeoutMs)
                       If IdleTimeoutMs > 0 Then m_client.OperationTimeout = TimeSpan.FromMilliseconds(IdleTimeoutMs)
                       m_client.Connect()
                   End Sub)
    End Function

    Public Function InitializeSftp() As Boolean
        Return Run(Sub()
                       If m_client Is Nothing OrElse Not m_client.IsConnected Then Throw New InvalidOperationException("Not connected.")
                   End Sub)
    End Function

    ''' <summary>The handle is the directory's path.</summary>
    Public Function OpenDir(strPath As String) As String
        Return If(Run(Sub() m_client.ListDirectory(strPath)), strPath, Nothing)
    End Function

    Public Function ReadDir(strHandle As String) As SFtpDir
        Dim dir As SFtpDir = Nothing
        Run(Sub() dir = New SFtpDir(m_client.ListDirectory(strHandle).Where(Function(f) f.Name <> "." AndAlso f.Name <> "..").ToList()))
        Return dir
    End Function

    Public Function CloseHandle(strHandle As String) As Boolean
        Return Run(Sub()
                   End Sub)
    End Function

    Public Function DownloadFileByName(strRemotePath As String, strLocalPath As String) As Boolean
        Return Run(Sub()
                       Using fs As FileStream = File.Create(strLocalPath)
                           m_client.DownloadFile(strRemotePath, fs)
                       End Using
                   End Sub)
    End Function

    Public Function UploadFileByName(strRemotePath As String, strLocalPath As String) As Boolean
        Return Run(Sub()
                       Using fs As FileStream = File.OpenRead(strLocalPath)
                           m_client.UploadFile(fs, strRemotePath)
                       End Using
                   End Sub)
    End Function

    Public Function RemoveFile(strRemotePath As String) As Boolean
        Return Run(Sub() m_client.DeleteFile(strRemotePath))
    End Function

    ''' <summary>Mode 0 downloads every file of the remote tree; blnRecurse goes into sub-directories.</summary>
    Public Function SyncTreeDownload(strRemoteRoot As String, strLocalRoot As String, intMode As Integer, blnRecurse As Boolean) As Boolean
        Return Run(Sub() DownloadTree(strRemoteRoot, strLocalRoot, blnRecurse))
    End Function

    Private Sub DownloadTree(strRemote As String, strLocal As String, blnRecurse As Boolean)
        Directory.CreateDirectory(strLocal)
        For Each f In m_client.ListDirectory(strRemote)
            If f.IsDirectory Then
                If blnRecurse AndAlso f.Name <> "." AndAlso f.Name <> ".." Then DownloadTree(f.FullName, Path.Combine(strLocal, f.Name), True)
            ElseIf f.IsRegularFile Then
                Using fs As FileStream = File.Create(Path.Combine(strLocal, f.Name))
                    m_client.DownloadFile(f.FullName, fs)
                End Using
            End If
        Next
    End Sub
End Class

Public Class SFtpDir
    Private ReadOnly m_lstFiles As List(Of Renci.SshNet.Sftp.ISftpFile)

    Friend Sub New(lstFiles As List(Of Renci.SshNet.Sftp.ISftpFile))
        m_lstFiles = lstFiles
    End Sub

    Public ReadOnly Property NumFilesAndDirs As Integer
        Get
            Return m_lstFiles.Count
        End Get
    End Property

    Public Function GetFileObject(intIndex As Integer) As SFtpFile
        Return New SFtpFile(m_lstFiles(intIndex))
    End Function
End Class

Public Class SFtpFile
    Private ReadOnly m_file As Renci.SshNet.Sftp.ISftpFile

    Friend Sub New(file As Renci.SshNet.Sftp.ISftpFile)
        m_file = file
    End Sub

    Public ReadOnly Property Filename As String
        Get
            Return m_file.Name
        End Get
    End Property

    ''' <summary>"regular", "directory" or "link".</summary>
    Public ReadOnly Property FileType As String
        Get
            Return If(m_file.IsDirectory, "directory", If(m_file.IsSymbolicLink, "link", If(m_file.IsRegularFile, "regular", "unknown")))
        End Get
    End Property
End Class
