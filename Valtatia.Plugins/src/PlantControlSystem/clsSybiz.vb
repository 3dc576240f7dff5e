' Pulls inventory reference data from a database laid out in an ic schema into DataSets and
' replays it into plant control tables (PRODUCTTYPE, Product, TRANSACTION, ProductBarcodes) and
' SMS tables (ProductType, Product). It also writes stocktake, transfer and purchase-delivery
' records into an ABS schema. The *_GetDataSet readers run on the caller's open connection, and
' those taking a date choose between a full load and a window of recently modified rows. The sync
' writers open their own connection, read only Tables(0) of the source DataSet, and first read the
' target table into memory once, using DataTable.Select on that copy to choose between insert and
' update. Every method catches and logs its exceptions instead of throwing, so callers see failure
' only as Nothing, 0, False or partial work.
Option Compare Text

Imports Valtatia.Logging
Imports Valtatia.Plugins.SMSWinForm

Namespace PlantControlSystem
''' <summary>
''' The class has only Shared members and no fields, so each method depends solely on the connection
''' or connection string it is given.
''' </summary>
Public Class clsSybiz
    ''' <summary>
    ''' Reads every row of ic.ProductGroup into a table named "ProductGroup". The query has no date
    ''' filter, so the result is always a full load.
    ''' </summary>
    Friend Shared Function Sybiz_Group_GetDataSet(sqlconnection As SqlClient.SqlConnection, dtDate As Date) As DataSet
        Dim dsGroup As DataSet = Nothing

        Try
            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT ProductGroupId, Code, Description, IsActive, CreatedOn, LastModifiedOn FROM ic.ProductGroup", sqlconnection, Nothing)
                Dim daCategory As SqlClient.SqlDataAdapter
                daCategory = New SqlClient.SqlDataAdapter(sqlcommand)

                ' The DataSet is assigned before Fill runs. A failure inside Fill therefore
                ' returns this possibly empty DataSet, while a failure while creating the command
                ' returns Nothing.
                dsGroup = New DataSet

                daCategory.Fill(dsGroup, "ProductGroup")
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return dsGroup
    End Function

    ''' <summary>
    ''' Reads products into a table named "Product", either as a full load or as a modified-date
    ''' window, depending on how far back dtDate lies. The selected columns include everything
    ''' Product_Insert and SMS_Product_Insert read: Code, ProductId, Description,
    ''' ExtendedDescription, IsActive, IsSerialTracked, ProductGroupId, LastCost and SalesTaxCodeId.
    ''' </summary>
    Friend Shared Function Sybiz_Product_GetDataSet(sqlconnection As SqlClient.SqlConnection, dtDate As Date) As DataSet
        Dim strSQL As String
        Dim dsProduct As DataSet = Nothing

        Try
            ' A span of more than 30 days since dtDate, fractions included, switches to a full
            ' load of active products. Thirty days or less uses the window. Example: with dtDate
            ' 31 days back, TotalDays is 31 and every active product returns; with dtDate 10 days
            ' back, only products modified since that day's midnight return. A dtDate on a later
            ' day than today puts the window start after its end, so no rows come back.
            If (Now - dtDate).TotalDays > 30 Then
                strSQL = "SELECT ProductId, Code, Description, IsSerialTracked, ExtendedDescription, IsActive, SortCodeId, ProductGroupId, CostingMethodId, Remarks, LastCost, StandardCost, SalesTaxCodeId, " _
                    & "PurchasesTaxCodeId, Notes, SalesNotes, CreatedOn, LastModifiedOn FROM ic.Product WHERE (IsActive = 1) ORDER BY ProductId"

            Else
                ' The window runs from midnight of dtDate to 23:59:59 today, both embedded as
                ' yyyy-MM-dd text and converted with style 102. It has no IsActive filter, so
                ' products deactivated inside the window arrive with IsActive = 0, while the full
                ' load omits inactive products entirely.
                strSQL = "SELECT ProductId, Code, Description, IsSerialTracked, ExtendedDescription, IsActive, SortCodeId, ProductGroupId, CostingMethodId, Remarks, LastCost, StandardCost, " _
                    & "SalesTaxCodeId, PurchasesTaxCodeId, Notes, SalesNotes, CreatedOn, LastModifiedOn FROM ic.Product WHERE (LastModifiedOn BETWEEN CONVERT(DATETIME, '" _
                    & Format(dtDate, "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now, "yyyy-MM-dd") & " 23:59:59', 102)) ORDER BY ProductId"
            End If

            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlconnection, Nothing)
                Dim daProduct As SqlClient.SqlDataAdapter
                daProduct = New SqlClient.SqlDataAdapter(sqlcommand)

                dsProduct = New DataSet

                daProduct.Fill(dsProduct, "Product")
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return dsProduct
    End Function

    ''' <summary>
    ''' Reads price rows, joined to their price scale description, for the products in strProductID,
    ''' sorted by product and then by scale. The string is placed verbatim inside IN ( ), so it must
    ''' already be a comma-separated list of numeric ids: "101,102" yields IN (101,102). The filled
    ''' table is named "ProductGroup" although it holds prices, so callers should use Tables(0).
    ''' </summary>
    Friend Shared Function Sybiz_Price_GetDataSet(sqlconnection As SqlClient.SqlConnection, strProductID As String) As DataSet
        Dim strSQL As String
        Dim dsProduct As DataSet = Nothing

        Try
            ' Null or "" skips the query and returns Nothing. A string of only spaces passes this
            ' test and reaches the SQL text.
            If String.IsNullOrEmpty(strProductID) = False Then
                strSQL = "SELECT ic.ProductPrice.ProductPriceId, ic.ProductPrice.ProductId, ic.ProductPrice.PriceScaleId, ic.ProductPrice.Price, ic.ProductPrice.TaxCodeId, ic.PriceScale.Description " _
                    & "FROM ic.ProductPrice INNER JOIN ic.PriceScale ON ic.ProductPrice.PriceScaleId = ic.PriceScale.PriceScaleId WHERE (ic.ProductPrice.ProductId IN (" & strProductID & ")) " _
                    & "ORDER BY ic.ProductPrice.ProductId, ic.ProductPrice.PriceScaleId"

                Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlconnection, Nothing)
                    Dim daProduct As SqlClient.SqlDataAdapter
                    daProduct = New SqlClient.SqlDataAdapter(sqlcommand)

                    dsProduct = New DataSet

                    daProduct.Fill(dsProduct, "ProductGroup")
                End Using
            End If
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return dsProduct
    End Function


    ''' <summary>
    ''' Reads one row per serial number per balance row; each serial must come from the same product
    ''' and the same location as the balance it joins. The table is named "ProductBarcode", and
    ''' Product_Serial_Number reads Code, SerialNumber and Description from it.
    ''' </summary>
    Friend Shared Function Sybiz_Serial_GetDataSet(sqlconnection As SqlClient.SqlConnection, dtDate As Date) As DataSet
        Dim strSQL As String
        Dim dsBarcode As DataSet = Nothing

        Try
            ' The full load (dtDate more than 30 days back) keeps only available serials of
            ' serial-tracked products. The window branch filters on the serial's own
            ' LastModifiedOn and drops the IsAvailable test, so serials that became unavailable
            ' inside the window are returned too.
            If (Now - dtDate).TotalDays > 30 Then
                strSQL = "SELECT ic.Product.ProductId, ic.Product.Code, ic.Product.IsSerialTracked, ic.Location.LocationId, ic.Location.Description, ic.ProductBalance.Quantity, ic.SerialNumber.SerialNumber, " _
                & "ic.SerialNumber.IsAvailable FROM ic.ProductBalance INNER JOIN ic.Product ON ic.ProductBalance.ProductId = ic.Product.ProductId INNER JOIN ic.Location ON ic.ProductBalance.LocationId = ic.Location.LocationId " _
                & "INNER JOIN ic.SerialNumber ON ic.Product.ProductId = ic.SerialNumber.SourceProductId And ic.Location.LocationId = ic.SerialNumber.SourceLocationId WHERE (ic.Product.IsSerialTracked = 1) And (ic.SerialNumber.IsAvailable = 1)"
            Else
                strSQL = "SELECT ic.Product.ProductId, ic.Product.Code, ic.Product.IsSerialTracked, ic.Location.LocationId, ic.Location.Description, ic.ProductBalance.Quantity, ic.SerialNumber.SerialNumber, " _
                    & "ic.SerialNumber.IsAvailable FROM ic.ProductBalance INNER JOIN ic.Product ON ic.ProductBalance.ProductId = ic.Product.ProductId INNER JOIN ic.Location ON ic.ProductBalance.LocationId = ic.Location.LocationId " _
                    & "INNER JOIN ic.SerialNumber ON ic.Product.ProductId = ic.SerialNumber.SourceProductId And ic.Location.LocationId = ic.SerialNumber.SourceLocationId WHERE (ic.Product.IsSerialTracked = 1) " _
                    & "And (ic.SerialNumber.LastModifiedOn BETWEEN CONVERT(DATETIME, '" & Format(dtDate, "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now, "yyyy-MM-dd") & " 23:59:59', 102))"
            End If

            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlconnection, Nothing)
                Dim daBarcode As SqlClient.SqlDataAdapter
                daBarcode = New SqlClient.SqlDataAdapter(sqlcommand)

                dsBarcode = New DataSet

                daBarcode.Fill(dsBarcode, "ProductBarcode")
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return dsBarcode
    End Function

    ''' <summary>
    ''' Reads barcodes together with their product code into a table named "ProductBarcode".
    ''' Product_Barcode uses the Code and Barcode columns from it.
    ''' </summary>
    Friend Shared Function Sybiz_Barcode_GetDataSet(sqlconnection As SqlClient.SqlConnection, dtDate As Date) As DataSet
        Dim strSQL As String
        Dim dsBarcode As DataSet = Nothing

        Try
            ' After 30 days the full load returns barcodes of active products. Within 30 days the
            ' window is tested against the product's LastModifiedOn, not the barcode row's, so a
            ' barcode comes through only when its product was modified between dtDate midnight and
            ' the end of today.
            If (Now - dtDate).TotalDays > 30 Then
                strSQL = "SELECT ic.ProductBarcode.ProductId, ic.ProductBarcode.Barcode, ic.ProductBarcode.LocationId, ic.ProductBarcode.UnitOfMeasureId, ic.Product.Code, ic.Product.IsActive, ic.Product.LastModifiedOn " _
                 & "FROM ic.ProductBarcode INNER JOIN ic.Product ON ic.ProductBarcode.ProductId = ic.Product.ProductId WHERE (ic.Product.IsActive = 1)"
            Else
                strSQL = "SELECT ic.ProductBarcode.ProductId, ic.ProductBarcode.Barcode, ic.ProductBarcode.LocationId, ic.ProductBarcode.UnitOfMeasureId, ic.Product.Code, ic.Product.IsActive, ic.Product.LastModifiedOn " _
                    & "FROM ic.ProductBarcode INNER JOIN ic.Product ON ic.ProductBarcode.ProductId = ic.Product.ProductId WHERE (ic.Product.LastModifiedOn BETWEEN CONVERT(DATETIME, '" _
                    & Format(dtDate, "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now, "yyyy-MM-dd") & " 23:59:59', 102)) "
            End If

            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlconnection, Nothing)
                Dim daBarcode As SqlClient.SqlDataAdapter
                daBarcode = New SqlClient.SqlDataAdapter(sqlcommand)

                dsBarcode = New DataSet

                daBarcode.Fill(dsBarcode, "ProductBarcode")
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return dsBarcode
    End Function
    ''' <summary>
    ''' Reads product/location pairs whose bin number is not empty, aliasing columns to plant
    ''' control names such as fldProductCode and fldPalletLocationID. Every row gets the constant
    ''' description 'Stock' and the location's active flag cast to bit. There is no date filter, and
    ''' the table is named "Location".
    ''' </summary>
    Friend Shared Function Sybiz_ProductBinNo_GetDataSet(sqlconnection As SqlClient.SqlConnection) As DataSet
        Dim strSQL As String
        Dim dsBin As DataSet = Nothing

        Try

            ' The inner join to ProductBalance keeps only products that have a balance record at
            ' that same location; a bin number without a balance there is dropped.
            strSQL = "SELECT CAST('Stock' AS varchar(100)) AS fldProductLocationDescription, CAST(ic.Location.IsActive AS bit) AS fldProductLocationActive, ic.Product.Code AS fldProductCode, CAST(ic.Location.LocationId AS BIGINT) AS fldPalletLocationID, ic.Location.Description AS LocationDescription, ic.ProductLocation.BinNo " _
                & "FROM ic.ProductLocation INNER JOIN ic.Product ON ic.ProductLocation.ProductId = ic.Product.ProductId INNER JOIN ic.Location ON ic.ProductLocation.LocationId = ic.Location.LocationId And ic.ProductLocation.LocationId = ic.Location.LocationId " _
                & "INNER JOIN ic.ProductBalance ON ic.Product.ProductId = ic.ProductBalance.ProductId And ic.Location.LocationId = ic.ProductBalance.LocationId WHERE (ic.ProductLocation.BinNo <> N'')"

            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlconnection, Nothing)
                Dim daBin As SqlClient.SqlDataAdapter
                daBin = New SqlClient.SqlDataAdapter(sqlcommand)

                dsBin = New DataSet

                daBin.Fill(dsBin, "Location")
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return dsBin
    End Function
    ''' <summary>
    ''' Reads per-location balances of products that are not serial-tracked, exposing Code as
    ''' ProductCode. Product_Location consumes ProductCode, Description and Quantity. The
    ''' serial-tracked counterpart is Sybiz_Serial_GetDataSet, which filters on IsSerialTracked = 1.
    ''' </summary>
    Friend Shared Function Sybiz_ProductLocation_GetDataSet(sqlconnection As SqlClient.SqlConnection) As DataSet
        Dim strSQL As String
        Dim dsLocation As DataSet = Nothing

        Try

            strSQL = "SELECT ic.Product.ProductId, ic.Product.Code AS ProductCode, ic.Product.IsSerialTracked, ic.Location.LocationId, ic.Location.Description, ic.ProductBalance.Quantity " _
                & "FROM ic.ProductBalance INNER JOIN ic.Location ON ic.ProductBalance.LocationId = ic.Location.LocationId INNER JOIN ic.Product ON ic.ProductBalance.ProductId = ic.Product.ProductId WHERE (ic.Product.IsSerialTracked = 0)"

            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlconnection, Nothing)
                Dim daLocation As SqlClient.SqlDataAdapter
                daLocation = New SqlClient.SqlDataAdapter(sqlcommand)

                dsLocation = New DataSet

                daLocation.Fill(dsLocation, "Location")
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return dsLocation
    End Function

    ''' <summary>
    ''' Applies the same 30-day rule as the product reader to ic.Location. An older dtDate returns
    ''' every active location; a recent one returns locations of either state modified between
    ''' dtDate midnight and 23:59:59 today. Both branches order by LocationId.
    ''' </summary>
    Friend Shared Function Sybiz_Location_GetDataSet(sqlconnection As SqlClient.SqlConnection, dtDate As Date) As DataSet
        Dim strSQL As String
        Dim dsLocation As DataSet = Nothing

        Try
            If (Now - dtDate).TotalDays > 30 Then
                strSQL = "SELECT LocationId, Code, Description, IsActive, LastModifiedOn FROM ic.Location WHERE (IsActive = 1) ORDER BY LocationId"
            Else
                strSQL = "SELECT LocationId, Code, Description, IsActive, LastModifiedOn FROM ic.Location WHERE (LastModifiedOn BETWEEN CONVERT(DATETIME, '" _
                    & Format(dtDate, "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now, "yyyy-MM-dd") & " 23:59:59', 102)) ORDER BY LocationId"
            End If

            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlconnection, Nothing)
                Dim daLocation As SqlClient.SqlDataAdapter
                daLocation = New SqlClient.SqlDataAdapter(sqlcommand)

                dsLocation = New DataSet

                daLocation.Fill(dsLocation, "Location")
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return dsLocation
    End Function


    ''' <summary>
    ''' Copies product groups from dsSource.Tables(0) (ProductGroupId, Description, IsActive) into
    ''' PRODUCTTYPE, inserting only ids not already there, and returns how many it inserted.
    ''' Existing types are never updated, so a renamed or deactivated group keeps its old values in
    ''' PRODUCTTYPE.
    ''' </summary>
    Friend Shared Function Product_Type_Insert(strConnectionString As String, dsSource As DataSet) As Integer
        Dim intTypeCount As Integer

        Try
            Dim intTypeID As Integer
            Dim vcTypeDescription As String
            Dim intTypeActive As Integer

            Using sqlconnection As New SqlClient.SqlConnection(strConnectionString)
                sqlconnection.Open()

                Dim dsProductType As DataSet
                ' PRODUCTTYPE is read once, before the loop. Later inserts are not added to this
                ' copy, so a ProductGroupId that appears twice in dsSource passes the lookup twice
                ' and is inserted twice.
                Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT fldProductTypeID, fldProductTypeDescription, fldProductTypeActive, fldProductTypeOrder, fldProductTypeIsSubOp, ProductExoGroupID FROM PRODUCTTYPE", sqlconnection, Nothing)
                    Dim dsa As New SqlClient.SqlDataAdapter(sqlcommand)

                    dsProductType = New DataSet
                    dsa.Fill(dsProductType, "PRODUCTTYPE")
                End Using

                intTypeCount = 0
                For Each drSource As DataRow In dsSource.Tables(0).Rows
                    intTypeID = CInt(drSource.Item("ProductGroupId"))

                    vcTypeDescription = CStr(drSource.Item("Description"))

                    ' CBool on a DBNull IsActive throws, which exits through the outer Catch and
                    ' stops processing of all remaining groups.
                    If CBool(drSource.Item("IsActive")) = True Then
                        intTypeActive = 1
                    Else
                        intTypeActive = 0
                    End If

                    Dim intParentId As Integer = drSource.Item("ProductGroupId")

                    ' The id is an Integer, so it is concatenated into the filter without quotes;
                    ' id 7 gives "fldProductTypeID = 7".
                    If dsProductType.Tables(0).Select("fldProductTypeID = " & intTypeID).Length = 0 Then
                        ' The counter rises before the insert runs. If ExecuteNonQuery throws, the
                        ' loop ends, and the returned count still includes that failed row.
                        intTypeCount = intTypeCount + 1
                        ' IDENTITY_INSERT is switched on around the insert so the stored id equals
                        ' the source ProductGroupId. fldProductTypeOrder gets the same number, so
                        ' types sort by source id. Only the description is a parameter; both
                        ' integers are concatenated.
                        Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SET IDENTITY_INSERT PRODUCTTYPE ON; INSERT INTO PRODUCTTYPE(fldProductTypeID, fldProductTypeDescription, fldProductTypeActive, fldProductTypeOrder) VALUES (" _
                                                                            & intTypeID & ",@fldProductTypeDescription," & intTypeActive & "," & intTypeID & "); SET IDENTITY_INSERT PRODUCTTYPE OFF;", sqlconnection, Nothing)
                            sqlcommand.Parameters.AddWithValue("@fldProductTypeDescription", vcTypeDescription)
                            sqlcommand.ExecuteNonQuery()
                        End Using

                    End If
                Next
                sqlconnection.Close()
            End Using
        Catch ex As Exception
            Log.LogInfo(ex.ToString)
            Log.LogError(ex.ToString)
        End Try

        ' Returns 0 when dsSource has no rows, when every group already exists, or when the
        ' connection fails to open.
        Return intTypeCount
    End Function

    ''' <summary>
    ''' Upserts products from dsSource.Tables(0) into the plant control product table, matching on
    ''' product code. It then makes sure each product has a ProductAdditional row whose
    ''' ProductTraceble flag mirrors the source IsSerialTracked. Both target tables are read once,
    ''' before the loop, and matching uses those copies.
    ''' </summary>
    Friend Shared Sub Product_Insert(g_strPCSConnectionString As String, dsSource As DataSet)
        Try

            Using sqlconnection As New SqlClient.SqlConnection(g_strPCSConnectionString)
                sqlconnection.Open()

                Dim dsProductAdditional As DataSet = clsPCSProductAdditional.GetDataSet(sqlconnection)
                Dim dsProduct As DataSet = clsPCSProduct.GetDataSet(sqlconnection)
                ' The value GetID returns for "Stock" is fetched once per run and passed to every
                ' inserted product.
                Dim lngPalletLocationID As Long = clsPCSProductLocation.GetID(sqlconnection, "Stock", False)

                For Each dr As DataRow In dsSource.Tables(0).Rows
                    ' From here to the inner Try, source fields are read and converted outside
                    ' that Try. A DBNull in IsSerialTracked, Code, ProductId, Description,
                    ' ExtendedDescription, IsActive, ProductGroupId or LastCost reaches the outer
                    ' Catch and stops all remaining rows, not just this one.
                    Dim blnIsSerialTracked As Boolean = dr.Item("IsSerialTracked")

                    Dim ProductCode As String = dr.Item("Code")
                    Dim ProductID As Long = dr.Item("ProductId")
                    ' Mid keeps at most the first 50 characters: a 70-character text is cut to
                    ' characters 1 through 50, and a shorter one is kept whole.
                    Dim ProductGeneralStatement As String = Mid(dr.Item("ExtendedDescription"), 1, 50)
                    Dim ProductDescription As String = Mid(dr.Item("Description"), 1, 50)
                    ' From here on, any variable not assigned from dr is a fixed default for a
                    ' column the source does not supply.
                    Dim ProductMinPrice As Decimal = 0
                    Dim ProductPrice As Decimal = 0
                    Dim ProductCost As Decimal = 0
                    Dim ProductTaxCode As Short = 0
                    Dim ProductCustomerStatement1 As String = ""
                    Dim ProductCategoryID As Long = 0
                    Dim ProductBrandNameID As Long = 0
                    Dim ProductClassID As Long = 0
                    Dim ProductTypeOrder As Long = 0
                    Dim ProductAreaID As Long = 0
                    Dim ProductSortOrder As Long = 0
                    Dim ProductActive As Boolean = dr.Item("IsActive")
                    Dim ProductWeightBased As Boolean = False
                    Dim ProductWeight As Decimal = 0
                    Dim ProductPromotion As Boolean = False
                    Dim ProductQuantityLimit As Decimal = 0
                    Dim ProductTypeID As Integer = dr.Item("ProductGroupId")
                    Dim intProductAsset As Boolean = True
                    Dim intProductPriceBreak As Boolean = False
                    Dim intCustomProduct As Short = 0
                    Dim ProductEANBarcode As String = "N/A"
                    Dim ProductSupplierID As String = "N/A"
                    Dim ProductSupplierStatement2 As String = ""
                    ' The source LastCost is carried as the tariff on insert and is written to
                    ' fldProductValue on update.
                    Dim ProductTariff As Decimal = dr.Item("LastCost")
                    Dim ProductLastModify As Decimal = 0
                    Dim ProductMachineSyncLastDate As Integer = 0
                    Dim ProductStockOnHand As Decimal = 0
                    Dim ProductLastSync As DateTime = Now
                    Dim ProductStockWarning As Boolean = False
                    Dim ProductLastStocktakeDate As DateTime = Now
                    Dim ProductCustomStatement4 As String = ""
                    Dim ProductSupplierCost As Decimal = 0
                    Dim ProductLastDepDate As Decimal = 0
                    Dim ProductCustomStatement3 As String = ""
                    Dim ProductLastInvDate As Decimal = 0
                    Dim ProductStockOnOrder As Decimal = 0
                    Dim ProductIsBonus As Boolean = False
                    Dim ProductMachineTreeId As Integer = 0
                    Dim ProductMachineSalesTypeId As Integer = 0
                    Dim ProductStatementLine As String = ""
                    ' New products are always inserted with this flag False. The source
                    ' serial-tracking value is stored only in the ProductAdditional row further
                    ' down.
                    Dim ProductIsSerialTracked As Boolean = False
                    Dim ProductCommission As Decimal = 0
                    Dim ProductFreightCost As Decimal = 0
                    Dim ProductGLCode As String = ""
                    Dim ProductCostCentre As String = ""
                    Dim ProductPriceModifyPercent As Decimal = 0
                    Dim ProductPriceModifyAmount As Decimal = 0
                    Dim RepCommisionPercent1 As Decimal = 0
                    Dim RepCommisionPercent2 As Decimal = 0
                    Dim RepCommisionPercent3 As Decimal = 0
                    Dim RepCommisionPercent4 As Decimal = 0
                    Dim RepCommisionPercent5 As Decimal = 0
                    Dim RepCommisionPercent6 As Decimal = 0
                    Dim RepCommisionPercent7 As Decimal = 0
                    Dim RepCommisionPercent8 As Decimal = 0
                    Dim RepAreaID1 As Long = 0
                    Dim RepCommisionAmount As Decimal = 0
                    Dim RepAreaID2 As Long = 0
                    Dim RepAreaID3 As Long = 0
                    Dim isBillable As Boolean = False
                    Dim isCostPercentage As Boolean = False
                    Dim ProductFreightMethodID As Integer = 0
                    Dim CreatedBy As Boolean = False
                    Dim SortOrder As Decimal = 0
                    Dim Discount As Decimal = 0
                    Dim MarginAmount As Decimal = 0
                    Dim MarginPercent As Decimal = 0
                    Dim IsDiscountable As Boolean = False
                    Dim ProductMinQuantity As Decimal = 0
                    Dim ProductMaxQuantity As Decimal = 0
                    Dim ProductSegment4Id As Integer = 0
                    Dim ProductSegment5Id As String = ""
                    Dim ProductSegment6Id As String = ""
                    Dim ProductValue1 As Decimal = 0
                    Dim ProductValue2 As Decimal = 0
                    Dim ProductValue3 As Decimal = 0
                    Dim ProductValue4 As Decimal = 0
                    Dim ProductValue5 As Decimal = 0
                    Dim ProductValue6 As Decimal = 0
                    Dim ProductValue7 As Decimal = 0
                    Dim IsProductTrackable As Boolean = False


                    ' This inner Try covers only the filters and database writes for one product.
                    ' A failure here is logged and the loop moves on to the next row.
                    Try
                        ' The code is quoted inside a DataTable filter, so a code containing an
                        ' apostrophe breaks the expression, throws, and that product is skipped.
                        ' The cached table is not updated after an insert, so a code repeated in
                        ' dsSource is inserted again rather than updated.
                        If dsProduct.Tables(0).Select("fldProductCode = '" & ProductCode & "'").Length = 0 Then
                            clsPCSProduct.Insert(sqlconnection, ProductCode, ProductID, ProductGeneralStatement, ProductDescription, ProductMinPrice, ProductPrice, ProductCost, ProductTaxCode, ProductCustomerStatement1, ProductCategoryID, ProductBrandNameID, ProductClassID, ProductTypeOrder, ProductAreaID, ProductSortOrder,
                                              ProductActive, ProductWeightBased, ProductWeight, ProductPromotion, ProductQuantityLimit, ProductTypeID, intProductAsset, intProductPriceBreak, intCustomProduct, ProductEANBarcode, ProductSupplierID, ProductSupplierStatement2, ProductSupplierCost, ProductTariff, ProductLastModify, ProductMachineSyncLastDate, ProductStockOnHand, ProductStockOnOrder, ProductLastSync, ProductStockWarning,
                                              ProductLastStocktakeDate, ProductCustomStatement3, ProductCustomStatement4, ProductLastDepDate, ProductLastInvDate, ProductIsBonus, ProductMachineTreeId, ProductMachineSalesTypeId, lngPalletLocationID, ProductStatementLine, ProductIsSerialTracked, ProductCommission, ProductFreightCost, ProductGLCode, ProductCostCentre, ProductPriceModifyPercent, ProductPriceModifyAmount,
                                              RepCommisionPercent1, RepCommisionPercent2, RepCommisionPercent3, RepCommisionPercent4, RepCommisionPercent5, RepCommisionPercent6, RepCommisionPercent7, RepCommisionPercent8, RepAreaID1, RepCommisionAmount, RepAreaID2, RepAreaID3, isBillable, isCostPercentage, ProductFreightMethodID, CreatedBy, SortOrder, Discount, MarginAmount, MarginPercent,
                                              IsDiscountable, ProductMinQuantity, ProductMaxQuantity, ProductSegment4Id, ProductSegment5Id, ProductSegment6Id, ProductValue1, ProductValue2, ProductValue3, ProductValue4, ProductValue5, ProductValue6, ProductValue7, IsProductTrackable)

                        Else
                            ' An existing product gets only five columns refreshed: general
                            ' statement, description, active flag, type and value. Every other
                            ' column keeps its current data.
                            clsPCSProduct.Update(sqlconnection, ProductCode, New SqlClient.SqlParameter() {
                                                 New SqlClient.SqlParameter("@fldProductGeneralStatement", ProductGeneralStatement),
                                                 New SqlClient.SqlParameter("@fldProductDescription", ProductDescription),
                                                 New SqlClient.SqlParameter("@fldProductActive", ProductActive),
                                                 New SqlClient.SqlParameter("@fldProductTypeID", ProductTypeID),
                                                 New SqlClient.SqlParameter("@fldProductValue", ProductTariff)
                                                 })
                        End If

                        ' Uses the same quoted-code filter, this time against the
                        ' ProductAdditional copy read before the loop.
                        Dim drProductAdditional() As DataRow = dsProductAdditional.Tables(0).Select("ProductCode ='" & ProductCode & "'")
                        If drProductAdditional.Length = 0 Then
                            ' A missing ProductAdditional row is created with defaults, unit
                            ' "EACH", and the traceable flag taken from the source row.
                            clsPCSProductAdditional.Insert(sqlconnection, Now, ProductCode, 0D, 0, "", False, "", "", Now, 0D, 0D, "", False, True, "EACH", blnIsSerialTracked, False, False, False, Nothing)
                        ElseIf drProductAdditional(0).Item("ProductTraceble") <> blnIsSerialTracked Then
                            Dim ProductAdditionalID As Guid = drProductAdditional(0).Item("ProductAdditionalID")
                            clsPCSProductAdditional.Update(sqlconnection, ProductAdditionalID, New SqlClient.SqlParameter() {
                                                           New SqlClient.SqlParameter("@ProductTraceble", blnIsSerialTracked)
                                                           })
                        End If

                    Catch ex As Exception
                        Log.LogError(ex.ToString)
                    End Try
                Next

                sqlconnection.Close()
            End Using

        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a plant control stock transaction for each non-serial balance in dsSource
    ''' (ProductCode, Description, Quantity), but only when GetID reports none for that code and
    ''' location description. Existing transactions are left untouched, so later quantity changes in
    ''' the source are not applied.
    ''' </summary>
    Friend Shared Sub Product_Location(strPCSConnectionString As String, dsSource As DataSet)
        Dim strProductCode As String
        Dim strPalletSerialNo As String = ""
        Dim lngTransactionID As Long
        Dim strPalletDescription As String = ""
        Dim decQuantity As Decimal
        Dim dsLocation As DataSet
        Dim drArray As DataRow()
        Dim intPalletLocationID As Integer
        ' One Try wraps the whole loop, so the first failing row stops every row after it. The log
        ' line then names the code being processed.
        Try
            Using SqlConnection As New SqlClient.SqlConnection(strPCSConnectionString)
                SqlConnection.Open()

                ' PalletLocation is read once so each source location description can be mapped to
                ' a pallet location id.
                Using SqlCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT fldPalletLocationID, fldPalletLocationDescription, fldPalletLocationActive, fldPalletLocationLabel FROM PalletLocation", SqlConnection, Nothing)
                    Dim sdaLocation As SqlClient.SqlDataAdapter
                    sdaLocation = New SqlClient.SqlDataAdapter(SqlCommand)

                    dsLocation = New DataSet
                    sdaLocation.Fill(dsLocation, "PalletLocation")
                End Using

                For Each drSource As DataRow In dsSource.Tables(0).Rows
                    ' The product code is trimmed; the location description is used exactly as
                    ' read, both for GetID and for the pallet location lookup.
                    strProductCode = drSource.Item("ProductCode").ToString.Trim
                    strPalletDescription = CStr(drSource.Item("Description"))
                    decQuantity = CDec(drSource.Item("Quantity"))

                    ' The location description is passed where Product_Serial_Number passes a
                    ' serial. A returned 0 is treated as "no transaction yet".
                    lngTransactionID = clsPCSTransaction.GetID(SqlConnection, strProductCode, strPalletDescription, False)

                    If lngTransactionID = 0 Then
                        ' The description is quoted into the filter, so an apostrophe in a
                        ' location name throws and, because of the single outer Try, ends the run.
                        drArray = dsLocation.Tables(0).Select("fldPalletLocationDescription = '" & strPalletDescription & "'")

                        If drArray.Length > 0 Then
                            intPalletLocationID = drArray(0).Item("fldPalletLocationID")
                        Else
                            ' When no pallet location matches the description, the transaction is
                            ' linked to location id 5.
                            intPalletLocationID = 5
                        End If

                        ' The transaction is created with an empty serial and the fixed arguments
                        ' 1 and 0D. The UPDATE below needs the id returned here, so the two steps
                        ' must stay in this order.
                        lngTransactionID = clsPCSTransaction.SaveDefault(SqlConnection, strProductCode, strPalletSerialNo, 1, 0D)

                        ' Sets StockQty to the source balance (a Quantity of 24.5 becomes StockQty
                        ' 24.5), resets StockConsumed to 0 and clears NonTraceableNote.
                        Using SqlCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE [TRANSACTION] SET NonTraceableNote = '', StockQty = @Qty, StockConsumed = 0 WHERE (fldTransactionID = @fldTransactionID)", SqlConnection, Nothing)
                            SqlCommand.Parameters.AddWithValue("@Qty", decQuantity)
                            SqlCommand.Parameters.AddWithValue("@fldTransactionID", lngTransactionID)
                            SqlCommand.ExecuteNonQuery()
                        End Using

                        ' Each transaction created here gets one TransactionAdditional row with a
                        ' fresh GUID key. It ties the transaction to the resolved pallet location
                        ' and stamps both times from the server clock.
                        Using SqlCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO TransactionAdditional (TransactionAdditionalID, fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime) VALUES (@GuidID,@TransactionID,@LocationID, GETDATE(), GETDATE())", SqlConnection, Nothing)
                            SqlCommand.Parameters.AddWithValue("@GuidID", Guid.NewGuid())
                            SqlCommand.Parameters.AddWithValue("@TransactionID", lngTransactionID)
                            SqlCommand.Parameters.AddWithValue("@LocationID", intPalletLocationID)
                            SqlCommand.ExecuteNonQuery()
                        End Using
                    End If
                Next

                SqlConnection.Close()
            End Using
        Catch ex As Exception
            ' strPalletSerialNo stays empty throughout this method, so the logged serial is always
            ' blank.
            Log.LogError("Code: " & strProductCode & " Serial: " & strPalletSerialNo & ":" & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same flow as Product_Location, but per serial number, using Code, SerialNumber
    ''' and Description. A transaction is created only when none exists for that code and serial,
    ''' and no quantity update follows SaveDefault.
    ''' </summary>
    Friend Shared Sub Product_Serial_Number(strPCSConnectionString As String, dsSource As DataSet)
        Dim strProductCode As String
        Dim strPalletSerialNo As String
        Dim lngTransactionID As Long

        Dim dsLocation As DataSet
        Dim drArray As DataRow()
        Dim intPalletLocationID As Integer
        Dim strPalletDescription As String

        Try
            Using SqlConnection As New SqlClient.SqlConnection(strPCSConnectionString)
                SqlConnection.Open()

                Using SqlCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT fldPalletLocationID, fldPalletLocationDescription, fldPalletLocationActive, fldPalletLocationLabel FROM PalletLocation", SqlConnection, Nothing)
                    Dim sdaLocation As SqlClient.SqlDataAdapter
                    sdaLocation = New SqlClient.SqlDataAdapter(SqlCommand)

                    dsLocation = New DataSet
                    sdaLocation.Fill(dsLocation, "PalletLocation")
                End Using

                For Each drSource As DataRow In dsSource.Tables(0).Rows
                    strProductCode = drSource.Item("Code").ToString.Trim
                    strPalletSerialNo = drSource.Item("SerialNumber").ToString.Trim
                    strPalletDescription = CStr(drSource.Item("Description"))
                    ' Code and serial are trimmed before both the lookup and the save, so source
                    ' padding alone does not produce a second transaction for the same serial.
                    lngTransactionID = clsPCSTransaction.GetID(SqlConnection, strProductCode, strPalletSerialNo)

                    If lngTransactionID = 0 Then
                        drArray = dsLocation.Tables(0).Select("fldPalletLocationDescription = '" & strPalletDescription & "'")

                        If drArray.Length > 0 Then
                            intPalletLocationID = drArray(0).Item("fldPalletLocationID")
                        Else
                            ' Uses the same fallback to location id 5 as Product_Location when no
                            ' description matches.
                            intPalletLocationID = 5
                        End If

                        ' The serial is passed to SaveDefault here, where Product_Location passes
                        ' an empty string.
                        lngTransactionID = clsPCSTransaction.SaveDefault(SqlConnection, strProductCode, strPalletSerialNo, 1, 0D)

                        Using SqlCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO TransactionAdditional (TransactionAdditionalID, fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime) VALUES (@GuidID,@TransactionID,@LocationID, GETDATE(), GETDATE())", SqlConnection, Nothing)
                            SqlCommand.Parameters.AddWithValue("@GuidID", Guid.NewGuid())
                            SqlCommand.Parameters.AddWithValue("@TransactionID", lngTransactionID)
                            SqlCommand.Parameters.AddWithValue("@LocationID", intPalletLocationID)
                            SqlCommand.ExecuteNonQuery()
                        End Using
                    End If
                Next

                SqlConnection.Close()

            End Using
        Catch ex As Exception
            ' The variables hold the row being processed when the exception occurred, so the log
            ' identifies the failing item. A failure before the first row logs empty values.
            Log.LogError("Code: " & strProductCode & " Serial: " & strPalletSerialNo & ":" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Adds alternate barcodes from dsSource.Tables(0) (Code, Barcode) to ProductBarcodes, skipping
    ''' any code/barcode pair already stored. Existing rows are never updated or removed.
    ''' </summary>
    Friend Shared Sub Product_Barcode(g_strPCSConnectionString As String, dsSource As DataSet)
        Dim dsProductAltBarcode As DataSet
        Dim strProductCode As String
        Dim strProductAltBarcode As String
        Try
            Using sqlConnection As New SqlClient.SqlConnection(g_strPCSConnectionString)
                sqlConnection.Open()

                Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT * FROM ProductBarcodes", sqlConnection, Nothing)
                    Dim dsa As SqlClient.SqlDataAdapter
                    dsa = New SqlClient.SqlDataAdapter(sqlcommand)

                    dsProductAltBarcode = New DataSet
                    dsa.Fill(dsProductAltBarcode, "ProductBarcodes")
                End Using

                For Each drSource As DataRow In dsSource.Tables(0).Rows
                    ' Code is read outside the inner Try, so a DBNull code ends the whole loop
                    ' through the outer Catch.
                    strProductCode = drSource.Item("Code")
                    ' All spaces are removed before matching and storing; "93 1234 5" becomes
                    ' "9312345", so differently spaced copies of one barcode count as the same
                    ' barcode.
                    strProductAltBarcode = drSource.Item("Barcode").ToString.Replace(" ", "").Trim()

                    ' Both values are quoted into the filter outside the inner Try, so an
                    ' apostrophe in either one ends the whole run. The cached table is not
                    ' refreshed, so a pair repeated in dsSource is inserted twice.
                    If dsProductAltBarcode.Tables(0).Select("(fldProductCode = '" & strProductCode & "') AND (fldProductAltBarcodes = '" & strProductAltBarcode & "')").Length = 0 Then
                        ' A failed insert is logged with its code and barcode, and the loop
                        ' continues with the next row.
                        Try
                            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO ProductBarcodes(fldProductCode, fldProductAltBarcodes, fldProductAltSupplier, fldProductAltSupplierCode) VALUES (@fldProductCode, @fldProductAltBarcodes, 'N/A', N'N/A')", sqlConnection, Nothing)
                                sqlcommand.Parameters.AddWithValue("@fldProductCode", strProductCode)
                                sqlcommand.Parameters.AddWithValue("@fldProductAltBarcodes", strProductAltBarcode)
                                sqlcommand.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            Log.LogError("Code -" & strProductCode & ":" & strProductAltBarcode & "(" & ex.ToString & ")")
                        End Try
                    End If
                Next

                sqlConnection.Close()
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a stocktake header into ABS.Stocktake on the caller's open connection and returns
    ''' the new identity from SCOPE_IDENTITY. After a logged exception the function ends without a
    ''' Return, so it yields 0, which callers can take as failure.
    ''' </summary>
    Friend Shared Function StocktakeInsert(scConnection As SqlClient.SqlConnection, strDescription As String, dtCountedOn As DateTime, intLocationId As Integer, blnIsSynced As Boolean) As Integer
        Try
            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO ABS.Stocktake (Description, CountedOn, LocationId, IsSynced) VALUES (@Description, @CountedOn, @LocationId, @IsSynced); SELECT SCOPE_IDENTITY() AS [ID]", scConnection, Nothing)
                sqlcommand.Parameters.Add("@Description", SqlDbType.NVarChar).Value = strDescription
                ' SqlDbType.Date keeps only the date part, so a count taken at 14:30 is stored as
                ' that day alone.
                sqlcommand.Parameters.Add("@CountedOn", SqlDbType.Date).Value = dtCountedOn
                sqlcommand.Parameters.Add("@LocationId", SqlDbType.Int).Value = intLocationId
                sqlcommand.Parameters.Add("@IsSynced", SqlDbType.Bit).Value = blnIsSynced

                Return CInt(sqlcommand.ExecuteScalar())
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one stocktake line under intStocktakeId and returns its identity, or 0 after a
    ''' logged failure. The header from StocktakeInsert has to exist first to supply that id.
    ''' </summary>
    Friend Shared Function StocktakeLineInsert(scConnection As SqlClient.SqlConnection, intStocktakeId As Integer, intProductId As Integer, decQuantity As Decimal, strSerialNumbers As String) As Integer
        Try

            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO ABS.StocktakeLine (StocktakeId, ProductId, Quantity, SerialNumbers) VALUES (@StocktakeId, @ProductId, @Quantity, @SerialNumbers); SELECT SCOPE_IDENTITY() AS [ID]", scConnection, Nothing)
                sqlcommand.Parameters.Add("@StocktakeId", SqlDbType.Int).Value = intStocktakeId
                sqlcommand.Parameters.Add("@ProductId", SqlDbType.Int).Value = intProductId
                ' Quantity is sent as SqlDbType.Money, which carries four decimal places.
                sqlcommand.Parameters.Add("@Quantity", SqlDbType.Money).Value = decQuantity
                sqlcommand.Parameters.Add("@SerialNumbers", SqlDbType.NVarChar).Value = strSerialNumbers

                Return CInt(sqlcommand.ExecuteScalar())
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Sets the IsSynced flag of one stocktake. With no declared return type, the function returns
    ''' True or False boxed as Object. It returns True once the statement runs, even if no row
    ''' matched, and False after a logged exception.
    ''' </summary>
    Friend Shared Function StocktakeUpdate(scConnection As SqlClient.SqlConnection, intStocktakeId As Integer, blnIsSynced As Boolean)
        Try
            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE ABS.Stocktake SET IsSynced = @IsSynced WHERE (StocktakeId = @StocktakeId)", scConnection, Nothing)
                sqlcommand.Parameters.AddWithValue("@StocktakeId", intStocktakeId)
                sqlcommand.Parameters.AddWithValue("@IsSynced", blnIsSynced)
                sqlcommand.ExecuteNonQuery()
            End Using

            Return True
        Catch ex As Exception
            Log.LogError(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does the same for ABS.Transfer as StocktakeUpdate does for stocktakes, but declares Boolean.
    ''' True does not mean that a row matched.
    ''' </summary>
    Friend Shared Function StockTransferUpdate(SqlConnection As SqlClient.SqlConnection, intTransferId As Integer, blnIsSynced As Boolean) As Boolean
        Try
            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE ABS.Transfer SET IsSynced = @IsSynced WHERE (TransferId = @TransferId)", SqlConnection, Nothing)
                sqlcommand.Parameters.AddWithValue("@TransferId", intTransferId)
                sqlcommand.Parameters.AddWithValue("@IsSynced", blnIsSynced)
                sqlcommand.ExecuteNonQuery()
            End Using

            Return True
        Catch ex As Exception
            Log.LogError(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a transfer header and returns its identity, or 0 after a logged failure.
    ''' TransactionDate is sent as SqlDbType.Date, so its time part is dropped.
    ''' </summary>
    Friend Shared Function StockTransferInsert(scConnection As SqlClient.SqlConnection, strDescription As String, dtTransactionDate As DateTime, blnIsSynced As Boolean) As Integer
        Try
            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO ABS.Transfer (Description, TransactionDate, IsSynced) VALUES (@Description, @TransactionDate, @IsSynced); SELECT SCOPE_IDENTITY() AS [ID]", scConnection, Nothing)
                sqlcommand.Parameters.Add("@Description", SqlDbType.NVarChar).Value = strDescription
                sqlcommand.Parameters.Add("@TransactionDate", SqlDbType.Date).Value = dtTransactionDate
                sqlcommand.Parameters.Add("@IsSynced", SqlDbType.Bit).Value = blnIsSynced

                Return CInt(sqlcommand.ExecuteScalar())
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one transfer line under TransferId, recording both FromLocation and ToLocation with
    ''' the quantity as Money. It returns the line's identity, or 0 after a logged failure.
    ''' strSalesOrderNumber is stored as SourceSalesOrderNumber.
    ''' </summary>
    Friend Shared Function StockTransferLineInsert(scConnection As SqlClient.SqlConnection, TransferId As Integer, intProductId As Integer, FromLocation As Integer, ToLocation As Integer, decQuantity As Decimal, SerialNumbers As String, strSalesOrderNumber As String) As Integer
        Try
            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO ABS.TransferLine (TransferId, ProductId, FromLocation, ToLocation, Quantity, SerialNumbers, SourceSalesOrderNumber) VALUES (@TransferId, @ProductId, @FromLocation, @ToLocation, @Quantity, @SerialNumbers, @SourceSalesOrderNumber); SELECT SCOPE_IDENTITY() AS [ID]", scConnection, Nothing)
                sqlcommand.Parameters.Add("@TransferId", SqlDbType.Int).Value = TransferId
                sqlcommand.Parameters.Add("@ProductId", SqlDbType.Int).Value = intProductId
                sqlcommand.Parameters.Add("@FromLocation", SqlDbType.Int).Value = FromLocation
                sqlcommand.Parameters.Add("@ToLocation", SqlDbType.Int).Value = ToLocation
                sqlcommand.Parameters.Add("@Quantity", SqlDbType.Money).Value = decQuantity
                sqlcommand.Parameters.Add("@SerialNumbers", SqlDbType.NVarChar).Value = SerialNumbers
                sqlcommand.Parameters.Add("@SourceSalesOrderNumber", SqlDbType.NVarChar).Value = strSalesOrderNumber

                Return CInt(sqlcommand.ExecuteScalar())
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a purchase delivery with IsSynced fixed at 1 and TransactionDate set to the current
    ''' time, returning the new PurchaseDeliveryId. Supplier and location ids are Integer arguments
    ''' concatenated into the text, so they can only contribute digits and a sign; the strings
    ''' travel as parameters.
    ''' </summary>
    Friend Shared Function PurchaseDeliveryInsert(SqlConnectionSybizTrans As SqlClient.SqlConnection, intSupplierId As Integer, strReference As String, dtDeliveryDate As DateTime, strPONumber As String, intLocationID As Integer) As Integer
        Try
            Dim newPurchaseDeliveryId As Integer

            newPurchaseDeliveryId = 0
            ' Dates are sent as "yyyy-MM-dd HH:mm:ss" text and converted on the server with style
            ' 102.
            Using cmdpcs As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO ABS.PurchaseDelivery (SupplierId, Reference, TransactionDate, DeliveryDate, IsSynced, SourceSalesOrderNumber,LocationID) VALUES (" _
                                                                            & intSupplierId & ", @Reference, CONVERT(DATETIME, @TransactionDate, 102), CONVERT(DATETIME, @DeliveryDate, 102), 1, @SourceSalesOrderNumber, " _
                                                                            & intLocationID & "); SELECT SCOPE_IDENTITY() AS [ID]", SqlConnectionSybizTrans, Nothing)
                ' A Nothing reference or PO number is stored as an empty string rather than NULL.
                cmdpcs.Parameters.AddWithValue("@Reference", If(strReference, ""))
                cmdpcs.Parameters.AddWithValue("@TransactionDate", Format(Now, "yyyy-MM-dd HH:mm:ss"))
                cmdpcs.Parameters.AddWithValue("@DeliveryDate", Format(dtDeliveryDate, "yyyy-MM-dd HH:mm:ss"))
                cmdpcs.Parameters.AddWithValue("@SourceSalesOrderNumber", If(strPONumber, ""))
                ' SCOPE_IDENTITY returns a decimal, which is converted implicitly to Integer here.
                newPurchaseDeliveryId = cmdpcs.ExecuteScalar()
            End Using

            Return newPurchaseDeliveryId
        Catch ex As Exception
            ' After a logged failure the function falls through without a Return and yields 0.
            Log.LogError(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Sets IsSynced to 0 and replaces SourceSalesOrderNumber on one delivery, so a record inserted
    ''' with 1 by PurchaseDeliveryInsert becomes unsynced after this call. It returns True in every
    ''' case, including after a logged exception, so it cannot signal failure.
    ''' </summary>
    Friend Shared Function PurchaseDeliveryUpdate(SqlConnection As SqlClient.SqlConnection, intDeliveryID As Integer, strSourceSalesOrderNumber As String) As Boolean
        Try
            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE ABS.PurchaseDelivery SET IsSynced = 0, SourceSalesOrderNumber = @SourceSalesOrderNumber WHERE (PurchaseDeliveryId = @PurchaseDeliveryId)", SqlConnection, Nothing)
                sqlcommand.Parameters.AddWithValue("@PurchaseDeliveryId", intDeliveryID)
                sqlcommand.Parameters.AddWithValue("@SourceSalesOrderNumber", strSourceSalesOrderNumber)
                sqlcommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Changes only the LocationID of one delivery. Like PurchaseDeliveryUpdate, it returns True
    ''' whether or not the update succeeded.
    ''' </summary>
    Friend Shared Function PurchaseDeliveryUpdateLocation(SqlConnection As SqlClient.SqlConnection, intDeliveryID As Integer, lngLocationID As Long) As Boolean
        Try
            Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE ABS.PurchaseDelivery SET  LocationID = @LocationID WHERE (PurchaseDeliveryId = @PurchaseDeliveryId)", SqlConnection, Nothing)
                sqlcommand.Parameters.AddWithValue("@PurchaseDeliveryId", intDeliveryID)
                sqlcommand.Parameters.AddWithValue("@LocationID", lngLocationID)
                sqlcommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try
        Return True
    End Function

#Region "SMS"
    ''' <summary>
    ''' Copies product groups into the SMS ProductType table, writing only id and name. It follows
    ''' Product_Type_Insert: one up-front read, IDENTITY_INSERT so ProductTypeID equals
    ''' ProductGroupId, no updates to existing rows, and the inserted count as the result.
    ''' </summary>
    Friend Shared Function SMS_Product_Type_Insert(strConnectionString As String, dsSource As DataSet) As Integer
        Dim intTypeCount As Integer

        Try
            Dim intTypeID As Integer
            Dim vcTypeDescription As String

            Using sqlconnection As New SqlClient.SqlConnection(strConnectionString)
                sqlconnection.Open()

                Dim dsProductType As DataSet
                Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT ProductTypeID, ProductType FROM ProductType", sqlconnection, Nothing)
                    Dim dsa As New SqlClient.SqlDataAdapter(sqlcommand)

                    dsProductType = New DataSet
                    dsa.Fill(dsProductType, "ProductType")
                End Using

                intTypeCount = 0
                For Each drSource As DataRow In dsSource.Tables(0).Rows
                    intTypeID = CInt(drSource.Item("ProductGroupId"))

                    vcTypeDescription = CStr(drSource.Item("Description"))
                    Dim blnIsActive As Boolean = CBool(drSource.Item("IsActive"))

                    Dim intParentId As Integer = drSource.Item("ProductGroupId")

                    If dsProductType.Tables(0).Select("ProductTypeID = " & intTypeID).Length = 0 Then
                        ' Counts the same way as Product_Type_Insert: a row whose insert throws is
                        ' already counted, and that exception ends the loop.
                        intTypeCount = intTypeCount + 1
                        Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SET IDENTITY_INSERT ProductType ON; INSERT INTO ProductType(ProductTypeID, ProductType) VALUES (" _
                                                                           & intTypeID & ",@ProductType); SET IDENTITY_INSERT ProductType OFF;", sqlconnection, Nothing)
                            sqlcommand.Parameters.AddWithValue("@ProductType", vcTypeDescription)
                            sqlcommand.ExecuteNonQuery()
                        End Using
                    End If


                Next
                sqlconnection.Close()
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return intTypeCount
    End Function


    ''' <summary>
    ''' Upserts products into the SMS Product table from dsScr.Tables(0), matching ProductPLUCode to
    ''' the source Code against a copy of the table read once before the loop. It returns False if
    ''' any exception ends the run and True otherwise. Rows written before a failure stay written,
    ''' because no database transaction wraps the loop.
    ''' </summary>
    Friend Shared Function SMS_Product_Insert(strConnectionString As String, dsScr As DataSet) As Boolean
        Dim blnResult_SMS As Boolean

        Try
            blnResult_SMS = True

            Dim dsProduct As DataSet = Nothing

            Dim strProductPLUCode As String
            Dim drArray() As DataRow
            Dim intProductId As Integer

            Dim intProductTypeID As Integer
            Dim vcProductDescription As String
            Dim intProductPackagingID As Integer



            'Default
            Dim decProductPrice As Decimal = 0
            Dim decPriceLvl1 As Decimal = 0
            Dim decPriceLvl2 As Decimal = 0
            Dim decPriceLvl3 As Decimal = 0
            Dim decPriceLvl4 As Decimal = 0
            Dim decPriceLvl5 As Decimal = 0
            Dim decPriceLvl6 As Decimal = 0
            Dim decPriceLvl7 As Decimal = 0
            Dim decPriceLvl8 As Decimal = 0
            Dim decPriceLvl9 As Decimal = 0
            Dim decPriceLvl10 As Decimal = 0
            Dim decPriceLvl11 As Decimal = 0
            Dim decPriceLvl12 As Decimal = 0
            Dim decPriceLvl13 As Decimal = 0
            Dim decPriceLvl14 As Decimal = 0
            Dim decPriceLvl15 As Decimal = 0
            Dim decPriceLvl16 As Decimal = 0
            Dim decPriceLvl17 As Decimal = 0
            Dim decPriceLvl18 As Decimal = 0
            Dim decPriceLvl19 As Decimal = 0
            Dim decPriceLvl20 As Decimal = 0
            ' Only bdeProductInactive and intProductTax are reassigned per row; every other value
            ' declared here is sent unchanged to each insert.
            Dim bdeProductInactive As Boolean = False
            Dim bdeProductWeightBased As Boolean = False
            Dim lngCompanyTypeID As Long = 0
            Dim vcProductEANBarcode As String = "N/A"
            Dim cphCyhperType As Short = 0
            Dim vcProductAccountingCode As String = ""
            Dim intProductLocationID As Integer = 0
            Dim intProductTax As Boolean = False
            Dim decProductWeight As Decimal = 0
            Dim vcProductUnit As String = "Each"
            Dim intProductTypeOrder As Short = 0
            Dim intProductAreaID As Integer = 0
            Dim intProductGroupID As Integer = 1
            Dim decProductCost As Decimal = 0
            Dim vcProductCustomText2 As String = ""
            Dim vcProductCustomText1 As String = ""
            Dim vcProductCustomerCode As String = ""
            Dim bitProductOrderWarn As Boolean = False
            Dim vcProductBrandName As String = ""
            Dim intUnitOfMeasureID As Integer = 1

            Dim decProductCurrentQTY As Decimal = 0
            Dim decProductCurrentWeight As Decimal = 0
            Dim decPriceLvl21 As Decimal = 0
            Dim decPriceLvl22 As Decimal = 0
            Dim decPriceLvl23 As Decimal = 0
            Dim decPriceLvl24 As Decimal = 0
            Dim decPriceLvl25 As Decimal = 0
            Dim decPriceLvl26 As Decimal = 0
            Dim decPriceLvl27 As Decimal = 0
            Dim decPriceLvl28 As Decimal = 0
            Dim decPriceLvl29 As Decimal = 0
            Dim decPriceLvl30 As Decimal = 0
            Dim vcProductCustomText3 As String = ""
            Dim vcProductCustomText4 As String = ""
            Dim vcProductCustomText5 As String = ""
            Dim intPackSizeID As Integer = 0
            Dim vcProductReplacementCode1 As String = ""
            Dim vcProductReplacementCode2 As String = ""
            Dim bitProductIsSynch As Boolean = False
            Dim dtProductLastSyncBL As DateTime = Now
            Dim dtProductLastSyncBN As DateTime = Now
            Dim dtProductLastSyncFS As DateTime = Now
            Dim decProductMinPrice As Decimal = 0
            Dim vcProductGLCode As String = ""
            Dim guidProductCategoryID As Guid = Nothing
            Dim decProductFeightCost As Decimal = 0
            Dim bitProductExcludeOrderSearch As Boolean = False

            Using sqlconnection As New SqlClient.SqlConnection(strConnectionString)
                sqlconnection.Open()

                Using sqlcommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT ProductID, ProductPLUCode, ProductTypeID, ProductDescription, ProductPackagingID, ProductPrice, PriceLvl1, PriceLvl2, PriceLvl3, PriceLvl4, PriceLvl5, PriceLvl6, PriceLvl7, PriceLvl8, PriceLvl9, PriceLvl10, PriceLvl11, PriceLvl12, PriceLvl13, PriceLvl14, PriceLvl15, PriceLvl16, PriceLvl17, PriceLvl18, PriceLvl19, PriceLvl20, ProductInactive, ProductWeightBased, ProductEANBarcode, CompanyTypeID, CyhperType, ProductAccountingCode, ProductTax, ProductLocationID, ProductWeight, ProductTypeOrder, ProductAreaID, SpecieCode, ProductGroupID, ProductCost, ProductCustomText2, ProductCustomText1, ProductCustomerCode, ProductOrderWarn, ProductBrandName, UnitOfMeasureID, ProductCurrentQTY, ProductCurrentWeight, PriceLvl21, PriceLvl22, PriceLvl23, PriceLvl24, PriceLvl25, PriceLvl26, PriceLvl27, PriceLvl28, PriceLvl29, PriceLvl30, ProductCustomText3, ProductCustomText4, ProductCustomText5, ProductReplacementCode1, ProductReplacementCode2, ProductIsSynch, PackSizeID, ProductLastSyncBL, ProductLastSyncBN, ProductLastSyncFS, ProductMinPrice, ProductGLCode, ProductCategoryID, ProductFeightCost, ProductExcludeOrderSearch FROM Product", sqlconnection, Nothing)
                    Dim sda As SqlClient.SqlDataAdapter
                    sda = New SqlClient.SqlDataAdapter(sqlcommand)

                    dsProduct = New DataSet
                    sda.Fill(dsProduct, "Product")
                End Using

                For Each drSource As DataRow In dsScr.Tables(0).Rows
                    ' Rows with a null Code are skipped. Any other row needs non-null
                    ' ProductGroupId, Description and IsActive, or the conversion throws and the
                    ' run ends with False.
                    If drSource.Item("Code") IsNot DBNull.Value Then
                        strProductPLUCode = drSource.Item("Code")
                        intProductTypeID = CInt(drSource.Item("ProductGroupId"))
                        vcProductDescription = CStr(drSource.Item("Description"))
                        intProductPackagingID = 0

                        bdeProductInactive = CBool(drSource.Item("IsActive"))
                        ' A null SalesTaxCodeId, or any code other than 12, marks the product
                        ' taxed; only 12 clears the flag. For example, 12 gives False, 3 gives
                        ' True and DBNull gives True.
                        If drSource.Item("SalesTaxCodeId") Is DBNull.Value Then
                            intProductTax = True
                        Else
                            If drSource.Item("SalesTaxCodeId") = 12 Then
                                intProductTax = False
                            Else
                                intProductTax = True
                            End If

                        End If


                        ' The PLU code is quoted into the filter, so an apostrophe in a code
                        ' throws and ends the run.
                        drArray = dsProduct.Tables(0).Select("ProductPLUCode = '" & strProductPLUCode & "'")

                        ' Exactly one match updates that product's type, description, inactive
                        ' flag and tax flag, leaving its other columns as they were.
                        If drArray.Length = 1 Then
                            intProductId = drArray(0).Item("ProductID")

                            clsSMSProduct.Update(sqlconnection, intProductId, New SqlClient.SqlParameter() {New SqlClient.SqlParameter("@ProductTypeID", intProductTypeID),
                                                                                                    New SqlClient.SqlParameter("@ProductDescription", vcProductDescription),
                                                                                                    New SqlClient.SqlParameter("@ProductInactive", bdeProductInactive),
                                                                                                    New SqlClient.SqlParameter("@ProductTax", intProductTax)})
                        ElseIf drArray.Length <= 1 Then
                            ' A new product takes the source type, description, inactive flag and
                            ' tax flag; prices, cost and every other column come from the defaults
                            ' declared before the loop.
                            clsSMSProduct.Insert(sqlconnection, strProductPLUCode, intProductTypeID, vcProductDescription, intProductPackagingID, decProductPrice, decPriceLvl1, decPriceLvl2, decPriceLvl3, decPriceLvl4, decPriceLvl5, decPriceLvl6, decPriceLvl7,
                                                decPriceLvl8, decPriceLvl9, decPriceLvl10, decPriceLvl11, decPriceLvl12, decPriceLvl13, decPriceLvl14, decPriceLvl15, decPriceLvl16, decPriceLvl17,
                                                decPriceLvl18, decPriceLvl19, decPriceLvl20, bdeProductInactive, bdeProductWeightBased, lngCompanyTypeID, vcProductEANBarcode, cphCyhperType, vcProductAccountingCode, intProductLocationID, intProductTax, decProductWeight, vcProductUnit _
                                               , intProductTypeOrder, intProductAreaID, intProductGroupID, decProductCost, vcProductCustomText2, vcProductCustomText1, vcProductCustomerCode, bitProductOrderWarn, vcProductBrandName, intUnitOfMeasureID, decProductCurrentQTY _
                                                    , decProductCurrentWeight, decPriceLvl21, decPriceLvl22, decPriceLvl23, decPriceLvl24, decPriceLvl25, decPriceLvl26, decPriceLvl27, decPriceLvl28, decPriceLvl29, decPriceLvl30, vcProductCustomText3, vcProductCustomText4, vcProductCustomText5 _
               , intPackSizeID, vcProductReplacementCode1, vcProductReplacementCode2, bitProductIsSynch, dtProductLastSyncBL, dtProductLastSyncBN, dtProductLastSyncFS, decProductMinPrice, vcProductGLCode, guidProductCategoryID, decProductFeightCost, bitProductExcludeOrderSearch)
                        End If
                    End If


                Next
                sqlconnection.Close()
            End Using
        Catch ex As Exception
            ' Set on any exception, including failure to open the connection, so False means at
            ' least part of the batch was not processed.
            blnResult_SMS = False
            Log.LogError(ex.ToString)
        End Try

        Return blnResult_SMS
    End Function
#End Region
End Class
End Namespace
