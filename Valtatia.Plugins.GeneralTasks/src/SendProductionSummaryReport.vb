' Builds a daily production summary PDF for the trigger's calendar day and mails it to the
' configured production address. One joined query fills a DailyProductionDataSet with that day's
' transactions, which then feeds a Crystal report whose date and company text objects are filled
' in. The report is exported to a fixed folder, attached, sent through the plugin e-mail service
' and deleted. The order matters: the file must exist before it is attached, and the mail must be
' disposed before the file is deleted.
Imports System.IO
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging

<ScheduledTask2("Send Production Summary Report", Nothing, False)> _
Public Class SendProductionSummaryReport
    Implements IScheduledTask2

#Region "PCS Schedule Tasks"
    '''<summary>
    ''' Should create and send the production summary report
    '''</summary>
    Public Async Function RunTaskAsync(ByVal dTriggerTimestamp As Date, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As System.Threading.Tasks.Task Implements PlantControlSystem.Service.DataContracts.IScheduledTask2.RunTaskAsync
        'Get services
        Dim services As New PluginServices(pspServiceProvider)

        'Set up dates
        Dim dteStart As New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 0, 0, 0)
        ' Start and end span the trigger's whole day, so a trigger at 14:20 gives 00:00:00 to
        ' 23:59:59 of that date, and the time of day never widens the range.
        Dim dteEnd As New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 23, 59, 59)

        'Report dates
        Log.LogDebug("Using date/time: " & dteStart.ToString("yyyy/MM/dd HH:mm:ss") & " to " & dteEnd.ToString("yyyy/MM/dd HH:mm:ss"))

        'Check if 'Plant Control System Reports' directory exists
        If Not Directory.Exists("C:/Plant Control System Reports") Then
            'Create directory "Plant Control System Reports"
            Directory.CreateDirectory("C:/Plant Control System Reports")
        End If

        'Set report name
        Dim strReportName As String = "Plant Control System Production Summary Daily Report"
        Dim strReportFileName As String
        ' Both dates come from the same day, so the file name carries one dd-MM-yyyy date; a rerun
        ' for the same day produces the same name.
        If dteStart.Date = dteEnd.Date Then
            'Set report file name
            strReportFileName = IO.Path.Combine("C:/Plant Control System Reports", strReportName & " " & dteStart.ToString("dd-MM-yyyy"))
        Else
            'Set report file name
            strReportFileName = IO.Path.Combine("C:/Plant Control System Reports", strReportName & " " & dteStart.ToString("dd-MM-yyyy") & " to " & dteEnd.ToString("dd-MM-yyyy"))
        End If

        'Variables
        Dim dsData As New DailyProductionDataSet
        Dim strSQL As String

        'Collect production Data
        Using cnnDB As New SqlConnection(services.DatabaseService.PcsConnectionString)
            ' The connection is open only while the data set is filled; the report is built
            ' afterwards from the in-memory data.
            Await cnnDB.OpenAsync()

            'SQL string
            strSQL = "SELECT T1.[fldTransactionID], T6.[fldSpecieDescription], T1.[fldProductCode], T4.[fldProductDescription], T1.[fldGradeCode], T1.[fldTransactionFresh], T1.[fldPackageCode], T1.[fldTransactionDateTime], T1.[fldTransactionExpiryOffset], T1.[fldTransactionExpiryDate], T1.[fldTransactionPieces], T1.[fldTransactionNetWeight], T4.[fldProductValue], T4.[fldProductPrice], T5.[fldProductTypeDescription], T4.[fldProductWeightBase], T1.[fldTransactionExport], T1.[fldTransactionCarton], T1.[fldBatchID], T3.[fldBatchNo], T1.[fldTransactionPC], T1.[fldTransactionSupplier], T1.[fldTransactionCustomer], T1.[fldTransactionPrice], T2.[fldOperatorName], T4.[fldProductTypeID], T4.[fldSpecieCode], T1.[fldOperatorCode] FROM ((((([Transaction] T1 INNER JOIN [Operator] T2 ON T2.[fldOperatorCode] = T1.[fldOperatorCode]) LEFT JOIN [Batch] T3 ON T3.[fldBatchID] = T1.[fldBatchID]) INNER JOIN [Product] T4 ON T4.[fldProductCode] = T1.[fldProductCode]) LEFT JOIN [ProductType] T5 ON T5.[fldProductTypeID] = T4.[fldProductTypeID]) LEFT JOIN [Specie] T6 ON T6.[fldSpecieCode] = T4.[fldSpecieCode]) WHERE (T1.[fldTransactionDateTime] >= @dteStartDate and T1.[fldTransactionDateTime] < @dteEndDate)"

            'Get dataset
            Using cmdData As New SqlCommand(strSQL, cnnDB)
                'Add parameters
                cmdData.Parameters.Add(New SqlParameter("@dteStartDate", SqlDbType.DateTime)).Value = dteStart
                ' The end is the next midnight, exclusive, so the day's last second is counted.
                cmdData.Parameters.Add(New SqlParameter("@dteEndDate", SqlDbType.DateTime)).Value = dteEnd.Date.AddDays(1)

                'Create data adapter
                Using daAdapter As New SqlDataAdapter(cmdData)
                    'Fill the data
                    daAdapter.Fill(dsData)
                End Using
            End Using

            'Close connection to the database
            cnnDB.Close()
        End Using

        'Create Report
        Dim rptData As New rptBoningRoomProductionSummerised
        rptData.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        ' The report reads the data set filled above, not the database.
        rptData.SetDataSource(dsData)

        'Set report data
        CType(rptData.ReportDefinition.ReportObjects("txtStartDate"), TextObject).Text = dteStart.ToString("dd/MM/yyyy")
        ' The end text shows the same day as the start, since both dates share the trigger's day.
        CType(rptData.ReportDefinition.ReportObjects("txtEndDate"), TextObject).Text = dteEnd.ToString("dd/MM/yyyy")
        CType(rptData.ReportDefinition.ReportObjects("txtLicenseCompany"), TextObject).Text = services.Config.LicensedCompany

        'Remove an existing export
        If File.Exists(strReportFileName & ".pdf") = True Then
            ' Removes a file left by an earlier run for the same day, which uses the same name.
            File.Delete(strReportFileName & ".pdf")
        End If

        'Create options
        Dim objExportOptions As CrystalDecisions.Shared.ExportOptions
        Dim objDiskFileDestinationOptions As New CrystalDecisions.Shared.DiskFileDestinationOptions
        ' objExportOptions is the report's own ExportOptions object, so the settings below
        ' configure the Export call to write a PDF to strReportFileName with .pdf appended.
        objExportOptions = rptData.ExportOptions
        With objDiskFileDestinationOptions
            .DiskFileName = strReportFileName & ".pdf"
        End With
        With objExportOptions
            .DestinationOptions = objDiskFileDestinationOptions
            .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
            .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
        End With

        'Export to disk
        rptData.Export()
        ' The report is closed and disposed once the PDF is on disk; the mail attaches the file,
        ' not the report.
        rptData.Close()
        rptData.Dispose()

        'Send Mail
        Dim mailMessage As New System.Net.Mail.MailMessage()

        'Set mail properties
        mailMessage.To.Add(services.Config.DefaulEmailProduction)
        ' Both dates are the same day, so after the site name the subject shows that date twice,
        ' joined by "to".
        mailMessage.Subject = strReportName & " " & services.Config.SiteName & " " & dteStart.ToString("dd-MM-yyyy") & " to " & dteEnd.ToString("dd-MM-yyyy")
        mailMessage.Body = strReportName & " - See Attached PDF File For Further Information"

        'Add the attachment
        mailMessage.Attachments.Add(New System.Net.Mail.Attachment(strReportFileName & ".pdf"))

        'Send the mail
        Await services.EmailService.Send(mailMessage)
        ' Disposing the message also disposes its attachment, releasing the handle on the PDF so
        ' the delete below can succeed.
        mailMessage.Dispose()

        'Delete report file
        If File.Exists(strReportFileName & ".pdf") = True Then
            ' The PDF exists only to be mailed and is removed after sending; a send that throws
            ' ends the method before this point and leaves the file on disk.
            File.Delete(strReportFileName & ".pdf")
        End If
    End Function
#End Region

End Class
