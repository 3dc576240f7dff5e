Imports PlantControlSystem.Service.DataContracts

''' <summary>
''' Prints a label defined in the configuration at <see cref="Configuration.BarTender.PluginConfiguration.DefaultBatchLabel"/>
''' with the parameter name defined in <see cref="Configuration.BarTender.PluginConfiguration.DefaultBatchLabelParameterName"/>.
''' </summary>
''' <remarks>
''' Useful for printing a "Batch Start-Up" label at the start of a day for major changes in stock, for instance
''' (there might be a regulatory agency--at least in Canada--which requires a label indicating the onset of batch
''' operations). Also, this task assumes there is a Bar Tender plugin installed and a working and properly-configured
''' instance of that software installed on the same machine, pointing to a valid printer. Finally, this task will
''' only succeed if only one printer is accessible in Windows, otherwise the label may be sent to the wrong printer.
''' </remarks>
<ScheduledTask2Attribute("Print Batc Label", Nothing, False)>
Public Class PrintBatchLabel
    Implements IScheduledTask2

    ''' <summary>
    ''' Runs synchronously and returns an already completed task. Any printing error is thrown
    ''' by this call rather than returned as a faulted task.
    ''' </summary>
    Public Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Generic.Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Threading.Tasks.Task Implements IScheduledTask2.RunTaskAsync
        Dim psServices As New PluginServices(pspServiceProvider)

        ' The label, copy count and parameter name all come from configuration. The parameter
        ' value is always the text "1".
        psServices.BarTenderService.PrintWithParam(psServices.Config.DefaultBatchLabel,
                                                   psServices.Config.DefaultBatchLabelQTY,
                                                   psServices.Config.DefaultBatchLabelParameterName,
                                                   CStr(1))

        Return Task.CompletedTask
    End Function
End Class
