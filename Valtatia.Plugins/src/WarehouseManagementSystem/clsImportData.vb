' Copies warehouse data from the database named by the BIMConnectionString setting into the one
' named by SQLConnectionSMS: samples and bags from vw_Lot_Assay_Data, sales orders and lines from
' vw_Sales_Orders, and links from sold bags to order lines. Each function reads its settings
' through clsConfig and pulls source rows. It then writes either row by row through the cls
' helpers, or by loading whole tables into lists, merging in memory by key and saving each list
' once. Status and state descriptions form a shared lookup that grows as new text appears. Samples
' are written before bags, because each bag takes its sample ID from the samples already merged.
' Option Compare Text makes string =, <> and Select Case ignore case.
Option Compare Text

Imports System.Data.SqlTypes
Imports System.Runtime.CompilerServices
Imports System.Net.Http

Imports Wedderburn.SamPlus.Model.DTO

Imports Valtatia.Logging

Namespace WarehouseManagementSystem

    ''' <summary>
    ''' Holds only Friend Shared functions that open and close their own connections, so no state is
    ''' kept between calls. Each returns True when its outer Try completes and False after logging
    ''' an exception that escapes it. An exception inside a per-row Try is logged with the row's key
    ''' and the loop moves on, so True does not mean every row was written.
    ''' </summary>
    Public Class clsImportData
