Imports PlantControlSystem.Service.DataContracts

''' <summary>
''' Calls the separate application <c>PCSRemoteSync</c>, which is used to pull remote site order
''' data from the HQ database to the local (this) database. This is used to synchronize some of this plant's
''' configuration parameters (minimum and maximum stock parameters and selling prices), as well as giving HQ the
''' ability to send orders and place an order on behalf of this site.
''' </summary>
<ScheduledTask2Attribute("Get Remote Abbs Data", Nothing, False)>
Public Class GetRemoteAbbsData
    Implements IScheduledTask2

    ''' <summary>
    ''' The returned task is already complete, so any launch failure is thrown by this call
    ''' rather than returned as a faulted task.
    ''' </summary>
    Public Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Generic.Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Threading.Tasks.Task Implements IScheduledTask2.RunTaskAsync
        Dim psServices As PluginServices = New PluginServices(pspServiceProvider)

        Dim objShell As Object

        objShell = CreateObject("WScript.Shell")
        ' The path is quoted so a folder containing spaces still launches. The executable must
        ' sit next to this plugin assembly.
        Dim strSyncAppPath As String = """" & IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "PCSRemoteSync.exe") & """"
        ' Run does not wait for the program to exit, so the task finishes before the sync does
        ' and never sees its result.
        objShell.Run(strSyncAppPath, AppWinStyle.MinimizedNoFocus)

        Return Task.CompletedTask
    End Function
End Class
