' Stand-ins for the services the PCS service hands to IScheduledTask2 plug-ins, configured from its
' settings: database, config, params, e-mail, e-mail queue, logger, reports and label printing.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net
Imports System.Net.Mail
Imports Newtonsoft.Json
Imports Valtatia.Logging

Public Class PluginServiceProvider
    Implements IPluginServiceProvider

    Private ReadOnly m_dicServices As New Dictionary(Of Type, Object)

    Public Sub New(hsSettings As HostSettings, strTaskName As String)
        m_dicServices(GetType(IPluginDatabaseService)) = New DatabaseService(hsSettings)
        m_dicServices(GetType(IPluginConfigService)) = New ConfigService(hsSettings)
        m_dicServices(GetType(IPluginParamsService)) = New ParamsService()
        m_dicServices(GetType(IPluginEmailService)) = New EmailService(hsSettings)
        m_dicServices(GetType(IPluginEmailQueueService)) = New EmailQueueService(hsSettings)
        m_dicServices(GetType(IPluginLoggerService)) = New LoggerService(strTaskName)
        m_dicServices(GetType(IPluginActiveReportsService)) = New ActiveReportsService(hsSettings)
        m_dicServices(GetType(IPluginBarTenderService)) = New BarTenderService(hsSettings)
    End Sub

    Public Function GetService(Of T)() As T Implements IPluginServiceProvider.GetService
        Return DirectCast(GetService(GetType(T)), T)
    End Function

    Public Function GetService(tService As Type) As Object
        Dim oService As Object = Nothing
        m_dicServices.TryGetValue(tService, oService)
        Return oService
    End Function
End Class

Public Class DatabaseService
    Implements IPluginDatabaseService
    Private ReadOnly m_hsSettings As HostSettings

    Public Sub New(hsSettings As HostSettings)
        m_hsSettings = hsSettings
    End Sub

    Public ReadOnly Property PcsConnectionString As String Implements IPluginDatabaseService.PcsConnectionString
        Get
            Return m_hsSettings.PcsConnectionString
        End Get
    End Property

    Public ReadOnly Property SmsConnectionString As String Implements IPluginDatabaseService.SmsConnectionString
        Get
            Return m_hsSettings.SmsConnectionString
        End Get
    End Property
End Class

