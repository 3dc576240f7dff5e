' Builds a product-level Excel report on a schedule, can save a copy to the personal documents
' folder, and emails it as an attachment. The attributes declare the task and its parameters to
' the scheduler. At run time the raw parameter dictionary is read into TaskParams, the storage
' locations are split into a list, and clsPCSGeneralTasks produces the workbook bytes. The same
' bytes and the same timestamped name are used for the saved file and the attachment. A failed
' file save is logged and the email is still sent; any other failure is logged and ends the run.
Imports System.IO
Imports System.Net.Mail
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging

Namespace PlantControlSystem

<ScheduledTask2("PCS Product Level Report", Nothing, False)>
<ScheduledTask2Param("Task Parameters", "ReportFileName", GetType(String), True, "The name of the report file. i.e. Fresh Report")>
<ScheduledTask2Param("Task Parameters", "ExportToMyDocument", GetType(Boolean), True, "Whether to export the report to the My Documents folder. Default value is 'True'.")>
<ScheduledTask2Param("Task Parameters", "IncludeDateColumns", GetType(Boolean), True, "Default value is 'True' which includes Date Columns")>
<ScheduledTask2Param("Task Parameters", "StorageLocations", GetType(String), True, "A comma-separated list of PLU codes to include in the report. Default value is empty to include all locations." & vbCrLf & "i.e. Beef Chiller, Pork chiller, Chiller")>
<ScheduledTask2Param("Task Parameters", "SQLExtraFilter", GetType(String), False, "An optional. Add extra filter script here." & vbCrLf & "i.e. ProductCategory.fldProductCategoryGroup = 1 for Greenvale Brand OR PalletLocation.fldPalletLocationDescription NOT IN ('Chiller', 'Beef Chiller') to exclude Chiller locations")>
<ScheduledTask2Param("Task Parameters", "MailSubject", GetType(String), True, "The subject of the email to be sent. Default value is 'Daily Product Level Report - Fresh'")>
<ScheduledTask2Param("Task Parameters", "MailSendTo", GetType(String), True, "A comma-separated list of email addresses to send the report to.")>
Public Class clsPCSProductLevelReportTask
    Implements IScheduledTask2

    ''' <summary>
    ''' Typed view of the parameter dictionary. Keys match case-insensitively and unknown keys are
    ''' ignored, so a missing key keeps the default shown on its property.
    ''' </summary>
    Private Class TaskParams
        Public Property ReportFileName As String = ""
        Public Property ExportToMyDocument As Boolean = True
        Public Property IncludeDateColumns As Boolean = True
        Public Property StorageLocations As String = ""
        Public Property SQLExtraFilter As String = ""
        Public Property MailSubject As String = ""
        Public Property MailSendTo As String = ""

        Public Sub New(ByVal dicParameters As Dictionary(Of String, String))
            For Each itm In dicParameters
                If itm.Key.Equals("IncludeDateColumns", StringComparison.OrdinalIgnoreCase) Then
                    ' True is passed as the fallback for ParseBoolean, matching the property
                    ' default.
                    IncludeDateColumns = clsGeneralMethods.ParseBoolean(itm.Value, True)
                ElseIf itm.Key.Equals("StorageLocations", StringComparison.OrdinalIgnoreCase) Then
                    StorageLocations = itm.Value
                ElseIf itm.Key.Equals("MailSubject", StringComparison.OrdinalIgnoreCase) Then
                    MailSubject = itm.Value
                ElseIf itm.Key.Equals("MailSendTo", StringComparison.OrdinalIgnoreCase) Then
                    MailSendTo = itm.Value
                ElseIf itm.Key.Equals("SQLExtraFilter", StringComparison.OrdinalIgnoreCase) Then
                    SQLExtraFilter = itm.Value
                ElseIf itm.Key.Equals("ReportFileName", StringComparison.OrdinalIgnoreCase) Then
                    ReportFileName = itm.Value
                ElseIf itm.Key.Equals("ExportToMyDocument", StringComparison.OrdinalIgnoreCase) Then
                    ExportToMyDocument = clsGeneralMethods.ParseBoolean(itm.Value, True)
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The trigger timestamp is not used; the file name takes the current local time instead.
    ''' Exceptions are caught and logged, never rethrown to the scheduler.
    ''' </summary>
    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        Log.LogDebug("clsPCSProductLevelReportTask - RunTask")
        Dim pcsSvc As IPluginDatabaseService = pspServiceProvider.GetService(Of IPluginDatabaseService)()
        Dim emailSvc As IPluginEmailService = pspServiceProvider.GetService(Of IPluginEmailService)()
        Dim taskParams As New TaskParams(dicParameters)

        Try
            ' Gets the whole raw dictionary as well as the two connection strings.
            Dim genTasks As New clsPCSGeneralTasks(pcsSvc.PcsConnectionString, pcsSvc.SmsConnectionString, dicParameters)
            Dim stLoc As List(Of String) = Nothing
            If Not String.IsNullOrEmpty(taskParams.StorageLocations) Then
                ' Entries are trimmed and blanks dropped, so " Beef Chiller, ,Chiller" gives
                ' ["Beef Chiller", "Chiller"]. If the parameter is empty, stLoc stays Nothing.
                stLoc = taskParams.StorageLocations.Split(","c).Select(Function(x) x.Trim).Where(Function(x) x.Length > 0).ToList()
            End If

            Log.LogDebug("Localtions " & taskParams.StorageLocations)
            Dim excelBytes() As Byte = genTasks.GenerateProductLevelReportExcel(taskParams.IncludeDateColumns, taskParams.SQLExtraFilter, stLoc)
            ' A Nothing result means neither a file nor an email is produced.
            If excelBytes IsNot Nothing Then
                Dim fileName As String = taskParams.ReportFileName
                fileName = If(String.IsNullOrEmpty(fileName), "Fresh", fileName)
                Dim ts As String = "_"
                ' Gives names like "Fresh_yyyyMMdd_HHmmss.xlsx", built from the run's local time
                ' to 24-hour seconds. Runs within the same second get the same name.
                Dim fileName2 As String = fileName & ts & Now.ToString("yyyyMMdd_HHmmss") & ".xlsx"
                'Save to File
                Dim filePath As String = ""
                ' The save has its own handler so a write failure cannot block the email. The log
                ' shows an empty path if the failure happens before filePath is assigned.
                Try
                    If taskParams.ExportToMyDocument Then
                        filePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), fileName2)
                        File.WriteAllBytes(filePath, excelBytes)
                    End If
                Catch ex As Exception
                    Log.LogError("Error saving report to file: " & filePath & vbCrLf & ex.ToString())
                End Try
                'Send Mail
                Dim msg As New MailMessage
                ' MailAddressCollection.Add accepts a comma-separated address list. An empty or
                ' malformed value throws, and the outer handler logs it, so nothing is sent.
                msg.To.Add(taskParams.MailSendTo)
                msg.Subject = If(String.IsNullOrEmpty(taskParams.MailSubject), "PCS Product Level Report", taskParams.MailSubject)
                msg.Body = "Please find attached automated report """ & fileName2 & """ generated from PCS Service"
                msg.IsBodyHtml = False
                ' Wraps the same byte array in a new stream, so the attachment matches the saved
                ' file exactly.
                msg.Attachments.Add(New Attachment(New MemoryStream(excelBytes), fileName2, "application/vnd.ms-excel"))
                Await emailSvc.Send(msg)
            End If
        Catch ex As Exception
            ' Only the message is logged here, without the stack trace that the file-save handler
            ' records.
            Log.LogError("clsPCSProductLevelReportTask Error: " & ex.Message)
        End Try

        Log.LogDebug("clsPCSProductLevelReportTask - EndTask")
    End Function


End Class

End Namespace
