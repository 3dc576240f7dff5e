Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Threading.Tasks
Imports Renci.SshNet

'Traverses a remote filesystem over SFTP
Public Class FileStoreSftp
    Inherits FileStoreBase

    ''' <summary>
    ''' The single SFTP client used by every operation; it is created unconnected, so ConnectAsync
    ''' must finish before any list, read, write or move call.
    ''' </summary>
    Private ReadOnly m_scClient As SftpClient

    Public Sub New(strHost As String, intPort As Integer, strUser As String, strPass As String)
        MyBase.New()
        m_scClient = New SftpClient(strHost, intPort, strUser, strPass)
    End Sub

    Public Overrides Function ConnectAsync() As Task
        ' The blocking connect runs on a thread-pool task, so callers can await it.
        Return Task.Run(Sub() m_scClient.Connect())
    End Function

    ''' <summary>
    ''' Only the file names of regular files in strFullPath are returned, without paths.
    ''' </summary>
    Public Overrides Function ListFilesAsync(strFullPath As String) As Task(Of List(Of String))
        ' Directories and other non-regular entries are filtered out; an empty folder gives an
        ' empty list.
        Return Task.Run(Function() m_scClient.ListDirectory(strFullPath).Where(Function(f) f.IsRegularFile).Select(Function(f) f.Name).ToList())
    End Function

    Public Overrides Function ReadFileAsync(strFullPath As String) As Task(Of String)
        Return Task.Run(Function() m_scClient.ReadAllText(strFullPath))
    End Function

    ''' <summary>
    ''' Creates the missing folders of the path, then replaces any existing file.
    ''' </summary>
    Public Overrides Function WriteFileAsync(strFullPath As String, strContent As String) As Task
        Return Task.Run(Sub()
                            CreateParentDirectories(strFullPath)
                            ' UTF8Encoding(False) writes the text without a byte order mark, and
                            ' the True argument to UploadFile lets it overwrite an existing file.
                            Using msContent As New MemoryStream(New Text.UTF8Encoding(False).GetBytes(strContent))
                                m_scClient.UploadFile(msContent, strFullPath, True)
                            End Using
                        End Sub)
    End Function

    Public Overrides Function MoveFileAsync(strSourceFullPath As String, strDestFullPath As String) As Task
        Return Task.Run(Sub()
                            ' The destination's folders are created first, so the rename has an
                            ' existing target folder.
                            CreateParentDirectories(strDestFullPath)
                            m_scClient.RenameFile(strSourceFullPath, strDestFullPath)
                        End Sub)
    End Function

    Private Sub CreateParentDirectories(strFullPath As String)
        ' For "a/b/c.txt" the parts are a, b and c.txt; the loop skips the last part (the file
        ' name) and creates "a", then "a/b".
        Dim astrParts As String() = strFullPath.Split("/"c)
        Dim strDirectory As String = String.Empty
        For intIndex As Integer = 0 To astrParts.Length - 2
            strDirectory = If(intIndex = 0, astrParts(0), strDirectory & "/" & astrParts(intIndex))
            ' With a leading slash, "/x/y.txt" gives an empty first part, which is skipped here,
            ' and then "/x"; a path with no slash creates nothing.
            If strDirectory <> String.Empty AndAlso Not m_scClient.Exists(strDirectory) Then m_scClient.CreateDirectory(strDirectory)
        Next
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Disconnects only if connected, then disposes the client, before base cleanup runs.
            If m_scClient.IsConnected Then m_scClient.Disconnect()
            m_scClient.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
