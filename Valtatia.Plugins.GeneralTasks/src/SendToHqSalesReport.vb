' Builds a sales summary PDF for the calendar day of the trigger timestamp, emails it to the
' address in DefaulEmailShopSales, then deletes it. RunTaskAsync fills a typed dataset with that
' day's sales for the first subreport and loads a per-product summary for the second. It also sets
' the main report's SalesAccount parameter from GetSaleAccountDateRange. All three queries run
' from the day's midnight up to the next midnight, exclusive. The PDF is exported to a folder on
' C:, sent through the plugin's email service, and removed after the message is disposed.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Valtatia.Logging
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2("Send To HQ Sales Report")>
Public Class SendToHqSalesReport
    Implements IScheduledTask2

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sums fldSaleGrandTotalEx over sales with a non-null, non-empty invoice number, from
    ''' dStartDate's midnight up to the midnight after dEndDate, exclusive. Here both arguments fall
    ''' on one day, so a start of 00:00:00 and an end of 23:59:59 query exactly 24 hours. The result
    ''' feeds the SalesAccount parameter.
    ''' </summary>
    Private Function GetSaleAccountDateRange(psServices As PluginServices, dStartDate As Date, dEndDate As Date) As Single
        Dim strSqlStatement As String = "SELECT SUM(fldSaleGrandTotalEx) " &
            "FROM SALES " &
            "WHERE fldSaleDateTime >= @StartDate AND fldSaleDateTime < @EndDate AND fldSaleInvoiceNumber IS NOT NULL AND LEN(fldSaleInvoiceNumber) > 0"

        Dim sqlParams As SqlParameter() = {
            Param("@StartDate", SqlDbType.DateTime, dStartDate.Date),
            Param("@EndDate", SqlDbType.DateTime, dEndDate.Date.AddDays(1))
        }

        Dim result As Object = ExecuteScalarPCS(psServices, strSqlStatement, sqlParams)
        ' With no invoiced sales that day, SUM returns NULL, which arrives as DBNull and is
        ' reported as 0.
        If result Is Nothing OrElse TypeOf result Is DBNull Then
            Return 0.0F
        End If

        Return CType(result, Single)
    End Function

    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        Dim psServices As New PluginServices(pspServiceProvider)

        ' Set the report start date AND end dates
        Dim dteStartDate As Date = New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 0, 0, 0)
        ' The end is whole seconds and is shown in the report. All queries below run to the
        ' next midnight, exclusive.
        Dim dteEndDate As Date = New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 23, 59, 59)
        ' Both bounds come from the trigger's own calendar day, not the day before. A trigger at
        ' 18:30 on the 10th reports the 10th from 00:00:00 to 23:59:59, so the trigger's time of
        ' day is ignored.
        Log.LogDebug($"Using date/time: {dteStartDate.ToString("yyyy/MM/dd HH:mm:ss")} to {dteEndDate.ToString("yyyy/MM/dd HH:mm:ss")}")

        ' Check if the temp directory exists OR not
        If Not System.IO.Directory.Exists("C:/Plant Control System Reports") Then
            System.IO.Directory.CreateDirectory("C:/Plant Control System Reports")
        End If

        Dim strReportName = "Plant Control System Remote Site Daily Sales Summary"

        Dim strPDFFilename As String
        ' Both dates are built from the same day, so this test is always true here and the file
        ' name always carries one date.
        If dteStartDate.Date = dteEndDate.Date Then
            strPDFFilename = IO.Path.Combine("C:/Plant Control System Reports", strReportName & " " & dteStartDate.ToString("dd-MM-yyyy"))
        Else
            strPDFFilename = IO.Path.Combine("C:/Plant Control System Reports", strReportName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy"))
        End If

        ' Now create the report file
        Dim ds As New SalesSummaryDataSet

        ' The day's per-sale rows fill the typed dataset used by the first subreport. A sale with
        ' no matching Customer row is dropped by the INNER JOIN, while a missing Operator only
        ' leaves the operator name null.
        Using sqlConnection As New SqlClient.SqlConnection(psServices.DatabaseService.PcsConnectionString)
            sqlConnection.Open()

            ' Fetch the sales data needed for the report
            Dim strSqlStatement = "" &
                "SELECT T1.[fldSaleID], T1.[fldSaleDateTime], " &
                "T1.[fldCustomerID], T3.[fldCustomerName], " &
                "T1.[fldOperatorCode], T2.[fldOperatorName], " &
                "T1.[fldSaleInvoiceNumber], " &
                "T1.[fldSaleMoneyReceived], T1.[fldSaleDiscount], T1.[fldSaleMarkDown], " &
                "T1.[fldSaleComputerName], " &
                "T1.[fldSaleGrandTotalEx] " &
                "FROM (([Sales] T1 " &
                "LEFT JOIN [Operator] T2 ON T2.[fldOperatorCode] = T1.[fldOperatorCode]) " &
                "INNER JOIN [Customer] T3 ON T3.[fldCustomerID] = T1.[fldCustomerID]) " &
                "WHERE T1.[fldSaleDateTime] >= @dteStartDate and T1.[fldSaleDateTime] < @dteEndDate"

            Using cmd As New SqlClient.SqlCommand(strSqlStatement, sqlConnection)
                ' The exact start is bound, and the end is the next midnight, exclusive, as in
                ' the two summary queries.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@dteStartDate", SqlDbType.DateTime)).Value = dteStartDate
                cmd.Parameters.Add(New SqlClient.SqlParameter("@dteEndDate", SqlDbType.DateTime)).Value = dteEndDate.Date.AddDays(1)

                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using

            sqlConnection.Close()
        End Using

        ' Create the main report container
        Dim crMainReportContainer = New rptSalesSummaryMain
        crMainReportContainer.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        ' Set the date range in the text field
        Dim txtObject As TextObject = crMainReportContainer.ReportDefinition.ReportObjects("txtStartDate")
        ' In a .NET format string "/" becomes the current culture's date separator, so these
        ' fields can differ from the dashed dates used in the file name and subject. Start and end
        ' print the same date.
        txtObject.Text = dteStartDate.ToString("dd/MM/yyyy")

        txtObject = crMainReportContainer.ReportDefinition.ReportObjects("txtEndDate")
        txtObject.Text = dteEndDate.ToString("dd/MM/yyyy")


        ' Set the report site information
        txtObject = crMainReportContainer.ReportDefinition.ReportObjects("txtLicenseCompany")
        txtObject.Text = psServices.Config.LicensedCompany

        ' Sub Report 1
        Dim crSubReportHolder As New ReportDocument
        Dim report1 = crMainReportContainer.OpenSubreport("rptSalesSummarySubreport1.rpt")
        report1.SetDataSource(ds)

        ' Sub Report 2
        Dim strSqlStatement2 = "" &
            "SELECT TOP 100 PERCENT dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, dbo.SALESPRODUCTS.fldSaleProductCode, " &
            "dbo.SALESPRODUCTS.fldSaleProductDescription, COUNT(dbo.SALESPRODUCTS.fldSaleProductCode) AS ItemCount, " &
            "dbo.PRODUCT.fldProductPrice, " &
            " dbo.PRODUCT.fldProductValue, SUM(dbo.SALESPRODUCTS.fldSaleProductWeight) AS TotalWeight, " &
            "AVG(dbo.SALESPRODUCTS.fldSaleProductPrice) " &
            " AS ItemAveSell, SUM(dbo.PRODUCT.fldProductValue) AS ItemCost, SUM(dbo.SALESPRODUCTS.fldSaleProductPrice) " &
            "AS ItemSell, SUM(dbo.SALESPRODUCTS.fldSaleProductPriceOrg) AS ItemSellOrg, dbo.PRODUCT.fldProductWeightBase " &
            "FROM dbo.SALESPRODUCTS " &
            "INNER JOIN dbo.PRODUCT ON dbo.SALESPRODUCTS.fldSaleProductCode = dbo.PRODUCT.fldProductEANBarcode " &
            "INNER JOIN dbo.SPECIE ON dbo.PRODUCT.fldSpecieCode = dbo.SPECIE.fldSpecieCode " &
            "INNER JOIN dbo.SALES ON dbo.SALESPRODUCTS.fldSaleID = dbo.SALES.fldSaleID " &
            "WHERE dbo.SALES.fldSaleDateTime >= @StartDate AND dbo.SALES.fldSaleDateTime < @EndDate AND dbo.SALESPRODUCTS.fldSaleProductCode <> @fldSaleProductCode " &
            "GROUP BY dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, dbo.SALESPRODUCTS.fldSaleProductCode, " &
            " dbo.SALESPRODUCTS.fldSaleProductDescription, dbo.PRODUCT.fldProductValue, dbo.PRODUCT.fldProductPrice, " &
            "dbo.PRODUCT.fldProductWeightBase " &
            "ORDER BY dbo.SALESPRODUCTS.fldSaleProductDescription"

        ' Per-product totals for the day, leaving out lines whose code equals
        ' DefaultSaleAccountProduct. No invoice filter applies here, unlike
        ' GetSaleAccountDateRange. Lines whose code matches no PRODUCT EAN barcode, or whose
        ' product has no SPECIE row, are dropped by the INNER JOINs.
        Dim tbSummary As DataTable = ExecuteDataTablePCS(psServices, strSqlStatement2, {
            Param("@StartDate", SqlDbType.DateTime, dteStartDate.Date),
            Param("@EndDate", SqlDbType.DateTime, dteEndDate.Date.AddDays(1)),
            Param("@fldSaleProductCode", SqlDbType.NVarChar, psServices.Config.DefaultSaleAccountProduct)
        })

        ' The table is renamed before it is handed to the second subreport, which receives it
        ' under this name.
        tbSummary.TableName = "vwSalesProductSummary"

        Dim crSubReportHolder3 = crMainReportContainer.OpenSubreport("rptSalesSummarySubreport2.rpt")
        crSubReportHolder3.SetDataSource(tbSummary)

        Dim discreteValue As New ParameterDiscreteValue()
        discreteValue.Value = GetSaleAccountDateRange(psServices, dteStartDate, dteEndDate)

        ' The SalesAccount parameter is cleared and then given the single invoiced total from
        ' GetSaleAccountDateRange.
        Dim paramFields As ParameterFieldDefinitions = crMainReportContainer.DataDefinition.ParameterFields
        Dim paramField As ParameterFieldDefinition = paramFields("SalesAccount")
        Dim currentValues As ParameterValues = paramField.CurrentValues
        currentValues.Clear()
        currentValues.Add(discreteValue)
        paramField.ApplyCurrentValues(currentValues)

        ' Save the report as a PDF file
        If System.IO.File.Exists(strPDFFilename & ".pdf") Then
            ' A second run on the same day produces the same file name, so the old copy is removed
            ' before export.
            System.IO.File.Delete(strPDFFilename & ".pdf")
        End If

        Dim oDiskOptions As New DiskFileDestinationOptions()
        ' Export writes the PDF to the path set on the disk options. The report is then closed and
        ' disposed before the file is attached to the message.
        With crMainReportContainer.ExportOptions
            oDiskOptions.DiskFileName = strPDFFilename & ".pdf"
            .DestinationOptions = oDiskOptions
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = ExportFormatType.PortableDocFormat
            crMainReportContainer.Export()
        End With
        crMainReportContainer.Close()
        crMainReportContainer.Dispose()

        ' Email confirmation screen to HQ
        Dim strSubject = strReportName & " " & psServices.Config.SiteName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
        Dim strBody = strReportName & " - See Attached PDF File For Further Information"

        Dim mmMessage As New Net.Mail.MailMessage
        ' The subject shows the day as a "start to end" range of the same date, while the file
        ' name uses only one date.
        mmMessage.To.Add(psServices.Config.DefaulEmailShopSales)
        mmMessage.Subject = strSubject
        mmMessage.Body = strBody

        Dim mmAttachment As New System.Net.Mail.Attachment(strPDFFilename & ".pdf")
        mmMessage.Attachments.Add(mmAttachment)

        ' Disposing the message also disposes its attachment, which releases the PDF before it is
        ' deleted. If Send throws, the later steps do not run and the file stays in the folder.
        Await psServices.EmailService.Send(mmMessage)
        mmMessage.Dispose()

        ' Delete the files
        If System.IO.File.Exists(strPDFFilename & ".pdf") Then
            System.IO.File.Delete(strPDFFilename & ".pdf")
        End If

    End Function
End Class