''' <summary>The Config table (fldConfigKey, fldConfigValue) of the PCS and the SMS database.</summary>
Public Class ConfigService
    Implements IPluginConfigService
    Private ReadOnly m_hsSettings As HostSettings

    Public Sub New(hsSettings As HostSettings)
        m_hsSettings = hsSettings
    End Sub

    Public Property PcsConfigValue(strKey As String) As String Implements IPluginConfigService.PcsConfigValue
        Get
            Return ReadValue(m_hsSettings.PcsConnectionString, strKey)
        End Get
        Set(value As String)
            WriteValue(m_hsSettings.PcsConnectionString, strKey, value)
        End Set
    End Property

    Public Property SmsConfigValue(strKey As String) As String Implements IPluginConfigService.SmsConfigValue
        Get
            Return ReadValue(m_hsSettings.SmsConnectionString, strKey)
        End Get
        Set(value As String)
            WriteValue(m_hsSettings.SmsConnectionString, strKey, value)
        End Set
    End Property

    Private Shared Function ReadValue(strConnectionString As String, strKey As String) As String
        Using scConnection As New SqlConnection(strConnectionString), scCommand As New SqlCommand("SELECT fldConfigValue FROM Config WHERE fldConfigKey = @fldConfigKey", scConnection)
            scCommand.Parameters.AddWithValue("@fldConfigKey", strKey)
            scConnection.Open()
            Dim oValue = scCommand.ExecuteScalar()
            Return If(oValue Is Nothing OrElse oValue Is DBNull.Value, Nothing, CStr(oValue))
        End Using
    End Function

    Private Shared Sub WriteValue(strConnectionString As String, strKey As String, strValue As String)
        Using scConnection As New SqlConnection(strConnectionString), scCommand As New SqlCommand("UPDATE Config SET fldConfigValue = @fldConfigValue WHERE fldConfigKey = @fldConfigKey", scConnection)
            scCommand.Parameters.AddWithValue("@fldConfigKey", strKey)
            scCommand.Parameters.AddWithValue("@fldConfigValue", If(CObj(strValue), DBNull.Value))
            scConnection.Open()
            If scCommand.ExecuteNonQuery() = 0 Then
                scCommand.CommandText = "INSERT INTO Config (fldConfigKey, fldConfigValue) VALUES (@fldConfigKey, @fldConfigValue)"
                scCommand.ExecuteNonQuery()
            End If
        End Using
    End Sub
End Class

''' <summary>Task parameters as text: plain values, enum names, lists (comma or line separated), dictionaries
''' ("from|to" items), or JSON for anything else.</summary>
Public Class ParamsService
    Implements IPluginParamsService

    Public Function GetParam(Of T)(dicParameters As Dictionary(Of String, String), strName As String, tDefault As T) As T Implements IPluginParamsService.GetParam
        Dim strValue As String = Nothing
        If dicParameters Is Nothing OrElse Not dicParameters.TryGetValue(strName, strValue) OrElse String.IsNullOrWhiteSpace(strValue) Then Return tDefault
        Return DirectCast(ConvertValue(strValue.Trim(), GetType(T)), T)
    End Function

    Private Shared Function ConvertValue(strValue As String, tType As Type) As Object
        Dim tValue As Type = If(Nullable.GetUnderlyingType(tType), tType)
        If tValue Is GetType(String) OrElse tValue Is GetType(Object) Then Return strValue
        If tValue.IsEnum Then Return [Enum].Parse(tValue, strValue, True)
        If GetType(IConvertible).IsAssignableFrom(tValue) Then Return Convert.ChangeType(strValue, tValue, CultureInfo.InvariantCulture)
        If strValue.StartsWith("[") OrElse strValue.StartsWith("{") Then Return JsonConvert.DeserializeObject(strValue, tValue)
        Dim arrItems = strValue.Split({","c, vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim())
        Dim oResult = Activator.CreateInstance(tValue)
        If TypeOf oResult Is IDictionary Then
            For Each strItem In arrItems
                Dim arrPair = strItem.Split("|"c)
                DirectCast(oResult, IDictionary)(arrPair(0).Trim()) = arrPair(1).Trim()
            Next
        Else
            Dim tItem As Type = tValue.GetGenericArguments()(0)
            For Each strItem In arrItems
                DirectCast(oResult, IList).Add(ConvertValue(strItem, tItem))
            Next
        End If
        Return oResult
    End Function
End Class

''' <summary>Sends through System.Net.Mail to the configured SMTP server (or its pickup folder).</summary>
Public Class EmailService
    Implements IPluginEmailService
    Private ReadOnly m_hsSettings As HostSettings

    Public Sub New(hsSettings As HostSettings)
        m_hsSettings = hsSettings
    End Sub

    Public Async Function Send(mmMessage As MailMessage) As Task Implements IPluginEmailService.Send
        If mmMessage.From Is Nothing Then mmMessage.From = New MailAddress(m_hsSettings.SmtpFrom)
        Using scClient As New SmtpClient(m_hsSettings.SmtpServer, m_hsSettings.SmtpPort) With {.EnableSsl = m_hsSettings.SmtpEnableSsl}
            If Not String.IsNullOrEmpty(m_hsSettings.SmtpUser) Then scClient.Credentials = New NetworkCredential(m_hsSettings.SmtpUser, m_hsSettings.SmtpPassword)
            If m_hsSettings.SmtpPickupFolder IsNot Nothing Then
                Directory.CreateDirectory(m_hsSettings.SmtpPickupFolder)
                scClient.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                scClient.PickupDirectoryLocation = m_hsSettings.SmtpPickupFolder
            End If
            Await scClient.SendMailAsync(mmMessage)
        End Using
        Log.LogInfo("PcsServiceHost", "E-mail sent: " & mmMessage.Subject)
    End Function
End Class

