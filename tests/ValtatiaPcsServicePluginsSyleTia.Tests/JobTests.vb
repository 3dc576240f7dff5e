Imports System.IO

''' <summary>One run per job through the PCS service stand-in: the task found by its name, its schema applied,
''' run with Key=Value parameters on the SQL Server stand-in, files from a temp folder.</summary>
Public Class JobTests
    ' The tables the tests seed come from the plug-in's schema, which the host applies before each run.
    Shared Sub New()
        ' The static constructor runs once, before the first test touches the class. It applies
        ' the PCS schema and then the SMS schema, each taken from its own DatabaseSchemaSource
        ' call, so every test after it can seed and query tables in either database.
        PcsServiceHost.SchemaUpdater.Apply(PCS, New DatabaseSchemaSource().GetPcsDatabaseSchemaXml())
        PcsServiceHost.SchemaUpdater.Apply(SMS, New DatabaseSchemaSource().GetSmsDatabaseSchemaXml())
    End Sub

    ''' <summary>
    ''' Three cartons go through one XML file. B1 is added with a slaughter date, B2 is added
    ''' without one, and B2 is then deleted. The checks cover the derived tare, expiry and location
    ''' of B1, that B2 ends up sold, and that the delete adds no row of its own.
    ''' </summary>
    <Fact>
    Public Sub MelriniaCartonsAddsCartonsAndMarksDeletedOnesSold()
        Dim strKey As String = Nothing
        ' strKey is handed to NewFolder before it is used anywhere. It is then appended to every
        ' product code, barcode and name, so rows seeded by different tests can be told apart in
        ' the shared databases.
        Dim strFolder = NewFolder(strKey)
        AddProduct("M" & strKey)
        File.WriteAllText(Path.Combine(strFolder, "In", "Export1.xml"), $"<Cartons>
<Carton><TransactionType>Carton Add</TransactionType><ProductCode>M{strKey}</ProductCode><TransactionDateAndTime>2024-05-01T10:00:00</TransactionDateAndTime>
 <SlaughterDate>2024-04-30T00:00:00</SlaughterDate><NetWeight>20.5</NetWeight><GrossWeight>21.5</GrossWeight><Pieces>4</Pieces><Barcode>B1{strKey}</Barcode></Carton>
<Carton><TransactionType>Carton Add</TransactionType><ProductCode>M{strKey}</ProductCode><TransactionDateAndTime>2024-05-01T10:00:00</TransactionDateAndTime>
 <NetWeight>10</NetWeight><GrossWeight>11</GrossWeight><Pieces>2</Pieces><Barcode>B2{strKey}</Barcode></Carton>
<Carton><TransactionType>Carton Delete</TransactionType><ProductCode>M{strKey}</ProductCode><TransactionDateAndTime>2024-05-02T10:00:00</TransactionDateAndTime><Barcode>B2{strKey}</Barcode></Carton>
</Cartons>")
        ' FolderParams takes the folder, then a file mask, then the job's Key=Value parameters.
        ' DeleteStateID and DefaultBBO are the values the assertions below depend on.
        Run("Import Melrinia EDI XML Cartons", FolderParams(strFolder, "*.xml", "GradeCode=G", "OperatorCode=1", "CreateStateID=1", "DeleteStateID=2", "PalletLocationID=3",
            "TransactionNote=N", "TransactionSupplier=S", "DefaultTransactionPC=PC" & strKey, "DefaultBBO=10"))
        ' A file that is processed without any failure is expected to move from In to Done under
        ' its own name.
        Assert.True(File.Exists(Path.Combine(strFolder, "Done", "Export1.xml")))
        ' The expected tare of 1.0 is the gross weight minus the net weight (21.5 − 20.5).
        Assert.Equal(1.0D, CDec(Scalar("SELECT fldTransactionTareWeight FROM [Transaction] WHERE fldExternalSerial = @p0", "B1" & strKey)))
        ' The expected expiry of 2024-05-10 equals the carton's SlaughterDate of 2024-04-30 plus
        ' DefaultBBO=10 days. It is not the transaction date plus 10, which would give 2024-05-11.
        Assert.Equal(New Date(2024, 5, 10), CDate(Scalar("SELECT fldTransactionExpiryDate FROM [Transaction] WHERE fldExternalSerial = @p0", "B1" & strKey)))
        ' PalletLocationID=3 from the parameters is expected on the carton's TransactionAdditional
        ' row, found through the join on fldTransactionID.
        Assert.Equal(3L, CLng(Scalar("SELECT a.fldPalletLocationID FROM [Transaction] t JOIN TransactionAdditional a ON a.fldTransactionID = t.fldTransactionID WHERE t.fldExternalSerial = @p0", "B1" & strKey)))
        ' B2 was added and then deleted within the same file, so exactly one row with its serial
        ' should exist, and that row should be flagged sold.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM [Transaction] WHERE fldExternalSerial = @p0 AND fldTransactionSold = @p1", "B2" & strKey, True)))
        ' Only two rows exist for the product, B1 and B2. The Carton Delete element marks the
        ' existing row and does not insert a third.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM [Transaction] WHERE fldProductCode = @p0", "M" & strKey)))
    End Sub

    ''' <summary>
    ''' A carton already in PCS under barcode B1 is updated in place and not duplicated. Its net
    ''' weight goes from the seeded 5 to the file's 6, and its date takes the full 10:00 time from
    ''' TransactionDateAndTime rather than only the day.
    ''' </summary>
    <Fact>
    Public Sub MelriniaCartonsUpdateAnExistingCartonWithItsTimeOfDay()
        Dim strKey As String = Nothing
        Dim strFolder = NewFolder(strKey)
        AddProduct("M" & strKey)
        ' AddCarton returns the new transaction ID. That ID lets the assertion read back this
        ' exact row.
        Dim lngID = AddCarton("M" & strKey, "B1" & strKey, 5D)
        File.WriteAllText(Path.Combine(strFolder, "In", "Export1.xml"), $"<Cartons><Carton><TransactionType>Carton Add</TransactionType><ProductCode>M{strKey}</ProductCode>
 <TransactionDateAndTime>2024-05-01T10:00:00</TransactionDateAndTime><NetWeight>6</NetWeight><GrossWeight>7</GrossWeight><Pieces>4</Pieces><Barcode>B1{strKey}</Barcode></Carton></Cartons>")
        Run("Import Melrinia EDI XML Cartons", FolderParams(strFolder, "*.xml", "GradeCode=G", "OperatorCode=1", "CreateStateID=1", "DeleteStateID=2", "PalletLocationID=3",
            "TransactionNote=N", "TransactionSupplier=S", "DefaultTransactionPC=PC" & strKey))
        ' Row returns the selected columns as an array in SELECT order. The array is compared
        ' element by element against the expected weight and datetime.
        Assert.Equal({6D, New Date(2024, 5, 1, 10, 0, 0)}, Row(PCS, "SELECT fldTransactionNetWeight, fldTransactionDateTime FROM [Transaction] WHERE fldTransactionID = @p0", lngID))
    End Sub

    ''' <summary>
    ''' Two cartons are seeded under one processor. The CSV names only K plus a new carton N. G,
    ''' which is absent from the file, is expected to be sold. K stays unsold. N is created with a
    ''' derived tare and kill date, and the discrepancy is logged.
    ''' </summary>
    <Fact>
    Public Sub MelriniaDailyRecSellsCartonsMissingFromTheFileAndCreatesNewOnes()
        Dim strKey As String = Nothing
        Dim strFolder = NewFolder(strKey)
        ' NewEan supplies the EAN that is embedded in the GTIN part of the barcodes below, and
        ' AddProduct links the product to it.
        Dim lngEan As Long = NewEan()
        AddProduct("D" & strKey, lngEan)
        ' The processor ID both scopes which stock is reconciled and identifies this run's
        ' ActivityLog entry in the LIKE pattern below.
        Dim lngProcessor = AddProcessor("P" & strKey)
        ' GS1 barcodes: the GTIN (01) finds the product, the serial (21) the carton.
        Dim strGtin = $"010{lngEan}021"
        Dim lngGone = AddCarton("D" & strKey, strGtin & "G" & strKey, 5D, lngProcessor)
        Dim lngKept = AddCarton("D" & strKey, strGtin & "K" & strKey, 7D, lngProcessor)
        ' Each CSV line has six fields, and the last one is the full barcode. For N the weight
        ' pair is 12.5 and 12, which gives the 0.5 tare asserted below. K's pair of 7.5 and 7
        ' leaves its stored weight of 7 unchanged.
        File.WriteAllText(Path.Combine(strFolder, "In", "Rec.csv"), $"Fresh,2024-05-06,X,7.5,7,{strGtin}K{strKey}" & vbCrLf & $"Fresh,2024-05-06,X,12.5,12,{strGtin}N{strKey}")
        Run("Import Melrinia EDI CSV Daily Rec", FolderParams(strFolder, "*.csv", "GradeCode=G", "OperatorCode=1", "StateID=1", "TransactionPC=PC" & strKey,
            "PalletLocationID=3", "TransactionNote=N", "TransactionSupplier=S", "ProcessorCode=P" & strKey))
        ' G was seeded for this processor but does not appear in Rec.csv, so the job is expected
        ' to mark it sold.
        Assert.True(CBool(Scalar("SELECT fldTransactionSold FROM [Transaction] WHERE fldTransactionID = @p0", lngGone)))
        Assert.False(CBool(Scalar("SELECT fldTransactionSold FROM [Transaction] WHERE fldTransactionID = @p0", lngKept)))
        ' The new carton N is found by its serial together with the product code, because the
        ' product was resolved from the GTIN inside its barcode.
        Assert.Equal(0.5D, CDec(Scalar("SELECT fldTransactionTareWeight FROM [Transaction] WHERE fldExternalSerial = @p0 AND fldProductCode = @p1", strGtin & "N" & strKey, "D" & strKey)))
        ' The kill date is the working day before production: Friday for a Monday.
        Assert.Equal(New Date(2024, 5, 3), CDate(Scalar("SELECT a.TransactionKillDate FROM [Transaction] t JOIN TransactionAdditional a ON a.fldTransactionID = t.fldTransactionID WHERE t.fldExternalSerial = @p0", strGtin & "N" & strKey)))
        ' The LIKE pattern combines the file name and the processor ID to pick this run's log
        ' entry. NumMissingRemote of 1 is the count of stored cartons absent from the file, which
        ' here is just G.
        Assert.Contains("""NumMissingRemote"":1", CStr(Scalar("SELECT JSON FROM ActivityLog WHERE ActivityType = 'StockImportDiscrepancy' AND JSON LIKE @p0", $"%Rec.csv%{lngProcessor}%")))
    End Sub

    ''' <summary>
    ''' Two stored cartons (10.25 + 9.75 = 20) are sold on one SMS order, and a third barcode, SX,
    ''' is unknown to PCS. The order, its line weight and note, the sold flags, and a new 20 kg
    ''' pallet at the Sold location are all checked.
    ''' </summary>
    <Fact>
    Public Sub MelriniaSalesPalletsTheCartonsAndSellsThemOnOneSmsOrder()
        Dim strKey As String = Nothing
        Dim strFolder = NewFolder(strKey)
        AddProduct("S" & strKey)
        Dim lngStore = AddPalletLocation("Store" & strKey)
        Dim lngSold = AddPalletLocation("Sold" & strKey)
        Dim lngA = AddCartonAt("S" & strKey, "SA" & strKey, 10.25D, lngStore)
        Dim lngB = AddCartonAt("S" & strKey, "SB" & strKey, 9.75D, lngStore)
        ' AddSmsCustomer returns an integer that the job receives as both EmployeeCode and
        ' SalesRepCode.
        Dim intEmployee = AddSmsCustomer(strKey, "S" & strKey)
        File.WriteAllText(Path.Combine(strFolder, "In", "Sale.xml"), $"<Sale><SALESORDER>SO{strKey}</SALESORDER><Carton><List>
<Pallet><PalletNumber>1</PalletNumber><Cartons><C>SA{strKey}</C><C>SB{strKey}</C></Cartons></Pallet>
<Pallet><PalletNumber>2</PalletNumber><Cartons><C>SX{strKey}</C></Cartons></Pallet></List></Carton></Sale>")
        ' OrderLineNote holds a {UseByWeekly} placeholder, which the job is expected to fill into
        ' the order line note.
        Run("Import Melrinia EDI XML Sales", FolderParams(strFolder, "*.xml", "OperatorCode=1", "PalletLocation=Sold" & strKey, "EmployeeCode=" & intEmployee,
            "SalesRepCode=" & intEmployee, "CompanyCode=C" & strKey, "OrderLineNote=BB {UseByWeekly}"))
        ' The carton that PCS doesn't hold is reported and the file goes to the failed folder; the rest is sold.
        Assert.Contains("SX" & strKey, File.ReadAllText(Directory.GetFiles(Path.Combine(strFolder, "Failed"), "*.txt").Single()))
        ' The SALESORDER text from the file becomes the SMS OrderNo, and the order is looked up by
        ' that value.
        Dim intOrder = CInt(Exec(SMS, "SELECT OrderID FROM Orders WHERE OrderNo = @p0", "SO" & strKey))
        ' The single missing carton, SX, is counted in the order note, even though the rest of the
        ' file still goes through.
        Assert.Equal("1 carton(s) not found", CStr(Exec(SMS, "SELECT OrderNote FROM Orders WHERE OrderID = @p0", intOrder)))
        Assert.Equal(20D, CDec(Exec(SMS, "SELECT OrderItemWeight FROM OrdersDetails WHERE OrderID = @p0", intOrder)))
        ' The expected note is the filled template, then the carton count of 2, the weight of
        ' 20.000, and the two transaction IDs in seeding order.
        Assert.StartsWith("BB 27/2024:2C20.000K SERIAL NO: " & lngA & ", " & lngB, CStr(Exec(SMS, "SELECT OrderItemNote FROM OrdersDetails WHERE OrderID = @p0", intOrder)))
        ' Both cartons must point at the new order ID and be flagged sold. The IN clause keeps
        ' other tests' rows out of the count.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM [Transaction] WHERE fldTransactionOrderID = @p0 AND fldTransactionSold = @p1 AND fldTransactionID IN (@p2, @p3)", intOrder, True, lngA, lngB)))
        ' The two sold cartons are expected to share one pallet at the Sold location whose weight
        ' is their sum, 20.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM PalletDetails d JOIN Pallet p ON p.fldPalletID = d.fldPalletID WHERE p.fldPalletLocationID = @p0 AND p.fldPalletWeight = @p1", lngSold, 20D)))
    End Sub

    ''' <summary>
    ''' A carton that is already sold is transferred to a new location with MarkUnsold=True. The
    ''' sold flag must flip back to false, and the old location must be kept as the previous one.
    ''' </summary>
    <Fact>
    Public Sub MelriniaTransfersMoveTheCartonsAndMarkThemUnsold()
        Dim strKey As String = Nothing
        Dim strFolder = NewFolder(strKey)
        AddProduct("T" & strKey)
        Dim lngFrom = AddPalletLocation("From" & strKey)
        Dim lngTo = AddPalletLocation("To" & strKey)
        Dim lngCarton = AddCartonAt("T" & strKey, "TA" & strKey, 10D, lngFrom)
        ' Scalar is used here only to run the UPDATE. The carton starts out sold so that the
        ' effect of MarkUnsold can be seen.
        Scalar("UPDATE [Transaction] SET fldTransactionSold = @p0 WHERE fldTransactionID = @p1", True, lngCarton)
        File.WriteAllText(Path.Combine(strFolder, "In", "Move.xml"), $"<Sale><Carton><List><Pallet><PalletNumber>1</PalletNumber><Cartons><C>TA{strKey}</C></Cartons></Pallet></List></Carton></Sale>")
        Run("Import Melrinia EDI XML Transfers", FolderParams(strFolder, "*.xml", "TransferLocationID=" & lngTo, "MarkUnsold=True"))
        Assert.True(File.Exists(Path.Combine(strFolder, "Done", "Move.xml")))
        Assert.False(CBool(Scalar("SELECT fldTransactionSold FROM [Transaction] WHERE fldTransactionID = @p0", lngCarton)))
        ' Both IDs are read back as Long and compared as a pair: the current location first, then
        ' the previous one.
        Assert.Equal({lngTo, lngFrom}, {CLng(Scalar("SELECT fldPalletLocationID FROM TransactionAdditional WHERE fldTransactionID = @p0", lngCarton)),
                                        CLng(Scalar("SELECT fldPreviousLocationID FROM TransactionAdditional WHERE fldTransactionID = @p0", lngCarton))})
    End Sub

    <Fact>
    Public Sub TeltaBexKillsCreateTheLotAndOneKillPerBody()
        Dim strKey As String = Nothing
        NewFolder(strKey)
        Dim intProducer As Integer = NewNumber()
        Using tbsApi As New TeltaBexStandIn()
            ' The lot's CurrentHead of 2 is matched against fldHeadCount when the lot is looked up
            ' below.
            Dim jlLot As New JDLot With {.LotName = "L" & strKey, .LotKillDate = Date.Today, .CurrentHead = 2, .TailtagOrPIC = "PIC1"}
            ' Body 1 carries a hot weight with four decimals, a long-form sex, a grade wrapped in
            ' asterisks, and a numeric bruise. Each of these has a converted form in the assertion
            ' below.
            jlLot.Bodies.Add(New JDLotBody With {.BodyID = 1, .KillDate = Date.Today, .Sex = "Female", .Grade = "*YG*", .BodyHotWeight = 250.1234D, .LeftColdWeight = 120.5D, .RightColdWeight = 121D, .RightBruise = 2})
            ' Body 2 has no hot weight, only BodyColdWeight, and its grade is a digit. The
            ' assertion expects 240 as the kill weight and the grade as a Short MSA grade code.
            jlLot.Bodies.Add(New JDLotBody With {.BodyID = 2, .Sex = "M", .Grade = "3", .BodyColdWeight = 240D})
            tbsApi.Lots.Add(jlLot)
            tbsApi.Lots.Add(New JDLot With {.LotName = "Old" & strKey, .LotKillDate = Date.Today.AddYears(-1), .CurrentHead = 1})
            Run("Import TeltaBex API Kills", tbsApi.Params("ProducerID=" & intProducer, "SpecieCode=1", "ProcessorID=1", "VendorID=1", "OperatorCode=1", "KillNote=K" & strKey))
        End Using
        ' A count of 1 shows that the lot dated a year ago was not imported for this producer.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM Lot WHERE fldProducerID = @p0", intProducer)))
        Dim lngLot = CLng(Scalar("SELECT fldLotID FROM Lot WHERE ExternalID = @p0 AND fldProducerID = @p1 AND fldHeadCount = 2", "L" & strKey, intProducer))
        ' The expected conversions are "Female" to "F", "*YG*" to "YG", 250.1234 to 250.123, the
        ' bruise 2 to the text "2", and the right side weight of 121 taken from RightColdWeight.
        Assert.Equal({"F", "YG", 250.123D, "2", 121D}, Row(PCS, "SELECT fldKillSex, fldGradeCode, fldKillWeight, fldBruiseRight, fldKillRightSideWeight FROM Kill WHERE fldLotID = @p0 AND fldBodyNo = 1", lngLot))
        Assert.Equal({"M", 240D, 3S}, Row(PCS, "SELECT fldKillSex, fldKillWeight, fldMSAGradeCode FROM Kill WHERE fldLotID = @p0 AND fldBodyNo = 2", lngLot))
    End Sub

    ''' <summary>
    ''' Products from the API are created in both PCS and SMS, modelled on the template PLU. The PCS
    ''' product code is the EAN taken from the GTIN. The product whose GTIN is only "123" must not
    ''' be created.
    ''' </summary>
    <Fact>
    Public Sub TeltaBexProductsCreatesPcsAndSmsProductsFromTheTemplate()
        Dim strKey As String = Nothing
        NewFolder(strKey)
        AddProductTemplate("TPL" & strKey)
        Dim lngEan = NewEan()
        Using tbsApi As New TeltaBexStandIn()
            ' The GTIN is the EAN with a 0 before and after it. The assertions expect the product
            ' code to be the bare EAN, RefrigerationCode "F" to set frozen, and Active "Y" to
            ' leave SMS ProductInactive false.
            tbsApi.Products.Add(New JDProduct With {.ProductID = "JD" & strKey, .GTIN = $"0{lngEan}0", .FullDescription = "Rump " & strKey, .ShortName = "Rump", .Active = "Y", .RefrigerationCode = "F"})
            tbsApi.Products.Add(New JDProduct With {.ProductID = "Short" & strKey, .GTIN = "123", .Active = "Y"})
            Run("Import TeltaBex API Products", tbsApi.Params("ProductSyncTemplatePLU=TPL" & strKey))
        End Using
        Dim strCode = lngEan.ToString()
        Assert.Equal({"JD" & strKey, "Rump " & strKey, True}, Row(PCS, "SELECT ProductExternalSyncID, fldProductDescription, fldProductFrozen FROM Product WHERE fldProductCode = @p0", strCode))
        ' FreightCost and the best before offset are expected on the new product. They are not set
        ' on the API product, so they can only come from the template added by AddProductTemplate.
        Assert.Equal(1.5D, CDec(Scalar("SELECT FreightCost FROM ProductAdditional WHERE ProductCode = @p0", strCode)))
        Assert.Equal(21, CInt(Scalar("SELECT fldProductBestBeforeOffset FROM ProductExpiry WHERE fldProductCode = @p0", strCode)))
        Assert.Equal({"JD" & strKey, lngEan, False}, Row(SMS, "SELECT IntegrationSystemProductID, ProductEANBarcode, ProductInactive FROM Product WHERE ProductPLUCode = @p0", strCode))
        ' Row returns Nothing when no row matches. That is how the test shows the short-GTIN
        ' product was skipped.
        Assert.Null(Row(PCS, "SELECT 1 FROM Product WHERE ProductExternalSyncID = @p0", "Short" & strKey))
    End Sub

    ''' <summary>
    ''' Three API cartons cover three cases. CA is new and available, so it is created. CB already
    ''' exists and is no longer available, so it is sold, given the delete state and moved. CG names
    ''' an unknown product, so it fails and holds back the stored last-carton date.
    ''' </summary>
    <Fact>
    Public Sub TeltaBexCartonsCreatesNewCartonsAndSellsOnesNoLongerAvailable()
        Dim strKey As String = Nothing
        NewFolder(strKey)
        Dim lngEan = NewEan()
        AddProduct("C" & strKey, lngEan)
        Dim lngFrom = AddPalletLocation("From" & strKey)
        Dim lngExisting = AddCartonAt("C" & strKey, "CB" & strKey, 5D, lngFrom)
        Using tbsApi As New TeltaBexStandIn()
            tbsApi.Products.Add(New JDProduct With {.ProductID = "JC" & strKey, .GTIN = $"0{lngEan}0"})
            tbsApi.Cartons.Add(New JDCarton With {.CartonID = 1, .Barcode = "CA" & strKey, .ProductID = "JC" & strKey, .AusmeatPieces = 3, .NominalWeight = 12.5D, .GrossWeight = 13D,
                .ProducedDate = Date.Today, .SlaughterDate = Date.Today.AddDays(-2), .IsAvailable = True})
            tbsApi.Cartons.Add(New JDCarton With {.CartonID = 2, .Barcode = "CB" & strKey, .ProductID = "JC" & strKey, .NominalWeight = 5D, .ProducedDate = Date.Today, .IsAvailable = False})
            tbsApi.Cartons.Add(New JDCarton With {.CartonID = 3, .Barcode = "CG" & strKey, .ProductID = "Gone" & strKey, .ProducedDate = Date.Today.AddDays(-2)})
            ' lngFrom + 1 only needs to differ from lngFrom, so the move shows up as a change of
            ' location. EnableCartonAvailableSold is the setting under which the unavailable CB
            ' gets sold.
            Run("Import TeltaBex API Cartons", tbsApi.Params("GradeCode=G", "OperatorCode=1", "CreateStateID=1", "DeleteStateID=2", "PalletLocationID=" & (lngFrom + 1),
                "TransactionNote=N", "TransactionSupplier=S", "TransactionPC=PC" & strKey, "EnableCartonAvailableSold=True"))
        End Using
        ' The new carton CA gets 3 pieces, a net weight of 12.5 from NominalWeight, a tare of 13 −
        ' 12.5 = 0.5, is left unsold, and takes CreateStateID 1.
        Assert.Equal({3, 12.5D, 0.5D, False, 1L}, Row(PCS, "SELECT fldTransactionPieces, fldTransactionNetWeight, fldTransactionTareWeight, fldTransactionSold, fldTransactionStateID FROM [Transaction] WHERE fldExternalSerial = @p0", "CA" & strKey))
        ' The subquery counts rows carrying CB's barcode. A count of 1 shows the existing row was
        ' updated to sold with DeleteStateID 2 and not duplicated.
        Assert.Equal({True, 2L, 1}, Row(PCS, "SELECT fldTransactionSold, fldTransactionStateID, (SELECT COUNT(*) FROM [Transaction] WHERE fldExternalSerial = @p1) FROM [Transaction] WHERE fldTransactionID = @p0", lngExisting, "CB" & strKey))
        Assert.Equal({lngFrom + 1, lngFrom}, Row(PCS, "SELECT fldPalletLocationID, fldPreviousLocationID FROM TransactionAdditional WHERE fldTransactionID = @p0", lngExisting))
        ' The carton that failed keeps the stored date at or before its day, so the next run asks for it again.
        Assert.True(CDate(Exec(PCS, "SELECT fldConfigValue FROM Config WHERE fldConfigKey = 'PcsServiceTeltaBexLastCartonDate'")) <= Date.Today.AddDays(-2))
    End Sub

    ''' <summary>
    ''' Only the dispatched order becomes an SMS order. Its line quantity, carton count and weight
    ''' are checked, and its carton is sold against it. The open order is ignored. The dispatched
    ''' order with an unknown product fails and keeps the stored last-sale date from moving past it.
    ''' </summary>
    <Fact>
    Public Sub TeltaBexSalesImportsDispatchedOrdersAndSellsTheirCartons()
        Dim strKey As String = Nothing
        NewFolder(strKey)
        Dim lngEan = NewEan()
        AddProduct("E" & strKey, lngEan)
        Dim intEmployee = AddSmsCustomer(strKey, "E" & strKey)
        Dim lngCarton = AddCartonAt("E" & strKey, "EA" & strKey, 11D, 1)
        Dim intOrderNo As Integer = NewNumber(), intLine As Integer = NewNumber()
        ' A new SMS orders location is inserted, and SCOPE_IDENTITY returns its ID. The job is
        ' expected to resolve OrderLocation=Cool by description to that ID.
        Dim intLocation = CInt(Exec(SMS, "INSERT INTO OrdersLocation (OrdersLocationDescription, OrdersLocationActive) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", "Cool" & strKey, True))
        Using tbsApi As New TeltaBexStandIn()
            tbsApi.Products.Add(New JDProduct With {.ProductID = "JE" & strKey, .GTIN = $"0{lngEan}0"})
            Dim joOrder As New JDOrder With {.OrderNo = intOrderNo, .BuyerReference = "PO" & strKey, .OrderStatusText = "DISPATCHED", .OrderCreatedDateTime = Date.Now}
            ' The line asks for up to 2 units and has shipped 1. The single carton links back
            ' through SalesOrderNo and SalesOrderLine.
            joOrder.Lines.Add(New JDOrderLine With {.OrderLineNo = intLine, .ProductID = "JE" & strKey, .MaxAmount = 2, .ShippedAmount = 1, .CurrentNominal = 11D, .MinProdDate = Date.Today.AddDays(-3), .MaxProdDate = Date.Today})
            tbsApi.Orders.Add(joOrder)
            tbsApi.Orders.Add(New JDOrder With {.OrderNo = intOrderNo + 1, .BuyerReference = "Open" & strKey, .OrderStatusText = "Open", .OrderCreatedDateTime = Date.Now})
            Dim joFailing As New JDOrder With {.OrderNo = NewNumber(), .OrderStatusText = "Dispatched", .OrderCreatedDateTime = Date.Today.AddDays(-2)}
            joFailing.Lines.Add(New JDOrderLine With {.OrderLineNo = 1, .ProductID = "Gone" & strKey})
            tbsApi.Orders.Add(joFailing)
            tbsApi.Cartons.Add(New JDCarton With {.CartonID = 1, .Barcode = "EA" & strKey, .ProductID = "JE" & strKey, .ProducedDate = Date.Today.AddDays(-1), .SalesOrderNo = intOrderNo, .SalesOrderLine = intLine})
            Run("Import TeltaBex API Sales", tbsApi.Params("EmployeeCode=" & intEmployee, "SalesRepCode=" & intEmployee, "CompanyCode=C" & strKey, "OrderLocation=Cool" & strKey))
        End Using
        ' The API OrderNo is stored as ExternalOrderID. The SMS OrderNo is expected to take the
        ' BuyerReference.
        Dim arrOrder = Row(SMS, "SELECT OrderID, OrderNo, OrdersLocationID FROM Orders WHERE ExternalOrderID = @p0", intOrderNo.ToString())
        Assert.Equal({"PO" & strKey, intLocation}, arrOrder.Skip(1))
        ' The quantity of 2 follows MaxAmount, while the carton count of 1 and the weight of 11
        ' follow the one linked carton.
        Assert.Equal({2D, 1, 11D}, Row(SMS, "SELECT OrderItemQuantity, OrdersDetailCartonCount, OrderItemWeight FROM OrdersDetails WHERE OrderID = @p0", arrOrder(0)))
        Assert.Equal({True, arrOrder(0)}, Row(PCS, "SELECT fldTransactionSold, fldTransactionOrderID FROM [Transaction] WHERE fldTransactionID = @p0", lngCarton))
        Assert.Null(Row(SMS, "SELECT 1 FROM Orders WHERE OrderNo = @p0", "Open" & strKey))
        ' The order that failed keeps the stored date at or before its day, so the next run asks for it again.
        Assert.True(CDate(Exec(SMS, "SELECT fldConfigValue FROM Config WHERE fldConfigKey = 'PcsServiceTeltaBexLastSaleDate'")) <= Date.Today.AddDays(-2))
    End Sub

    ''' <summary>
    ''' Cartons whose sales order is absent from the API order list are grouped into an SMS order
    ''' with OrderNo '[Unknown]'. The carton whose order is listed, OC, is left for the sales job
    ''' and gets no SMS order here.
    ''' </summary>
    <Fact>
    Public Sub TeltaBexOtherSalesImportsSalesThatNoReportedOrderHolds()
        Dim strKey As String = Nothing
        NewFolder(strKey)
        Dim lngEan = NewEan()
        AddProduct("O" & strKey, lngEan)
        Dim intEmployee = AddSmsCustomer(strKey, "O" & strKey)
        Dim lngCarton = AddCartonAt("O" & strKey, "OA" & strKey, 8D, 1)
        Dim intHidden As Integer = NewNumber()
        Dim intLocation = CInt(Exec(SMS, "INSERT INTO OrdersLocation (OrdersLocationDescription, OrdersLocationActive) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", "Cool" & strKey, True))
        Using tbsApi As New TeltaBexStandIn()
            tbsApi.Products.Add(New JDProduct With {.ProductID = "JO" & strKey, .GTIN = $"0{lngEan}0"})
            ' OA is already in PCS. OB is not, yet it still counts toward the order line. Both
            ' have a LastTransaction of yesterday, inside the 30-to-0 day search window.
            For Each strBarcode In {"OA", "OB"}
                tbsApi.Cartons.Add(New JDCarton With {.Barcode = strBarcode & strKey, .ProductID = "JO" & strKey, .NominalWeight = 8D, .ProducedDate = Date.Today.AddDays(-2),
                    .LastTransaction = Date.Today.AddDays(-1), .SalesOrderNo = intHidden, .SalesOrderLine = 1})
            Next
            ' A carton of a reported order is left to "Import TeltaBex API Sales".
            tbsApi.Cartons.Add(New JDCarton With {.Barcode = "OC" & strKey, .ProductID = "JO" & strKey, .ProducedDate = Date.Today.AddDays(-2), .SalesOrderNo = intHidden + 1, .SalesOrderLine = 1})
            tbsApi.Orders.Add(New JDOrder With {.OrderNo = intHidden + 1, .OrderCreatedDateTime = Date.Today.AddDays(-1)})
            Run("Import TeltaBex API Other Sales", tbsApi.Params("EmployeeCode=" & intEmployee, "SalesRepCode=" & intEmployee, "CompanyCode=C" & strKey, "SearchPreviousDaysStart=30", "SearchPreviousDaysEnd=0", "OrderLocation=Cool" & strKey))
        End Using
        Dim intOrder = CInt(Exec(SMS, "SELECT OrderID FROM Orders WHERE ExternalOrderID = @p0 AND OrderNo = '[Unknown]'", intHidden.ToString()))
        Assert.Equal(Of Object)(intLocation, Exec(SMS, "SELECT OrdersLocationID FROM Orders WHERE OrderID = @p0", intOrder))
        ' The two 8 kg cartons sum to 16 for both quantity and weight, with a carton count of 2.
        ' The one PCS-held carton, OA, is sold against the new order.
        Assert.Equal({16D, 2, 16D}, Row(SMS, "SELECT OrderItemQuantity, OrdersDetailCartonCount, OrderItemWeight FROM OrdersDetails WHERE OrderID = @p0", intOrder))
        Assert.Equal({True, intOrder}, Row(PCS, "SELECT fldTransactionSold, fldTransactionOrderID FROM [Transaction] WHERE fldTransactionID = @p0", lngCarton))
        Assert.Null(Row(SMS, "SELECT 1 FROM Orders WHERE ExternalOrderID = @p0", (intHidden + 1).ToString()))
    End Sub

    ''' <summary>
    ''' One file holds two orders. Order 0 names WA plus an unknown WX, and order 1 names WB. Both
    ''' known cartons move to a new location, WX is written to a failure report, and each order logs
    ''' its own counts.
    ''' </summary>
    <Fact>
    Public Sub WmpTransfersMoveTheOrdersCartonsAndReportMissingOnes()
        Dim strKey As String = Nothing
        Dim strFolder = NewFolder(strKey)
        AddProduct("W" & strKey)
        Dim lngFrom = AddPalletLocation("From" & strKey)
        Dim lngA = AddCartonAt("W" & strKey, "WA" & strKey, 10D, lngFrom)
        Dim lngB = AddCartonAt("W" & strKey, "WB" & strKey, 10D, lngFrom)
        File.WriteAllText(Path.Combine(strFolder, "In", "T.xml"), $"<Orders><Order><ORDERID>1</ORDERID><Pallet><PalletID>P1</PalletID><Barcode>WA{strKey}</Barcode><Barcode>WX{strKey}</Barcode></Pallet></Order>
<Order><ORDERID>2</ORDERID><Pallet><PalletID>P2</PalletID><Barcode>WB{strKey}</Barcode></Pallet></Order></Orders>")
        ' Run returns the job's log text, which the count messages below are searched in.
        Dim strLog = Run("Import WMP EDI XML Transfers", FolderParams(strFolder, "*.xml", "TransferLocationID=" & (lngFrom + 1), "MarkUnsold=False"))
        ' The failure report is the single .txt file in Failed, and it must name the missing
        ' barcode.
        Assert.Contains("WX" & strKey, File.ReadAllText(Directory.GetFiles(Path.Combine(strFolder, "Failed"), "*.txt").Single()))
        ' Each order logs its own counts.
        Assert.Contains("order index 0. 1 cartons not found, 1 cartons updated, 0 cartons unchanged.", strLog)
        Assert.Contains("order index 1. 1 cartons updated, 0 cartons unchanged.", strLog)
        For Each lngCarton In {lngA, lngB}
            Assert.Equal({lngFrom + 1, lngFrom}, Row(PCS, "SELECT fldPalletLocationID, fldPreviousLocationID FROM TransactionAdditional WHERE fldTransactionID = @p0", lngCarton))
        Next
    End Sub

    ''' <summary>
    ''' A GS1 barcode with a serial creates carton N or updates the existing U. A barcode that is
    ''' only the GTIN, with no 21 serial, creates nothing. The product count of 2 shows the third
    ''' element produced no row.
    ''' </summary>
    <Fact>
    Public Sub WmpCartonsCreateAndUpdateCartonsFoundByTheirGs1Barcode()
        Dim strKey As String = Nothing
        Dim strFolder = NewFolder(strKey)
        Dim lngEan = NewEan()
        AddProduct("B" & strKey, lngEan)
        Dim strGtin = $"010{lngEan}021"
        Dim lngExisting = AddCartonAt("B" & strKey, strGtin & "U" & strKey, 5D, 1)
        ' The format template takes the barcode as {0} and the net weight as {1}. The gross weight
        ' of 20.5 is shared, so the tares are 0.5 for N and 1.0 for U.
        Dim strCarton = "<Carton><Barcode>{0}</Barcode><ProductionDate>2024-05-01T08:00:00</ProductionDate><NetWeight>{1}</NetWeight><GrossWeight>20.5</GrossWeight><Pieces>4</Pieces><SlaughterDate>2024-04-29T00:00:00</SlaughterDate></Carton>"
        File.WriteAllText(Path.Combine(strFolder, "In", "Carton_1.xml"), "<Cartons>" & String.Format(strCarton, strGtin & "N" & strKey, 20) & String.Format(strCarton, strGtin & "U" & strKey, 19.5) &
            String.Format(strCarton, $"010{lngEan}0", 1) & "</Cartons>")
        ' The mask Carton_*.xml limits which files in the In folder the job picks up.
        Run("Import WMP EDI XML Cartons", FolderParams(strFolder, "Carton_*.xml", "GradeCode=G", "OperatorCode=1", "StateID=4", "PalletLocationID=" & 7, "TransactionNote=N", "TransactionSupplier=S", "TransactionPC=PC" & strKey))
        Assert.True(File.Exists(Path.Combine(strFolder, "Done", "Carton_1.xml")))
        ' N is created with the file's net weight and pieces, StateID 4 and the given expiry. Its
        ' product is resolved from the GTIN embedded in the barcode.
        Assert.Equal({"B" & strKey, 20D, 0.5D, 4, 4L, New Date(2024, 6, 30)}, Row(PCS, "SELECT fldProductCode, fldTransactionNetWeight, fldTransactionTareWeight, fldTransactionPieces, fldTransactionStateID, fldTransactionExpiryDate FROM [Transaction] WHERE fldExternalSerial = @p0", strGtin & "N" & strKey))
        Assert.Equal({19.5D, 1D, 4}, Row(PCS, "SELECT fldTransactionNetWeight, fldTransactionTareWeight, fldTransactionPieces FROM [Transaction] WHERE fldTransactionID = @p0", lngExisting))
        Assert.Equal(New Date(2024, 5, 1, 8, 0, 0), CDate(Scalar("SELECT fldTransactionDateTime FROM [Transaction] WHERE fldTransactionID = @p0", lngExisting)))
        ' U was seeded at location 1. It is expected at the parameter's location 7 with 1 as the
        ' previous location, and with the file's SlaughterDate as its kill date.
        Assert.Equal({7L, 1L, New Date(2024, 4, 29)}, Row(PCS, "SELECT fldPalletLocationID, fldPreviousLocationID, TransactionKillDate FROM TransactionAdditional WHERE fldTransactionID = @p0", lngExisting))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM [Transaction] WHERE fldProductCode = @p0", "B" & strKey)))
    End Sub

    ''' <summary>
    ''' Three cartons of 7 kg are seeded. The sheet lists K at 7.0004, which counts as matched, and
    ''' H at 7.5, which is a weight error but is not sold. G is absent, so it is sold. The logged
    ''' counts are 1 matched, 1 missing remote, 0 missing local and 1 weight error.
    ''' </summary>
    <Fact>
    Public Sub WmpDailyRecSellsCartonsMissingFromTheSheetAndLogsWeightMismatches()
        Dim strKey As String = Nothing
        Dim strFolder = NewFolder(strKey)
        Dim lngEan = NewEan()
        AddProduct("R" & strKey, lngEan)
        Dim lngProcessor = AddProcessor("P" & strKey)
        Dim strGtin = $"010{lngEan}021"
        Dim lngKept = AddCarton("R" & strKey, strGtin & "K" & strKey, 7D, lngProcessor)
        Dim lngHeavier = AddCarton("R" & strKey, strGtin & "H" & strKey, 7D, lngProcessor)
        Dim lngGone = AddCarton("R" & strKey, strGtin & "G" & strKey, 7D, lngProcessor)
        Using xlBook As New ClosedXML.Excel.XLWorkbook()
            Dim xlSheet = xlBook.AddWorksheet("Stock")
            ' The header row names the two columns the job reads: the barcode and the weight.
            xlSheet.Cell(1, 1).Value = "Barcode" : xlSheet.Cell(1, 2).Value = "Inventory Item Weight"
            xlSheet.Cell(2, 1).Value = strGtin & "K" & strKey : xlSheet.Cell(2, 2).Value = 7.0004
            xlSheet.Cell(3, 1).Value = strGtin & "H" & strKey : xlSheet.Cell(3, 2).Value = 7.5
            xlBook.SaveAs(Path.Combine(strFolder, "In", "Rec.xlsx"))
        End Using
        Run("Import WMP EDI XLSX Daily Rec", FolderParams(strFolder, "*.xlsx", "ProcessorCode=P" & strKey))
        ' The Select produces the three sold flags in the order K, H, G, and they are compared
        ' with the expected array.
        Assert.Equal({False, False, True}, {lngKept, lngHeavier, lngGone}.Select(Function(l) CBool(Scalar("SELECT fldTransactionSold FROM [Transaction] WHERE fldTransactionID = @p0", l))))
        Dim strLog = CStr(Scalar("SELECT JSON FROM ActivityLog WHERE ActivityType = 'StockImportDiscrepancy' AND JSON LIKE @p0", $"%Rec.xlsx%{lngProcessor}%"))
        Assert.Contains("""NumMatched"":1,""NumMissingRemote"":1,""NumMissingLocal"":0,""NumWeightError"":1", strLog)
    End Sub

    ''' <summary>
    ''' Two offal rows share all values except the barcode. Only the row whose barcode has a serial
    ''' after the GTIN becomes a carton, so the Scalar lookup by product code finds a single row.
    ''' </summary>
    <Fact>
    Public Sub WmpOffalCreatesCartonsFromTheSheetRows()
        Dim strKey As String = Nothing
        Dim strFolder = NewFolder(strKey)
        Dim lngEan = NewEan()
        AddProduct("F" & strKey, lngEan)
        Using xlBook As New ClosedXML.Excel.XLWorkbook()
            Dim xlSheet = xlBook.AddWorksheet("Offal")
            Dim arrHeaders = {"Product", "Sgtr Date", "Prod Date", "Pieces", "Gross (kg)", "Net (kg)", "Barcode"}
            For i = 0 To arrHeaders.Length - 1
                xlSheet.Cell(1, i + 1).Value = arrHeaders(i)
            Next
            For Each intRow In {2, 3}
                xlSheet.Cell(intRow, 1).Value = "Liver" : xlSheet.Cell(intRow, 2).Value = New Date(2024, 3, 4) : xlSheet.Cell(intRow, 3).Value = New Date(2024, 3, 5)
                xlSheet.Cell(intRow, 4).Value = 6 : xlSheet.Cell(intRow, 5).Value = 10.5 : xlSheet.Cell(intRow, 6).Value = 9.75
            Next
            ' Row 2 gets a full GS1 barcode with a 21 serial. Row 3 gets only the GTIN.
            xlSheet.Cell(2, 7).Value = $"010{lngEan}021F{strKey}" : xlSheet.Cell(3, 7).Value = $"010{lngEan}0"
            xlBook.SaveAs(Path.Combine(strFolder, "In", "Offal.xlsx"))
        End Using
        Run("Import WMP EDI Excel Offal", FolderParams(strFolder, "*.xlsx", "GradeCode=G", "OperatorCode=1", "StateID=4", "PalletLocationID=9", "TransactionNote=N", "TransactionSupplier=S", "DefaultBBO=5"))
        Assert.True(File.Exists(Path.Combine(strFolder, "Done", "Offal.xlsx")))
        Dim lngID = CLng(Scalar("SELECT fldTransactionID FROM [Transaction] WHERE fldProductCode = @p0", "F" & strKey))
        ' The expected tare is Gross minus Net (10.5 − 9.75 = 0.75). The transaction date is Prod
        ' Date 2024-03-05, and the expiry is that date plus DefaultBBO=5 days, which is
        ' 2024-03-10.
        Assert.Equal({$"010{lngEan}021F{strKey}", 6, 9.75D, 0.75D, New Date(2024, 3, 5), New Date(2024, 3, 10)}, Row(PCS, "SELECT fldExternalSerial, fldTransactionPieces, fldTransactionNetWeight, fldTransactionTareWeight, fldTransactionDateTime, fldTransactionExpiryDate FROM [Transaction] WHERE fldTransactionID = @p0", lngID))
        ' The kill date comes from the Sgtr Date column, 2024-03-04, and the location comes from
        ' PalletLocationID=9.
        Assert.Equal({9L, New Date(2024, 3, 4)}, Row(PCS, "SELECT fldPalletLocationID, TransactionKillDate FROM TransactionAdditional WHERE fldTransactionID = @p0", lngID))
    End Sub

End Class
