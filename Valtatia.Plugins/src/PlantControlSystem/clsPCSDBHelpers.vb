' Imports supplier and product rows from a DataTable into the plant control database, then fills
' in product defaults. Each import method opens its own connection and loads existing codes and
' lookup tables into in-memory DataTables once. It then walks the import rows, choosing insert or
' update for each row by a Select on those tables, and adds newly inserted keys so later rows in
' the same batch see them. A failing row is logged and the loop moves on. SetProductDefaultValues
' runs the expiry template copy first, then column defaults, fixed SQL corrections and optional
' markup prices, all on one open connection.
Option Compare Text

Imports System.Data.SqlClient
Imports Valtatia.Plugins.SMSWinForm
Imports Valtatia.Logging

Namespace PlantControlSystem
''' <summary>
''' Holds only Shared members, so callers use it without an instance. Each public entry point takes
''' a connection string and manages its own connection.
''' </summary>
Public Class clsPCSDBHelpers

#Region "Supplier"
    ''' <summary>
    ''' Upserts suppliers keyed on SupplierCode. The result is False only when opening the
    ''' connection or loading existing codes fails. A row that fails is logged and skipped, and the
    ''' result stays True even if every row fails.
    ''' </summary>
    Friend Shared Function InsertSuppliers_Tencia(ByVal strConnectionString_PCS As String, _
                                   ByVal dtImporting As DataTable) As Boolean

        ' Starts as True and is cleared only by the outer Catch, so per-row failures never change
        ' it.
        Dim bReturn As Boolean = True

        Dim strSupplierCode As String = ""
        Dim strName As String = ""
        Dim strAddress As String = ""
        Dim strCity As String = ""
        Dim strPostCode As String = ""
        Dim strTel As String = ""
        Dim strFax As String = ""
        ' Website, second contact, active flag, regional code and EU flag are never read from the
        ' import row, so every insert sends these initial values.
        Dim strEmail As String = ""
        Dim strWeb As String = ""
        Dim strABN As String = ""
        Dim strContact1 As String = ""
        Dim strContact2 As String = ""
        Dim blnActive As Boolean = True
        Dim strState As String = ""
        Dim strRegionalCode As String = ""
        Dim blnRegionEU As Boolean = False

        Try
            Using conn As New SqlConnection(strConnectionString_PCS)
                conn.Open()

                ' Existing supplier codes are loaded once and used as a local lookup, which avoids
                ' one database query per imported row.
                Dim dtSuppliers As DataTable = clsPcsSupplier.GetSupplierCodeDataTable(conn)

                For Each dr As DataRow In dtImporting.Rows
                    Try
                        ' Appending "" turns a DBNull into an empty string before CStr.
                        ' SupplierName has no such guard, so a null name throws and that row is
                        ' logged and skipped.
                        strSupplierCode = CStr(dr.Item("SupplierCode") & "")
                        strName = CStr(dr.Item("SupplierName"))
                        strAddress = CStr(dr.Item("SupplierAddress") & "")
                        strCity = CStr(dr.Item("SupplierCity") & "")
                        strPostCode = CStr(dr.Item("SupplierPostCode") & "")
                        strState = CStr(dr.Item("SupplierState") & "")
                        strTel = CStr(dr.Item("SupplierTel") & "")
                        strFax = CStr(dr.Item("SupplierFax") & "")
                        strEmail = CStr(dr.Item("SupplierEmail") & "")
                        strContact1 = CStr(dr.Item("SupplierContact1") & "")
                        strABN = CStr(dr.Item("SupplierABN") & "")


                        ' Single quotes are doubled so a code such as O'Brien stays a valid
                        ' DataTable filter literal instead of breaking the expression.
                        If (dtSuppliers.Select("fldSupplierCode='" & strSupplierCode.Replace("'", "''") & "'").Length = 0) Then
                            clsPcsSupplier.Insert(conn, strSupplierCode, strName, strAddress, strCity, strPostCode, _
                                        strTel, strFax, strEmail, strWeb, strABN, strContact1, strContact2, blnActive, strState, _
                                        strRegionalCode, blnRegionEU)

                            ' The new code is added to the local table so a repeated code later in
                            ' the same import takes the Update branch instead of inserting a
                            ' duplicate.
                            Dim drr As DataRow = dtSuppliers.NewRow
                            drr("fldSupplierCode") = strSupplierCode
                            dtSuppliers.Rows.Add(drr)
                        Else
                            ' Only the columns listed here are changed on an existing supplier.
                            ' State is written on insert but not in this list, so an existing
                            ' supplier keeps its stored state.
                            Dim list As New List(Of SqlParameter)

                            list.Add(New SqlParameter("@fldSupplierName", strName))
                            list.Add(New SqlParameter("@fldSupplierAddress", strAddress))
                            list.Add(New SqlParameter("@fldSupplierCity", strCity))
                            list.Add(New SqlParameter("@fldSupplierPostCode", strPostCode))
                            list.Add(New SqlParameter("@fldSupplierTel", strTel))
                            list.Add(New SqlParameter("@fldSupplierFax", strFax))
                            list.Add(New SqlParameter("@fldSupplierEmail", strEmail))
                            list.Add(New SqlParameter("@fldSupplierContact1", strContact1))
                            list.Add(New SqlParameter("@fldSupplierABN", strABN))


                            clsPcsSupplier.Update(conn, strSupplierCode, list.ToArray)
                        End If

                    Catch ex As Exception
                        ' The logged code is whatever strSupplierCode held when the exception
                        ' occurred, so it pairs the error with the supplier being processed.
                        Log.LogError("clsPCSDBHelpers.InsertSuppliers Supplier Code: " & strSupplierCode, ex)
                    End Try

                Next
                conn.Close()
            End Using
        Catch ex As Exception
            bReturn = False
        End Try

        Return bReturn
    End Function
#End Region


#Region "Products"
    ''' <summary>
    ''' Upserts products plus their ProductAdditional records. Storage codes are mapped to pallet
    ''' and product locations, and category and unit-of-sale text is resolved against lookup tables.
    ''' Lookups come from the PCS database, except abbreviations, which come from the SMS database.
    ''' The optional parameters name the default type, category, species, grade and package that new
    ''' products receive.
    ''' </summary>
    Public Shared Sub InsertProducts_Tencia(ByVal strConnectionString_PCS As String, _
                                            ByVal strConnectionString_SMS As String, _
                                   ByVal dtImporting As DataTable, _
                                   Optional ByVal strDefaultSpecieCode As String = "N/A", _
                                   Optional ByVal strDefaultGradeCode As String = "N/A", _
                                   Optional ByVal strDefaultGradeDesc As String = "N/A", _
                                   Optional ByVal strDefaultPackageDesc As String = "Bulk Pack", _
                                   Optional ByVal strDefaultProductType As String = "Wholesale", _
                                   Optional ByVal strDefaultProductCategory As String = "N/A")


        ' These locals are declared once outside the row loop. Most of them keep their initial
        ' values and are passed to clsPCSProduct.Insert only to fill its positional argument list.
        Dim strProductCode As String = ""
        Dim lngEANBarcode As Long = 0
        Dim strExtendedDescription As String = ""
        Dim strDescription As String = ""
        Dim decPriceRetailCost As Decimal = 0
        Dim decPriceRetailPrice1 As Decimal = 0
        Dim decPriceRetailPrice2 As Decimal = 0
        Dim shrPriceLevel1 As Short = 0
        Dim strLabel As String = ""
        Dim intOldProductSizeID As Long = 0
        Dim intOldSpecieID As Long = 0
        Dim intOldSegmentID As Long = 0
        Dim intOldMarketID As Long = 0
        Dim intOldRegionID As Long = 0
        Dim intOldPriceCodeID As Long = 0
        Dim blnActive As Boolean = True
        Dim blnFrozen As Boolean = False
        Dim decValue As Decimal = 0
        Dim blnWeightBase As Boolean = True
        Dim decTareWeight As Decimal = 0
        Dim intProductTypeID As Integer?
        Dim blnTaxable As Boolean = False
        Dim blnProductWeightBase As Boolean = False
        Dim shrSpecieID As Short = 0
        Dim strPackageCode As String = "N/A"
        Dim strGradeID As String = "N/A"
        Dim strProductRefCode As String = ""
        Dim decPriceRetailCostUnit As Decimal = 0
        Dim decPriceRetailCostBasis As Decimal = 0
        Dim decPriceRetailPriceUnit As Decimal = 0
        Dim intPriceRetailPriceSize As Integer = 0
        Dim decPriceRetailPrice2Unit As Decimal = 0
        Dim decPriceRetailPrice2Basis As Decimal = 0
        Dim dtmPriceRetailEffective As DateTime = Now
        Dim blnPriceRetailBulkUpdate As Boolean = False
        Dim datePriceRetailPriceBulkUpdate As DateTime = Now
        Dim strPriceRetailSpecial As String = ""
        Dim strUnitOfSale As String = ""
        Dim decPriceRetailPrice3Unit As Decimal = 0
        Dim decPriceRetailPrice3Basis As Decimal = 0
        Dim blnPriceStoreUnitBulkUpdate As Boolean = False
        Dim intPricePromNumber As Integer = 0
        Dim intPricePromStatus As Integer = 0
        Dim lngProductLocationID As Long = 0
        Dim strPlantPackAdditional As String = ""
        Dim blnPlantPack As Boolean = False
        Dim decPriceBuyMgnPercentage_New As Decimal = 0
        Dim decPriceRetailCostUnit_New As Decimal = 0
        Dim strExpiryDateRequired As String = ""
        Dim strLegalDisplay As String = ""
        Dim decProductAdditionalPriceRetailPrice1 As Decimal = 0
        Dim decProductAdditionalPriceRetailPrice2 As Decimal = 0
        Dim decProductAdditionalPriceRetailPrice3 As Decimal = 0
        Dim decProductAdditionalPriceRetailPrice4 As Decimal = 0
        Dim decProductAdditionalPriceRetailPrice5 As Decimal = 0
        Dim decProductAdditionalPriceRetailPrice6 As Decimal = 0
        Dim decProductAdditionalPriceRetailPrice7 As Decimal = 0
        Dim decProductAdditionalPriceRetailPrice8 As Decimal = 0
        Dim decProductAdditionalPriceRetailPrice9 As Decimal = 0
        Dim decProductAdditionalPriceRetailPrice10 As Decimal = 0
        Dim lngProductCategoryID As Long = 0
        Dim lngDefaultProductCategoryID As Long = 0
        Dim decProductTotalChilTime As Decimal = 0
        Dim lngProductStockFormula As Long = 0
        Dim lngProductStockDeduction As Long = 0
        Dim blnFreezeCreate As Boolean = False
        Dim blnMFSplus As Boolean = False
        Dim intProductUseRestriction As Integer = 0
        Dim blnProductUseBestPrice As Boolean = False
        Dim decFormulaUsageFactor As Decimal = 0
        Dim decProductValueLast As Decimal = 0
        Dim decProductPriceFinal As Decimal = 0
        Dim decProductPriceFinalBulk As Decimal = 0
        Dim blnProductHideOriginCode As Boolean = False
        Dim decProductPercentUsage As Decimal = 0
        Dim decProductRetailReady2Price As Decimal = 0
        Dim intProductRetailReady2PriceOption As Integer = 0
        Dim strProductSupplier As String = ""
        Dim strProductSupplierDetails As String = ""
        Dim decProductAdditionalNutritionEnergy As Decimal = 0
        Dim decProductAdditionalNutritionProtein As Decimal = 0
        Dim decProductAdditionalNutritionFat As Decimal = 0
        Dim decProductAdditionalNutritionCarbTotal As Decimal = 0
        Dim decProductAdditionalNutritionSugars As Decimal = 0
        Dim decProductAdditionalNutritionSodium As Decimal = 0
        Dim decPickCompound As Decimal = 0
        Dim blnIsReEngineered As Boolean = False
        Dim blnIsTraceable As Boolean = True
        Dim blnPlantCook As Boolean = False
        Dim strProductUOM As String = ""
        Dim strProductUOMDesc As String = ""
        Dim dtProducts As DataTable
        Dim additionalDataSet As DataSet
        Dim foundRows() As DataRow
        Dim dtProductsCategory As DataTable
        Dim foundRowsCategory() As DataRow
        Dim strProductCategoryCodeDesc As String = ""
        Dim dtPalletLocation As DataTable
        Dim foundRowsPalletLocation() As DataRow
        Dim strProductStorageLocationDesc As String = ""
        Dim dtProductsLocation As DataTable
        Dim foundRowsLocation() As DataRow
        Dim dtAbbreviatedType As DataTable
        Dim foundRowsAbbreviatedType() As DataRow
        ' Starts at 1 and is replaced per row by the storage-location mapping below. It is later
        ' stored as the ProductAdditional default location.
        Dim lngDefaultPalletLocationID As Long = 1
        Dim lngStockPalletLocationID As Long = 1
        Dim guidProductAdditionalPriceLadderID As Guid

        Try

            Using conn As New SqlConnection(strConnectionString_PCS)
                conn.Open()

                ' The product and ProductAdditional tables are read once and then act as caches.
                ' Inserted rows are appended to them so duplicates within the import are detected.
                dtProducts = clsPCSProduct.GetProductDataTable(conn)

                additionalDataSet = clsPCSProductAdditional.GetDataSet(conn)

                'Get default ProductTypeID
                intProductTypeID = clsPCSPRODUCTTYPE.GetID(conn, strDefaultProductType, True)

                'Get default ProductCategoryID
                lngDefaultProductCategoryID = clsPCSProductCategory.GetID(conn, strDefaultProductCategory, True)


                'Get default SpecieCode
                shrSpecieID = CType(clsPCSSpecie.GetID(conn, strDefaultSpecieCode, True), Short)

                'Get default GradeCode
                strGradeID = clsPCSGRADE.GetGradeCode(conn, strDefaultGradeDesc)
                ' No grade matched the default description, so the default grade code is inserted
                ' with that description and used for every new product.
                If strGradeID = "" Then
                    strGradeID = strDefaultGradeCode
                    clsPCSGRADE.Insert(conn, strGradeID, strDefaultGradeDesc, True, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If


                'Get default PackageCode
                strPackageCode = clsPCSPackage.GetPackageCode(conn, strDefaultPackageDesc)
                If strPackageCode = "" Then
                    ' With no package matching the description, a code is built from the
                    ' description's initials with clsGeneralMethods.GetTextInitials and inserted.
                    strPackageCode = clsGeneralMethods.GetTextInitials(strDefaultPackageDesc)
                    clsPCSPackage.Insert(conn, strPackageCode, strDefaultPackageDesc, True, Nothing, Nothing)
                End If

                'Get default LocationCode 
                lngProductLocationID = clsPCSProductLocation.GetID(conn, "N/A", True)

                'Get default PalletLocation 
                lngStockPalletLocationID = clsPCSPalletLocation.GetID(conn, "Stock", True)


                dtProductsCategory = clsPCSProductCategory.GetProductCategoryDataTable(conn)

                dtProductsLocation = clsPCSProductLocation.GetProductLocationDataTable(conn)

                dtPalletLocation = clsPCSPalletLocation.GetPalletLocationDataTable(conn)


                ' Abbreviation lookups use the SMS connection string, a different database from
                ' the PCS connection used everywhere else here.
                dtAbbreviatedType = clsSMSxAbbreviatedType.GetDataTable(strConnectionString_SMS)

                For Each dr As DataRow In dtImporting.Rows
                    Try
                        ' Each row starts from the Stock pallet location and the default category,
                        ' which the storage and category mappings below then replace.
                        lngDefaultPalletLocationID = lngStockPalletLocationID
                        lngProductCategoryID = lngDefaultProductCategoryID

                        ' The code is trimmed so padded values match existing codes. It also
                        ' becomes the product reference code.
                        strProductCode = dr.Item("ProductCode").ToString.Trim
                        strProductRefCode = strProductCode
                        ' CLng and the CBool calls below throw on null or non-numeric values. Such
                        ' rows go to the per-row Catch and are skipped.
                        lngEANBarcode = CLng(dr.Item("ProductEANBarcode"))
                        ' Mid is 1-based, so this keeps at most the first 100 characters. The
                        ' extended description is cut to 50 characters.
                        strDescription = Mid(CStr(dr.Item("Description") & ""), 1, 100)
                        strExtendedDescription = Mid(CStr(dr.Item("ExtendedDescription") & ""), 1, 50)
                        decValue = clsGeneralMethods.ParseDecimal(dr.Item("ProductPrice"), -1, 0)
                        decPriceRetailCostBasis = clsGeneralMethods.ParseDecimal(dr.Item("ProductCost"), -1, 0)
                        blnTaxable = CBool(dr.Item("ProductTax"))
                        blnProductWeightBase = CBool(dr.Item("ProductWeightbase"))
                        ' The purchase weight-base flag saved on ProductAdditional follows the
                        ' product's own weight-base flag.
                        blnPlantCook = blnProductWeightBase
                        blnActive = CBool(dr.Item("IsActive"))
                        blnIsTraceable = CBool(dr.Item("IsTraceable"))
                        strProductUOM = dr.Item("ProductUOM").ToString.Trim
                        ' Each row starts with EACH as its order type. A matching SMS abbreviation
                        ' below can replace it.
                        strProductUOMDesc = "EACH"

                        ' Price and cost are capped, so an imported price of 250000 is stored as
                        ' 200000.
                        If decValue > 200000 Then decValue = 200000
                        If decPriceRetailCostBasis > 200000 Then decPriceRetailCostBasis = 200000

                        Dim strProductCategoryCode As String = CStr(dr.Item("ProductCategoryCode") & "")
                        ' Code and description are joined with an underscore, for example FISH and
                        ' Fresh give FISH_Fresh. When both are empty the result is just "_", which
                        ' fails the length check below and keeps the default category.
                        strProductCategoryCodeDesc = CStr(dr.Item("ProductCategoryCode") & "_" & dr.Item("ProductCategoryDesc"))

                        If strProductCategoryCodeDesc.Length > 1 Then
                            ' Finds an existing category whose description starts with the code
                            ' followed by an underscore. This lets a category keep matching after
                            ' its description text changes in the source.
                            foundRowsCategory = dtProductsCategory.Select(CStr("fldProductCategoryDescription LIKE '" & dr.Item("ProductCategoryCode").ToString.Replace("'", "''") & "_%'"))

                            If foundRowsCategory.Length > 0 Then
                                ' When several categories share the prefix, the first row returned
                                ' wins.
                                lngProductCategoryID = CType(foundRowsCategory(0).Item("fldProductCategoryID"), Long)
                            Else
                                'Get ProductCategoryID by code and description
                                lngProductCategoryID = clsPCSProductCategory.GetID(conn, strProductCategoryCodeDesc, True)
                            End If
                        End If

                        ' The frozen flag is reset for each row because only the F4 storage case
                        ' sets it.
                        blnFreezeCreate = False

                        Dim intPalletLocationID As Nullable(Of Long) = Nothing

                        Dim strProductStorageLocationDescFirstPart As String = CStr(dr.Item("ProductStorageLocationCode") & "")
                        ' The OSCH category overrides the storage code and maps to "Oysters".
                        ' Under Option Compare Text, "osch" also matches.
                        If (strProductCategoryCode.Trim.ToUpper = "OSCH") Then
                            strProductStorageLocationDesc = "Oysters"
                        Else
                            ' Select Case compares text case-insensitively here. A storage code of
                            ' c2 therefore maps to All Coolrooms just as C2 does.
                            Select Case strProductStorageLocationDescFirstPart
                                Case "C1", "C2", "C3"
                                    strProductStorageLocationDesc = "All Coolrooms"
                                Case "C4"
                                    strProductStorageLocationDesc = "Coolroom2.0"
                                Case "C5"
                                    strProductStorageLocationDesc = "MFS Coolroom"
                                Case "F4"
                                    strProductStorageLocationDesc = strProductStorageLocationDescFirstPart & "_Freezer 4"
                                    ' F4 products are created frozen and marked not traceable.
                                    ' This overrides the IsTraceable value read from the row.
                                    blnFreezeCreate = True
                                    blnIsTraceable = False
                                Case "DG"
                                    strProductStorageLocationDesc = strProductStorageLocationDescFirstPart & "_Dry Goods"
                                Case Else
                                    ' Every branch above assigns a non-empty description, so the
                                    ' pallet and product location block below runs for every row.
                                    strProductStorageLocationDesc = "N/A"

                            End Select
                        End If

                        'Get default PalletLocation
                        If (strProductStorageLocationDesc.Length > 0) Then
                            ' The cache is searched by the raw storage code, for example C1, and
                            ' not by the mapped description. The code is not quote-escaped here.
                            Dim strFindCriteriaPalletLocation1 As String = "fldPalletLocationDescription = '" & strProductStorageLocationDescFirstPart & "'"

                            foundRowsPalletLocation = dtPalletLocation.Select(strFindCriteriaPalletLocation1)

                            If foundRowsPalletLocation.Length > 0 Then
                                intPalletLocationID = CType(foundRowsPalletLocation(0).Item("fldPalletLocationID"), Long?)
                            Else
                                ' On a cache miss the ID is resolved by the mapped description,
                                ' for example All Coolrooms. A row with that description is then
                                ' added to the local table.
                                intPalletLocationID = clsPCSPalletLocation.GetID(conn, strProductStorageLocationDesc, True)

                                Dim drr As DataRow = dtPalletLocation.NewRow

                                drr("fldPalletLocationID") = intPalletLocationID
                                drr("fldPalletLocationDescription") = strProductStorageLocationDesc

                                dtPalletLocation.Rows.Add(drr)
                            End If

                            ' The resolved pallet location becomes this row's default location for
                            ' a new ProductAdditional record.
                            lngDefaultPalletLocationID = CType(intPalletLocationID, Long)

                            ' Product locations follow the same pattern: look up by raw storage
                            ' code, resolve by mapped description on a miss, then cache.
                            Dim strFindCriteriaProductLocation1 As String = "fldProductLocationDescription = '" & strProductStorageLocationDescFirstPart & "'"

                            foundRowsLocation = dtProductsLocation.Select(strFindCriteriaProductLocation1)

                            If foundRowsLocation.Length > 0 Then
                                lngProductLocationID = CType(foundRowsLocation(0).Item("fldProductLocationID"), Long)
                            Else
                                lngProductLocationID = clsPCSProductLocation.GetID(conn, strProductStorageLocationDesc, True)

                                Dim drr As DataRow = dtProductsLocation.NewRow

                                drr("fldProductLocationID") = lngProductLocationID
                                drr("fldProductLocationDescription") = strProductStorageLocationDesc

                                dtProductsLocation.Rows.Add(drr)
                            End If

                        End If

                        'Get default OrderType 
                        If strProductUOM.Length > 0 Then
                            ' An empty SMS table or an unmatched abbreviation leaves the order
                            ' type as EACH.
                            If dtAbbreviatedType.Rows.Count > 0 Then
                                foundRowsAbbreviatedType = dtAbbreviatedType.Select("AbbreviatedString = '" & strProductUOM.Replace("'", "''") & "'")

                                If foundRowsAbbreviatedType.Length > 0 Then
                                    strProductUOMDesc = foundRowsAbbreviatedType(0).Item("FullString").ToString
                                End If
                            End If
                        End If



                        ' When the code is not in the cached product table, a full insert is done
                        ' with the many fixed default values declared above.
                        If dtProducts.Select("fldProductCode = '" & strProductCode.Replace("'", "''") & "'").Length = 0 Then

                            clsPCSProduct.Insert(conn, strProductCode, lngEANBarcode, strExtendedDescription, strDescription, _
                                                 decPriceRetailCost, decPriceRetailPrice1, decPriceRetailPrice2, _
                                                 shrPriceLevel1, strLabel, intOldProductSizeID, intOldSpecieID, intOldSegmentID, _
                                                 intOldMarketID, intOldRegionID, intOldPriceCodeID, blnActive, blnFrozen, decValue, _
                                                 blnWeightBase, decTareWeight, intProductTypeID, blnTaxable, blnProductWeightBase, shrSpecieID, _
                                                 strPackageCode, strGradeID, strProductRefCode, decPriceRetailCostUnit, decPriceRetailCostBasis, decPriceRetailPriceUnit, _
                                                 intPriceRetailPriceSize, decPriceRetailPrice2Unit, decPriceRetailPrice2Basis, dtmPriceRetailEffective, blnPriceRetailBulkUpdate, _
                                                 datePriceRetailPriceBulkUpdate, strPriceRetailSpecial, strUnitOfSale, decPriceRetailPrice3Unit, decPriceRetailPrice3Basis, _
                                                 blnPriceStoreUnitBulkUpdate, intPricePromNumber, intPricePromStatus, lngProductLocationID, strPlantPackAdditional, blnPlantPack, _
                                                 decPriceBuyMgnPercentage_New, decPriceRetailCostUnit_New, strExpiryDateRequired, strLegalDisplay, _
                                                 decProductAdditionalPriceRetailPrice1, decProductAdditionalPriceRetailPrice2, decProductAdditionalPriceRetailPrice3, _
                                                 decProductAdditionalPriceRetailPrice4, decProductAdditionalPriceRetailPrice5, decProductAdditionalPriceRetailPrice6, _
                                                 decProductAdditionalPriceRetailPrice7, decProductAdditionalPriceRetailPrice8, decProductAdditionalPriceRetailPrice9, _
                                                 decProductAdditionalPriceRetailPrice10, lngProductCategoryID, decProductTotalChilTime, lngProductStockFormula, _
                                                 lngProductStockDeduction, blnFreezeCreate, blnMFSplus, intProductUseRestriction, blnProductUseBestPrice, _
                                                 decFormulaUsageFactor, decProductValueLast, decProductPriceFinal, decProductPriceFinalBulk, _
                                                 blnProductHideOriginCode, decProductPercentUsage, decProductRetailReady2Price, intProductRetailReady2PriceOption, _
                                                 strProductSupplier, strProductSupplierDetails, decProductAdditionalNutritionEnergy, decProductAdditionalNutritionProtein, _
                                                 decProductAdditionalNutritionFat, decProductAdditionalNutritionCarbTotal, decProductAdditionalNutritionSugars, _
                                                 decProductAdditionalNutritionSodium, decPickCompound, blnIsReEngineered)


                            ' Only the code is added to the cache. That is enough for the
                            ' existence check above to route a later duplicate to Update.
                            Dim drr As DataRow = dtProducts.NewRow
                            drr("fldProductCode") = strProductCode
                            dtProducts.Rows.Add(drr)

                        Else

                            ' Updating an existing product changes only these columns. Prices,
                            ' barcode, species, grade, package and location keep their stored
                            ' values.
                            Dim list As New List(Of SqlParameter)

                            list.Add(New SqlParameter("@fldProductGeneralStatement", strExtendedDescription))
                            list.Add(New SqlParameter("@fldProductDescription", strDescription))
                            list.Add(New SqlParameter("@fldProductActive", blnActive))
                            list.Add(New SqlParameter("@fldProductValue", decPriceRetailCostBasis))
                            list.Add(New SqlParameter("@fldProductFrozen", blnFreezeCreate))
                            list.Add(New SqlParameter("@fldProductWeightBase", blnProductWeightBase))
                            list.Add(New SqlParameter("@fldProductTax", blnTaxable))
                            ' The category is updated only when category text was supplied.
                            ' Otherwise the existing category is kept rather than reset to the
                            ' default.
                            If strProductCategoryCodeDesc.Length > 1 Then list.Add(New SqlParameter("@fldProductCategoryID", lngProductCategoryID))


                            clsPCSProduct.Update(conn, strProductCode, list.ToArray)
                        End If

                        ' Each product has at most one ProductAdditional row in the cached table,
                        ' matched by code.
                        foundRows = additionalDataSet.Tables(0).Select("ProductCode ='" & strProductCode.Replace("'", "''") & "'")

                        If (foundRows.Length = 0) Then

                            ' A new ProductAdditional record gets the row's traceability, purchase
                            ' weight base, order type and default pallet location. The returned
                            ' GUID is cached with them.
                            Dim guidProductAdditional As Guid = clsPCSProductAdditional.Insert(conn, Now, strProductCode, 0D, 0, "", False, "", "", _
                                                                    Now, 0D, 0D, "", blnPlantCook, True, strProductUOMDesc, _
                                                                    blnIsTraceable, False, False, False, CInt(lngDefaultPalletLocationID))

                            Dim drr As DataRow = additionalDataSet.Tables(0).NewRow

                            drr("ProductAdditionalID") = guidProductAdditional
                            drr("ProductCode") = strProductCode
                            drr("ProductTraceble") = blnIsTraceable
                            drr("ProductPurchaseWB") = blnPlantCook
                            drr("ProductOrderType") = strProductUOMDesc
                            drr("ProductDefaultLocationID") = lngDefaultPalletLocationID
                            additionalDataSet.Tables(0).Rows.Add(drr)

                        Else
                            Dim list As New List(Of SqlParameter)

                            ' Only fields that differ from the cached row are added to the update.
                            ' Unchanged records cause no database call.
                            If clsGeneralMethods.ParseBoolean(foundRows(0).Item("ProductPurchaseWB"), False) <> blnPlantCook Then list.Add(New SqlParameter("@ProductPurchaseWB", blnPlantCook))
                            ' Traceability and default location of an existing ProductAdditional
                            ' record are not compared, so they stay as stored.
                            If foundRows(0).Item("ProductOrderType") & "" <> strProductUOMDesc Then list.Add(New SqlParameter("@ProductOrderType", strProductUOMDesc))

                            If list.Count > 0 Then
                                ' The record's GUID identifies which ProductAdditional row to
                                ' update.
                                guidProductAdditionalPriceLadderID = CType(foundRows(0).Item("ProductAdditionalID"), Guid)
                                clsPCSProductAdditional.Update(conn, guidProductAdditionalPriceLadderID, list.ToArray)
                            End If

                        End If


                    Catch ex As Exception
                        ' A failed row is logged with its full exception text, and the import
                        ' continues with the next row.
                        Log.LogError("clsPCSDBHelpers.InsertProducts() Error: " & ex.ToString)
                    End Try

                Next

                conn.Close()
            End Using
        Catch ex As Exception
            ' An outer failure, such as the connection or an initial lookup failing, stops the
            ' whole import and is only logged. Callers get no return value.
            Log.LogError("clsPCSDBHelpers.InsertProducts() Error: " & ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Gives each product lacking expiry data one copy of every row in the expiry template, written
    ''' by bulk copy into ProductExpiry. Nothing happens when there are no such products or the
    ''' template is empty.
    ''' </summary>
    Public Shared Sub SetProductExpiryDefaultValues(sqlConn As SqlConnection)
        Dim dtProducts As DataTable = clsPCSProduct.GetProductNoExpiryData(sqlConn)

        If dtProducts.Rows.Count <= 0 Then Exit Sub

        Dim dtProductExpiryTemplate As DataTable = clsPCSxExpiryTemplate.GetProductExpiryTemplate(sqlConn)
        If dtProductExpiryTemplate.Rows.Count > 0 Then

            ' The same template table is reused for every product. Its fldProductCode is
            ' overwritten in place before each bulk write, so each write inserts the full template
            ' for that one product.
            For Each dr As DataRow In dtProducts.Rows
                Try
                    Dim product = CStr(dr.Item("fldProductCode"))
                    For Each temp As DataRow In dtProductExpiryTemplate.Rows
                        temp.Item("fldProductCode") = product
                    Next
                    ' AcceptChanges only resets row states. WriteToServer(DataTable) sends all
                    ' rows in the table regardless of state.
                    dtProductExpiryTemplate.AcceptChanges()

                    ' No column mappings are set, so SqlBulkCopy maps by position. The template's
                    ' column order must therefore line up with the ProductExpiry table.
                    Using bulkCopy As SqlBulkCopy = New SqlBulkCopy(sqlConn)
                        bulkCopy.DestinationTableName = "ProductExpiry"
                        Try
                            ' A failed bulk write is swallowed by this inner Catch, so it is
                            ' neither logged nor stops the remaining products.
                            bulkCopy.WriteToServer(dtProductExpiryTemplate)
                        Catch ex As Exception
                        End Try
                    End Using

                Catch ex As Exception
                    Log.LogError("clsPCSDBHelpers.SetProductExpiryDefaultValues() Error: " & ex.ToString)
                End Try
            Next

        End If

    End Sub


    ''' <summary>
    ''' Applies product defaults in a fixed order on one connection: missing expiry rows first, then
    ''' column defaults, then the SQL corrections, then optional config-driven retail pricing, then
    ''' default transaction locations.
    ''' </summary>
    Public Shared Sub SetProductDefaultValues(strConnectionString_PCS As String)
        Try

            Using sqlConn = New SqlConnection(strConnectionString_PCS)
                sqlConn.Open()
                Dim strSQL As String = ""

                SetProductExpiryDefaultValues(sqlConn)

                ' Each call passes the table, column and default value as text. Dates, such as
                ' 1/1/2000, and booleans, such as "1", are given as strings too.
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductPackage", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductHungStyle", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductGrade", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductMSAGrade", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductAccountingCode", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductLastWarning", "1/1/2000")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductLastPrint", "1/1/2000")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductGeneralStatement", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductDescription", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductCategoryID", "1")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldMSAGrillGradeID", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldMSACornGradeID", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldMSARoastGradeID", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldMSAStirFryGradeID", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldMSASlowCookGradeID", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldMSAThinSliceGradeID", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldMSAShabuShabuGradeID", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldMSAYakinikuGradeID", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductActive", "1")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductHideReplenishment", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductUseExpiry", "1")

                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductTax", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductWeightBase", "1")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductTriger", "1")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductExport", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductFrozen", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductFixWeight", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductMinWeight", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductMaxWeight", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductPrice", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductTareWeight", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductWarningDays", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductPieces", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductShelfSize", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductPicked", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductValue", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductLevel", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductLevelWeight", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductMinLevel", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductMaxLevel", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductLevelDays", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductMinLevel2", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductMaxLevel2", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductLevelDays2", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductPackets", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductPacked", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductPackedWeight", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNonInventory", "0")

                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductCustom1", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductCustom2", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductCustom3", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductCustom4", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductCustom5", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductCustomText1", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductCustomText2", "")

                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductCustCode", "")

                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionAllergens", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionIngredients", "")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionPotassium", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionSodium", "0")

                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionSugars", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionCarbTotal", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionFat", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionFatTotal", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionProtein", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionEnergy", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionSize", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldProductNutritionServes", "0")


                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailCost", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailPrice1", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailPrice2", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailPrice3", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailPrice4", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailPrice5", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailPrice6", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailPrice7", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailPrice8", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailPrice9", "0")
                clsGeneralMethods.UpdateTableFieldDefault(sqlConn, "PRODUCT", "fldPriceRetailPrice10", "0")

                strSQL = "" &
                "UPDATE Product " &
                "SET fldProductLevel = 0, fldProductLevelWeight = 0 WHERE fldProductNonInventory = 1"
                ' Non-inventory products have stock level and level weight zeroed. This runs
                ' before the 0.0001 correction below.
                clsGeneralMethods.ExecuteSQLQuery(sqlConn, strSQL)


                ' Zero or null prices become 0.0001, so every product ends up with a positive
                ' price value.
                strSQL = "UPDATE Product SET fldProductPrice = 0.0001 WHERE fldProductPrice = 0 OR fldProductPrice IS NULL"
                clsGeneralMethods.ExecuteSQLQuery(sqlConn, strSQL)

                ' Because this runs after the non-inventory reset, a non-inventory product ends
                ' with level 0 but level weight 0.0001.
                strSQL = "UPDATE Product SET fldProductLevelWeight = 0.0001 WHERE fldProductLevelWeight = 0 OR fldProductLevelWeight IS NULL"
                clsGeneralMethods.ExecuteSQLQuery(sqlConn, strSQL)

                ' Empty or "0" retail-ready descriptions and packages are normalised to NULL.
                strSQL = "UPDATE Product SET fldProductRetailReadyDescription = NULL WHERE fldProductRetailReadyDescription = '' OR fldProductRetailReadyDescription = '0'"
                clsGeneralMethods.ExecuteSQLQuery(sqlConn, strSQL)

                strSQL = "UPDATE Product SET fldProductRetailReadyPackage = NULL WHERE fldProductRetailReadyPackage = '' OR fldProductRetailReadyPackage = '0'"
                clsGeneralMethods.ExecuteSQLQuery(sqlConn, strSQL)

                ' The third argument is the default value and the fourth a description passed to
                ' clsPcsConfig.GetValue. Unparseable values fall back to False through
                ' ParseBoolean.
                Dim blnDefaultRetailEnableUpdate As Boolean = clsGeneralMethods.ParseBoolean(clsPcsConfig.GetValue(sqlConn, "DefaultRetailEnableUpdate", "True", "Default Retail Enable Update In Product Set Default. (True\False)"), False)
                If blnDefaultRetailEnableUpdate Then
                    Dim blnDefaultRetailEnableRound As Boolean = clsGeneralMethods.ParseBoolean(clsPcsConfig.GetValue(sqlConn, "DefaultRetailEnableRound", "True", "Default Retail Enable Round In Product Set Default. (True\False)"), False)

                    Dim blnSetPriceRetailCostIsPrice As Boolean = clsGeneralMethods.ParseBoolean(clsPcsConfig.GetValue(sqlConn, "DefaultRetailCostIsPrice"), False)
                    Dim blnSetCustomerCodeFromEAN As Boolean = clsGeneralMethods.ParseBoolean(clsPcsConfig.GetValue(sqlConn, "DefaultRetailCustomerCodeFromEAN"), False)
                    Dim strCustPrefix As String = clsPcsConfig.GetValue(sqlConn, "DefaultRetailCustomerCodePrefix")

                    ' Copying price into retail cost has to happen before the markup loop, which
                    ' reads fldPriceRetailCost as its base.
                    If blnSetPriceRetailCostIsPrice Then
                        strSQL = "UPDATE Product SET fldPriceRetailCost = fldProductPrice"
                        clsGeneralMethods.ExecuteSQLQuery(sqlConn, strSQL)
                    End If

                    If blnSetCustomerCodeFromEAN Then
                        ' The customer code is the configured prefix plus the last four characters
                        ' of the EAN barcode. For example, prefix C and barcode 9312345678901 give
                        ' C8901. Quotes in the prefix are doubled to keep the SQL literal intact.
                        strSQL = "UPDATE Product SET fldProductCustCode = '" & Replace(strCustPrefix, "'", "''") & "' + RIGHT(fldProductEANBarcode,4)"
                        clsGeneralMethods.ExecuteSQLQuery(sqlConn, strSQL)
                    End If

                    ' Price levels 1 to 10 each read their own markup setting. A level without a
                    ' setting is left unchanged.
                    For iPriceLevel As Integer = 1 To 10
                        UpdateProductPriceRetailByMarkupPercentage(sqlConn, iPriceLevel, blnDefaultRetailEnableRound)
                    Next
                End If

                ' Default transaction locations are set last, after the product rows have their
                ' defaults.
                clsPCSTransactionAdditional.DefaultLocations(sqlConn, Nothing, Nothing)

                sqlConn.Close()
            End Using
        Catch ex As Exception
            ' Any failure ends the remaining steps. Earlier updates are not rolled back because no
            ' transaction is used.
            Log.LogError("clsPCSDBHelpers.SetProductDefaultValues() Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sets one retail price level from retail cost and the configured markup percentage. Only
    ''' products with a positive cost are changed.
    ''' </summary>
    Private Shared Sub UpdateProductPriceRetailByMarkupPercentage(sqlConn As SqlConnection, intPriceLevel As Integer, blnRounding As Boolean)
        Dim strSQL As String = ""

        Dim strRetailMarkupPercentage As String = clsPcsConfig.GetValue(sqlConn, "DefaultRetailMarkup" & intPriceLevel & "Percentage", "", "")
        ' An empty setting for this level means no markup, so the price column is left untouched.
        If strRetailMarkupPercentage = "" Then Exit Sub

        Try
            If (blnRounding = False) Then
                ' The factor is (100 + percent) / 100, so 25 gives 1.25. The trailing * 20/20
                ' leaves the product value unchanged, so cost 10.03 becomes 12.5375.
                strSQL = "UPDATE Product SET fldPriceRetailPrice" & intPriceLevel & " = fldPriceRetailCost * " & CDbl((100 + CInt(strRetailMarkupPercentage)) / 100) & " * 20/20 WHERE fldPriceRetailCost IS NOT NULL AND fldPriceRetailCost > 0 "
            Else
                ' Rounds to the nearest 0.05. With cost 10.03 and 25 percent, 10.03 * 1.25 * 20 =
                ' 250.75, which ROUND makes 251, and 251 / 20 gives 12.55.
                strSQL = "UPDATE Product SET fldPriceRetailPrice" & intPriceLevel & " = ROUND(fldPriceRetailCost * " & CDbl((100 + CInt(strRetailMarkupPercentage)) / 100) & " * 20,0)/20 WHERE fldPriceRetailCost IS NOT NULL AND fldPriceRetailCost > 0 "
            End If

            ' A non-numeric percentage makes CInt throw before this point. That error, like any
            ' SQL error here, is swallowed and only this price level is skipped.
            Using sqlComm As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                sqlComm.ExecuteNonQuery()
            End Using
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Class
End Namespace
