' Defines the asynchronous contract for a file store: listing a folder, reading, writing and
' moving files by full path. Subclasses such as FileStoreLocal must supply those four operations,
' while connecting and disposing have default behaviour.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Threading.Tasks

Public MustInherit Class FileStoreBase
      Implements IDisposable

#Region " IDisposable Support "
    Private m_blnDisposed As Boolean
    ''' <summary>
    ''' Only records that disposal has happened, so a second call changes nothing here.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.m_blnDisposed Then
            m_blnDisposed = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public MustOverride Function ListFilesAsync(strFullPath As String) As Task(Of List(Of String))
    Public MustOverride Function ReadFileAsync(strFullPath As String) As Task(Of String)
    Public MustOverride Function WriteFileAsync(strFullPath As String, strContent As String) As Task
    Public MustOverride Function MoveFileAsync(strSourceFullPath As String, strDestFullPath As String) As Task

    ''' <summary>
    ''' Returns an already completed task, so stores with no connection step need not override it.
    ''' </summary>
    Public Overridable Function ConnectAsync() As Task
        Return Task.CompletedTask
    End Function
End Class
