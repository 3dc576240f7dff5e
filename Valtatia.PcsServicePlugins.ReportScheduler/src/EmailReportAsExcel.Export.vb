Imports System.IO
Imports ClosedXML.Excel

Partial Public Class EmailReportAsExcel

    ''' <summary>
    ''' Writes the table to an .xlsx workbook: one worksheet named after the table, a header row
    ''' of column names, then one row per data row.
    ''' </summary>
    Private Shared Function ExportToExcel(ByVal tblData As DataTable) As Byte()
        Using wbExcel As New XLWorkbook()
            wbExcel.Worksheets.Add(tblData)
            Using msExcel As New MemoryStream()
                wbExcel.SaveAs(msExcel)
                Return msExcel.ToArray()
            End Using
        End Using
    End Function

End Class
