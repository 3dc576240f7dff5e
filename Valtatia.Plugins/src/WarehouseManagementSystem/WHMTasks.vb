' Nine scheduled task classes, each tagged with a ScheduledTask name, wrap one shared import, sync
' or email routine apiece. Every RunTask follows the same steps: it writes a start line with a
' fixed version string to the log, calls its routine with only the PCS connection string, and logs
' completion only when that routine returns True. None of them reads the SMS connection string,
' the trigger timestamp or the parameter dictionary. WHMTasks4 takes an email queue service in its
' constructor and passes it on. WHMTasks8 acts only during hour 6 of the local clock, and
' WHMTasks9 calls the same routine with no hour check.
Imports Valtatia.Logging
Imports PlantControlSystem.Service.DataContracts
Imports Wedderburn.SamPlus.Model.DTO

Namespace WarehouseManagementSystem

    <ScheduledTask("WMS Import Samples")>
    Public Class WHMTasks1
        Implements IScheduledTask

        ''' <summary>
        ''' When SyncSamples returns False, nothing is logged after the start line, so a missing
        ''' completion line is the only sign in the log.
        ''' </summary>
        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask
            ' The version string only goes into the start log entry and has no effect on what the
            ' task does.
            Dim strVersion As String = "Version: 2022.05.1101"

            Log.LogInfo("Import Samples Started. " & strVersion)

            If clsImportData.SyncSamples(strPcsConnectionString) Then
                Log.LogInfo("Import Samples Completed.")
            End If

        End Sub
    End Class

    <ScheduledTask("WMS Import Orders")>
    Public Class WHMTasks2
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            Dim strVersion As String = "Version: 2022.03.0501"

            Log.LogInfo("WMS Import Orders Started. " & strVersion)

            ' As in every task here, a False result leaves only the start line in the log.
            If clsImportData.SyncOrders(strPcsConnectionString) Then
                Log.LogInfo("WMS Import Orders Completed.")
            End If

        End Sub
    End Class

    <ScheduledTask("WMS Import All Bags")>
    Public Class WHMTasks3
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            Dim strVersion As String = "Version: 2022.03.0501"

            Log.LogInfo("WMS Import Orders Started. " & strVersion)

            If clsImportData.ImportSamplesAll(strPcsConnectionString) Then
                Log.LogInfo("WMS Import Orders Completed.")
            End If

        End Sub
    End Class

    <ScheduledTask("WMS Email Sample Submission")>
    Public Class WHMTasks4
        Implements IScheduledTask

        ''' <summary>
        ''' This is set once by the constructor and reused on every run of this instance.
        ''' </summary>
        Private _emailService As IPluginEmailQueueService

        ''' <summary>
        ''' The scheduler has to supply the queue service. It is stored without a null check, so a
        ''' Nothing reaches EmailSampleSubmission unchanged.
        ''' </summary>
        Public Sub New(emailService As IPluginEmailQueueService)

            ' Assign the properties to a private variable
            _emailService = emailService

        End Sub

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            Dim strVersion As String = "Version: 2022.08.0501"

            ' Log info
            Log.LogInfo("WMS Email Sample Submission Started. " & strVersion)

            ' The stored email service is passed through so that EmailSampleSubmission can queue
            ' messages through it.
            If clsSamples.EmailSampleSubmission(strPcsConnectionString, _emailService) Then
                ' Log info
                Log.LogInfo("WMS Email Sample Submission Completed.")
            End If

        End Sub

    End Class

    <ScheduledTask("WMS Sync Orders")>
    Public Class WHMTasks5
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            Dim strVersion As String = "Version: 2022.08.0501"

            ' Log info
            Log.LogInfo("WMS Sync Orders Started. " & strVersion)

            ' Sync Orders and Bags
            If clsImportData.SyncBagsAndOrders(strPcsConnectionString) Then
                ' Log info
                Log.LogInfo("WMS Sync Orders Completed.")
            End If

        End Sub
    End Class

    <ScheduledTask("WMS Email Misclassified Bags")>
    Public Class WHMTasks6
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            Dim strVersion As String = "Version: 2022.08.0501"

            ' Log info
            Log.LogInfo("WMS Email Misclassified Bags Started. " & strVersion)

            If clsEmails.EmailMisclassifiedBags(strPcsConnectionString) Then
                ' Log info
                Log.LogInfo("WMS Email Misclassified Bags Completed.")
            End If

        End Sub
    End Class

    <ScheduledTask("WMS Email Bags Not Scanned")>
    Public Class WHMTasks7
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            Dim strVersion As String = "Version: 2022.08.0501"

            ' Log info
            Log.LogInfo("WMS Email Bags Not Scanned Started. " & strVersion)

            If clsEmails.EmailBagsNotScanned(strPcsConnectionString) Then
                ' Log info
                Log.LogInfo("WMS Email Bags Not Scanned Completed.")
            End If

        End Sub
    End Class

    <ScheduledTask("WMS Email Daily Figures")>
    Public Class WHMTasks8
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            Dim strVersion As String = "Version: 2022.08.0501"

            ' Log info
            Log.LogInfo("WMS Email Daily Figures Started. " & strVersion)
            ' The hour comes from the local clock when the task actually runs, not from
            ' dTriggerTimestamp. For example, a run at 06:45 gives 6 and sends the email, but a
            ' run at 07:00 gives 7 and only the start line is logged. Every run that falls within
            ' the 6 o'clock hour sends again.
            Dim nHour As Integer = DateTime.Now.Hour
            If nHour = 6 Then
                If clsEmails.EmailDailyFigures(strPcsConnectionString) Then
                    ' Log info
                    Log.LogInfo("WMS Email Daily Figures Completed.")
                End If
            End If

        End Sub

    End Class

    <ScheduledTask("WMS Test Email Daily Figures")>
    Public Class WHMTasks9
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            Dim strVersion As String = "Version: 2022.08.0501"

            ' Log info
            Log.LogInfo("WMS Test Email Daily Figures Started. " & strVersion)

            ' Unlike WHMTasks8, there is no hour check here, so the figures email is sent every
            ' time this task is triggered.
            If clsEmails.EmailDailyFigures(strPcsConnectionString) Then
                ' Log info
                Log.LogInfo("WMS Test Email Daily Figures Completed.")
            End If

        End Sub

    End Class

End Namespace
