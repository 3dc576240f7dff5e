' Registers four scheduled tasks that each hand one PCS job to a helper: electronic shelf label
' import, a data-integrity Excel report, product default values, and EDI purchase order file
' import. Every RunTask wraps its work in a Try that logs only the exception message and swallows
' the exception. A failure therefore never reaches the scheduler, and the end-of-task debug line
' is still written. The ESL and EDI helpers receive the task parameter dictionary; the other two
' tasks ignore it. No task uses the trigger timestamp.
Imports System.Data.SqlClient
Imports PlantControlSystem.Service.DataContracts
Imports System.Linq
Imports Valtatia.Logging
Imports System.Net.Mail

Namespace PlantControlSystem

#Region "Import Electronic Shelf Label Data"

    <ScheduledTaskAttribute("Electronic Shelf Label Import Data")>
    Public Class clsESLTasks
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask
            Log.LogDebug("clsESLTasks_ImportData - RunTask")
            Try
                ' A new helper is built on each run from both connection strings and the task
                ' parameters; ImportData then does the work.
                Dim objESLHelpers As New clsESLHelpers(strPcsConnectionString, strSmsConnectionString, dicParameters)
                objESLHelpers.ImportData()

            Catch objError As Exception
                Log.LogError("clsESLTasks_ImportData Error: " & objError.Message)
            End Try

            Log.LogDebug("clsESLTasks_ImportData Finished - EndTask")
        End Sub

    End Class

#End Region

#Region "PCS Data Integrity"

    <ScheduledTaskAttribute("PCS Data Integrity")>
    Public Class clsDataIntegrity
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask
            Log.LogDebug("clsPCSDataIntegrity - RunTask")
            Try
                ' The Using block disposes the connection even when report creation throws. The
                ' explicit Close is reached only on success.
                Using dbConn As New SqlConnection(strPcsConnectionString)

                    ' The connection is opened here and passed already open to CreateExcelReport,
                    ' which receives it together with the timestamped file name.
                    dbConn.Open()

                    ' The stamp is day, month, two-digit year, hour, minute and seconds.
                    ' Only two runs within the same second get the same file
                    ' name.
                    clsPCSDataIntegrity.CreateExcelReport(dbConn, "PCS_Data_Integrity_" & Now.ToString("ddMMyyHHmmss") & ".xlsx")

                    dbConn.Close()
                End Using

            Catch objError As Exception
                Log.LogError("clsPCSDataIntegrity Error: " & objError.Message)
            End Try

            Log.LogDebug("clsPCSDataIntegrity Finished - EndTask")
        End Sub

    End Class

#End Region

#Region "Set Product Default Values"

    <ScheduledTaskAttribute("PCS Product Set Default Values")>
    Public Class clsPCSSetProductDefaultValuesTasks
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask
            Log.LogDebug("clsPCSSetProductDefaultValuesTasks_SetProductDefaultValues - RunTask")
            Try
                ' This job needs only the PCS connection string; the SMS string and the parameters
                ' are not passed on.
                clsPCSDBHelpers.SetProductDefaultValues(strPcsConnectionString)
            Catch objError As Exception
                Log.LogError("clsPCSSetProductDefaultValuesTasks_SetProductDefaultValues Error: " & objError.Message)
            End Try
            Log.LogDebug("clsPCSSetProductDefaultValuesTasks_SetProductDefaultValues - EndTask")
        End Sub

    End Class

#End Region

#Region "Import EDI PO from File Folder"
    <ScheduledTaskAttribute("PCS EDI File Importing")> _
    Public Class clsPCSEDIFileImportingTask
        Implements IScheduledTask

        Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask
            Log.LogDebug("clsPCSEDIFileImportingTask - RunTask")
            Try
                ' The EDI helper gets both connection strings and the task parameters;
                ' ImportOrders performs the import.
                Dim objEDIHelpers As New clsPCSEDIFileImportingHelper(strPcsConnectionString, strSmsConnectionString, dicParameters)
                objEDIHelpers.ImportOrders()
            Catch objError As Exception
                Log.LogError("clsPCSEDIFileImportingTask Error: " & objError.Message)
            End Try
            Log.LogDebug("clsPCSEDIFileImportingTask - EndTask")
        End Sub
    End Class
#End Region

End Namespace
