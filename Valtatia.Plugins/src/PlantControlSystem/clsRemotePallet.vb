' Scheduled task that builds a clsRemotePalletSync from the two connection strings, runs its
' SyncData and logs the start, the finish and any error.
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging

Namespace PlantControlSystem
<ScheduledTask("Remote Pallet Sync")>
Public Class clsRemotePallet
    Implements IScheduledTask

    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask
        Log.LogDebug("clsRemotePalletSync - RunTask")

        ' Exceptions from construction or SyncData are logged by message only and never rethrown.
        Try
            Dim objPPSync As New clsRemotePalletSync(strPcsConnectionString, strSmsConnectionString)

            objPPSync.SyncData()
        Catch ex As Exception
            Log.LogError("clsRemotePalletSync Error: " & ex.Message)
        End Try

        ' Logged even after a failed sync.
        Log.LogDebug("clsRemotePalletSync Finished - EndTask")
    End Sub

End Class
End Namespace
