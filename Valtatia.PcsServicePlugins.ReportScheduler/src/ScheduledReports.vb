Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.Net.Mail
Imports Valtatia.FormulaEval
Imports PlantControlSystem.Service.DataContracts

''' <summary>
''' Only the fixed parameters are declared here. The ParamXXX entries are described only in the
''' description text, and TaskParams collects them by their "Param" prefix.
''' </summary>
<ScheduledTask2Attribute(
    "E-mail scheduled PCS reports",
    "Runs reports defined in PCS Manager and e-mails the results to a list of recipients." & vbCrLf & vbCrLf &
    "Report Parameters:" & vbCrLf &
    "  ParamXXX - Set parameter ""XXX"" in the report to the given formula.",
    True)>
<ScheduledTask2Param("Task Parameters", "Category", GetType(String), True,
    "The category of the report to generate.")>
<ScheduledTask2Param("Task Parameters", "Report", GetType(String), True,
    "The name of the report to generate.")>
<ScheduledTask2Param("Task Parameters", "SendTo", GetType(String), True,
    "Semi-colon separated list of recipients to send the resulting report to.")>
<ScheduledTask2Param("Task Parameters", "MailSubject", GetType(String), True,
    "Subject line for the e-mail.")>
<ScheduledTask2Param("Task Parameters", "SkipEmptyReport", GetType(Boolean), False,
        "Skip sending the report if the report returns no data.")>
Public Class ScheduledReports
    Implements IScheduledTask2

