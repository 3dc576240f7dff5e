' Runs a PCS report on a schedule and e-mails its raw data to a list of recipients as an Excel
' attachment. RunTaskAsync takes its services from the plugin provider and has TaskData read and
' check the task parameters, so a missing required parameter stops the run before any report is
' loaded. It then evaluates each ParamXXX formula with an EquationEvaluator whose functions
' EquationFunctions registers, and stores each result on the ReportRunner. The report's DataTable
' is turned into Excel bytes, attached to a MailMessage and handed to the e-mail service.
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Threading.Tasks
Imports Valtatia.FormulaEval
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2Attribute("E-mail scheduled PCS Excel", "Runs reports defined in PCS Manager and e-mails the the raw report data set as an Excel file to a list of recipients." & vbCrLf & vbCrLf & "Report Parameters:" & vbCrLf & "  ParamXXX - Set parameter ""XXX"" in the report to the given formula.", True)> _
<ScheduledTask2ParamAttribute("Task Parameters", "Category", GetType(System.String), True, "The category of the report to generate.")> _
<ScheduledTask2ParamAttribute("Task Parameters", "Report", GetType(System.String), True, "The name of the report to generate.")> _
<ScheduledTask2ParamAttribute("Task Parameters", "SendTo", GetType(System.String), True, "Semi-colon separated list of recipients to send the resulting report to.")> _
<ScheduledTask2ParamAttribute("Task Parameters", "MailSubject", GetType(System.String), True, "Subject line for the e-mail.")> _
<ScheduledTask2ParamAttribute("Task Parameters", "SkipEmptyReport", GetType(System.Boolean), False, "Skip sending the report if the report returns no data. Defaults to False.")> _
Partial Public Class EmailReportAsExcel
    Implements IScheduledTask2

#Region " Global Statements "

    ''' <summary>
    ''' Set at the start of each RunTaskAsync call and used for progress logging through the rest of
    ''' that run.
    ''' </summary>
    Private m_plsLogger As IPluginLoggerService

#End Region

