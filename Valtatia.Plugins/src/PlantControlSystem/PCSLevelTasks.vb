Imports System.Data.SqlClient
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging
Imports System.Net.Mail

Namespace PlantControlSystem

    ''' <summary>
    ''' Implementing IScheduledTask under this attribute name lets the scheduler call RunTask for
    ''' the product level update.
    ''' </summary>
    <ScheduledTaskAttribute("PCS Product Level Update")>
    Public Class PCSLevelTasks
        Implements IScheduledTask

        ''' <summary>
        ''' Only the PCS connection string is used; the SMS string, trigger timestamp and parameters
        ''' are ignored.
        ''' </summary>
        Public Sub RunTask(ByVal strPcsConnectionString As String, ByVal strSmsConnectionString As String, ByVal dTriggerTimestamp As DateTime, ByVal dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            ' A start entry with no completion entry means a zero result or an exception.
            Log.LogDebug("PCS Product Level Start.")
            ' A zero result logs nothing. Exceptions are not caught here and go back to the
            ' caller.
            Dim objResult As Integer = clsPCSProduct.UpdateLevel(strPcsConnectionString)
            If (objResult <> 0) Then
                Log.LogDebug("PCS Product Level Complete.")
            End If
        End Sub

    End Class

End Namespace
