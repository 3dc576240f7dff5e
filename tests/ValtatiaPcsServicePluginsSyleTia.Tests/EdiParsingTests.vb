' Part 005: the EDI file formats the imports read (Melrinia and WMP XML, Melrinia CSV, WMP Excel).
Imports System.IO
Imports System.Xml.Serialization

Public Class EdiParsingTests

    ''' <summary>
    ''' CSV columns bind by number through these element names: Field3 is the third column, so the
    ''' second and fourth columns (the date and the 21.0) are left unread.
    ''' </summary>
    Public Class DailyRecLine
        <XmlElement("Field1")> Public Property FreshFrozen As String
        <XmlElement("Field3")> Public Property Code As String
        <XmlElement("Field5")> Public Property NetWeight As Decimal
        <XmlElement("Field6")> Public Property Barcode As String
    End Class

    <Fact>
    Public Sub MelriniaCartonsXmlGivesTypedCartonsInOrder()
        ' The input has an empty RunNumber, an unrelated Other element between the cartons and a
        ' second carton with only two fields; the assertions expect Other skipped, the empty
        ' RunNumber read as Nothing and 7 read as a number.
        Dim mc = MelriniaCartons.Deserialize(XElement.Parse(
            "<Cartons><Carton><ProductCode>P1</ProductCode><NetWeight>12.5</NetWeight><Pieces>3</Pieces><RunNumber></RunNumber>" &
            "<TransactionDateAndTime>2024-05-01T10:00:00</TransactionDateAndTime></Carton><Other/><Carton><ProductCode>P2</ProductCode><RunNumber>7</RunNumber></Carton></Cartons>"))
        Assert.Equal({"P1", "P2"}, mc.Cartons.Select(Function(c) c.ProductCode))
        Assert.Equal(12.5D, mc.Cartons(0).NetWeight)
        Assert.Equal(3, mc.Cartons(0).Pieces)
        Assert.Equal(New Date(2024, 5, 1, 10, 0, 0), mc.Cartons(0).TransactionDateAndTime)
        Assert.Null(mc.Cartons(0).RunNumber)
        Assert.Equal(7, mc.Cartons(1).RunNumber)
    End Sub

    <Fact>
    Public Sub MelriniaSaleXmlGivesPalletsWithTheirCartonSerials()
        ' The second, empty Pallet element yields no pallet, since Assert.Single requires exactly
        ' one.
        Dim ms = MelriniaSale.Deserialize(XElement.Parse(
            "<Sale><SALESORDER>SO9</SALESORDER><TransferLocation>Cold</TransferLocation><Carton><List>" &
            "<Pallet><PalletNumber>PL1</PalletNumber><Cartons><C>S1</C><C>S2</C></Cartons></Pallet><Pallet/></List></Carton></Sale>"))
        Assert.Equal("SO9", ms.SalesOrder)
        Assert.Equal("Cold", ms.TransferLocation)
        Assert.Equal("PL1", Assert.Single(ms.Pallets).PalletNumber)
        Assert.Equal({"S1", "S2"}, ms.Pallets(0).CartonSerials)
    End Sub

    <Fact>
    Public Sub MelriniaDailyRecCsvBindsFieldNumbersAndQuotedCommas()
        ' The blank line between the two records adds no record, with False the first line is read
        ' as data, and the quoted "P,1" stays one field.
        Dim lst = Csv.Load(Of DailyRecLine)(New StringReader("Fresh,2024-05-01,""P,1"",21.0,20.5,0109312345678904" & vbCrLf & vbCrLf & "Frozen,2024-05-02,P2,11,10,X"), False)
        Assert.Equal(2, lst.Count)
        Assert.Equal("P,1", lst(0).Code)
        Assert.Equal(20.5D, lst(0).NetWeight)
        Assert.Equal("0109312345678904", lst(0).Barcode)
        Assert.Equal("Frozen", lst(1).FreshFrozen)
    End Sub

    <Fact>
    Public Sub MelriniaDailyRecCsvKeepsQuotedLineBreaksAndReadsEmptyCellsAsNoValue()
        ' A CRLF inside quotes stays in the field, and the all-empty second row gives 0 for the
        ' decimal and an empty string for the text column.
        Dim lst = Csv.Load(Of DailyRecLine)(New StringReader("Fresh,2024-05-01,""P" & vbCrLf & "1"",21.0,20.5,0109312345678904" & vbCrLf & ",,,,,"), False)
        Assert.Equal(2, lst.Count)
        Assert.Equal("P" & vbCrLf & "1", lst(0).Code)
        Assert.Equal("0109312345678904", lst(0).Barcode)
        Assert.Equal(0D, lst(1).NetWeight)
        Assert.Equal("", lst(1).Barcode)
    End Sub

    <Fact>
    Public Sub WmpOffalExcelMapsHeadersAndSerialDates()
        ' A GUID in the name keeps concurrent runs from sharing the workbook file.
        Dim strFile = Path.Combine(Path.GetTempPath(), "SyleTiaOffal" & Guid.NewGuid().ToString("N") & ".xlsx")
        Using xlBook As New ClosedXML.Excel.XLWorkbook()
            Dim xlSheet = xlBook.AddWorksheet("Offal")
            ' The padded " PRODUCT " header still maps to Product, and the Unknown column has no
            ' property, so its values are ignored.
            xlSheet.Cell(1, 1).Value = " PRODUCT " : xlSheet.Cell(1, 2).Value = "Sgtr Date" : xlSheet.Cell(1, 3).Value = "Net (kg)" : xlSheet.Cell(1, 4).Value = "Unknown"
            xlSheet.Cell(2, 1).Value = "Liver" : xlSheet.Cell(2, 2).Value = New Date(2024, 3, 4) : xlSheet.Cell(2, 3).Value = 9.75 : xlSheet.Cell(2, 4).Value = "x"
            ' A text cell in the date column gives Date.MinValue rather than an error.
            xlSheet.Cell(3, 1).Value = "Heart" : xlSheet.Cell(3, 2).Value = "not a date" : xlSheet.Cell(3, 3).Value = 4
            xlBook.SaveAs(strFile)
        End Using
        Try
            Dim lst = modExcel.LoadDataModelFromExcel(Of WmpOffal)(strFile, 0)
            Assert.Equal({"Liver", "Heart"}, lst.Select(Function(o) o.Product))
            Assert.Equal(New Date(2024, 3, 4), lst(0).SlaughterDate)
            Assert.Equal(9.75D, lst(0).NetWeight)
            Assert.Equal(Date.MinValue, lst(1).SlaughterDate)
        Finally
            ' Runs in Finally so the file is removed even when an assertion fails.
            File.Delete(strFile)
        End Try
    End Sub

End Class
