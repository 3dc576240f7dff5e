' Three scheduled tasks report a site's sales to head office. The weekly task builds a PDF summary
' of the seven days ending on the trigger day, then emails it and deletes it. That summary has a
' sales list, a per-product summary and the invoiced total. The daily task first changes zero or
' null product prices and values to 0.01 in the database. It then builds a PDF of one day's
' per-product sales, emails it and deletes it. The order-picking task, for each species, sums the
' quantities sold in the two hours before the trigger and posts them to the head-office web
' service.
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging

''' <summary>
''' Send To HQ Sales Weekly Report
''' </summary>
''' <remarks></remarks>
<ScheduledTask2Attribute("Send To HQ Sales Weekly Report", Nothing, False)>
Public Class SendToHqSalesWeeklyReport
    Implements IScheduledTask2

    ''' <summary>
    ''' Returns the total ex-tax amount of invoiced sales from the start of dteStartDate to the end
    ''' of dteEndDate. A sale with a NULL or empty invoice number is left out, unlike the sales list
    ''' in RunTaskAsync. RunTaskAsync passes the result to the report's SalesAccount parameter.
    ''' </summary>
    Public Function GetSaleAccountDateRange(ByVal psServices As PluginServices, ByVal dteStartDate As Date, ByVal dteEndDate As Date) As Single
        Dim strSQL As String = "SELECT SUM(fldSaleGrandTotalEx) FROM SALES WHERE " &
                               "fldSaleDateTime >= @StartDate AND fldSaleDateTime < @EndDate AND " &
                               "fldSaleInvoiceNumber IS NOT NULL AND LEN(fldSaleInvoiceNumber) > 0"

        ' The end bound is the day after dteEndDate at midnight, used with "<". If dteEndDate is a
        ' Wednesday at 23:59:59.9999999, .Date gives Wednesday 00:00 and the bound becomes
        ' Thursday 00:00, so the whole of Wednesday is counted.
        Dim objResult As Object = Database.ExecuteScalarPCS(psServices, strSQL,
                                       Database.Param("@StartDate", System.Data.SqlDbType.DateTime, dteStartDate.Date),
                                       Database.Param("@EndDate", System.Data.SqlDbType.DateTime, dteEndDate.Date.AddDays(1))
                                   )

        ' SUM over no matching rows gives a NULL, which arrives as DBNull. Either empty case
        ' yields 0 rather than failing in CSng.
        If objResult Is Nothing OrElse TypeOf objResult Is DBNull Then
            Return 0
        Else
            ' The total is narrowed to Single here because that is the type handed to the Crystal
            ' parameter.
            Return CSng(objResult)
        End If
    End Function

    ''' <summary>
    ''' Runs once per trigger. It fixes the seven-day window, fills the sales data set, loads both
    ''' sub-reports and sets the SalesAccount parameter. It then exports the PDF, mails it and
    ''' removes the local file, in that order, since each step uses the previous one's output.
    ''' </summary>
    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        Dim psServices As PluginServices = New PluginServices(pspServiceProvider)
        Dim strSQL As String
        Dim strReportTitle As String
        Dim dteStartDate As Date
        Dim dteEndDate As Date
        Dim strFileNameAndPath As String

        ' Logs the raw trigger time; the window below is derived from its calendar day only, so
        ' the time of day does not shift the report.
        Log.LogDebug("Using date/time: " & dTriggerTimestamp.ToString("yyyy/MM/dd HH:mm:ss"))

        ' Calculate dates
        dteEndDate = New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 0, 0, 0).AddDays(1).AddTicks(-1) ' just before midnight
        ' Midnight of the trigger day minus six days. With the end on the trigger day this covers
        ' seven calendar days: a Wednesday trigger gives the previous Thursday 00:00 through
        ' Wednesday 23:59:59.9999999.
        dteStartDate = New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 0, 0, 0).AddDays(-6)

        ' Ensure the output location exists
        If Not IO.Directory.Exists("C:/Plant Control System Reports") Then
            ' CreateDirectory also creates any missing parent folders, and export below needs the
            ' folder to exist.
            IO.Directory.CreateDirectory("C:/Plant Control System Reports")
        End If

        ' Build the report filename
        strReportTitle = "Plant Control System Remote Site Weekly Sales Summary"
        ' The file name carries the dates with dashes, because the slashes used elsewhere would be
        ' read as path separators. The ".pdf" extension is appended at each use of
        ' strFileNameAndPath.
        If dteStartDate.Date = dteEndDate.Date Then
            strFileNameAndPath = IO.Path.Combine("C:/Plant Control System Reports", strReportTitle & " " & dteStartDate.ToString("dd-MM-yyyy"))
        Else
            strFileNameAndPath = IO.Path.Combine("C:/Plant Control System Reports", strReportTitle & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy"))
        End If

        ' Prepare the data set
        Dim rptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' Typed data set filled by the sales query below. It becomes the source of the first
        ' sub-report only.
        Dim dsReport As SalesSummaryDataSet = New SalesSummaryDataSet
        Dim conPCS As SqlClient.SqlConnection
        Dim cmdSQL As SqlClient.SqlCommand
        Dim adpSQL As SqlClient.SqlDataAdapter

        ' Populate
        conPCS = New SqlClient.SqlConnection(psServices.DatabaseService.PcsConnectionString)
        ' The Finally block disposes the adapter, command and connection even when opening,
        ' querying or filling throws.
        Try
        conPCS.Open()
        ' The LEFT JOIN keeps sales whose operator code has no Operator row, with a null operator
        ' name. The INNER JOIN drops sales whose customer ID has no Customer row. No invoice
        ' filter applies, so uninvoiced sales are listed too.
        strSQL = "SELECT " & _
"T1.[fldSaleID], " & _
"T1.[fldSaleDateTime], " & _
"T1.[fldCustomerID], " & _
"T3.[fldCustomerName], " & _
"T1.[fldOperatorCode], " & _
"T2.[fldOperatorName], " & _
"T1.[fldSaleInvoiceNumber], " & _
"T1.[fldSaleMoneyReceived], " & _
"T1.[fldSaleDiscount], " & _
"T1.[fldSaleMarkDown], " & _
"T1.[fldSaleComputerName], " & _
"T1.[fldSaleGrandTotalEx] " & _
"FROM (([Sales] T1 LEFT JOIN [Operator] T2 ON T2.[fldOperatorCode] = T1.[fldOperatorCode]) INNER JOIN [Customer] T3 ON T3.[fldCustomerID] = T1.[fldCustomerID]) " & _
"WHERE T1.[fldSaleDateTime] >= @dteStartDate and T1.[fldSaleDateTime] < @dteEndDate"
        cmdSQL = New SqlClient.SqlCommand(strSQL, conPCS)
        ' dteStartDate is already midnight, so it is passed as is.
        cmdSQL.Parameters.Add(New SqlClient.SqlParameter("@dteStartDate", SqlDbType.DateTime)).Value = dteStartDate
        ' Same next-midnight bound as in GetSaleAccountDateRange, so both queries cover identical
        ' days.
        cmdSQL.Parameters.Add(New SqlClient.SqlParameter("@dteEndDate", SqlDbType.DateTime)).Value = dteEndDate.Date.AddDays(1)
        adpSQL = New SqlClient.SqlDataAdapter(cmdSQL)
        ' The connection is already open, so Fill leaves it open and the explicit Close follows.
        adpSQL.Fill(dsReport)
        conPCS.Close()
        Finally
            If adpSQL IsNot Nothing Then adpSQL.Dispose()
            If cmdSQL IsNot Nothing Then cmdSQL.Dispose()
            ' Disposed whether or not the Try body succeeded.
            conPCS.Dispose()
        End Try

        ' Save report
        rptDoc = New rptSalesSummaryMain
        ' The report object is created from the compiled report class; the layout settings and
        ' text objects must be set before Export.
        rptDoc.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
        ' Looks up text objects by name in the report definition; renaming one in the report makes
        ' this lookup fail at run time.
        CType(rptDoc.ReportDefinition.ReportObjects("txtStartDate"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = dteStartDate.ToString("dd-MM-yyyy")
        CType(rptDoc.ReportDefinition.ReportObjects("txtEndDate"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = dteEndDate.ToString("dd-MM-yyyy")
        CType(rptDoc.ReportDefinition.ReportObjects("txtLicenseCompany"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = psServices.Config.LicensedCompany

        ' Attach sub reports
        ' Attach sub-report 1
        Dim rptDocSub As CrystalDecisions.CrystalReports.Engine.ReportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        rptDocSub.Dispose()
        ' The sub-report is found by its embedded file name, which must match the name inside the
        ' main report.
        rptDocSub = rptDoc.OpenSubreport("rptSalesSummarySubreport1.rpt")
        ' Only sub-report 1 reads the typed data set; the main report's own data comes through the
        ' parameter set below.
        rptDocSub.SetDataSource(dsReport)

        ' Attach sub-report 2
        strSQL = "SELECT TOP 100 PERCENT " & _
    "dbo.SPECIE.fldSpecieDescription, " & _
    "dbo.PRODUCT.fldProductCode, " & _
"dbo.SALESPRODUCTS.fldSaleProductCode, " & _
"dbo.SALESPRODUCTS.fldSaleProductDescription, " & _
"COUNT(dbo.SALESPRODUCTS.fldSaleProductCode) AS ItemCount, " & _
"dbo.PRODUCT.fldProductPrice, " & _
" dbo.PRODUCT.fldProductValue, " & _
"SUM(dbo.SALESPRODUCTS.fldSaleProductWeight) AS TotalWeight, " & _
"AVG(dbo.SALESPRODUCTS.fldSaleProductPrice)  AS ItemAveSell, " & _
"SUM(dbo.PRODUCT.fldProductValue) AS ItemCost, " & _
"SUM(dbo.SALESPRODUCTS.fldSaleProductPrice) AS ItemSell, " & _
"SUM(dbo.SALESPRODUCTS.fldSaleProductPriceOrg) AS ItemSellOrg, " & _
"dbo.PRODUCT.fldProductWeightBase " & _
"FROM dbo.SALESPRODUCTS INNER JOIN dbo.PRODUCT ON dbo.SALESPRODUCTS.fldSaleProductCode = dbo.PRODUCT.fldProductEANBarcode INNER JOIN dbo.SPECIE ON dbo.PRODUCT.fldSpecieCode = dbo.SPECIE.fldSpecieCode INNER JOIN dbo.SALES ON dbo.SALESPRODUCTS.fldSaleID = dbo.SALES.fldSaleID " & _
"WHERE dbo.SALES.fldSaleDateTime >= @StartDate AND dbo.SALES.fldSaleDateTime < @EndDate AND dbo.SALESPRODUCTS.fldSaleProductCode <> @fldSaleProductCode " & _
"GROUP BY dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, dbo.SALESPRODUCTS.fldSaleProductCode, " & _
" dbo.SALESPRODUCTS.fldSaleProductDescription, dbo.PRODUCT.fldProductValue, dbo.PRODUCT.fldProductPrice, " & _
"dbo.PRODUCT.fldProductWeightBase " & _
"ORDER BY dbo.SALESPRODUCTS.fldSaleProductDescription"
        ' One row per product sold in the window, joined from sale lines to PRODUCT by EAN barcode
        ' and then to SPECIE and SALES. Lines for the configured sale-account product are
        ' excluded. ItemCount counts sale lines, not quantities. ItemCost adds the product's
        ' current value once per line.
        Dim dt As DataTable = Database.ExecuteDataTablePCS(psServices, strSQL,
            Database.Param("@StartDate", System.Data.SqlDbType.DateTime, dteStartDate.Date),
            Database.Param("@EndDate", System.Data.SqlDbType.DateTime, dteEndDate.Date.AddDays(1)),
            Database.Param("@fldSaleProductCode", System.Data.SqlDbType.NVarChar, psServices.Config.DefaultSaleAccountProduct)
        )
        ' The sub-report binds to this table name, so it must match the table in the report
        ' definition.
        dt.TableName = "vwSalesProductSummary"
        rptDocSub = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        rptDocSub.Dispose()
        ' Opened by name in the same way as sub-report 1, then bound to the product table.
        rptDocSub = rptDoc.OpenSubreport("rptSalesSummarySubreport2.rpt")
        rptDocSub.SetDataSource(dt)

        ' Setup the fake parameter
        Dim discreteValue As CrystalDecisions.Shared.ParameterDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()
        ' Holds the invoiced total for the same seven-day window.
        discreteValue.Value = GetSaleAccountDateRange(psServices, dteStartDate, dteEndDate)
        ' The main report must define a parameter named SalesAccount or this lookup fails.
        Dim parameterFieldDefinition As CrystalDecisions.CrystalReports.Engine.ParameterFieldDefinition = rptDoc.DataDefinition.ParameterFields("SalesAccount")
        Dim parameterValues As CrystalDecisions.Shared.ParameterValues = parameterFieldDefinition.CurrentValues
        ' Clearing first leaves exactly one current value, so a value from an earlier run or from
        ' the report's design cannot remain alongside it.
        parameterValues.Clear()
        parameterValues.Add(discreteValue)
        parameterFieldDefinition.ApplyCurrentValues(parameterValues)

        ' Save the report
        If IO.File.Exists(strFileNameAndPath & ".pdf") Then
            IO.File.Delete(strFileNameAndPath & ".pdf")
        End If
        ' Sends the export to a PDF file on disk at the same path that is attached and deleted
        ' below.
        With rptDoc.ExportOptions
            Dim dfDiskFileOptions As CrystalDecisions.Shared.DiskFileDestinationOptions = New CrystalDecisions.Shared.DiskFileDestinationOptions
            dfDiskFileOptions.DiskFileName = strFileNameAndPath & ".pdf"
            .DestinationOptions = dfDiskFileOptions
            .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
            .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
        End With
        ' Writes the PDF. Closing and disposing afterwards release the report before the file is
        ' read for the attachment.
        rptDoc.Export()
        rptDoc.Close()
        rptDoc.Dispose()

        ' Send to HQ
        Dim mlMail As Net.Mail.MailMessage = New System.Net.Mail.MailMessage
        ' MailAddressCollection.Add accepts a comma-separated list, so the configured setting may
        ' name several recipients.
        mlMail.To.Add(psServices.Config.DefaulEmailShopSales)
        mlMail.Subject = strReportTitle & " " & psServices.Config.SiteName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
        mlMail.Body = strReportTitle & " - See Attached PDF File For Further Information"
        ' The attachment reads the exported file, so export must finish before this line.
        mlMail.Attachments.Add(New System.Net.Mail.Attachment(strFileNameAndPath & ".pdf"))

        ' The task completes only after the send completes, so the file still exists while it is
        ' being sent.
        Await psServices.EmailService.Send(mlMail)
        ' Disposing the message also disposes its attachment and closes the file. Otherwise the
        ' delete below could fail because the file is still open.
        mlMail.Dispose()

        ' Delete local pdf
        If IO.File.Exists(strFileNameAndPath & ".pdf") Then
            ' Removes the local copy so that only the emailed copy remains.
            IO.File.Delete(strFileNameAndPath & ".pdf")
        End If
    End Function

End Class

''' <summary>
''' Sent To HQ Shift Reports
''' </summary>
''' <remarks></remarks>
<ScheduledTask2Attribute("Sent To HQ Shift Reports", Nothing, False)>
Public Class SendToHqShiftReports
    Implements IScheduledTask2

    ''' <summary>
    ''' Writes 0.01 over every zero or NULL price and value in PRODUCT. The change is permanent for
    ''' all products, not just those in the report. Once no such rows remain, later runs change
    ''' nothing.
    ''' </summary>
    Public Sub FixProductPricingBeforeReportExecution(ByVal psServices As PluginServices)
        ' Because the system allows '0' values in prices and values we need to check that before running the sales report 
        ' we don't end up with stupid looking sales reports starting with a stack(ie. rptShiftList3) of 0.00 discrepancies
        Database.ExecuteNonQueryPCS(psServices, "UPDATE PRODUCT SET fldProductPrice = 0.01 WHERE fldProductPrice = 0 OR fldProductPrice IS NULL")
        ' Same rule for product value, which the report sums as ItemCost.
        Database.ExecuteNonQueryPCS(psServices, "UPDATE PRODUCT SET fldProductValue = 0.01 WHERE fldProductValue = 0 OR fldProductValue IS NULL")
    End Sub

    ''' <summary>
    ''' Reports one calendar day. It first runs the price fix, then queries, exports, mails and
    ''' deletes in the same order as the weekly task, with a single report and no sub-reports.
    ''' </summary>
    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        Dim psServices As PluginServices = New PluginServices(pspServiceProvider)
        Dim dteStartDate As Date
        Dim dteEndDate As Date
        Dim strReportTitle As String
        Dim strSQL As String
        Dim dt As DataTable
        Dim strFileNameAndPath As String

        ' Start and end are both taken from the trigger's calendar day.
        dteStartDate = New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 0, 0, 0)
        ' The queries use the next midnight rather than this value, so sales in the last second of
        ' the day, after 23:59:59, are still counted.
        dteEndDate = New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 23, 59, 59)
        ' Logs the derived day range rather than the raw trigger time.
        Log.LogDebug("Using date/time: " & dteStartDate.ToString("yyyy/MM/dd HH:mm:ss") & " to " & dteEndDate.ToString("yyyy/MM/dd HH:mm:ss"))

        ' Because the system allows '0' values in prices and values we need to check that before running the sales report 
        ' we don't end up with stupid looking sales reports starting with a stack(ie. rptShiftList3) of 0.00 discrepancies
        Me.FixProductPricingBeforeReportExecution(psServices)

        ' Ensure the output location exists
        If Not IO.Directory.Exists("C:/Plant Control System Reports") Then
            ' Created with any missing parent folders before export needs it.
            IO.Directory.CreateDirectory("C:/Plant Control System Reports")
        End If
        strReportTitle = "Plant Control System Remote Site Products Sales"
        ' Start and end share a calendar day here, so the name carries a single date.
        If dteStartDate.Date = dteEndDate.Date Then
            strFileNameAndPath = IO.Path.Combine("C:/Plant Control System Reports", strReportTitle & " " & dteStartDate.ToString("dd-MM-yyyy"))
        Else
            strFileNameAndPath = IO.Path.Combine("C:/Plant Control System Reports", strReportTitle & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy"))
        End If

        ' Get table data
        strSQL = "SELECT TOP 100 PERCENT " & _
                "dbo.SPECIE.fldSpecieDescription, " & _
                 "dbo.PRODUCT.fldProductCode, " & _
                "dbo.SalesProducts.fldSaleProductCode, " & _
                "COUNT(dbo.PRODUCT.fldProductCode) AS ItemCount, " & _
                "dbo.PRODUCT.fldProductDescription, " & _
                "dbo.PRODUCT.fldProductPrice, " & _
                "dbo.PRODUCT.fldProductValue, " & _
                "SUM(dbo.SalesProducts.fldSaleProductWeight) AS TotalWeight, " & _
                "AVG(dbo.SalesProducts.fldSaleProductPrice) AS ItemAveSell, " & _
                "SUM(dbo.PRODUCT.fldProductValue) AS ItemCost, " & _
                "SUM(dbo.SalesProducts.fldSaleProductPrice) AS ItemSell, " & _
                "SUM(dbo.SalesProducts.fldSaleProductPriceOrg) AS ItemSellOrg, " & _
                "dbo.PRODUCT.fldProductWeightBase " & _
                        "FROM dbo.SalesProducts INNER JOIN " & _
                "dbo.PRODUCT ON dbo.SalesProducts.fldSaleProductCode = dbo.PRODUCT.fldProductEANBarcode INNER JOIN " & _
                "dbo.SPECIE ON dbo.PRODUCT.fldSpecieCode = dbo.SPECIE.fldSpecieCode INNER JOIN " & _
                "dbo.SALES ON dbo.SalesProducts.fldSaleID = dbo.SALES.fldSaleID " & _
                        "WHERE dbo.SALES.fldSaleDateTime >= @DateStart AND dbo.SALES.fldSaleDateTime < @DateEnd AND dbo.SALESPRODUCTS.fldSaleProductCode <> @fldSaleProductCode " & _
        "GROUP BY dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, dbo.SALESPRODUCTS.fldSaleProductCode, " & _
" dbo.PRODUCT.fldProductDescription, dbo.PRODUCT.fldProductValue, dbo.PRODUCT.fldProductPrice, dbo.PRODUCT.fldProductWeightBase " & _
        "ORDER BY dbo.PRODUCT.fldProductDescription"
        ' Like the weekly product query, except that the description comes from PRODUCT rather
        ' than the sale line, and rows are grouped and ordered by it. The count is of sale lines
        ' per product. Sale-account product lines are excluded.
        dt = Database.ExecuteDataTablePCS(psServices, strSQL,
            Database.Param("@DateStart", System.Data.SqlDbType.DateTime, dteStartDate.Date),
            Database.Param("@DateEnd", System.Data.SqlDbType.DateTime, dteEndDate.Date.AddDays(1)),
            Database.Param("@fldSaleProductCode", System.Data.SqlDbType.NVarChar, psServices.Config.DefaultSaleAccountProduct)
        )
        ' Must match the table name the report expects.
        dt.TableName = "vwSalesProductSummary"

        ' Save report
        Dim rptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument = New rptSaleProducts2
        rptDoc.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
        ' Unlike the weekly report, the data table is bound directly to the main report.
        rptDoc.SetDataSource(dt)
        ' The dates shown in the report use slashes; only the file name and subject use dashes.
        CType(rptDoc.ReportDefinition.ReportObjects("txtStartDate"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = dteStartDate.ToString("dd/MM/yyyy")
        CType(rptDoc.ReportDefinition.ReportObjects("txtEndDate"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = dteEndDate.ToString("dd/MM/yyyy")
        CType(rptDoc.ReportDefinition.ReportObjects("txtLicenseCompany"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = psServices.Config.LicensedCompany
        ' Removes any file left from a previous run with the same name.
        If IO.File.Exists(strFileNameAndPath & ".pdf") Then
            IO.File.Delete(strFileNameAndPath & ".pdf")
        End If
        ' Sets the export to write a PDF to disk at the path used for the attachment.
        With rptDoc.ExportOptions
            Dim dfDiskFileOptions As CrystalDecisions.Shared.DiskFileDestinationOptions = New CrystalDecisions.Shared.DiskFileDestinationOptions
            dfDiskFileOptions.DiskFileName = strFileNameAndPath & ".pdf"
            .DestinationOptions = dfDiskFileOptions
            .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
            .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
        End With
        ' Export, then close and dispose, so the report is released before the file is attached.
        rptDoc.Export()
        rptDoc.Close()
        rptDoc.Dispose()

        ' Send to HQ
        Dim mlMail As Net.Mail.MailMessage = New System.Net.Mail.MailMessage
        ' Same recipient setting as the weekly task.
        mlMail.To.Add(psServices.Config.DefaulEmailShopSales)
        mlMail.Subject = strReportTitle & " " & psServices.Config.SiteName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
        mlMail.Body = strReportTitle & " - See Attached PDF File For Further Information"
        ' The file must exist here, so this depends on the export above having succeeded.
        mlMail.Attachments.Add(New System.Net.Mail.Attachment(strFileNameAndPath & ".pdf"))
        ' Awaited so the file is not deleted while the message is still being sent.
        Await psServices.EmailService.Send(mlMail)
        ' Closes the attachment's file so the delete below can succeed.
        mlMail.Dispose()

        ' Delete local pdf
        If IO.File.Exists(strFileNameAndPath & ".pdf") Then
            ' Removes the local copy once it has been mailed.
            IO.File.Delete(strFileNameAndPath & ".pdf")
        End If
    End Function

End Class

''' <summary>
''' Sent To HQ Product Sales as Order Picking
''' </summary>
''' <remarks></remarks>
<ScheduledTask2Attribute("Sent To HQ Product Sales as Order Picking", Nothing, False)>
Public Class SentToHqProductSalesAsOrderPicking
    Implements IScheduledTask2

    ''' <summary>
    ''' Declared without Async, so all of the work runs synchronously before the already-completed
    ''' task is returned.
    ''' </summary>
    Public Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        ' Built from the service provider the same way as in the other tasks.
        Dim psServices As PluginServices = New PluginServices(pspServiceProvider)
        Dim strSQL As String
        Dim dteStartDate As Date
        Dim dteEndDate As Date

        ' Logs the raw trigger time, which is used directly as the end of each window.
        Log.LogDebug("Using date/time: " & dTriggerTimestamp.ToString("yyyy/MM/dd HH:mm:ss"))

        ' One web service client is shared by every species in the loop and disposed after the
        ' last one.
        Using HQServer As PCSWS.PCSWebServices = New PCSWS.PCSWebServices

            Log.LogDebug("Gathering species data")
            ' Every SPECIE row is processed, whether or not it has any sales.
            Using dt As DataTable = Database.ExecuteDataTablePCS(psServices, "SELECT * FROM SPECIE")
                For Each drSpecies As DataRow In dt.Rows
                    ' Log
                    Log.LogDebug("Processing species: " & drSpecies("fldSpecieDescription"))

                    ' Calculate dates
                    dteStartDate = DateAdd(DateInterval.Hour, -2, dTriggerTimestamp)
                    ' The window is the two hours before the trigger: a 14:00 trigger covers 12:00
                    ' up to but not including 14:00. It is recomputed per species but has the same
                    ' value every time.
                    dteEndDate = dTriggerTimestamp

                    ' Get sales figures
                    strSQL = "SELECT " & _
                        "dbo.SALESPRODUCTS.fldSaleProductCode AS EAN, " & _
                        "SUM(dbo.SALESPRODUCTS.fldSaleProductQuantity) AS QTY " & _
                        "FROM dbo.SALES " & _
                        "INNER JOIN dbo.SALESPRODUCTS ON dbo.SALES.fldSaleID = dbo.SALESPRODUCTS.fldSaleID " & _
                        "INNER JOIN dbo.PRODUCT ON dbo.SalesProducts.fldSaleProductCode = dbo.PRODUCT.fldProductEANBarcode " & _
                        "WHERE (dbo.SALES.fldSaleDateTime >= @DateStart AND dbo.SALES.fldSaleDateTime < @DateEnd) AND (dbo.PRODUCT.fldSpecieCode = @fldSpecieCode) AND ISNULL(dbo.PRODUCT.[fldProductHideReplenishment], 0) = 0 " & _
                        "GROUP BY dbo.SalesProducts.fldSaleProductCode, dbo.SalesProducts.fldSaleProductDescription"
                    ' The window includes its start but not its end, so a sale stamped exactly
                    ' on a window edge is counted by one run only. Rows are grouped by code and
                    ' description, so a code sold under two descriptions is sent as two order
                    ' lines. A NULL fldProductHideReplenishment counts as 0, so that product
                    ' is included.
                    Using ds As DataSet = Database.ExecuteDataSetPCS(psServices, strSQL,
                        Database.Param("@DateStart", System.Data.SqlDbType.DateTime, dteStartDate),
                        Database.Param("@DateEnd", System.Data.SqlDbType.DateTime, dteEndDate),
                        Database.Param("@fldSpecieCode", System.Data.SqlDbType.Int, drSpecies("fldSpecieCode"))
                    )
                        ' A species with no matching sales sends nothing, so HQ gets at most one
                        ' call per species per run.
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' Each row in the result is one order line, holding an EAN and a
                            ' summed quantity.
                            Log.LogDebug("Sending " & ds.Tables(0).Rows.Count & " order lines to HQ")
                            ' The address is read from configuration before each call, so it
                            ' always reflects the current setting.
                            HQServer.Url = psServices.Config.DefaultHQWebService

                            ' Passes the whole data set, with its EAN and QTY columns, together
                            ' with the configured company ID.
                            HQServer.InsertNewOrder(ds, psServices.Config.RemoteOrdersRemoteSMSCompanyID)
                        End If
                    End Using
                Next
            End Using
        End Using

        ' Returned only after every species has been processed, since all calls above are
        ' synchronous.
        Return Task.CompletedTask
    End Function

End Class
