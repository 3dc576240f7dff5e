' Reads and writes the Product table through ad hoc SQL, on connections that are either opened
' here from a connection string or supplied already built by the caller. UpdateLevel rebuilds
' stock levels in three stages: two bulk UPDATEs from unsold TRANSACTION rows, then a pass over
' each product through UpdateLevelFromTransaction, which writes its totals back through the
' generic Update routine. The other methods are single-purpose lookups, row and table loaders, and
' a full-column Insert, and they share no state. Reader-based lookups need an open connection,
' while SqlDataAdapter.Fill opens and closes a closed connection itself. The sync and level
' routines log and swallow failures, the loaders, Update and Insert rewrap them as
' ApplicationException, and the scalar lookups let them propagate.
Option Compare Text

Imports System.Data.SqlClient
Imports Valtatia.Logging

Namespace PlantControlSystem
''' <summary>
''' Holds only Shared Friend members and no fields, so it is a stateless set of routines that can be
''' called only from inside this assembly and never needs an instance.
''' </summary>
Public Class clsPCSProduct
    ''' <summary>
    ''' Copies prices across databases and returns the number of rows the UPDATE touched. Because
    ''' the function has its own Try, a failure is logged and the Integer default of 0 is returned,
    ''' which looks the same to the caller as a run where no PLU codes matched.
    ''' </summary>
    Friend Shared Function PCSSMSSync(ByVal strConnectionSMS As String) As Integer
        Try
            ' The three-part name FL_PCS.dbo.Product reads from another database on the same SQL
            ' Server instance, so the login behind strConnectionSMS needs read access there. Each
            ' local Product whose ProductPLUCode equals a remote fldProductCode gets PriceLvl1 set
            ' to that remote fldProductPrice. If two remote rows share a code, SQL Server's UPDATE
            ' ... FROM uses one of them without saying which.
            Dim strMSSQL As String = "UPDATE Product SET PriceLvl1 = PCSProduct.fldProductPrice FROM Product INNER JOIN (SELECT fldProductCode, fldProductPrice FROM FL_PCS.dbo.Product AS Product_1) AS PCSProduct ON Product.ProductPLUCode = PCSProduct.fldProductCode"

            ' The connection is opened here and owned by this method; the Using block disposes it
            ' even when ExecuteNonQuery throws, before the Catch runs.
            Using SMS_Connection As New SqlConnection(strConnectionSMS)
                SMS_Connection.Open()
                Using SMS_Command As SqlCommand = SqlCommandFactory.Create(strMSSQL, SMS_Connection, Nothing)
                    ' Assigning to the function name sets the return value without leaving the
                    ' method; ExecuteNonQuery gives the count of rows the UPDATE affected.
                    PCSSMSSync = SMS_Command.ExecuteNonQuery
                End Using
                SMS_Connection.Close()
            End Using
        Catch ex As Exception
            ' After this log entry control falls out of the function, and because PCSSMSSync was
            ' never assigned on this path, the caller receives 0.
            Log.LogError("PCSSMSSync: " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Recomputes fldProductLevel and fldProductLevelWeight from unsold transactions in three
    ''' independent stages, each in its own Try and on its own connection, so a failure in one stage
    ''' is logged and the next stage still runs. The return value is the row count of the last bulk
    ''' UPDATE that succeeded, or 0 if neither did; the per-product stage does not change it.
    ''' </summary>
    Friend Shared Function UpdateLevel(ByVal strConnection As String) As Integer
        Dim strSQL As String
        Try
            ' Handles products with fldProductPiecesDependent = 0: the level is the number of
            ' unsold transaction rows with a non-NULL fldTransactionPieces (COUNT ignores NULLs),
            ' and the weight is the sum of their net weights. For example, two unsold rows
            ' carrying 3 and 5 pieces and 10.0 and 12.5 net weight give level 2 and weight 22.5.
            ' Products with no unsold rows drop out of the inner join and keep their old values
            ' here.
            strSQL = "UPDATE PRODUCT SET fldProductLevel = derivedtbl_1.Pieces, fldProductLevelWeight = derivedtbl_1.Weight FROM PRODUCT INNER JOIN (SELECT [TRANSACTION].fldProductCode, COUNT([TRANSACTION].fldTransactionPieces) AS Pieces, SUM([TRANSACTION].fldTransactionNetWeight) AS Weight FROM [TRANSACTION] INNER JOIN PRODUCT AS PRODUCT_1 ON [TRANSACTION].fldProductCode = PRODUCT_1.fldProductCode WHERE ([TRANSACTION].fldTransactionSold = 0) And (PRODUCT_1.fldProductPiecesDependent = 0) GROUP BY [TRANSACTION].fldProductCode) AS derivedtbl_1 ON PRODUCT.fldProductCode = derivedtbl_1.fldProductCode"

            ' Each stage opens a fresh connection from the same string, so the two bulk updates
            ' are not in one transaction; if the second fails, products of the first kind are
            ' already updated.
            Using sqlConn As New SqlConnection(strConnection)
                sqlConn.Open()
                Using tproductCommand As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    ' This count becomes the function result unless the second stage succeeds and
                    ' overwrites it.
                    UpdateLevel = tproductCommand.ExecuteNonQuery
                End Using
                sqlConn.Close()
            End Using
        Catch ex As Exception
            ' The Qty, Wgt and Product prefixes tell the three stages apart in the log.
            Log.LogError("Qty: " & ex.ToString)
        End Try
        Try
            ' The same update for fldProductPiecesDependent = 1, except that the level is SUM of
            ' pieces rather than a row count. With the same two rows, 3 and 5 pieces and 10.0 and
            ' 12.5 net weight, this gives level 8 and weight 22.5. Products whose flag is NULL
            ' match neither = 0 nor = 1 and are skipped by both bulk stages.
            strSQL = "UPDATE PRODUCT SET fldProductLevel = derivedtbl_1.Pieces, fldProductLevelWeight = derivedtbl_1.Weight FROM PRODUCT INNER JOIN (SELECT [TRANSACTION].fldProductCode, SUM([TRANSACTION].fldTransactionPieces) AS Pieces, SUM([TRANSACTION].fldTransactionNetWeight) AS Weight FROM [TRANSACTION] INNER JOIN PRODUCT AS PRODUCT_1 ON [TRANSACTION].fldProductCode = PRODUCT_1.fldProductCode WHERE ([TRANSACTION].fldTransactionSold = 0) And (PRODUCT_1.fldProductPiecesDependent = 1) GROUP BY [TRANSACTION].fldProductCode) AS derivedtbl_1 ON PRODUCT.fldProductCode = derivedtbl_1.fldProductCode"

            Using sqlConn As New SqlConnection(strConnection)
                sqlConn.Open()
                Using tproductCommand As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    ' Overwrites the first stage's count, so after a clean run the caller sees
                    ' only the rows touched by this second statement.
                    UpdateLevel = tproductCommand.ExecuteNonQuery
                End Using
                sqlConn.Close()
            End Using
        Catch ex As Exception
            Log.LogError("Wgt: " & ex.ToString)
        End Try
        ' Recalculates each selected product on its own. Unlike the bulk stages, this also covers
        ' products that have no unsold transactions: UpdateLevelFromTransaction then finds no rows
        ' and writes 0 for both level and weight, clearing values the inner joins above leave
        ' untouched.
        Try
            Using sqlConn As New SqlConnection(strConnection)
                sqlConn.Open()

                ' The value read for LevelIncludeNonTraceable is upper-cased and compared to
                ' "TRUE". Under Option Compare Text at the top of the file the = comparison is
                ' already case-insensitive, so "true", "True" and "TRUE" all select every active
                ' product. Any other value, including an empty one, falls to the traceable-only
                ' query.
                If UCase(clsPcsConfig.GetValue(sqlConn, "LevelIncludeNonTraceable")) = "TRUE" Then
                    ' Selects all active products, whether or not they have a ProductAdditional
                    ' row.
                    strSQL = "SELECT fldProductCode FROM Product WHERE (fldProductActive = 1)"
                Else
                    ' Limits the pass to active products flagged ProductTraceble = 1. The inner
                    ' join also leaves out products with no ProductAdditional row at all, so those
                    ' keep whatever level the bulk stages gave them.
                    strSQL = "SELECT Product.fldProductCode FROM Product INNER JOIN ProductAdditional ON Product.fldProductCode = ProductAdditional.ProductCode WHERE (Product.fldProductActive = 1) And (ProductAdditional.ProductTraceble = 1)"
                End If

                ' The product codes are buffered into a DataSet before the loop starts. That frees
                ' the connection before UpdateLevelFromTransaction runs its own reader and UPDATE
                ' on the same sqlConn, because a plain SqlConnection allows only one open reader
                ' at a time.
                Dim myData As DataSet
                Using productCommand As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    Dim productAdapter As New SqlDataAdapter(productCommand)
                    myData = New DataSet()
                    productAdapter.Fill(myData, "Product")
                End Using

                'Goes through each product row 
                Dim intCurrent As Integer = 0
                Dim strCode As String
                ' Tables(0) is the "Product" table filled above; an empty result simply skips the
                ' loop.
                For Each Rows As DataRow In myData.Tables(0).Rows
                    ' Each product gets its own Try, so a bad row is logged and the loop moves on
                    ' to the next code instead of abandoning the whole pass.
                    Try
                        ' A NULL fldProductCode cannot be converted to String by CType, so it
                        ' raises an exception here that the inner Catch logs.
                        strCode = CType(Rows("fldProductCode"), String)
                        ' The Boolean result is ignored. UpdateLevelFromTransaction catches and
                        ' logs its own errors and returns False instead of throwing, so the inner
                        ' Catch mainly sees failures from reading the row.
                        UpdateLevelFromTransaction(sqlConn, strCode)
                        intCurrent = intCurrent + 1
                    Catch ex As Exception
                        Log.LogError(ex.ToString)
                    End Try
                Next
                sqlConn.Close()
            End Using
        Catch ex As Exception
            ' Reached if opening the connection, reading the config value or filling the product
            ' list fails, in which case no product is recalculated in this stage.
            Log.LogError("Product: " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Sums one product's unsold transactions and writes the results to fldProductLevel and
    ''' fldProductLevelWeight through Update, using the caller's open connection. It returns True
    ''' once the write has been issued and False after logging any exception. A product with no
    ''' matching unsold rows, or one that is inactive, is written with level 0 and weight 0.
    ''' </summary>
    Friend Shared Function UpdateLevelFromTransaction(ByVal SqlConnection As SqlConnection, _
                                                        ByVal strProductCode As String) As Boolean
        Try
            Dim intQty As Integer = 0
            Dim decWgt As Decimal = 0
            ' Groups unsold transactions of active products by code together with the product's
            ' flags, and the HAVING clause keeps only the requested code. Both SUM and COUNT of
            ' pieces are returned so the reader can choose per product. fldProductValue,
            ' fldProductLevel and fldProductLevelWeight are selected but not read below.
            Using tproductCommand As SqlCommand = SqlCommandFactory.Create("SELECT [TRANSACTION].fldProductCode, SUM([TRANSACTION].fldTransactionPieces) AS SumQty, COUNT([TRANSACTION].fldTransactionPieces) AS CountQty, SUM([TRANSACTION].fldTransactionNetWeight) AS Wgt, Product.fldProductPiecesDependent, Product.fldProductValue, Product.fldProductLevel, Product.fldProductLevelWeight FROM [TRANSACTION] INNER JOIN Product ON [TRANSACTION].fldProductCode = Product.fldProductCode WHERE ([TRANSACTION].fldTransactionSold = 0) And (Product.fldProductActive = 1) GROUP BY [TRANSACTION].fldProductCode, Product.fldProductPiecesDependent, Product.fldProductValue, Product.fldProductLevel, Product.fldProductLevelWeight HAVING ([TRANSACTION].fldProductCode = @fldProductCode)", SqlConnection, Nothing)
                ' AddWithValue infers an NVarChar parameter from the String argument; a Nothing
                ' code leaves the parameter without a value, and the command then fails and is
                ' logged.
                tproductCommand.Parameters.AddWithValue("@fldProductCode", strProductCode)
                Using reader As SqlDataReader = tproductCommand.ExecuteReader
                    ' One row per code is expected, because the product columns in the GROUP BY
                    ' come from a single Product row as long as fldProductCode is unique there. If
                    ' more rows came back, the last one read would decide the values.
                    Do While reader.Read
                        ' Pieces-dependent products count the pieces recorded on each transaction,
                        ' and the others count transactions. For rows carrying 3 and 5 pieces this
                        ' gives 8 or 2. A NULL flag, or a NULL SumQty when every pieces value is
                        ' NULL, makes the conversion throw, and the method logs the error and
                        ' returns False without writing anything.
                        If CBool(reader("fldProductPiecesDependent")) = True Then
                            intQty = CInt(reader("SumQty"))
                        Else
                            intQty = CInt(reader("CountQty"))
                        End If
                        ' SUM returns NULL when every net weight is NULL, and in that case the
                        ' weight stays at 0 instead of failing the conversion.
                        If reader("Wgt") IsNot DBNull.Value Then
                            decWgt = CDec(reader("Wgt"))
                        End If
                    Loop
                    reader.Close()
                End Using
            End Using

            ' New SqlParameter objects are built on every call because a SqlParameter can belong
            ' to only one command's collection. Update turns these two into "[fldProductLevel] =
            ' @fldProductLevel, [fldProductLevelWeight] = @fldProductLevelWeight" for this code;
            ' an Integer level of 8 and a weight of 22.5 are sent with types inferred from the
            ' values.
            clsPCSProduct.Update(SqlConnection, _
                                 strProductCode, _
                                 New SqlParameter("@fldProductLevel", intQty), _
                                 New SqlParameter("@fldProductLevelWeight", decWgt))
            ' Set only after Update returns; Update rethrows any failure as ApplicationException,
            ' which the Catch below turns into False.
            UpdateLevelFromTransaction = True
        Catch ex As Exception
            UpdateLevelFromTransaction = False
            Log.LogError(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns a table named "Product" holding the codes of products that have no PRODUCTEXPIRY
    ''' row, ordered by code; if every product has one, the table has no rows.
    ''' </summary>
    Friend Shared Function GetProductNoExpiryData(ByVal scConnection As SqlConnection) As DataTable
        GetProductNoExpiryData = New DataTable("Product")
        Try
            ' The LEFT OUTER JOIN with an IS NULL test on the right-hand key keeps only Product
            ' rows with no matching expiry row.
            Using productCommand As SqlCommand = SqlCommandFactory.Create("SELECT PRODUCT.fldProductCode FROM PRODUCT LEFT OUTER JOIN PRODUCTEXPIRY  ON PRODUCT.fldProductCode =PRODUCTEXPIRY.fldProductCode  WHERE PRODUCTEXPIRY.fldProductCode Is NULL ORDER BY Product.fldProductCode", scConnection, Nothing)
                Using productAdapter As SqlDataAdapter = New SqlDataAdapter(productCommand)
                    ' Fill adds the fldProductCode column to the empty table on first use, and
                    ' opens and closes scConnection itself if the caller passed it closed.
                    productAdapter.Fill(GetProductNoExpiryData)
                End Using
            End Using
        Catch ex As Exception
            ' The original exception is kept as InnerException, and its message is copied into the
            ' new text for the log.
            Throw New ApplicationException("clsPCSProduct.GetProductNoExpiryData: Error retrieving data from table ""Product"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns fldProductFixWeight for the code, or 0 when no row matches or the value is NULL.
    ''' There is no Try, so SQL or conversion errors reach the caller, and the connection must
    ''' already be open for ExecuteReader.
    ''' </summary>
    Friend Shared Function GetFixWgt(ByVal SqlConnection As SqlConnection, ByVal strProductcode As String) As Decimal
        GetFixWgt = 0
        Using tproductCommand As SqlCommand = SqlCommandFactory.Create("SELECT fldProductFixWeight FROM Product WHERE (fldProductCode = @fldProductCode)", SqlConnection, Nothing)
            tproductCommand.Parameters.AddWithValue("@fldProductCode", strProductcode)
            Using reader As SqlDataReader = tproductCommand.ExecuteReader
                ' If several rows share the code, the last non-NULL value read is returned.
                Do While reader.Read
                    If reader(0) IsNot DBNull.Value Then
                        GetFixWgt = CType(reader(0), Decimal)
                    End If
                Loop
                reader.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns fldProductPieces for the code by the same steps as GetFixWgt: 0 for a missing row or
    ''' a NULL value, and errors propagate. The connection must already be open.
    ''' </summary>
    Friend Shared Function GetPieces(ByVal SqlConnection As SqlConnection, ByVal strProductcode As String) As Integer
        GetPieces = 0
        Using tproductCommand As SqlCommand = SqlCommandFactory.Create("SELECT fldProductPieces FROM Product WHERE (fldProductCode = @fldProductCode)", SqlConnection, Nothing)
            tproductCommand.Parameters.AddWithValue("@fldProductCode", strProductcode)
            Dim reader As SqlDataReader = tproductCommand.ExecuteReader
            Do While reader.Read
                If reader(0) IsNot DBNull.Value Then
                    GetPieces = CType(reader(0), Integer)
                End If
            Loop
            reader.Close()
        End Using
    End Function

    ''' <summary>
    ''' Resolves an alternate barcode to the product's main fldProductEANBarcode through
    ''' ProductBarcodes, returning "" when the alternate code is unknown or the main barcode is
    ''' NULL. The argument is matched against fldProductAltBarcodes, not against Product's own
    ''' barcode column.
    ''' </summary>
    Friend Shared Function GetProductBarcode(ByVal SQLConnection As SqlConnection, ByVal strEANBarcode As String) As String
        GetProductBarcode = ""
        ' Joins ProductBarcodes to Product on the product code; if one alternate barcode is linked
        ' to several products, the last row read decides the result.
        Using tproductCommand As SqlCommand = SqlCommandFactory.Create("SELECT Product.fldProductEANBarcode FROM ProductBarcodes INNER JOIN Product ON ProductBarcodes.fldProductCode = Product.fldProductCode WHERE (ProductBarcodes.fldProductAltBarcodes = @fldProductAltBarcodes)", SQLConnection, Nothing)
            tproductCommand.Parameters.AddWithValue("@fldProductAltBarcodes", strEANBarcode)
            Using reader As SqlDataReader = tproductCommand.ExecuteReader()
                Do While reader.Read
                    If reader(0) IsNot DBNull.Value Then
                        GetProductBarcode = CStr(reader(0))
                    End If
                Loop
                reader.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when at least one Product row has exactly this code. Whether "abc" matches "ABC"
    ''' depends on the column's collation on the server, not on Option Compare Text, which affects
    ''' only Visual Basic comparisons.
    ''' </summary>
    Friend Shared Function CheckProductExisting(ByVal cnn As SqlConnection, ByVal strProductCode As String) As Boolean
        CheckProductExisting = False
        Using tproductCommand As SqlCommand = SqlCommandFactory.Create("SELECT fldProductCode FROM Product WHERE (fldProductCode = @fldProductCode)", cnn, Nothing)
            tproductCommand.Parameters.AddWithValue("@fldProductCode", strProductCode)
            Using reader As SqlDataReader = tproductCommand.ExecuteReader
                ' The loop body only sets a flag, so finding any row is enough; no data from the
                ' row is read.
                Do While reader.Read
                    CheckProductExisting = True
                Loop
                reader.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when some Product row's fldProductEANBarcode equals the given string. Insert sends that
    ''' column as BigInt, so the comparison relies on the server converting between the string and
    ''' the column's type.
    ''' </summary>
    Friend Shared Function CheckProductEANCode(ByVal cnn As SqlConnection, ByVal strProductEAN As String) As Boolean
        CheckProductEANCode = False
        Using tproductCommand As SqlCommand = SqlCommandFactory.Create("SELECT fldProductEANBarcode FROM Product WHERE (fldProductEANBarcode = @fldProductEANBarcode)", cnn, Nothing)
            tproductCommand.Parameters.AddWithValue("@fldProductEANBarcode", strProductEAN)
            Using reader As SqlDataReader = tproductCommand.ExecuteReader
                Do While reader.Read
                    CheckProductEANCode = True
                Loop
                reader.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Loads all listed Product columns into a DataSet table named "Product", filtered by the
    ''' caller's parameters. Each parameter's name without the "@" is used as a column name, and its
    ''' value is the filter value. With no parameters every row is returned.
    ''' </summary>
    Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, _
                ByVal ParamArray aspParams() As SqlParameter) As DataSet
        Try
            Dim sSQL As String
            Dim lstWhere As New List(Of String)

            ' An explicit column list, so the table layout stays fixed even if Product gains
            ' columns; it matches the lists in GetDataTableByPLUCode and GetDataSet.
            sSQL = "SELECT [fldProductCode], [fldProductEANBarcode], [fldProductGeneralStatement], [fldProductDescription], [fldProductFixWeight], [fldProductMinWeight], [fldProductMaxWeight], [fldProductMSAGrade], [fldProductHungStyle], [fldMSAGrillGradeID], [fldMSACornGradeID], [fldMSARoastGradeID], [fldMSAStirFryGradeID], [fldMSASlowCookGradeID], [fldMSAThinSliceGradeID], [fldProductActive], [fldProductEnterPieces], [fldProductPrice], [fldProductUseExpiry], [fldProductTareWeight], [fldProductTypeID], [fldProductTax], [fldProductWeightBase], [fldSpecieCode], [fldProductPackage], [fldProductGrade], [fldProductAccountingCode], [fldProductMinLevel], [fldProductValue], [fldProductLevel], [fldProductPieces], [fldProductLevelWeight], [fldProductMaxLevel2], [fldProductLastWarning], [fldProductTriger], [fldProductLastPrint], [fldProductLevelDays2], [fldProductLevelDays], [fldProductMaxLevel], [fldProductMinLevel2], [fldProductCounter], [fldProductShelfSize], [fldProductPicked], [fldProductLocationID], [fldProductCustCode], [fldProductNonInventory], [fldProductPackets], [fldProductPacked], [fldProductNutritionAllergens], [fldProductNutritionIngredients], [fldProductNutritionPotassium], [fldProductNutritionSodium], [fldProductNutritionSugars], [fldProductNutritionCarbTotal], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionProtein], [fldProductNutritionEnergy], [fldProductNutritionSize], [fldProductNutritionServes], [fldProductCategoryID], [fldProductPackedWeight], [fldMSAShabuShabuGradeID], [fldMSAYakinikuGradeID], [fldProductFrozen], [fldProductExport], [fldProductWarningDays], [fldProductHideReplenishment], [fldPriceRetailPrice10], [fldPriceRetailPrice9], [fldPriceRetailPrice8], [fldPriceRetailPrice7], [fldProductPiecesDependent], [fldProductRetailReadyFixWeight], [fldProductPickedTargetWeight], [fldProductPickedTarget], [fldProductRetailReadyPackage], [fldProductRetailReadyDescription], [fldPriceRetailPrice6], [fldPriceRetailPrice5], [fldPriceRetailPrice4], [fldPriceRetailPrice3], [fldPriceRetailPrice2], [fldPriceRetailPrice1], [fldPriceRetailCost], [ProductIsSynch] FROM [Product]"

            For Each spParam As SqlParameter In aspParams
                ' The name becomes both a column and a placeholder, so a name without "@" could
                ' not be bound. The exception thrown here is caught below and wrapped again, so
                ' callers find it as the InnerException.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                                   spParam.ParameterName)
                End If
                ' String values are matched with LIKE, so callers can pass SQL wildcards: a
                ' parameter named @fldProductDescription with the value "BEEF%" yields
                ' "[fldProductDescription] LIKE @fldProductDescription" and matches every
                ' description starting with BEEF. A string without wildcards behaves as equality,
                ' while other value types always use =.
                If TypeOf spParam.Value Is String Then
                    lstWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
                Else
                    lstWhere.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                End If
            Next

            ' Conditions are joined with AND, so each extra parameter narrows the result; with
            ' none, no WHERE clause is added.
            If lstWhere.Count > 0 Then
                sSQL &= " WHERE " & Join(lstWhere.ToArray, " AND ")
            End If

            Using productCommand As SqlCommand = SqlCommandFactory.Create(sSQL, scConnection, Nothing)
                ' The caller's SqlParameter objects are added to this command as they are, so they
                ' cannot already belong to another command and must be created fresh for each
                ' call.
                productCommand.Parameters.AddRange(aspParams)
                Using productAdapter As SqlDataAdapter = _
                 New SqlDataAdapter(productCommand)
                    GetDataSetLike = New DataSet()
                    productAdapter.Fill(GetDataSetLike, "Product")
                End Using
            End Using
        Catch ex As Exception
            ' Wraps any failure, including a missing-"@" name or a column name that does not
            ' exist, in one ApplicationException that keeps the original as InnerException.
            Throw New ApplicationException("clsPCSProduct.GetDataSet: Error retrieving data from table ""Product"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a table named "Product" with the listed columns for the product whose code equals
    ''' strProductCode exactly, and no rows for an unknown code. It is the only method here that
    ''' passes a caller-supplied transaction to SqlCommandFactory.Create; the rest pass Nothing.
    ''' </summary>
    Friend Shared Function GetDataTableByPLUCode(ByVal scConnection As SqlConnection, _
                    ByVal strProductCode As String, _
                    Optional stTransaction As SqlTransaction = Nothing) As DataTable
        Try
            ' The optional stTransaction lets callers read inside their own open transaction on
            ' scConnection; when it is omitted the value Nothing is passed on, as in every other
            ' query here.
            Using productCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldProductCode], [fldProductEANBarcode], [fldProductGeneralStatement], [fldProductDescription], [fldProductFixWeight], [fldProductMinWeight], [fldProductMaxWeight] , [fldProductMSAGrade], [fldProductHungStyle], [fldMSAGrillGradeID], [fldMSACornGradeID], [fldMSARoastGradeID], [fldMSAStirFryGradeID], [fldMSASlowCookGradeID], [fldMSAThinSliceGradeID] , [fldProductActive], [fldProductEnterPieces], [fldProductPrice], [fldProductUseExpiry], [fldProductTareWeight], [fldProductTypeID], [fldProductTax], [fldProductWeightBase], [fldSpecieCode], [fldProductPackage], [fldProductGrade], [fldProductAccountingCode], [fldProductMinLevel], [fldProductValue], [fldProductLevel], [fldProductPieces], [fldProductLevelWeight], [fldProductMaxLevel2], [fldProductLastWarning], [fldProductTriger], [fldProductLastPrint], [fldProductLevelDays2], [fldProductLevelDays], [fldProductMaxLevel], [fldProductMinLevel2], [fldProductCounter], [fldProductShelfSize], [fldProductPicked], [fldProductLocationID], [fldProductCustCode], [fldProductNonInventory], [fldProductPackets], [fldProductPacked], [fldProductNutritionAllergens], [fldProductNutritionIngredients], [fldProductNutritionPotassium], [fldProductNutritionSodium], [fldProductNutritionSugars], [fldProductNutritionCarbTotal], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionProtein], [fldProductNutritionEnergy], [fldProductNutritionSize], [fldProductNutritionServes], [fldProductCategoryID], [fldProductPackedWeight], [fldMSAShabuShabuGradeID], [fldMSAYakinikuGradeID], [fldProductFrozen], [fldProductExport], [fldProductWarningDays], [fldProductHideReplenishment], [fldPriceRetailPrice10], [fldPriceRetailPrice9], [fldPriceRetailPrice8], [fldPriceRetailPrice7], [fldProductPiecesDependent], [fldProductRetailReadyFixWeight], [fldProductPickedTargetWeight], [fldProductPickedTarget], [fldProductRetailReadyPackage], [fldProductRetailReadyDescription], [fldPriceRetailPrice6], [fldPriceRetailPrice5], [fldPriceRetailPrice4], [fldPriceRetailPrice3], [fldPriceRetailPrice2], [fldPriceRetailPrice1], [fldPriceRetailCost], [ProductIsSynch] FROM [Product] WHERE fldProductCode=@fldProductCode", scConnection, stTransaction)
                productCommand.Parameters.Add(New SqlParameter("@fldProductCode", _
                    strProductCode))
                Using productAdapter As SqlDataAdapter = _
                 New SqlDataAdapter(productCommand)
                    GetDataTableByPLUCode = New DataTable("Product")
                    ' A closed connection is opened and closed again by Fill, but if stTransaction
                    ' is supplied the connection is already open because that transaction depends
                    ' on it.
                    productAdapter.Fill(GetDataTableByPLUCode)
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsPCSProduct.GetDataTableByPLUCode: Error retrieving data from table ""Product"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns ProductPrice2 for a code, or 0 when nothing matches or the value is NULL. The code
    ''' is matched with LIKE, so "%" and "_" in it act as wildcards and can match several products,
    ''' in which case the last non-NULL price read wins.
    ''' </summary>
    Friend Shared Function GetPrice2(ByVal SqlConnection As SqlConnection, ByVal strProductCode As String) As Decimal
        GetPrice2 = 0
        Using tproductCommand As SqlCommand = SqlCommandFactory.Create("Select ProductPrice2 FROM Product WHERE (fldProductCode Like @fldProductCode)", SqlConnection, Nothing)
            tproductCommand.Parameters.AddWithValue("@fldProductCode", strProductCode)
            Dim reader As SqlDataReader = tproductCommand.ExecuteReader
            Do While reader.Read
                If reader(0) IsNot DBNull.Value Then
                    GetPrice2 = CType(reader(0), Decimal)
                End If
            Loop
            reader.Close()
        End Using
    End Function

    ''' <summary>
    ''' Updates named columns of one Product row, identified by strfldProductCode. Each parameter's
    ''' name, without "@", is used as the column to set and its value as the new value. A code that
    ''' matches no row updates nothing and raises no error.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, _
            ByVal strfldProductCode As String, _
            ByVal ParamArray aspParams() As SqlParameter)
        Dim lstUpdate As New List(Of String)
        Try
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                ' TrimStart removes only leading "@" characters, so "@fldProductLevel" becomes
                ' "[fldProductLevel] = @fldProductLevel" and the placeholder stays bound to the
                ' same parameter.
                lstUpdate.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
            Next
            ' The SET list is joined with commas in the order the parameters were passed. With no
            ' parameters it is empty, the resulting "SET  WHERE" is rejected by the server, and
            ' the caller gets an ApplicationException.
            Using productCommand As SqlCommand = SqlCommandFactory.Create("UPDATE [Product] SET " & _
                                    String.Join(", ", lstUpdate.ToArray) & _
                                    " WHERE [fldProductCode] = @fldProductCode", scConnection, Nothing)
                ' The key parameter is added before the caller's parameters. SqlClient binds
                ' text-command parameters by name, so order does not matter, but a caller
                ' parameter also named @fldProductCode would clash with this one.
                productCommand.Parameters.Add(New SqlParameter("@fldProductCode", strfldProductCode))
                productCommand.Parameters.AddRange(aspParams)
                ' The number of affected rows is discarded, so callers cannot tell whether the
                ' code existed.
                productCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Covers both the missing-"@" check and server errors, with the original exception
            ' kept as InnerException.
            Throw New ApplicationException("clsPCSProduct.Update: Error updating record in table ""Product"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one Product row with every listed column. Each nullable argument that is Nothing is
    ''' stored as NULL, and each value argument is stored as given. The column list, VALUES list and
    ''' parameters share the same names, so a new column must be added in all three places and as a
    ''' new argument.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal strfldProductCode As String, ByVal lngfldProductEANBarcode As Int64, ByVal strfldProductGeneralStatement As String, ByVal strfldProductDescription As String, ByVal decfldProductFixWeight As Decimal?, ByVal decfldProductMinWeight As Decimal?, ByVal decfldProductMaxWeight As Decimal?, ByVal shtfldProductMSAGrade As Int16?, ByVal strfldProductHungStyle As String, ByVal lngfldMSAGrillGradeID As Int64, ByVal lngfldMSACornGradeID As Int64, ByVal lngfldMSARoastGradeID As Int64, ByVal lngfldMSAStirFryGradeID As Int64, ByVal lngfldMSASlowCookGradeID As Int64, ByVal lngfldMSAThinSliceGradeID As Int64, ByVal blnfldProductActive As Boolean?, ByVal blnfldProductEnterPieces As Boolean, ByVal decfldProductPrice As Decimal?, ByVal blnfldProductUseExpiry As Boolean, ByVal decfldProductTareWeight As Decimal?, ByVal intfldProductTypeID As Int32?, ByVal blnfldProductTax As Boolean?, ByVal blnfldProductWeightBase As Boolean?, ByVal shtfldSpecieCode As Int16?, ByVal strfldProductPackage As String, ByVal strfldProductGrade As String, ByVal strfldProductAccountingCode As String, ByVal decfldProductMinLevel As Decimal?, ByVal decfldProductValue As Decimal?, ByVal decfldProductLevel As Decimal?, ByVal intfldProductPieces As Int32?, ByVal decfldProductLevelWeight As Decimal?, ByVal decfldProductMaxLevel2 As Decimal?, ByVal dtfldProductLastWarning As Date?, ByVal blnfldProductTriger As Boolean?, ByVal dtfldProductLastPrint As Date?, ByVal strfldProductLevelDays2 As String, ByVal strfldProductLevelDays As String, ByVal decfldProductMaxLevel As Decimal?, ByVal decfldProductMinLevel2 As Decimal?, ByVal blnfldProductCounter As Boolean?, ByVal intfldProductShelfSize As Int32?, ByVal intfldProductPicked As Int32?, ByVal lngfldProductLocationID As Int64?, ByVal strfldProductCustCode As String, ByVal blnfldProductNonInventory As Boolean?, ByVal decfldProductPackets As Decimal?, ByVal decfldProductPacked As Decimal?, ByVal strfldProductNutritionAllergens As String, ByVal strfldProductNutritionIngredients As String, ByVal decfldProductNutritionPotassium As Decimal?, ByVal decfldProductNutritionSodium As Decimal?, ByVal decfldProductNutritionSugars As Decimal?, ByVal decfldProductNutritionCarbTotal As Decimal?, ByVal decfldProductNutritionFat As Decimal?, ByVal decfldProductNutritionFatTotal As Decimal?, ByVal decfldProductNutritionProtein As Decimal?, ByVal decfldProductNutritionEnergy As Decimal?, ByVal decfldProductNutritionSize As Decimal?, ByVal decfldProductNutritionServes As Decimal?, ByVal lngfldProductCategoryID As Int64?, ByVal decfldProductPackedWeight As Decimal?, ByVal lngfldMSAShabuShabuGradeID As Int64, ByVal lngfldMSAYakinikuGradeID As Int64, ByVal blnfldProductFrozen As Boolean?, ByVal blnfldProductExport As Boolean?, ByVal intfldProductWarningDays As Int32?, ByVal blnfldProductHideReplenishment As Boolean?, ByVal decfldPriceRetailPrice10 As Decimal?, ByVal decfldPriceRetailPrice9 As Decimal?, ByVal decfldPriceRetailPrice8 As Decimal?, ByVal decfldPriceRetailPrice7 As Decimal?, ByVal blnfldProductPiecesDependent As Boolean?, ByVal decfldProductRetailReadyFixWeight As Decimal?, ByVal decfldProductPickedTargetWeight As Decimal?, ByVal intfldProductPickedTarget As Int32?, ByVal strfldProductRetailReadyPackage As String, ByVal strfldProductRetailReadyDescription As String, ByVal decfldPriceRetailPrice6 As Decimal?, ByVal decfldPriceRetailPrice5 As Decimal?, ByVal decfldPriceRetailPrice4 As Decimal?, ByVal decfldPriceRetailPrice3 As Decimal?, ByVal decfldPriceRetailPrice2 As Decimal?, ByVal decfldPriceRetailPrice1 As Decimal?, ByVal decfldPriceRetailCost As Decimal?, ByVal blnProductIsSynch As Boolean?)
        Try
            Using productCommand As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Product] ([fldProductCode], [fldProductEANBarcode], [fldProductGeneralStatement], [fldProductDescription], [fldProductFixWeight], [fldProductMinWeight], [fldProductMaxWeight], [fldProductMSAGrade], [fldProductHungStyle], [fldMSAGrillGradeID], [fldMSACornGradeID], [fldMSARoastGradeID], [fldMSAStirFryGradeID], [fldMSASlowCookGradeID], [fldMSAThinSliceGradeID], [fldProductActive], [fldProductEnterPieces], [fldProductPrice], [fldProductUseExpiry], [fldProductTareWeight], [fldProductTypeID], [fldProductTax], [fldProductWeightBase], [fldSpecieCode], [fldProductPackage], [fldProductGrade], [fldProductAccountingCode], [fldProductMinLevel], [fldProductValue], [fldProductLevel], [fldProductPieces], [fldProductLevelWeight], [fldProductMaxLevel2], [fldProductLastWarning], [fldProductTriger], [fldProductLastPrint], [fldProductLevelDays2], [fldProductLevelDays], [fldProductMaxLevel], [fldProductMinLevel2], [fldProductCounter], [fldProductShelfSize], [fldProductPicked], [fldProductLocationID], [fldProductCustCode], [fldProductNonInventory], [fldProductPackets], [fldProductPacked], [fldProductNutritionAllergens], [fldProductNutritionIngredients], [fldProductNutritionPotassium], [fldProductNutritionSodium], [fldProductNutritionSugars], [fldProductNutritionCarbTotal], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionProtein], [fldProductNutritionEnergy], [fldProductNutritionSize], [fldProductNutritionServes], [fldProductCategoryID], [fldProductPackedWeight], [fldMSAShabuShabuGradeID], [fldMSAYakinikuGradeID], [fldProductFrozen], [fldProductExport], [fldProductWarningDays], [fldProductHideReplenishment], [fldPriceRetailPrice10], [fldPriceRetailPrice9], [fldPriceRetailPrice8], [fldPriceRetailPrice7], [fldProductPiecesDependent], [fldProductRetailReadyFixWeight], [fldProductPickedTargetWeight], [fldProductPickedTarget], [fldProductRetailReadyPackage], [fldProductRetailReadyDescription], [fldPriceRetailPrice6], [fldPriceRetailPrice5], [fldPriceRetailPrice4], [fldPriceRetailPrice3], [fldPriceRetailPrice2], [fldPriceRetailPrice1], [fldPriceRetailCost], [ProductIsSynch]) VALUES (@fldProductCode, @fldProductEANBarcode, @fldProductGeneralStatement, @fldProductDescription, @fldProductFixWeight, @fldProductMinWeight, @fldProductMaxWeight, @fldProductMSAGrade, @fldProductHungStyle, @fldMSAGrillGradeID, @fldMSACornGradeID, @fldMSARoastGradeID, @fldMSAStirFryGradeID, @fldMSASlowCookGradeID, @fldMSAThinSliceGradeID, @fldProductActive, @fldProductEnterPieces, @fldProductPrice, @fldProductUseExpiry, @fldProductTareWeight, @fldProductTypeID, @fldProductTax, @fldProductWeightBase, @fldSpecieCode, @fldProductPackage, @fldProductGrade, @fldProductAccountingCode, @fldProductMinLevel, @fldProductValue, @fldProductLevel, @fldProductPieces, @fldProductLevelWeight, @fldProductMaxLevel2, @fldProductLastWarning, @fldProductTriger, @fldProductLastPrint, @fldProductLevelDays2, @fldProductLevelDays, @fldProductMaxLevel, @fldProductMinLevel2, @fldProductCounter, @fldProductShelfSize, @fldProductPicked, @fldProductLocationID, @fldProductCustCode, @fldProductNonInventory, @fldProductPackets, @fldProductPacked, @fldProductNutritionAllergens, @fldProductNutritionIngredients, @fldProductNutritionPotassium, @fldProductNutritionSodium, @fldProductNutritionSugars, @fldProductNutritionCarbTotal, @fldProductNutritionFat, @fldProductNutritionFatTotal, @fldProductNutritionProtein, @fldProductNutritionEnergy, @fldProductNutritionSize, @fldProductNutritionServes, @fldProductCategoryID, @fldProductPackedWeight, @fldMSAShabuShabuGradeID, @fldMSAYakinikuGradeID, @fldProductFrozen, @fldProductExport, @fldProductWarningDays, @fldProductHideReplenishment, @fldPriceRetailPrice10, @fldPriceRetailPrice9, @fldPriceRetailPrice8, @fldPriceRetailPrice7, @fldProductPiecesDependent, @fldProductRetailReadyFixWeight, @fldProductPickedTargetWeight, @fldProductPickedTarget, @fldProductRetailReadyPackage, @fldProductRetailReadyDescription, @fldPriceRetailPrice6, @fldPriceRetailPrice5, @fldPriceRetailPrice4, @fldPriceRetailPrice3, @fldPriceRetailPrice2, @fldPriceRetailPrice1, @fldPriceRetailCost, @ProductIsSynch)", scConnection, Nothing)
                ' These first three strings are assigned without the Nothing check used for the
                ' later strings; SqlClient treats a parameter whose Value is Nothing as not
                ' supplied, so callers must pass real strings here, where an empty string is
                ' stored as an empty string.
                productCommand.Parameters.Add("@fldProductCode", _
                    SqlDbType.NVarChar).Value = strfldProductCode
                productCommand.Parameters.Add("@fldProductEANBarcode", _
                    SqlDbType.BigInt).Value = lngfldProductEANBarcode
                productCommand.Parameters.Add("@fldProductGeneralStatement", _
                    SqlDbType.NVarChar).Value = strfldProductGeneralStatement
                productCommand.Parameters.Add("@fldProductDescription", _
                    SqlDbType.NVarChar).Value = strfldProductDescription
                ' This pattern repeats for every nullable argument: a Nullable with no value
                ' becomes DBNull.Value, which SQL Server stores as NULL, and a Nullable with a
                ' value is boxed to its underlying value, with the SqlDbType fixing how it is
                ' sent.
                If decfldProductFixWeight Is Nothing Then
                    productCommand.Parameters.Add("@fldProductFixWeight", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductFixWeight", _
                        SqlDbType.Money).Value = decfldProductFixWeight
                End If
                If decfldProductMinWeight Is Nothing Then
                    productCommand.Parameters.Add("@fldProductMinWeight", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductMinWeight", _
                        SqlDbType.Money).Value = decfldProductMinWeight
                End If
                If decfldProductMaxWeight Is Nothing Then
                    productCommand.Parameters.Add("@fldProductMaxWeight", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductMaxWeight", _
                        SqlDbType.Money).Value = decfldProductMaxWeight
                End If
                If shtfldProductMSAGrade Is Nothing Then
                    productCommand.Parameters.Add("@fldProductMSAGrade", _
                        SqlDbType.SmallInt).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductMSAGrade", _
                        SqlDbType.SmallInt).Value = shtfldProductMSAGrade
                End If
                If strfldProductHungStyle Is Nothing Then
                    productCommand.Parameters.Add("@fldProductHungStyle", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductHungStyle", _
                        SqlDbType.NVarChar).Value = strfldProductHungStyle
                End If
                ' The MSA grade IDs are plain Int64 arguments with no Nothing option, so the row
                ' always gets a number; a caller with no grade has to pass some number, such as 0.
                productCommand.Parameters.Add("@fldMSAGrillGradeID", _
                    SqlDbType.BigInt).Value = lngfldMSAGrillGradeID
                productCommand.Parameters.Add("@fldMSACornGradeID", _
                    SqlDbType.BigInt).Value = lngfldMSACornGradeID
                productCommand.Parameters.Add("@fldMSARoastGradeID", _
                    SqlDbType.BigInt).Value = lngfldMSARoastGradeID
                productCommand.Parameters.Add("@fldMSAStirFryGradeID", _
                    SqlDbType.BigInt).Value = lngfldMSAStirFryGradeID
                productCommand.Parameters.Add("@fldMSASlowCookGradeID", _
                    SqlDbType.BigInt).Value = lngfldMSASlowCookGradeID
                productCommand.Parameters.Add("@fldMSAThinSliceGradeID", _
                    SqlDbType.BigInt).Value = lngfldMSAThinSliceGradeID
                If blnfldProductActive Is Nothing Then
                    productCommand.Parameters.Add("@fldProductActive", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductActive", _
                        SqlDbType.Bit).Value = blnfldProductActive
                End If
                ' fldProductEnterPieces and fldProductUseExpiry take plain Booleans, so a new row
                ' always gets 0 or 1 in them, never NULL.
                productCommand.Parameters.Add("@fldProductEnterPieces", _
                    SqlDbType.Bit).Value = blnfldProductEnterPieces
                If decfldProductPrice Is Nothing Then
                    productCommand.Parameters.Add("@fldProductPrice", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductPrice", _
                        SqlDbType.Money).Value = decfldProductPrice
                End If
                productCommand.Parameters.Add("@fldProductUseExpiry", _
                    SqlDbType.Bit).Value = blnfldProductUseExpiry
                If decfldProductTareWeight Is Nothing Then
                    productCommand.Parameters.Add("@fldProductTareWeight", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductTareWeight", _
                        SqlDbType.Money).Value = decfldProductTareWeight
                End If
                If intfldProductTypeID Is Nothing Then
                    productCommand.Parameters.Add("@fldProductTypeID", _
                        SqlDbType.Int).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductTypeID", _
                        SqlDbType.Int).Value = intfldProductTypeID
                End If
                If blnfldProductTax Is Nothing Then
                    productCommand.Parameters.Add("@fldProductTax", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductTax", _
                        SqlDbType.Bit).Value = blnfldProductTax
                End If
                If blnfldProductWeightBase Is Nothing Then
                    productCommand.Parameters.Add("@fldProductWeightBase", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductWeightBase", _
                        SqlDbType.Bit).Value = blnfldProductWeightBase
                End If
                If shtfldSpecieCode Is Nothing Then
                    productCommand.Parameters.Add("@fldSpecieCode", _
                        SqlDbType.SmallInt).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldSpecieCode", _
                        SqlDbType.SmallInt).Value = shtfldSpecieCode
                End If
                If strfldProductPackage Is Nothing Then
                    productCommand.Parameters.Add("@fldProductPackage", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductPackage", _
                        SqlDbType.NVarChar).Value = strfldProductPackage
                End If
                If strfldProductGrade Is Nothing Then
                    productCommand.Parameters.Add("@fldProductGrade", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductGrade", _
                        SqlDbType.NVarChar).Value = strfldProductGrade
                End If
                If strfldProductAccountingCode Is Nothing Then
                    productCommand.Parameters.Add("@fldProductAccountingCode", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductAccountingCode", _
                        SqlDbType.NVarChar).Value = strfldProductAccountingCode
                End If
                If decfldProductMinLevel Is Nothing Then
                    productCommand.Parameters.Add("@fldProductMinLevel", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductMinLevel", _
                        SqlDbType.Money).Value = decfldProductMinLevel
                End If
                If decfldProductValue Is Nothing Then
                    productCommand.Parameters.Add("@fldProductValue", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductValue", _
                        SqlDbType.Decimal).Value = decfldProductValue
                End If

                ' Level, weights, prices and the nutrition figures are sent as Money, which keeps
                ' four decimal places, so finer fractions are rounded on the way in; a level of
                ' 2.123456 is stored with only four decimals.
                If decfldProductLevel Is Nothing Then
                    productCommand.Parameters.Add("@fldProductLevel", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductLevel", _
                        SqlDbType.Money).Value = decfldProductLevel
                End If
                If intfldProductPieces Is Nothing Then
                    productCommand.Parameters.Add("@fldProductPieces", _
                        SqlDbType.Int).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductPieces", _
                        SqlDbType.Int).Value = intfldProductPieces
                End If
                If decfldProductLevelWeight Is Nothing Then
                    productCommand.Parameters.Add("@fldProductLevelWeight", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductLevelWeight", _
                        SqlDbType.Money).Value = decfldProductLevelWeight
                End If
                If decfldProductMaxLevel2 Is Nothing Then
                    productCommand.Parameters.Add("@fldProductMaxLevel2", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductMaxLevel2", _
                        SqlDbType.Money).Value = decfldProductMaxLevel2
                End If
                ' SqlDbType.DateTime cannot hold Date.MinValue, so a caller with no warning time
                ' should pass Nothing, which stores NULL, rather than a default Date.
                If dtfldProductLastWarning Is Nothing Then
                    productCommand.Parameters.Add("@fldProductLastWarning", _
                        SqlDbType.DateTime).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductLastWarning", _
                        SqlDbType.DateTime).Value = dtfldProductLastWarning
                End If
                If blnfldProductTriger Is Nothing Then
                    productCommand.Parameters.Add("@fldProductTriger", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductTriger", _
                        SqlDbType.Bit).Value = blnfldProductTriger
                End If
                If dtfldProductLastPrint Is Nothing Then
                    productCommand.Parameters.Add("@fldProductLastPrint", _
                        SqlDbType.DateTime).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductLastPrint", _
                        SqlDbType.DateTime).Value = dtfldProductLastPrint
                End If
                If strfldProductLevelDays2 Is Nothing Then
                    productCommand.Parameters.Add("@fldProductLevelDays2", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductLevelDays2", _
                        SqlDbType.NVarChar).Value = strfldProductLevelDays2
                End If
                If strfldProductLevelDays Is Nothing Then
                    productCommand.Parameters.Add("@fldProductLevelDays", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductLevelDays", _
                        SqlDbType.NVarChar).Value = strfldProductLevelDays
                End If
                If decfldProductMaxLevel Is Nothing Then
                    productCommand.Parameters.Add("@fldProductMaxLevel", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductMaxLevel", _
                        SqlDbType.Money).Value = decfldProductMaxLevel
                End If
                If decfldProductMinLevel2 Is Nothing Then
                    productCommand.Parameters.Add("@fldProductMinLevel2", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductMinLevel2", _
                        SqlDbType.Money).Value = decfldProductMinLevel2
                End If
                If blnfldProductCounter Is Nothing Then
                    productCommand.Parameters.Add("@fldProductCounter", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductCounter", _
                        SqlDbType.Bit).Value = blnfldProductCounter
                End If
                If intfldProductShelfSize Is Nothing Then
                    productCommand.Parameters.Add("@fldProductShelfSize", _
                        SqlDbType.Int).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductShelfSize", _
                        SqlDbType.Int).Value = intfldProductShelfSize
                End If
                If intfldProductPicked Is Nothing Then
                    productCommand.Parameters.Add("@fldProductPicked", _
                        SqlDbType.Int).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductPicked", _
                        SqlDbType.Int).Value = intfldProductPicked
                End If
                If lngfldProductLocationID Is Nothing Then
                    productCommand.Parameters.Add("@fldProductLocationID", _
                        SqlDbType.BigInt).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductLocationID", _
                        SqlDbType.BigInt).Value = lngfldProductLocationID
                End If
                If strfldProductCustCode Is Nothing Then
                    productCommand.Parameters.Add("@fldProductCustCode", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductCustCode", _
                        SqlDbType.NVarChar).Value = strfldProductCustCode
                End If
                If blnfldProductNonInventory Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNonInventory", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNonInventory", _
                        SqlDbType.Bit).Value = blnfldProductNonInventory
                End If
                If decfldProductPackets Is Nothing Then
                    productCommand.Parameters.Add("@fldProductPackets", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductPackets", _
                        SqlDbType.Money).Value = decfldProductPackets
                End If
                If decfldProductPacked Is Nothing Then
                    productCommand.Parameters.Add("@fldProductPacked", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductPacked", _
                        SqlDbType.Money).Value = decfldProductPacked
                End If
                If strfldProductNutritionAllergens Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionAllergens", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionAllergens", _
                        SqlDbType.NVarChar).Value = strfldProductNutritionAllergens
                End If
                If strfldProductNutritionIngredients Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionIngredients", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionIngredients", _
                        SqlDbType.NVarChar).Value = strfldProductNutritionIngredients
                End If
                If decfldProductNutritionPotassium Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionPotassium", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionPotassium", _
                        SqlDbType.Money).Value = decfldProductNutritionPotassium
                End If
                If decfldProductNutritionSodium Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionSodium", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionSodium", _
                        SqlDbType.Money).Value = decfldProductNutritionSodium
                End If
                If decfldProductNutritionSugars Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionSugars", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionSugars", _
                        SqlDbType.Money).Value = decfldProductNutritionSugars
                End If
                If decfldProductNutritionCarbTotal Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionCarbTotal", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionCarbTotal", _
                        SqlDbType.Money).Value = decfldProductNutritionCarbTotal
                End If
                If decfldProductNutritionFat Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionFat", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionFat", _
                        SqlDbType.Money).Value = decfldProductNutritionFat
                End If
                If decfldProductNutritionFatTotal Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionFatTotal", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionFatTotal", _
                        SqlDbType.Money).Value = decfldProductNutritionFatTotal
                End If
                If decfldProductNutritionProtein Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionProtein", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionProtein", _
                        SqlDbType.Money).Value = decfldProductNutritionProtein
                End If
                If decfldProductNutritionEnergy Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionEnergy", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionEnergy", _
                        SqlDbType.Money).Value = decfldProductNutritionEnergy
                End If
                If decfldProductNutritionSize Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionSize", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionSize", _
                        SqlDbType.Money).Value = decfldProductNutritionSize
                End If
                If decfldProductNutritionServes Is Nothing Then
                    productCommand.Parameters.Add("@fldProductNutritionServes", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductNutritionServes", _
                        SqlDbType.Money).Value = decfldProductNutritionServes
                End If
                If lngfldProductCategoryID Is Nothing Then
                    productCommand.Parameters.Add("@fldProductCategoryID", _
                        SqlDbType.BigInt).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductCategoryID", _
                        SqlDbType.BigInt).Value = lngfldProductCategoryID
                End If
                If decfldProductPackedWeight Is Nothing Then
                    productCommand.Parameters.Add("@fldProductPackedWeight", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductPackedWeight", _
                        SqlDbType.Money).Value = decfldProductPackedWeight
                End If
                ' Like the other MSA grade IDs these are non-nullable Int64 arguments and are
                ' always written as numbers.
                productCommand.Parameters.Add("@fldMSAShabuShabuGradeID", _
                    SqlDbType.BigInt).Value = lngfldMSAShabuShabuGradeID
                productCommand.Parameters.Add("@fldMSAYakinikuGradeID", _
                    SqlDbType.BigInt).Value = lngfldMSAYakinikuGradeID
                If blnfldProductFrozen Is Nothing Then
                    productCommand.Parameters.Add("@fldProductFrozen", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductFrozen", _
                        SqlDbType.Bit).Value = blnfldProductFrozen
                End If
                If blnfldProductExport Is Nothing Then
                    productCommand.Parameters.Add("@fldProductExport", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductExport", _
                        SqlDbType.Bit).Value = blnfldProductExport
                End If
                If intfldProductWarningDays Is Nothing Then
                    productCommand.Parameters.Add("@fldProductWarningDays", _
                        SqlDbType.Int).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductWarningDays", _
                        SqlDbType.Int).Value = intfldProductWarningDays
                End If
                If blnfldProductHideReplenishment Is Nothing Then
                    productCommand.Parameters.Add("@fldProductHideReplenishment", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductHideReplenishment", _
                        SqlDbType.Bit).Value = blnfldProductHideReplenishment
                End If
                If decfldPriceRetailPrice10 Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailPrice10", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailPrice10", _
                        SqlDbType.Money).Value = decfldPriceRetailPrice10
                End If
                If decfldPriceRetailPrice9 Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailPrice9", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailPrice9", _
                        SqlDbType.Money).Value = decfldPriceRetailPrice9
                End If
                If decfldPriceRetailPrice8 Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailPrice8", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailPrice8", _
                        SqlDbType.Money).Value = decfldPriceRetailPrice8
                End If
                If decfldPriceRetailPrice7 Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailPrice7", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailPrice7", _
                        SqlDbType.Money).Value = decfldPriceRetailPrice7
                End If
                ' This flag decides how UpdateLevel counts stock. Storing NULL keeps the product
                ' out of both bulk level updates and makes UpdateLevelFromTransaction fail for it,
                ' so it keeps its previous level until the flag is set.
                If blnfldProductPiecesDependent Is Nothing Then
                    productCommand.Parameters.Add("@fldProductPiecesDependent", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductPiecesDependent", _
                        SqlDbType.Bit).Value = blnfldProductPiecesDependent
                End If
                If decfldProductRetailReadyFixWeight Is Nothing Then
                    productCommand.Parameters.Add("@fldProductRetailReadyFixWeight", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductRetailReadyFixWeight", _
                        SqlDbType.Money).Value = decfldProductRetailReadyFixWeight
                End If
                If decfldProductPickedTargetWeight Is Nothing Then
                    productCommand.Parameters.Add("@fldProductPickedTargetWeight", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductPickedTargetWeight", _
                        SqlDbType.Money).Value = decfldProductPickedTargetWeight
                End If
                If intfldProductPickedTarget Is Nothing Then
                    productCommand.Parameters.Add("@fldProductPickedTarget", _
                        SqlDbType.Int).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductPickedTarget", _
                        SqlDbType.Int).Value = intfldProductPickedTarget
                End If
                If strfldProductRetailReadyPackage Is Nothing Then
                    productCommand.Parameters.Add("@fldProductRetailReadyPackage", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductRetailReadyPackage", _
                        SqlDbType.NVarChar).Value = strfldProductRetailReadyPackage
                End If
                If strfldProductRetailReadyDescription Is Nothing Then
                    productCommand.Parameters.Add("@fldProductRetailReadyDescription", _
                        SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldProductRetailReadyDescription", _
                        SqlDbType.NVarChar).Value = strfldProductRetailReadyDescription
                End If
                If decfldPriceRetailPrice6 Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailPrice6", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailPrice6", _
                        SqlDbType.Money).Value = decfldPriceRetailPrice6
                End If
                If decfldPriceRetailPrice5 Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailPrice5", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailPrice5", _
                        SqlDbType.Money).Value = decfldPriceRetailPrice5
                End If
                If decfldPriceRetailPrice4 Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailPrice4", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailPrice4", _
                        SqlDbType.Money).Value = decfldPriceRetailPrice4
                End If
                If decfldPriceRetailPrice3 Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailPrice3", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailPrice3", _
                        SqlDbType.Money).Value = decfldPriceRetailPrice3
                End If
                If decfldPriceRetailPrice2 Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailPrice2", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailPrice2", _
                        SqlDbType.Money).Value = decfldPriceRetailPrice2
                End If
                If decfldPriceRetailPrice1 Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailPrice1", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailPrice1", _
                        SqlDbType.Money).Value = decfldPriceRetailPrice1
                End If
                If decfldPriceRetailCost Is Nothing Then
                    productCommand.Parameters.Add("@fldPriceRetailCost", _
                        SqlDbType.Money).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@fldPriceRetailCost", _
                        SqlDbType.Money).Value = decfldPriceRetailCost
                End If
                ' ProductIsSynch is the last column; like the others it is bound by name, not by
                ' position in the VALUES list.
                If blnProductIsSynch Is Nothing Then
                    productCommand.Parameters.Add("@ProductIsSynch", _
                        SqlDbType.Bit).Value = DBNull.Value
                Else
                    productCommand.Parameters.Add("@ProductIsSynch", _
                        SqlDbType.Bit).Value = blnProductIsSynch
                End If
                ' Runs the insert on the caller's connection, which must already be open; any
                ' server error, such as a constraint violation, is rethrown below as
                ' ApplicationException with the original inside.
                productCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsPCSProduct.Insert: Error inserting record to table ""Product"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns every column of every Product row in a table named "Product". SELECT * follows the
    ''' table's current schema, so columns beyond the explicit lists elsewhere in this class appear
    ''' here too.
    ''' </summary>
    Friend Shared Function GetProductDataTable(ByVal scConnection As SqlConnection) As DataTable
        Try
            Using productCommand As SqlCommand = _
             SqlCommandFactory.Create("SELECT * FROM [Product]", scConnection, Nothing)
                Using productAdapter As SqlDataAdapter = _
                 New SqlDataAdapter(productCommand)
                    GetProductDataTable = New DataTable("Product")
                    productAdapter.Fill(GetProductDataTable)
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsPCSProduct.GetProductDataTable: Error retrieving data from table ""Product"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads every Product row, with the fixed column list, into a new DataSet whose table is named
    ''' "Product"; an empty table yields a DataSet with an empty "Product" table.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet
        Try
            Using productCommand As SqlCommand = _
             SqlCommandFactory.Create("SELECT [fldProductCode], [fldProductEANBarcode], [fldProductGeneralStatement], [fldProductDescription], [fldProductFixWeight], [fldProductMinWeight], [fldProductMaxWeight], [fldProductMSAGrade], [fldProductHungStyle], [fldMSAGrillGradeID], [fldMSACornGradeID], [fldMSARoastGradeID], [fldMSAStirFryGradeID], [fldMSASlowCookGradeID], [fldMSAThinSliceGradeID], [fldProductActive], [fldProductEnterPieces], [fldProductPrice], [fldProductUseExpiry], [fldProductTareWeight], [fldProductTypeID], [fldProductTax], [fldProductWeightBase], [fldSpecieCode], [fldProductPackage], [fldProductGrade], [fldProductAccountingCode], [fldProductMinLevel], [fldProductValue], [fldProductLevel], [fldProductPieces], [fldProductLevelWeight], [fldProductMaxLevel2], [fldProductLastWarning], [fldProductTriger], [fldProductLastPrint], [fldProductLevelDays2], [fldProductLevelDays], [fldProductMaxLevel], [fldProductMinLevel2], [fldProductCounter], [fldProductShelfSize], [fldProductPicked], [fldProductLocationID], [fldProductCustCode], [fldProductNonInventory], [fldProductPackets], [fldProductPacked], [fldProductNutritionAllergens], [fldProductNutritionIngredients], [fldProductNutritionPotassium], [fldProductNutritionSodium], [fldProductNutritionSugars], [fldProductNutritionCarbTotal], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionProtein], [fldProductNutritionEnergy], [fldProductNutritionSize], [fldProductNutritionServes], [fldProductCategoryID], [fldProductPackedWeight], [fldMSAShabuShabuGradeID], [fldMSAYakinikuGradeID], [fldProductFrozen], [fldProductExport], [fldProductWarningDays], [fldProductHideReplenishment], [fldPriceRetailPrice10], [fldPriceRetailPrice9], [fldPriceRetailPrice8], [fldPriceRetailPrice7], [fldProductPiecesDependent], [fldProductRetailReadyFixWeight], [fldProductPickedTargetWeight], [fldProductPickedTarget], [fldProductRetailReadyPackage], [fldProductRetailReadyDescription], [fldPriceRetailPrice6], [fldPriceRetailPrice5], [fldPriceRetailPrice4], [fldPriceRetailPrice3], [fldPriceRetailPrice2], [fldPriceRetailPrice1], [fldPriceRetailCost], [ProductIsSynch] FROM [Product]", scConnection, Nothing)
                Using productAdapter As SqlDataAdapter = _
                 New SqlDataAdapter(productCommand)
                    GetDataSet = New DataSet()
                    productAdapter.Fill(GetDataSet, "Product")
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsPCSProduct.GetDataSet: Error retrieving data from table ""Product"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same columns and table name as the overload above, limited to the product whose code equals
    ''' strProductCode exactly; an unknown code yields an empty table.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal strProductCode As String) As DataSet
        Try
            Using productCommand As SqlCommand = _
             SqlCommandFactory.Create("SELECT [fldProductCode], [fldProductEANBarcode], [fldProductGeneralStatement], [fldProductDescription], [fldProductFixWeight], [fldProductMinWeight], [fldProductMaxWeight], [fldProductMSAGrade], [fldProductHungStyle], [fldMSAGrillGradeID], [fldMSACornGradeID], [fldMSARoastGradeID], [fldMSAStirFryGradeID], [fldMSASlowCookGradeID], [fldMSAThinSliceGradeID], [fldProductActive], [fldProductEnterPieces], [fldProductPrice], [fldProductUseExpiry], [fldProductTareWeight], [fldProductTypeID], [fldProductTax], [fldProductWeightBase], [fldSpecieCode], [fldProductPackage], [fldProductGrade], [fldProductAccountingCode], [fldProductMinLevel], [fldProductValue], [fldProductLevel], [fldProductPieces], [fldProductLevelWeight], [fldProductMaxLevel2], [fldProductLastWarning], [fldProductTriger], [fldProductLastPrint], [fldProductLevelDays2], [fldProductLevelDays], [fldProductMaxLevel], [fldProductMinLevel2], [fldProductCounter], [fldProductShelfSize], [fldProductPicked], [fldProductLocationID], [fldProductCustCode], [fldProductNonInventory], [fldProductPackets], [fldProductPacked], [fldProductNutritionAllergens], [fldProductNutritionIngredients], [fldProductNutritionPotassium], [fldProductNutritionSodium], [fldProductNutritionSugars], [fldProductNutritionCarbTotal], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionProtein], [fldProductNutritionEnergy], [fldProductNutritionSize], [fldProductNutritionServes], [fldProductCategoryID], [fldProductPackedWeight], [fldMSAShabuShabuGradeID], [fldMSAYakinikuGradeID], [fldProductFrozen], [fldProductExport], [fldProductWarningDays], [fldProductHideReplenishment], [fldPriceRetailPrice10], [fldPriceRetailPrice9], [fldPriceRetailPrice8], [fldPriceRetailPrice7], [fldProductPiecesDependent], [fldProductRetailReadyFixWeight], [fldProductPickedTargetWeight], [fldProductPickedTarget], [fldProductRetailReadyPackage], [fldProductRetailReadyDescription], [fldPriceRetailPrice6], [fldPriceRetailPrice5], [fldPriceRetailPrice4], [fldPriceRetailPrice3], [fldPriceRetailPrice2], [fldPriceRetailPrice1], [fldPriceRetailCost], [ProductIsSynch] FROM [Product] WHERE ([fldProductCode] = @fldProductCode)", scConnection, Nothing)
                productCommand.Parameters.AddWithValue("@fldProductCode", strProductCode)
                Using productAdapter As SqlDataAdapter = _
                 New SqlDataAdapter(productCommand)
                    GetDataSet = New DataSet()
                    productAdapter.Fill(GetDataSet, "Product")
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsPCSProduct.GetDataSet: Error retrieving data from table ""Product"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet whose "PRODUCT" table holds the retail cost, the ten retail price levels
    ''' and ProductPrice2 for one code. There is no Try, so errors reach the caller; Fill opens a
    ''' closed connection itself.
    ''' </summary>
    Friend Shared Function GetPriceDataset(ByVal sqlConn As SqlConnection, _
                                           ByVal strProductCode As String) As DataSet
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create( _
            "SELECT fldProductCode, fldPriceRetailCost, fldPriceRetailPrice1," & _
            " fldPriceRetailPrice2, fldPriceRetailPrice3, fldPriceRetailPrice4," & _
            " fldPriceRetailPrice5, fldPriceRetailPrice6, fldPriceRetailPrice7," & _
            " fldPriceRetailPrice8, fldPriceRetailPrice9, fldPriceRetailPrice10," & _
            " ProductPrice2" & _
            " FROM PRODUCT WHERE (fldProductCode = @fldProductCode)", sqlConn, Nothing)
            ' The code is compared with =, unlike GetPrice2, which matches the same code with
            ' LIKE.
            sqlCmd.Parameters.AddWithValue("@fldProductCode", strProductCode)
            Dim sqlAdaptor As New SqlDataAdapter(sqlCmd)
            Dim dtsPrice As New DataSet
            sqlAdaptor.Fill(dtsPrice, "PRODUCT")
            Return dtsPrice
        End Using
    End Function

    ''' <summary>
    ''' Returns fldProductPrice, or 0 for an unknown code or a NULL price.
    ''' </summary>
    Friend Shared Function GetPrice(ByVal sqlConn As SqlConnection, _
                                    ByVal strProductCode As String) As Decimal
        GetPrice = 0
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create( _
               "SELECT fldProductPrice FROM Product WHERE (fldProductCode = @fldProductCode)", _
               sqlConn, Nothing)
            sqlCmd.Parameters.AddWithValue("@fldProductCode", strProductCode)
            Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader
                ' The value is read by column name; if several rows share the code, the last
                ' non-NULL price read is returned.
                While sqlReader.Read
                    If sqlReader("fldProductPrice") IsNot DBNull.Value Then
                        GetPrice = CDec(sqlReader("fldProductPrice"))
                    End If
                End While
                sqlReader.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns one retail price for a product: level 0 reads fldPriceRetailCost and any other level
    ''' n reads the column fldPriceRetailPrice followed by n. The result is 0 when no row matches.
    ''' </summary>
    Friend Shared Function GetRetailPrice(ByVal sqlConn As SqlConnection, _
                    ByVal strProductCode As String, _
                    ByVal intRetailLevel As Integer) As Decimal
        Dim strSQL As String
        GetRetailPrice = 0
        ' Level 0 is the only value given its own column name; every other integer is appended to
        ' the column prefix.
        If intRetailLevel = 0 Then
            strSQL = "SELECT fldPriceRetailCost" & _
            " FROM Product WHERE (fldProductCode = @fldProductCode)"
        Else
            ' The level is put straight into the SQL text, since a column name cannot be a
            ' parameter: level 3 becomes "SELECT fldPriceRetailPrice3 FROM Product ...". The
            ' column lists here show levels 1 to 10; any other number names a column those lists
            ' never show.
            strSQL = "SELECT fldPriceRetailPrice" & intRetailLevel & _
            " FROM Product WHERE (fldProductCode = @fldProductCode)"
        End If
        ' There is no Try, so a bad level, which the server reports as an invalid column, reaches
        ' the caller as a SqlException.
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
            sqlCmd.Parameters.AddWithValue("@fldProductCode", strProductCode)
            Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader
                While sqlReader.Read
                    ' An unknown code or a NULL price leaves the result at 0.
                    If sqlReader(0) IsNot DBNull.Value Then
                        GetRetailPrice = CDec(sqlReader(0))
                    End If
                End While
                sqlReader.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the description of the product's default pallet location, or "" when the product has
    ''' no ProductAdditional row, no matching PalletLocation, or a NULL description. Errors
    ''' propagate, and the connection must already be open.
    ''' </summary>
    Friend Shared Function GetStorageLocation(ByVal SqlConnection As SqlConnection, ByVal strProductCode As String) As String
        GetStorageLocation = ""
        ' ProductAdditional.ProductDefaultLocationID is joined to
        ' PalletLocation.fldPalletLocationID, so a location ID that matches no PalletLocation row
        ' gives no row at all, and the result stays "".
        Dim strSQL As String = "Select PalletLocation.fldPalletLocationDescription FROM ProductAdditional INNER JOIN PalletLocation On ProductAdditional.ProductDefaultLocationID = PalletLocation.fldPalletLocationID WHERE (ProductAdditional.ProductCode = @ProductCode)"
        ' The only command in this class built directly with New SqlCommand rather than through
        ' SqlCommandFactory.Create, so whatever the factory does for the other queries is not
        ' applied here.
        Using sqlCmdBPMC As New SqlClient.SqlCommand(strSQL, SqlConnection)
            sqlCmdBPMC.Parameters.AddWithValue("@ProductCode", strProductCode)
            Using sqlReader As SqlDataReader = sqlCmdBPMC.ExecuteReader
                While sqlReader.Read
                    If sqlReader("fldPalletLocationDescription") IsNot DBNull.Value Then
                        GetStorageLocation = CStr(sqlReader("fldPalletLocationDescription"))
                    End If
                End While
                sqlReader.Close()
            End Using
        End Using
    End Function

End Class
End Namespace
