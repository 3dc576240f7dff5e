' Prints the configured default customer label each time the scheduler runs it; the label,
' quantity and parameter name come from configuration, and the trigger time and task parameters
' are ignored.
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2("Print Customer Label", Nothing, False)> _
Public Class PrintCustomerLabel
    Implements IScheduledTask2

    '''<summary>
    ''' Should print Customer Label
    '''</summary>
    Public Function RunTaskAsync(ByVal dTriggerTimestamp As Date, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As System.Threading.Tasks.Task Implements PlantControlSystem.Service.DataContracts.IScheduledTask2.RunTaskAsync
        'Get services
        Dim services As New PluginServices(pspServiceProvider)

        ' Nothing is awaited here, so the returned task completes once this call returns.
        services.BarTenderService.PrintWithParam(services.Config.DefaultCustomerLabel, services.Config.DefaultCustomerLabelQTY, services.Config.DefaultCustomerLabelParameterName, 1)

        'Done
        Return Task.CompletedTask
    End Function
End Class
