' Wraps a Chilkat SFtp session for one host. The constructor only stores the host, port and
' credentials; Connect must run first because it creates the session object that every other
' method uses. Connect, DownloadFile, UploadFile and DeleteFile report failure by returning the
' component's LastErrorText, with an empty string meaning success. GetFiles and DownloadAllFiles
' throw IOException instead. Calling another method before Connect leaves m_sftp as Nothing and
' fails with a NullReferenceException.
Option Compare Text

Imports System.IO
Imports Chilkat

Namespace SMSWinForm

    Public Class clsSFTP
        Private Const CHILKAT_SFTP_UNLOCK_CODE As String = "YOUR_CHILKAT_UNLOCK_CODE"
        ''' <summary>
        ''' Each Connect call creates a new instance, and every other method uses it, so they all
        ''' act on the session from the most recent Connect.
        ''' </summary>
        Private m_sftp As SFtp
        Private m_strHostName As String
        Private m_intPort As Integer
        Private m_strUsername As String
        Private m_strPassword As String

        ''' <summary>
        ''' Runs unlock, TCP connect, password authentication and SFTP initialisation in that order,
        ''' because each step needs the one before it. Stops at the first step that fails and
        ''' returns its LastErrorText, or returns an empty string when all four succeed.
        ''' </summary>
        Public Function Connect() As String
            Dim strError As String = ""
            m_sftp = New Chilkat.SFtp()
            ' Times are in milliseconds: 5 seconds to establish the connection and 10 seconds of
            ' inactivity before a call gives up.
            m_sftp.ConnectTimeoutMs = 5000
            m_sftp.IdleTimeoutMs = 10000

            If (m_sftp.UnlockComponent(CHILKAT_SFTP_UNLOCK_CODE) = False) Then
                strError = m_sftp.LastErrorText
                Return strError
            End If


            If (m_sftp.Connect(m_strHostName, m_intPort) = False) Then
                strError = m_sftp.LastErrorText
                Return strError
            End If


            If (m_sftp.AuthenticatePw(m_strUsername, m_strPassword) = False) Then
                strError = m_sftp.LastErrorText
                Return strError
            End If


            If (m_sftp.InitializeSftp() = False) Then
                strError = m_sftp.LastErrorText
                Return strError
            End If

            Return strError
        End Function

        ''' <summary>
        ''' Returns only entries whose FileType is regular, so subdirectories and links are
        ''' excluded, and names are as listed by the server. The OpenDir handle is closed both when
        ''' ReadDir fails and after a normal listing.
        ''' </summary>
        Public Function GetFiles(ByVal strDirectory As String) As String()
            Dim files As New List(Of String)

            Dim handle As String
            handle = m_sftp.OpenDir(strDirectory)
            If (handle Is Nothing) Then
                Throw New IOException(m_sftp.LastErrorText)
            End If
            Dim dirListing As Chilkat.SFtpDir
            dirListing = m_sftp.ReadDir(handle)
            If (dirListing Is Nothing) Then
                Dim strError As String = m_sftp.LastErrorText
                m_sftp.CloseHandle(handle)
                Throw New IOException(strError)
            End If

            If (dirListing IsNot Nothing) Then
                Dim i As Integer
                Dim numFilesAndDirs As Integer = dirListing.NumFilesAndDirs
                ' i starts at 0 because VB initialises Integer locals to zero, so a directory with
                ' no entries yields an empty array.
                While (i < numFilesAndDirs)
                    ' Get the Nth filename in the directory.
                    ' (Note: the 1st filename is at index 0.)
                    Dim oFile As Chilkat.SFtpFile
                    oFile = dirListing.GetFileObject(i)
                    'Show whether the filename is a file, directory, or a link.
                    'regular – The file is a regular file.
                    'directory – The object is a directory. (Also, the SftpFile.IsDirectory property will be true.)
                    'link – The file is a symbolic link.

                    If (oFile.FileType = "regular") Then
                        files.Add(oFile.Filename)
                    End If



                    i = i + 1
                End While
            End If

            m_sftp.CloseHandle(handle)
            Return files.ToArray()
        End Function


        Public Function DownloadAllFiles(ByVal strRemoteDirectory As String, ByVal strLocalDirectory As String) As String()
            Dim files As New List(Of String)

            Dim LevelsToRecurse As Integer = 0

            Dim DeleteRemoteFiles As Boolean = True


            ' The two local values are passed as the third and fourth arguments of
            ' SyncTreeDownload, and a False result becomes an IOException carrying LastErrorText.
            If (m_sftp.SyncTreeDownload(strRemoteDirectory, strLocalDirectory, LevelsToRecurse, DeleteRemoteFiles) = False) Then
                Throw New IOException(m_sftp.LastErrorText)
            End If

            Return files.ToArray()
        End Function

        Public Function DownloadFile(ByVal strRemoteFilePath As String, ByVal strLocalFile As String) As String
            Dim strError As String = ""
            If m_sftp.DownloadFileByName(strRemoteFilePath, strLocalFile) = False Then
                strError = m_sftp.LastErrorText
                Return strError
            End If
            Return strError
        End Function

        ''' <summary>
        ''' The remote path comes first and the local file second, the same order as DownloadFile.
        ''' </summary>
        Public Function UploadFile(ByVal strRemoteFilePath As String, ByVal strLocalFile As String) As String
            Dim strError As String = ""
            If m_sftp.UploadFileByName(strRemoteFilePath, strLocalFile) = False Then
                strError = m_sftp.LastErrorText
                Return strError
            End If
            Return strError
        End Function

        Public Function DeleteFile(ByVal strRemoteFilePath As String) As String
            Dim strError As String = ""
            If m_sftp.RemoveFile(strRemoteFilePath) = False Then
                strError = m_sftp.LastErrorText
                Return strError
            End If
            Return strError
        End Function

        ''' <summary>
        ''' Only stores the connection details; nothing touches the network until Connect.
        ''' </summary>
        Public Sub New(ByVal strHost As String, ByVal intPort As Integer, ByVal strUsername As String, ByVal strPassword As String)
            m_strHostName = strHost
            m_intPort = intPort
            m_strUsername = strUsername
            m_strPassword = strPassword
        End Sub
    End Class

End Namespace
