' Three scheduled tasks move data between the PCS and SMS databases, and each is registered under
' the display name in its ScheduledTask attribute. Each RunTask builds a new helper from the two
' connection strings and calls one method on it: a Sybiz import, a SalesForce import, or a
' SalesForce sales-call export to CSV. Runs share no state, and all three ignore the trigger
' timestamp and the parameter dictionary.
Imports PlantControlSystem.Service.DataContracts
Imports Syncfusion.Compression.Models
Imports System.Web
Imports Wedderburn.SamPlus.Model.DTO
Imports Valtatia.Logging.Log

Namespace SMSWinForm
<ScheduledTask("Sybiz Import SMS Data")>
Public Class clsSMSSybizTasks : Implements IScheduledTask

    Sub New()

    End Sub

    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

        LogDebug("clsSMSSybizTasks_ImportData - RunTask")

        ' Any exception is caught and only its message is logged, so the scheduler sees a normal
        ' return and the end line is still written.
        Try
            Dim objClsSybizHelpers As New clsSybizHelpers(strPcsConnectionString, strSmsConnectionString)
            ' False is passed straight to ImportData, and its meaning lies inside clsSybizHelpers.
            objClsSybizHelpers.ImportData(False)

        Catch ex As Exception
            LogError("Sybiz - clsSMSSybizTasks_ImportData Error: " & ex.Message)
        End Try

        LogDebug("clsSMSSybizTasks_ImportData - EndTask")

    End Sub

End Class


<ScheduledTask("SalesForce Import SMS Data")>
Public Class clsSMSSalesForceImportTasks : Implements IScheduledTask

    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

        ' Unlike the other two tasks, this one logs its start and end at info level rather than
        ' debug.
        LogInfo("clsSMSSalesForceTasks_ImportData - RunTask")

        Try
            Dim objClsSalesForceHelper As New clsSalesForceHelper(strPcsConnectionString, strSmsConnectionString)
            objClsSalesForceHelper.ImportData()

        Catch ex As Exception
            LogError("SalesForce - clsSMSSalesForceTasks_ImportData Error: " & ex.Message)
        End Try

        LogInfo("clsSMSSalesForceTasks_ImportData - EndTask")

    End Sub

End Class

<ScheduledTask("SalesForce Export SMS Data")>
Public Class clsSMSSalesForceExportTasks : Implements IScheduledTask

    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask

        LogDebug("clsSMSSalesForceExportTasks - RunTask")

        Try
            Dim objClsSalesForceHelper As New clsSalesForceHelper(strPcsConnectionString, strSmsConnectionString)
            ' This task uses the same helper type as the SalesForce import task but calls its
            ' export method instead.
            objClsSalesForceHelper.ExportSalesCallsToCSV()

        Catch ex As Exception
            LogError("SalesForce - clsSMSSalesForceExportTasks Error: " & ex.Message)
        End Try

        LogDebug("clsSMSSalesForceExportTasks - EndTask")

    End Sub

End Class

End Namespace