#Region "Task Parameters Class"

    ''' <summary>
    ''' Parses the raw task parameters. Keys are matched case-insensitively and unrecognised keys
    ''' are ignored. If two keys differ only in case, the one enumerated last wins.
    ''' </summary>
    Private Class TaskParams
        Private _ReportCategory As String
        Public ReadOnly Property ReportCategory As String
            Get
                Return _ReportCategory
            End Get
        End Property

        Private _ReportName As String
        Public ReadOnly Property ReportName As String
            Get
                Return _ReportName
            End Get
        End Property

        Private _SendTo As String
        Public ReadOnly Property SendTo As String
            Get
                Return _SendTo
            End Get
        End Property

        Private _MailSubject As String
        Public ReadOnly Property MailSubject As String
            Get
                Return _MailSubject
            End Get
        End Property

        ''' <summary>
        ''' Stays False unless a SkipEmptyReport key is present and its value passes
        ''' Boolean.TryParse, which accepts "true" or "false" in any case.
        ''' </summary>
        Private _SkipEmptyReport As Boolean
        Public ReadOnly Property SkipEmptyReport As Boolean
            Get
                Return _SkipEmptyReport
            End Get
        End Property

        ''' <summary>
        ''' Holds formula text keyed by report parameter name with the "Param" prefix removed. It
        ''' uses the default case-sensitive comparer, so "ParamFoo" and "paramfoo" give two entries,
        ''' "Foo" and "foo".
        ''' </summary>
        Private _ReportParams As New Dictionary(Of String, String)
        Public ReadOnly Property ReportParams As Dictionary(Of String, String)
            Get
                Return _ReportParams
            End Get
        End Property

        ''' <summary>
        ''' Reads every key in a single pass and does no validation; RunTaskAsync checks that the
        ''' required values are present.
        ''' </summary>
        Public Sub New(dicParameters As Dictionary(Of String, String))
            Dim blnValue As Boolean
            For Each kvpArgument In dicParameters
                ' Report Definition
                If kvpArgument.Key.Equals("CATEGORY", StringComparison.OrdinalIgnoreCase) Then
                    _ReportCategory = kvpArgument.Value

                ElseIf kvpArgument.Key.Equals("REPORT", StringComparison.OrdinalIgnoreCase) Then
                    _ReportName = kvpArgument.Value

                    ' Report Destinations and Skip options

                ElseIf kvpArgument.Key.Equals("SENDTO", StringComparison.OrdinalIgnoreCase) Then
                    _SendTo = kvpArgument.Value
                ElseIf kvpArgument.Key.Equals("MAILSUBJECT", StringComparison.OrdinalIgnoreCase) Then
                    _MailSubject = kvpArgument.Value
                ElseIf kvpArgument.Key.Equals("SKIPEMPTYREPORT", StringComparison.OrdinalIgnoreCase) AndAlso
                       Boolean.TryParse(kvpArgument.Value, blnValue) Then
                    _SkipEmptyReport = blnValue

                    ' Report Params
                ElseIf kvpArgument.Key.StartsWith("PARAM", True, CultureInfo.InvariantCulture) Then
                    ' Removes exactly five characters whatever their case, so "ParamStartDate"
                    ' becomes "StartDate". Any other key starting with "param" is also treated as
                    ' a report parameter, for example "Parameters" becomes "eters".
                    ReportParams(kvpArgument.Key.Substring(5)) = kvpArgument.Value
                End If
            Next
        End Sub
    End Class

#End Region

    Public Async Function RunTaskAsync(
        dTriggerTimestamp As Date,
        dicParameters As Dictionary(Of String, String),
        pspServiceProvider As IPluginServiceProvider) _
        As Task Implements IScheduledTask2.RunTaskAsync

        ' Load needed services
        Dim logger = pspServiceProvider.GetService(Of IPluginLoggerService)()
        ' All services are fetched before any parsing or validation. The database connection
        ' strings and the reports service go to the report loader, and the e-mail service is used
        ' only when the report returns data.
        Dim dblDatabase = pspServiceProvider.GetService(Of IPluginDatabaseService)()
        Dim parsEmail = pspServiceProvider.GetService(Of IPluginEmailService)()
        Dim parsRunner = pspServiceProvider.GetService(Of IPluginActiveReportsService)()


        ' Category is not checked here and is passed straight to the report lookup.
        Dim tpParms = New TaskParams(dicParameters)

        ' Validate Arguments
        logger.LogDebug($"ScheduledReports Task: Starting '{tpParms.ReportName}'")

        ' These checks throw before any report is loaded, so a task with a missing report name or
        ' recipient list fails without touching the database.
        If String.IsNullOrWhiteSpace(tpParms.ReportName) Then
            Throw New Exception("This task requires the arguments ""Report"" to be set")
        End If
        If String.IsNullOrWhiteSpace(tpParms.SendTo) Then
            Throw New Exception("This task requires the arguments ""SendTo"" to be set")
        End If

        ' A single evaluator instance is shared by every parameter formula below. Its Formula
        ' property is overwritten on each pass of the loop.
        Dim eeFormulaEval = New EquationEvaluator
        ' Built with the evaluator and the trigger timestamp before any formula is assigned to the
        ' evaluator.
        Dim efFunctions = New EquationFunctions(eeFormulaEval, dTriggerTimestamp)

        ' Load Report
        logger.LogDebug("ScheduledReports Task: Loading Report")
        ' The report is loaded before any formula runs, so a missing report fails the task without
        ' evaluating formulas.
        Dim rnRunner = ReportRunner.LoadByReportName(
            tpParms.ReportCategory, tpParms.ReportName,
            dblDatabase.PcsConnectionString, dblDatabase.SmsConnectionString,
            parsRunner)

        logger.LogDebug("ScheduledReports Task: Report Loaded, evaluating formulas")

        ' And evaluate all the params
        For Each kvpParam In tpParms.ReportParams
            ' Formulas run in the dictionary's enumeration order. If Evaluate throws, the
            ' exception leaves the task and the report is never run.
            eeFormulaEval.Formula = kvpParam.Value
            ' Each result is assigned through the runner's indexer, using the parameter name
            ' without its prefix.
            rnRunner(kvpParam.Key) = eeFormulaEval.Evaluate()
        Next

        logger.LogDebug("ScheduledReports Task: Formulas evaluated, running report")

        ' A Nothing result means the report was empty and SkipEmptyReport was set, so no e-mail is
        ' sent.
        Dim bytResults = rnRunner.RunReport(tpParms.SkipEmptyReport)

        logger.LogDebug("ScheduledReports Task: Report run")

        If bytResults IsNot Nothing Then

            logger.LogDebug("ScheduledReports Task: Creating email message")

            Using mmEmail = New MailMessage()

                For Each strRecipient In tpParms.SendTo.Split(";"c)
                    If Not String.IsNullOrWhiteSpace(strRecipient) Then
                        mmEmail.To.Add(strRecipient.Trim())
                    End If
                Next

                ' The default subject replaces only Nothing. An empty MailSubject value stays empty.
                mmEmail.Subject = If(tpParms.MailSubject,
                    $"PCS Automated report: {tpParms.ReportName}")

                ' The body is fixed text that names the report. Only the subject can be set by a
                ' task parameter.
                mmEmail.Body = $"Please find attached automated report ""{tpParms.ReportName}"" generated from PCS"
                mmEmail.IsBodyHtml = False

                ' The attachment file name is the report name with ".pdf" added.
                mmEmail.Attachments.Add(
                    New Attachment(New IO.MemoryStream(bytResults), $"{tpParms.ReportName}.pdf", "application/pdf")
                )

                logger.LogDebug("ScheduledReports Task: Email message created, sending")

                ' The send is awaited inside the Using block, so the message, its attachment and
                ' the memory stream are not disposed until the send has finished.
                Await parsEmail.Send(mmEmail)
            End Using

            ' Logged only when a message was sent. When the report returns Nothing, the task ends
            ' after "Report run" with no e-mail and no error.
            logger.LogDebug("ScheduledReports Task: Email sent")

        End If

    End Function

End Class
