' Stands in for Chilkat.Email: the parts of a message that MailMan sends.
Imports System.Net.Mail

Public Class Email
    Private ReadOnly m_lstTo As New List(Of String)
    Private ReadOnly m_lstCC As New List(Of String)
    Private ReadOnly m_lstBcc As New List(Of String)
    Private ReadOnly m_lstFiles As New List(Of String)
    Public Property From As String
    Public Property Subject As String
    Public Property Body As String

    Public Function AddMultipleTo(strList As String) As Boolean
        m_lstTo.Add(strList)
        Return True
    End Function

    Public Function AddMultipleCC(strList As String) As Boolean
        m_lstCC.Add(strList)
        Return True
    End Function

    Public Function AddMultipleBcc(strList As String) As Boolean
        m_lstBcc.Add(strList)
        Return True
    End Function

    Public Function AddFileAttachment(strPath As String) As String
        m_lstFiles.Add(strPath)
        Return "application/octet-stream"
    End Function

    Friend Function ToMailMessage() As MailMessage
        Dim msg As New MailMessage With {.From = New MailAddress(From), .Subject = Subject, .Body = Body}
        For Each s In m_lstTo : msg.To.Add(s) : Next
        For Each s In m_lstCC : msg.CC.Add(s) : Next
        For Each s In m_lstBcc : msg.Bcc.Add(s) : Next
        For Each s In m_lstFiles : msg.Attachments.Add(New Attachment(s)) : Next
        Return msg
    End Function
End Class