''' <summary>Puts a mail in the PCS database's e-mail spool (EmailQueue, EmailQueueAttachment), which the
''' "Process E-Mail Queue" task sends.</summary>
Public Class EmailQueueService
    Implements IPluginEmailQueueService
    Private ReadOnly m_hsSettings As HostSettings

    Public Sub New(hsSettings As HostSettings)
        m_hsSettings = hsSettings
    End Sub

    Public Sub Send(mmMessage As MailMessage) Implements IPluginEmailQueueService.Send
        Using scConnection As New SqlConnection(m_hsSettings.PcsConnectionString)
            scConnection.Open()
            Dim scCommand As New SqlCommand("INSERT INTO EmailQueue (EmailQueueFrom, EmailQueueTo, EmailQueueSubject, EmailQueueBody, EmailQueueSendTries) VALUES (@From, @To, @Subject, @Body, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", scConnection)
            scCommand.Parameters.AddWithValue("@From", If(mmMessage.From, New MailAddress(m_hsSettings.SmtpFrom)).ToString())
            scCommand.Parameters.AddWithValue("@To", String.Join(";", mmMessage.To.Select(Function(a) a.Address)))
            scCommand.Parameters.AddWithValue("@Subject", If(mmMessage.Subject, ""))
            scCommand.Parameters.AddWithValue("@Body", If(mmMessage.Body, ""))
            Dim intID As Integer = CInt(scCommand.ExecuteScalar())
            For Each aAttachment In mmMessage.Attachments
                Dim msContent As New MemoryStream()
                aAttachment.ContentStream.CopyTo(msContent)
                scCommand = New SqlCommand("INSERT INTO EmailQueueAttachment (EmailQueueID, EmailQueueAttachmentFileName, EmailQueueAttachmentMimeType, EmailQueueAttachmentContentID, EmailQueueAttachmentContent) VALUES (@ID, @FileName, @MimeType, @ContentID, @Content)", scConnection)
                scCommand.Parameters.AddWithValue("@ID", intID)
                scCommand.Parameters.AddWithValue("@FileName", If(aAttachment.Name, ""))
                scCommand.Parameters.AddWithValue("@MimeType", aAttachment.ContentType.MediaType)
                scCommand.Parameters.AddWithValue("@ContentID", If(CObj(aAttachment.ContentId), DBNull.Value))
                scCommand.Parameters.AddWithValue("@Content", msContent.ToArray())
                scCommand.ExecuteNonQuery()
            Next
        End Using
    End Sub
End Class

Public Class LoggerService
    Implements IPluginLoggerService
    Private ReadOnly m_strTag As String

    Public Sub New(strTag As String)
        m_strTag = strTag
    End Sub

    Public Sub LogDebug(strMessage As String, Optional exException As Exception = Nothing) Implements IPluginLoggerService.LogDebug
        Log.LogDebug(m_strTag, strMessage, exException)
    End Sub

    Public Sub LogInfo(strMessage As String, Optional exException As Exception = Nothing) Implements IPluginLoggerService.LogInfo
        Log.LogInfo(m_strTag, strMessage, exException)
    End Sub

    Public Sub LogWarning(strMessage As String, Optional exException As Exception = Nothing) Implements IPluginLoggerService.LogWarning
        Log.LogWarning(m_strTag, strMessage, exException)
    End Sub

    Public Sub LogError(strMessage As String, Optional exException As Exception = Nothing) Implements IPluginLoggerService.LogError
        Log.LogError(m_strTag, strMessage, exException)
    End Sub
End Class

