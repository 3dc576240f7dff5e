' Produces a pallet stock by location PDF and a product level PDF, then mails both to one
' configured recipient. RunTaskAsync does every step in sequence. It creates the reports folder if
' needed, then fills and exports the pallet report from a DataTable returned by the Database
' helper. It then fills and exports the product report from a typed dataset loaded over a direct
' connection. Last, it sends a single message with both files and removes them. The mail attaches
' the files by path, so both exports must finish first, and deletion must wait until the message
' is disposed.
Imports System
Imports System.Collections.Generic
Imports System.Threading.Tasks
Imports PlantControlSystem.Service.DataContracts
Imports CrystalDecisions
Imports System.Data
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports Valtatia.Logging

<ScheduledTask2Attribute("Email SMS Reports")>
Public Class EmailSmsReports
    Implements IScheduledTask2
    ''' <summary>
    ''' File names and subject depend only on the trigger time, so repeated runs on one day reuse
    ''' the same paths. Execution stays synchronous until the send is awaited.
    ''' </summary>
    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        ' Create new PluginServices object from the service provider
        Dim psServices As New PluginServices(pspServiceProvider)
        Log.LogDebug("Using date/time: " & dTriggerTimestamp.ToString("yyyy/MM/dd HH:mm:ss"))
        ' Report exports go directly into this folder, so it has to exist before they run.
        If (Not System.IO.Directory.Exists("C:/Plant Control System Reports")) Then
            System.IO.Directory.CreateDirectory("C:/Plant Control System Reports")
        End If

        'rptStockPalletByLoction
        Dim strSubject1 As String
        strSubject1 = "Sales Management System Stock Pallet By Loction Report"
        ' Path lacks the extension, which is appended as ".pdf" wherever it is used. The name is
        ' this subject followed by the day-month-year date, so each day gets its own file.
        Dim pdfPath1 As String = IO.Path.Combine("C:/Plant Control System Reports", strSubject1 & " " & dTriggerTimestamp.ToString("dd-MM-yyyy"))
        Dim strSQL1 As String
        ' Returns pallets with location ID greater than 1 and state other than 1. Pallets without
        ' a matching product, location or operator row are dropped by the inner joins.
        strSQL1 = "SELECT dbo.Pallet.fldPalletID, dbo.Pallet.fldPalletDateTime, dbo.Pallet.fldPalletProductCode, dbo.Product.fldProductEANBarcode, dbo.Product.fldProductDescription, dbo.Pallet.fldPalletQuantity, dbo.Pallet.fldPalletWeight, dbo.Pallet.fldPalletBatchNo, dbo.Pallet.fldPalletUsedBy, dbo.Pallet.fldPalletBayCode, dbo.Pallet.fldPalletLocationID, dbo.PalletLocation.fldPalletLocationDescription, dbo.Pallet.fldPalletState, dbo.Pallet.fldPalletCompleted, dbo.Pallet.fldOperatorCode, dbo.Operator.fldOperatorName FROM  dbo.Product INNER JOIN dbo.Pallet ON dbo.Product.fldProductCode = dbo.Pallet.fldPalletProductCode INNER JOIN dbo.PalletLocation ON dbo.Pallet.fldPalletLocationID = dbo.PalletLocation.fldPalletLocationID INNER JOIN dbo.Operator ON dbo.Pallet.fldOperatorCode = dbo.Operator.fldOperatorCode WHERE (dbo.Pallet.fldPalletLocationID >1) AND (dbo.Pallet.fldPalletState <> 1)"
        Dim dtStockPallets As DataTable
        dtStockPallets = Database.ExecuteDataTablePCS(psServices, strSQL1)
        ' Named before being handed to the report, which receives the rows under this name.
        dtStockPallets.TableName = "vwStockPallet"


        Dim rptStockPalletByLoc1 As New rptStockPalletByLoction
        rptStockPalletByLoc1.SetDataSource(dtStockPallets)
        rptStockPalletByLoc1.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
        ' Fills the report's text object with the licensed company name; the cast fails if no text
        ' object of that name exists.
        CType(rptStockPalletByLoc1.ReportDefinition.ReportObjects("txtLicenseCompany"), TextObject).Text = psServices.Config.LicensedCompany
        ' Removes a PDF from an earlier run today before exporting to the same path.
        If System.IO.File.Exists(pdfPath1 & ".pdf") Then
            System.IO.File.Delete(pdfPath1 & ".pdf")
        End If
        Dim destinationOptions1 As New CrystalDecisions.Shared.DiskFileDestinationOptions()
        With rptStockPalletByLoc1.ExportOptions
            destinationOptions1.DiskFileName = pdfPath1 & ".pdf"
            .DestinationOptions = destinationOptions1
            .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
            .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
        End With
        rptStockPalletByLoc1.Export()
        rptStockPalletByLoc1.Close()
        rptStockPalletByLoc1.Dispose()

        'rptProductsLevel
        Dim strSubject2 As String
        strSubject2 = "Plant Control System Product Level Report"
        Dim pdfPath2 As String = IO.Path.Combine("C:/Plant Control System Reports", strSubject2 & " " & dTriggerTimestamp.ToString("dd-MM-yyyy"))
        Dim objProductsLevelDS As New ProductLevelDataSet
        Dim strSQL2 As String
        ' Uses its own connection and a typed dataset instead of the Database helper. Disposal of
        ' the connection is guaranteed by Using even when the query fails.
        Using sqlProductsLevelConn2 As New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            sqlProductsLevelConn2.Open()
            ' Active products count only when the max level or the current level is above zero.
            ' The left joins keep products lacking a type or specie row, with those descriptions
            ' left null.
            strSQL2 = "SELECT T1.[fldProductCode], T1.[fldProductDescription], T3.[fldSpecieDescription], T2.[fldProductTypeDescription], T1.[fldProductGrade], T1.[fldProductValue], T1.[fldProductWeightBase], T1.[fldProductPrice], T1.[fldProductMinLevel], T1.[fldProductMaxLevel], T1.[fldProductLevelDays], T1.[fldProductMinLevel2], T1.[fldProductMaxLevel2], T1.[fldProductLevelDays2], T1.[fldProductLevel], T1.[fldProductLevelWeight], T1.[fldPriceRetailCost], T1.[fldProductPackedWeight], T1.[fldProductActive], T1.[fldProductTypeID], T1.[fldSpecieCode] FROM (([Product] T1 LEFT JOIN [ProductType] T2 ON T2.[fldProductTypeID] = T1.[fldProductTypeID]) LEFT JOIN [Specie] T3 ON T3.[fldSpecieCode] = T1.[fldSpecieCode]) WHERE (T1.[fldProductActive] = 1) AND (T1.[fldProductMaxLevel] > 0 or T1.[fldProductLevel] > 0)"
            Using ProductsLevelCmd2 As New SqlCommand(strSQL2, sqlProductsLevelConn2)
                Using daProductsLevel2 As New SqlDataAdapter(ProductsLevelCmd2)
                    daProductsLevel2.Fill(objProductsLevelDS)
                End Using
            End Using
            sqlProductsLevelConn2.Close()
        End Using

        Dim swProductsLevel2 As New rptProductsListing2
        swProductsLevel2.SetDataSource(objProductsLevelDS)
        swProductsLevel2.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
        CType(swProductsLevel2.ReportDefinition.ReportObjects("txtLicenseCompany"), TextObject).Text = psServices.Config.LicensedCompany
        If System.IO.File.Exists(pdfPath2 & ".pdf") Then
            System.IO.File.Delete(pdfPath2 & ".pdf")
        End If
        Dim destinationOptions2 As New CrystalDecisions.Shared.DiskFileDestinationOptions()
        With swProductsLevel2.ExportOptions
            destinationOptions2.DiskFileName = pdfPath2 & ".pdf"
            .DestinationOptions = destinationOptions2
            .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
            .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
        End With
        swProductsLevel2.Export()
        swProductsLevel2.Close()
        swProductsLevel2.Dispose()

        'send email
        Dim strSubject As String
        strSubject = "Plant Control System  - Stock Pallet By Loction Report and Product Level Report"
        Dim eMail As New System.Net.Mail.MailMessage

        ' The configured value may list several addresses separated by commas; a malformed address
        ' makes Add throw.
        eMail.To.Add(psServices.Config.DefaulEmailPalletStock)
        eMail.Subject = strSubject & " " & psServices.Config.SiteName & " " & dTriggerTimestamp.ToString("dd-MM-yyyy")
        eMail.Body = strSubject & " - See Attached PDF File For Further Information"
        ' Attachments hold their files open, which is why deletion waits until the message is
        ' disposed.
        eMail.Attachments.Add(New System.Net.Mail.Attachment(pdfPath1 & ".pdf"))
        eMail.Attachments.Add(New System.Net.Mail.Attachment(pdfPath2 & ".pdf"))

        ' An exception from the send skips everything below, leaving both PDFs on disk until the
        ' same paths are reused.
        Await psServices.EmailService.Send(eMail)
        eMail.Dispose()
        ' Runs only after Dispose has closed the attachment streams; deleting before that would
        ' hit files still in use.
        If System.IO.File.Exists(pdfPath1 & ".pdf") Then
            System.IO.File.Delete(pdfPath1 & ".pdf")
        End If
        If System.IO.File.Exists(pdfPath2 & ".pdf") Then
            System.IO.File.Delete(pdfPath2 & ".pdf")
        End If
    End Function
End Class