#Region " Interface Implementations "

    ''' <summary>
    ''' Read-only snapshot of the task parameters; the private constructor means instances come only
    ''' from LoadAsync, which applies the required and default rules.
    ''' </summary>
    Private Class TaskData
        Private _Category As String
        Public ReadOnly Property Category() As String
            Get
                Return _Category
            End Get
        End Property
        Private _Report As String
        Public ReadOnly Property Report() As String
            Get
                Return _Report
            End Get
        End Property
        Private _SendTo As String
        Public ReadOnly Property SendTo() As String
            Get
                Return _SendTo
            End Get
        End Property
        Private _MailSubject As String
        Public ReadOnly Property MailSubject() As String
            Get
                Return _MailSubject
            End Get
        End Property
        Private _SkipEmptyReport As Boolean
        Public ReadOnly Property SkipEmptyReport() As Boolean
            Get
                Return _SkipEmptyReport
            End Get
        End Property
        ''' <summary>
        ''' Report parameter formulas keyed by report parameter name, with the Param prefix already
        ''' removed.
        ''' </summary>
        Private _ReportParams As New Dictionary(Of String, String)()
        Public ReadOnly Property ReportParams() As Dictionary(Of String, String)
            Get
                Return _ReportParams
            End Get
        End Property
        Private Sub New(ByVal strCategory As String, ByVal strReport As String, ByVal strSendTo As String, ByVal strMailSubject As String, _
                        ByVal blnSkipEmptyReport As Boolean, ByVal dicReportParams As Dictionary(Of String, String))
            _Category = strCategory
            _Report = strReport
            _SendTo = strSendTo
            _MailSubject = strMailSubject
            _SkipEmptyReport = blnSkipEmptyReport
            _ReportParams = dicReportParams
        End Sub
        ''' <summary>
        ''' Category, Report, SendTo and MailSubject are required, so a missing one throws
        ''' ApplicationException here; SkipEmptyReport defaults to False, but a present,
        ''' unrecognised value still throws.
        ''' </summary>
        Public Shared Function LoadAsync(ByVal dicParameters As Dictionary(Of String, String)) As TaskData
            Dim dicReportParams As New Dictionary(Of String, String)()
            Dim strCategory As String = GetParamString(dicParameters, "Category")
            Dim strReport As String = GetParamString(dicParameters, "Report")
            Dim strSendTo As String = GetParamString(dicParameters, "SendTo")
            Dim strMailSubject As String = GetParamString(dicParameters, "MailSubject")
            Dim blnSkipEmptyReport As Boolean = GetParamBool(dicParameters, "SkipEmptyReport", False)

            For Each param As KeyValuePair(Of String, String) In dicParameters
                ' The prefix match ignores case, and the first five characters are dropped to get
                ' the report parameter name, e.g. ParamStartDate gives StartDate. Keys that differ
                ' only in the prefix's case map to the same name, and whichever is enumerated
                ' later wins.
                If param.Key.StartsWith("PARAM", True, CultureInfo.InvariantCulture) Then
                    dicReportParams(param.Key.Substring(5)) = param.Value
                End If
            Next param

            Return New TaskData(strCategory, strReport, strSendTo, strMailSubject, blnSkipEmptyReport, dicReportParams)
        End Function
    End Class
    Public Async Function RunTaskAsync(ByVal dTriggerTimestamp As DateTime, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        m_plsLogger = pspServiceProvider.GetService(Of IPluginLoggerService)()
        Dim pdsPcsDb As IPluginDatabaseService = pspServiceProvider.GetService(Of IPluginDatabaseService)()
        Dim pesEmailer As IPluginEmailService = pspServiceProvider.GetService(Of IPluginEmailService)()
        Dim rpsActiveReports As IPluginActiveReportsService = pspServiceProvider.GetService(Of IPluginActiveReportsService)()

        ' Load constants.
        Dim tdTaskData As TaskData = TaskData.LoadAsync(dicParameters)

        ' Load the report.
        m_plsLogger.LogInfo(String.Format("Running report ""{0} - {1}"" for Excel emailing...", tdTaskData.Category, tdTaskData.Report))
        Dim eeEval As New EquationEvaluator()
        ' Constructing this registers the formula functions on eeEval and is its only use here;
        ' NOW returns dTriggerTimestamp, so date formulas work relative to the trigger time rather
        ' than the clock when the task actually runs.
        Dim funcContext As New EquationFunctions(eeEval, dTriggerTimestamp)
        Dim repDefinition As ReportRunner = ReportRunner.LoadByReportName(tdTaskData.Category, tdTaskData.Report, pdsPcsDb.PcsConnectionString, pdsPcsDb.SmsConnectionString, rpsActiveReports)
        ' Every formula is evaluated with the same evaluator, and the result is assigned to the
        ' report parameter of the same name before LoadData runs.
        For Each param As KeyValuePair(Of String, String) In tdTaskData.ReportParams
            eeEval.Formula = param.Value
            repDefinition(param.Key) = eeEval.Evaluate()
        Next param

        ' Evaluate the report.
        m_plsLogger.LogDebug("Loading report data...")
        Dim abytExcelData As Byte()
        ' Using disposes the table once the Excel bytes exist; the early Return for an empty
        ' report disposes it too and sends nothing.
        Using tblReportData As DataTable = repDefinition.LoadData()
            ' Cancel the report if there is no data.
            If (tdTaskData.SkipEmptyReport AndAlso tblReportData.Rows.Count = 0) Then Return

            ' Export the report to Excel.
            m_plsLogger.LogDebug("Exporting to Excel...")

            tblReportData.TableName = "Report Data"

            abytExcelData = ExportToExcel(tblReportData)
        End Using
        ' A Nothing result from the export ends the run without sending any mail.
        If (abytExcelData Is Nothing) Then
            Return
        End If

        ' Build email.
        m_plsLogger.LogDebug("Emailing report...")

        ' Build email.
        Using msgMessage As New MailMessage()
            ' MailAddressCollection.Add takes a comma-separated list, so the semicolon-separated
            ' SendTo is converted first; a malformed address makes Add throw before anything is
            ' sent.
            msgMessage.To.Add(tdTaskData.SendTo.Replace(";", ","))
            ' If() uses the fallback subject only when the MailSubject value is Nothing, since
            ' GetParamString already requires the key to be present.
            msgMessage.Subject = If(tdTaskData.MailSubject, ("PCS Automated report: " & tdTaskData.Report))
            msgMessage.Body = "Please find attached automated report """ & tdTaskData.Report & """ generated from PCS"
            msgMessage.IsBodyHtml = False
            ' Disposing the message at End Using also disposes the attachment and its
            ' MemoryStream, which is why the Await of Send sits inside the Using.
            msgMessage.Attachments.Add(New Attachment(New MemoryStream(abytExcelData), tdTaskData.Report & ".xlsx", "application/vnd.ms-excel"))

            ' Send e-mail
            Await pesEmailer.Send(msgMessage)
        End Using
    End Function

#End Region


End Class
