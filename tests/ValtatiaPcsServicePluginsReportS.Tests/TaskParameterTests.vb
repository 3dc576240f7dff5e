Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.PcsServicePlugins.ReportScheduler

Public Class TaskParameterTests

    ''' <summary>Hands a task only a logger that drops its lines: parameter checks come before any other service.</summary>
    Private Class LoggerOnly
        Implements IPluginServiceProvider, IPluginLoggerService
        ''' <summary>
        ''' Returns this object for any service type it implements and Nothing for every other, so a
        ''' task that reached for a database or mail service would get Nothing.
        ''' </summary>
        Public Function GetService(Of T)() As T Implements IPluginServiceProvider.GetService
            Return If(TypeOf Me Is T, DirectCast(CObj(Me), T), Nothing)
        End Function
        Public Sub LogDebug(strMessage As String, Optional exException As Exception = Nothing) Implements IPluginLoggerService.LogDebug
        End Sub
        Public Sub LogInfo(strMessage As String, Optional exException As Exception = Nothing) Implements IPluginLoggerService.LogInfo
        End Sub
        Public Sub LogWarning(strMessage As String, Optional exException As Exception = Nothing) Implements IPluginLoggerService.LogWarning
        End Sub
        Public Sub LogError(strMessage As String, Optional exException As Exception = Nothing) Implements IPluginLoggerService.LogError
        End Sub
    End Class

    <Fact>
    Public Async Function ScheduledReports_RefusesARunWithoutSendTo() As Task
        ' The lowercase "report" is the only key, so the run has no SendTo.
        Dim dicParams As New Dictionary(Of String, String) From {{"report", "Daily kills"}}
        ' xUnit's ThrowsAsync matches the exact exception type, so this requires a plain
        ' Exception, where the Excel task below must throw ApplicationException.
        Dim ex = Await Assert.ThrowsAsync(Of Exception)(Function() New ScheduledReports().RunTaskAsync(Date.Now, dicParams, New LoggerOnly()))
        Assert.Contains("""SendTo""", ex.Message)
    End Function

    <Fact>
    Public Async Function EmailReportAsExcel_RefusesAMissingOrInvalidParameter() As Task
        Dim dicParams As New Dictionary(Of String, String) From {{"Report", "Daily kills"}, {"SendTo", "a@example.com"}, {"MailSubject", "Kills"}}
        Dim ex = Await Assert.ThrowsAsync(Of ApplicationException)(Function() New EmailReportAsExcel().RunTaskAsync(Date.Now, dicParams, New LoggerOnly()))
        ' The missing Category is the error reported first; once it is supplied, the unlisted
        ' token for SkipEmptyReport is the next refusal.
        Assert.Contains("""Category"" was not supplied", ex.Message)
        dicParams("Category") = "Kills"
        dicParams("SkipEmptyReport") = "maybe"
        ex = Await Assert.ThrowsAsync(Of ApplicationException)(Function() New EmailReportAsExcel().RunTaskAsync(Date.Now, dicParams, New LoggerOnly()))
        Assert.Contains("""SkipEmptyReport"" has an invalid value", ex.Message)
    End Function

End Class
