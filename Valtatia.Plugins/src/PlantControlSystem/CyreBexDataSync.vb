' Runs a scheduled synchronisation between the PCS and SMS databases as a fixed sequence of import
' and export steps, registered with the scheduler under the task name on the class attribute. Each
' step receives one or both connection strings rather than a shared connection, so no connection
' or state passes between steps. A step's Boolean result only decides whether its completion
' message is logged; a False result does not stop later steps. Only the two sales order imports
' are wrapped in Try blocks, so an exception from any other step ends the run there and the
' remaining steps are skipped.
Option Compare Text

Imports Valtatia.Logging
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Plugins.SMSWinForm

Namespace PlantControlSystem

    <ScheduledTask("CyreBexDataSync")>
    Public Class CyreBexDataSync : Implements IScheduledTask


#Region "Run Task"

    ''' <summary>
    ''' The trigger timestamp and parameter dictionary are not read, so every run performs the same
    ''' full sequence.
    ''' </summary>
    Public Sub RunTask(strPcsConnectionString As String, _
                       strSmsConnectionString As String, _
                       dTriggerTimestamp As DateTime, _
                       dicParameters As System.Collections.Generic.Dictionary(Of String, String)) _
                       Implements IScheduledTask.RunTask

        Log.LogInfo("Version - 2022.05.0401.0")

        Log.LogInfo("Import Product Start.")

        If clsSybizImportData.Import_Products(strPcsConnectionString, strSmsConnectionString) Then

            Log.LogInfo("Import Product Complete.")

        End If


        Log.LogInfo("Import Supplier Start.")

        If clsSybizImportData.Import_Suppliers(strPcsConnectionString) Then

            Log.LogInfo("Import Supplier Complete.")

        End If

        ' ===== 20241122 - Import Employees -Start

        Log.LogInfo("Import Employees Start.")

        If clsSybizImportData.Employees(strPcsConnectionString, strSmsConnectionString) Then

            Log.LogInfo("Import Employees Complete.")

        End If

        ' ===== 20241122 - Import Employees -End

        Log.LogInfo("Import Product Price Start.")

        If clsSybizImportData.Import_Products_Price(strPcsConnectionString, strSmsConnectionString) Then

            Log.LogInfo("Import Product Price Complete.")

        End If


        Log.LogInfo("Export Stocktake Start.")

        If clsSybizExportData.Export_Stocktake_Commit(strPcsConnectionString) Then

            Log.LogInfo("Export Stocktake Complete.")

        End If

        Log.LogInfo("Export Purchase Orders Start.")

        If clsSybizExportData.Export_PurchaseOrders(strPcsConnectionString, strSmsConnectionString) Then

            Log.LogInfo("Export Purchase Orders Complete.")

        End If

        Log.LogInfo("Import Purchase Orders Start.")

        If clsSybizImportData.Import_PurchaseOrders(strPcsConnectionString) Then

            Log.LogInfo("Import Purchase Orders Complete.")

        End If

        Log.LogInfo("Export Stock Transfer Start.")

        If clsSybizExportData.Export_StockTransfer(strPcsConnectionString) Then

            Log.LogInfo("Export Stock Transfer Complete.")

        End If

        Log.LogInfo("Import Transfer Start.")

        If clsSybizImportData.Import_Transfer(strPcsConnectionString, strSmsConnectionString) Then

            Log.LogInfo("Import Transfer Complete.")

        End If

        Log.LogInfo("Export Sale Orders Start.")

        If clsSybizExportData.Export_SaleOrders(strPcsConnectionString, strSmsConnectionString) Then

            Log.LogInfo("Export Sale Orders Complete.")

        End If


        ' Need to add this section must be after the export orders (to generate the purchase orders), so that we still have the get the customer name from MmSalesOrders for the purchase
        ' - This is a fix for Sybiz-752 
        Log.LogInfo("Import Sale Orders")
        Try

            Dim strEnableBackToBackOrders As String
            ' note SQL connections are wrapped in using sentences to ensure correct resource disposal.
            Using SqlConection_Pcs As New SqlClient.SqlConnection(strPcsConnectionString)
                SqlConection_Pcs.Open()

                ' Reads the EnableBackToBackOrders setting; if the key is missing, GetValue
                ' inserts it into Config with the default "FALSE" and returns that default, even
                ' if the insert fails, since Insert only logs its errors.
                strEnableBackToBackOrders = clsPcsConfig.GetValue(SqlConection_Pcs, "EnableBackToBackOrders", "FALSE", "Enable Back To Back Orders")

                ' The connection is only needed for the setting lookup and is closed before the
                ' helpers run, which receive the connection strings instead.
                SqlConection_Pcs.Close()
            End Using

            ' Because Option Compare Text is set, this comparison ignores case, so "true" and
            ' "True" also enable the back-to-back path; any other value, including the "FALSE"
            ' default, skips it.
            If UCase(strEnableBackToBackOrders) = "TRUE" Then

                Dim objSybizHelpers As New Valtatia.Plugins.SMSWinForm.clsSybizHelpers(strPcsConnectionString, strSmsConnectionString)
                ' The back-to-back import (argument True) and the purchase order update run only
                ' when the setting is on, and in this order, so the update follows the
                ' back-to-back import; an exception in either is logged and the standard import
                ' below still runs.
                objSybizHelpers.ImportData(True)

                clsSybizImportData.Update_PurchaseOrdersWithSalesOrder(strPcsConnectionString, strSmsConnectionString)

            End If

        Catch ex As Exception
            Log.LogError("Import Sale B2B Orders Error : " & ex.Message)
        End Try

        ' The standard sales order import (argument False) runs on every pass regardless of the
        ' setting, in its own Try, so a failure is logged without stopping the stock import that
        ' follows.
        Try
            Dim objSybizHelpers As New Valtatia.Plugins.SMSWinForm.clsSybizHelpers(strPcsConnectionString, strSmsConnectionString)
            objSybizHelpers.ImportData(False)
        Catch ex As Exception
            Log.LogError("Import Sale Orders Error : " & ex.Message)
        End Try

        Log.LogInfo("Import Stock Start.")

        If clsSybizImportData.Import_Stock(strPcsConnectionString, strSmsConnectionString) Then

            Log.LogInfo("Import Stock Complete.")

        End If


        Log.LogInfo("clsSMSSybizTasks_ImportData - EndTask")
    End Sub

#End Region

End Class

End Namespace