#Region "Import data"

        Private Structure LookupKey
            Public OrderID As Guid
            Public OrderLineNumber As Integer
            Public Sub New(ByVal gOrderID As Guid, ByVal intOrderLineNumber As Integer)
                OrderID = gOrderID
                OrderLineNumber = intOrderLineNumber
            End Sub
        End Structure

        ''' <summary>
        ''' Key for the order detail lookup in SyncBagsAndOrders: order Guid plus product code.
        ''' ValueType equality compares the ProductCode field with String.Equals, so this match is
        ''' exact and case-sensitive, unlike the comparisons governed by Option Compare Text.
        ''' </summary>
        Private Structure LookupKey2
            Public OrderID As Guid
            Public ProductCode As String
            Public Sub New(ByVal gOrderID As Guid, ByVal strProductCode As String)
                OrderID = gOrderID
                ProductCode = strProductCode
            End Sub
        End Structure

        ''' <summary>
        ''' Full sample and bag import. It reads every distinct Sample Ref in the view and every row
        ''' not marked 'Sold', then inserts or updates one sample per ref and one bag per row
        ''' through the row-level helpers on a single destination connection. Unlike ImportSamples,
        ''' existing samples are updated as well and no source query can be replaced by a file.
        ''' </summary>
        Friend Shared Function ImportSamplesAll(strConnectionString As String) As Boolean
            Dim strBIMConnectionString As String
            Dim strBIMStartSyncDate As String
            Dim strBIMLastSyncPeriod As String
            Dim dtBIMStartSyncDate As DateTime
            Dim dsSrcSample As DataSet
            Dim dsSrc As DataSet
            Dim dsSampleStates As DataSet

            Dim strSampleCode As String
            Dim drSampleData() As DataRow
            Dim strProductionDate As String
            Dim dtSampleDate As DateTime
            Dim strSampleState As String
            Dim dsStockStatus As DataSet
            Dim drStockStatus() As DataRow
            Dim gTmpSampleStateID As Guid

            Dim strStockLotNo As String
            Dim strProductCodeSource As String
            Dim decWeightSource As Decimal
            Dim gTmpBagID As Guid
            Dim gTmpSampleID As Guid
            Dim decFC As Decimal

            ' Per-bag flag. True lets the bag's status be overwritten; it turns False only when
            ' the stored bag is already in the Sold or Loaded status.
            Dim bIsOKToUpdate As Boolean
            ' Stored bag row, read only to check its current status before deciding which columns
            ' to overwrite.
            Dim drBag As clsBag.clsDrBag

            Dim dtCurrentDateTime As DateTime
            Dim tsTimeTaken As TimeSpan
            Dim strSMSConnectionString As String

            Try
                ' This first connection only reads settings, using the connection string passed
                ' in. All sample and bag writes go to the SQLConnectionSMS database read here.
                Using cnSourceApp = New SqlClient.SqlConnection(strConnectionString)
                    cnSourceApp.Open()
                    ' An empty value here makes the function skip the whole import at the If
                    ' below.
                    strBIMConnectionString = clsConfig.GetValue(cnSourceApp, "BIMConnectionString")

                    Dim intMonths As Integer = -6
                    strBIMLastSyncPeriod = clsConfig.GetValue(cnSourceApp, "LastSyncPeriod")
                    If Not String.IsNullOrEmpty(strBIMLastSyncPeriod) AndAlso IsNumeric(strBIMLastSyncPeriod) Then
                        intMonths = CInt(strBIMLastSyncPeriod) * -1
                    End If
                    Dim newerDate As Date = Now.AddMonths(intMonths)

                    strBIMStartSyncDate = clsConfig.GetValue(cnSourceApp, "LastSyncDate")
                    If Not String.IsNullOrEmpty(strBIMStartSyncDate) AndAlso IsDate(strBIMStartSyncDate) Then
                        dtBIMStartSyncDate = CDate(strBIMStartSyncDate)
                        dtBIMStartSyncDate = dtBIMStartSyncDate.AddMonths(intMonths)
                    End If

                    ' Destination database for samples, sample states, statuses and bags. It comes
                    ' from the same settings as the source.
                    strSMSConnectionString = clsConfig.GetValue(cnSourceApp, "SQLConnectionSMS")


                    cnSourceApp.Close()
                End Using

                ' Cache status
                Using cnSourceApp = New SqlClient.SqlConnection(strSMSConnectionString)
                    ' Sample states are read once into memory and searched per sample. The cache
                    ' is reloaded whenever a new state is inserted.
                    cnSourceApp.Open()
                    dsSampleStates = clsSampleStates.GetDataSet(cnSourceApp)
                    cnSourceApp.Close()
                End Using

                ' Under Option Compare Text a Nothing string also equals "". A missing or empty
                ' setting therefore skips every import step and the LastSyncDate update, yet the
                ' function still returns True.
                If strBIMConnectionString <> "" Then
                    Using cnSource = New SqlClient.SqlConnection(strBIMConnectionString)
                        cnSource.Open()
                        ' Distinct sample refs over the whole view, sold lots included. A ref
                        ' whose rows are all 'Sold' appears here but finds no rows in the second
                        ' query, and is then skipped by the product code check below.
                        Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [Sample Ref] FROM vw_Lot_Assay_Data GROUP BY [Sample Ref]", cnSource, Nothing)
                            Dim daSampleImport = New SqlClient.SqlDataAdapter(cmdSource)
                            dsSrcSample = New DataSet
                            ' Fill creates the table inside the new DataSet, so Tables(0) further
                            ' down is this result.
                            daSampleImport.Fill(dsSrcSample, "Datawarehouse")
                        End Using
                        Log.LogInfo("No. of samples (dsSrcSample) - " & dsSrcSample.Tables(0).Rows.Count)
                        cnSource.Close()
                    End Using

                    Using cnSource = New SqlClient.SqlConnection(strBIMConnectionString)
                        cnSource.Open()
                        ' Every unsold row, one per bag (StockLotNumber), ordered by sample ref.
                        ' The sample loop searches it in memory and the bag loop walks it row by
                        ' row.
                        Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [Sample Ref], [StockLotNumber], [Tonnes], [BWIP StockCode], [LIMSDeterminedFGStockCode], [Transaction Date], [LotNumberStatus], [Date Sample Received From LIMS], [ProductionDate], [ProductionTime], [FC] FROM vw_Lot_Assay_Data WHERE [LotNumberStatus] <> 'Sold' ORDER BY [Sample Ref]", cnSource, Nothing)
                            Dim daBagImport = New SqlClient.SqlDataAdapter(cmdSource)
                            dsSrc = New DataSet
                            daBagImport.Fill(dsSrc, "Datawarehouse")
                        End Using
                        Log.LogInfo("No. of bags (dsSrc) - " & dsSrc.Tables(0).Rows.Count)
                        cnSource.Close()
                    End Using

                    Dim intCount = dsSrcSample.Tables(0).Rows.Count

                    ' One destination connection stays open for both the sample pass and the bag
                    ' pass, so each helper call reuses it.
                    Dim cnDest As New SqlClient.SqlConnection(strSMSConnectionString)
                    Using cnDest
                        cnDest.Open()
                        dtCurrentDateTime = Now

                        ' Import data for Samples
                        Log.LogInfo("Start Samples - Please wait....")

                        ' Samples pass. It runs to the end before any bag is written, so the bag
                        ' pass can find each sample's ID by its code.
                        For Each dr As DataRow In dsSrcSample.Tables(0).Rows
                            Try
                                ' Reset per sample because the product code is only set when
                                ' detail rows exist. Without the reset, a ref with no detail rows
                                ' would be written with the previous sample's code.
                                strProductCodeSource = ""

                                ' Assigning the Object to a String converts it. A null Sample Ref
                                ' fails the conversion and is logged by the Catch below.
                                strSampleCode = dr("Sample Ref")

                                ' Only the first matching row supplies the sample's date, product
                                ' and state. The other rows of the same ref become separate bags
                                ' in the next pass.
                                drSampleData = dsSrc.Tables(0).Select("[Sample Ref] = '" & strSampleCode & "'")
                                If drSampleData.Length > 0 Then
                                    ' ProductionDate passes through a String. A stored date is
                                    ' formatted in the current culture and CDate parses it back in
                                    ' the same culture; a null falls back to the current time
                                    ' through the same round trip.
                                    If drSampleData(0)("ProductionDate") IsNot DBNull.Value Then
                                        strProductionDate = drSampleData(0)("ProductionDate")
                                    Else
                                        strProductionDate = Now
                                    End If
                                    dtSampleDate = CDate(strProductionDate)

                                    ' The LIMS-determined code wins over the BWIP code. When both
                                    ' are null the code stays empty and the sample is not written.
                                    If drSampleData(0)("LIMSDeterminedFGStockCode") IsNot DBNull.Value Then
                                        strProductCodeSource = drSampleData(0)("LIMSDeterminedFGStockCode")
                                    ElseIf drSampleData(0)("BWIP StockCode") IsNot DBNull.Value Then
                                        strProductCodeSource = drSampleData(0)("BWIP StockCode")
                                    End If

                                    ' A null lot status is stored as sample state 'Stock'.
                                    If drSampleData(0)("LotNumberStatus") IsNot DBNull.Value Then
                                        strSampleState = drSampleData(0)("LotNumberStatus")
                                    Else
                                        strSampleState = "Stock"
                                    End If

                                End If

                                ' Only samples with a product code are inserted or updated. The
                                ' state lookup and any new state insert happen inside this check.
                                If Not String.IsNullOrEmpty(strProductCodeSource) Then

                                    ' DataTable.Select compares strings case-insensitively by
                                    ' default, so a state that differs only in case reuses the
                                    ' existing row.
                                    drStockStatus = dsSampleStates.Tables(0).Select("SampleStateDescription = '" & strSampleState & "'")
                                    If drStockStatus.Length > 0 Then
                                        gTmpSampleStateID = drStockStatus(0)("SampleStateID")
                                    Else
                                        ' A new state is inserted and the cache reloaded, so the
                                        ' next sample with the same text finds the row instead of
                                        ' inserting it again.
                                        gTmpSampleStateID = clsSampleStates.Insert(cnDest, strSampleState)
                                        dsSampleStates = clsSampleStates.GetDataSet(cnDest)
                                    End If

                                    ' Comparing a Guid with Nothing tests for Guid.Empty. The code
                                    ' treats an empty Guid from GetID as "no sample with this
                                    ' code".
                                    gTmpSampleID = clsSamples.GetID(cnDest, strSampleCode)
                                    If gTmpSampleID = Nothing Then
                                        ' New samples get the current time as their last argument;
                                        ' the update below passes Now as well.
                                        gTmpSampleID = clsSamples.Insert(cnDest, strSampleCode, dtSampleDate, strProductCodeSource, gTmpSampleStateID, Now)
                                    Else
                                        ' Existing samples get their date, product code and state
                                        ' overwritten from the first source row on every run.
                                        clsSamples.Update(cnDest, gTmpSampleID, strSampleCode, dtSampleDate, strProductCodeSource, gTmpSampleStateID, Now)
                                    End If

                                End If
                            Catch ex As Exception
                                ' A failure on one sample is logged with its code, and the loop
                                ' continues with the next ref.
                                Log.LogError("Samples: " & ex.ToString() & " - " & strSampleCode)
                            End Try
                        Next

                        ' The elapsed time covers the samples pass only; the start time is reset
                        ' before the bags pass.
                        tsTimeTaken = Now - dtCurrentDateTime
                        Log.LogInfo("End Samples - time taken (secs) : " & tsTimeTaken.TotalSeconds)


                        ' Every bag created in this pass gets this empty note.
                        Dim strBagNote As String = ""
                        Dim gTmpWarehouseID As Guid
                        Dim gStatusLocationID As Guid
                        ' Bank level, row and shelf stay 0. Every bag this pass inserts therefore
                        ' gets the location ID looked up for position 0, 0, 0 in the BWIP
                        ' warehouse.
                        Dim bankLevel As Integer = 0
                        Dim row As Integer = 0
                        Dim shelf As Integer = 0
                        Dim gTmpLocationID As Guid
                        Dim gTmpBagStatusID As Guid
                        Dim gTmpExportedStatusID As Guid
                        Dim gTmpLoadedStatusID As Guid

                        bIsOKToUpdate = True
                        drBag = Nothing

                        ' Status lookup
                        dsStockStatus = clsStatus.GetDataSet(cnDest)

                        ' Location lookup
                        gTmpWarehouseID = clsWarehouse.GetID(cnDest, "BWIP")
                        ' Looked up once. Both branches of the product code choice below use this
                        ' same location.
                        gStatusLocationID = clsLocation.GetID(cnDest, bankLevel, row, shelf, gTmpWarehouseID)

                        ' Statuses
                        gTmpExportedStatusID = clsStatus.GetID(cnDest, "Sold")
                        gTmpLoadedStatusID = clsStatus.GetID(cnDest, "Loaded")

                        ' Import data for Bags
                        dtCurrentDateTime = Now

                        Log.LogInfo("Start Bags - Please wait....")
                        ' Bags pass: one row per stock lot. Each row is inserted when its lot
                        ' number is new, or updated when the lot number exists.
                        For Each dr As DataRow In dsSrc.Tables(0).Rows
                            Try
                                strSampleCode = dr("Sample Ref")
                                ' The sample ID comes from the destination, so it includes samples
                                ' inserted above. Whatever GetID gives for a skipped ref is passed
                                ' on to the bag insert unchanged.
                                gTmpSampleID = clsSamples.GetID(cnDest, strSampleCode)

                                ' Status mapping. The text 'Results Recieved' (any case, outer
                                ' spaces ignored) maps to 'In Stock BFG'. A null status maps to
                                ' 'In Stock BWIP'. Any other text is used as its own status
                                ' description.
                                If dr("LotNumberStatus") IsNot DBNull.Value Then
                                    If UCase(dr("LotNumberStatus").ToString.Trim) = UCase("Results Recieved") Then
                                        gTmpBagStatusID = clsStatus.GetID(cnDest, "In Stock BFG")
                                    Else
                                        ' When no Status row matches the trimmed text, the
                                        ' status is added.
                                        drStockStatus = dsStockStatus.Tables(0).Select("StatusDescription = '" & dr("LotNumberStatus").ToString.Trim & "'")
                                        If drStockStatus.Length >= 1 Then
                                            gTmpBagStatusID = drStockStatus(0)("StatusID")
                                        Else
                                            gTmpBagStatusID = clsStatus.Insert(cnDest, dr("LotNumberStatus").ToString.Trim)
                                            ' Reloaded so the next row with the same text finds
                                            ' the inserted status in the cache.
                                            dsStockStatus = clsStatus.GetDataSet(cnDest)
                                        End If
                                    End If
                                Else
                                    gTmpBagStatusID = clsStatus.GetID(cnDest, "In Stock BWIP")
                                End If

                                ' Product code prefers LIMSDeterminedFGStockCode. Otherwise BWIP
                                ' StockCode is converted without a null check, so a row with both
                                ' codes null throws, is logged and is not written.
                                If dr("LIMSDeterminedFGStockCode") IsNot DBNull.Value Then
                                    strProductCodeSource = dr("LIMSDeterminedFGStockCode")
                                    gTmpLocationID = gStatusLocationID
                                Else
                                    strProductCodeSource = dr("BWIP StockCode")
                                    gTmpLocationID = gStatusLocationID
                                End If

                                ' Tonnes is converted to Decimal. A null weight throws the same
                                ' way and skips the row.
                                decWeightSource = dr("Tonnes")


                                ' A null FC is stored as 0.
                                If dr("FC") Is DBNull.Value Then
                                    decFC = 0
                                Else
                                    decFC = CDec(dr("FC"))
                                End If

                                Dim newBagProducedDate As Date?
                                ' The produced date stays Nothing unless both the date column and
                                ' the time column hold values.
                                If dr("ProductionDate") Is DBNull.Value Or dr("ProductionTime") Is DBNull.Value Then
                                    newBagProducedDate = Nothing
                                Else
                                    ' The date is written and read back by CDate in the current
                                    ' culture, so it round-trips under any culture.
                                    newBagProducedDate = CDate(CDate(dr("ProductionDate").ToString).ToShortDateString & " " & dr("ProductionTime").ToString)
                                End If

                                ' Reset for each row so the protection flag or the bag row of the
                                ' previous lot cannot carry over.
                                bIsOKToUpdate = True
                                drBag = Nothing

                                ' The lot number is the bag's key: GetID looks the bag up by it,
                                ' and the Guid.Empty test below treats the lot as new.
                                strStockLotNo = dr("StockLotNumber")
                                gTmpBagID = clsBag.GetID(cnDest, strStockLotNo)
                                If gTmpBagID = Nothing Then
                                    ' New bag. This Insert call takes no produced date, so the
                                    ' date is written by a separate Update straight after, using
                                    ' the Guid the insert returned.
                                    gTmpBagID = clsBag.Insert(cnDest, strStockLotNo, gTmpSampleID, strProductCodeSource, decWeightSource, gTmpLocationID, Nothing, Nothing, Nothing, gTmpBagStatusID, strBagNote, Nothing, False, decFC)
                                    clsBag.Update(cnDest, gTmpBagID, New SqlClient.SqlParameter("@BagProducedDate", newBagProducedDate))
                                Else

                                    ' For an existing bag, the stored status decides how much is
                                    ' overwritten. A missing row or a null StatusID leaves the
                                    ' flag True.
                                    drBag = clsBag.GetDataRow(cnDest, gTmpBagID)
                                    If drBag IsNot Nothing AndAlso Not drBag.IsStatusIDNull Then
                                        ' True only when the stored status is neither Sold nor
                                        ' Loaded. Example: a bag stored as 'Loaded' that the
                                        ' source lists as 'In Stock BFG' keeps 'Loaded' but still
                                        ' gets its FC and produced date.
                                        bIsOKToUpdate = (drBag.StatusID <> gTmpExportedStatusID And drBag.StatusID <> gTmpLoadedStatusID)
                                    End If


                                    If bIsOKToUpdate Then

                                        ' Unprotected bag: FC, status and produced date are
                                        ' replaced. The weight, product code, sample and location
                                        ' of an existing bag stay as stored.
                                        clsBag.Update(cnDest, gTmpBagID, New SqlClient.SqlParameter("@BagFC", decFC), New SqlClient.SqlParameter("@StatusID", gTmpBagStatusID), New SqlClient.SqlParameter("@BagProducedDate", newBagProducedDate))

                                    Else
                                        ' Keep the status, update FC and produced date
                                        clsBag.Update(cnDest, gTmpBagID, New SqlClient.SqlParameter("@BagFC", decFC), New SqlClient.SqlParameter("@BagProducedDate", newBagProducedDate))
                                    End If


                                End If
                            Catch ex As Exception
                                ' A failure on one bag is logged with its lot number and the loop
                                ' goes on.
                                Log.LogError("Bags: " & ex.ToString() & " - " & strStockLotNo)
                            End Try

                        Next

                        tsTimeTaken = Now - dtCurrentDateTime
                        Log.LogInfo("End Bags - time taken(secs) : " & tsTimeTaken.TotalSeconds)

                        cnDest.Close()
                    End Using

                    ' update last sync date
                    clsConfig.Update(strConnectionString, "LastSyncDate", Now)
                End If

                ' Reached even when individual rows failed. Only an exception outside the per-row
                ' Try blocks yields False.
                Return True
            Catch ex As Exception
                ' Failures outside the row loops, such as a connection that cannot open, end the
                ' run here.
                Log.LogError("ImportSamplesAll:  - " & strSampleCode & ex.ToString())
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Stock-focused sample and bag import. By default only rows whose LotNumberStatus is 'Lot
        ''' Zeroed', 'In Stock BWIP' or 'In Stock BFG' are read, and either query can be replaced by
        ''' a text file in the application folder. It only inserts samples that do not exist yet,
        ''' and creates a placeholder sample for refs with no detail rows. Bags are written only
        ''' when a product code is found, and bags that are not Sold or Loaded also get their
        ''' product code refreshed.
        ''' </summary>
        Friend Shared Function ImportSamples(strConnectionString As String) As Boolean
            Dim strBIMConnectionString As String
            Dim strBIMStartSyncDate As String
            Dim strBIMLastSyncPeriod As String
            Dim dtBIMStartSyncDate As DateTime
            Dim strSqlBags As String
            Dim dsSrcSample As DataSet
            Dim dsSrc As DataSet
            Dim dsSampleStates As DataSet

            Dim strSampleCode As String
            Dim drSampleData() As DataRow
            Dim strProductionDate As String
            Dim dtSampleDate As DateTime
            Dim strSampleState As String
            Dim dsStockStatus As DataSet
            Dim drStockStatus() As DataRow
            Dim gTmpSampleStateID As Guid

            Dim strStockLotNo As String
            Dim strProductCodeSource As String
            Dim decWeightSource As Decimal
            Dim gTmpBagID As Guid
            Dim gTmpSampleID As Guid
            Dim decFC As Decimal

            Dim bIsOKToUpdate As Boolean
            Dim drBag As clsBag.clsDrBag

            Dim dtCurrentDateTime As DateTime
            Dim tsTimeTaken As TimeSpan
            Dim strSMSConnectionString As String


            Try
                Using cnSourceApp = New SqlClient.SqlConnection(strConnectionString)
                    cnSourceApp.Open()
                    ' Source connection string. The import below runs only when it is non-empty.
                    strBIMConnectionString = clsConfig.GetValue(cnSourceApp, "BIMConnectionString")

                    Dim intMonths As Integer = -6
                    strBIMLastSyncPeriod = clsConfig.GetValue(cnSourceApp, "LastSyncPeriod")
                    If Not String.IsNullOrEmpty(strBIMLastSyncPeriod) AndAlso IsNumeric(strBIMLastSyncPeriod) Then
                        intMonths = CInt(strBIMLastSyncPeriod) * -1
                    End If
                    Dim newerDate As Date = Now.AddMonths(intMonths)

                    strBIMStartSyncDate = clsConfig.GetValue(cnSourceApp, "LastSyncDate")
                    If Not String.IsNullOrEmpty(strBIMStartSyncDate) AndAlso IsDate(strBIMStartSyncDate) Then
                        dtBIMStartSyncDate = CDate(strBIMStartSyncDate)
                        dtBIMStartSyncDate = dtBIMStartSyncDate.AddMonths(intMonths)
                    End If

                    strSMSConnectionString = clsConfig.GetValue(cnSourceApp, "SQLConnectionSMS")


                    cnSourceApp.Close()
                End Using

                ' Cache status
                Using cnSourceApp = New SqlClient.SqlConnection(strSMSConnectionString)
                    ' States are cached the same way as in ImportSamplesAll, on a connection that
                    ' is closed again before the import starts.
                    cnSourceApp.Open()
                    dsSampleStates = clsSampleStates.GetDataSet(cnSourceApp)
                    Dim dsSample As DataSet = clsSamples.GetDataset(cnSourceApp)
                    cnSourceApp.Close()
                End Using

                If strBIMConnectionString <> "" Then
                    ' If BIMSamples.txt exists beside the executable, its whole text replaces the
                    ' sample list query. It must return a [Sample Ref] column, because the loop
                    ' reads rows by that name.
                    Dim strApplicationFilePath As String = IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "BIMSamples.txt")
                    If Not System.IO.File.Exists(strApplicationFilePath) Then
                        strSqlBags = "SELECT [Sample Ref] FROM vw_Lot_Assay_Data WHERE LotNumberStatus IN('Lot Zeroed','In Stock BWIP','In Stock BFG') GROUP BY [Sample Ref]"
                    Else
                        strSqlBags = My.Computer.FileSystem.ReadAllText(strApplicationFilePath)
                    End If

                    ' Both source queries run on this one connection.
                    Using cnSource = New SqlClient.SqlConnection(strBIMConnectionString)
                        cnSource.Open()

                        Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlBags, cnSource, Nothing)
                            Dim daSampleImport = New SqlClient.SqlDataAdapter(cmdSource)
                            dsSrcSample = New DataSet
                            daSampleImport.Fill(dsSrcSample, "Datawarehouse")
                        End Using
                        Log.LogInfo("No. of samples (dsSrcSample) - " & dsSrcSample.Tables(0).Rows.Count)

                        ' BIMSamplesDetails.txt replaces the detail query the same way. Its result
                        ' must carry every column the loops read: Sample Ref, StockLotNumber,
                        ' Tonnes, BWIP StockCode, LIMSDeterminedFGStockCode, LotNumberStatus,
                        ' ProductionDate, ProductionTime and FC.
                        strApplicationFilePath = IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "BIMSamplesDetails.txt")
                        If Not System.IO.File.Exists(strApplicationFilePath) Then
                            strSqlBags = "SELECT [Sample Ref], [StockLotNumber], [Tonnes], [BWIP StockCode], [LIMSDeterminedFGStockCode], [Transaction Date], [LotNumberStatus], [Date Sample Received From LIMS], [ProductionDate], [ProductionTime], [FC]  FROM vw_Lot_Assay_Data WHERE LotNumberStatus IN('Lot Zeroed','In Stock BWIP','In Stock BFG') ORDER BY [Sample Ref]"
                        Else
                            strSqlBags = My.Computer.FileSystem.ReadAllText(strApplicationFilePath)
                        End If

                        Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlBags, cnSource, Nothing)
                            Dim daBagImport = New SqlClient.SqlDataAdapter(cmdSource)
                            dsSrc = New DataSet
                            daBagImport.Fill(dsSrc, "Datawarehouse")
                        End Using
                        Log.LogInfo("No. of bags (dsSrc) - " & dsSrc.Tables(0).Rows.Count)

                        cnSource.Close()
                    End Using

                    Dim intCount = dsSrc.Tables(0).Rows.Count

                    ' One destination connection serves both passes.
                    Using cnDest = New SqlClient.SqlConnection(strSMSConnectionString)
                        cnDest.Open()
                        dtCurrentDateTime = Now

                        ' Import data for Samples
                        Log.LogInfo("Start Samples - Please wait....")

                        ' Counts processed refs so progress is logged every 100. With 250 refs,
                        ' progress lines appear at 100 and 200 only.
                        Dim _recordCounter As Integer = 0

                        For Each dr As DataRow In dsSrcSample.Tables(0).Rows
                            Try
                                _recordCounter += 1
                                If _recordCounter Mod 100 = 0 Then Log.LogInfo("Record - " & _recordCounter)
                                ' Cleared per sample so a code from the previous ref cannot be
                                ' reused.
                                strProductCodeSource = ""

                                strSampleCode = dr("Sample Ref")

                                ' As in ImportSamplesAll, only the first matching detail row
                                ' describes the sample.
                                drSampleData = dsSrc.Tables(0).Select("[Sample Ref] = '" & strSampleCode & "'")
                                If drSampleData.Length > 0 Then
                                    If drSampleData(0)("ProductionDate") IsNot DBNull.Value Then
                                        strProductionDate = drSampleData(0)("ProductionDate")
                                    Else
                                        strProductionDate = Now
                                    End If
                                    dtSampleDate = CDate(strProductionDate)

                                    If drSampleData(0)("LIMSDeterminedFGStockCode") IsNot DBNull.Value Then
                                        strProductCodeSource = drSampleData(0)("LIMSDeterminedFGStockCode")
                                    ElseIf drSampleData(0)("BWIP StockCode") IsNot DBNull.Value Then
                                        strProductCodeSource = drSampleData(0)("BWIP StockCode")
                                    End If

                                    If drSampleData(0)("LotNumberStatus") IsNot DBNull.Value Then
                                        strSampleState = drSampleData(0)("LotNumberStatus")
                                    Else
                                        strSampleState = "Stock"
                                    End If
                                Else
                                    dtSampleDate = Now
                                    strProductCodeSource = "Sample Import"
                                    strSampleState = "Stock"
                                End If

                                ' The state is resolved before the product code check, so a new
                                ' state is inserted even for a sample that is then skipped.
                                drStockStatus = dsSampleStates.Tables(0).Select("SampleStateDescription = '" & strSampleState & "'")
                                If drStockStatus.Length > 0 Then
                                    gTmpSampleStateID = drStockStatus(0)("SampleStateID")
                                Else
                                    gTmpSampleStateID = clsSampleStates.Insert(cnDest, strSampleState)
                                    dsSampleStates = clsSampleStates.GetDataSet(cnDest)
                                End If

                                ' Only a detail row with both stock codes null leaves the code
                                ' empty here, because the Else branch above always sets one.
                                If Not String.IsNullOrEmpty(strProductCodeSource) Then
                                    gTmpSampleID = clsSamples.GetID(cnDest, strSampleCode)
                                    ' Existing samples are left untouched; this function never
                                    ' updates a sample.
                                    If gTmpSampleID = Nothing Then
                                        gTmpSampleID = clsSamples.Insert(cnDest, strSampleCode, dtSampleDate, strProductCodeSource, gTmpSampleStateID, Now)
                                    End If
                                End If

                            Catch ex As Exception
                                ' A failure on one sample is logged with its code and the loop
                                ' continues.
                                Log.LogError("Samples: " & ex.ToString() & " - " & strSampleCode)
                            End Try

                        Next


                        tsTimeTaken = Now - dtCurrentDateTime
                        ' Elapsed time of the samples pass only.
                        Log.LogInfo("End Samples - time taken (secs) : " & tsTimeTaken.TotalSeconds)


                        Dim strBagNote As String = ""
                        Dim gTmpWarehouseID As Guid
                        Dim gStatusLocationID As Guid
                        Dim bankLevel As Integer = 0
                        Dim row As Integer = 0
                        Dim shelf As Integer = 0
                        Dim gTmpLocationID As Guid
                        Dim gTmpBagStatusID As Guid
                        Dim gTmpExportedStatusID As Guid
                        Dim gTmpLoadedStatusID As Guid


                        bIsOKToUpdate = True
                        drBag = Nothing

                        ' Status lookup
                        dsStockStatus = clsStatus.GetDataSet(cnDest)

                        ' Location lookup
                        gTmpWarehouseID = clsWarehouse.GetID(cnDest, "BWIP")
                        ' As in ImportSamplesAll, every new bag gets the location at bank level,
                        ' row and shelf 0 of the BWIP warehouse.
                        gStatusLocationID = clsLocation.GetID(cnDest, bankLevel, row, shelf, gTmpWarehouseID)

                        ' Statuses
                        gTmpExportedStatusID = clsStatus.GetID(cnDest, "Sold")
                        ' Bags in either of these statuses keep their status and product code
                        ' below.
                        gTmpLoadedStatusID = clsStatus.GetID(cnDest, "Loaded")

                        ' Import data for Bags
                        dtCurrentDateTime = Now

                        Log.LogInfo("Start Bags - Please wait....")
                        ' Bags pass over the detail rows, as in ImportSamplesAll, with two
                        ' differences. A row without any stock code is skipped instead of failing,
                        ' and unprotected bags also get their product code refreshed.
                        For Each dr As DataRow In dsSrc.Tables(0).Rows
                            Try
                                ' Cleared per row because the BWIP branch below may leave it
                                ' unset. A stale code would otherwise be written to the wrong bag.
                                strProductCodeSource = ""
                                strSampleCode = dr("Sample Ref")
                                ' Sample ID from the destination, which already holds the samples
                                ' inserted above.
                                gTmpSampleID = clsSamples.GetID(cnDest, strSampleCode)

                                ' Same status mapping as ImportSamplesAll: the 'Results Recieved'
                                ' text becomes 'In Stock BFG', a null becomes 'In Stock BWIP', and
                                ' other text is looked up or inserted.
                                If dr("LotNumberStatus") IsNot DBNull.Value Then
                                    If UCase(dr("LotNumberStatus").ToString.Trim) = UCase("Results Recieved") Then
                                        gTmpBagStatusID = clsStatus.GetID(cnDest, "In Stock BFG")
                                    Else
                                        drStockStatus = dsStockStatus.Tables(0).Select("StatusDescription = '" & dr("LotNumberStatus").ToString.Trim & "'")
                                        If drStockStatus.Length >= 1 Then
                                            gTmpBagStatusID = drStockStatus(0)("StatusID")
                                        Else
                                            gTmpBagStatusID = clsStatus.Insert(cnDest, dr("LotNumberStatus").ToString.Trim)
                                            ' Reloaded so later rows with the same text find the
                                            ' new status.
                                            dsStockStatus = clsStatus.GetDataSet(cnDest)
                                        End If
                                    End If
                                Else
                                    gTmpBagStatusID = clsStatus.GetID(cnDest, "In Stock BWIP")
                                End If

                                If dr("LIMSDeterminedFGStockCode") IsNot DBNull.Value Then
                                    strProductCodeSource = dr("LIMSDeterminedFGStockCode")
                                    gTmpLocationID = gStatusLocationID
                                Else
                                    ' BWIP StockCode is null-checked here. A row with neither code
                                    ' ends with an empty code and is passed over at the check
                                    ' below rather than throwing.
                                    If dr("BWIP StockCode") IsNot DBNull.Value Then
                                        strProductCodeSource = dr("BWIP StockCode")
                                    End If

                                    gTmpLocationID = gStatusLocationID
                                End If

                                ' Tonnes has no null check, so a null weight throws and the row is
                                ' logged and skipped.
                                decWeightSource = dr("Tonnes")

                                ' A null FC is stored as 0.
                                If dr("FC") Is DBNull.Value Then
                                    decFC = 0
                                Else
                                    decFC = CDec(dr("FC"))
                                End If

                                Dim newBagProducedDate As Date?
                                ' The produced date is set only when both the date and the time
                                ' columns hold values.
                                If dr("ProductionDate") Is DBNull.Value Or dr("ProductionTime") Is DBNull.Value Then
                                    newBagProducedDate = Nothing
                                Else
                                    newBagProducedDate = CDate(CDate(dr("ProductionDate").ToString).ToShortDateString & " " & dr("ProductionTime").ToString)
                                End If

                                ' Only rows with a product code create or update a bag.
                                If Not String.IsNullOrEmpty(strProductCodeSource) Then
                                    bIsOKToUpdate = True
                                    drBag = Nothing

                                    strStockLotNo = dr("StockLotNumber")
                                    ' Bag looked up by its lot number; an empty Guid means a new
                                    ' bag.
                                    gTmpBagID = clsBag.GetID(cnDest, strStockLotNo)
                                    If gTmpBagID = Nothing Then
                                        ' New bag: inserted without a produced date, which the
                                        ' following Update writes.
                                        gTmpBagID = clsBag.Insert(cnDest, strStockLotNo, gTmpSampleID, strProductCodeSource, decWeightSource, gTmpLocationID, Nothing, Nothing, Nothing, gTmpBagStatusID, strBagNote, Nothing, False, decFC)
                                        clsBag.Update(cnDest, gTmpBagID, New SqlClient.SqlParameter("@BagProducedDate", newBagProducedDate))
                                    Else

                                        drBag = clsBag.GetDataRow(cnDest, gTmpBagID)
                                        ' A missing row or a null StatusID leaves the bag
                                        ' unprotected.
                                        If drBag IsNot Nothing AndAlso Not drBag.IsStatusIDNull Then
                                            bIsOKToUpdate = (drBag.StatusID <> gTmpExportedStatusID And drBag.StatusID <> gTmpLoadedStatusID)
                                        End If


                                        If bIsOKToUpdate Then

                                            ' Unprotected bag: FC, status, produced date and
                                            ' product code are replaced. The weight, sample and
                                            ' location stay as stored.
                                            clsBag.Update(cnDest, gTmpBagID, New SqlClient.SqlParameter("@BagFC", decFC), New SqlClient.SqlParameter("@StatusID", gTmpBagStatusID), New SqlClient.SqlParameter("@BagProducedDate", newBagProducedDate), New SqlClient.SqlParameter("@ProductCode", strProductCodeSource))

                                        Else
                                            ' Keep the status, update FC and produced date
                                            clsBag.Update(cnDest, gTmpBagID, New SqlClient.SqlParameter("@BagFC", decFC), New SqlClient.SqlParameter("@BagProducedDate", newBagProducedDate))
                                        End If
                                    End If
                                End If

                            Catch ex As Exception
                                ' A failure on one bag is logged with its lot number and the loop
                                ' continues.
                                Log.LogError("Bags: " & ex.ToString() & " - " & strStockLotNo)
                            End Try

                        Next

                        tsTimeTaken = Now - dtCurrentDateTime
                        Log.LogInfo("End Bags - time taken(secs) : " & tsTimeTaken.TotalSeconds)

                        cnDest.Close()
                    End Using

                    ' update last sync date
                    clsConfig.Update(strConnectionString, "LastSyncDate", Now)
                End If

                ' True even when single rows failed and were logged.
                Return True
            Catch ex As Exception
                ' Only the exception text is logged here, without the sample code.
                Log.LogError(ex.ToString())
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Set-based sample and bag sync. It reads every row DbVwLotAssayData.LoadAll returns,
        ''' loads all destination samples, sample states, statuses and bags into lists, merges the
        ''' source into those lists through dictionaries keyed by text, and hands each list to one
        ''' Save call. Sample refs and lot numbers lose all spaces before matching. New samples
        ''' always start in the 'Pending' state, and sold or loaded bags keep their status and
        ''' product code.
        ''' </summary>
        Friend Shared Function SyncSamples(strConnectionString As String) As Boolean

            Dim strBIMConnectionString As String
            Dim strBIMStartSyncDate As String
            Dim strBIMLastSyncPeriod As String
            Dim dtLastSyncDate As DateTime
            Dim strSampleCode = ""
            Dim dtSampleDate As DateTime
            Dim strProductCode As String
            Dim strSampleState As String
            Dim decWeight As Decimal
            Dim strBaggingLine As String
            Dim strStockLotNo As String = ""
            Dim strSMSConnectionString As String
            Dim sngCurrentDateTime As Date
            Dim tsTimeTaken As TimeSpan
            Dim vwSampleState As DbSampleState = Nothing
            Dim vwPendingSampleState As DbSampleState = Nothing
            Dim vwPendingSampleStateID As Guid
            Dim vwSample As DbSample = Nothing
            Dim vwSales As List(Of DbVwLotAssayData)
            ' Starts empty but is replaced by every stored sample. New samples are appended, so
            ' Save receives stored and new samples together.
            Dim vwDefaultSamples As New List(Of DbSample)
            Dim vwDefaultSampleStates As List(Of DbSampleState)
            ' Sample code to sample. It is used to avoid duplicates and for the bag pass to find
            ' each sample's Guid; keys are case-sensitive.
            Dim vwSampleList As New Dictionary(Of String, DbSample)
            ' State description to state. A new description found in the source is added both here
            ' and to the state list.
            Dim vwSampleStateList As New Dictionary(Of String, DbSampleState)

            Try
                Using cnSourceApp = New SqlClient.SqlConnection(strConnectionString)
                    cnSourceApp.Open()
                    strBIMConnectionString = clsConfig.GetValue(cnSourceApp, "BIMConnectionString")

                    Dim intMonths As Integer = -6
                    strBIMLastSyncPeriod = clsConfig.GetValue(cnSourceApp, "LastSyncPeriod")
                    If Not String.IsNullOrEmpty(strBIMLastSyncPeriod) AndAlso IsNumeric(strBIMLastSyncPeriod) Then
                        intMonths = CInt(strBIMLastSyncPeriod) * -1
                    End If
                    Dim newerDate As Date = Now.AddMonths(intMonths)

                    strBIMStartSyncDate = clsConfig.GetValue(cnSourceApp, "LastSyncDate")
                    If Not String.IsNullOrEmpty(strBIMStartSyncDate) AndAlso IsDate(strBIMStartSyncDate) Then
                        dtLastSyncDate = CDate(strBIMStartSyncDate)
                        dtLastSyncDate = dtLastSyncDate.AddMonths(intMonths)
                    End If

                    strSMSConnectionString = clsConfig.GetValue(cnSourceApp, "SQLConnectionSMS")

                    cnSourceApp.Close()
                End Using


                If strBIMConnectionString <> "" Then
                    Using cnSource = New SqlClient.SqlConnection(strBIMConnectionString)

                        cnSource.Open()
                        Log.LogInfo("Getting LotAssayData...")
                        ' The whole result is loaded once into memory; both passes below iterate
                        ' the same list.
                        vwSales = DbVwLotAssayData.LoadAll(cnSource, Nothing)
                        Log.LogInfo("No. of bags (LotAssayData) - " & vwSales.Count)
                        cnSource.Close()
                    End Using

                    sngCurrentDateTime = Now

                    Log.LogInfo("Start Samples - Please wait....")

                    Using cnDest = New SqlClient.SqlConnection(strSMSConnectionString)

                        cnDest.Open()

                        ' All stored samples and states are loaded so that matching and saving
                        ' work in memory.
                        vwDefaultSamples = DbSample.LoadAll(cnDest, Nothing)
                        vwDefaultSampleStates = DbSampleState.LoadAll(cnDest, Nothing)


                        ' When several stored samples share a code, the first one loaded is the
                        ' one matched and updated.
                        For Each vwExistingSample In vwDefaultSamples
                            If Not vwSampleList.ContainsKey(vwExistingSample.SampleCode) Then
                                vwSampleList.Add(vwExistingSample.SampleCode, vwExistingSample)
                            End If
                        Next
                        ' Dictionary.Add throws on a repeated description. That exception is
                        ' outside the row Try, so duplicate stored states end the whole sync with
                        ' False.
                        For Each vwState In vwDefaultSampleStates
                            vwSampleStateList.Add(vwState.SampleStateDescription, vwState)
                        Next

                        ' A Lookup indexer returns an empty sequence for a missing key, so
                        ' FirstOrDefault yields Nothing when no 'Pending' state exists. The lookup
                        ' compares the text exactly.
                        vwPendingSampleState = vwDefaultSampleStates.ToLookup(Function(ss) ss.SampleStateDescription)("Pending").FirstOrDefault()
                        If vwPendingSampleState Is Nothing Then
                            ' The missing 'Pending' state is created only in memory, with a new
                            ' Guid, and is handed to DbSampleState.Save with the other states
                            ' after the loop.
                            vwPendingSampleState = New DbSampleState() With {.SampleStateID = Guid.NewGuid(), .SampleStateDescription = "Pending"}
                            vwDefaultSampleStates.Add(vwPendingSampleState)
                        End If
                        ' Every sample created in this run gets this state, whatever its source
                        ' status.
                        vwPendingSampleStateID = vwPendingSampleState.SampleStateID

                        ' Samples pass. There is one source row per bag, so a ref with several
                        ' bags is visited several times.
                        For Each vwInfo In vwSales
                            Try
                                strSampleCode = ""
                                strProductCode = ""

                                ' Sample Ref
                                If vwInfo.Sample_Ref IsNot Nothing Then
                                    ' Spaces anywhere in the ref are removed before matching, so
                                    ' 'AB 12' and 'AB12' are the same sample.
                                    strSampleCode = vwInfo.Sample_Ref.Replace(" ", "")
                                End If

                                ' Sample Date
                                If vwInfo.ProductionDate IsNot Nothing Then
                                    dtSampleDate = CDate(vwInfo.ProductionDate)
                                ElseIf vwInfo.Pline_8_Date_Entered IsNot Nothing Then
                                    dtSampleDate = CDate(vwInfo.Pline_8_Date_Entered)
                                Else
                                    dtSampleDate = Now
                                End If

                                ' Sample Description
                                If vwInfo.LIMSDeterminedFGStockCode IsNot Nothing Then
                                    strProductCode = vwInfo.LIMSDeterminedFGStockCode
                                ElseIf vwInfo.BWIP_StockCode IsNot Nothing Then
                                    strProductCode = vwInfo.BWIP_StockCode
                                End If

                                ' Sample State
                                If vwInfo.LotNumberStatus IsNot Nothing Then
                                    strSampleState = vwInfo.LotNumberStatus
                                Else
                                    strSampleState = "Stock"
                                End If

                                ' Lookup Sample State in list
                                If Not vwSampleStateList.ContainsKey(strSampleState) Then
                                    vwSampleState = New DbSampleState() With {.SampleStateID = Guid.NewGuid(), .SampleStateDescription = strSampleState}
                                    vwDefaultSampleStates.Add(vwSampleState)
                                    vwSampleStateList.Add(strSampleState, vwSampleState)
                                End If

                                ' Rows without a sample ref change nothing on the sample side.
                                If Not String.IsNullOrEmpty(strSampleCode) Then


                                    ' Check new list first
                                    If Not vwSampleList.ContainsKey(strSampleCode) Then
                                        ' New sample: fresh Guid, creation time now, and the
                                        ' Pending state rather than the source status.
                                        vwSample = New DbSample() With {.SampleGuid = Guid.NewGuid(), .SampleCode = strSampleCode, .SampleDate = dtSampleDate, .SampleDescription = strProductCode, .SampleStateID = vwPendingSampleStateID, .SampleCreated = Now}
                                        vwDefaultSamples.Add(vwSample)
                                        vwSampleList.Add(strSampleCode, vwSample)
                                    Else
                                        ' Existing sample, whether stored or created by an earlier
                                        ' row of this run: date and description are overwritten on
                                        ' every row, so the last row in list order decides.
                                        ' Example: rows for one ref with codes X then Y leave
                                        ' description Y. The sample's state is never changed here.
                                        vwSampleList.Item(strSampleCode).SampleDate = dtSampleDate
                                        vwSampleList.Item(strSampleCode).SampleDescription = strProductCode
                                    End If
                                End If

                            Catch ex As Exception
                                ' A failure on one row is logged with its sample code and the loop
                                ' continues.
                                Log.LogError("Samples: " & ex.ToString() & " - " & strSampleCode)
                            End Try
                        Next

                        ' States are saved before samples, so the Pending and new states reach
                        ' Save before the samples that point at them. Neither call uses a
                        ' transaction.
                        DbSampleState.Save(vwDefaultSampleStates, cnDest, CType(Nothing, SqlClient.SqlTransaction))
                        DbSample.Save(vwDefaultSamples, cnDest, CType(Nothing, SqlClient.SqlTransaction))

                        tsTimeTaken = Now - sngCurrentDateTime
                        Log.LogInfo("End Samples - time taken (secs) : " & tsTimeTaken.TotalSeconds)


                        Dim strBagNote As String = ""
                        Dim gTmpExportedStatusID As Guid
                        Dim gTmpLoadedStatusID As Guid
                        Dim gTmpWarehouseID As Guid
                        Dim gStatusLocationID As Guid
                        Dim gRecordSampleID As Guid
                        Dim bankLevel As Integer = 0
                        Dim row As Integer = 0
                        Dim shelf As Integer = 0
                        Dim gTmpLocationID As Guid
                        Dim gTmpBagStatusID As Guid
                        Dim decFC As Decimal
                        Dim bIsOKToUpdate As Boolean
                        Dim vwBag As DbBag = Nothing
                        ' Replaced by all stored bags. New bags are appended so Save receives
                        ' both.
                        Dim vwBags As New List(Of DbBag)
                        Dim vwOrderStatuses As New List(Of DbStatus)
                        Dim vwOrderStatusDictionary As New Dictionary(Of String, DbStatus)
                        ' Lot number to bag; the first stored bag wins when lot numbers repeat.
                        Dim vwBagDictionary As New Dictionary(Of String, DbBag)
                        Dim vwOrderStatus As DbStatus = Nothing

                        ' Location lookup
                        gTmpWarehouseID = clsWarehouse.GetID(cnDest, "BWIP")
                        ' As in the row-by-row imports, every new bag gets the location at bank
                        ' level, row and shelf 0 of the BWIP warehouse.
                        gStatusLocationID = clsLocation.GetID(cnDest, bankLevel, row, shelf, gTmpWarehouseID)

                        ' Statuses
                        vwOrderStatuses = DbStatus.LoadAll(cnDest, Nothing)
                        For Each os In vwOrderStatuses
                            vwOrderStatusDictionary.Add(os.StatusDescription, os)
                        Next
                        ' 'Sold' and 'Loaded' are ensured to exist, created in memory with new
                        ' Guids when missing. The protection test below then always compares
                        ' against real IDs, and the new rows go to DbStatus.Save.
                        vwOrderStatus = vwOrderStatuses.ToLookup(Function(s) s.StatusDescription)("Sold").FirstOrDefault
                        If vwOrderStatus Is Nothing Then
                            vwOrderStatus = New DbStatus() With {.StatusID = Guid.NewGuid, .StatusDescription = "Sold"}
                            vwOrderStatuses.Add(vwOrderStatus)
                            vwOrderStatusDictionary.Add(vwOrderStatus.StatusDescription, vwOrderStatus)
                        End If
                        gTmpExportedStatusID = vwOrderStatus.StatusID
                        vwOrderStatus = vwOrderStatuses.ToLookup(Function(s) s.StatusDescription)("Loaded").FirstOrDefault
                        If vwOrderStatus Is Nothing Then
                            vwOrderStatus = New DbStatus() With {.StatusID = Guid.NewGuid, .StatusDescription = "Loaded"}
                            vwOrderStatuses.Add(vwOrderStatus)
                            vwOrderStatusDictionary.Add(vwOrderStatus.StatusDescription, vwOrderStatus)
                        End If
                        gTmpLoadedStatusID = vwOrderStatus.StatusID

                        ' Import data for Bags

                        vwBags = DbBag.LoadAll(cnDest, Nothing)

                        For Each vwCurrentBag In vwBags
                            If Not vwBagDictionary.ContainsKey(vwCurrentBag.BagID) Then
                                vwBagDictionary.Add(vwCurrentBag.BagID, vwCurrentBag)
                            End If
                        Next

                        sngCurrentDateTime = Now

                        Log.LogInfo("Start Bags - Please wait....")
                        ' Bags pass over the same source list.
                        For Each vwInfo In vwSales
                            Try
                                ' Cleared per row so a code from the previous lot cannot be
                                ' reused.
                                strProductCode = ""

                                ' Sale found
                                If vwInfo.Sample_Ref IsNot Nothing Then
                                    strSampleCode = vwInfo.Sample_Ref.Replace(" ", "")
                                    If vwSampleList.ContainsKey(strSampleCode) Then
                                        gRecordSampleID = vwSampleList.Item(strSampleCode).SampleGuid
                                    Else
                                        gRecordSampleID = Guid.Empty
                                    End If
                                Else
                                    gRecordSampleID = Guid.Empty
                                End If

                                ' Find Status
                                If vwInfo.LotNumberStatus IsNot Nothing Then
                                    If UCase(vwInfo.LotNumberStatus.Trim) = UCase("Results Recieved") Then
                                        If Not vwOrderStatusDictionary.ContainsKey("In Stock BFG") Then
                                            vwOrderStatus = New DbStatus() With {.StatusID = Guid.NewGuid(), .StatusDescription = "In Stock BFG"}
                                            vwOrderStatuses.Add(vwOrderStatus)
                                            vwOrderStatusDictionary.Add(vwOrderStatus.StatusDescription, vwOrderStatus)
                                            gTmpBagStatusID = vwOrderStatus.StatusID
                                        Else
                                            gTmpBagStatusID = vwOrderStatusDictionary.Item("In Stock BFG").StatusID
                                        End If
                                    Else
                                        ' The key is the trimmed status text, matched exactly.
                                        If Not vwOrderStatusDictionary.ContainsKey(vwInfo.LotNumberStatus.Trim) Then
                                            vwOrderStatus = New DbStatus() With {.StatusID = Guid.NewGuid(), .StatusDescription = vwInfo.LotNumberStatus.Trim}
                                            vwOrderStatuses.Add(vwOrderStatus)
                                            vwOrderStatusDictionary.Add(vwOrderStatus.StatusDescription, vwOrderStatus)
                                            gTmpBagStatusID = vwOrderStatus.StatusID
                                        Else
                                            gTmpBagStatusID = vwOrderStatusDictionary.Item(vwInfo.LotNumberStatus.Trim).StatusID
                                        End If
                                    End If
                                Else
                                    If Not vwOrderStatusDictionary.ContainsKey("In Stock BWIP") Then
                                        vwOrderStatus = New DbStatus() With {.StatusID = Guid.NewGuid(), .StatusDescription = "In Stock BWIP"}
                                        vwOrderStatuses.Add(vwOrderStatus)
                                        vwOrderStatusDictionary.Add(vwOrderStatus.StatusDescription, vwOrderStatus)
                                        gTmpBagStatusID = vwOrderStatus.StatusID
                                    Else
                                        gTmpBagStatusID = vwOrderStatusDictionary.Item("In Stock BWIP").StatusID
                                    End If
                                End If

                                ' Product code depends on status. 'IN STOCK BWIP' (any case) takes
                                ' BWIP_StockCode; any other status, or no status, takes
                                ' BFGStockCode. When the chosen code is missing the code stays
                                ' empty and no bag is written. Example: status 'In Stock BWIP'
                                ' with only a BFG code writes no bag.
                                If vwInfo.LotNumberStatus IsNot Nothing Then
                                    If UCase(vwInfo.LotNumberStatus.Trim) = UCase("IN STOCK BWIP") Then
                                        If vwInfo.BWIP_StockCode IsNot Nothing Then
                                            strProductCode = vwInfo.BWIP_StockCode
                                        End If
                                        gTmpLocationID = gStatusLocationID
                                    ElseIf vwInfo.BFGStockCode IsNot Nothing Then
                                        strProductCode = vwInfo.BFGStockCode
                                        gTmpLocationID = gStatusLocationID
                                    End If
                                ElseIf vwInfo.BFGStockCode IsNot Nothing Then
                                    strProductCode = vwInfo.BFGStockCode
                                    gTmpLocationID = gStatusLocationID
                                End If

                                ' Weight
                                If vwInfo.Tonnes.HasValue Then
                                    decWeight = CType(vwInfo.Tonnes, Decimal)
                                Else
                                    decWeight = 0
                                End If

                                ' FC
                                If vwInfo.FC Is Nothing Then
                                    decFC = 0
                                Else
                                    decFC = CType(vwInfo.FC, Decimal)
                                End If

                                ' Produced Date
                                Dim newBagProducedDate As Date?
                                Dim newInputDate As Date?

                                ' When the production date or time is missing,
                                ' Pline_8_Date_Entered fills both the produced date and the input
                                ' date. When both parts exist, the input date is cleared. Example:
                                ' a date but no time, plus a Pline 8 date entered, stores the
                                ' Pline 8 value in both fields.
                                If vwInfo.ProductionDate Is Nothing Or vwInfo.ProductionTime Is Nothing Then
                                    If vwInfo.Pline_8_Date_Entered IsNot Nothing Then
                                        newInputDate = vwInfo.Pline_8_Date_Entered
                                        newBagProducedDate = vwInfo.Pline_8_Date_Entered
                                    Else
                                        newBagProducedDate = Nothing
                                        newInputDate = Nothing
                                    End If
                                Else
                                    ' This uses the same text round trip through the current
                                    ' culture as the row-by-row imports.
                                    newBagProducedDate = CDate(CDate(vwInfo.ProductionDate.ToString).ToShortDateString & " " & vwInfo.ProductionTime.ToString)
                                    newInputDate = Nothing
                                End If

                                ' Bagging line
                                strBaggingLine = vwInfo.BaggingLine


                                ' Only rows with a product code create or update a bag.
                                If Not String.IsNullOrEmpty(strProductCode) Then

                                    ' Lot numbers lose all spaces before matching. A row with no
                                    ' lot number throws here and is logged.
                                    strStockLotNo = vwInfo.StockLotNumber.Replace(" ", "")
                                    If Not vwBagDictionary.ContainsKey(strStockLotNo) Then
                                        ' New bag: fresh Guid, the sample Guid from above
                                        ' (Guid.Empty when unknown), manual flag False, and the
                                        ' location chosen above.
                                        vwBag = New DbBag() With {.BagGuid = Guid.NewGuid(), .BagID = strStockLotNo, .SampleGuid = gRecordSampleID, .ProductCode = strProductCode, .BagWeight = decWeight, .LocationID = gTmpLocationID, .StatusID = gTmpBagStatusID, .BagNote = strBagNote, .IsManuallyCreated = False, .BagFC = decFC, .BagProducedDate = newBagProducedDate, .BagPline8DateEntered = newInputDate, .BaggingLine = strBaggingLine}
                                        vwBags.Add(vwBag)
                                        vwBagDictionary.Add(vwBag.BagID, vwBag)
                                    Else
                                        vwBag = vwBagDictionary.Item(strStockLotNo)
                                        ' Sold or loaded bags keep their status and product code
                                        bIsOKToUpdate = vwBag.StatusID <> gTmpExportedStatusID And vwBag.StatusID <> gTmpLoadedStatusID
                                        ' Unprotected: weight, FC, status, both dates, product
                                        ' code and bagging line follow the source.
                                        If bIsOKToUpdate Then
                                            vwBag.BagWeight = decWeight
                                            vwBag.BagFC = decFC
                                            vwBag.StatusID = gTmpBagStatusID
                                            vwBag.BagProducedDate = newBagProducedDate
                                            vwBag.BagPline8DateEntered = newInputDate
                                            vwBag.ProductCode = strProductCode
                                            vwBag.BaggingLine = strBaggingLine

                                        Else
                                            ' Protected: weight, FC, both dates and bagging line
                                            ' still follow the source. The sample Guid and
                                            ' location of an existing bag are never changed in
                                            ' either branch.
                                            vwBag.BagWeight = decWeight
                                            vwBag.BagFC = decFC
                                            vwBag.BagProducedDate = newBagProducedDate
                                            vwBag.BagPline8DateEntered = newInputDate
                                            vwBag.BaggingLine = strBaggingLine
                                        End If

                                    End If

                                End If

                            Catch ex As Exception
                                ' The exception object is passed along with the text.
                                Log.LogError("Bags: " & ex.ToString() & " - " & strStockLotNo, ex)
                            End Try

                        Next

                        ' Statuses are saved before bags, just as states are saved before samples.
                        DbStatus.Save(vwOrderStatuses, cnDest, CType(Nothing, SqlClient.SqlTransaction))
                        DbBag.Save(vwBags, cnDest, CType(Nothing, SqlClient.SqlTransaction))

                        tsTimeTaken = Now - sngCurrentDateTime
                        Log.LogInfo("End Bags - time taken(secs) : " & tsTimeTaken.TotalSeconds)

                        cnDest.Close()
                    End Using

                    ' update last sync date
                    clsConfig.Update(strConnectionString, "LastSyncDate", Now)
                End If

                ' True even when single rows failed and were logged.
                Return True
            Catch ex As Exception
                ' Logs the last lot number and sample code seen before the failure.
                Log.LogError("Bag/Sample: " & ex.ToString() & " - " & strStockLotNo & " - " & strSampleCode, ex)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Row-by-row order import. It reads the list of sales order numbers, then for each number
        ''' reads that order's lines from the source with a parameterized query, and inserts or
        ''' updates the order and each line through clsOrder and clsOrderDetail. Each source read is
        ''' retried every 100 ms for up to 5 minutes. New orders use the customer with code 'N/A',
        ''' and an existing order only has its status updated.
        ''' </summary>
        Friend Shared Function ImportOrders(strConnectionString As String) As Boolean
            Dim dsSalesOrderSrc As DataSet
            Dim dsSalesOrderSrcOrders As DataSet
            Dim strSqlSales As String

            Dim strBIMConnectionString As String
            Dim strBIMStartSyncDate As String
            Dim strSMSConnectionString As String
            Dim dtCurrentDateTime As Date
            Dim tsTimeTaken As TimeSpan
            Dim blnResult As Boolean

            Try
                dtCurrentDateTime = Now

                Using cnSourceApp = New SqlClient.SqlConnection(strConnectionString)
                    cnSourceApp.Open()

                    strBIMConnectionString = clsConfig.GetValue(cnSourceApp, "BIMConnectionString")
                    strBIMStartSyncDate = clsConfig.GetValue(cnSourceApp, "LastSyncOrderDate")
                    strSMSConnectionString = clsConfig.GetValue(cnSourceApp, "SQLConnectionSMS")

                    cnSourceApp.Close()
                End Using

                ' Logged before the source is touched; the completion line at the end reports the
                ' time for the whole run.
                Log.LogInfo("Importing Orders, Please wait....")

                ' An empty source connection string skips the import, and the function still
                ' returns True.
                If strBIMConnectionString <> "" Then

                    Dim gOrderID As Guid
                    Dim gTmpCustomerID As Guid
                    Dim strOrderID As String
                    Dim dtOrderDate As DateTime
                    Dim dtShipDate As DateTime?
                    Dim dtActualDeliveryDate As DateTime?
                    Dim gTmpStatusID As Guid
                    Dim dsStatus As DataSet
                    Dim drStatus() As DataRow
                    Dim strProductCode As String
                    Dim iOrderLineNo As Integer
                    Dim decOrderedQty As Decimal

                    Dim intMaxLineNo As Decimal
                    Dim decTotOrdered As Decimal
                    Dim decTotDespatch As Decimal

                    Dim decPickedQty As Decimal

                    ' BIMSaleOrders.txt beside the executable replaces the order list query. Its
                    ' result must have a [Sales Order] column.
                    Dim strApplicationFilePath As String = IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "BIMSaleOrders.txt")
                    If Not System.IO.File.Exists(strApplicationFilePath) Then
                        strSqlSales = "SELECT TRIM([Sales Order]) AS [Sales Order] FROM vw_Sales_Orders GROUP BY [Sales Order] ORDER BY [Sales Order] DESC"
                    Else
                        strSqlSales = My.Computer.FileSystem.ReadAllText(strApplicationFilePath)
                    End If

                    ' Retry state: blnEndConnection records whether the read succeeded, and dt
                    ' marks when the retry window opened.
                    Dim blnEndConnection As Boolean = False
                    Dim dt As Date = Now
                    Dim tsDiffTime As TimeSpan

                    ' Retries the list query until it succeeds or 5 minutes have passed since dt;
                    ' each failure logs the SQL and waits 100 ms. On timeout blnEndConnection
                    ' stays False, no order is imported, and the function still returns True.
                    Do
                        Try
                            tsDiffTime = Now - dt
                            If tsDiffTime.TotalMinutes >= 5 Then
                                blnEndConnection = False
                                Exit Do
                            Else
                                Using cnSource As New SqlClient.SqlConnection(strBIMConnectionString)
                                    cnSource.Open()
                                    Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlSales, cnSource, Nothing)
                                        Dim da = New SqlClient.SqlDataAdapter(cmdSource)
                                        dsSalesOrderSrc = New DataSet
                                        da.Fill(dsSalesOrderSrc, "Sales_Orders")
                                    End Using
                                    cnSource.Close()
                                End Using

                                blnEndConnection = True

                                Log.LogInfo("dsOrderIDSrc - " & dsSalesOrderSrc.Tables(0).Rows.Count)

                                Exit Do
                            End If

                        Catch exDS As Exception

                            Log.LogError("Sale Order Timed Out: " & strSqlSales)
                            Threading.Thread.Sleep(100)
                        End Try
                    Loop

                    If blnEndConnection Then

                        Dim intNumOfSalesOders = 0

                        ' One pass per sales order number. The numbers arrive trimmed by the
                        ' default query.
                        For Each dr As DataRow In dsSalesOrderSrc.Tables(0).Rows
                            intNumOfSalesOders += 1
                            strOrderID = dr("Sales Order")

                            ' Retry state is reset so each order gets its own 5-minute window.
                            blnEndConnection = False

                            dt = Now

                            Do
                                Try
                                    tsDiffTime = Now - dt

                                    If tsDiffTime.TotalMinutes >= 5 Then
                                        blnEndConnection = False
                                        Exit Do
                                    Else

                                        Using cnSource As New SqlClient.SqlConnection(strBIMConnectionString)
                                            cnSource.Open()
                                            ' Lines of one order, with the order number passed as
                                            ' a parameter rather than built into the text.
                                            strSqlSales = "SELECT TRIM([Sales Order]) AS [Sales Order], [Line Number], Product, [Order Date], [Actual Delivery Date], [Deliver Date], [Ordered Qty], [Despatched Qty], Status, [Hold Reason], Comments FROM vw_Sales_Orders WHERE ([Sales Order] = @SalesOrder)"

                                            Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlSales, cnSource, Nothing)
                                                cmdSource.Parameters.AddWithValue("@SalesOrder", dr("Sales Order"))
                                                Dim da = New SqlClient.SqlDataAdapter(cmdSource)
                                                dsSalesOrderSrcOrders = New DataSet
                                                da.Fill(dsSalesOrderSrcOrders, "Sales_Orders")
                                            End Using
                                            cnSource.Close()
                                        End Using

                                        blnEndConnection = True
                                        Exit Do

                                    End If

                                Catch exDS As Exception

                                    Log.LogError("Error: " & strSqlSales)
                                    Threading.Thread.Sleep(100)

                                End Try
                            Loop

                            ' An order whose lines could not be read within the window is skipped.
                            If blnEndConnection Then
                                ' A new destination connection is opened for each order.
                                Using cnDestApp As New SqlClient.SqlConnection(strSMSConnectionString)
                                    cnDestApp.Open()

                                    ' Customer and statuses are looked up again for every order.
                                    gTmpCustomerID = clsCustomer.GetID(cnDestApp, "N/A")
                                    dsStatus = clsStatus.GetDataSet(cnDestApp)

                                    For Each drList As DataRow In dsSalesOrderSrcOrders.Tables(0).Rows
                                        ' The order is looked up once per line. After the first
                                        ' line inserts it, later lines of the same order find it
                                        ' and take the update branch.
                                        gOrderID = clsOrder.GetID(cnDestApp, dr("Sales Order"))

                                        strOrderID = Trim(drList("Sales Order"))
                                        dtOrderDate = drList("Order Date")
                                        ' Null delivery dates fall back to the order date.
                                        If drList("Deliver Date") Is DBNull.Value Then
                                            dtShipDate = drList("Order Date")
                                        Else
                                            dtShipDate = drList("Deliver Date")
                                        End If

                                        If drList("Actual Delivery Date") Is DBNull.Value Then
                                            dtActualDeliveryDate = drList("Order Date")
                                        Else
                                            dtActualDeliveryDate = drList("Actual Delivery Date")
                                        End If

                                        ' Totals over all lines of this order, recomputed for each
                                        ' line with the same result. Example: lines with ordered 4
                                        ' and 6 and despatched 1 and 0 give decTotOrdered 10,
                                        ' decTotDespatch 1 and intMaxLineNo 2, which is a count of
                                        ' lines rather than the highest line number.
                                        decTotOrdered = 0
                                        decTotDespatch = 0
                                        intMaxLineNo = 0

                                        For Each drRec As DataRow In dsSalesOrderSrcOrders.Tables(0).Rows
                                            intMaxLineNo += 1

                                            decTotOrdered += drRec("Ordered Qty")
                                            decTotDespatch += drRec("Despatched Qty")

                                        Next

                                        decOrderedQty = drList("Ordered Qty")
                                        decPickedQty = drList("Despatched Qty")

                                        ' Status is matched on the trimmed text against the cached
                                        ' rows. A missing status is inserted and the cache
                                        ' reloaded for the next line.
                                        drStatus = dsStatus.Tables(0).Select("StatusDescription = '" & Trim(drList("Status")) & "'")
                                        If drStatus.Length = 0 Then
                                            gTmpStatusID = clsStatus.Insert(cnDestApp, drList("Status"))
                                            dsStatus = clsStatus.GetDataSet(cnDestApp)
                                        Else
                                            gTmpStatusID = drStatus(0)("StatusID")
                                        End If

                                        strProductCode = Trim(drList("Product"))
                                        iOrderLineNo = drList("Line Number")


                                        ' A new order is inserted with the totals above. An
                                        ' existing order only gets a StatusID update, so its dates
                                        ' and totals stay as first stored.
                                        If gOrderID = Nothing Then
                                            gOrderID = clsOrder.Insert(cnDestApp, strOrderID, gTmpCustomerID, dtOrderDate, dtShipDate, dtActualDeliveryDate, decTotOrdered, decTotDespatch, intMaxLineNo, gTmpStatusID)
                                        Else
                                            clsOrder.Update(cnDestApp, gOrderID, New SqlClient.SqlParameter("@StatusID", gTmpStatusID))
                                        End If

                                        ' Line identity is the order plus the source line number:
                                        ' a new line number inserts a detail, and a known one goes
                                        ' to the update.
                                        If clsOrderDetail.GetID(cnDestApp, gOrderID, iOrderLineNo) = Nothing Then
                                            clsOrderDetail.Insert(cnDestApp, gOrderID, strProductCode, iOrderLineNo, decOrderedQty, decPickedQty, gTmpStatusID)
                                        Else
                                            clsOrderDetail.Update(cnDestApp, gOrderID, New SqlClient.SqlParameter("@ProductCode", strProductCode), New SqlClient.SqlParameter("@OrderLineNumber", iOrderLineNo), New SqlClient.SqlParameter("@OrderedQty", decOrderedQty), New SqlClient.SqlParameter("@PickedQty", decPickedQty), New SqlClient.SqlParameter("@StatusID", gTmpStatusID))
                                        End If

                                    Next

                                    cnDestApp.Close()

                                End Using
                            End If

                        Next
                    End If
                End If

                ' True also when orders were skipped after their retry window ran out.
                blnResult = True
            Catch ex As Exception
                blnResult = False
                Log.LogError(ex.ToString())
            End Try
            ' Elapsed time is logged on both success and failure.
            tsTimeTaken = Now - dtCurrentDateTime
            Log.LogInfo("Importing Orders Complete - time taken(secs) : " & tsTimeTaken.TotalSeconds)
            Return blnResult
        End Function

        ''' <summary>
        ''' In-memory order sync. It reads the whole sales order view once, retrying for up to 5
        ''' minutes, then indexes statuses, orders and details, merges each source line,
        ''' saves statuses, orders and details, and recalculates order totals. Orders in picking or
        ''' later stages keep their status and line quantities.
        ''' </summary>
        Friend Shared Function SyncOrders(strConnectionString As String) As Boolean
            Dim strBIMConnectionString As String
            Dim gOrderID As Guid
            Dim gTmpCustomerID As Guid
            Dim strOrderID As String
            Dim dtOrderDate As DateTime
            Dim dtShipDate As DateTime?
            Dim dtActualDeliveryDate As DateTime?
            Dim intPickedQty As Decimal
            Dim gTmpStatusID As Guid
            Dim strProductCode As String
            Dim iOrderLineNo As Integer
            Dim decOrderedQty As Decimal

            Dim decPickedQty As Decimal
            Dim blnResult As Boolean

            Dim sngCurrentDateTime As Date
            Dim tsTimeTaken As TimeSpan
            Dim vwSales As List(Of DbVwSalesOrders) = New List(Of DbVwSalesOrders)
            Dim vwStatuses As New List(Of DbStatus)
            Dim vwNewOrders As New List(Of DbOrder)
            Dim vwNewOrderDetails As New List(Of DbOrderDetail)
            Dim vwOrder As DbOrder = Nothing
            Dim vwOrderDetail As DbOrderDetail = Nothing
            Dim vwOrderStatus As DbStatus = Nothing
            ' Status description to status, used to resolve the source status text.
            Dim vwOrderStatusDictionary As New Dictionary(Of String, DbStatus)
            ' Status ID to status, used to read the current status of an order.
            Dim vwStatusDictionary As New Dictionary(Of Guid, DbStatus)
            ' Order number to order, covering stored orders and the ones created in this run.
            Dim vwOrderDictionary As New Dictionary(Of String, DbOrder)
            ' Existing details grouped by order Guid and line number.
            Dim vwOrderDetailDictionary As ILookup(Of LookupKey, DbOrderDetail)

            Dim strSMSConnectionString As String


            Try


                sngCurrentDateTime = Now

                Using cnSourceApp = New SqlClient.SqlConnection(strConnectionString)
                    cnSourceApp.Open()

                    ' An empty value skips the whole sync at the If below, and the function still
                    ' returns True.
                    strBIMConnectionString = clsConfig.GetValue(cnSourceApp, "BIMConnectionString")
                    clsConfig.GetValue(cnSourceApp, "LastSyncOrderDate")
                    strSMSConnectionString = clsConfig.GetValue(cnSourceApp, "SQLConnectionSMS")
                    cnSourceApp.Close()
                End Using

                Log.LogInfo("Importing Orders, Please wait....")

                If strBIMConnectionString <> "" Then

                    Dim blnEndConnection As Boolean = False
                    Dim dt As Date = Now
                    Dim tsDiffTime As TimeSpan

                    ' Same 5-minute retry window as ImportOrders, but the whole view is read in
                    ' one call, so one success covers every order.
                    Do
                        Try
                            tsDiffTime = Now - dt
                            If tsDiffTime.TotalMinutes >= 5 Then
                                blnEndConnection = False
                                Exit Do
                            Else
                                Using cnSource = New SqlClient.SqlConnection(strBIMConnectionString)
                                    cnSource.Open()
                                    vwSales = DbVwSalesOrders.LoadAll(cnSource, Nothing)
                                    cnSource.Close()
                                End Using

                                blnEndConnection = True

                                Log.LogInfo("Orders - " & vwSales.Count)
                                Exit Do
                            End If

                        Catch exDS As Exception

                            Log.LogError("Sale Order Timed Out")
                            Threading.Thread.Sleep(100)
                        End Try
                    Loop


                    If blnEndConnection Then

                        Using cnDest = New SqlClient.SqlConnection(strSMSConnectionString)
                            cnDest.Open()
                            ' New orders get this customer, a different code from the 'N/A'
                            ' customer the row-by-row order imports use.
                            gTmpCustomerID = clsCustomer.GetID(cnDest, "TALDERIA")
                            vwStatuses = DbStatus.LoadAll(cnDest, Nothing)

                            ' Two indexes over the same status objects. Add throws on a repeated
                            ' description or ID, which fails the whole sync.
                            For Each vwStatus In vwStatuses
                                vwOrderStatusDictionary.Add(vwStatus.StatusDescription, vwStatus)
                            Next
                            For Each vwStatus In vwStatuses
                                vwStatusDictionary.Add(vwStatus.StatusID, vwStatus)
                            Next

                            ' All stored orders are loaded and indexed by order number, and a
                            ' repeated number makes Add throw. New orders are appended to this
                            ' list, so Save gets stored and new orders together.
                            vwNewOrders = DbOrder.LoadAll(cnDest, Nothing)
                            For Each vwOrder In vwNewOrders
                                vwOrderDictionary.Add(vwOrder.OrderID, vwOrder)
                            Next

                            ' All stored details are loaded, and new details are appended to the
                            ' same list.
                            vwNewOrderDetails = DbOrderDetail.LoadAll(cnDest, Nothing)

                            ' The lookup is built once from the stored details, before any source
                            ' line is merged.
                            vwOrderDetailDictionary = vwNewOrderDetails.ToLookup(Function(od) New LookupKey(od.OrderID, od.OrderLineNumber))

                            ' One source row per order line.
                            For Each vwInfo In vwSales
                                ' Order numbers are trimmed before matching, so a number with
                                ' outer spaces meets the stored one.
                                strOrderID = Trim(vwInfo.Sales_Order)
                                dtOrderDate = CDate(vwInfo.Order_Date)
                                ' Null delivery dates fall back to the order date, as in the
                                ' row-by-row imports.
                                If vwInfo.Deliver_Date Is Nothing Then
                                    dtShipDate = vwInfo.Order_Date
                                Else
                                    dtShipDate = vwInfo.Deliver_Date
                                End If

                                If vwInfo.Actual_Delivery_Date Is Nothing Then
                                    dtActualDeliveryDate = vwInfo.Order_Date
                                Else
                                    dtActualDeliveryDate = vwInfo.Actual_Delivery_Date
                                End If

                                ' Source status text is matched exactly, without trimming. Unknown
                                ' text becomes a new status in memory, indexed both ways so later
                                ' lines and the protection checks can find it.
                                If Not vwOrderStatusDictionary.ContainsKey(vwInfo.Status) Then
                                    vwOrderStatus = New DbStatus() With {.StatusID = Guid.NewGuid, .StatusDescription = vwInfo.Status}
                                    vwStatuses.Add(vwOrderStatus)
                                    vwOrderStatusDictionary.Add(vwOrderStatus.StatusDescription, vwOrderStatus)
                                    vwStatusDictionary.Add(vwOrderStatus.StatusID, vwOrderStatus)
                                    gTmpStatusID = vwOrderStatus.StatusID
                                Else
                                    gTmpStatusID = vwOrderStatusDictionary.Item(vwInfo.Status).StatusID
                                End If

                                ' Quantities are converted with CDec; a line whose quantity cannot
                                ' be converted throws outside any row Try and ends the sync with
                                ' False.
                                decOrderedQty = CDec(vwInfo.Ordered_Qty)
                                decPickedQty = CDec(vwInfo.Despatched_Qty)
                                intPickedQty = CDec(vwInfo.Despatched_Qty)

                                strProductCode = Trim(vwInfo.Product)
                                iOrderLineNo = Convert.ToInt32(vwInfo.Line_Number)

                                ' Does the order already exist?
                                If vwOrderDictionary.ContainsKey(strOrderID) Then
                                    vwOrder = vwOrderDictionary.Item(strOrderID)
                                    vwOrder.DispatchedWeight += 1
                                    Dim vwExistingStatus As DbStatus
                                    vwExistingStatus = vwStatusDictionary.Item(vwOrder.StatusID)

                                    ' The listed stages are compared under Option Compare Text, so
                                    ' case is ignored. An order in one of them keeps its status;
                                    ' any other status is replaced by the source one and the
                                    ' change is logged. Example: an order in 'Picking' stays there
                                    ' whatever the source line says.
                                    Select Case vwExistingStatus.StatusDescription
                                        Case "Picking", "Picking Done", "Inspected", "Dispatched", "Closed", "Loading", "Loaded", "Done"
                                            'Do Nothing

                                        Case Else

                                            vwOrder.StatusID = gTmpStatusID
                                            Log.LogInfo(String.Format("Set Order: ({0}) Status from ({1}) to ({2})", vwOrder.OrderID, vwExistingStatus.StatusDescription, vwInfo.Status))
                                    End Select

                                    ' The order's Guid, used below as part of the detail key.
                                    gOrderID = vwOrder.OrderGuid

                                Else

                                    ' New order: fresh Guid and the first line's quantities. It is
                                    ' added to the dictionary so the next line of the same order
                                    ' takes the branch above.
                                    vwOrder = New DbOrder() With {.OrderGuid = Guid.NewGuid, .OrderID = strOrderID, .CustomerID = gTmpCustomerID, .OrderDate = dtOrderDate, .OrderDeliveryDate = dtShipDate, .OrderActualDeliveryDate = dtActualDeliveryDate, .OrderedQty = decOrderedQty, .DispatchedQty = decPickedQty, .DispatchedWeight = 1, .StatusID = gTmpStatusID}
                                    vwNewOrders.Add(vwOrder)
                                    vwOrderDictionary.Add(vwOrder.OrderID, vwOrder)
                                    gOrderID = vwOrder.OrderGuid

                                End If

                                ' A missing key yields an empty group, so FirstOrDefault gives
                                ' Nothing and a new detail is created.
                                vwOrderDetail = vwOrderDetailDictionary(New LookupKey(gOrderID, iOrderLineNo)).FirstOrDefault()
                                If vwOrderDetail IsNot Nothing Then
                                    ' Identity fields are always rewritten, even when the
                                    ' quantities are protected.
                                    vwOrderDetail.OrderID = gOrderID
                                    vwOrderDetail.ProductCode = strProductCode
                                    vwOrderDetail.OrderLineNumber = iOrderLineNo
                                    ' only if the workflow has not moved on
                                    Select Case vwStatusDictionary.Item(vwOrder.StatusID).StatusDescription
                                        ' The protection test reads the order's status after the
                                        ' update above. Example: an order stored as 'Open' whose
                                        ' source line says 'Picking' was just moved to Picking, so
                                        ' its detail keeps the stored quantities and status.
                                        Case "Picking", "Picking Done", "Inspected", "Dispatched", "Closed", "Loading", "Loaded", "Done"
                                            'Do Nothing

                                        Case Else
                                            vwOrderDetail.StatusID = gTmpStatusID
                                            vwOrderDetail.OrderedQty = decOrderedQty
                                            vwOrderDetail.PickedQty = intPickedQty
                                    End Select


                                Else

                                    ' New detail with a fresh Guid, linked to the order Guid
                                    ' chosen above.
                                    vwOrderDetail = New DbOrderDetail() With {.OrderDetailID = Guid.NewGuid, .OrderID = gOrderID, .ProductCode = strProductCode, .OrderLineNumber = iOrderLineNo, .OrderedQty = decOrderedQty, .PickedQty = intPickedQty, .StatusID = gTmpStatusID}
                                    vwNewOrderDetails.Add(vwOrderDetail)

                                End If

                            Next

                            ' Statuses, then orders, then details are saved, each without a
                            ' transaction, so each list is saved before the lists that refer to
                            ' it.
                            DbStatus.Save(vwStatuses, cnDest, CType(Nothing, SqlClient.SqlTransaction))
                            DbOrder.Save(vwNewOrders, cnDest, CType(Nothing, SqlClient.SqlTransaction))
                            DbOrderDetail.Save(vwNewOrderDetails, cnDest, CType(Nothing, SqlClient.SqlTransaction))

                            ' This recalculation runs after the Save calls above, so its totals
                            ' include the orders, details and changes made in this pass. Example: an
                            ' order whose two details hold 3 and 2 linked bags of 1.5 tonnes each,
                            ' with OrderedQty 4 and 6, gets DispatchedQty 5, OrderedQty 10 and
                            ' DispatchedWeight 7.5. The inner join means an order with no details
                            ' is not touched.
                            Dim commandText As String = "UPDATE o SET o.[DispatchedQty] = ISNULL((SELECT COUNT(*) FROM [Bag] b INNER JOIN [OrderDetail] od ON od.[OrderDetailID] = b.[OrderDetailID] WHERE od.[OrderID] = o.[OrderGuid]), 0), " & vbNewLine &
                                    "                                                            o.[OrderedQty] = ISNULL((SELECT SUM(od.OrderedQty) FROM [OrderDetail] od WHERE od.[OrderID] = o.[OrderGuid]), 0), " & vbNewLine &
                                    "                                                            o.[DispatchedWeight] = ISNULL((SELECT SUM(b.[BagWeight]) FROM [Bag] b INNER JOIN [OrderDetail] od ON od.[OrderDetailID] = b.[OrderDetailID] WHERE od.[OrderID] = o.[OrderGuid]), 0)" & vbNewLine &
                                    "                                                            FROM [Order] o INNER JOIN [OrderDetail] od ON od.[OrderID] = o.[OrderGuid]"
                            Using cmdText = SqlCommandFactory.Create(commandText, cnDest, Nothing)
                                Dim upCount As Integer = cmdText.ExecuteNonQuery()
                                Log.LogInfo("Orders Updated: (" & upCount & ")")
                            End Using

                            cnDest.Close()
                        End Using
                    End If

                End If

                ' True also when the source read timed out and nothing was merged.
                blnResult = True

            Catch ex As Exception
                blnResult = False
                Log.LogError(ex.ToString())
            End Try
            ' Elapsed time is logged on both success and failure.
            tsTimeTaken = Now - sngCurrentDateTime
            Log.LogInfo("Importing Orders Complete - time taken(secs) : " & tsTimeTaken.TotalSeconds)
            Return blnResult
        End Function

        ''' <summary>
        ''' Row-by-row order import like ImportOrders, but with a fixed order list query and no file
        ''' override. An order already in the destination is never updated: only missing orders are
        ''' inserted, while every line is still inserted or updated.
        ''' </summary>
        Friend Shared Function ImportOrdersAll(strConnectionString As String) As Boolean
            Dim dsSalesOrderSrc As DataSet
            Dim dsSalesOrderSrcOrders As DataSet
            Dim strSqlSales As String

            Dim strBIMConnectionString As String
            Dim strBIMStartSyncDate As String
            Dim strSMSConnectionString As String
            Dim dtCurrentDateTime As Date
            Dim tsTimeTaken As TimeSpan
            Dim blnResult As Boolean

            Try
                dtCurrentDateTime = Now

                Using cnSourceApp = New SqlClient.SqlConnection(strConnectionString)
                    cnSourceApp.Open()

                    strBIMConnectionString = clsConfig.GetValue(cnSourceApp, "BIMConnectionString")
                    strBIMStartSyncDate = clsConfig.GetValue(cnSourceApp, "LastSyncOrderDate")
                    strSMSConnectionString = clsConfig.GetValue(cnSourceApp, "SQLConnectionSMS")

                    cnSourceApp.Close()
                End Using

                Log.LogInfo("Importing Orders, Please wait....")

                ' An empty source connection string skips the import, and the function still
                ' returns True.
                If strBIMConnectionString <> "" Then

                    Dim gOrderID As Guid
                    Dim gTmpCustomerID As Guid
                    Dim strOrderID As String
                    Dim dtOrderDate As DateTime
                    Dim dtShipDate As DateTime?
                    Dim dtActualDeliveryDate As DateTime?
                    Dim gTmpStatusID As Guid
                    Dim dsStatus As DataSet
                    Dim drStatus() As DataRow
                    Dim strProductCode As String
                    Dim iOrderLineNo As Integer
                    Dim decOrderedQty As Decimal

                    Dim intMaxLineNo As Decimal
                    Dim decTotOrdered As Decimal
                    Dim decTotDespatch As Decimal

                    Dim decPickedQty As Decimal

                    Dim blnEndConnection As Boolean = False
                    Dim dt As Date = Now
                    Dim tsDiffTime As TimeSpan

                    ' List retry loop: failures are not logged, only followed by a 100 ms wait,
                    ' until a read succeeds or 5 minutes pass.
                    Do
                        Try
                            tsDiffTime = Now - dt
                            If tsDiffTime.TotalMinutes >= 5 Then
                                blnEndConnection = False
                                Exit Do
                            Else
                                Using cnSource As New SqlClient.SqlConnection(strBIMConnectionString)
                                    cnSource.Open()
                                    strSqlSales = "SELECT TRIM([Sales Order]) AS [Sales Order] FROM vw_Sales_Orders GROUP BY [Sales Order] ORDER BY [Sales Order] DESC"
                                    Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlSales, cnSource, Nothing)
                                        Dim da = New SqlClient.SqlDataAdapter(cmdSource)
                                        dsSalesOrderSrc = New DataSet
                                        da.Fill(dsSalesOrderSrc, "Sales_Orders")
                                    End Using
                                    cnSource.Close()
                                End Using

                                blnEndConnection = True

                                Log.LogInfo("dsOrderIDSrc - " & dsSalesOrderSrc.Tables(0).Rows.Count)

                                Exit Do
                            End If

                        Catch exDS As Exception

                            Threading.Thread.Sleep(100)
                        End Try
                    Loop

                    If blnEndConnection Then

                        Dim intNumOfSalesOders = 0

                        For Each dr As DataRow In dsSalesOrderSrc.Tables(0).Rows
                            intNumOfSalesOders += 1
                            strOrderID = dr("Sales Order")

                            ' Each order starts its own 5-minute retry window.
                            blnEndConnection = False

                            dt = Now

                            Do
                                Try
                                    tsDiffTime = Now - dt

                                    If tsDiffTime.TotalMinutes >= 5 Then
                                        blnEndConnection = False
                                        Exit Do
                                    Else

                                        Using cnSource As New SqlClient.SqlConnection(strBIMConnectionString)
                                            cnSource.Open()
                                            strSqlSales = "SELECT TRIM([Sales Order]) AS [Sales Order], [Line Number], Product, [Order Date], [Actual Delivery Date], [Deliver Date], [Ordered Qty], [Despatched Qty], Status, [Hold Reason], Comments FROM vw_Sales_Orders WHERE ([Sales Order] = @SalesOrder)"

                                            Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlSales, cnSource, Nothing)
                                                cmdSource.Parameters.AddWithValue("@SalesOrder", dr("Sales Order"))
                                                Dim da = New SqlClient.SqlDataAdapter(cmdSource)
                                                dsSalesOrderSrcOrders = New DataSet
                                                da.Fill(dsSalesOrderSrcOrders, "Sales_Orders")
                                            End Using
                                            cnSource.Close()
                                        End Using

                                        blnEndConnection = True
                                        Exit Do

                                    End If

                                Catch exDS As Exception

                                    ' Line read failures are logged at info level here.
                                    Log.LogInfo("Error: " & strSqlSales)
                                    Threading.Thread.Sleep(100)

                                End Try
                            Loop

                            If blnEndConnection Then
                                Using cnDestApp As New SqlClient.SqlConnection(strSMSConnectionString)
                                    cnDestApp.Open()

                                    ' Customer and statuses are looked up again for every order.
                                    gTmpCustomerID = clsCustomer.GetID(cnDestApp, "N/A")
                                    dsStatus = clsStatus.GetDataSet(cnDestApp)

                                    For Each drList As DataRow In dsSalesOrderSrcOrders.Tables(0).Rows
                                        ' Looked up per line, so once the first line inserts the
                                        ' order the later lines find it.
                                        gOrderID = clsOrder.GetID(cnDestApp, dr("Sales Order"))

                                        strOrderID = Trim(drList("Sales Order"))
                                        dtOrderDate = drList("Order Date")
                                        If drList("Deliver Date") Is DBNull.Value Then
                                            dtShipDate = drList("Order Date")
                                        Else
                                            dtShipDate = drList("Deliver Date")
                                        End If

                                        If drList("Actual Delivery Date") Is DBNull.Value Then
                                            dtActualDeliveryDate = drList("Order Date")
                                        Else
                                            dtActualDeliveryDate = drList("Actual Delivery Date")
                                        End If

                                        ' Totals over all lines of this order, used only when the
                                        ' order is inserted.
                                        decTotOrdered = 0
                                        decTotDespatch = 0
                                        intMaxLineNo = 0

                                        For Each drRec As DataRow In dsSalesOrderSrcOrders.Tables(0).Rows
                                            intMaxLineNo += 1

                                            decTotOrdered += drRec("Ordered Qty")
                                            decTotDespatch += drRec("Despatched Qty")

                                        Next

                                        decOrderedQty = drList("Ordered Qty")
                                        decPickedQty = drList("Despatched Qty")

                                        ' Status matched on trimmed text; a missing one is
                                        ' inserted and the cache reloaded.
                                        drStatus = dsStatus.Tables(0).Select("StatusDescription = '" & Trim(drList("Status")) & "'")
                                        If drStatus.Length = 0 Then
                                            gTmpStatusID = clsStatus.Insert(cnDestApp, drList("Status"))
                                            dsStatus = clsStatus.GetDataSet(cnDestApp)
                                        Else
                                            gTmpStatusID = drStatus(0)("StatusID")
                                        End If

                                        strProductCode = Trim(drList("Product"))
                                        iOrderLineNo = drList("Line Number")


                                        ' Only missing orders are inserted. An existing order's
                                        ' status is not touched, unlike in ImportOrders.
                                        If gOrderID = Nothing Then

                                            gOrderID = clsOrder.Insert(cnDestApp, strOrderID, gTmpCustomerID, dtOrderDate, dtShipDate, dtActualDeliveryDate, decTotOrdered, decTotDespatch, intMaxLineNo, gTmpStatusID)

                                        End If

                                        ' A line number not yet stored for this order inserts a
                                        ' detail; a stored one is updated.
                                        If clsOrderDetail.GetID(cnDestApp, gOrderID, iOrderLineNo) = Nothing Then
                                            clsOrderDetail.Insert(cnDestApp, gOrderID, strProductCode, iOrderLineNo, decOrderedQty, decPickedQty, gTmpStatusID)
                                        Else
                                            clsOrderDetail.Update(cnDestApp, gOrderID, New SqlClient.SqlParameter("@ProductCode", strProductCode), New SqlClient.SqlParameter("@OrderLineNumber", iOrderLineNo), New SqlClient.SqlParameter("@OrderedQty", decOrderedQty), New SqlClient.SqlParameter("@PickedQty", decPickedQty), New SqlClient.SqlParameter("@StatusID", gTmpStatusID))
                                        End If

                                    Next

                                    cnDestApp.Close()

                                End Using
                            End If

                        Next
                    End If
                End If

                ' True also when orders were skipped after their retry window ran out.
                blnResult = True
            Catch ex As Exception
                blnResult = False
                Log.LogError(ex.ToString())
            End Try
            tsTimeTaken = Now - dtCurrentDateTime
            Log.LogInfo("Importing Orders Complete - time taken(secs) : " & tsTimeTaken.TotalSeconds)
            Return blnResult
        End Function

        ''' <summary>
        ''' Date-bounded order import. It reads the order numbers and lines whose Order Date lies
        ''' between the LastSyncOrderDate setting (from the start of that day) and the end of today,
        ''' both on one source connection and with no retry. Orders already in the destination are
        ''' skipped entirely; for each new order, its lines are picked from the second result in
        ''' memory.
        ''' </summary>
        Friend Shared Function ImportOrders_Original(strConnectionString As String) As Boolean
            Dim dsSalesOrderSrc As DataSet
            Dim dsSalesOrderSrcOrders As DataSet
            Dim strBIMConnectionString As String
            Dim strBIMStartSyncDate As String
            Dim strSMSConnectionString As String
            Try
                Using cnSourceApp = New SqlClient.SqlConnection(strConnectionString)
                    cnSourceApp.Open()

                    strBIMConnectionString = clsConfig.GetValue(cnSourceApp, "BIMConnectionString")
                    strBIMStartSyncDate = clsConfig.GetValue(cnSourceApp, "LastSyncOrderDate")
                    strSMSConnectionString = clsConfig.GetValue(cnSourceApp, "SQLConnectionSMS")

                    cnSourceApp.Close()
                End Using

                If strBIMConnectionString <> "" Then

                    Dim gSalesOrderID As Guid
                    Dim gTmpSalesCustomerID As Guid
                    Dim strSalesOrderNumber As String
                    Dim dtOrderDate As DateTime
                    Dim dtShipDate As DateTime?
                    Dim dtActualDeliveryDate As DateTime?
                    Dim gTmpStatusID As Guid
                    Dim dsStatus As DataSet
                    Dim drOrderLines() As DataRow
                    Dim drStatus() As DataRow
                    Dim strProductCode As String
                    Dim iOrderLineNo As Integer
                    Dim decOrderedQty As Decimal

                    Dim intMaxLineNo As Decimal
                    Dim decTotOrdered As Decimal
                    Dim decTotDespatch As Decimal

                    Dim decPickedQty As Decimal


                    Using cnSource As New SqlClient.SqlConnection(strBIMConnectionString)
                        cnSource.Open()

                        ' CDate on the LastSyncOrderDate setting throws when the setting is
                        ' missing or not a date, ending the import with False. Both bounds are
                        ' formatted as yyyy-MM-dd, so the text does not depend on the current
                        ' culture.
                        Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT TRIM([Sales Order]) AS [Sales Order] FROM vw_Sales_Orders WHERE ([Order Date] BETWEEN CONVERT(DATETIME, '" & Format(CDate(strBIMStartSyncDate), "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now, "yyyy-MM-dd") & " 23:59:59', 102)) GROUP BY [Sales Order]", cnSource, Nothing)
                            Dim da = New SqlClient.SqlDataAdapter(cmdSource)
                            dsSalesOrderSrc = New DataSet
                            da.Fill(dsSalesOrderSrc, "Sales_Orders")
                        End Using

                        ' Lines of every order in the same date range, matched to their orders in
                        ' memory below.
                        Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT TRIM([Sales Order]) AS [Sales Order], [Line Number], Product, [Order Date], [Actual Delivery Date], [Deliver Date], [Ordered Qty], [Despatched Qty], Status, [Hold Reason], Comments FROM vw_Sales_Orders WHERE ([Order Date] BETWEEN CONVERT(DATETIME, '" & Format(CDate(strBIMStartSyncDate), "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now, "yyyy-MM-dd") & " 23:59:59', 102)) ORDER BY [Sales Order]", cnSource, Nothing)
                            Dim da = New SqlClient.SqlDataAdapter(cmdSource)
                            dsSalesOrderSrcOrders = New DataSet
                            da.Fill(dsSalesOrderSrcOrders, "Sales_Orders")
                        End Using

                        cnSource.Close()
                    End Using

                    Using cnDestApp As New SqlClient.SqlConnection(strSMSConnectionString)
                        cnDestApp.Open()

                        ' Customer and status cache are read once for the whole run.
                        gTmpSalesCustomerID = clsCustomer.GetID(cnDestApp, "N/A")
                        dsStatus = clsStatus.GetDataSet(cnDestApp)

                        For Each dr1 As DataRow In dsSalesOrderSrc.Tables(0).Rows
                            gSalesOrderID = Nothing
                            gSalesOrderID = clsOrder.GetID(cnDestApp, dr1("Sales Order"))

                            ' Only orders not yet stored are processed; existing orders and their
                            ' lines are left as they are.
                            If gSalesOrderID = Nothing Then
                                ' Lines for this order are selected from the in-memory result by
                                ' the trimmed order number.
                                drOrderLines = dsSalesOrderSrcOrders.Tables(0).Select("[Sales Order] = '" & Trim(dr1("Sales Order")) & "'")

                                For Each dr As DataRow In drOrderLines
                                    strSalesOrderNumber = Trim(dr("Sales Order"))
                                    dtOrderDate = dr("Order Date")
                                    If dr("Deliver Date") Is DBNull.Value Then
                                        dtShipDate = dr("Order Date")
                                    Else
                                        dtShipDate = dr("Deliver Date")
                                    End If

                                    If dr("Actual Delivery Date") Is DBNull.Value Then
                                        dtActualDeliveryDate = dr("Order Date")
                                    Else
                                        dtActualDeliveryDate = dr("Actual Delivery Date")
                                    End If

                                    decTotOrdered = 0
                                    decTotDespatch = 0
                                    intMaxLineNo = 0

                                    ' Totals cover only this order's lines; intMaxLineNo counts
                                    ' them.
                                    For Each drRec As DataRow In drOrderLines
                                        intMaxLineNo += 1
                                        decTotOrdered += drRec("Ordered Qty")
                                        decTotDespatch += drRec("Despatched Qty")
                                    Next

                                    decOrderedQty = dr("Ordered Qty")
                                    decPickedQty = dr("Despatched Qty")

                                    ' Status matched on trimmed text; a missing one is inserted
                                    ' and the cache reloaded.
                                    drStatus = dsStatus.Tables(0).Select("StatusDescription = '" & Trim(dr("Status")) & "'")
                                    If drStatus.Length = 0 Then
                                        gTmpStatusID = clsStatus.Insert(cnDestApp, dr("Status"))
                                        dsStatus = clsStatus.GetDataSet(cnDestApp)
                                    Else
                                        gTmpStatusID = drStatus(0)("StatusID")
                                    End If

                                    strProductCode = Trim(dr("Product"))
                                    iOrderLineNo = dr("Line Number")

                                    ' Only the first line of a new order inserts the order and
                                    ' sets gSalesOrderID. Each line inserts its own detail, or
                                    ' updates it if that line number is already stored.
                                    If gSalesOrderID = Nothing Then
                                        gSalesOrderID = clsOrder.Insert(cnDestApp, strSalesOrderNumber, gTmpSalesCustomerID, dtOrderDate, dtShipDate, dtActualDeliveryDate, decTotOrdered, decTotDespatch, intMaxLineNo, gTmpStatusID)
                                    End If
                                    If clsOrderDetail.GetID(cnDestApp, gSalesOrderID, iOrderLineNo) = Nothing Then
                                        clsOrderDetail.Insert(cnDestApp, gSalesOrderID, strProductCode, iOrderLineNo, decOrderedQty, decPickedQty, gTmpStatusID)
                                    Else
                                        clsOrderDetail.Update(cnDestApp, gSalesOrderID, New SqlClient.SqlParameter("@ProductCode", strProductCode), New SqlClient.SqlParameter("@OrderLineNumber", iOrderLineNo), New SqlClient.SqlParameter("@OrderedQty", decOrderedQty), New SqlClient.SqlParameter("@PickedQty", decPickedQty), New SqlClient.SqlParameter("@StatusID", gTmpStatusID))
                                    End If
                                Next

                            End If
                        Next

                        cnDestApp.Close()

                    End Using

                End If

                ' True once every new order has been processed; any exception ends the run with
                ' False.
                Return True
            Catch ex As Exception
                Log.LogError(ex.ToString())
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Counted order import. It checks the source row count first, and only then reads the
        ''' order list. For each order it reads the lines but writes only the first: a new order is
        ''' inserted with that line as a detail, and an existing order has a detail updated from it.
        ''' On a failure outside the retry loops, it stores the order number being processed under
        ''' the LastSaleOrder setting.
        ''' </summary>
        Friend Shared Function ImportOrders_2(strConnectionString As String) As Boolean
            Dim dsSalesOrderSrc As DataSet
            Dim dsSalesOrderSrcOrders As DataSet
            Dim strSqlSales As String
            Dim intNoOfRecords As Integer

            Dim dtMindate As Date

            Dim strSalesOrder As String
            Dim blnEndConnection As Boolean
            ' Compared with TotalMinutes, so each retry window lasts 5 minutes.
            Dim intMaxRetries As Integer = 5
            Dim tsDiffTime As TimeSpan

            Dim strBIMConnectionString As String
            Dim strBIMStartSyncDate As String
            Dim strSMSConnectionString As String
            Try
                Using cnSourceApp = New SqlClient.SqlConnection(strConnectionString)
                    cnSourceApp.Open()

                    strBIMConnectionString = clsConfig.GetValue(cnSourceApp, "BIMConnectionString")
                    strBIMStartSyncDate = clsConfig.GetValue(cnSourceApp, "LastSyncOrderDate")
                    strSMSConnectionString = clsConfig.GetValue(cnSourceApp, "SQLConnectionSMS")

                    cnSourceApp.Close()
                End Using

                ' 2. Processing begins here
                Dim gTmpSalesCustomerID As Guid
                ' Customer and status cache are read once, before the source is touched.
                Dim dsStockStatus As DataSet
                Using cnDestApp As New SqlClient.SqlConnection(strSMSConnectionString)
                    cnDestApp.Open()
                    gTmpSalesCustomerID = clsCustomer.GetID(cnDestApp, "N/A")
                    dsStockStatus = clsStatus.GetDataSet(cnDestApp)
                    cnDestApp.Close()
                End Using

                ' 3. Get number of records first
                If strBIMConnectionString <> "" Then

                    intNoOfRecords = 0

                    tsDiffTime = Nothing
                    dtMindate = Now

                    blnEndConnection = False

                    ' Count retry loop. On timeout intNoOfRecords stays 0 and nothing is imported.
                    Do
                        Try
                            tsDiffTime = Now - dtMindate
                            If tsDiffTime.TotalMinutes >= intMaxRetries Then
                                Exit Do
                            End If

                            Log.LogInfo("Start connection")

                            Using cnSrcApp As New SqlClient.SqlConnection(strBIMConnectionString)
                                cnSrcApp.Open()
                                strSqlSales = "SELECT COUNT(*) AS NoOfRecords FROM vw_sales_orders"
                                Using cmdBag As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlSales, cnSrcApp, Nothing)
                                    Using dr = cmdBag.ExecuteReader

                                        ' The COUNT query returns one row; a null count leaves the
                                        ' value at 0.
                                        While dr.Read
                                            If dr(0) IsNot DBNull.Value Then
                                                intNoOfRecords = CInt(dr(0))
                                            End If
                                        End While

                                        dr.Close()
                                    End Using
                                End Using

                                cnSrcApp.Close()
                            End Using

                            Log.LogInfo("No of records: " & intNoOfRecords)

                            Exit Do

                        Catch exDS As Exception

                            Threading.Thread.Sleep(100)

                        End Try

                    Loop

                    ' An empty view skips the order list read.
                    If intNoOfRecords > 0 Then

                        blnEndConnection = False
                        dtMindate = Now
                        tsDiffTime = Nothing

                        ' List retry loop. On timeout blnEndConnection stays False and the
                        ' processing step below is skipped.
                        Do
                            Try

                                tsDiffTime = Now - dtMindate

                                If tsDiffTime.TotalMinutes >= intMaxRetries Then
                                    blnEndConnection = False
                                    Exit Do
                                Else

                                    Using cnSource As New SqlClient.SqlConnection(strBIMConnectionString)
                                        cnSource.Open()
                                        strSqlSales = "SELECT TRIM([Sales Order]) AS [Sales Order] FROM vw_Sales_Orders GROUP BY [Sales Order] ORDER BY [Sales Order] DESC"
                                        Log.LogInfo(strSqlSales)
                                        Using cmdSource As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlSales, cnSource, Nothing)
                                            Dim da = New SqlClient.SqlDataAdapter(cmdSource)
                                            dsSalesOrderSrc = New DataSet
                                            da.Fill(dsSalesOrderSrc, "Sales_Orders")
                                        End Using

                                        cnSource.Close()
                                    End Using

                                    blnEndConnection = True
                                    Exit Do
                                End If

                            Catch exDS As Exception
                                Threading.Thread.Sleep(100)

                            End Try
                        Loop

                    End If

                    ' 3.3 Processing begins here
                    Dim gOrderID As Guid
                    Dim strOrderID As String
                    Dim dtOrderDate As Date
                    Dim dtShipDate As Date?
                    Dim dtActualDeliveryDate As DateTime?
                    Dim decOrderedQty As Decimal
                    Dim decPickedQty As Decimal
                    Dim strProductCode As String
                    Dim iOrderLineNo As Integer
                    Dim intMaxLineNo As Decimal
                    Dim decTotOrdered As Decimal
                    Dim decTotDespatch As Decimal
                    Dim gTmpStatusID As Guid
                    Dim drStatus() As DataRow
                    Dim drOrderLine As DataRow

                    ' Processing needs both a positive count and a successful list read.
                    If intNoOfRecords > 0 And blnEndConnection Then

                        Dim intRowCount As Integer

                        intRowCount = 0

                        For Each drSource As DataRow In dsSalesOrderSrc.Tables(0).Rows
                            intRowCount = intRowCount + 1

                            strSalesOrder = drSource("Sales Order")

                            ' Each order starts its own 5-minute retry window.
                            blnEndConnection = False
                            tsDiffTime = Nothing
                            dtMindate = Now

                            Do
                                Try

                                    tsDiffTime = Now - dtMindate
                                    If tsDiffTime.TotalMinutes >= intMaxRetries Then
                                        blnEndConnection = False
                                        Exit Do
                                    Else

                                        Using cnSrcApp As New SqlClient.SqlConnection(strBIMConnectionString)
                                            cnSrcApp.Open()

                                            strSqlSales = "SELECT TRIM([Sales Order]) AS [Sales Order], [Line Number], Product, [Order Date], [Actual Delivery Date], [Deliver Date], [Ordered Qty], [Despatched Qty], Status, [Hold Reason], Comments FROM vw_Sales_Orders WHERE ([Sales Order] = @SalesOrder)"
                                            Log.LogInfo(intRowCount & ". " & strSqlSales)
                                            Using cmdBag As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlSales, cnSrcApp, Nothing)
                                                cmdBag.Parameters.AddWithValue("@SalesOrder", drSource("Sales Order"))
                                                Dim daBagImport = New SqlClient.SqlDataAdapter(cmdBag)
                                                dsSalesOrderSrcOrders = New DataSet
                                                daBagImport.Fill(dsSalesOrderSrcOrders, "Sales_Orders")
                                            End Using

                                            cnSrcApp.Close()
                                        End Using

                                        blnEndConnection = True
                                        Exit Do
                                    End If

                                Catch exDS As Exception
                                    Log.LogInfo("Error: " & strSqlSales)
                                    Threading.Thread.Sleep(100)
                                End Try
                            Loop

                            If blnEndConnection Then


                                Using cnDestApp As New SqlClient.SqlConnection(strSMSConnectionString)

                                    cnDestApp.Open()

                                    gOrderID = clsOrder.GetID(cnDestApp, drSource("Sales Order"))

                                    ' Only the first line is written. With no lines this throws,
                                    ' ends the whole run through the outer Catch, and the order
                                    ' number is saved there.
                                    drOrderLine = dsSalesOrderSrcOrders.Tables(0).Rows(0)

                                    strOrderID = Trim(drOrderLine("Sales Order"))
                                    dtOrderDate = CDate(drOrderLine("Order Date"))
                                    If drOrderLine("Deliver Date") Is DBNull.Value Then
                                        dtShipDate = drOrderLine("Order Date")
                                    Else
                                        dtShipDate = drOrderLine("Deliver Date")
                                    End If

                                    If drOrderLine("Actual Delivery Date") Is DBNull.Value Then
                                        dtActualDeliveryDate = drOrderLine("Order Date")
                                    Else
                                        dtActualDeliveryDate = drOrderLine("Actual Delivery Date")
                                    End If

                                    ' Totals still span all lines of the order, so a new order
                                    ' gets the full ordered and despatched sums and the line
                                    ' count.
                                    decTotOrdered = 0
                                    decTotDespatch = 0
                                    intMaxLineNo = 0

                                    For Each dr1 As DataRow In dsSalesOrderSrcOrders.Tables(0).Rows
                                        intMaxLineNo += 1
                                        decTotOrdered += dr1("Ordered Qty")
                                        decTotDespatch += dr1("Despatched Qty")
                                    Next

                                    decOrderedQty = drOrderLine("Ordered Qty")
                                    decPickedQty = drOrderLine("Despatched Qty")

                                    ' Status matched on trimmed text against the shared cache; a
                                    ' missing one is inserted and the cache reloaded.
                                    drStatus = dsStockStatus.Tables(0).Select("StatusDescription = '" & Trim(drOrderLine("Status")) & "'")
                                    If drStatus.Length = 0 Then
                                        gTmpStatusID = clsStatus.Insert(cnDestApp, drOrderLine("Status"))
                                        dsStockStatus = clsStatus.GetDataSet(cnDestApp)
                                    Else
                                        gTmpStatusID = drStatus(0)("StatusID")
                                    End If

                                    strProductCode = Trim(drOrderLine("Product"))
                                    iOrderLineNo = drOrderLine("Line Number")

                                    ' New order: inserted with the totals, plus a detail from the
                                    ' first line. Existing order: the first line's values go to
                                    ' clsOrderDetail.Update.
                                    If gOrderID = Nothing Then

                                        gOrderID = clsOrder.Insert(cnDestApp, strOrderID, gTmpSalesCustomerID, dtOrderDate, dtShipDate, dtActualDeliveryDate, decTotOrdered, decTotDespatch, intMaxLineNo, gTmpStatusID)

                                        clsOrderDetail.Insert(cnDestApp, gOrderID, strProductCode, iOrderLineNo, decOrderedQty, decPickedQty, gTmpStatusID)

                                    Else
                                        clsOrderDetail.Update(cnDestApp, gOrderID, New SqlClient.SqlParameter("@ProductCode", strProductCode), New SqlClient.SqlParameter("@OrderLineNumber", iOrderLineNo), New SqlClient.SqlParameter("@OrderedQty", decOrderedQty), New SqlClient.SqlParameter("@PickedQty", decPickedQty), New SqlClient.SqlParameter("@StatusID", gTmpStatusID))

                                    End If

                                    cnDestApp.Close()
                                End Using

                            Else
                                ' An order whose lines could not be read in time is logged and the
                                ' loop moves on.
                                Log.LogError("Error - can not load order " & strSalesOrder)
                            End If
                        Next
                    End If
                End If

                Return True
            Catch ex As Exception
                ' The order number being processed when the exception escaped is written under
                ' LastSaleOrder, through the destination connection string rather than the one
                ' passed in.
                clsConfig.Insert(strSMSConnectionString, "LastSaleOrder", strSalesOrder, "All")
                Log.LogError(ex.ToString())
                Return False
            End Try

        End Function

#End Region

#Region "Testing"
        ''' <summary>
        ''' Links sold bags to order lines with set-based steps. It reads sold lots with their sales
        ''' order and BFG stock code from the source, and every order number, detail ID and product
        ''' code from the destination. It pairs them in memory by order number and product code and
        ''' bulk-updates each matched bag's OrderDetailID. It then recomputes line and order
        ''' quantities and order statuses in one SQL batch.
        ''' </summary>
        Friend Shared Function SyncBagOrders(strConnectionString As String) As Boolean

            Dim strBIMConnectionString As String
            Dim strBIMStartSyncDate As String
            Dim strBIMLastSyncPeriod As String
            Dim dtBIMStartSyncDate As DateTime
            Dim dsSrcBags As New DataTable
            Dim dsSrcOrderDetail As New DataTable
            ' Rows for clsGeneralMethods.BulkUpdate: the bag's lot number as key column and the
            ' order detail to link it to.
            Dim dtUpdateBags As New DataTable
            dtUpdateBags.Columns.Add("BagID", GetType(String))
            dtUpdateBags.Columns.Add("OrderDetailID", GetType(Guid))

            Dim strSMSConnectionString As String

            Try
                Using cnSourceApp = New SqlClient.SqlConnection(strConnectionString)
                    cnSourceApp.Open()
                    strBIMConnectionString = clsConfig.GetValue(cnSourceApp, "BIMConnectionString")

                    Dim intMonths As Integer = -6
                    strBIMLastSyncPeriod = clsConfig.GetValue(cnSourceApp, "LastSyncPeriod")
                    If Not String.IsNullOrEmpty(strBIMLastSyncPeriod) AndAlso IsNumeric(strBIMLastSyncPeriod) Then
                        intMonths = CInt(strBIMLastSyncPeriod) * -1
                    End If
                    Dim newerDate As Date = Now.AddMonths(intMonths)

                    strBIMStartSyncDate = clsConfig.GetValue(cnSourceApp, "LastSyncDate")
                    If Not String.IsNullOrEmpty(strBIMStartSyncDate) AndAlso IsDate(strBIMStartSyncDate) Then
                        dtBIMStartSyncDate = CDate(strBIMStartSyncDate)
                        dtBIMStartSyncDate = dtBIMStartSyncDate.AddMonths(intMonths)
                    End If

                    strSMSConnectionString = clsConfig.GetValue(cnSourceApp, "SQLConnectionSMS")


                    cnSourceApp.Close()
                End Using

                ' The source read has its own connection, closed in Finally even when Fill throws.
                Using cnSource As New SqlClient.SqlConnection(strBIMConnectionString)
                    cnSource.Open()

                    Try
                        ' Sold lots, newest production date first.
                        Using cmdBags As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [StockLotNumber], [Sales Order], [BFGStockCode], [ProductionDate] FROM vw_Lot_Assay_Data WHERE LotNumberStatus = 'Sold' ORDER BY [ProductionDate] DESC;", cnSource, Nothing)

                            Using daBagImport = New SqlClient.SqlDataAdapter(cmdBags)
                                daBagImport.Fill(dsSrcBags)
                                Log.LogInfo("Bags To Sync: (" & dsSrcBags.Rows.Count & ")")

                            End Using
                        End Using
                    Finally
                        cnSource.Close()
                    End Try

                End Using

                Using cnDest As New SqlClient.SqlConnection(strSMSConnectionString)
                    cnDest.Open()
                    Try
                        ' Every order line with its order number, so the match can be done in
                        ' memory.
                        Using cmdOrders As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT o.[OrderID], od.[OrderDetailID], od.[ProductCode] FROM [Order] o INNER JOIN [OrderDetail] od ON od.[OrderID] = o.[OrderGuid];", cnDest, Nothing)

                            Using daBagImport = New SqlClient.SqlDataAdapter(cmdOrders)
                                daBagImport.Fill(dsSrcOrderDetail)
                                Log.LogInfo("OrderDetails To Sync: (" & dsSrcOrderDetail.Rows.Count & ")")

                            End Using
                        End Using
                    Finally
                        cnDest.Close()
                    End Try


                End Using
                Using cnDest As New SqlClient.SqlConnection(strSMSConnectionString)
                    cnDest.Open()
                    Try
                        For Each drSrcBag As DataRow In dsSrcBags.Rows
                            ' A lot needs a lot number, a sales order and a BFG code; rows missing
                            ' any of them are skipped.
                            If Not drSrcBag.IsNull("StockLotNumber") And Not drSrcBag.IsNull("Sales Order") And Not drSrcBag.IsNull("BFGStockCode") Then
                                ' When several details share the order number and product code,
                                ' the first one wins. A lot with no match is not linked.
                                Dim dr() As DataRow = dsSrcOrderDetail.Select("OrderID = '" & drSrcBag("Sales Order") & "' AND ProductCode = '" & drSrcBag("BFGStockCode") & "'")
                                If dr.Length > 0 Then
                                    Dim _newRow As DataRow = dtUpdateBags.NewRow()
                                    _newRow("BagID") = drSrcBag("StockLotNumber")
                                    _newRow("OrderDetailID") = dr(0)("OrderDetailID")
                                    dtUpdateBags.Rows.Add(_newRow)
                                End If

                            End If

                        Next
                        Log.LogInfo("Bags To Sync: (" & dtUpdateBags.Rows.Count & ")")
                        ' BagID is named as the key column; r is the count BulkUpdate returns.
                        Dim r As Integer = clsGeneralMethods.BulkUpdate(cnDest, "Bag", New String() {"BagID"}, dtUpdateBags, False)
                        Log.LogInfo("Bags Synced: (" & r & ")")

                        ' The batch runs in order. Each line's PickedQty becomes its bag count.
                        ' Each order's DispatchedQty becomes its bag count and DispatchedWeight
                        ' the summed bag weight. Then every order's status is set from those
                        ' numbers. Example: OrderedQty 10 with 4 bags gives Picking, and with 10
                        ' or more gives Picking Done. OrderedQty 0 with 0 bags first gets Picking
                        ' Done, then the last statement sets Picking Slip Printed because
                        ' DispatchedQty is 0.
                        Using cmdUpdateDetails As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE od SET od.[PickedQty] = ISNULL((SELECT COUNT(*) FROM [Bag] WHERE [OrderDetailID] = od.[OrderDetailID]), 0)
                                                            FROM [Order] o INNER JOIN [OrderDetail] od ON od.[OrderID] = o.[OrderGuid]

                                                            UPDATE o SET o.[DispatchedQty] = ISNULL((SELECT COUNT(*) FROM [Bag] b INNER JOIN [OrderDetail] od ON od.[OrderDetailID] = b.[OrderDetailID] WHERE od.[OrderID] = o.[OrderGuid]), 0), 
                                                            o.[DispatchedWeight] = ISNULL((SELECT SUM(b.[BagWeight]) FROM [Bag] b INNER JOIN [OrderDetail] od ON od.[OrderDetailID] = b.[OrderDetailID] WHERE od.[OrderID] = o.[OrderGuid]), 0)
                                                            FROM [Order] o INNER JOIN [OrderDetail] od ON od.[OrderID] = o.[OrderGuid]

                                                            UPDATE [Order] SET [StatusID] = (SELECT [StatusID] FROM [Status] WHERE [StatusDescription] = 'Picking Done') WHERE [DispatchedQty] >= [OrderedQty];
                                                            UPDATE [Order] SET [StatusID] = (SELECT [StatusID] FROM [Status] WHERE [StatusDescription] = 'Picking') WHERE [DispatchedQty] > 0 AND [DispatchedQty] < [OrderedQty];
                                                            UPDATE [Order] SET [StatusID] = (SELECT [StatusID] FROM [Status] WHERE [StatusDescription] = 'Picking Slip Printed') WHERE [DispatchedQty] = 0;", cnDest, Nothing)
                            ' ExecuteNonQuery reports rows affected across the whole batch, so the
                            ' logged count sums all the statements.
                            r = cmdUpdateDetails.ExecuteNonQuery()

                            Log.LogInfo("Orders Synced: (" & r & ")")
                        End Using

                    Finally
                        cnDest.Close()
                    End Try

                End Using

                ' True once the batch has run; any exception ends the run with False.
                Return True
            Catch ex As Exception
                Log.LogError(ex.ToString())
                Return False
            End Try

        End Function


        ''' <summary>
        ''' In-memory version of the bag linking. It reads the sold lot rows
        ''' DbVwLotAssayData.LoadAllSoldStatus returns and loads all bags, orders and order details.
        ''' It sets each matched bag's OrderDetailID, passes the whole bag list to Save, then
        ''' recomputes line picked quantities and order dispatched totals in SQL. Unlike
        ''' SyncBagOrders, it leaves order statuses alone and matches on the bag's stored product
        ''' code.
        ''' </summary>
        Friend Shared Function SyncBagsAndOrders(strConnectionString As String) As Boolean

            ' bulk table
            Dim dsSrcBags As New DataTable
            Dim dsSrcOrderDetail As New DataTable

            Dim strBIMConnectionString As String
            Dim strBIMStartSyncDate As String
            Dim strBIMLastSyncPeriod As String
            Dim dtBIMStartSyncDate As DateTime
            Dim strSMSConnectionString As String

            Dim dtStartDate As DateTime
            Dim tsTime As TimeSpan
            Dim blnResult As Boolean

            Dim vwLotAssay As List(Of DbVwLotAssayData) = New List(Of DbVwLotAssayData)
            Dim vwNewBags As New List(Of DbBag)
            ' Lot number to bag; the first stored bag wins on repeats.
            Dim vwBagDictionary As New Dictionary(Of String, DbBag)

            Dim vwBag As DbBag = Nothing
            Dim vwNewOrders As New List(Of DbOrder)
            Dim vwOrderDictionary As New Dictionary(Of String, DbOrder)
            Dim vwOrder As DbOrder = Nothing
            Dim vwNewOrderDetails As New List(Of DbOrderDetail)
            ' Details grouped by order Guid and product code.
            Dim vwOrderDetailDictionary As ILookup(Of LookupKey2, DbOrderDetail)
            Dim vwOrderDetail As DbOrderDetail = Nothing

            Try
                Using cnSourceApp = New SqlClient.SqlConnection(strConnectionString)
                    cnSourceApp.Open()
                    strBIMConnectionString = clsConfig.GetValue(cnSourceApp, "BIMConnectionString")

                    Dim intMonths As Integer = -6
                    strBIMLastSyncPeriod = clsConfig.GetValue(cnSourceApp, "LastSyncPeriod")
                    If Not String.IsNullOrEmpty(strBIMLastSyncPeriod) AndAlso IsNumeric(strBIMLastSyncPeriod) Then
                        intMonths = CInt(strBIMLastSyncPeriod) * -1
                    End If
                    Dim newerDate As Date = Now.AddMonths(intMonths)

                    strBIMStartSyncDate = clsConfig.GetValue(cnSourceApp, "LastSyncDate")
                    If Not String.IsNullOrEmpty(strBIMStartSyncDate) AndAlso IsDate(strBIMStartSyncDate) Then
                        dtBIMStartSyncDate = CDate(strBIMStartSyncDate)
                        dtBIMStartSyncDate = dtBIMStartSyncDate.AddMonths(intMonths)
                    End If

                    strSMSConnectionString = clsConfig.GetValue(cnSourceApp, "SQLConnectionSMS")


                    cnSourceApp.Close()
                End Using

                ' Start Bag Orders
                dtStartDate = Now
                Log.LogInfo("Start Bag Orders - Please wait....")


                ' The source read has its own connection, closed in Finally even when the load
                ' throws.
                Using cnSource = New SqlClient.SqlConnection(strBIMConnectionString)
                    cnSource.Open()

                    Try
                        vwLotAssay = DbVwLotAssayData.LoadAllSoldStatus(cnSource, Nothing)
                        Log.LogInfo("Lot Assay Sold Data: (" & vwLotAssay.Count & ")")
                    Finally
                        cnSource.Close()
                    End Try

                End Using

                Using cnDest = New SqlClient.SqlConnection(strSMSConnectionString)
                    cnDest.Open()
                    Try

                        ' Load all bags
                        vwNewBags = DbBag.LoadAll(cnDest, Nothing)
                        ' Index the loaded bags by lot number so each sold lot is found without a
                        ' query.
                        For Each vwCurrentBag In vwNewBags
                            If Not vwBagDictionary.ContainsKey(vwCurrentBag.BagID) Then
                                vwBagDictionary.Add(vwCurrentBag.BagID, vwCurrentBag)
                            End If
                        Next
                        Log.LogInfo("Bags: (" & vwNewBags.Count & ")")

                        ' Load all orders to stay in memory
                        vwNewOrders = DbOrder.LoadAll(cnDest, Nothing)
                        ' Orders indexed by order number; a repeated number keeps the first order.
                        For Each vwCurrentOrder In vwNewOrders
                            If Not vwOrderDictionary.ContainsKey(vwCurrentOrder.OrderID) Then
                                vwOrderDictionary.Add(vwCurrentOrder.OrderID, vwCurrentOrder)
                            End If
                        Next
                        Log.LogInfo("Orders: (" & vwNewOrders.Count & ")")

                        ' Load all orderdetails
                        vwNewOrderDetails = DbOrderDetail.LoadAll(cnDest, Nothing)
                        ' Built once from the stored details; this pass adds no details.
                        vwOrderDetailDictionary = vwNewOrderDetails.ToLookup(Function(od) New LookupKey2(od.OrderID, od.ProductCode))
                        Log.LogInfo("OrderDetails: (" & vwNewOrderDetails.Count & ")")

                        For Each vwLotInfo In vwLotAssay
                            ' A lot is linked only when it has both a lot number and a sales
                            ' order.
                            If vwLotInfo.StockLotNumber IsNot Nothing And vwLotInfo.Sales_Order IsNot Nothing Then
                                ' Lot numbers are matched exactly as the view returns them,
                                ' against the bag IDs stored in the destination.
                                If vwBagDictionary.ContainsKey(vwLotInfo.StockLotNumber) Then
                                    vwBag = vwBagDictionary.Item(vwLotInfo.StockLotNumber)
                                    ' The order must already exist, looked up by its order number.
                                    If vwOrderDictionary.ContainsKey(vwLotInfo.Sales_Order) Then
                                        vwOrder = vwOrderDictionary.Item(vwLotInfo.Sales_Order)
                                        ' The product code comes from the stored bag, not from the
                                        ' source row, and the key match is exact.
                                        vwOrderDetail = vwOrderDetailDictionary(New LookupKey2(vwOrder.OrderGuid, vwBag.ProductCode)).FirstOrDefault
                                        ' Without a matching detail, the bag's existing
                                        ' OrderDetailID is left as it was; nothing is cleared
                                        ' here.
                                        If vwOrderDetail IsNot Nothing Then
                                            vwBag.OrderDetailID = vwOrderDetail.OrderDetailID
                                        End If
                                    End If
                                End If
                            End If

                        Next

                        ' The whole bag list is handed to Save, changed or not, so the logged
                        ' count is the number of bags loaded.
                        DbBag.Save(vwNewBags, cnDest, CType(Nothing, SqlClient.SqlTransaction))

                        Log.LogInfo("Bags Synced: (" & vwNewBags.Count & ")")

                        ' Same recalculation as in SyncBagOrders, without the status statements:
                        ' PickedQty per line, then DispatchedQty and DispatchedWeight for each
                        ' order that has details.
                        Using cmdUpdateDetails As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE od SET od.[PickedQty] = ISNULL((SELECT COUNT(*) FROM [Bag] WHERE [OrderDetailID] = od.[OrderDetailID]), 0)
                                                            FROM [Order] o INNER JOIN [OrderDetail] od ON od.[OrderID] = o.[OrderGuid]

                                                            UPDATE o SET o.[DispatchedQty] = ISNULL((SELECT COUNT(*) FROM [Bag] b INNER JOIN [OrderDetail] od ON od.[OrderDetailID] = b.[OrderDetailID] WHERE od.[OrderID] = o.[OrderGuid]), 0), 
                                                            o.[DispatchedWeight] = ISNULL((SELECT SUM(b.[BagWeight]) FROM [Bag] b INNER JOIN [OrderDetail] od ON od.[OrderDetailID] = b.[OrderDetailID] WHERE od.[OrderID] = o.[OrderGuid]), 0)
                                                            FROM [Order] o INNER JOIN [OrderDetail] od ON od.[OrderID] = o.[OrderGuid]", cnDest, Nothing)
                            Dim r = cmdUpdateDetails.ExecuteNonQuery()
                            Log.LogInfo("Orders Updates: (" & r & ")")
                        End Using

                    Finally
                        cnDest.Close()
                    End Try

                End Using

                ' True once the bags are saved and the totals recomputed.
                blnResult = True
            Catch ex As Exception
                blnResult = False
                Log.LogError(ex.ToString())
            End Try

            ' Elapsed time from the start of the bag order step, logged on both success and
            ' failure.
            tsTime = Now - dtStartDate
            Log.LogInfo("Syncing Bag Orders Complete - time taken(secs) : " & tsTime.TotalSeconds)
            Return blnResult
        End Function

#End Region


    End Class

End Namespace
