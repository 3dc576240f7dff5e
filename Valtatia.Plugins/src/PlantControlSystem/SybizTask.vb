' Registers four scheduled tasks that move data between Sybiz, PCS and SMS by calling static
' import and export routines one after another. Each RunTask ignores the trigger timestamp and the
' parameter dictionary. A completion message is logged only when a routine returns True. A False
' result is not logged as a failure and does not stop the later steps. The combined export task
' runs every export first, then re-imports products, suppliers and purchase orders, and ends with
' an SMS refresh.
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging

Namespace PlantControlSystem


#Region "Sybiz Import Data"

    ''' <summary>
    ''' Import-only task. The product import gets both connection strings, while the supplier and
    ''' purchase order imports get only the PCS connection string.
    ''' </summary>
    <ScheduledTaskAttribute("Sybiz Import PCS Data")>
    Public Class PCSTasks
        Implements IScheduledTask

        ''' <summary>
        ''' The three imports run in a fixed order and none is wrapped in Try, so an exception from
        ''' one leaves RunTask and skips the imports after it.
        ''' </summary>
        Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            Log.LogInfo("Import Product Start.")
            Dim objResultProduct As Boolean = clsSybizImportData.Import_Products(strPcsConnectionString, strSmsConnectionString)
            ' A False result only suppresses the completion message; the next import still runs.
            If (objResultProduct) Then
                Log.LogInfo("Import Product Complete.")
            End If

            Log.LogInfo("Import Supplier Start.")
            Dim objResultSupplier As Boolean = clsSybizImportData.Import_Suppliers(strPcsConnectionString)
            If (objResultSupplier) Then
                Log.LogInfo("Import Supplier Complete.")
            End If

            Log.LogInfo("Import Purchase Orders Start.")
            Dim objResultPurchaseOrder As Boolean = clsSybizImportData.Import_PurchaseOrders(strPcsConnectionString)
            If (objResultPurchaseOrder) Then
                Log.LogInfo("Import Purchase Orders Complete.")
            End If

        End Sub
    End Class


    ''' <summary>
    ''' Combined task: exports first, then the same three imports as PCSTasks, then a guarded SMS
    ''' import.
    ''' </summary>
    <ScheduledTaskAttribute("Sybiz Export Data")>
    Public Class PCSTasks2
        Implements IScheduledTask

        ''' <summary>
        ''' The exports all run before the re-imports, so products, suppliers and purchase orders
        ''' are read back only after every export call has returned. An exception in any export or
        ''' re-import ends the task before the SMS step.
        ''' </summary>
        Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements IScheduledTask.RunTask
            'export products that have been ordered and insert into PCS, the PCS order can insert into Sybiz to create purchase orders.
            Log.LogInfo("Export Purchase Orders Start.")
            Dim objResultPurchaseOrder As Boolean = clsSybizExportData.Export_PurchaseOrders(strPcsConnectionString, strSmsConnectionString)
            If (objResultPurchaseOrder) Then
                Log.LogInfo("Export Purchase Orders Complete.")
            End If

            'export sale orders
            Log.LogInfo("Export Sale Orders Start.")
            Dim objResultSaleOrder As Boolean = clsSybizExportData.Export_SaleOrders(strPcsConnectionString, strSmsConnectionString)
            If (objResultSaleOrder) Then
                Log.LogInfo("Export Sale Orders Complete.")
            End If

            'export stocktake data
            Log.LogInfo("Export Stocktake Start.")
            ' The stocktake and stock transfer exports take only the PCS connection string.
            Dim objResultStocktakeSummary As Boolean = clsSybizExportData.Export_Stocktake_Sum(strPcsConnectionString)
            If (objResultStocktakeSummary) Then
                Log.LogInfo("Export Stocktake Complete.")
            End If

            'export stock transfer data
            Log.LogInfo("Export Stock Transfer Start.")
            Dim objStockTransfer As Boolean = clsSybizExportData.Export_StockTransfer(strPcsConnectionString)
            If (objStockTransfer) Then
                Log.LogInfo("Export Stock Transfer Complete.")
            End If

            'import product data again
            Log.LogInfo("Import Product Start.")
            ' These calls are the same imports as PCSTasks, repeated here after the exports.
            Dim objResultProduct As Boolean = clsSybizImportData.Import_Products(strPcsConnectionString, strSmsConnectionString)
            If (objResultProduct) Then
                Log.LogInfo("Import Product Complete.")
            End If

            'import supplier data again
            Log.LogInfo("Import Supplier Start.")
            Dim objResultSupplier As Boolean = clsSybizImportData.Import_Suppliers(strPcsConnectionString)
            If (objResultSupplier) Then
                Log.LogInfo("Import Supplier Complete.")
            End If


            'import purchase order data again
            Log.LogInfo("Import Purchase Orders Start.")
            Dim objResultPurchaseOrder2 As Boolean = clsSybizImportData.Import_PurchaseOrders(strPcsConnectionString)
            If (objResultPurchaseOrder2) Then
                Log.LogInfo("Import Purchase Orders Complete.")
            End If

            Log.LogInfo("clsSMSSybizTasks_ImportData - RunTask")
            ' Only the SMS import step is guarded. Its exception is logged by message and
            ' swallowed, so the closing log line is still written whenever execution reaches this
            ' point.
            Try
                'To import latest data from Sybiz to SMS
                Dim objSybizHelpers As New SMSWinForm.clsSybizHelpers(strPcsConnectionString, strSmsConnectionString)
                objSybizHelpers.ImportData(False)
            Catch ex As Exception
                Log.LogError("Sybiz - clsSMSSybizTasks_ImportData Error: " & ex.Message)
            End Try
            Log.LogInfo("clsSMSSybizTasks_ImportData - EndTask")

        End Sub

    End Class
#End Region

#Region "Sybiz Import Product Data"

    <ScheduledTaskAttribute("Sybiz Import Product Data")>
    Public Class PCSTasks3
        Implements IScheduledTask

        ''' <summary>
        ''' Bin numbers are imported before product details. Both calls get both connection strings
        ''' and neither is guarded, so an exception in the first skips the second.
        ''' </summary>
        Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements IScheduledTask.RunTask

            Log.LogInfo("Import Product Bin No Start.")
            Dim objResultProduct As Boolean = clsSybizImportData.Import_Products_BinNo(strPcsConnectionString, strSmsConnectionString)
            If (objResultProduct) Then
                Log.LogInfo("Import Product Bin No Complete.")
            End If

            Log.LogInfo("Import Product Details Start.")
            Dim objResultProductDetail As Boolean = clsSybizImportData.Import_Products_Details(strPcsConnectionString, strSmsConnectionString)
            If (objResultProductDetail) Then
                Log.LogInfo("Import Product Details Complete.")
            End If
        End Sub

    End Class
#End Region

#Region "Sybiz Export Stocktake Test"

    <ScheduledTaskAttribute("Sybiz Export Stocktake Test")>
    Public Class PCSTasks4
        Implements IScheduledTask

        ''' <summary>
        ''' Runs only the stocktake summary export from the combined task, so it can be scheduled on
        ''' its own.
        ''' </summary>
        Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements IScheduledTask.RunTask
            'export stocktake data
            Log.LogInfo("Export Stocktake Start.")
            Dim objResultStocktakeSummary As Boolean = clsSybizExportData.Export_Stocktake_Sum(strPcsConnectionString)
            If (objResultStocktakeSummary) Then
                Log.LogInfo("Export Stocktake Complete.")
            End If
        End Sub

    End Class
#End Region

End Namespace
