' Writes recent unexported orders to a CSV file for accounting, then flags them as exported.
' RunTaskAsync first marks every order checked out before the trigger time as inactive. It then
' reads the unexported order headers in the window and their joined detail lines, and trims the
' lines to those headers. After rewriting the quantity column it writes the file through
' ExportTableToCSV. Finally it calls UpdateSMSOrderExported once per header. Flagging happens only
' after the file is written, so an exception earlier leaves the orders unflagged for the next run.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Threading.Tasks
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging
Imports System.Data
Imports System.Data.SqlClient

<ScheduledTask2Attribute("ExportAccountingFile")>
Public Class ExportAccountingFile
    Implements IScheduledTask2
    ''' <summary>
    ''' Not declared Async, so all work runs on the caller and an exception is thrown directly
    ''' rather than stored in the returned task.
    ''' </summary>
    Public Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        ' Create new PluginServices object from the service provider
        Dim psServices As New PluginServices(pspServiceProvider)
        Log.LogDebug("Using date/time: " & dTriggerTimestamp.ToString("yyyy/MM/dd HH:mm:ss"))
        ' This compares against the full trigger time, not midnight.
        UpdateOrdersToInactive(psServices, dTriggerTimestamp)
        ' Export daily invoices (from 5 days ago to tomorrow, to account for differences in time with web server)
        Dim strSQL As String

        strSQL = "SELECT * FROM Orders WHERE OrderExported = 0 AND OrderCheckoutDate >= @DateStart AND OrderCheckoutDate < @DateEnd"
        ' The window runs from midnight five days before the trigger date up to the following
        ' midnight. A trigger at 14:30 covers five whole earlier days plus the trigger day, six in
        ' all.
        Using dtExport As DataTable = Database.ExecuteDataTableSMS(psServices, strSQL, {Database.Param("@DateStart", SqlDbType.DateTime, dTriggerTimestamp.Date.AddDays(-5)), Database.Param("@DateEnd", SqlDbType.DateTime, dTriggerTimestamp.Date.AddDays(1))})
            ' InvoiceExportPath is joined by plain concatenation, so it must end with a separator.
            ' The name carries the trigger time to the second and the header count, ending e.g. "
            ' 3 Orders.csv".
            Dim csvPath As String = psServices.Config.InvoiceExportPath + "SMS Export " + dTriggerTimestamp.ToString("yyyy-MM-dd HHmmss") + " " & dtExport.Rows.Count & " Orders.csv"

            ' OrderID comes back as text: the invoice prefix followed by the order number, so
            ' prefix INV and order 42 give INV42. Each detail line becomes one row.
            strSQL = "SELECT @InvoiceNoPrefix + CAST(dbo.Orders.OrderID AS varchar(30)) AS OrderID, Orders.CompanyID, Company.CompanyCode, Company.CompanyName, Orders.EmployeeID, Employee.EmployeeFirstName, Employee.EmployeeLastName, Orders.OrderedDate, Orders.OrderCheckoutDate, Orders.OrderNote, "
            strSQL += " Orders.OrderInstructions, OrdersDetails.ProductID, Product.ProductPLUCode, Product.ProductDescription, OrdersDetails.OrderItemType, OrdersDetails.ItemUnitPrice, OrdersDetails.ItemQuantity, OrdersDetails.OrderItemNote, OrderItemWeight, OrderItemQuantity, OrderItemWeightBased "
            strSQL += "FROM Orders INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID INNER JOIN Employee ON Orders.EmployeeID = Employee.EmployeeID INNER JOIN Company ON Orders.CompanyID = Company.CompanyID INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID "
            strSQL += "WHERE (OrderExported = 0) AND (Orders.OrderCheckoutDate >= @DateStart AND Orders.OrderCheckoutDate < @DateEnd)"
            Using dtOrders As DataTable = Database.ExecuteDataTableSMS(psServices, strSQL, {Database.Param("@InvoiceNoPrefix", SqlDbType.NVarChar, psServices.Config.InvoiceNoPrefix), Database.Param("@DateStart", SqlDbType.DateTime, dTriggerTimestamp.Date.AddDays(-5)), Database.Param("@DateEnd", SqlDbType.DateTime, dTriggerTimestamp.Date.AddDays(1))})
                ' Keep only lines of the orders counted above, so every exported order is flagged
                Dim exportIds As New HashSet(Of String)
                For Each drId As DataRow In dtExport.Rows
                    ' Keys are built the same way as that prefixed text, so they compare directly
                    ' with the OrderID column.
                    exportIds.Add(psServices.Config.InvoiceNoPrefix & CStr(CLng(drId("OrderID"))))
                Next
                ' Walks backwards so that removing a row leaves the indexes still to visit
                ' unchanged.
                For intRow As Integer = dtOrders.Rows.Count - 1 To 0 Step -1
                    If Not exportIds.Contains(Convert.ToString(dtOrders.Rows(intRow)("OrderID"))) Then dtOrders.Rows.RemoveAt(intRow)
                Next
                ' Correct ItemQuantity as the column has been reused for price
                For Each drOrder As DataRow In dtOrders.Rows
                    ' A null in OrderItemWeightBased or in the chosen quantity column throws.
                    If CBool(drOrder("OrderItemWeightBased")) Then
                        ' Weight-based lines take the weight, e.g. 2.5, and the rest take the item
                        ' count.
                        drOrder("ItemQuantity") = CDec(drOrder("OrderItemWeight"))
                    Else
                        drOrder("ItemQuantity") = CDec(drOrder("OrderItemQuantity"))
                    End If
                Next
                ExportTableToCSV(csvPath, dtOrders)
            End Using
            ' Every counted header is flagged, including one whose detail lines were all dropped
            ' by the inner joins.
            For Each drExport As DataRow In dtExport.Rows()
                UpdateSMSOrderExported(psServices, CLng(drExport("OrderID")))
            Next
        End Using
        Return Task.CompletedTask
    End Function
    Private Sub UpdateOrdersToInactive(psServices As PluginServices, dtDate As Date)
        ' Not limited to unexported orders, so every order before the trigger time is marked.
        Database.ExecuteNonQuerySMS(psServices, "UPDATE Orders SET OrderInactive = 1 WHERE ORderCheckoutDate < @Date", {New SqlParameter("@Date", SqlDbType.DateTime2) With {.Value = dtDate}})
    End Sub
    Public Sub ExportTableToCSV(path As String, table As DataTable)
        ' Append is False, so an existing file at this path is overwritten.
        Using sw As New StreamWriter(path, False, Encoding.Default)
            Dim strSep As String = ""
            For Each column As DataColumn In table.Columns
                sw.Write(strSep)
                sw.Write(column.ColumnName)
                strSep = ","
            Next
            sw.WriteLine()
            For Each row As DataRow In table.Rows
                strSep = ""
                For Each value As Object In row.ItemArray
                    sw.Write(strSep)
                    ' Only strings are quoted, with inner quotes doubled, so He said "hi" becomes
                    ' "He said ""hi""". Other values use their default ToString, and DBNull writes
                    ' nothing.
                    If TypeOf value Is String Then
                        sw.Write(""""c)
                        sw.Write(CStr(value).Replace("""", """"""))
                        sw.Write(""""c)
                    Else
                        sw.Write(value)
                    End If
                    strSep = ","
                Next
                sw.WriteLine()
            Next
        End Using
    End Sub
    Public Sub UpdateSMSOrderExported(psServices As PluginServices, lngOrderID As Long)

        ' Setting OrderExported to 1 keeps the order out of later runs' queries. OrderAccountID
        ' gets the same prefixed text the CSV shows.
        Dim strSQL As String = "UPDATE Orders SET OrderExported = 1, OrderAccountID = @OrderAccountID WHERE OrderID = @OrderID"
        Database.ExecuteNonQuerySMS(psServices, strSQL, {Database.Param("@OrderAccountID", SqlDbType.NVarChar, psServices.Config.InvoiceNoPrefix & CStr(lngOrderID)), Database.Param("@OrderID", SqlDbType.Int, lngOrderID)})

    End Sub
End Class
