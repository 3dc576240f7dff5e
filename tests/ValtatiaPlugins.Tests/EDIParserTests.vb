Imports System.IO
Imports UglyToad.PdfPig.Writer
Imports Valtatia.Plugins.SMSWinForm

''' <summary>The order file parsers of the "SMS EDI File Importing" task.</summary>
Public Class EDIParserTests

    <Fact>
    Public Sub ParseEDINAV_CSV_TakesTheHeaderFromTheFirstRowAndEachItemOnce()
        ' GetTempFileName creates an empty file, which the next line overwrites. The file is
        ' deleted right after parsing.
        Dim strFile As String = Path.GetTempFileName()
        ' Three rows of one order. P1 appears twice, first with 4 and then with 9. P2's
        ' description is quoted because it contains a comma.
        File.WriteAllLines(strFile, {"C100,PO-7,2026-12-14,2026-12-16,,P1,,,Lamb Rack,4",
                                     "C100,PO-7,2026-12-14,2026-12-16,,P2,,,""Beef, Mince"",2.5",
                                     "C100,PO-7,2026-12-14,2026-12-16,,P1,,,Lamb Rack,9"})
        Dim objOrder = clsEDIParser.ParseEDINAV_CSV(strFile)
        File.Delete(strFile)
        Assert.Equal("C100", objOrder.CompanyCode)
        Assert.Equal("PO-7", objOrder.OrderNumber)
        ' The fourth column is read as the delivery date.
        Assert.Equal(New Date(2026, 12, 16), objOrder.DeliveryDate)
        Assert.Equal({"P1", "P2"}, objOrder.OrderDetails.Select(Function(d) d.ItemCode))
        ' P1 keeps the quantity of its first row, 4, and its repeat row of 9 is not added as a
        ' second item.
        Assert.Equal({4D, 2.5D}, objOrder.OrderDetails.Select(Function(d) d.Quantity))
        ' The quoted field is kept whole, comma included, without its quotes.
        Assert.Equal("Beef, Mince", objOrder.OrderDetails(1).ItemDescription)
    End Sub

    <Fact>
    Public Sub ParseEDIRegency_PDF_ReadsTheLabelledHeaderAndTheLinesAfterTheCodeRow()
        Dim strFile As String = Path.GetTempFileName()
        ' A one-page PDF is built with PdfPig. Each line is drawn 20 points below the one before,
        ' so text extraction sees separate lines.
        Dim pdfBuilder As New PdfDocumentBuilder()
        Dim pdfFont = pdfBuilder.AddStandard14Font(UglyToad.PdfPig.Fonts.Standard14Fonts.Standard14Font.Helvetica)
        Dim pdfPage = pdfBuilder.AddPage(UglyToad.PdfPig.Content.PageSize.A4)
        ' The header lines use a label followed by a colon. The item lines come after the Code row
        ' and before the Total row.
        Dim astrLines = {"Order No: R-55", "Vendor Name: Valley Meats", "Delivery Date: 2026-12-18",
                         "Code Description Qty Unit", "LR01 Lamb Rack Frenched 3 CTN", "BM02 Beef Mince 12.5 KG C-9", "Total 15.5"}
        For i As Integer = 0 To astrLines.Length - 1
            pdfPage.AddText(astrLines(i), 10, New UglyToad.PdfPig.Core.PdfPoint(40, 800 - i * 20), pdfFont)
        Next
        File.WriteAllBytes(strFile, pdfBuilder.Build())
        Dim objOrder = clsEDIParser.ParseEDIRegency_PDF(strFile)
        File.Delete(strFile)
        Assert.Equal("R-55", objOrder.OrderNumber)
        Assert.Equal("Valley Meats", objOrder.VendorName)
        Assert.Equal(New Date(2026, 12, 18), objOrder.DeliveryDate)
        Assert.Equal({"LR01", "BM02"}, objOrder.OrderDetails.Select(Function(d) d.ItemCode))
        Assert.Equal("Lamb Rack Frenched", objOrder.OrderDetails(0).ItemDescription)
        ' The second item line splits into code, description, quantity 12.5, unit KG and customer
        ' code C-9. The first has no customer code.
        Assert.Equal(12.5D, objOrder.OrderDetails(1).Quantity)
        Assert.Equal("KG", objOrder.OrderDetails(1).UOM)
        Assert.Equal("C-9", objOrder.OrderDetails(1).CustomerCodeCode)
    End Sub

End Class
