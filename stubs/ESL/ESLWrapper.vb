' Plain stand-in for the electronic shelf label system's client: a device is not rebuilt, so the calls
' only write what they were given to the trace and complete.
Public Class ESLAPIConfiguration
    Public Property APIURL As String
    Public Property PublicKeyURL As String
    Public Property LoginURL As String
    Public Property Username As String
    Public Property Password As String
End Class

Public Class ESLWrapper
    Private ReadOnly m_config As ESLAPIConfiguration

    Public Sub New(config As ESLAPIConfiguration)
        m_config = config
    End Sub

    Public Function ConnectToESL() As Task
        Trace.WriteLine("ESL stand-in: connect " & m_config.APIURL)
        Return Task.CompletedTask
    End Function

    Public Function BatchImport(model As Model.BatchImportItem, intRetry As Integer) As Task
        Trace.WriteLine($"ESL stand-in: import {model.itemList.Count} item(s) for store {model.storeID}")
        Return Task.CompletedTask
    End Function

    Public Function BatchBind(model As Model.BatchBindItem, intRetry As Integer) As Task
        Trace.WriteLine($"ESL stand-in: bind {model.tagItemBinds.Count} tag(s) for store {model.storeId}")
        Return Task.CompletedTask
    End Function
End Class
