' Declares one shared function that takes a file path and returns a string.
Imports System
Imports System.Data.SqlClient

Public Class clsEDINAVExporting

    Public Shared Function ExportInvoiceCSV(strFilePath As String) As String

    End Function

End Class
