' Builds a replenishment list of products at or below their minimum stock level. Each product's
' reorder count is adjusted for the weekday using one of two day schedules. The list is exported
' as a Crystal PDF and emailed to the production address. The PDF is deleted after sending.
Imports PlantControlSystem.Service.DataContracts
Imports PlantControlSystem.Service
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO
Imports Valtatia.Logging
Imports System.Net.Mail


<ScheduledTask2Attribute("Send To HQ Replenish Report")> Public Class SendToHqReplenishReport
    Implements IScheduledTask2
    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        Dim psServices As New PluginServices(pspServiceProvider)

        ' Start and end both come from the trigger's date, so they always share one calendar day.
        Dim dtStartReport As New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 0, 0, 0)
        Dim dtEndReport As New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 23, 59, 59)

        Log.LogDebug("Using date/time: " & dtStartReport.ToString("yyyy/MM/dd HH:mm:ss") & " to " & dtEndReport.ToString("yyyy/MM/dd HH:mm:ss"))

        If Not Directory.Exists("C:/Plant Control System Reports") Then
            Directory.CreateDirectory("C:/Plant Control System Reports")
        End If

        Dim strReportName As String = "Plant Control System Remote Site Products Replenishment"
        Dim strReportPath As String

        If dtStartReport.Date = dtEndReport.Date Then
            ' The file name carries that day in dd-MM-yyyy form.
            strReportPath = IO.Path.Combine("C:/Plant Control System Reports", strReportName & " " & dtStartReport.ToString("dd-MM-yyyy"))
        Else
            strReportPath = IO.Path.Combine("C:/Plant Control System Reports", strReportName & " " & dtStartReport.ToString("dd-MM-yyyy") & " to " & dtEndReport.ToString("dd-MM-yyyy"))
        End If

        ' Keeps products whose level is at or below the minimum, that still have room below the
        ' maximum, whose minimum and maximum are both nonzero, and that are not hidden. ItemCount
        ' starts as maximum minus level. The GROUP BY lists every selected column, and rows are
        ' ordered by description.
        Dim strSQl As String = "SELECT TOP (100) PERCENT SPECIE.fldSpecieDescription, Product.fldProductCode, Product.fldProductLevel, Product.fldProductDescription, " & _
        "Product.fldProductMaxLevel - Product.fldProductLevel AS ItemCount, Product.fldProductPrice, Product.fldProductValue, Product.fldProductWeightBase, Product.fldProductLevelDays, Product.fldProductMinLevel, " & _
        "Product.fldProductMaxLevel, Product.fldProductLevelDays2, Product.fldProductMinLevel2, Product.fldProductMaxLevel2, Product.fldProductEANBarcode " & _
        "FROM Product INNER JOIN SPECIE ON Product.fldSpecieCode = SPECIE.fldSpecieCode WHERE (Product.fldProductMinLevel >= Product.fldProductLevel) AND " & _
        "(Product.fldProductMaxLevel - Product.fldProductLevel > 0) AND (Product.fldProductMaxLevel <> 0) AND (Product.fldProductMinLevel <> 0) AND (fldProductHideReplenishment <> 1) " & _
        "GROUP BY SPECIE.fldSpecieDescription, Product.fldProductCode, Product.fldProductDescription, Product.fldProductValue, " & _
        "Product.fldProductPrice, Product.fldProductWeightBase, Product.fldProductMaxLevel - Product.fldProductLevel, Product.fldProductLevelDays2, " & _
        "Product.fldProductLevelDays, Product.fldProductMaxLevel, Product.fldProductMinLevel2, Product.fldProductMaxLevel2, Product.fldProductMinLevel, Product.fldProductLevel, " & _
        "Product.fldProductEANBarcode ORDER BY Product.fldProductDescription"
        Dim dtReport As DataTable = Database.ExecuteDataTablePCS(psServices, strSQl)
        ' The table name is set so the report binds this table as vwSalesProductSummary.
        dtReport.TableName = "vwSalesProductSummary"

        ' With Sunday as the first day, this gives 1 for Sunday through 7 for Saturday, which is
        ' the digit looked for in the day fields.
        Dim intCurrentDay As Integer = Weekday(dtStartReport, FirstDayOfWeek.Sunday)

        ' A day field lists weekday digits. When today's digit appears, ItemCount is recomputed
        ' from that schedule's maximum. The second schedule is checked last, so it wins when both
        ' contain the day. Example: day 3, fldProductLevelDays2 of "35", fldProductMaxLevel2 of 40
        ' and a level of 12 give an ItemCount of 28.
        For Each drRow As DataRow In dtReport.Rows
            If InStr(1, drRow("fldProductLevelDays"), intCurrentDay.ToString) > 0 Then drRow("ItemCount") = drRow("fldProductMaxLevel") - drRow("fldProductLevel")
            If InStr(1, drRow("fldProductLevelDays2"), intCurrentDay.ToString) > 0 Then drRow("ItemCount") = drRow("fldProductMaxLevel2") - drRow("fldProductLevel")
        Next

        Dim crDocument As ReportDocument
        crDocument = New rptSaleProducts3

        crDocument.PrintOptions.PaperOrientation = PaperOrientation.Portrait

        crDocument.SetDataSource(dtReport)

        ' The start and end fields show the same date because both come from the trigger day.
        CType(crDocument.ReportDefinition.ReportObjects("txtStartDate"), TextObject).Text = dtStartReport.ToString("dd/MM/yyyy")
        CType(crDocument.ReportDefinition.ReportObjects("txtEndDate"), TextObject).Text = dtEndReport.ToString("dd/MM/yyyy")
        CType(crDocument.ReportDefinition.ReportObjects("txtLicenseCompany"), TextObject).Text = psServices.Config.LicensedCompany

        ' Any PDF left from an earlier run for this day is removed before export.
        If File.Exists(strReportPath & ".pdf") Then File.Delete(strReportPath & ".pdf")

        Dim crDiskFileDestinationOptions As New DiskFileDestinationOptions
        With crDocument.ExportOptions
            crDiskFileDestinationOptions.DiskFileName = strReportPath & ".pdf"
            .DestinationOptions = crDiskFileDestinationOptions
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = ExportFormatType.PortableDocFormat
        End With

        'Export the Report
        crDocument.Export()
        ' The report is closed and disposed before the file is attached to the mail.
        crDocument.Close()
        crDocument.Dispose()

        Dim mail As New System.Net.Mail.MailMessage

        mail.To.Add(psServices.Config.DefaulEmailShopProduction)

        ' The subject repeats the one day as both ends of the range.
        mail.Subject = strReportName & " " & psServices.Config.SiteName & " " & dtStartReport.ToString("dd-MM-yyyy") & " to " & dtEndReport.ToString("dd-MM-yyyy")
        mail.Body = strReportName & " - See Attached PDF File For Further Information"

        mail.Attachments.Add(New Net.Mail.Attachment(strReportPath & ".pdf"))

        Await psServices.EmailService.Send(mail)
        ' Disposing the message releases the attachment's hold on the PDF, so the delete that
        ' follows can succeed.
        mail.Dispose()
        If File.Exists(strReportPath & ".pdf") Then File.Delete(strReportPath & ".pdf")
    End Function
End Class
