' Stand-in for the PCS service's contracts (PlantControlSystem.Service.DataContracts): the services
' that the service hands to an IScheduledTask2 plug-in, with the members the plug-ins call.
Imports System.Net.Mail

Namespace PlantControlSystem.Service.DataContracts

    Public Interface IPluginServiceProvider
        Function GetService(Of T)() As T
    End Interface

    Public Interface IPluginDatabaseService
        ReadOnly Property PcsConnectionString As String
        ReadOnly Property SmsConnectionString As String
    End Interface

    ''' <summary>The PCS and SMS configuration tables, by key.</summary>
    Public Interface IPluginConfigService
        Property PcsConfigValue(strKey As String) As String
        Property SmsConfigValue(strKey As String) As String
    End Interface

    Public Interface IPluginParamsService
        ''' <summary>The task parameter converted to T, or the default when it is not given.</summary>
        Function GetParam(Of T)(dicParameters As Dictionary(Of String, String), strName As String, tDefault As T) As T
    End Interface

    Public Interface IPluginEmailService
        Function Send(mmMessage As MailMessage) As Task
    End Interface

    ''' <summary>Puts a mail in the PCS e-mail spool, which the "Process E-Mail Queue" task sends.</summary>
    Public Interface IPluginEmailQueueService
        Sub Send(mmMessage As MailMessage)
    End Interface

    Public Interface IPluginLoggerService
        Sub LogDebug(strMessage As String, Optional exException As Exception = Nothing)
        Sub LogInfo(strMessage As String, Optional exException As Exception = Nothing)
        Sub LogWarning(strMessage As String, Optional exException As Exception = Nothing)
        Sub LogError(strMessage As String, Optional exException As Exception = Nothing)
    End Interface

    Public Interface IPluginActiveReportsService
        ''' <summary>Renders a section report definition over the data source as PDF.</summary>
        Function ExecuteSectionReportPdf(strReportDefinition As String, oDataSource As Object, dicParameters As Dictionary(Of String, Object)) As Byte()
    End Interface

    Public Interface IPluginBarTenderService
        Sub PrintWithParam(strLabelName As String, intCopies As Integer, strParamName As String, strParamValue As String)
    End Interface

End Namespace
