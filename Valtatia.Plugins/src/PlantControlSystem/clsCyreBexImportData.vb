' Copies product, supplier and purchase-order data from a source database into the PCS database,
' and for products also into the SMS database. Each Friend import first opens the PCS database and
' reads the source connection string from config key ConnectionStringSybiz, leaving early when it
' is empty; most also read a last-sync timestamp there. Reads from the source happen on one
' connection and writes to PCS on separate ones. The product, supplier and purchase-order imports
' finish by writing a new last-sync time back to config. Purchase orders find suppliers through
' fldSupplierRefID, which Import_Suppliers fills in, so suppliers must be imported before orders.
Imports System.Data.SqlClient
Imports Valtatia.Logging

Namespace PlantControlSystem
    ''' <summary>
    ''' Holds only Shared methods and no fields, so there is no instance state; data moves between
    ''' steps in local DataSets and in the PCS config table.
    ''' </summary>
    Public Class clsCyreBexImportData

#Region "Methods"

#Region "Import From Sybiz"

        ''' <summary>
        ''' Reads product groups, products and barcodes changed since LastSyncSybizProduct, then
        ''' writes them to PCS and SMS in five separate guarded steps. A failing step logs its error
        ''' and sets the result to False, but the later steps still run and the sync timestamp is
        ''' still advanced. The result is True when the ConnectionStringSybiz config value is empty,
        ''' because it is set to True before that check.
        ''' </summary>
        Friend Shared Function Import_Products(strPCSConnectionString As String, strSMSConnectionString As String) As Boolean
            Try
                ' Set first so that an early Exit Function, or a run where every step succeeds,
                ' returns True.
                Import_Products = True
                Dim strSybizConnectionString As String
                Dim fldLastSyncSybizProduct As String
                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If Not String.IsNullOrEmpty(strSybizConnectionString) Then
                        ' The date one year before now is passed together with the key and a
                        ' label; the stored string is later parsed with CDate, so it must be in a
                        ' date format the current culture can read.
                        fldLastSyncSybizProduct = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizProduct", Now().AddYears(-1), "Last Sync Sybiz Product")
                        SqlConnection.Close()
                    Else
                        Exit Function
                    End If
                End Using

                Dim dsProductGrouping As DataSet
                Dim dsProduct As DataSet
                Dim dsBarcode As DataSet
                Dim dsSerial As DataSet
                Using SqlConnection As New SqlConnection(strSybizConnectionString)
                    SqlConnection.Open()
                    ' All four change queries take the same last-sync date, so they share one time
                    ' window.
                    dsProductGrouping = clsSybiz.Sybiz_Group_GetDataSet(SqlConnection, CDate(fldLastSyncSybizProduct))
                    dsProduct = clsSybiz.Sybiz_Product_GetDataSet(SqlConnection, CDate(fldLastSyncSybizProduct))
                    dsBarcode = clsSybiz.Sybiz_Barcode_GetDataSet(SqlConnection, CDate(fldLastSyncSybizProduct))
                    dsSerial = clsSybiz.Sybiz_Serial_GetDataSet(SqlConnection, CDate(fldLastSyncSybizProduct))
                    Dim dsLoc As DataSet = clsSybiz.Sybiz_ProductLocation_GetDataSet(SqlConnection)
                    SqlConnection.Close()
                End Using

                ' Groups are written before products, so product rows can refer to types that
                ' already exist in PCS.
                Try
                    Log.LogInfo("Product_Type_Insert")
                    clsSybiz.Product_Type_Insert(strPCSConnectionString, dsProductGrouping)
                Catch ex As Exception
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

                ' The same DataSets are reused for SMS, so PCS and SMS receive identical group and
                ' product rows from a single read.
                Try
                    Log.LogInfo("SMS_Product_Type_Insert")
                    clsSybiz.SMS_Product_Type_Insert(strSMSConnectionString, dsProductGrouping)
                Catch ex As Exception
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

                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    ' The last-sync time is the UTC time moved forward eight hours, not the
                    ' machine's local time; for example, 02:00 UTC is stored as 10:00. The next
                    ' run compares against this value through CDate.
                    Dim tmpDate As DateTime = TimeZone.CurrentTimeZone().ToUniversalTime(DateTime.Now)
                    Dim timeNow As DateTime = tmpDate.AddHours(8)
                    Dim SummaryParameters(0) As SqlParameter
                    SummaryParameters(0) = New SqlParameter("@fldConfigValue", timeNow)
                    ' Runs even when earlier steps set the result to False, so the next run's
                    ' window starts from now either way.
                    clsPcsConfig.Update(SqlConnection, "LastSyncSybizProduct", SummaryParameters)
                    SqlConnection.Close()
                End Using
            Catch ex As Exception

            End Try
        End Function

        Friend Shared Function Import_SerialNumbers(strPCSConnectionString As String)
            Try
                Dim strSybizConnectionString As String
                Dim fldLastSyncSybizProduct As String
                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If Not String.IsNullOrEmpty(strSybizConnectionString) Then
                        fldLastSyncSybizProduct = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizProduct", Now().AddYears(-1), "Last Sync Sybiz Product")
                        SqlConnection.Close()
                    Else
                        Exit Function
                    End If
                End Using


            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Uses the same source reads as Import_Products, but writes only product locations and
        ''' serial numbers to PCS. It never updates LastSyncSybizProduct, so its window starts from
        ''' whatever time the last Import_Products run stored. Each of its two write steps logs its
        ''' own failure and sets the result to False.
        ''' </summary>
        Friend Shared Function Import_Products_Details(strPCSConnectionString As String, strSMSConnectionString As String) As Boolean
            Try
                Import_Products_Details = True
                Dim strSybizConnectionString As String
                Dim fldLastSyncSybizProduct As String
                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If Not String.IsNullOrEmpty(strSybizConnectionString) Then
                        fldLastSyncSybizProduct = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizProduct", Now().AddYears(-1), "Last Sync Sybiz Product")
                        SqlConnection.Close()
                    Else
                        Exit Function
                    End If
                End Using

                Dim dsSerial As DataSet
                Dim dsLoc As DataSet
                Using SqlConnection As New SqlConnection(strSybizConnectionString)
                    SqlConnection.Open()
                    Dim dsProductGrouping As DataSet = clsSybiz.Sybiz_Group_GetDataSet(SqlConnection, CDate(fldLastSyncSybizProduct))
                    Dim dsProduct As DataSet = clsSybiz.Sybiz_Product_GetDataSet(SqlConnection, CDate(fldLastSyncSybizProduct))
                    Dim dsBarcode As DataSet = clsSybiz.Sybiz_Barcode_GetDataSet(SqlConnection, CDate(fldLastSyncSybizProduct))
                    dsSerial = clsSybiz.Sybiz_Serial_GetDataSet(SqlConnection, CDate(fldLastSyncSybizProduct))
                    ' The location read takes no date, so all locations are returned on each run,
                    ' unlike the date-filtered serial read above.
                    dsLoc = clsSybiz.Sybiz_ProductLocation_GetDataSet(SqlConnection)
                    SqlConnection.Close()
                End Using

                Try
                    Log.LogInfo("Product_Location")
                    clsSybiz.Product_Location(strPCSConnectionString, dsLoc)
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
        ''' Replaces the whole PCS ProductLocation table with bin locations from the source. Each
        ''' source row's LocationDescription is matched to a PCS pallet location by description.
        ''' Unlike the other imports, it returns False when ConnectionStringSybiz is empty, because
        ''' no result has been assigned before Exit Function.
        ''' </summary>
        Friend Shared Function Import_Products_BinNo(strPCSConnectionString As String, strSMSConnectionString As String) As Boolean
            Try
                Dim strSybizConnectionString As String
                Dim dsLocation As DataSet
                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If Not String.IsNullOrEmpty(strSybizConnectionString) Then
                    Else
                        Exit Function
                    End If

                    ' The full PalletLocation table is loaded into memory so that each source row
                    ' can be matched with DataTable.Select instead of a database query.
                    Using SqlCommand As SqlCommand = SqlCommandFactory.Create("SELECT fldPalletLocationID, fldPalletLocationDescription, fldPalletLocationActive, fldPalletLocationLabel FROM PalletLocation", SqlConnection, Nothing)
                        Dim SqlAdapter As New SqlDataAdapter(SqlCommand)
                        dsLocation = New DataSet
                        SqlAdapter.Fill(dsLocation, "PalletLocation")
                    End Using
                    SqlConnection.Close()
                End Using

                Dim dsLoc As DataSet
                Using SqlConnection As New SqlConnection(strSybizConnectionString)
                    SqlConnection.Open()

                    dsLoc = clsSybiz.Sybiz_ProductBinNo_GetDataSet(SqlConnection)

                    SqlConnection.Close()
                End Using

                Dim fldPalletLocationID As Integer
                ' The rows returned by Sybiz_ProductBinNo_GetDataSet must already have
                ' fldPalletLocationID and fldProductLocationActive columns, because matched rows
                ' are written into them in place.
                For Each row As DataRow In dsLoc.Tables(0).Rows
                    Dim fldPalletLocationDescription As String = CStr(row("LocationDescription"))
                    ' Single quotes are doubled for the DataTable filter syntax; for example, the
                    ' description O'Neil becomes the filter 'O''Neil'. Only the first match is
                    ' used when several pallet locations share a description.
                    Dim matchingRows As DataRow() = dsLocation.Tables(0).Select("fldPalletLocationDescription = '" & fldPalletLocationDescription.Replace("'", "''") & "'")
                    ' Rows with no matching description keep whatever values those two columns
                    ' already held from the source.
                    If matchingRows.Length > 0 Then
                        fldPalletLocationID = CInt(matchingRows(0)("fldPalletLocationID"))
                        row("fldPalletLocationID") = fldPalletLocationID
                        row("fldProductLocationActive") = True
                    End If
                Next

                ' Added empty so that the table's column set lines up with ProductLocation; every
                ' column is mapped by its own name below.
                dsLoc.Tables(0).Columns.Add("fldProductLocationID", GetType(Long))

                ' Removed after matching, because it was only needed for the lookup and would
                ' otherwise be mapped to a destination column of the same name.
                dsLoc.Tables(0).Columns.Remove("LocationDescription")

                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()

                    ' The table is emptied before the copy, so the load is a full replacement
                    ' rather than a merge.
                    Using SqlCommand As SqlCommand = SqlCommandFactory.Create("TRUNCATE TABLE ProductLocation", SqlConnection, Nothing)
                        SqlCommand.ExecuteNonQuery()
                    End Using

                    Using bulkCopy As New SqlBulkCopy(SqlConnection)
                        bulkCopy.DestinationTableName = "ProductLocation"

                        ' Mapping is by name, so every column left in the DataTable must exist in
                        ' ProductLocation with the same name, in any order.
                        For Each col As DataColumn In dsLoc.Tables(0).Columns
                            bulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(col.ColumnName, col.ColumnName))
                        Next

                        ' A bulk-copy error is only logged here, so the method still reaches
                        ' Return True after the table has been truncated.
                        Try
                            bulkCopy.WriteToServer(dsLoc.Tables(0))
                        Catch ex As Exception
                            Log.LogError("bulkCopy : " & ex.ToString())
                        End Try
                    End Using
                    SqlConnection.Close()
                End Using
                Return True
            Catch ex As Exception
                Log.LogError(ex.ToString())
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Upserts suppliers into PCS by supplier code and records each source SupplierId in
        ''' fldSupplierRefID, which Import_PurchaseOrders later uses for lookups. A row that fails
        ''' is logged with its code and skipped, and the result becomes False. LastSyncSybizSupplier
        ''' is advanced at the end even when some rows failed.
        ''' </summary>
        Friend Shared Function Import_Suppliers(strPCSConnectionString As String) As Boolean
            Try
                Import_Suppliers = True
                Dim strSybizConnectionString As String
                Dim strQuery As String
                Dim dsSybiz As DataSet
                Dim dsClearPath As DataSet
                Dim fldLastSyncSybizSupplier As String
                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If Not String.IsNullOrEmpty(strSybizConnectionString) Then
                        fldLastSyncSybizSupplier = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizSupplier", Now().AddYears(-1), "Last Sync Sybiz Supplier")
                        ' All existing PCS suppliers are loaded once, before the loop, and used to
                        ' decide between insert and update.
                        strQuery = "SELECT * FROM Supplier"
                        Using SqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, SqlConnection, Nothing)
                            Dim SqlAdapter As New SqlDataAdapter(SqlCommand)
                            dsClearPath = New DataSet
                            SqlAdapter.Fill(dsClearPath, "Supplier")
                        End Using
                        SqlConnection.Close()
                    Else
                        Exit Function
                    End If
                End Using
                Using SqlConnection As New SqlConnection(strSybizConnectionString)
                    SqlConnection.Open()
                    Dim dtLastSyncSybizSupplier As DateTime = CDate(fldLastSyncSybizSupplier)
                    ' The sync mode is chosen from the age of the last sync. For example, a last
                    ' sync 45 days ago gives TotalDays 45, which is over 30, so all active
                    ' suppliers are fetched. A last sync 2 days ago fetches only suppliers
                    ' modified in that window.
                    Dim ts As TimeSpan = Now() - dtLastSyncSybizSupplier
                    If ts.TotalDays > 30 Then
                        strQuery = "SELECT SupplierId, Code, Name, LastModifiedOn, IsActive, " & _
                                "TaxNumber, Website, Notes, Telephone1, Fax, Email " & _
                                "FROM cr.Supplier " & _
                                "WHERE (IsActive = 1)"
                    Else
                        ' The window runs from 00:00:00 on the last-sync day to 23:59:59 today, so
                        ' whole days are covered and suppliers changed earlier on the last-sync
                        ' day are fetched again. This branch does not filter on IsActive.
                        strQuery = "SELECT SupplierId, Code, Name, LastModifiedOn, IsActive, " & _
                               "TaxNumber, Website, Notes, Telephone1, Fax, Email " & _
                               "FROM cr.Supplier " & _
                               "WHERE (LastModifiedOn BETWEEN CONVERT(DATETIME, '" & Format(CDate(fldLastSyncSybizSupplier), "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd") & " 23:59:59', 102))"
                    End If
                    Using SqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, SqlConnection, Nothing)
                        Dim SqlAdapter As New SqlDataAdapter(SqlCommand)
                        dsSybiz = New DataSet
                        SqlAdapter.Fill(dsSybiz, "PO")
                    End Using
                    SqlConnection.Close()
                End Using
                If dsSybiz.Tables(0).Rows.Count = 0 Then
                End If
                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    Dim fldSupplierCode As String
                    For Each row As DataRow In dsSybiz.Tables(0).Rows
                        Try
                            ' Each field is converted implicitly. A DBNull in Telephone1, Email or
                            ' another of these columns throws, and the catch below then logs and
                            ' skips the whole row.
                            Dim fldSupplierRefID As Integer = row("SupplierId")
                            fldSupplierCode = row("Code")
                            Dim fldSupplierName As String = row("Name")
                            Dim fldSupplierTel As String = row("Telephone1")
                            Dim fldSupplierEmail As String = row("Email")
                            Dim fldSupplierLastModifiedOn As DateTime = row("LastModifiedOn")
                            ' LIKE with the code escaped for quotes. Characters that DataTable
                            ' filters treat as wildcards, such as * or %, in a code can match
                            ' other codes.
                            Dim rowSupplier As DataRow() = dsClearPath.Tables(0).Select("fldSupplierCode LIKE '" & fldSupplierCode.Replace("'", "''") & "'")
                            If rowSupplier.Length = 0 Then
                                ' Insert takes no ref id, so a second call right after it stores
                                ' the source SupplierId on the new row.
                                clsPcsSupplier.Insert(SqlConnection, fldSupplierCode, fldSupplierName, "", "", "", fldSupplierTel, "", fldSupplierEmail, "", "", "", "", True, "", 0, False)
                                Dim SupplierParameters(0) As SqlParameter
                                SupplierParameters(0) = New SqlParameter("@fldSupplierRefID", fldSupplierRefID)
                                clsPcsSupplier.Update(SqlConnection, fldSupplierCode, SupplierParameters)
                            Else
                                ' Only name, telephone, email and ref id are refreshed for
                                ' existing suppliers; the other PCS fields are left as they are.
                                Dim SupplierParameters(3) As SqlParameter
                                SupplierParameters(0) = New SqlParameter("@fldSupplierName", fldSupplierName)
                                SupplierParameters(1) = New SqlParameter("@fldSupplierTel", fldSupplierTel)
                                SupplierParameters(2) = New SqlParameter("@fldSupplierEmail", fldSupplierEmail)
                                SupplierParameters(3) = New SqlParameter("@fldSupplierRefID", fldSupplierRefID)
                                clsPcsSupplier.Update(SqlConnection, fldSupplierCode, SupplierParameters)
                            End If
                        Catch ex As Exception
                            Import_Suppliers = False
                            Log.LogError("Code: " & fldSupplierCode & "-" & ex.ToString)
                        End Try

                    Next
                    SqlConnection.Close()
                End Using
                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    Dim tmpDate As DateTime = TimeZone.CurrentTimeZone().ToUniversalTime(DateTime.Now)
                    Dim timeNow As DateTime = tmpDate.AddHours(8)
                    Dim SummaryParameters(0) As SqlParameter
                    SummaryParameters(0) = New SqlParameter("@fldConfigValue", timeNow)
                    clsPcsConfig.Update(SqlConnection, "LastSyncSybizSupplier", SummaryParameters)
                    SqlConnection.Close()
                End Using
            Catch ex As Exception
                Import_Suppliers = False
                Log.LogError(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Brings every outstanding purchase-order line from the source into PCS orders and order
        ''' details, creating an order header the first time its number is seen. Each line is
        ''' processed on its own: a failing line is logged, sets the result to False, and the loop
        ''' moves on. LastSyncSybizPO is advanced at the end.
        ''' </summary>
        Friend Shared Function Import_PurchaseOrders(strPCSConnectionString As String) As Boolean
            Dim strSybizConnectionString As String
            Try
                Import_PurchaseOrders = True
                Dim dsSupplier As DataSet
                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    strSybizConnectionString = clsPcsConfig.GetValue(SqlConnection, "ConnectionStringSybiz")
                    If Not String.IsNullOrEmpty(strSybizConnectionString) Then
                        Dim fldLastSyncSybizPO As String = clsPcsConfig.GetValue(SqlConnection, "LastSyncSybizPO", Now().AddYears(-1), "Last Sync Sybiz PO")
                    Else
                        Exit Function
                    End If

                    ' Loaded so that the source's numeric supplier id can be turned into a PCS
                    ' supplier code without a query per line.
                    Dim strQuery As String = "SELECT fldSupplierCode, " & _
                                             "fldSupplierName, " & _
                                             "fldSupplierRefID " & _
                                             "FROM Supplier"
                    Using SqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, SqlConnection, Nothing)
                        Dim SqlAdapter As New SqlDataAdapter(SqlCommand)
                        dsSupplier = New DataSet
                        SqlAdapter.Fill(dsSupplier, "Supplier")
                    End Using
                    SqlConnection.Close()
                End Using
                Dim dsSybiz As DataSet
                Using SqlConnection As New SqlConnection(strSybizConnectionString)
                    SqlConnection.Open()
                    ' Only lines still outstanding are fetched, with no date filter, so every run
                    ' re-reads all open lines. The ordering keeps each order's lines together, so
                    ' its header is created on its first line.
                    Dim strQuery As String = "SELECT PO.PurchaseOrderId, " & _
                                            "PO.PurchaseOrderNumber, " & _
                                            "PO.InvoiceSupplierId, " & _
                                            "PO.OrderSupplierId, " & _
                                            "PO.TransactionDate, " & _
                                            "PO.DeliveryDate, " & _
                                            "PO.Reference, " & _
                                            "PO.LocationCode, " & _
                                            "PO.LocationDescription, " & _
                                            "PO.Notes, " & _
                                            "PO.Total, " & _
                                            "PO.CreatedBy, " & _
                                            "PO.CreatedOn, " & _
                                            "PO.LastModifiedOn, " & _
                                            "POL.PurchaseOrderLineId, " & _
                                            "POL.ProductId, " & _
                                            "POL.ProductCode, " & _
                                            "POL.Description, " & _
                                            "POL.LocationCode, " & _
                                            "POL.LocationDescription, " & _
                                            "POL.QuantityOrdered, " & _
                                            "POL.QuantityDelivered, " & _
                                            "POL.QuantityInvoiced, " & _
                                            "POL.UnitCost, " & _
                                            "POL.UnitCostIncl, " & _
                                            "POL.Tax, " & _
                                            "POL.Total, " & _
                                            "POL.IsLineOutstanding, " & _
                                            "POL.[LineNo] " & _
                                            "FROM CR.PurchaseOrderExpanded PO INNER JOIN CR.PurchaseOrderLineExpanded POL ON PO.PurchaseOrderId = POL.PurchaseOrderId " & _
                                            "WHERE (POL.IsLineOutstanding = 1) " & _
                                            "ORDER BY PO.PurchaseOrderId, POL.PurchaseOrderLineId"
                    Using SqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, SqlConnection, Nothing)
                        Dim SqlAdapter As New SqlDataAdapter(SqlCommand)
                        dsSybiz = New DataSet
                        SqlAdapter.Fill(dsSybiz, "PO")
                    End Using
                    SqlConnection.Close()
                End Using
                If dsSybiz.Tables(0).Rows.Count = 0 Then
                End If
                Dim strPurchaseOrderNumber As String
                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    Dim today As DateTime = Now()
                    For Each row As DataRow In dsSybiz.Tables(0).Rows
                        Try
                            ' Lines without a product code are skipped entirely.
                            If row("ProductCode") IsNot DBNull.Value Then
                                strPurchaseOrderNumber = row.Item("PurchaseOrderNumber")
                                ' A Nothing Guid in VB is Guid.Empty, so an empty result from
                                ' GetID means the order number is not yet in PCS.
                                Dim strPurchaseOrderID As Guid = clsPCSOrder.GetID(SqlConnection, strPurchaseOrderNumber, Nothing)
                                If strPurchaseOrderID = Nothing Then
                                    Dim fldSupplierId As Integer = row("InvoiceSupplierId")
                                    ' Requires a PCS supplier whose fldSupplierRefID equals
                                    ' InvoiceSupplierId. With no match, Select returns an empty
                                    ' array, indexing it throws, and the line is logged and
                                    ' skipped.
                                    Dim strSupplierCode As String = dsSupplier.Tables(0).Select("fldSupplierRefID = " & fldSupplierId)(0)("fldSupplierCode")
                                    Dim fldTransactionDate As DateTime = row("TransactionDate")
                                    Dim fldDeliveryDate As DateTime = row("DeliveryDate")
                                    Dim fldReference As String = row("Reference")
                                    Dim fldNotes As String = ""
                                    If row("Notes") IsNot DBNull.Value Then
                                        fldNotes = row("Notes")
                                    End If
                                    strPurchaseOrderID = POHeader_Insert(SqlConnection, strPurchaseOrderNumber, strSupplierCode, fldTransactionDate, fldDeliveryDate, fldReference, fldNotes)
                                Else
                                    ' Runs for every line of an order that already exists,
                                    ' including an order created on an earlier line of this same
                                    ' run. It marks all of that order's detail rows as picked
                                    ' before the current line is written.
                                    Using SqlCommand As SqlCommand = SqlCommandFactory.Create("UPDATE OrderDetail SET OrderDetailsItemPicked = 1 WHERE (OrderID LIKE @OrderID)", SqlConnection, Nothing)
                                        SqlCommand.Parameters.AddWithValue("@OrderID", strPurchaseOrderID)
                                        SqlCommand.ExecuteNonQuery()
                                    End Using
                                End If
                                Dim strProductCode As String = row("ProductCode")
                                ' The quantity still to arrive is ordered minus delivered; for
                                ' example, 10 ordered and 4 delivered gives 6.
                                Dim decQuantity As Decimal = row("QuantityOrdered") - row("QuantityDelivered")
                                Dim decUnitCost As Decimal = row("UnitCost")
                                ' Details are matched by order and product code, so two source
                                ' lines with the same product on one order both land on one PCS
                                ' detail, and the later line's quantity wins.
                                Dim strOrderDetailId As Guid = clsPCSOrderDetail.GetID(SqlConnection, strPurchaseOrderID, strProductCode, Nothing)
                                If strOrderDetailId = Nothing Then
                                    POItem_Insert(SqlConnection, strPurchaseOrderID, strProductCode, decQuantity, decUnitCost)
                                Else
                                    ' The True flag is passed with the new remaining quantity.
                                    clsPCSOrderDetail.Update(SqlConnection, strOrderDetailId, decQuantity, True)
                                End If
                            End If
                        Catch ex As Exception
                            Import_PurchaseOrders = False
                            Log.LogError(ex.ToString)
                        End Try
                    Next
                    SqlConnection.Close()
                End Using
                Using SqlConnection As New SqlConnection(strPCSConnectionString)
                    SqlConnection.Open()
                    Dim tmpDate As DateTime = TimeZone.CurrentTimeZone().ToUniversalTime(DateTime.Now)
                    Dim timeNow As DateTime = tmpDate.AddHours(8)
                    Dim SummaryParameters(0) As SqlParameter
                    SummaryParameters(0) = New SqlParameter("@fldConfigValue", timeNow)
                    clsPcsConfig.Update(SqlConnection, "LastSyncSybizPO", SummaryParameters)
                    SqlConnection.Close()
                End Using
            Catch ex As Exception
                Import_PurchaseOrders = False
                Log.LogError(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Builds a PCS order header from one source purchase order and returns the Guid that
        ''' clsPCSOrder.Insert returns. The dispatch-by date comes from the transaction date, both
        ''' delivery dates come from the source delivery date, and bill-to and ship-to come from the
        ''' PCS config keys OrderBillTo and OrderShipTo. On any exception it logs the error and
        ''' returns Guid.Empty.
        ''' </summary>
        Private Shared Function POHeader_Insert(ByVal SqlConnection As SqlConnection, ByVal strPurchaseOrderNumber As String, ByVal strSupplierCode As String, ByVal dtTransactionDate As DateTime, ByVal dtDeliveryDate As DateTime, ByVal strReference As String, ByVal strNotes As String) As Guid
            Dim OrderID As Guid = System.Guid.NewGuid
            Try
                ' Sets the return value to Guid.Empty, so a failure in the Try block returns an
                ' empty Guid.
                POHeader_Insert = Nothing
                Dim fldOrderDispatchByDate As DateTime = dtTransactionDate
                Dim fldOrderDeliveryDate As DateTime = dtDeliveryDate
                Dim fldOrderEstimatedDeliveryDate As DateTime = dtDeliveryDate
                ' Nothing assigned to a Decimal is 0, so mark-up, freight, tax rate and tax all go
                ' in as zero.
                Dim fldOrderMarkUp As Decimal = Nothing
                Dim fldOrderLessUp As Boolean = False
                Dim fldOrderNotes As String = strNotes
                Dim fldOrderPickInformation As Boolean = False
                Dim fldOrderDeliveryInformation As Boolean = False
                Dim fldOrderDateCreated As DateTime = Now()
                Dim fldOrderDateUpdated As Boolean = False
                Dim fldOrderNo As String = strPurchaseOrderNumber
                ' The integer 1 is converted to the string "1".
                Dim fldOrderSuppliesNo As String = 1
                Dim fldOrderBillTo As String = clsPcsConfig.GetValue(SqlConnection, "OrderBillTo")
                Dim fldOrderShipTo As String = clsPcsConfig.GetValue(SqlConnection, "OrderShipTo")
                Dim fldOrderFreight As Decimal = Nothing
                Dim fldOrderTaxRate As Decimal = Nothing
                ' The source reference is kept only inside the comments text, with a "Reference -
                ' " prefix.
                Dim fldOrderComments As String = "Reference - " & strReference
                Dim fldOrderFinancial As String = ""
                Dim fldOrderSpecial As String = ""
                Dim fldOrderMiscellaneous As String = ""
                Dim bln As Boolean = False
                Dim fldOrderTax5 As Decimal = Nothing
                Dim fldOrderUpdated As Boolean = False
                ' A fresh Guid replaces the one made at declaration, and this one is passed to
                ' Insert.
                OrderID = System.Guid.NewGuid
                Dim blnFlag As Boolean = False
                POHeader_Insert = clsPCSOrder.Insert(SqlConnection,
                                                   fldOrderDispatchByDate,
                                                   fldOrderDeliveryDate,
                                                   fldOrderEstimatedDeliveryDate,
                                                   fldOrderMarkUp,
                                                   fldOrderLessUp,
                                                   fldOrderNotes,
                                                   fldOrderPickInformation,
                                                   fldOrderDeliveryInformation,
                                                   fldOrderDateCreated,
                                                   fldOrderDateUpdated,
                                                   strSupplierCode,
                                                   fldOrderNo,
                                                   fldOrderSuppliesNo,
                                                   fldOrderBillTo,
                                                   fldOrderShipTo,
                                                   fldOrderFreight,
                                                   fldOrderTaxRate,
                                                   fldOrderComments,
                                                   fldOrderFinancial,
                                                   fldOrderSpecial,
                                                   fldOrderMiscellaneous,
                                                   bln,
                                                   fldOrderTax5,
                                                   fldOrderUpdated,
                                                   OrderID,
                                                   blnFlag,
                                                   "",
                                                   "")
            Catch ex As Exception
                Log.LogError(ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Adds one detail line to a PCS order. The unit of measure is always "Each", and the flag
        ''' and numeric arguments are fixed, apart from the unit cost and quantity. It is declared
        ''' without a return type, so it returns an Object: whatever clsPCSOrderDetail.Insert gives
        ''' back, or Nothing when an exception occurs.
        ''' </summary>
        Private Shared Function POItem_Insert(ByVal SqlConnection As SqlConnection, ByVal guidOrderID As Guid, ByVal strProductCode As String, ByVal decQuantity As Decimal, ByVal decUnitCost As Decimal)
            Try
                Dim bln As Boolean = False
                Dim fldExpired As Boolean = True
                Dim fldUnitOfMeasure As String = "Each"
                Dim fldLineNotes As String = ""
                POItem_Insert = clsPCSOrderDetail.Insert(SqlConnection,
                                        guidOrderID,
                                        strProductCode,
                                        decUnitCost,
                                        0D,
                                        fldLineNotes,
                                        0D,
                                        decQuantity,
                                        fldUnitOfMeasure,
                                        bln,
                                        True,
                                        fldExpired,
                                        Now(),
                                        True,
                                        True,
                                        False,
                                        1D,
                                        False)
                ' Pauses about 10 milliseconds after each inserted line, so a run that inserts 500
                ' lines spends about 5 seconds waiting here.
                System.Threading.Thread.Sleep(10)
            Catch ex As Exception

            End Try
        End Function

#End Region

#End Region

    End Class
End Namespace