''' <summary>The report renderer is not rebuilt: this writes the report's data to the report folder and
''' returns a one-page PDF listing it.</summary>
Public Class ActiveReportsService
    Implements IPluginActiveReportsService
    Private ReadOnly m_hsSettings As HostSettings

    Public Sub New(hsSettings As HostSettings)
        m_hsSettings = hsSettings
    End Sub

    ''' <summary>
    ''' The report definition is never read here, so no layout is rendered; the PDF shows only the
    ''' parameter lines and the data lines, and TextPdf keeps just the first 60 of them on its
    ''' single page.
    ''' </summary>
    Public Function ExecuteSectionReportPdf(strReportDefinition As String, oDataSource As Object, dicParameters As Dictionary(Of String, Object)) As Byte() Implements IPluginActiveReportsService.ExecuteSectionReportPdf
        Dim lstLines As New List(Of String)
        If dicParameters IsNot Nothing Then lstLines.AddRange(dicParameters.Select(Function(kv) kv.Key & " = " & Convert.ToString(kv.Value)))
        If TypeOf oDataSource Is DataTable Then
            Dim dtData = DirectCast(oDataSource, DataTable)
            lstLines.Add(String.Join(vbTab, dtData.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            lstLines.AddRange(dtData.Rows.Cast(Of DataRow).Select(Function(r) String.Join(vbTab, r.ItemArray)))
        ElseIf TypeOf oDataSource Is IEnumerable Then
            lstLines.AddRange(DirectCast(oDataSource, IEnumerable).Cast(Of Object).Select(Function(o) JsonConvert.SerializeObject(o)))
        End If
        Directory.CreateDirectory(m_hsSettings.ReportFolder)
        File.WriteAllLines(Path.Combine(m_hsSettings.ReportFolder, Date.Now.ToString("yyyyMMdd-HHmmssfff") & ".txt"), lstLines)
        Return TextPdf(lstLines)
    End Function

    Private Shared Function TextPdf(lstLines As List(Of String)) As Byte()
        Dim strText = String.Join(" ", lstLines.Take(60).Select(Function(l) "(" & l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbTab, "  ") & ") Tj T*"))
        Dim strStream = "BT /F1 8 Tf 10 TL 30 810 Td " & strText & " ET"
        Dim arrObjects = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 5 0 R >> >> /Contents 4 0 R >>",
            "<< /Length " & strStream.Length & " >>" & vbLf & "stream" & vbLf & strStream & vbLf & "endstream",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        Dim sbPdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim lstOffsets As New List(Of Integer)
        For i = 0 To arrObjects.Length - 1
            lstOffsets.Add(sbPdf.Length)
            sbPdf.Append(i + 1 & " 0 obj" & vbLf & arrObjects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim intXref = sbPdf.Length
        sbPdf.Append("xref" & vbLf & "0 6" & vbLf & "0000000000 65535 f " & vbLf)
        lstOffsets.ForEach(Sub(o) sbPdf.Append(o.ToString("0000000000") & " 00000 n " & vbLf))
        sbPdf.Append("trailer << /Size 6 /Root 1 0 R >>" & vbLf & "startxref" & vbLf & intXref & vbLf & "%%EOF")
        Return Text.Encoding.GetEncoding(28591).GetBytes(sbPdf.ToString())
    End Function
End Class

''' <summary>The label printer is a device: this writes each print request to the label folder.</summary>
Public Class BarTenderService
    Implements IPluginBarTenderService
    Private ReadOnly m_hsSettings As HostSettings

    Public Sub New(hsSettings As HostSettings)
        m_hsSettings = hsSettings
    End Sub

    ''' <summary>
    ''' No label reaches a printer: one text file is written per call whatever intCopies is, and the
    ''' count only appears inside that file and the log line.
    ''' </summary>
    Public Sub PrintWithParam(strLabelName As String, intCopies As Integer, strParamName As String, strParamValue As String) Implements IPluginBarTenderService.PrintWithParam
        Directory.CreateDirectory(m_hsSettings.LabelFolder)
        File.WriteAllText(Path.Combine(m_hsSettings.LabelFolder, Date.Now.ToString("yyyyMMdd-HHmmssfff") & ".txt"),
                          String.Format("Label={0}{4}Copies={1}{4}{2}={3}{4}", strLabelName, intCopies, strParamName, strParamValue, vbCrLf))
        Log.LogInfo("PcsServiceHost", String.Format("Label ""{0}"" x{1} written to {2}", strLabelName, intCopies, m_hsSettings.LabelFolder))
    End Sub
End Class
