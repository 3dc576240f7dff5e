Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Threading.Tasks

'Traverses the local filesystem
Public Class FileStoreLocal
    Inherits FileStoreBase
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Every method here runs synchronously and returns a finished task, so errors are thrown
    ''' directly rather than through the task. strFullPath is the folder to list; it is created
    ''' if it does not exist yet.
    ''' Only top-level file names, without paths, are returned.
    ''' </summary>
    Public Overrides Function ListFilesAsync(strFullPath As String) As Task(Of List(Of String))
        'Ensure directory exists
        Dim strDirectory As String = strFullPath
        If Not Directory.Exists(strDirectory) Then
            Directory.CreateDirectory(strDirectory)
        End If

        'Return filenames
        Dim arrFiles As String() = Directory.GetFiles(strFullPath)
        Return Task.FromResult(New List(Of String)(arrFiles.Select(Function(s) Path.GetFileName(s))))
    End Function

    Public Overrides Function ReadFileAsync(strFullPath As String) As Task(Of String)
        'Ensure directory exists
        Dim strDirectory As String = Path.GetDirectoryName(strFullPath)
        If Not Directory.Exists(strDirectory) Then
            Directory.CreateDirectory(strDirectory)
        End If

        'Return contents
        Return Task.FromResult(File.ReadAllText(strFullPath))
    End Function

    Public Overrides Function WriteFileAsync(strFullPath As String, strContent As String) As Task
        'Ensure directory exists
        Dim strDirectory As String = Path.GetDirectoryName(strFullPath)
        If Not Directory.Exists(strDirectory) Then
            Directory.CreateDirectory(strDirectory)
        End If

        ' Replaces any existing file; text is written as UTF-8 without a byte order mark.
        File.WriteAllText(strFullPath, strContent)

        Return Task.CompletedTask
    End Function

    Public Overrides Function MoveFileAsync(strSourceFullPath As String, strDestFullPath As String) As Task
        'Ensure directories exist
        Dim strDirectory As String = Path.GetDirectoryName(strSourceFullPath)
        If Not Directory.Exists(strDirectory) Then
            Directory.CreateDirectory(strDirectory)
        End If
        strDirectory = Path.GetDirectoryName(strDestFullPath)
        If Not Directory.Exists(strDirectory) Then
            Directory.CreateDirectory(strDirectory)
        End If

        ' File.Move does not overwrite: an existing destination throws IOException. Creating the
        ' source folder does not create the source file.
        File.Move(strSourceFullPath, strDestFullPath)

        Return Task.CompletedTask
    End Function
End Class
