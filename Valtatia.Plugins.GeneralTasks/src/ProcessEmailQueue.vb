' Sends the mails queued in the PCS database and writes each outcome back to its queue row.
' RunTaskAsync reads MaxTries and opens one connection. It then loads the pending mails and each
' mail's attachments, and hands both to TrySend, which builds a MailMessage for the plugin e-mail
' service. A send that throws raises the try count and stores the error, a send that succeeds
' stamps the UTC sent time, and the row is saved either way.
Imports System.Data.SqlClient
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2("Process E-Mail Queue", "Reads any e-mails in the PCS database's e-mail spool and sends them out using the e-mail settings from PCS.", False)> _
<ScheduledTask2Param("Task Parameters", "MaxTries", GetType(Integer), False, "How many times a mail is tried before it is left unsent. Defaults to 3.")> _
Public Class ProcessEmailQueue
    Implements IScheduledTask2

#Region "Private Functions"
    '''<summary>
    ''' Loads an integer parameter from the scheduler
    '''</summary>
    Private Function LoadParamInt(dicParams As Dictionary(Of String, String), strParam As String, intDefault As Integer) As Integer
        Dim intValue As Integer

        ' Falls back to the default when the key is missing, the value is empty or it does not
        ' parse as an integer. For example, "abc" gives 3 for MaxTries, while "0" is kept as 0.
        If dicParams.ContainsKey(strParam) AndAlso Not String.IsNullOrEmpty(dicParams(strParam)) AndAlso Integer.TryParse(dicParams(strParam), intValue) Then
            Return intValue
        Else
            Return intDefault
        End If
    End Function
#End Region

#Region "PCS Schedule Tasks"
    '''<summary>
    ''' Should process the e-mail queue
    '''</summary>
    Public Async Function RunTaskAsync(ByVal dTriggerTimestamp As Date, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As System.Threading.Tasks.Task Implements PlantControlSystem.Service.DataContracts.IScheduledTask2.RunTaskAsync
        'Load services
        Dim services As New PluginServices(pspServiceProvider)

        'Load parameters
        Dim intMaxTries As Integer
        intMaxTries = LoadParamInt(dicParameters, "MaxTries", 3)

        'Open connection to database
        Using cnnDB As New SqlConnection(services.DatabaseService.PcsConnectionString)
            Await cnnDB.OpenAsync()

            'Get the pending e-mails
            Dim lstPending As List(Of DbPcsEmailQueue) = Await DbPcsEmailQueue.LoadAllPendingAsync(intMaxTries, cnnDB, Nothing)

            ' Mails are handled one at a time, so a failed send does not stop the later ones;
            ' attachment loading sits outside the Try, so an error there ends the whole run.
            For Each eqMail As DbPcsEmailQueue In lstPending
                'Load attachments
                Dim lstAttachments As List(Of DbPcsEmailQueueAttachment) = Await DbPcsEmailQueueAttachment.LoadByEmailQueueIDAsync(eqMail.EmailQueueID, cnnDB, Nothing)

                'Try to send the mail
                Try
                    Await TrySend(services.EmailService, eqMail, lstAttachments)

                    'Set date sent
                    eqMail.EmailQueueSentUtc = Date.UtcNow
                Catch ex As Exception
                    ' Any exception from building or sending counts as one failed try and leaves
                    ' the sent time unset; the row is still saved below.
                    eqMail.EmailQueueSendTries += 1
                    eqMail.EmailQueueError = ex.Message
                End Try

                'Update the mail
                eqMail.Save(cnnDB, Nothing)
            Next

            'Finished
            cnnDB.Close()
        End Using

    End Function

    '''<summary>
    ''' Tries to send the mail
    '''</summary>
    Private Async Function TrySend(esService As IPluginEmailService, eqEmail As DbPcsEmailQueue, lstAttachments As List(Of DbPcsEmailQueueAttachment)) As Task
        'Create the mail
        Dim mailMessage As New System.Net.Mail.MailMessage()

        'Set the fields
        mailMessage.From = New System.Net.Mail.MailAddress(eqEmail.EmailQueueFrom)
        ' Both commas and semicolons separate recipients; a trailing separator leaves an empty
        ' entry, which MailAddress rejects, so the whole mail counts as a failed try.
        Dim vTo() As String = eqEmail.EmailQueueTo.Split(New Char() {","c, ";"c})
        For Each strTo As String In vTo
            mailMessage.To.Add(New System.Net.Mail.MailAddress(strTo))
        Next
        mailMessage.Subject = eqEmail.EmailQueueSubject
        mailMessage.Body = eqEmail.EmailQueueBody
        mailMessage.BodyEncoding = System.Text.Encoding.UTF8
        mailMessage.IsBodyHtml = True

        'Add attachments
        Dim attAttachment As System.Net.Mail.Attachment
        ' Each attachment's stored bytes are wrapped in a memory stream and typed by its stored
        ' MIME type.
        For Each eqAttachment As DbPcsEmailQueueAttachment In lstAttachments
            'Create new attachment
            attAttachment = New System.Net.Mail.Attachment(New System.IO.MemoryStream(eqAttachment.EmailQueueAttachmentContent), New System.Net.Mime.ContentType(eqAttachment.EmailQueueAttachmentMimeType))

            'Set up as inline?
            If Not String.IsNullOrEmpty(eqAttachment.EmailQueueAttachmentContentID) Then
                ' A content ID marks the attachment as inline so the HTML body can reference it by
                ' that ID; only non-inline attachments get a file name.
                attAttachment.ContentId = eqAttachment.EmailQueueAttachmentContentID
                attAttachment.ContentDisposition.Inline = True
                attAttachment.ContentDisposition.DispositionType = "inline"
            Else
                attAttachment.Name = eqAttachment.EmailQueueAttachmentFileName
                attAttachment.ContentDisposition.Inline = False
                attAttachment.ContentDisposition.DispositionType = "attachment"
            End If

            'Add to the message
            mailMessage.Attachments.Add(attAttachment)
        Next

        'Send to mail service
        Await esService.Send(mailMessage)
    End Function
#End Region

End Class
