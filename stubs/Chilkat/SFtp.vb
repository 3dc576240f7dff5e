' Stands in for Chilkat.SFtp, SFtpDir and SFtpFile. The licence check (see Unlock.vb) always refuses, so
' every call fails as the real component does when it is not unlocked, with LastErrorText saying why.
Public Class SFtp
    Public Property ConnectTimeoutMs As Integer
    Public Property IdleTimeoutMs As Integer
    Public Property LastErrorText As String = ""

    Private Function Refuse() As Boolean
        LastErrorText = NotUnlocked
        Return False
    End Function

    Public Function UnlockComponent(strCode As String) As Boolean
        Return Refuse()
    End Function

    Public Function Connect(strHost As String, intPort As Integer) As Boolean
        Return Refuse()
    End Function

    Public Function AuthenticatePw(strUser As String, strPassword As String) As Boolean
        Return Refuse()
    End Function

    Public Function InitializeSftp() As Boolean
        Return Refuse()
    End Function

    Public Function OpenDir(strPath As String) As String
        Refuse()
        Return Nothing
    End Function

    Public Function ReadDir(strHandle As String) As SFtpDir
        Refuse()
        Return Nothing
    End Function

    Public Function CloseHandle(strHandle As String) As Boolean
        Return Refuse()
    End Function

    Public Function DownloadFileByName(strRemotePath As String, strLocalPath As String) As Boolean
        Return Refuse()
    End Function

    Public Function UploadFileByName(strRemotePath As String, strLocalPath As String) As Boolean
        Return Refuse()
    End Function

    Public Function RemoveFile(strRemotePath As String) As Boolean
        Return Refuse()
    End Function

    Public Function SyncTreeDownload(strRemoteRoot As String, strLocalRoot As String, intMode As Integer, blnRecurse As Boolean) As Boolean
        Return Refuse()
    End Function
End Class

''' <summary>A directory listing; ReadDir gives none while the component is not unlocked.</summary>
Public Class SFtpDir
    Public ReadOnly Property NumFilesAndDirs As Integer

    Public Function GetFileObject(intIndex As Integer) As SFtpFile
        Throw New ArgumentOutOfRangeException(NameOf(intIndex))
    End Function
End Class

Public Class SFtpFile
    Public ReadOnly Property Filename As String
    Public ReadOnly Property FileType As String
End Class
