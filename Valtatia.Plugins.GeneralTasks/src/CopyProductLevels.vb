Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging
Imports System.Data.SqlClient

<ScheduledTask2Attribute("Copy Product Levels")> _
Public Class CopyProductLevels
    Implements IScheduledTask2

    Public Function RunTaskAsync(ByVal dTriggerTimestamp As Date, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        Dim psServices = New PluginServices(pspServiceProvider)

        ' The trigger timestamp is logged because it sets both the pallet window in
        ' UpdatePalletInformation and the date stamped on every snapshot row.
        Log.LogDebug("Using date/time: " + dTriggerTimestamp.ToString("yyyy/MM/dd HH:mm:ss"))

        ' When this setting is false, the snapshot copies whatever levels are already stored in
        ' Product, and no pallet data is recalculated.
        If psServices.Config.DefaultStockUsePalletData Then
            ' Order matters. Pallet sold flags and totals are corrected first, product levels are
            ' then rebuilt from them, and the snapshot below reads those levels.
            UpdatePalletInformation(psServices, dTriggerTimestamp)
            UpdateProductLevelsFromPallet(psServices)
        End If

        Dim strSql As String
        Using sqlConn = New SqlClient.SqlConnection(psServices.DatabaseService.PcsConnectionString)
            ' One connection stays open for the whole snapshot loop, and the single command built
            ' below reuses it for every insert.
            sqlConn.Open()

            ' Inserts one level row per product, including products whose level is zero.
            Using dtProduct = Database.ExecuteDataTable(sqlConn, "SELECT * FROM PRODUCT")
                strSql = "INSERT INTO [ProductLevels] ([fldProductLevelsDate], [fldProductCode], [fldProductLevelsQty], [fldProductLevelsWeight]) " & _
                                 "VALUES(@fldProductLevelsDate, @fldProductCode, @fldProductLevelsQty, @fldProductLevelsWeight)"
                ' The command and its typed parameters are created once. Only the values change
                ' per product, so each product costs one insert round trip.
                Using sqlCmd = New SqlClient.SqlCommand(strSql, sqlConn)
                    sqlCmd.Parameters.Add(New SqlParameter("@fldProductLevelsDate", SqlDbType.DateTime))
                    sqlCmd.Parameters.Add(New SqlParameter("@fldProductCode", SqlDbType.NVarChar))
                    sqlCmd.Parameters.Add(New SqlParameter("@fldProductLevelsQty", SqlDbType.Int))
                    sqlCmd.Parameters.Add(New SqlParameter("@fldProductLevelsWeight", SqlDbType.Decimal))

                    ' No transaction wraps the inserts. If one insert fails partway, the rows
                    ' already inserted for this date stay in ProductLevels.
                    For Each drProduct As DataRow In dtProduct.Rows
                        ' Only the date part is stored, so rows from repeated runs on the same day
                        ' share one date.
                        sqlCmd.Parameters("@fldProductLevelsDate").Value = dTriggerTimestamp.Date
                        sqlCmd.Parameters("@fldProductCode").Value = drProduct("fldProductCode")
                        ' A product stored with level 12 and weight 240.5 yields a row with
                        ' quantity 12 and weight 240.5. A DBNull level is passed through and
                        ' stored as NULL.
                        sqlCmd.Parameters("@fldProductLevelsQty").Value = drProduct("fldProductLevel")
                        sqlCmd.Parameters("@fldProductLevelsWeight").Value = drProduct("fldProductLevelWeight")

                        sqlCmd.ExecuteNonQuery()
                    Next
                End Using
            End Using
            sqlConn.Close()
        End Using

        ' Nothing is awaited, so the work finishes before this completed task is returned. Any
        ' exception is thrown straight to the caller rather than carried by a task.
        Return Task.CompletedTask
    End Function

    '\Pallet Stock
    Private Sub UpdatePalletInformation(ByVal psServices As PluginServices, ByVal dtDate As Date)
        'Get All Pallets in Pallet Table
        Using dtPallets = Database.ExecuteDataTablePCS(psServices, "SELECT * FROM Pallet WHERE fldPalletDateTime >= @DateFrom AND fldPalletDateTime < @DateTo", _
                                                       Database.Param("@DateFrom", SqlDbType.DateTime, dtDate.Date.AddMonths(-18)), _
                                                       Database.Param("@DateTo", SqlDbType.DateTime, dtDate.Date.AddDays(1)))

            ' The window runs from midnight eighteen months before the trigger date up to, but not
            ' including, midnight after it. Each pallet in it is handled on its own connection by
            ' CheckPalletData.
            For Each drPallet As DataRow In dtPallets.Rows
                CheckPalletData(psServices, CLng(drPallet("fldPalletID")))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' CheckPalletData brings one pallet into line. It fixes the sold flags, the product code and
    ''' description, and the carton quantity and weight totals, using separate statements with no
    ''' transaction around them.
    ''' </summary>
    Private Sub CheckPalletData(ByVal psServices As PluginServices, ByVal lngPalletID As Long)
        Dim strSql As String
        Dim objReadValue As Object
        Using sqlConn = New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            ' The two NULL-clearing updates that follow cover whole tables, not just this pallet,
            ' so they run again for every pallet in the window.
            sqlConn.Open()
            'Set Null Sold to 0
            Database.ExecuteNonQuery(sqlConn, "UPDATE PalletDetails SET fldPalletCartonSold = 0 WHERE fldPalletCartonSold IS NULL")
            ' A NULL state would make the CBool below fail, so it is set to 0 first.
            Database.ExecuteNonQuery(sqlConn, "UPDATE Pallet SET fldPalletState = 0 WHERE fldPalletState IS NULL")

            'If pallet sold then set all cartons sold
            If CBool(Database.ExecuteScalar(sqlConn, "SELECT [fldPalletState] FROM [Pallet] WHERE [fldPalletID] = @fldPalletID", Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID))) Then
                ' Marking every carton sold makes the unsold count below zero. The pallet then
                ' takes the zero-total branch.
                Database.ExecuteNonQuery(sqlConn, "UPDATE PalletDetails SET fldPalletCartonSold = 1 WHERE fldPalletID = @fldPalletID", _
                                         Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID))
            End If

            'If pallet product code empty then set Product Code
            strSql = "SELECT t.[fldProductCode] FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON pd.[fldTransactionID] = t.[fldTransactionID] WHERE pd.[fldPalletID] = @fldPalletID GROUP BY t.[fldProductCode]"
            objReadValue = Database.ExecuteScalar(sqlConn, strSql, Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID))

            ' When the query gives no product code, the pallet's stored product code is left as it
            ' is.
            If objReadValue IsNot Nothing AndAlso Not TypeOf (objReadValue) Is DBNull Then
                strSql = "UPDATE Pallet SET fldPalletProductCode = @fldPalletProductCode WHERE fldPalletID = @fldPalletID"
                Database.ExecuteNonQuery(sqlConn, strSql, _
                                         Database.Param("@fldPalletProductCode", SqlDbType.NVarChar, objReadValue), _
                                         Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID))
            End If

            ' Convert.ToString turns a missing pallet product code into an empty string instead of
            ' failing, so the description lookup still runs.
            Dim strPalletProductCode As String = Convert.ToString(Database.ExecuteScalar(sqlConn, "SELECT [fldPalletProductCode] FROM [Pallet] WHERE [fldPalletID] = @fldPalletID", Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)))
            Dim strProductDescription As String = CStr(Database.ExecuteScalar(sqlConn, "SELECT [fldProductDescription] FROM [Product] WHERE [fldProductCode] = @fldProductCode", Database.Param("@fldProductCode", SqlDbType.NVarChar, strPalletProductCode)))
            ' When the description lookup yields Nothing, DBNull is sent instead, so a product
            ' code with no description clears the pallet's stored description.
            Database.ExecuteNonQuery(sqlConn, "UPDATE Pallet SET fldPalletProductDescription = @fldPalletProductDescription WHERE fldPalletID = @fldPalletID", _
                                         Database.Param("@fldPalletProductDescription", SqlDbType.NVarChar, If(CObj(strProductDescription), DBNull.Value)), _
                                         Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID))

            'Set EMPTY PALLET TO NOT SOLD
            strSql = "SELECT COUNT(*) FROM PalletDetails WHERE fldPalletCartonSold <> 1 AND fldPalletID = @fldPalletID"
            ' A pallet with no unsold cartons, including one with no detail rows, gets zero
            ' totals, state 1 and location 1. The snapshot queries then exclude it.
            If CInt(Database.ExecuteScalar(sqlConn, strSql, Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID))) = 0 Then
                strSql = "UPDATE Pallet SET fldPalletQuantity = 0, fldPalletWeight = 0, fldPalletState = 1, fldPalletLocationID = 1 WHERE fldPalletID = @fldPalletID"
                Database.ExecuteNonQuery(sqlConn, strSql, Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID))
            Else

                'Update Total weight and quantity of Pallet
                strSql = "SELECT SUM(t.fldTransactionNetWeight) AS TotalWeight, COUNT(pd.fldTransactionID) AS TotalCount FROM PalletDetails pd INNER JOIN [TRANSACTION] t ON pd.fldTransactionID = t.fldTransactionID WHERE pd.fldPalletCartonSold <> 1 AND pd.fldPalletID = @fldPalletID"
                ' The count check above counts unsold detail rows even when they have no
                ' transaction, but this query counts only rows that join a transaction. For
                ' example, unsold cartons of 10.0, 12.5 and 11.0 give quantity 3 and weight 33.5.
                Using dtPalletCarton = Database.ExecuteDataTable(sqlConn, strSql, Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID))
                    ' An aggregate without GROUP BY always returns one row. If no carton joins a
                    ' transaction, COUNT is 0 and SUM is NULL.
                    If dtPalletCarton.Rows.Count > 0 Then
                        strSql = "UPDATE Pallet SET fldPalletQuantity = @fldPalletQuantity , fldPalletWeight = @fldPalletWeight WHERE fldPalletID = @fldPalletID"
                        ' When SUM is NULL it is passed through as NULL, so the pallet gets
                        ' quantity 0 and a NULL weight.
                        Database.ExecuteNonQuery(sqlConn, strSql,
                                         Database.Param("@fldPalletQuantity", SqlDbType.Int, dtPalletCarton.Rows(0)("TotalCount")), _
                                         Database.Param("@fldPalletWeight", SqlDbType.Decimal, dtPalletCarton.Rows(0)("TotalWeight")), _
                                         Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID))
                    End If
                End Using
            End If
        End Using
    End Sub

    'Product Levels
    Private Sub UpdateProductLevelsFromPallet(ByVal psServices As PluginServices)
        ' UpdateProductLevelsFromPallet runs only after every pallet in the window has been
        ' checked, so it reads the corrected sold flags and states. Its query has no date filter,
        ' so it also counts unsold pallets older than eighteen months that were not rechecked.
        Dim strSql As String
        Using sqlConn = New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            sqlConn.Open()

            ' Zeroes every product first, because products with no unsold cartons on unsold
            ' pallets are absent from the grouped query and would otherwise keep old levels.
            Database.ExecuteNonQuery(sqlConn, "UPDATE Product SET fldProductLevel = 0, fldProductLevelWeight = 0")

            ' Cartons are grouped by the transaction's product code, not the pallet's stored
            ' product code.
            strSql = "SELECT dbo.Product.fldProductCode, dbo.Product.fldProductDescription, " & _
            "COUNT(dbo.PalletDetails.fldTransactionID) AS TotalCount, SUM(dbo.[TRANSACTION].fldTransactionNetWeight) AS TotalWeight " & _
            "FROM dbo.Pallet INNER JOIN " & _
            "dbo.PalletDetails ON dbo.Pallet.fldPalletID = dbo.PalletDetails.fldPalletID INNER JOIN " & _
            "dbo.[TRANSACTION] ON dbo.PalletDetails.fldTransactionID = dbo.[TRANSACTION].fldTransactionID INNER JOIN " & _
            "dbo.Product ON dbo.[TRANSACTION].fldProductCode = dbo.Product.fldProductCode " & _
            "WHERE (dbo.PalletDetails.fldPalletCartonSold <> 1) AND (dbo.Pallet.fldPalletState <> 1) " & _
            "GROUP BY dbo.Product.fldProductCode, dbo.Product.fldProductDescription"
            ' Each row is one product with its unsold carton count and net weight sum. For
            ' example, unsold cartons of 10 and 12 on one pallet plus one of 8 on another, all of
            ' the same product, give level 3 and weight 30.
            Using dtPalletCarton = Database.ExecuteDataTable(sqlConn, strSql)
                ' Products that appear in no grouped row keep the zero set by the reset above.
                strSql = "UPDATE Product SET fldProductLevel = @fldProductLevel, fldProductLevelWeight = @fldProductLevelWeight " & _
                    "WHERE fldProductCode = @fldProductCode"
                ' As in the snapshot, one command with typed parameters is reused for every
                ' product, and only the values are changed in the loop.
                Using sqlCmd = New SqlClient.SqlCommand(strSql, sqlConn)
                    sqlCmd.Parameters.Add(New SqlParameter("@fldProductLevel", SqlDbType.Int))
                    sqlCmd.Parameters.Add(New SqlParameter("@fldProductLevelWeight", SqlDbType.Decimal))
                    sqlCmd.Parameters.Add(New SqlParameter("@fldProductCode", SqlDbType.NVarChar))

                    ' No transaction covers the reset and these updates. A failure partway leaves
                    ' the remaining products at zero until the next successful run.
                    For Each drCartonRow As DataRow In dtPalletCarton.Rows
                        sqlCmd.Parameters("@fldProductLevel").Value = drCartonRow("TotalCount")
                        ' TotalWeight is a SUM over joined rows that always have a transaction, so
                        ' a NULL weight here can come only from NULL net weights on those
                        ' transactions.
                        sqlCmd.Parameters("@fldProductLevelWeight").Value = drCartonRow("TotalWeight")
                        sqlCmd.Parameters("@fldProductCode").Value = drCartonRow("fldProductCode")

                        ' A product code found in the grouped query always matches a Product row,
                        ' because the query joins through Product. Each update therefore changes
                        ' exactly that product's level and weight.
                        sqlCmd.ExecuteNonQuery()
                    Next
                End Using
            End Using
            sqlConn.Close()
        End Using
    End Sub
End Class
