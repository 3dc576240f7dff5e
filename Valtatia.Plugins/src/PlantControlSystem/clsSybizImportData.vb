' Pulls stock levels, transfers, employees, products, prices, bin locations, suppliers and
' purchase orders from an external SQL Server database and writes them into the PCS database, and
' for product types and products also into the SMS database. Each import function reads the
' external connection string from the PCS config key ConnectionStringSybiz and quits when it is
' empty, and several also load their query from a text file beside the executable. A typical
' import opens short-lived connections in turn: PCS to read config and lookup tables, the external
' database to fill a DataSet, then PCS again to write row by row. Incremental imports filter on a
' last-sync value kept in PCS config and store a new one when they finish. Option Compare Text
' makes every plain string comparison in this file case-insensitive.
Option Compare Text

Imports Newtonsoft.Json
Imports Valtatia.Plugins.PlantControlSystem
Imports System.Net.Http
Imports System.IO
Imports System.Net.Http.Headers
Imports Valtatia.Plugins.Sybiz
Imports System.Web
Imports Valtatia.Logging


Namespace PlantControlSystem
    ''' <summary>
    ''' Holds only Shared functions and no fields, so no state carries over between calls; callers
    ''' pass PCS (and sometimes SMS) connection strings and get back a success flag, a count or a
    ''' Guid.
    ''' </summary>
    Public Class clsSybizImportData

        Friend Shared Function Import_Stock(strPcsConnectionString As String, strSmsConnectionString As String) As Boolean

            Try
                Dim lngTransactionID As Long
                ' intImportedBy and strMachineID are passed to clsPCSTransaction.Insert for every
                ' upward adjustment made below.
                Dim intImportedBy As Integer = 1
                Dim strMachineID As String = "STOCKHOST01"
                ' The span is measured from today's 20:00. At 19:30 it is -30 minutes and the
                ' import is skipped. At 21:00 it is +60 and the import runs.
                Dim timeComparison As TimeSpan = Now() - Today.AddHours(20)
                If timeComparison.TotalMinutes < 0 Then
                    Return False
                End If

                Dim strSybizConnectionString As String = ""
                ' Script files are looked up in the folder of the running executable, so
                ' ScriptStockLevel.txt must sit alongside it.
                Dim strSybizScriptesFolder As String = System.Windows.Forms.Application.StartupPath & IO.Path.DirectorySeparatorChar
                Dim strSqlText As String
                Dim strScriptFilePath As String
                Dim dsLocations As DataSet
                Dim dsProducts As DataSet

                ' The PCS connection is used here only to read config and snapshot locations and
                ' products, and it is closed before any external query runs.
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPcsConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        ' Exit Function leaves the Boolean result at its default, False, so a
                        ' missing connection string reads to the caller as a failed run.
                        Exit Function

                    End If
                    ' Create Sql command
                    strSqlText = "SELECT fldPalletLocationID, fldPalletLocationDescription, fldPalletLocationActive, fldPalletLocationLabel FROM PalletLocation WHERE (fldPalletLocationID > 0)"
                    ' Rows with fldPalletLocationID of 0 or below are left out by the WHERE
                    ' clause, so those locations are never reconciled.
                    Using SqlCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlText, SqlConnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim SqlDataAdapter = New SqlClient.SqlDataAdapter(SqlCommand)
                        ' Define DataSet
                        dsLocations = New DataSet

                        ' Fill DataSet  
                        SqlDataAdapter.Fill(dsLocations, "Location")
                    End Using

                    ' Create Sql command
                    strSqlText = "SELECT * FROM Product"
                    ' The whole Product table is cached so that each imported row can be matched
                    ' to its grade, package and barcode without a query per row.
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlText, SqlConnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsProducts = New DataSet

                        ' Fill DataSet  
                        da.Fill(dsProducts, "Product")
                    End Using
                    SqlConnection.Close()
                End Using

                ' The query is read once before the loop and reused for every location; only the
                ' @Location parameter value changes.
                strScriptFilePath = strSybizScriptesFolder & "ScriptStockLevel.txt"
                If Not IO.File.Exists(strScriptFilePath) Then
                    Log.LogError("Missing script file - " & strScriptFilePath)
                    Return False
                End If
                ' An empty file leaves strSqlText empty, which makes the loop fall back to the
                ' built-in query.
                strSqlText = My.Computer.FileSystem.ReadAllText(strScriptFilePath)

                'Get each row of locations
                For Each SybizLocation As DataRow In dsLocations.Tables(0).Rows

                    ' The ID is kept for the PCS calls, but the description is what links a
                    ' location to the external query and to GetStockLevel.
                    Dim locationId As Long = SybizLocation("fldPalletLocationID")
                    Dim locationName As String = SybizLocation("fldPalletLocationDescription")
                    Log.LogInfo("Location:" & locationName)

                    ' Because strSqlText is assigned here, this check can only be true on the
                    ' first location; every later location reuses the built-in text.
                    If (String.IsNullOrEmpty(strSqlText)) Then

                        strSqlText = "SELECT ic.Location.Code, ic.Location.Description AS Location, ABS.ProductBalanceExpanded.QuantityOnHand, ABS.ProductBalanceExpanded.QuantityAvailable, ic.Product.Code AS ProductCode, ic.Product.Description AS ProductDescription FROM ABS.ProductBalanceExpanded INNER JOIN ic.Product ON ABS.ProductBalanceExpanded.ProductId = ic.Product.ProductId INNER JOIN ic.Location ON ABS.ProductBalanceExpanded.LocationId = ic.Location.LocationId WHERE (ic.Product.IsActive = 1) And (ic.Location.IsActive = 1) And (ic.Location.Description = @Location) ORDER BY ic.Location.Code, ABS.ProductBalanceExpanded.QuantityOnHand"

                    End If

                    Dim dsImport As DataSet

                    ' A new external connection is opened and closed per location, and the full
                    ' result set is held in memory before PCS is touched.
                    Using SqlSybizConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSybizConnectionString)
                        SqlSybizConnection.Open()

                        ' Create Sql command
                        Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlText, SqlSybizConnection, Nothing)
                            ' The value is the PCS location description, so a location returns
                            ' rows only if the external data uses the same description.
                            cmd.Parameters.AddWithValue("@Location", locationName)

                            ' Create Sql DataAdapter
                            Dim da = New SqlClient.SqlDataAdapter(cmd)
                            ' Define DataSet
                            dsImport = New DataSet

                            ' Fill DataSet  
                            da.Fill(dsImport, "tOrders")
                        End Using
                        SqlSybizConnection.Close()
                    End Using

                    ' All writes for one location share this PCS connection. No transaction is
                    ' opened, so an exception mid-location stops the run with earlier rows already
                    ' changed.
                    Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPcsConnectionString)
                        SqlConnection.Open()

                        'insert records into database from import dataset
                        For Each row As DataRow In dsImport.Tables(0).Rows

                            ' ProductCode, QuantityOnHand and QuantityHeld must be in the result.
                            ' A missing column or a DBNull in these raises an exception that ends
                            ' the whole import with False.
                            Dim productCode As String = row.Item("ProductCode")
                            ' The held quantity is subtracted from on-hand, and a fractional
                            ' result is narrowed to Integer with banker's rounding. For example,
                            ' 10.5 becomes 10 and 11.5 becomes 12.
                            Dim sybizCount As Integer = (row.Item("QuantityOnHand") - row.Item("QuantityHeld")) 'in sybiz QuantityAvailable means available to sell 

                            ' The PCS level is read before any change, so the branches below
                            ' compare against the pre-import value for this product and location
                            ' description.
                            Dim pcsCount As Integer = clsPCSTransaction.GetStockLevel(SqlConnection, locationName, productCode)

                            ' The code is placed inside quotes in the filter expression, so
                            ' product codes must not contain an apostrophe for the filter to
                            ' parse.
                            Dim stockProduct() As DataRow = dsProducts.Tables(0).Select("fldProductCode = '" & productCode & "'")
                            If stockProduct.Length > 0 Then

                                ' Logs both counts for one fixed product code only; under Option
                                ' Compare Text the match ignores case.
                                If productCode = "0035332000" Then
                                    Log.LogInfo("current:" & pcsCount & " - Vision:" & sybizCount)
                                End If

                                ' Equal counts are left alone. Zero external stock clears the PCS
                                ' quantity at this location. A higher external count, say 12
                                ' against 9, inserts one transaction carrying the difference of 3.
                                ' A lower one, say 4 against 10, clears the quantity and then
                                ' writes 4 onto the last transaction. A negative external count
                                ' lands in the last branch whenever PCS holds zero or more.
                                If sybizCount = 0 Then

                                    clsPCSTransaction.SetStockQtyZero(SqlConnection, productCode, locationId)

                                ElseIf sybizCount > pcsCount Then

                                    ' The new transaction takes grade, package and barcode from
                                    ' the cached product row and carries this import's user and
                                    ' machine ID plus the text "stock adjust". Its ID is needed by
                                    ' the two calls that follow.
                                    lngTransactionID = clsPCSTransaction.Insert(SqlConnection, productCode, stockProduct(0)("fldProductGrade"), True, stockProduct(0)("fldProductPackage"), Now, 1,
                                                                        Now.AddDays(1), 1, 0, False, 0, True,
                                                                       stockProduct(0)("fldProductEANBarcode"), intImportedBy, False, strMachineID,
                                                                       0, False, "stock adjust", "", 0, 0, "", "")

                                    ' StockQty becomes only the shortfall. With PCS at 9 and the
                                    ' external count at 12, the transaction holds 3, so the two
                                    ' together match the external 12.
                                    clsPCSTransaction.Update(SqlConnection, lngTransactionID,
                                                            New SqlClient.SqlParameter("@StockQty", sybizCount - pcsCount))

                                    ' The location ID is passed only here, not to Insert, so this
                                    ' call is what ties the adjustment to the pallet location.
                                    clsPCSTransactionAdditional.Insert(SqlConnection, lngTransactionID, locationId, Now, Now)

                                ElseIf sybizCount < pcsCount Then

                                    ' A reduction is done by clearing the product's quantity at
                                    ' this location and then writing the whole external count onto
                                    ' one transaction, rather than inserting a negative
                                    ' adjustment.
                                    clsPCSTransaction.SetStockQtyZero(SqlConnection, productCode, locationId)

                                    ' The lookup runs after the zeroing, so a transaction for this
                                    ' product and location must still be found. That row receives
                                    ' the new quantity and is marked unsold.
                                    lngTransactionID = clsPCSTransaction.GetLastTrasactionID(SqlConnection, productCode, locationId)

                                    clsPCSTransaction.Update(SqlConnection, lngTransactionID,
                                                            New SqlClient.SqlParameter("@StockQty", sybizCount),
                                                            New SqlClient.SqlParameter("@fldTransactionSold", False))
                                End If

                            Else
                                ' Products returned externally but absent from the PCS Product
                                ' table are only logged, and their stock is not touched.
                                Log.LogInfo("missing product:" & productCode)

                            End If

                        Next
                        SqlConnection.Close()
                    End Using
                    ' Each location's result set is released before the next location is queried.
                    dsImport.Dispose()

                Next

                Return True

            Catch ex As Exception
                ' The error is logged, and the function then returns False.
                Log.LogError("Import_Stock:" & ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Copies operators from the external database into PCS. Users returned by
        ''' SybizEmployeeScript.txt whose UserId matches no fldOperatorCode are inserted, and
        ''' existing operators are left unchanged. The parameters are untyped, so they arrive as
        ''' Object.
        ''' </summary>
        Friend Shared Function Employees(strPcsConnectionString, strSmsConnectionString) As Boolean
            Try
                Dim strSybizConnectionString As String = ""
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPcsConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        Exit Function

                    End If
                    SqlConnection.Close()

                End Using

                Dim strSybizScriptesFolder As String = System.Windows.Forms.Application.StartupPath & IO.Path.DirectorySeparatorChar

                Dim strScriptFilePath As String = strSybizScriptesFolder & "SybizEmployeeScript.txt"
                If Not IO.File.Exists(strScriptFilePath) Then
                    Log.LogError("Missing script file - " & strScriptFilePath)
                    Return False
                End If
                Dim strSqlImport As String = My.Computer.FileSystem.ReadAllText(strScriptFilePath)

                ' Declare Datasets
                Dim dsImport As DataSet

                ' The script runs with no parameters, so it alone decides which users are
                ' returned.
                Using SqlSybizConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSybizConnectionString)
                    SqlSybizConnection.Open()

                    ' Create Sql command
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlImport, SqlSybizConnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsImport = New DataSet

                        ' Fill DataSet  
                        da.Fill(dsImport, "tOrders")
                    End Using
                    SqlSybizConnection.Close()
                End Using
                'get employee from operator
                Dim dsOperator As DataSet
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPcsConnectionString)
                    SqlConnection.Open()
                    ' All operators are loaded once and matched in memory. Operators inserted in
                    ' this loop are not in that snapshot, so a UserId that appears twice in the
                    ' result is inserted twice.
                    dsOperator = clsPCSOperator.GetDataSet(SqlConnection)
                    For Each SybizEmployee As DataRow In dsImport.Tables(0).Rows
                        ' UserId is concatenated without quotes, so the filter reads it as a
                        ' number or expression. For example, 42 gives fldOperatorCode = 42, so the
                        ' value must be numeric-looking.
                        Dim arrValtatiaGroup() = dsOperator.Tables(0).Select("fldOperatorCode = " & SybizEmployee("UserId"))
                        If arrValtatiaGroup.Length <= 0 Then
                            ' A new operator gets its code and name from the external row, the
                            ' fixed string 0000 and two True flags, and the last three arguments
                            ' are passed as Nothing.
                            clsPCSOperator.Insert(SqlConnection, SybizEmployee("UserId"), SybizEmployee("UserName"), "0000", True, True, Nothing, Nothing, Nothing)
                        End If
                    Next
                    SqlConnection.Close()
                End Using
                Return True
            Catch ex As Exception
                ' Nothing is logged here, so a False from this function leaves no trace of its
                ' cause.
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Mirrors open transfer lines from SybizOrderScript.txt into the PCS Transfer table, keyed
        ''' by sales order number and product code. A line with a positive back-ordered quantity is
        ''' inserted when no transfer exists for that pair; otherwise only its from and to locations
        ''' are refreshed. Lines with zero or negative quantity are skipped, and no transfer row is
        ''' deleted here.
        ''' </summary>
        Friend Shared Function Import_Transfer(strPCSConnectionString As String, strSMSConnectionString As String) As Boolean

            Try
                Dim strSybizConnectionString As String = ""
                Dim strSybizScriptesFolder As String = System.Windows.Forms.Application.StartupPath & IO.Path.DirectorySeparatorChar
                Dim strSqlText As String
                Dim strScriptFilePath As String

                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        Exit Function
                    End If
                    SqlConnection.Close()

                End Using

                strScriptFilePath = strSybizScriptesFolder & "SybizOrderScript.txt"
                If Not IO.File.Exists(strScriptFilePath) Then
                    Log.LogError("Missing script file - " & strScriptFilePath)
                    ' This early exit returns False, as does the empty connection string check
                    ' above.
                    Exit Function
                End If
                strSqlText = My.Computer.FileSystem.ReadAllText(strScriptFilePath)

                ' Declare Datasets
                Dim dsImport As DataSet

                Using SqlSybizConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSybizConnectionString)
                    SqlSybizConnection.Open()

                    ' Create Sql command
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlText, SqlSybizConnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsImport = New DataSet

                        ' Fill DataSet  
                        da.Fill(dsImport, "tOrders")
                    End Using
                    SqlSybizConnection.Close()
                End Using

                'Get each row of transfers
                For Each row As DataRow In dsImport.Tables(0).Rows

                    ' A fresh GUID is made for every row but is used only when the row becomes a
                    ' new transfer.
                    Dim transferID As Guid = Guid.NewGuid
                    ' A DBNull in any of these six columns fails the conversion and raises an
                    ' exception, which stops the remaining rows and returns False.
                    Dim transferDate As Date = row("TransactionDate")
                    Dim productCode As String = row("ProductCode")
                    Dim salesOrderNumber As String = row("SalesOrderNumber")
                    ' Both location fields are filled from description columns, so the Transfer
                    ' table stores location descriptions.
                    Dim transferFromLocCode As String = row("LineSourceLocationDescription")
                    Dim transferToLocCode As String = row("LineLocationDescription")
                    Dim transferQty As Decimal = row("QuantityBackOrderedIncludingSaved")

                    ' A new PCS connection is opened for each row, including rows the quantity
                    ' check then skips.
                    Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                        SqlConnection.Open()

                        If transferQty > 0 Then
                            ' An empty Guid from GetTransferID means no transfer exists yet;
                            ' comparing a Guid with Nothing tests for Guid.Empty.
                            Dim id As Guid = GetTransferID(SqlConnection, salesOrderNumber, productCode)

                            If id = Nothing Then
                                'insert new transfer
                                strSqlText = "INSERT INTO Transfer (TransferID, TransferDate, ProductCode, SalesOrderNumber, TransferFromLocation, TransferToLocation, TransferRequestQty, TransferPickedQty, TransferExportedQty, TransferCompleted, TransferExported) VALUES (@TransferID, @TransferDate, @ProductCode, @SalesOrderNumber, @TransferFromLocation, @TransferToLocation, @TransferRequestQty, @TransferPickedQty, @TransferExportedQty, @TransferCompleted, @TransferExported)"

                                ' A new transfer starts with nothing picked or exported and both
                                ' flags False. The request quantity is the back-ordered quantity,
                                ' so 5 back-ordered gives TransferRequestQty 5.
                                Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlText, SqlConnection, Nothing)
                                    cmd.Parameters.AddWithValue("@TransferID", transferID)
                                    cmd.Parameters.AddWithValue("@TransferDate", transferDate)

                                    cmd.Parameters.AddWithValue("@ProductCode", productCode)
                                    cmd.Parameters.AddWithValue("@SalesOrderNumber", salesOrderNumber)

                                    cmd.Parameters.AddWithValue("@TransferFromLocation", transferFromLocCode)
                                    cmd.Parameters.AddWithValue("@TransferToLocation", transferToLocCode)


                                    cmd.Parameters.AddWithValue("@TransferRequestQty", transferQty)
                                    cmd.Parameters.AddWithValue("@TransferPickedQty", 0)
                                    cmd.Parameters.AddWithValue("@TransferExportedQty", 0)

                                    cmd.Parameters.AddWithValue("@TransferCompleted", False)
                                    cmd.Parameters.AddWithValue("@TransferExported", False)
                                    ' Update table
                                    cmd.ExecuteNonQuery()

                                End Using
                            Else
                                'update transfer to sybiz data
                                strSqlText = "UPDATE Transfer SET TransferFromLocation = @TransferFromLocation, TransferToLocation = @TransferToLocation WHERE (TransferID = @TransferID)"
                                ' Only the locations follow the external data. Requested, picked
                                ' and exported quantities and the completed flag stay as PCS has
                                ' them.
                                Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlText, SqlConnection, Nothing)
                                    cmd.Parameters.AddWithValue("@TransferID", id)
                                    cmd.Parameters.AddWithValue("@TransferFromLocation", transferFromLocCode)
                                    cmd.Parameters.AddWithValue("@TransferToLocation", transferToLocCode)
                                    cmd.ExecuteNonQuery()
                                End Using

                            End If

                        End If
                        SqlConnection.Close()

                    End Using

                Next

                Return True
            Catch ex As Exception
                Log.LogError(ex.ToString)
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Looks up the transfer ID for a sales order and product on a connection the caller has
        ''' already opened. If several rows match, the loop keeps the last non-null ID the reader
        ''' returns. If no row matches, the unassigned Guid, Guid.Empty, is returned.
        ''' </summary>
        Friend Shared Function GetTransferID(ByVal SqlConnection As SqlClient.SqlConnection,
                                           ByVal strSalesOrderNumber As String,
                                           ByVal strProductCode As String) As Guid


            Dim id As Guid
            Dim strSQLText As String = "SELECT TransferID" &
                                            " FROM Transfer" &
                                            " WHERE  (SalesOrderNumber = @SalesOrderNumber) And (ProductCode = @ProductCode)"

            Using SqlCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQLText, SqlConnection, Nothing)
                With SqlCommand
                    .Parameters.AddWithValue("@SalesOrderNumber", strSalesOrderNumber)
                    .Parameters.AddWithValue("@ProductCode", strProductCode)

                    ' Execute command
                    Using reader As SqlClient.SqlDataReader = SqlCommand.ExecuteReader
                        While reader.Read
                            If reader.Item(0) IsNot DBNull.Value Then
                                id = reader.Item(0)
                            End If
                        End While
                        reader.Close()
                    End Using
                End With
            End Using
            Return id
        End Function
        ''' <summary>
        ''' Reads the external connection string and the LastSyncSybizProduct value, passing a
        ''' one-year-back fallback and a description, then closes the connection. It has no return
        ''' type, so every path returns Nothing, and any exception is swallowed.
        ''' </summary>
        Friend Shared Function Import_SerialNumbers(strPCSConnectionString As String)
            Try
                Dim strSybizConnectionString As String = ""

                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        Exit Function
                    End If

                    Dim strLastSyncSybizProductPrice As String = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizProduct", Now.AddYears(-1), "Last Sync Sybiz Product")


                    SqlConnection.Close()
                End Using

            Catch ex As Exception

            End Try


        End Function

        ''' <summary>
        ''' Sets each PCS product's fldProductPrice to a lowest price taken from ProductDetails.txt,
        ''' for products changed since the LastSyncSybizProductPrice config time. Returns how many
        ''' products were updated, as Object since no return type is declared. The config time is
        ''' moved to local Now only after every row is processed. An exception is logged, leaves the
        ''' stored time unchanged and returns the count reached so far.
        ''' </summary>
        Friend Shared Function Import_Products_Price(strPCSConnectionString As String, strSMSConnectionString As String)

            ' intUpdateCount starts at 0 and is returned on every path, including each early exit.
            Dim intUpdateCount As Integer

            Try
                ' This uses the same gate as Import_Stock, at 22:00. At 21:59 the span is
                ' negative and 0 is returned.
                Dim timeComparison As TimeSpan = Now() - Today.AddHours(22)
                If timeComparison.TotalMinutes < 0 Then
                    Return intUpdateCount
                End If


                Dim strSybizConnectionString As String = ""
                Dim strSybizScriptesFolder As String = System.Windows.Forms.Application.StartupPath & IO.Path.DirectorySeparatorChar
                Dim strScriptFilePath As String

                Dim strSybizProduct_SQL As String
                Dim dsProduct As DataSet
                Dim strLastSyncSybizProduct As String

                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        Return intUpdateCount
                    End If

                    ' The fallback argument here is one minute before now, unlike the one-year
                    ' fallbacks passed elsewhere in this class.
                    strLastSyncSybizProduct = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizProductPrice", Now.AddMinutes(-1), "Last Sync Sybiz Product")


                    SqlConnection.Close()
                End Using


                ' A missing script returns 0, the same result as running before 22:00 or having no
                ' connection string, so the caller cannot tell these cases apart.
                strScriptFilePath = strSybizScriptesFolder & "ProductDetails.txt"
                If Not IO.File.Exists(strScriptFilePath) Then
                    Log.LogError("Missing script file - " & strScriptFilePath)
                    Return intUpdateCount
                End If

                strSybizProduct_SQL = My.Computer.FileSystem.ReadAllText(strScriptFilePath)
                Using Sqlsybizconnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSybizConnectionString)
                    Sqlsybizconnection.Open()

                    ' The script receives no last-sync value; rows older than the stored time are
                    ' dropped in memory below.
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSybizProduct_SQL, Sqlsybizconnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsProduct = New DataSet
                        ' Fill DataSet  
                        da.Fill(dsProduct, "tProduct")
                    End Using

                    Sqlsybizconnection.Close()
                End Using

                intUpdateCount = 0
                Dim decIncAmount As Decimal
                Dim decExCost As Decimal
                Dim decIncGSTAmount As Decimal
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()

                    For Each rowProduct As DataRow In dsProduct.Tables(0).Rows
                        ' The stored time is parsed by CDate under the current culture. A row
                        ' modified 30 seconds before it is skipped, while one modified exactly at
                        ' it or later is priced.
                        Dim LastModifiedOn As Date = rowProduct("LastModifiedOn")
                        Dim ResultDate As TimeSpan = LastModifiedOn - CDate(strLastSyncSybizProduct)
                        If ResultDate.TotalSeconds < 0 Then
                            Continue For 'next record
                        End If


                        If rowProduct("Web Price Incl") = 0 Then
                            decIncAmount = 100000.99D '100000.99 ensures not lowest price
                        Else
                            decIncAmount = rowProduct("Web Price Incl")
                        End If


                        If rowProduct("Cheaper In Store Price Incl") = 0 Then
                            decIncGSTAmount = 100000.99D
                        Else
                            decIncGSTAmount = 100000.99D

                        End If

                        If rowProduct("Retail Price Incl") = 0 Then
                            decExCost = 100000.99D '100000.99 ensures not lowest price
                        Else
                            decExCost = rowProduct("Retail Price Incl")
                        End If


                        'SQL UPDATE
                        Dim productCode As String = rowProduct("Code")
                        Dim ProductLowestPrice As Decimal = 0


                        ' With the values set above, web 45 and retail 49.95 give 45. Web 0, which
                        ' becomes 100000.99, with retail 49.95 gives 49.95.
                        If decIncAmount <= decIncGSTAmount Then
                            If decIncAmount <= decExCost Then
                                ProductLowestPrice = decIncAmount
                            Else
                                ProductLowestPrice = decExCost
                            End If
                        Else
                            If decIncGSTAmount <= decExCost Then
                                ProductLowestPrice = decIncAmount
                            Else
                                ProductLowestPrice = decExCost
                            End If
                        End If


                        ' Only positive results are counted and written, so a row whose chosen
                        ' price is zero or negative leaves the PCS price unchanged.
                        If ProductLowestPrice > 0 Then
                            intUpdateCount += 1

                            ' Diagnostic logging for one fixed product code only.
                            If productCode = "0035332000" Then
                                Log.LogInfo("Code:" & productCode & " - Price:" & ProductLowestPrice)
                            End If

                            ' The count is raised before the update runs, so a code absent from
                            ' PCS updates no row yet is still counted. A code shared by several
                            ' PCS rows sets the price on all of them.
                            Dim strUpdatePrice_SQL As String = "UPDATE Product SET fldProductPrice = @fldProductPrice WHERE (fldProductCode = @fldProductCode)"

                            Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strUpdatePrice_SQL, SqlConnection, Nothing)
                                ' Update Field
                                cmd.Parameters.AddWithValue("@fldProductPrice", ProductLowestPrice)
                                cmd.Parameters.AddWithValue("@fldProductCode", productCode)
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    Next

                    ' Update config
                    clsPcsConfig.Update(SqlConnection, "LastSyncSybizProductPrice",
                                        New SqlClient.SqlParameter("@fldConfigValue", Now))

                    ' The config update above is reached only if no row threw, because an
                    ' exception jumps straight to the Catch and skips it.
                    SqlConnection.Close()

                End Using
                Log.LogInfo(intUpdateCount & " products price updated.")
            Catch ex As Exception
                Log.LogError(ex.ToString)
            End Try

            Return intUpdateCount
        End Function


        ''' <summary>
        ''' Runs the product import as five independent steps: product types, products and barcodes
        ''' into PCS, then product types and products into SMS. Each step is fed by a DataSet read
        ''' from the external database using the LastSyncSybizProduct value. A failing step is
        ''' logged and makes the result False but does not stop later steps. Because the result is
        ''' set True first, an empty connection string returns True, and an exception outside the
        ''' steps is logged without changing the result.
        ''' </summary>
        Friend Shared Function Import_Products(strPCSConnectionString As String, strSMSConnectionString As String) As Boolean

            Try

                Import_Products = True
                Dim strSybizConnectionString As String
                Dim strLastSyncSybizProduct As String
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        Exit Function
                    End If

                    ' The stored value is passed on as a string to four of the clsSybiz loaders
                    ' below; the product-location loader does not receive it.
                    strLastSyncSybizProduct = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizProduct", Now.AddYears(-1), "Last Sync Sybiz Product")
                    SqlConnection.Close()
                End Using


                'Load Product_Group
                Dim dsGroup As DataSet
                Dim dsProduct As DataSet
                Dim dsBarcode As DataSet
                Dim dsSerial As DataSet
                Dim dsProductLocation As DataSet

                ' All five result sets are read on one external connection before any write, so
                ' every step below works from the same snapshot.
                Using Sqlsybizconnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSybizConnectionString)
                    Sqlsybizconnection.Open()
                    dsGroup = clsSybiz.Sybiz_Group_GetDataSet(Sqlsybizconnection, strLastSyncSybizProduct)
                    dsProduct = clsSybiz.Sybiz_Product_GetDataSet(Sqlsybizconnection, strLastSyncSybizProduct)
                    dsBarcode = clsSybiz.Sybiz_Barcode_GetDataSet(Sqlsybizconnection, strLastSyncSybizProduct)
                    dsSerial = clsSybiz.Sybiz_Serial_GetDataSet(Sqlsybizconnection, strLastSyncSybizProduct)
                    dsProductLocation = clsSybiz.Sybiz_ProductLocation_GetDataSet(Sqlsybizconnection)
                    Sqlsybizconnection.Close()
                End Using

                ' Each step has its own Try, so a failure is logged and flagged while the
                ' remaining steps still run. Types are handled before products in both databases.
                Try
                    Log.LogInfo("Product_Type_Insert")
                    clsSybiz.Product_Type_Insert(strPCSConnectionString, dsGroup)
                Catch ex As Exception
                    Log.LogInfo(ex.ToString())
                    Import_Products = False
                    Log.LogError(ex.ToString)
                End Try

                Try
                    Log.LogInfo("Product_Insert")
                    clsSybiz.Product_Insert(strPCSConnectionString, dsProduct)
                Catch ex As Exception
                    Import_Products = False
                    Log.LogError(ex.ToString)
                End Try

                Try
                    Log.LogInfo("Product_Barcode")
                    clsSybiz.Product_Barcode(strPCSConnectionString, dsBarcode)

                Catch ex As Exception
                    Import_Products = False
                    Log.LogError(ex.ToString)
                End Try

                Try
                    Log.LogInfo("SMS_Product_Type_Insert")
                    clsSybiz.SMS_Product_Type_Insert(strSMSConnectionString, dsGroup)
                Catch ex As Exception
                    Log.LogInfo(ex.ToString())
                    Import_Products = False
                    Log.LogError(ex.ToString)
                End Try

                Try
                    Log.LogInfo("SMS_Product_Insert")
                    clsSybiz.SMS_Product_Insert(strSMSConnectionString, dsProduct)
                Catch ex As Exception
                    Import_Products = False
                    Log.LogError(ex.ToString)
                End Try

                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()

                    ' The new sync time is UTC now plus eight hours, and it is written even when a
                    ' step above failed.
                    Dim localTime = TimeZone.CurrentTimeZone().ToUniversalTime(DateTime.Now)
                    Dim syncTime As DateTime = localTime.AddHours(8)
                    ' Update config
                    clsPcsConfig.Update(SqlConnection, "LastSyncSybizProduct",
                                            New SqlClient.SqlParameter("@fldConfigValue", syncTime))
                    SqlConnection.Close()

                End Using
            Catch ex As Exception
                Log.LogError(ex.ToString)
            End Try

        End Function
        ''' <summary>
        ''' Loads product locations and serial numbers from the external database and passes them to
        ''' clsSybiz.Product_Location and clsSybiz.Product_Serial_Number for PCS. Each step has its
        ''' own Try, so one failure sets False without stopping the other. LastSyncSybizProduct is
        ''' read but never written here. An empty connection string returns True, because the result
        ''' was already set.
        ''' </summary>
        Friend Shared Function Import_Products_Details(strPCSConnectionString As String, strSMSConnectionString As String) As Boolean

            Try

                Import_Products_Details = True
                Dim strSybizConnectionString As String
                Dim strLastSyncSybizProduct As String
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        Exit Function
                    End If

                    strLastSyncSybizProduct = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizProduct", Now.AddYears(-1), "Last Sync Sybiz Product")
                    SqlConnection.Close()
                End Using


                'Load Product_Group
                Dim dsSerial As DataSet
                Dim dsProductLocation As DataSet

                Using Sqlsybizconnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSybizConnectionString)
                    Sqlsybizconnection.Open()
                    clsSybiz.Sybiz_Group_GetDataSet(Sqlsybizconnection, strLastSyncSybizProduct)
                    clsSybiz.Sybiz_Product_GetDataSet(Sqlsybizconnection, strLastSyncSybizProduct)
                    clsSybiz.Sybiz_Barcode_GetDataSet(Sqlsybizconnection, strLastSyncSybizProduct)
                    dsSerial = clsSybiz.Sybiz_Serial_GetDataSet(Sqlsybizconnection, strLastSyncSybizProduct)
                    dsProductLocation = clsSybiz.Sybiz_ProductLocation_GetDataSet(Sqlsybizconnection)

                    Sqlsybizconnection.Close()
                End Using


                Try
                    Log.LogInfo("Product_Location")
                    clsSybiz.Product_Location(strPCSConnectionString, dsProductLocation)

                Catch ex As Exception
                    Import_Products_Details = False
                    Log.LogError(ex.ToString)
                End Try

                Try
                    Log.LogInfo("Product_Serial_Number")
                    clsSybiz.Product_Serial_Number(strPCSConnectionString, dsSerial)

                Catch ex As Exception
                    Import_Products_Details = False
                    Log.LogError(ex.ToString)
                End Try


            Catch ex As Exception

            End Try

        End Function

        ''' <summary>
        ''' Rebuilds the PCS ProductLocation table from external bin data. Each source row is
        ''' matched to a PCS pallet location by description, then the table is truncated and the
        ''' whole set is bulk-copied in. Returns True once the copy has been attempted; errors
        ''' before that point are logged and return False.
        ''' </summary>
        Friend Shared Function Import_Products_BinNo(strPCSConnectionString As String, strSMSConnectionString As String) As Boolean

            Try
                Dim strSybizConnectionString As String
                Dim dsTables As DataSet

                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        Exit Function
                    End If

                    ' Unlike Import_Stock, every pallet location is read here, including ID 0, so
                    ' any of them can match by description.
                    Dim SqlText As String = "SELECT fldPalletLocationID, fldPalletLocationDescription, fldPalletLocationActive, fldPalletLocationLabel FROM PalletLocation"

                    ' Create Sql command
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(SqlText, SqlConnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsTables = New DataSet
                        ' Fill DataSet  
                        da.Fill(dsTables, "PalletLocation")
                    End Using
                    SqlConnection.Close()
                End Using

                Dim dsProductLocation As DataSet
                Using Sqlsybizconnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSybizConnectionString)
                    Sqlsybizconnection.Open()

                    ' The returned table must contain LocationDescription, which is removed before
                    ' the copy, and fldPalletLocationID and fldProductLocationActive, which are
                    ' overwritten below.
                    dsProductLocation = clsSybiz.Sybiz_ProductBinNo_GetDataSet(Sqlsybizconnection)
                    Sqlsybizconnection.Close()
                End Using


                'update valtatia pallet location id and set active = true
                Dim productLocation As String
                Dim locationId As Integer

                For Each row As DataRow In dsProductLocation.Tables(0).Rows

                    productLocation = row.Item("LocationDescription")

                    ' The match is on the exact description, case-insensitive under DataTable
                    ' defaults. When several pallet locations share a description, the first one
                    ' Select returns is used.
                    Dim pallets As DataRow() = dsTables.Tables(0).Select("fldPalletLocationDescription = '" & productLocation & "'")
                    ' Rows with no matching pallet location keep the fldPalletLocationID and
                    ' active values the source query gave them.
                    If pallets.Length > 0 Then
                        locationId = pallets(0).Item("fldPalletLocationID")
                        row.Item("fldPalletLocationID") = locationId
                        row.Item("fldProductLocationActive") = True
                    End If

                Next

                ' The new column is DBNull in every row. Each remaining column is then mapped to a
                ' destination column of the same name, so every column left here must exist in
                ' ProductLocation.
                dsProductLocation.Tables(0).Columns.Add("fldProductLocationID", GetType(Long))
                dsProductLocation.Tables(0).Columns.Remove("LocationDescription")

                'insert into db
                'create bulk copy connection and open
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()

                    'clear existing data
                    Using SqlCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("TRUNCATE TABLE ProductLocation", SqlConnection, Nothing)
                        ' Execute Sql command
                        SqlCommand.ExecuteNonQuery()
                    End Using

                    'bulk inserting
                    Using bulkCopy As Data.SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(SqlConnection)
                        ' Truncate and copy run on the same connection with no transaction. If the
                        ' write throws, the table is left emptied, the error is only logged, and
                        ' the function still returns True.
                        bulkCopy.DestinationTableName = "ProductLocation"
                        For Each column As DataColumn In dsProductLocation.Tables(0).Columns
                            bulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(column.ColumnName, column.ColumnName))

                        Next

                        Try
                            ' Write from the source to the destination.
                            bulkCopy.WriteToServer(dsProductLocation.Tables(0))

                        Catch ex As Exception
                            Log.LogError("bulkCopy : " & ex.ToString())
                        End Try


                    End Using
                    'close connection
                    SqlConnection.Close()
                End Using


                Return True
            Catch ex As Exception
                Log.LogError(ex.ToString)
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Upserts suppliers from cr.Supplier into PCS by supplier code and stores the external
        ''' SupplierId in fldSupplierRefID, which Import_PurchaseOrders uses to resolve supplier
        ''' codes. A per-row failure is logged with the code and sets False, but other rows still
        ''' run and the sync time still advances. An empty connection string returns True.
        ''' </summary>
        Friend Shared Function Import_Suppliers(strPCSConnectionString As String) As Boolean

            Try
                Import_Suppliers = True

                Dim strSybizConnectionString As String
                Dim strLastSyncSybizSupplier As String
                Dim dsSupplier As DataSet
                Dim dsSearch As DataSet
                Dim strSqlText As String
                Dim timeComparison As TimeSpan

                ' Connect to PCS database
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    ' Open connection
                    SqlConnection.Open()
                    'check is sybiz connection exists
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        Exit Function
                    End If

                    ' When the one-year-ago fallback is what comes back, the 30-day test below
                    ' selects the full active list.
                    strLastSyncSybizSupplier = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizSupplier", Now.AddYears(-1), "Last Sync Sybiz Supplier")
                    strSqlText = "SELECT * FROM Supplier"

                    ' Create Sql command
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlText, SqlConnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsSearch = New DataSet()

                        ' Fill DataSet  
                        da.Fill(dsSearch, "Supplier")
                    End Using

                    ' Close connection
                    SqlConnection.Close()
                End Using


                ' Connect to Sybiz database
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSybizConnectionString)
                    ' Open connection
                    SqlConnection.Open()
                    ' CDate parses the stored text under the current culture, so the config value
                    ' must be in a format that culture reads.
                    Dim dtLastSyncSybizSupplier As Date = CDate(strLastSyncSybizSupplier)
                    timeComparison = Now() - dtLastSyncSybizSupplier
                    ' If more than 30 days have passed since the last sync, every active supplier
                    ' is fetched. Otherwise only suppliers modified between midnight of the
                    ' last-sync day and 23:59:59 today are fetched, active or not. For example, a
                    ' last sync five days ago at 14:00 widens to 00:00 of that day.
                    If timeComparison.TotalDays > 30 Then
                        strSqlText = "SELECT SupplierId, Code, Name, LastModifiedOn, IsActive, TaxNumber, Website, Notes," +
                            " Telephone1, Fax, Email FROM cr.Supplier WHERE (IsActive = 1)"

                    Else
                        strSqlText = "SELECT SupplierId, Code, Name, LastModifiedOn, IsActive, TaxNumber, Website, Notes," +
                        " Telephone1, Fax, Email FROM cr.Supplier WHERE (LastModifiedOn BETWEEN CONVERT(DATETIME, '" & Format(CDate(strLastSyncSybizSupplier), "yyyy-MM-dd") & " 00:00:00', 102)" +
                                    " AND CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd") & " 23:59:59', 102))"

                    End If


                    ' Create Sql command
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlText, SqlConnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsSupplier = New DataSet

                        ' Fill DataSet  
                        da.Fill(dsSupplier, "PO")

                    End Using

                    ' Close connection
                    SqlConnection.Close()
                End Using


                Dim count As Integer = dsSupplier.Tables(0).Rows.Count

                Dim SupplierId As Integer
                Dim SupplierCode As String
                Dim SupplierName As String
                Dim SupplierTel As String
                Dim SupplierEmail As String
                Dim lastModifiedOn As Date

                ' Connect to PCS database
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    ' Open connection
                    SqlConnection.Open()


                    For Each rowSearch As DataRow In dsSupplier.Tables(0).Rows

                        Try
                            ' Values are held in String variables, so a DBNull in Telephone1 or
                            ' Email throws, and the row's Catch logs it and moves on to the next
                            ' row.
                            SupplierId = rowSearch("SupplierId")
                            SupplierCode = rowSearch("Code")
                            SupplierName = rowSearch("Name")
                            SupplierTel = rowSearch("Telephone1")
                            SupplierEmail = rowSearch("Email")
                            lastModifiedOn = rowSearch("LastModifiedOn")

                            ' With no wildcard characters, LIKE matches the code exactly, ignoring
                            ' case under DataTable defaults.
                            Dim SearchToUpdate() As DataRow = dsSearch.Tables(0).Select("fldSupplierCode LIKE '" & SupplierCode & "'")

                            If SearchToUpdate.Length = 0 Then
                                ' A new supplier is inserted with code, name, phone and email and
                                ' blank or default values elsewhere. A second call then sets
                                ' fldSupplierRefID, which Insert is not given.
                                clsPcsSupplier.Insert(SqlConnection, SupplierCode, SupplierName, "", "", "", SupplierTel, "",
                                              SupplierEmail, "", "", "", "", True, "", 0, False)
                                clsPcsSupplier.Update(SqlConnection, SupplierCode,
                                                   New SqlClient.SqlParameter("@fldSupplierRefID", SupplierId))

                            Else
                                ' An existing supplier gets its name, phone, email and reference
                                ' ID refreshed, and its other fields stay as PCS has them.
                                clsPcsSupplier.Update(SqlConnection, SupplierCode,
                                                     New SqlClient.SqlParameter("@fldSupplierName", SupplierName),
                                                     New SqlClient.SqlParameter("@fldSupplierTel", SupplierTel),
                                                     New SqlClient.SqlParameter("@fldSupplierEmail", SupplierEmail),
                                                     New SqlClient.SqlParameter("@fldSupplierRefID", SupplierId))


                            End If
                        Catch ex As Exception
                            Import_Suppliers = False
                            Log.LogError("Code: " & SupplierCode & "-" & ex.ToString)
                        End Try

                    Next
                    ' Close connection
                    SqlConnection.Close()

                End Using

                ' Connect to PCS database
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    ' Open connection
                    SqlConnection.Open()

                    ' As in Import_Products, the stored time is UTC now plus eight hours, while
                    ' the 30-day test above compares it with local Now on the next run.
                    Dim localTime = TimeZone.CurrentTimeZone().ToUniversalTime(DateTime.Now)
                    Dim syncTime As DateTime = localTime.AddHours(8)
                    ' Update config
                    clsPcsConfig.Update(SqlConnection, "LastSyncSybizSupplier",
                                        New SqlClient.SqlParameter("@fldConfigValue", syncTime))


                    ' Close connection
                    SqlConnection.Close()
                End Using
            Catch ex As Exception
                Import_Suppliers = False
                Log.LogError(ex.ToString())
            End Try
        End Function

        ''' <summary>
        ''' Brings purchase order lines from Script Purchase Order.txt into PCS orders and order
        ''' details. Only lines changed since LastSyncSybizPO that carry a product code are used. A
        ''' new order number gets a header through POHeader_Insert, with the supplier resolved by
        ''' fldSupplierRefID. An existing order has all its details flagged picked. Each line then
        ''' inserts or updates one detail with the outstanding quantity. Failures are caught per
        ''' line and set False, and the sync time advances at the end regardless.
        ''' </summary>
        Friend Shared Function Import_PurchaseOrders(strPCSConnectionString As String) As Boolean

            Try
                Dim strSybizConnectionString As String
                ' This variable holds the full path of the script file, not a folder.
                Dim strScriptesFolder As String = IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "Script Purchase Order.txt")
                Dim strSqlText As String

                If Not IO.File.Exists(strScriptesFolder) Then
                    Log.LogError("Missing script file - " & strScriptesFolder)
                    ' A missing script returns False, because the result is not set True until
                    ' after this check; later early exits, such as an empty connection string,
                    ' return True.
                    Exit Function
                End If
                Import_PurchaseOrders = True

                Dim strLastSyncSybizPO As String
                Dim dsSupplierXref As DataSet

                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        Exit Function
                    End If

                    strLastSyncSybizPO = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizPO", Now.AddYears(-1), "Last Sync Sybiz PO")

                    ' fldSupplierRefID holds the external SupplierId written by Import_Suppliers,
                    ' so suppliers must be imported before purchase orders can resolve them.
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT fldSupplierCode, fldSupplierName, fldSupplierRefID FROM Supplier", SqlConnection, Nothing)
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsSupplierXref = New DataSet

                        ' Fill DataSet  
                        da.Fill(dsSupplierXref, "Supplier")
                    End Using

                    SqlConnection.Close()
                End Using


                'Get PO data
                Dim dsPO As DataSet

                ' Connect to Sybiz database
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSybizConnectionString)
                    ' Open connection
                    SqlConnection.Open()
                    ' The script runs with no parameters; its LastModifiedOn column is filtered in
                    ' memory below.
                    strSqlText = My.Computer.FileSystem.ReadAllText(strScriptesFolder)

                    ' Create Sql command
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlText, SqlConnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsPO = New DataSet

                        ' Fill DataSet  
                        da.Fill(dsPO, "PO")

                    End Using

                    ' Close connection
                    SqlConnection.Close()
                End Using


                Dim count As Integer = dsPO.Tables(0).Rows.Count
                Dim PurchaseOrderNumber As String
                Dim PurchaseSupplierId As Integer
                Dim TransactionDate As Date
                Dim DeliveryDate As Date
                Dim Reference As String
                Dim Notes As String
                Dim LocationDescription As String
                Dim DetailProductKey As String
                Dim QuantityOrdered As Decimal
                Dim UnitCost As Decimal
                Dim OrderID As Guid
                Dim OrderDetailID As Guid
                Dim QuantityDelivered As Decimal
                Dim LastSyncPODateTime As Date
                Dim SupplierInvoiceCode As String


                ' Connect to PCS database
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    ' Open connection
                    SqlConnection.Open()
                    LastSyncPODateTime = Now

                    For Each rowPO As DataRow In dsPO.Tables(0).Rows
                        Try
                            ' Both values pass through CDate, so a line modified even one
                            ' millisecond before the stored sync time is skipped.
                            Dim dateComparePOResult As TimeSpan = CDate(rowPO("LastModifiedOn")) - CDate(strLastSyncSybizPO)
                            If dateComparePOResult.TotalMilliseconds < 0 Then
                                Continue For
                            End If

                            ' Lines without a product code are ignored entirely, header included,
                            ' so an order whose lines all lack a code is never created.
                            If Not rowPO("ProductCode") Is DBNull.Value Then

                                PurchaseOrderNumber = rowPO("PurchaseOrderNumber")
                                If (rowPO("LocationDescription") Is DBNull.Value) Then
                                    LocationDescription = ""
                                Else
                                    LocationDescription = rowPO("LocationDescription") 'LineSourceLocationDescription
                                End If


                                ' An empty Guid from GetID is taken to mean the order is not yet
                                ' in PCS.
                                OrderID = clsPCSOrder.GetID(SqlConnection, PurchaseOrderNumber, Nothing)
                                If OrderID = Nothing Then

                                    PurchaseSupplierId = rowPO("InvoiceSupplierId")
                                    ' If no PCS supplier has this reference ID,
                                    ' PurchaseSupplier(0) throws. The line is then logged and
                                    ' skipped, and its order is not created on this run.
                                    Dim PurchaseSupplier() As DataRow = dsSupplierXref.Tables(0).Select("fldSupplierRefID = " & PurchaseSupplierId)
                                    SupplierInvoiceCode = PurchaseSupplier(0).Item("fldSupplierCode")

                                    TransactionDate = rowPO("TransactionDate")
                                    ' TransactionDate, DeliveryDate and Reference must be
                                    ' non-null, because converting DBNull to Date or String
                                    ' throws. Of the header fields read here, only Notes tolerates
                                    ' null.
                                    DeliveryDate = rowPO("DeliveryDate")

                                    Reference = rowPO("Reference")


                                    Notes = ""
                                    If Not rowPO("Notes") Is DBNull.Value Then
                                        Notes = rowPO("Notes")
                                    End If

                                    ' POHeader_Insert returns Guid.Empty if its insert throws, and
                                    ' that value then flows into the detail lookup and insert
                                    ' below.
                                    OrderID = POHeader_Insert(SqlConnection, PurchaseOrderNumber, SupplierInvoiceCode, TransactionDate, DeliveryDate, Reference, Notes, LocationDescription)


                                Else
                                    ' For an order already in PCS, every one of its details is
                                    ' flagged picked each time one of its lines is processed,
                                    ' before that line's own detail is handled.
                                    Using SqlCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE OrderDetail" &
                                                                                                         " SET OrderDetailsItemPicked = 1" &
                                                                                                        " WHERE (OrderID LIKE @OrderID)", SqlConnection, Nothing)
                                        SqlCommand.Parameters.AddWithValue("@OrderID", OrderID)
                                        SqlCommand.ExecuteNonQuery()

                                    End Using

                                End If

                                'get sybiz stockID
                                DetailProductKey = rowPO("ProductCode")


                                'get change in onorder
                                QuantityOrdered = rowPO("QuantityOrdered") - rowPO("QuantityDelivered")

                                'get avg unit cost
                                UnitCost = rowPO("UnitCost")

                                ' QuantityOrdered above is the outstanding amount, ordered minus
                                ' delivered. For example, 10 ordered and 4 delivered gives 6,
                                ' which is what a new or updated detail carries.
                                OrderDetailID = clsPCSOrderDetail.GetID(SqlConnection, OrderID, DetailProductKey,
                                                                            QuantityDelivered)


                                ' A line with no existing detail is inserted with its unit cost.
                                ' An existing detail has its quantity replaced and the order
                                ' reopened by clearing the completed, inactive and exported flags.
                                If OrderDetailID = Nothing Then
                                    ' Create POItem
                                    POItem_Insert(SqlConnection, OrderID, DetailProductKey, QuantityOrdered, UnitCost)

                                Else
                                    clsPCSOrderDetail.Update(SqlConnection, OrderDetailID,
                                        QuantityOrdered,
                                        True)
                                    ' When the source gives no location, OrderShipTo1 is left as
                                    ' it is; otherwise it is overwritten with the location
                                    ' description.
                                    If String.IsNullOrEmpty(LocationDescription) Then 'no location specified in Sybiz to remove location
                                        clsPCSOrder.Update(SqlConnection, OrderID,
                                                       New SqlClient.SqlParameter("@OrderIsCompleted", False),
                                                       New SqlClient.SqlParameter("@OrderIsInactive", False),
                                                       New SqlClient.SqlParameter("@OrderIsExported", False))
                                    Else
                                        clsPCSOrder.Update(SqlConnection, OrderID,
                                                     New SqlClient.SqlParameter("@OrderIsCompleted", False),
                                                     New SqlClient.SqlParameter("@OrderIsInactive", False),
                                                     New SqlClient.SqlParameter("@OrderIsExported", False),
                                                     New SqlClient.SqlParameter("@OrderShipTo1", LocationDescription)
                                                     )


                                    End If


                                End If

                            End If

                        Catch ex As Exception
                            Import_PurchaseOrders = False
                            Log.LogError(ex.ToString)
                        End Try

                    Next
                    SqlConnection.Close()

                End Using

                ' Connect to PCS database
                Using SqlConnection_Update As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    ' Open connection
                    SqlConnection_Update.Open()

                    Dim localTime = TimeZone.CurrentTimeZone().ToUniversalTime(DateTime.Now)
                    ' The stored time is UTC now plus eight hours, and it is written even when
                    ' some lines failed.
                    Dim syncTime As DateTime = localTime.AddHours(8)
                    ' Update config
                    clsPcsConfig.Update(SqlConnection_Update, "LastSyncSybizPO",
                                        New SqlClient.SqlParameter("@fldConfigValue", syncTime))

                    SqlConnection_Update.Close()
                End Using

            Catch ex As Exception
                Import_PurchaseOrders = False
                Log.LogError(ex.ToString)
            End Try


        End Function
        ''' <summary>
        ''' Links PCS purchase order details to SMS sales orders. The B2B script lists purchase
        ''' order, sales order and product rows; each sales order number is resolved to an SMS ID,
        ''' which is written to SaleOrderID on every PCS detail with the same purchase order number
        ''' and product code. Returns False when the script is missing, the connection string is
        ''' empty or the script returns no rows. Exceptions are logged and also return False.
        ''' </summary>
        Friend Shared Function Update_PurchaseOrdersWithSalesOrder(strPCSConnectionString As String, strSMSConnectionString As String) As Boolean

            Try
                Dim strSybizConnectionString As String
                Dim strScriptesFolder As String = IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "Script B2B.txt")

                'Script : Find B2B Purchase order
                If Not IO.File.Exists(strScriptesFolder) Then
                    Log.LogError("Missing script file - " & strScriptesFolder)
                    Exit Function
                End If

                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()

                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If String.IsNullOrEmpty(strSybizConnectionString) Then
                        Exit Function
                    End If

                    SqlConnection.Close()
                End Using

                'Get PO data
                Dim dsB2B As DataSet
                ' Connect to Sybiz database
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSybizConnectionString)
                    ' Open connection
                    SqlConnection.Open()
                    ' The script runs with no parameters and must return PurchaseOrderNumber,
                    ' SalesOrderNumber and ProductCode.
                    Dim strSqlText As String = My.Computer.FileSystem.ReadAllText(strScriptesFolder)

                    ' Create Sql command
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlText, SqlConnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsB2B = New DataSet

                        ' Fill DataSet  
                        da.Fill(dsB2B, "tTransactions")

                    End Using

                    ' Close connection
                    SqlConnection.Close()
                End Using

                'add purchase order number to a list
                Dim strPurchaseOrderList As String = ""
                ' Builds a quoted, comma-separated IN list with embedded quotes doubled, so PO1
                ' and O'B become 'PO1', 'O''B'. A repeated number is simply listed twice, which IN
                ' accepts.
                For Each row As DataRow In dsB2B.Tables(0).Rows

                    If String.IsNullOrEmpty(strPurchaseOrderList) Then
                        strPurchaseOrderList = "'" & Replace(row("PurchaseOrderNumber").ToString(), "'", "''") & "'"
                    Else
                        strPurchaseOrderList += ", '" & Replace(row("PurchaseOrderNumber").ToString(), "'", "''") & "'"
                    End If

                Next
                ' No B2B rows means nothing to link, and the function returns False here.
                If String.IsNullOrEmpty(strPurchaseOrderList) Then
                    Exit Function
                End If

                'Get po detail to check is already updated or no sales order
                Dim dsOrderDetail As DataSet

                ' Before reading, every NULL SaleOrderID in OrderDetail is set to 0, across the
                ' whole table and not only these orders.
                Using SqlConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strPCSConnectionString)
                    'open connection
                    SqlConnection.Open()
                    'set default as 0 instead of null (new change cause issue)
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE OrderDetail SET SaleOrderID = 0 WHERE (SaleOrderID IS NULL)", SqlConnection, Nothing)
                        ' Execute Sql command
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Details for all listed purchase orders are loaded once, then matched in
                    ' memory for each B2B row.
                    Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [Order].OrderNumber, OrderDetail.OrderDetailID, OrderDetail.ProductCode, OrderDetail.SaleOrderID" +
                                                " FROM OrderDetail INNER JOIN" +
                                                            " [Order] ON OrderDetail.OrderID = [Order].OrderID" +
                                                " WHERE ([Order].OrderNumber IN (" & strPurchaseOrderList & "))" +
                                                " ORDER BY [Order].OrderNumber", SqlConnection, Nothing)
                        ' Create Sql DataAdapter
                        Dim da = New SqlClient.SqlDataAdapter(cmd)
                        ' Define DataSet
                        dsOrderDetail = New DataSet

                        ' Fill DataSet  
                        da.Fill(dsOrderDetail, "OrderDetail")
                    End Using

                    For Each rowB2B As DataRow In dsB2B.Tables(0).Rows

                        ' A DBNull in any of these three columns throws and ends the run with
                        ' False, after earlier rows were already updated.
                        Dim purchaseOrderNo As String = rowB2B("PurchaseOrderNumber")
                        Dim salesOrderNo As String = rowB2B("SalesOrderNumber")
                        Dim productCode As String = rowB2B("ProductCode")
                        ' The SMS lookup runs for every B2B row, even when rows repeat a sales
                        ' order, and its result is written unchanged.
                        Dim SalesOrderID As Long = Valtatia.Plugins.SMSWinForm.clsSMSOrders.GetID(strSMSConnectionString, salesOrderNo)

                        ' Purchase order number and product code are quoted here without doubling
                        ' apostrophes, unlike the IN list above, so neither may contain one.
                        Dim orderDetails() As DataRow = dsOrderDetail.Tables(0).Select("(OrderNumber = '" & purchaseOrderNo & "') AND (ProductCode = '" & productCode & "')")
                        ' Every matching detail gets the same SaleOrderID; when nothing matches,
                        ' the row changes nothing.
                        For iRow As Integer = 0 To orderDetails.Length - 1
                            Dim OrderDetailID As Guid = orderDetails(iRow).Item("OrderDetailID")


                            'insert saleorderID to detail
                            clsPCSOrderDetail.Update(SqlConnection, OrderDetailID,
                                                 New SqlClient.SqlParameter("@SaleOrderID", SalesOrderID)
                                                )
                        Next
                    Next

                    SqlConnection.Close()

                End Using

                Return True
            Catch ex As Exception
                Log.LogError(ex.ToString)
                Return False
            End Try


        End Function

        ''' <summary>
        ''' Creates a PCS order header for an imported purchase order with fixed defaults. These are
        ''' order type 1, zero total, FightOut and FightIn, all status flags False, exported-on set
        ''' to now, bill-to and ship-to from PCS config, and the reference prefixed with "Reference
        ''' - ". ShipTo1 carries the source location description. Returns the ID from
        ''' clsPCSOrder.Insert, or Guid.Empty after logging if anything throws.
        ''' </summary>
        Private Shared Function POHeader_Insert(ByVal SqlConnection As SqlClient.SqlConnection,
                                               ByVal strPurchaseOrderNumber As String,
                                               ByVal strSupplierCode As String,
                                               ByVal dtTransactionDate As Date,
                                               ByVal dtDeliveryDate As Date,
                               ByVal strReference As String,
                               ByVal strNotes As String,
                               ByVal strOrderShipTo1 As String) As Guid
            Dim OrderID As Guid
            Dim guidID = Guid.NewGuid
            Try

                Dim pcsOrderID As Guid = Nothing
                Dim pcsOrderCreatedOn As Date? = dtTransactionDate
                Dim pcsOrderReceiveDate As Date? = dtDeliveryDate
                ' Both the receive date and the complete date are set to the delivery date.
                Dim pcsOrderCompleteDate As Date? = dtDeliveryDate
                Dim pcsOrderTotal As Decimal? = 0
                Dim pcsOrderIsCompleted As Boolean? = False
                Dim pcsOrderNotes As String = strNotes
                Dim pcsOrderIsInactive As Boolean? = False
                Dim pcsOrderIsExported As Boolean? = False
                Dim pcsOrderExportedOn As Date? = Now()
                Dim pcsOrderIsFinalised As Boolean? = False
                Dim pcsOrderNumber As String = strPurchaseOrderNumber
                Dim pcsOrderType As String = 1
                ' These two config reads run on the caller's connection for every new order,
                ' inside the caller's loop.
                Dim pcsOrderBillTo As String = clsPcsConfig.GetValue(SqlConnection, "OrderBillTo")
                Dim pcsOrderShipTo As String = clsPcsConfig.GetValue(SqlConnection, "OrderShipTo")
                Dim pcsOrderFightOut As Decimal? = 0
                Dim pcsOrderFightIn As Decimal? = 0

                ' A source reference ABC123 is stored as "Reference - ABC123".
                Dim pcsOrderReference As String = "Reference - " & strReference
                Dim pcsOrderShipTo2 As String = ""
                Dim pcsOrderShipTo3 As String = "" 'destination
                Dim pcsOrderShipPrintName As Boolean? = False
                Dim pcsOrderRoutePointKm As Decimal? = 0
                Dim pcsOrderRoutePoint As Boolean? = False


                ' A fresh GUID is passed as the order GUID on every insert.
                Dim pcsOrderGUID As Guid = Guid.NewGuid()
                Dim pcsOrderFromAPI As Boolean? = False

                OrderID = clsPCSOrder.Insert(SqlConnection, pcsOrderCreatedOn, pcsOrderReceiveDate, pcsOrderCompleteDate,
                                           pcsOrderTotal, pcsOrderIsCompleted, pcsOrderNotes, pcsOrderIsInactive,
                                           pcsOrderIsExported, pcsOrderExportedOn, pcsOrderIsFinalised, strSupplierCode,
                                           pcsOrderNumber, pcsOrderType, pcsOrderBillTo, pcsOrderShipTo,
                                           pcsOrderFightOut, pcsOrderFightIn, pcsOrderReference, strOrderShipTo1,
                                           pcsOrderShipTo2, pcsOrderShipTo3, pcsOrderShipPrintName, pcsOrderRoutePointKm,
                                           pcsOrderRoutePoint, pcsOrderGUID, pcsOrderFromAPI, "", "")

            Catch ex As Exception
                Log.LogError(ex.ToString)
            End Try
            Return OrderID
        End Function

        ''' <summary>
        ''' Inserts one order detail for a purchase order line with its unit cost and outstanding
        ''' quantity, item ID "Each" and fixed flags. With no return type, the Guid from
        ''' clsPCSOrderDetail.Insert comes back as Object. If Insert throws, the exception is
        ''' swallowed without logging and Guid.Empty is returned.
        ''' </summary>
        Private Shared Function POItem_Insert(ByVal SqlConnection As SqlClient.SqlConnection,
                                              ByVal guidOrderID As Guid,
                                              ByVal strProductCode As String,
                                              ByVal decQuantity As Decimal, ByVal decUnitCost As Decimal)

            Dim guidID As Guid
            Try

                Dim pcsOrderDetailDisposed As Boolean? = False
                Dim pcsOrderPickType As Boolean? = True
                Dim pcsOrderDetailItemID As String = "Each"
                Dim pcsOrderDetailNotes As String = ""

                guidID = clsPCSOrderDetail.Insert(SqlConnection, guidOrderID, strProductCode, decUnitCost,
                               0, pcsOrderDetailNotes,
                               0, decQuantity, pcsOrderDetailItemID,
                               pcsOrderDetailDisposed, False, pcsOrderPickType,
                               Now, True, True, False, 1, False)

                ' Blocks the calling thread for 10 ms after every insert, so N new lines spend at
                ' least N × 10 ms here; for example, 500 lines add 5 seconds.
                System.Threading.Thread.Sleep(10)

            Catch ex As Exception
            End Try
            Return guidID
        End Function


    End Class
End Namespace
