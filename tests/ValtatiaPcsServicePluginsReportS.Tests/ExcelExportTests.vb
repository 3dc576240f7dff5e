Imports System.IO
Imports System.Reflection
Imports ClosedXML.Excel
Imports Valtatia.PcsServicePlugins.ReportScheduler

Public Class ExcelExportTests

    <Fact>
    Public Sub ExportToExcel_WritesTheReportDataSheet()
        Dim tblData As New DataTable("Report Data")
        tblData.Columns.Add("Product", GetType(String))
        tblData.Columns.Add("Weight", GetType(Decimal))
        tblData.Rows.Add("BEEF01", 12.5D)
        Dim miExport = GetType(EmailReportAsExcel).GetMethod("ExportToExcel", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim abytExcel = DirectCast(miExport.Invoke(Nothing, {tblData}), Byte())

        Using wbExcel As New XLWorkbook(New MemoryStream(abytExcel))
            Dim wsData = wbExcel.Worksheet("Report Data")
            Assert.Equal("Product", wsData.Cell(1, 1).GetString())
            Assert.Equal(12.5D, wsData.Cell(2, 2).GetValue(Of Decimal)())
        End Using
    End Sub

End Class
