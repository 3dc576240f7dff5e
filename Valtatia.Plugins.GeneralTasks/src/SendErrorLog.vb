Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging

''' <summary>
''' This task mails the error log that sits beside the plug-in assembly, then deletes it. When
''' ErrorLogSending is off, the log is deleted without being mailed. If Send throws, the delete
''' is skipped and the file stays for the next run.
''' </summary>
<ScheduledTask2("Send Error Log", Nothing, False)> _
Public Class SendErrorLog
    Implements IScheduledTask2

#Region "PCS Schedule Tasks"
    '''<summary>
    ''' Should send the error log
    '''</summary>
    Public Async Function RunTaskAsync(ByVal dTriggerTimestamp As Date, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As System.Threading.Tasks.Task Implements PlantControlSystem.Service.DataContracts.IScheduledTask2.RunTaskAsync
        'Load services
        Dim services As New PluginServices(pspServiceProvider)

        'Determine where the error log would be if exists
        Dim strErrorLogPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "PlantControlSystemServiceErrorLog.txt")

        'Does it exist
        If IO.File.Exists(strErrorLogPath) Then
            'Yes, so log and send
            Log.LogInfo("Sending error log: " & strErrorLogPath)

            'Is sending enabled?
            If services.Config.ErrorLogSending Then
                'Create the mail
                Dim mailMessage As New System.Net.Mail.MailMessage()

                'Set the mail fields
                mailMessage.To.Add(services.Config.SMTPEmailTo)
                ' The recipient and subject come only from config, so every error-log mail has
                ' the same subject.
                mailMessage.Subject = services.Config.SMTPEmailSubject
                mailMessage.Body = "Plant Control System Service Error Log Notification - See attached text file for further information"

                'Add the attachment
                mailMessage.Attachments.Add(New System.Net.Mail.Attachment(strErrorLogPath))

                'Send the mail
                Await services.EmailService.Send(mailMessage)
                mailMessage.Dispose()

                'Delete the error log
                IO.File.Delete(strErrorLogPath)
            Else
                'Delete the error log
                IO.File.Delete(strErrorLogPath)
            End If
        Else
            'No error log, so log so
            Log.LogInfo("No error log to send")
        End If
    End Function
#End Region

End Class
