' Prints the configured default pallet label each time the scheduler runs it; the label, quantity
' and parameter name come from configuration, and the trigger time and task parameters are
' ignored.
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2("Print Pallet Label", Nothing, False)> _
Public Class PrintPalletLabel
    Implements IScheduledTask2

    '''<summary>
    ''' Should print Pallet Label
    '''</summary>
    Public Function RunTaskAsync(ByVal dTriggerTimestamp As Date, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As System.Threading.Tasks.Task Implements PlantControlSystem.Service.DataContracts.IScheduledTask2.RunTaskAsync

        'Get services
        Dim services As New PluginServices(pspServiceProvider)
        ' Nothing is awaited here, so the returned task completes once this call returns.
        services.BarTenderService.PrintWithParam(services.Config.DefaultPalletLabel, services.Config.DefaultPalletLabelQTY, services.Config.DefaultPalletLabelParameterName, 1)

        'Done
        Return Task.CompletedTask
    End Function
End Class
