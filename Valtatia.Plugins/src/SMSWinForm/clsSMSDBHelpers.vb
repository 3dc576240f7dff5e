' Imports Tencia data held in DataTables into the SMS SQL Server database, covering products,
' customers (Company rows) and sales orders. The product and customer methods each open one
' connection and resolve their default lookup IDs once. They then walk the input rows, inserting a
' record when its code is new and otherwise updating a fixed set of columns on the existing
' record. Orders are built into Order objects and passed to clsSMSOrderImporting, while cancelled
' ones are only flagged inactive. In every method a failure on one row is logged and that row is
' skipped, and the method returns False only when something outside the per-row handling throws.
' Option Compare Text makes the =, <> and Select Case string tests in this file case-insensitive.
Option Compare Text

Imports System.Data.SqlClient

Imports Valtatia.Logging

Imports Valtatia.Plugins.SMSWinForm.Models

Namespace SMSWinForm
''' <summary>
''' Holds only Shared methods and no fields, so calls share no state; each method opens and disposes
''' its own connection.
''' </summary>
Public Class clsSMSDBHelpers


    ''' <summary>
    ''' Upserts products keyed on ProductPLUCode. Every existing product is first loaded into
    ''' dtProduct, which then serves as an in-memory lookup for the whole import. Location and
    ''' unit-of-measure lookups are cached the same way, so each input row costs one insert or
    ''' update call, plus a GetID call when a location is new.
    ''' </summary>
    Friend Shared Function InsertProducts_Tencia(strConnectionStringSMS As String, _
                                               dtImporting As DataTable, _
                                               Optional strDefaultProductType As String = "N/A", _
                                               Optional strDefaultProductPackaging As String = "N/A") As Boolean
        '' VERY IMPORTANT -- 
        '' Tencia product codes MUST be unique, whether they are different product groups or different weights or quantity. 
        '' It is easiest for setting up alias in SMS.

        Dim intProductID As Integer
        ' Declared outside the row loop so the per-row Catch can log it. It keeps its value across
        ' iterations.
        Dim strProductCode As String
        Dim intProductTypeID As Integer = 0
        Dim strProductDescription As String = ""
        Dim intProductPackagingID As Integer = 0
        Dim decPrice As Decimal = 0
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
        ' Together with the other defaults above, this is sent unchanged to every insert, because
        ' the loop never assigns it.
        Dim blnProductInactive As Boolean = False
        Dim blnProductWeightBased As Boolean = False
        Dim decWeight As Decimal = 0
        Dim lngEANBarcode As Long = 0
        Dim strCyhperType As String = "N/A"
        Dim intCompanyTypeID As Int16 = 0
        Dim strProductAccountingCode As String = ""
        Dim blnProductTax As Boolean = False
        Dim intProductLocationID As Integer = 0
        ' Holds the ProductTypeOrder text, not a number. It defaults to "EACH" and is replaced by
        ' an abbreviation's FullString when one matches.
        Dim intProductTypeOrder As String = "EACH"
        Dim intSpecieID As Int16 = 0
        Dim intProductAreaID As Integer = 0
        ' This initial 1 is overwritten by the GetID result before the loop runs.
        Dim intProductGroupID As Integer = 1
        Dim decProductCost As Decimal = 0
        Dim strProductCustomText1 As String = ""
        Dim strProductCustomText2 As String = ""
        Dim strProductCustomerCode As String = ""
        Dim blnProductOrderWarn As Boolean = False
        Dim strProductBrandName As String = ""
        Dim intUnitOfMeasureID As Integer? = Nothing
        Dim decProductCurrentQTY As Decimal = 0
        Dim decProductCurrentWeight As Decimal = 0
        Dim strProductCustomText3 As String = ""
        Dim strProductCustomText4 As String = ""
        Dim strProductCustomText5 As String = ""
        Dim strProductReplacementCode1 As String = ""
        Dim strProductReplacementCode2 As String = ""
        Dim intPackSizeID As Integer = 0
        ' Now is captured once, so every product inserted in this call gets the same sync
        ' timestamps.
        Dim dteProductLastSyncBL As DateTime = Now
        Dim dteProductLastSyncBN As DateTime = Now
        Dim decProductMinPrice As Decimal = 0
        Dim strProductGLCode As String = ""
        Dim blnProductExcludeOrderSearch As Boolean = False
        Dim dteProductLastSyncFirstScan As DateTime = Now
        Dim guidGSTsetting As Guid
        Dim intPackSizeQTY As Decimal = 0
        Dim blnIsTradeItem As Boolean = False

        ' Only the outer Catch sets this to False. Rows that fail inside the loop are logged but
        ' leave the result True.
        Dim blnFlag As Boolean

        ' From Tencia data
        Dim strProductTypeAbbreviation As String = ""
        ' Cache of existing products. Rows inserted during this call are appended to it so later
        ' rows with the same code are seen as existing.
        Dim dtProduct As DataTable
        Dim drRowFound() As DataRow

        ' Maps AbbreviatedString to FullString and is used to turn the input ProductUOM into
        ' ProductTypeOrder.
        Dim dtProductTypeAbbreviation As DataTable
        Dim drFoundAbbreviation() As DataRow

        ' Cache of locations. A location created during the import is added here so it is created
        ' only once.
        Dim dtProductLocation As DataTable
        Dim drFoundLocation() As DataRow
        Dim strProductLocationDescription As String = ""

        ' Anything thrown outside the per-row Try, such as opening the connection, the Fill or a
        ' GetID call, lands in the outer Catch and makes the method return False.
        Try
            blnFlag = True

            Using sqlConnection1 As New SqlConnection(strConnectionStringSMS)

                ' create data adapter for Product table in SMS
                Dim dadProduct As SqlDataAdapter

                ' The connection must be open here because the adapter, the GetID calls and the
                ' insert and update calls below all reuse it.
                sqlConnection1.Open()

                ' Create dtProduct datatable to hold all current/existing products in SMS
                Using cmdProduct As SqlCommand = SqlCommandFactory.Create( _
                    "SELECT ProductID, " & _
                        "ProductPLUCode, ProductTypeID, ProductDescription, ProductPackagingID, ProductPrice, " & _
                        "PriceLvl1, PriceLvl2, PriceLvl3, PriceLvl4, PriceLvl5, PriceLvl6, PriceLvl7, PriceLvl8, PriceLvl9, PriceLvl10, " & _
                        "PriceLvl11, PriceLvl12, PriceLvl13, PriceLvl14, PriceLvl15, PriceLvl16, PriceLvl17, PriceLvl18, PriceLvl19, PriceLvl20, " & _
                        "ProductInactive, ProductWeightBased, " & _
                        "ProductEANBarcode, CompanyTypeID, CyhperType, ProductAccountingCode, ProductTax, " & _
                        "ProductLocationID, ProductWeight, ProductTypeOrder, ProductAreaID, SpecieCode, ProductGroupID, " & _
                        "ProductCost, " & _
                        "ProductCustomText2, ProductCustomText1, ProductCustomerCode, " & _
                        "ProductOrderWarn, " & _
                        "ProductBrandName, UnitOfMeasureID, ProductCurrentQTY, ProductCurrentWeight, " & _
                        "PriceLvl21, PriceLvl22, PriceLvl23, PriceLvl24, PriceLvl25, PriceLvl26, PriceLvl27, PriceLvl28, PriceLvl29, PriceLvl30, " & _
                        "ProductCustomText3, ProductCustomText4, ProductCustomText5, " & _
                        "ProductReplacementCode1, ProductReplacementCode2, ProductIsSynch, " & _
                        "PackSizeID, " & _
                        "ProductLastSyncBL, ProductLastSyncBN, ProductLastSyncFS, " & _
                        "ProductMinPrice, ProductGLCode, ProductCategoryID, ProductFeightCost, " & _
                        "ProductExcludeOrderSearch " & _
                        "FROM Product", sqlConnection1, Nothing)

                    dadProduct = New SqlDataAdapter(cmdProduct)

                    ' insert data into new datatable from current Product table
                    dtProduct = New DataTable("Product")

                    ' Fill executes cmdProduct. That command is disposed at End Using, but
                    ' dtProduct stays populated.
                    dadProduct.Fill(dtProduct)
                End Using

                ' Determine record IDs by calling these functions in Tencia mode
                intProductTypeID = clsSMSProductType.GetID(sqlConnection1, strDefaultProductType, True)

                intProductPackagingID = clsSMSProductPackaging.GetID(sqlConnection1, strDefaultProductPackaging, True)

                ' Starting value only. Each processed row overwrites it from the location logic
                ' below.
                intProductLocationID = clsSMSProductLocation.GetID(sqlConnection1, "N/A", True)

                intProductAreaID = clsSMSProductArea.GetID(sqlConnection1, "N/A", True)

                intProductGroupID = clsSMSProductGroup.GetID(sqlConnection1, "N/A", True)

                ' Tencia UOM
                dtProductTypeAbbreviation = clsSMSxAbbreviatedType.GetDataTable(sqlConnection1)

                ' Start Tencia Product Location
                dtProductLocation = clsSMSProductLocation.GetProductLocationDataTable(sqlConnection1)
                ' End Tencia Product Location

                ' loop through dtImporting datatable
                For Each drRow As DataRow In dtImporting.Rows

                    ' Rows with a null ProductCode are skipped silently, with no log entry.
                    If drRow("ProductCode") IsNot DBNull.Value Then
                        Try
                            ' The CStr, CLng and CBool conversions below throw on DBNull or
                            ' unconvertible values. Such a row is logged by the Catch and not
                            ' written.
                            strProductCode = CStr(drRow("ProductCode"))

                            ' The accounting code for a new product is its product code.
                            strProductAccountingCode = strProductCode

                            lngEANBarcode = CLng(drRow("ProductEANBarcode"))

                            strProductDescription = CStr(drRow("Description"))

                            blnProductTax = CBool(drRow("ProductTax"))

                            decPrice = clsGeneralMethods.ParseDecimal(drRow("ProductPrice"), -1, 0)
                            decProductCost = clsGeneralMethods.ParseDecimal(drRow("ProductCost"), -1, 0)

                            blnProductWeightBased = CBool(drRow("ProductWeightbase"))

                            ' The parsed IsActive value is negated. A row whose IsActive parses as
                            ' true is stored with ProductInactive = False.
                            blnProductInactive = Not clsGeneralMethods.ParseBoolean(drRow("IsActive"), False)

                            strProductTypeAbbreviation = drRow("ProductUOM").ToString.Trim

                            ' Reset for every row so a UOM match on an earlier row does not carry
                            ' over to a row with no match.
                            intProductTypeOrder = "EACH"

                            ' Ensure MSSQL is still able to handle the highest price during an insert operation.
                            If decPrice > 200000 Then decPrice = 200000
                            ' Caps both values at 200000, so a price of 250000.50 is stored as
                            ' 200000.
                            If decProductCost > 200000 Then decProductCost = 200000


                            ' >>> Tencia Location ::: Start
                            ' Location will either be "Oysters", "All CoolRooms" and others

                            Dim strCategoryCode As String = drRow("ProductCategoryCode") & ""

                            ' Concatenating with "" turns a DBNull column into an empty string
                            ' instead of throwing.
                            Dim strStorageLocationCode As String = drRow("ProductStorageLocationCode") & ""

                            ' The OSCH category takes precedence. Such a product goes to "Oysters"
                            ' whatever its storage code.
                            If strCategoryCode.Trim.ToUpper = "OSCH" Then

                                strProductLocationDescription = "Oysters"

                            Else

                                ' Under Option Compare Text, "c1" matches "C1". For example,
                                ' storage "C2" gives "All Coolrooms", "F4" gives "F4_Freezer 4",
                                ' and an unlisted code such as "X9" gives "N/A".
                                Select Case strStorageLocationCode
                                    Case "C1", "C2", "C3"
                                        strProductLocationDescription = "All Coolrooms"
                                    Case "C4"
                                        strProductLocationDescription = "Coolroom2.0"
                                    Case "C5"
                                        strProductLocationDescription = "MFS Coolroom"
                                    Case "F4"
                                        strProductLocationDescription = strStorageLocationCode & "_Freezer 4"
                                    Case "DG"
                                        strProductLocationDescription = strStorageLocationCode & "_Dry Goods"
                                    Case Else
                                        strProductLocationDescription = "N/A"
                                End Select

                            End If

                            ' Every branch above assigns a non-empty description, so this block
                            ' runs for every processed row.
                            If strProductLocationDescription.Length > 0 Then

                                ' Single quotes are doubled because the description is embedded in
                                ' a DataTable filter literal.
                                drFoundLocation = dtProductLocation.Select( _
                                                "ProductLocationDescription = '" & strProductLocationDescription.Replace("'", "''") & "'" _
                                                 )

                                If drFoundLocation.Length > 0 Then
                                    ' When several locations share the description, the first
                                    ' match wins.
                                    intProductLocationID = CInt(drFoundLocation(0)("ProductLocationID"))
                                Else
                                    ' The location is unknown to the cache, so its ID comes from
                                    ' GetID. The new row added below stops later products with the
                                    ' same description from calling GetID again.
                                    intProductLocationID = clsSMSProductLocation.GetID(sqlConnection1, strProductLocationDescription, True)

                                    Dim drProductLocation As DataRow = dtProductLocation.NewRow
                                    drProductLocation.Item("ProductLocationID") = intProductLocationID
                                    drProductLocation.Item("ProductLocationDescription") = strProductLocationDescription

                                    dtProductLocation.Rows.Add(drProductLocation)

                                End If

                            End If

                            ' <<<' Tencia Location ::: End


                            'Tencia UOM

                            If strProductTypeAbbreviation.Length > 0 AndAlso dtProductTypeAbbreviation.Rows.Count > 0 Then

                                ' Example: ProductUOM " KG " is trimmed to "KG". If a row has
                                ' AbbreviatedString "KG", its FullString becomes ProductTypeOrder;
                                ' otherwise the value stays "EACH".
                                drFoundAbbreviation = dtProductTypeAbbreviation.Select("AbbreviatedString = '" & strProductTypeAbbreviation.Replace("'", "''") & "'")

                                If drFoundAbbreviation.Length > 0 Then
                                    intProductTypeOrder = drFoundAbbreviation(0)("FullString").ToString

                                End If

                            End If

                            ' Matches the product by PLU code against the cached table, with
                            ' quotes doubled for the filter expression.
                            drRowFound = dtProduct.Select("ProductPLUCode = '" & strProductCode.Replace("'", "''") & "'")

                            ' No match means a new product. All price levels, weight, custom texts
                            ' and similar fields are inserted with the defaults declared above.
                            If drRowFound.Length = 0 Then
                                ' Insert product
                                intProductID = clsSMSProduct.Insert(sqlConnection1, strProductCode, _
                                                                intProductTypeID, strProductDescription, _
                                                                intProductPackagingID, decPrice, _
                                                                decPriceLvl1, decPriceLvl2, decPriceLvl3, decPriceLvl4, decPriceLvl5, _
                                                                decPriceLvl6, decPriceLvl7, decPriceLvl8, decPriceLvl9, decPriceLvl10, _
                                                                decPriceLvl11, decPriceLvl12, decPriceLvl13, decPriceLvl14, decPriceLvl15, _
                                                                decPriceLvl16, decPriceLvl17, decPriceLvl18, decPriceLvl19, decPriceLvl20, _
                                                                blnProductInactive, blnProductWeightBased, lngEANBarcode, _
                                                                strCyhperType, intCompanyTypeID, strProductAccountingCode, _
                                                                intProductLocationID, blnProductTax, decWeight, intProductTypeOrder, intSpecieID, _
                                                                intProductAreaID, intProductGroupID, decProductCost, strProductCustomText1, strProductCustomText2, _
                                                                strProductCustomerCode, blnProductOrderWarn, strProductBrandName, intUnitOfMeasureID, decProductCurrentQTY, _
                                                                decProductCurrentWeight, decPriceLvl21, decPriceLvl22, decPriceLvl23, decPriceLvl24, decPriceLvl25, _
                                                                decPriceLvl26, decPriceLvl27, decPriceLvl28, decPriceLvl29, decPriceLvl30, _
                                                                strProductCustomText3, strProductCustomText4, strProductCustomText5, _
                                                                intPackSizeID, strProductReplacementCode1, strProductReplacementCode2, _
                                                                blnProductExcludeOrderSearch, _
                                                                dteProductLastSyncBL, dteProductLastSyncBN, dteProductLastSyncFirstScan, _
                                                                decProductMinPrice, strProductGLCode, _
                                                                guidGSTsetting, intPackSizeQTY, blnIsTradeItem)

                                ' Registers the new ID and code in the cache. A duplicate code
                                ' later in the same import then takes the update branch instead of
                                ' inserting twice.
                                Dim drProduct As DataRow = dtProduct.NewRow
                                drProduct.Item("ProductID") = intProductID
                                drProduct.Item("ProductPLUCode") = strProductCode
                                dtProduct.Rows.Add(drProduct)

                            Else
                                ' When several cached rows share the code, the first one is
                                ' updated.
                                intProductID = CInt(drRowFound(0)("ProductID"))

                                ' Update product

                                Dim lstNewValues As New List(Of SqlParameter)

                                ' Only these seven columns change on an existing product. Barcode,
                                ' location, accounting code and the lookup IDs keep their stored
                                ' values.
                                lstNewValues.Add(New SqlParameter("@ProductDescription", strProductDescription))
                                lstNewValues.Add(New SqlParameter("@ProductPrice", decPrice))
                                lstNewValues.Add(New SqlParameter("@ProductCost", decProductCost))
                                lstNewValues.Add(New SqlParameter("@ProductTax", blnProductTax))
                                lstNewValues.Add(New SqlParameter("@ProductInactive", blnProductInactive))
                                lstNewValues.Add(New SqlParameter("@ProductWeightBased", blnProductWeightBased))
                                lstNewValues.Add(New SqlParameter("@ProductTypeOrder", intProductTypeOrder))

                                ' The parameters are passed as an array of named values for the
                                ' columns to set on this ProductID.
                                clsSMSProduct.Update(sqlConnection1, intProductID, lstNewValues.ToArray)
                            End If


                        Catch ex As Exception
                            ' Logs the error and moves on to the next row. The code logged is
                            ' whatever strProductCode held when the exception occurred.
                            Log.LogError("clsSMSDBHelpers.InsertProducts Product Code: " & strProductCode, ex)
                        End Try

                    End If

                Next

                ' Closing here is redundant with the End Using below, which disposes the
                ' connection anyway.
                sqlConnection1.Close()

            End Using

        Catch ex As Exception
            ' Failures inside the per-row Try never reach this point. False therefore means setup
            ' or connection-level failure, not a bad row.
            blnFlag = False
        End Try

        Return blnFlag

    End Function


    ''' <summary>
    ''' Function to insert data into Company table of SMS from purchase file of Tencia
    ''' </summary>
    ''' <returns>Boolean</returns>
    Friend Shared Function InsertCustomers_Tencia(strConnectionStringSMS As String, _
                                                dtImporting As DataTable, _
                                                Optional strDefaultCompanyGroup As String = "N/A", _
                                                Optional strDefaultCountryName As String = "Australia") As Boolean

        ' Upserts Company rows keyed on CompanyCode. Group, country and freight-company IDs are
        ' resolved once, then each row is mapped into the Company fields and either inserted or
        ' partially updated. Returns False only when the outer setup throws.
        Dim blnFlag As Boolean = True

        ' VARIABLES from Company table

        Dim intCompanyID As Integer = 0
        ' Left at 0 and passed to every insert.
        Dim intCompanyTypeID As Integer = 0
        Dim strCompanyCode As String = ""
        Dim strCompanyName As String = ""
        Dim strCompanyAddress As String = ""
        Dim intCompanyLocationID As Integer = 0
        Dim intCompanyPriceLevelID As Integer = 0
        ' Assigned on every row from INACTIVE_FLAG.
        Dim blnCompanyInactive As Boolean
        Dim strCompanyCyhperType As String = ""
        Dim intCompanyTruckRunNo As Integer = 0
        Dim intCompanyRouteID As Integer = 0
        Dim intCompanySubRouteID As Integer = 0
        Dim intCompanySubRoute2ID As Integer = 0
        Dim strCompanyPostalAddress As String = ""
        Dim intCompanyTermID As Integer = 0
        Dim dteCompanySalesPersonModified As DateTime = Now
        Dim decCompanyCreditLimit As Decimal = 0
        ' Resolved once from strDefaultCompanyGroup and used only when inserting. Existing
        ' companies keep their group.
        Dim intGroupID As Integer? = Nothing
        Dim strCompanyCreditDays As String = ""
        Dim blnCountCompany As Boolean = False
        Dim strCompanyEmailAddress As String = ""
        Dim strCompanyFax As String = ""
        Dim strCompanyTel As String = ""
        Dim strCompanyABN As String = ""
        Dim strCustomText1 As String = ""
        Dim strCustomText2 As String = ""
        Dim strCustomImage As String = ""
        Dim strCustomRTF As String = ""
        Dim strCyhperCredreq As String = ""
        Dim dteInactiveDate As DateTime = Now
        Dim strWebServer As String = ""
        Dim strCompanyNote As String = ""
        Dim blnCompanyOnHold As Boolean = False
        Dim blnCompanyReviewFlag As Boolean = False
        Dim strCompanyPhoneAlternate As String = ""
        Dim decCompanyDiscount As Decimal = 0.0
        Dim strCompanyRefNumber As String = ""
        Dim strCompanyGST As String = ""
        Dim strCompanyPriceGroup As String = ""
        Dim strCompanyDeliveryInstructions As String = ""
        Dim strCyhperIDNo As String = ""
        Dim guidCountryGuid As Guid
        Dim blnCompanyIsReadyForInvoice As Boolean = False
        ' New companies are inserted with catch weight enabled.
        Dim blnCompanyIsCatchWeight As Boolean = True
        Dim strCompanyCyhperEmail As String = ""
        Dim strCompanyRegisteredEmail As String = ""
        Dim strCompanyGcmRegistrationId As String = ""
        Dim intCompanySalesGroupId As Integer? = Nothing
        Dim blnCompanyAllowOrderWithInsufficientStock As Boolean = False
        Dim intDefaultFreightCompanyId As Integer?

        ' Holds PAYMENT_DAYS as text so it can be embedded in the credit-days wording.
        Dim strPaymentDays As String = ""

        Try

            Using sqlConnection1 As New SqlConnection(strConnectionStringSMS)

                ' The same open connection serves the GetID lookups, the per-row code lookup, and
                ' the inserts and updates.
                sqlConnection1.Open()

                ' Determine record IDs by calling these functions in Tencia mode
                intGroupID = clsSMSGroup.GetID(sqlConnection1, strDefaultCompanyGroup, True)

                ' The country resolved from strDefaultCountryName is applied to every inserted
                ' company.
                guidCountryGuid = clsSMSCountry.GetID(sqlConnection1, strDefaultCountryName, True)

                intDefaultFreightCompanyId = clsSMSFreightCompany.GetID(sqlConnection1, "N/A", True)


                ' save data into Company table
                For Each drImporting As DataRow In dtImporting.Rows
                    ' Each customer has its own Try, so one bad row is logged and the rest still
                    ' import.
                    Try

                        ' & "" turns a DBNull code into an empty string. A blank code then goes
                        ' through the same lookup as any other code.
                        strCompanyCode = CStr(drImporting.Item("CompanyCode") & "")
                        ' No & "" here, so a null CompanyName throws and the row is skipped.
                        strCompanyName = CStr(drImporting.Item("CompanyName"))

                        ' The contact column is stored in the strCyhperIDNo field.
                        strCyhperIDNo = CStr(drImporting.Item("CompanyContact") & "")
                        strCompanyTel = CStr(drImporting.Item("CompanyTel") & "")
                        ' The mobile number is stored in the company's fax field.
                        strCompanyFax = CStr(drImporting.Item("CompanyMobile") & "")
                        ' The ABN appears only in the update parameters below; the insert call
                        ' does not include it.
                        strCompanyABN = CStr(drImporting.Item("CompanyABN") & "")
                        strCompanyEmailAddress = CStr(drImporting.Item("CompanyEmailAddress") & "")
                        strCompanyNote = CStr(drImporting.Item("CompanyNote") & "")

                        ' CInt of an empty or non-numeric string throws, so a row with no truck
                        ' run number is logged and skipped.
                        intCompanyTruckRunNo = CInt(drImporting.Item("CompanyTruckRunNo") & "")

                        ' The price level is used only on insert. The update branch does not touch
                        ' it.
                        intCompanyPriceLevelID = clsGeneralMethods.ParseInteger(drImporting.Item("CompanyPricingLevel"), 0)


                        ' Only a "Y" flag (trimmed and uppercased) parses the percentage. Any
                        ' other value resets the discount to 0 so an earlier row's value does not
                        ' carry over.
                        If (CStr(drImporting.Item("HasCompanyDiscount") & "")).Trim.ToUpper = "Y" Then
                            decCompanyDiscount = clsGeneralMethods.ParseDecimal(drImporting.Item("CompanyDiscountPercentage"), 0, 0)

                        Else
                            decCompanyDiscount = 0

                        End If


                        strCompanyAddress = CStr(drImporting.Item("DELIVERY_ADDRESS_1") & vbNewLine & drImporting.Item("DELIVERY_ADDRESS_2") & vbNewLine & drImporting.Item("DELIVERY_ADDRESS_3") & " " & drImporting.Item("DELIVERY_ADDRESS_4") & " " & drImporting.Item("DELIVERY_POSTCODE"))
                        ' The postal address puts only ADDRESS_1 on its own line and joins the
                        ' rest with spaces.
                        strCompanyPostalAddress = CStr(drImporting.Item("ADDRESS_1") & vbNewLine & drImporting.Item("ADDRESS_2") & " " & drImporting.Item("ADDRESS_3") & " " & drImporting.Item("ADDRESS_4") & " " & drImporting.Item("POSTCODE"))

                        ' Strips single and double quotes from both addresses before they are
                        ' written.
                        strCompanyAddress = strCompanyAddress.Replace("'", "").Replace("""", "")
                        strCompanyPostalAddress = strCompanyPostalAddress.Replace("'", "").Replace("""", "")

                        ' Anything other than "N" (compared case-insensitively), including a blank
                        ' or null flag, marks the company inactive.
                        If UCase(drImporting.Item("INACTIVE_FLAG") & "") <> "N" Then blnCompanyInactive = True Else blnCompanyInactive = False

                        Dim strPaymentTermCode As String = CStr(drImporting.Item("PAYMENT_TERMS") & "")
                        strPaymentDays = CStr(drImporting.Item("PAYMENT_DAYS") & "")

                        ' Example: term "D" with PAYMENT_DAYS "30" gives "30 Days after Invoice".
                        ' "E" with "7" gives "7 Days after End of Month". An unknown code gives an
                        ' empty string.
                        Select Case strPaymentTermCode.ToUpper
                            Case "B" : strCompanyCreditDays = "Bad Debt"
                            Case "C" : strCompanyCreditDays = "Cash on Delivery"
                            Case "D" : strCompanyCreditDays = strPaymentDays & " Days after Invoice"
                            Case "E" : strCompanyCreditDays = strPaymentDays & " Days after End of Month"
                            Case "M" : strCompanyCreditDays = strPaymentDays & " Months after End of Month"
                            Case "N" : strCompanyCreditDays = "No Credit"
                            Case "O" : strCompanyCreditDays = "On Hold"
                            Case "R" : strCompanyCreditDays = "Credit Card"
                            Case Else
                                strCompanyCreditDays = ""
                        End Select


                        ' A return of 0 is treated as no existing company with this code.
                        intCompanyID = clsSMSCompany.GetIDByCompanyCode(sqlConnection1, strCompanyCode)

                        If intCompanyID = 0 Then

                            ' A new company gets its modified timestamp from Now and is inserted
                            ' with the group, country and freight-company IDs resolved above.
                            intCompanyID = clsSMSCompany.Insert(sqlConnection1, intCompanyTypeID, _
                                                                strCompanyName, strCompanyAddress, intCompanyLocationID, _
                                                                intCompanyPriceLevelID, blnCompanyInactive, strCompanyCyhperType, _
                                                                intCompanyTruckRunNo, intCompanyRouteID, intCompanySubRouteID, _
                                                                intCompanySubRoute2ID, strCompanyCode, strCompanyPostalAddress, _
                                                                intCompanyTermID, Now, decCompanyCreditLimit, intGroupID, strCompanyCreditDays, blnCountCompany, _
                                                                strCompanyEmailAddress, strCompanyFax, strCompanyTel, strCustomText1, strCustomText2, _
                                                                strCustomImage, strCustomRTF, strCyhperCredreq, dteInactiveDate, strWebServer, _
                                                                Nothing, strCompanyNote, 0, _
                                                                strCompanyPhoneAlternate, strCompanyRefNumber, strCompanyGST, decCompanyDiscount, _
                                                                strCompanyPriceGroup, strCompanyDeliveryInstructions, strCyhperIDNo, _
                                                                blnCompanyOnHold, blnCompanyReviewFlag, guidCountryGuid, blnCompanyIsReadyForInvoice, _
                                                                blnCompanyIsCatchWeight, False, Now, False, 0, _
                                                                strCompanyCyhperEmail, strCompanyRegisteredEmail, strCompanyGcmRegistrationId, _
                                                                intCompanySalesGroupId, "", blnCompanyAllowOrderWithInsufficientStock, _
                                                                intDefaultFreightCompanyId)


                        Else

                            ' Updates only these columns and stamps CompanyModified. Price level,
                            ' group, country and type are left as stored.
                            clsSMSCompany.Update(sqlConnection1, intCompanyID, _
                                                 New SqlParameter() {
                                                    New SqlParameter("@CompanyName", strCompanyName),
                                                    New SqlParameter("@CompanyAddress", strCompanyAddress),
                                                    New SqlParameter("@CompanyPostalAddress", strCompanyPostalAddress),
                                                    New SqlParameter("@CompanyTel", strCompanyTel),
                                                    New SqlParameter("@CompanyFax", strCompanyFax),
                                                    New SqlParameter("@CompanyEmailAddress", strCompanyEmailAddress),
                                                    New SqlParameter("@CompanyABN", strCompanyABN),
                                                    New SqlParameter("@CompanyInactive", blnCompanyInactive),
                                                    New SqlParameter("@CompanyNote", strCompanyNote),
                                                    New SqlParameter("@CompanyTruckRunNo", intCompanyTruckRunNo),
                                                    New SqlParameter("@CompanyCreditDays", strCompanyCreditDays),
                                                    New SqlParameter("@CompanyDiscount", decCompanyDiscount),
                                                    New SqlParameter("@CompanyModified", Now())
                                                })

                            ' do not update the location ID of each company
                        End If

                    Catch ex As Exception
                        ' The customer code logged is the value from the current row, because it
                        ' is assigned first in the Try.
                        Log.LogError("clsSMSDBHelpers.InsertCustomers Customer Code: " & strCompanyCode, ex)
                    End Try

                Next

                ' Redundant with the End Using, which disposes the connection anyway.
                sqlConnection1.Close()

            End Using

        Catch ex As Exception
            ' Set only when opening the connection, a GetID call or iterating the rows fails.
            ' Per-row errors leave the result True.
            blnFlag = False
        End Try

        ' True here can still mean some rows were skipped; those appear only in the log.
        Return blnFlag


    End Function

    ''' <summary>
    ''' Function to insert orders data from Tencia into SMS
    ''' </summary>
    Friend Shared Function InsertSalesOrders_Tencia(ByVal strConnectionStringPCS As String, ByVal strConnectionStringSMS As String, ByVal dsOrders As DataSet, Optional blnAutoApproveOrder As Boolean = True) As Boolean
        ' Imports or cancels orders from the "Orders" table of dsOrders, with lines taken from
        ' "OrderDetails" by OrderID. Live orders are passed to one clsSMSOrderImporting instance;
        ' cancelled ones are flagged inactive over a short-lived SMS connection.
        Dim blnFlag As Boolean = True

        Try
            ' A DataSet looked up by table name returns Nothing when that name is absent. The loop
            ' below would then throw inside the outer Try, and the method returns False.
            Dim dtOrders As DataTable = dsOrders.Tables("Orders")
            Dim dtOrderDetails As DataTable = dsOrders.Tables("OrderDetails")

            Const blnDebug As Boolean = False

            ' A single importer built from both connection strings handles every order in this
            ' call.
            Dim clsOrderImporting As New clsSMSOrderImporting(strConnectionStringPCS, strConnectionStringSMS)

            ' Despite the prefix, this holds the OrderID as text. It is used for the cancel lookup
            ' and for logging.
            Dim lngOrderID As String

            ' save data into Orders table
            For Each drOrders As DataRow In dtOrders.Rows

                ' Assigned before the per-order Try so the Catch can report which order failed.
                lngOrderID = drOrders.Item("OrderID") & ""
                Dim strOrderStatus As String = drOrders.Item("OrderStatus") & ""

                Try

                    ' Any status other than "C" (trimmed, case-insensitive) is imported. "C" takes
                    ' the cancellation branch.
                    If strOrderStatus.ToUpper.Trim <> "C" Then

                        Dim order As New Order
                        order.OrderID = CStr(drOrders("OrderID"))
                        order.OrderNumber = CStr(drOrders("OrderNo") & "")
                        order.CompanyCode = CStr(drOrders("CompanyCode"))
                        order.CompanyName = CStr(drOrders("CompanyName"))
                        ' The order and delivery dates are carried as strings in the Order model.
                        order.OrderDate = CStr(drOrders("OrderDate"))
                        order.OrderCheckoutDate = CStr(drOrders("DeliveryDate"))
                        ' The Tencia OrderID also serves as the invoice number.
                        order.InvoiceNo = order.OrderID
                        order.OrderNotes = ""
                        order.OrderInstructions = ""

                        ' Check if any order delivery fields were provided and if so, add delivery info to the order before inserting.
                        If (Not String.IsNullOrEmpty(CStr(drOrders("OrderDeliveryCompanyName") & ""))) _
                            Or (Not String.IsNullOrEmpty(CStr(drOrders("OrderDeliveryAddress1") & ""))) _
                            Or (Not String.IsNullOrEmpty(CStr(drOrders("OrderDeliveryCity") & ""))) Then

                            Dim orderDeliveryAddress As New OrderDelivery
                            orderDeliveryAddress.OrderDeliveryCompanyName = CStr(drOrders("OrderDeliveryCompanyName") & "")
                            orderDeliveryAddress.OrderDeliveryAddress1 = CStr(drOrders("OrderDeliveryAddress1") & "")
                            orderDeliveryAddress.OrderDeliveryAddress2 = CStr(drOrders("OrderDeliveryAddress2") & "")
                            orderDeliveryAddress.OrderDeliveryCity = CStr(drOrders("OrderDeliveryCity") & "")
                            orderDeliveryAddress.OrderDeliveryState = CStr(drOrders("OrderDeliveryState") & "")
                            orderDeliveryAddress.OrderDeliveryPostcode = CStr(drOrders("OrderDeliveryPostcode") & "")
                            order.OrderDelivery = orderDeliveryAddress
                        End If

                        ' Corresponding order lines.
                        order.OrderLines = New List(Of OrderLine)

                        ' Selects this order's lines by OrderID with quotes doubled. An order with
                        ' no matching details is passed on with an empty line list.
                        For Each orderDetailRow As DataRow In dtOrderDetails.[Select]("OrderID='" & order.OrderID.Replace("'", "''") & "'")
                            Dim orderLine As New OrderLine
                            ' DirectCast requires LineNo to hold a boxed Integer. A DBNull or
                            ' another numeric type throws and the whole order is logged and
                            ' skipped.
                            orderLine.Line = DirectCast(orderDetailRow("LineNo"), Integer?)
                            orderLine.ItemCode = CStr(orderDetailRow("ItemCode"))
                            orderLine.ItemDescription = CStr(orderDetailRow("ItemDescription"))
                            orderLine.CustomerCodeCode = ""
                            orderLine.Quantity = CDec(orderDetailRow("Quantity"))
                            orderLine.PriceExGST = CDec(orderDetailRow("Price"))
                            orderLine.UOM = ""
                            order.OrderLines.Add(orderLine)
                        Next

                        ' Retrieve whatever other data is not obtained from OrderHeader through further lookups in the retrieval method.
                        clsOrderImporting.ImportOrderEDI(order, "", False, False, False, True, blnAutoApproveOrder, blnDebug, False, 1, False, Nothing, 1, False)

                    Else ' delete cancel order

                        ' Each cancelled order opens its own connection; the import branch uses
                        ' none from this method.
                        Using sqlConnection1 As New SqlConnection(strConnectionStringSMS)

                            sqlConnection1.Open()

                            Dim strOrderAccountID As String = lngOrderID
                            Dim getOrderDataByPassSchedule As Boolean = False
                            Dim intPackageQuantity As Decimal = 0
                            ' The Tencia OrderID is looked up as the SMS order's account ID. A
                            ' result of 0 or less means no matching order.
                            Dim lngOrderID_local As Long = clsSMSOrders.CheckByOrderAccountID(sqlConnection1, strOrderAccountID, getOrderDataByPassSchedule, intPackageQuantity)

                            ' Cancelling an order that was never imported does nothing.
                            If lngOrderID_local > 0 Then
                                ' Cancellation is a soft flag: the order is marked inactive and
                                ' its rows remain.
                                clsSMSOrders.Update(sqlConnection1, lngOrderID_local, New SqlParameter() {
                                            New SqlParameter("@OrderInactive", True)
                                        })
                            End If

                            sqlConnection1.Close()

                        End Using


                    End If

                Catch ex As Exception
                    ' Logs and continues, so one failing order does not stop the remaining orders.
                    Log.LogError("clsSMSDBHelpers.InsertSalesOrders Order ID: " & lngOrderID, ex)
                End Try

            Next

        Catch ex As Exception
            ' Reached only when something outside the per-order Try fails. Errors on individual
            ' orders do not change the result.
            blnFlag = False
        End Try

        Return blnFlag

    End Function


End Class
End Namespace
