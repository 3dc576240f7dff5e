' Emails a PDF report of the kill buffer and then clears it. RunTaskAsync reads every KnockingBox
' row into a KnockingBoxDataSet and binds it to the rptKillBuffer report. It exports a PDF to a
' fixed folder, mails it to the configured kill buffer address, then deletes the file and the
' reported rows. Each step waits for the one before it, so the rows are deleted only after the
' send has been awaited.
Imports PlantControlSystem.Service.DataContracts
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net.Mail

<ScheduledTask2Attribute("Clear Kill Buffer")> _
Public Class ClearKillBuffer
    Implements IScheduledTask2

    Public Async Function RunTaskAsync(ByVal dTriggerTimestamp As Date, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        Dim psServices = New PluginServices(pspServiceProvider)

        'Create directory if not exists
        If Not System.IO.Directory.Exists("C:/Plant Control System Reports") Then
            System.IO.Directory.CreateDirectory("C:/Plant Control System Reports")
        End If

        Dim strReportTitle = "Plant Control System Kill Buffer Report"
        ' Gives C:/Plant Control System Reports/Plant Control System Kill Buffer Report; ".pdf" is
        ' appended wherever the path is used, so every run writes to the same file.
        Dim strReportFileName = IO.Path.Combine("C:/Plant Control System Reports", strReportTitle)
        Dim dsReportData = New KnockingBoxDataSet
        ' The connection is closed before the report is built, so the report works only from the
        ' rows already in the in-memory dataset.
        Using sqlConn = New SqlClient.SqlConnection(psServices.DatabaseService.PcsConnectionString)
            sqlConn.Open()
            ' Sorting by fldKnockingBoxID gives the report its rows in buffer order.
            Dim strSql = "SELECT [fldKnockingBoxID], [fldKnockingBoxRFID], [fldKnockingBoxSex], [fldKnockingBoxDentition], [fldKnockingBoxEarTag], [fldKnockingBoxNotes], [fldKnockingBoxProcessed] FROM [KnockingBox] ORDER BY [fldKnockingBoxID]"
            Using sqlCmd = New SqlClient.SqlCommand(strSql, sqlConn)
                Using sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                    sqlDA.Fill(dsReportData)
                End Using
            End Using
            sqlConn.Close()
        End Using

        'Initialise report document and load report provided
        Dim rdReportDocument As New rptKillBuffer
        rdReportDocument.SetDataSource(dsReportData)

        'Set print setup properties
        rdReportDocument.PrintOptions.PaperOrientation = PaperOrientation.Portrait

        'Set reports license company
        Dim txtLicenseCompany As TextObject = rdReportDocument.ReportDefinition.ReportObjects("txtLicenseCompany")
        ' The report layout must contain a text object named txtLicenseCompany for this lookup to
        ' find it.
        txtLicenseCompany.Text = psServices.Config.LicensedCompany

        'Make sure file doesnt exist
        If File.Exists(strReportFileName + ".pdf") Then
            ' Removing any file left by an earlier run means the export always writes a fresh file
            ' at the fixed path.
            File.Delete(strReportFileName + ".pdf")
        End If

        Dim dfdFileDestination As New DiskFileDestinationOptions
        With rdReportDocument.ExportOptions
            dfdFileDestination.DiskFileName = strReportFileName + ".pdf"
            .DestinationOptions = dfdFileDestination
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = ExportFormatType.PortableDocFormat
        End With
        rdReportDocument.Export()
        rdReportDocument.Close()
        rdReportDocument.Dispose()

        'Send Email
        Dim mmMailMessage = New MailMessage()
        mmMailMessage.To.Add(psServices.Config.DefaulEmailKillBuffer)
        mmMailMessage.Subject = strReportTitle
        mmMailMessage.Body = strReportTitle + " - See Attached PDF File For Further Information"
        ' The attachment reads the PDF from disk, so the file must stay in place until the send
        ' has completed.
        mmMailMessage.Attachments.Add(New Attachment(strReportFileName + ".pdf"))
        Await psServices.EmailService.Send(mmMailMessage)
        ' Disposing the message releases the attachment's file stream, which must happen before
        ' the PDF can be deleted below.
        mmMailMessage.Dispose()

        'Remove pdf file once email sent
        If File.Exists(strReportFileName + ".pdf") Then
            File.Delete(strReportFileName + ".pdf")
        End If

        ' Runs only after the email send has completed, so a failed export or send leaves the
        ' buffer intact. It removes only the rows that the report read, so any added since stay.
        Database.ExecuteNonQueryPCS(psServices, "DELETE [KNOCKINGBOX] WHERE [fldKnockingBoxID] <= @MaxID", Database.Param("@MaxID", SqlDbType.BigInt, dsReportData.Tables(0).Compute("MAX(fldKnockingBoxID)", "")))

    End Function
End Class
