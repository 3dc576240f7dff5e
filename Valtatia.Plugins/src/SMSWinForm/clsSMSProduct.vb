Imports System.Data.SqlClient
Namespace SMSWinForm
''' <summary>
''' Reads and writes the SMS [Product] table: lookups by ID, PLU code and customer code, prices,
''' the sell price for a company, and insert and update.
''' </summary>
Public Class clsSMSProduct

    ''' <summary>Returns the first column of the first row of a query on [Product], or Nothing.</summary>
    Private Shared Function GetValue(ByVal cnn As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strSQL As String, ByVal strParam As String, ByVal objValue As Object) As Object
        ' Every scalar lookup in this class goes through here. The SQL is built by the caller, and
        ' only the value goes in as a parameter. The transaction may be Nothing, so the command
        ' runs on the connection alone.
        Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, cnn, stTransaction)
            cmd.Parameters.AddWithValue(strParam, objValue)
            Dim objRet As Object = cmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no row matches and DBNull when the column is NULL.
            ' Both become Nothing, so callers test a single case. When several rows match, the
            ' first row the server returns is used, because the queries have no ORDER BY.
            If objRet Is DBNull.Value Then Return Nothing
            Return objRet
        End Using
    End Function

    ''' <summary>Returns the ProductID of the PLU code, or -1 when there is none.</summary>
    Friend Shared Function GetIDByPLU(ByVal cnn As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strPLUCode As String) As Integer
        ' ProductPLUCode is compared as a parameter value. A code that matches no row leaves
        ' objRet as Nothing.
        Dim objRet = GetValue(cnn, stTransaction, "SELECT ProductID FROM Product WHERE ProductPLUCode = @ProductPLUCode", "@ProductPLUCode", strPLUCode)
        ' For example, an unknown PLU gives Nothing, so -1 is returned. A found row is converted
        ' with CInt.
        Return If(objRet Is Nothing, -1, CInt(objRet))
    End Function

    ''' <summary>
    ''' Same lookup outside any transaction.
    ''' </summary>
    Friend Shared Function GetIDByPLU(ByVal cnn As SqlConnection, ByVal strPLUCode As String) As Integer
        Return GetIDByPLU(cnn, Nothing, strPLUCode)
    End Function

    ''' <summary>Returns the ProductID of the customer code, or -1 when there is none.</summary>
    Friend Shared Function GetIDByProductCustomerCode(ByVal cnn As SqlConnection, ByVal strCustomerCode As String) As Integer
        ' Runs without a transaction. A NULL or missing ProductID maps to -1, just as in
        ' GetIDByPLU.
        Dim objRet = GetValue(cnn, Nothing, "SELECT ProductID FROM Product WHERE ProductCustomerCode = @ProductCustomerCode", "@ProductCustomerCode", strCustomerCode)
        Return If(objRet Is Nothing, -1, CInt(objRet))
    End Function

    Friend Shared Function GetPLUCode(ByVal cnn As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal intProductID As Integer) As String
        ' Concatenating with "" turns Nothing into "", so a missing product or a NULL code both
        ' give "" rather than Nothing.
        Return GetValue(cnn, stTransaction, "SELECT ProductPLUCode FROM Product WHERE ProductID = @ProductID", "@ProductID", intProductID) & ""
    End Function

    ''' <summary>
    ''' Same lookup outside any transaction.
    ''' </summary>
    Friend Shared Function GetPLUCode(ByVal cnn As SqlConnection, ByVal intProductID As Integer) As String
        Return GetPLUCode(cnn, Nothing, intProductID)
    End Function

    ''' <summary>The list price; 0 when the product or its price is missing.</summary>
    Friend Shared Function GetPrice(ByVal cnn As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal intProductID As Integer) As Decimal
        ' The raw value goes to clsGeneralMethods.ParseDecimal for conversion, with 0D as the
        ' fallback argument. That raw value is Nothing when the product is missing or its price is
        ' NULL.
        Return clsGeneralMethods.ParseDecimal(GetValue(cnn, stTransaction, "SELECT ProductPrice FROM Product WHERE ProductID = @ProductID", "@ProductID", intProductID), -1, 0D)
    End Function

    ''' <summary>
    ''' Same lookup outside any transaction.
    ''' </summary>
    Friend Shared Function GetPrice(ByVal cnn As SqlConnection, ByVal intProductID As Integer) As Decimal
        Return GetPrice(cnn, Nothing, intProductID)
    End Function

    ''' <summary>The price of level 1 to 30 (column PriceLvl1 to PriceLvl30); 0 when missing.</summary>
    Friend Shared Function GetPriceLevel(ByVal cnn As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strPLUCode As String, ByVal intPriceLevel As Integer) As Decimal
        ' The level number is written into the SQL text as part of the column name, not passed as
        ' a parameter. This guard keeps the column name within PriceLvl1 to PriceLvl30. For
        ' example, 5 builds "SELECT PriceLvl5 FROM Product ...", while 0 or 31 returns 0 without
        ' querying.
        If intPriceLevel < 1 OrElse intPriceLevel > 30 Then Return 0
        Return clsGeneralMethods.ParseDecimal(GetValue(cnn, stTransaction, "SELECT PriceLvl" & intPriceLevel & " FROM Product WHERE ProductPLUCode = @ProductPLUCode", "@ProductPLUCode", strPLUCode), -1, 0D)
    End Function

    Friend Shared Function GetCost(ByVal cnn As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal intProductID As Integer) As Decimal
        ' Reads ProductCost the same way GetPrice reads ProductPrice. The same ParseDecimal
        ' conversion and fallback apply.
        Return clsGeneralMethods.ParseDecimal(GetValue(cnn, stTransaction, "SELECT ProductCost FROM Product WHERE ProductID = @ProductID", "@ProductID", intProductID), -1, 0D)
    End Function

    ''' <summary>
    ''' Same lookup outside any transaction.
    ''' </summary>
    Friend Shared Function GetCost(ByVal cnn As SqlConnection, ByVal intProductID As Integer) As Decimal
        Return GetCost(cnn, Nothing, intProductID)
    End Function

    Friend Shared Function GetWeightBase(ByVal cnn As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strPLUCode As String) As Boolean
        ' The value is concatenated with "" so a missing product or NULL flag reaches ParseBoolean
        ' as "". Any other value reaches it as its string form.
        Return clsGeneralMethods.ParseBoolean(GetValue(cnn, stTransaction, "SELECT ProductWeightBased FROM Product WHERE ProductPLUCode = @ProductPLUCode", "@ProductPLUCode", strPLUCode) & "")
    End Function

    ''' <summary>
    ''' Same test as GetWeightBase, run outside any transaction.
    ''' </summary>
    Friend Shared Function IsWeightBased(ByVal cnn As SqlConnection, ByVal strPLUCode As String) As Boolean
        Return GetWeightBase(cnn, Nothing, strPLUCode)
    End Function

    Friend Shared Function GetProductTypeOrder(ByVal cnn As SqlConnection, ByVal intProductID As Integer) As String
        ' Returns the column as text, with "" when the product or the value is missing.
        Return GetValue(cnn, Nothing, "SELECT ProductTypeOrder FROM Product WHERE ProductID = @ProductID", "@ProductID", intProductID) & ""
    End Function

    ''' <summary>The description of the product's specie, or "".</summary>
    Friend Shared Function GetSpecie(ByVal cnn As SqlConnection, ByVal intProductID As Integer) As String
        ' The inner join drops a product whose SpecieCode has no Specie row. Such a product gives
        ' "", the same as an unknown ProductID.
        Return GetValue(cnn, Nothing, "SELECT Specie.SpecieDescription FROM Product INNER JOIN Specie ON Product.SpecieCode = Specie.SpecieCode WHERE Product.ProductID = @ProductID", "@ProductID", intProductID) & ""
    End Function

    ''' <summary>
    ''' The sell price of the PLU code for the company: exception, special, price level, then list
    ''' price (clsSMSOrdersDetails.GetSellPricePrioritiseExcSpecial). Company 0 gives the list price,
    ''' and an unknown code gives 0.
    ''' </summary>
    Friend Shared Function GetPricingLogic(ByVal cnnSMS As SqlConnection, ByVal cnnPCS As SqlConnection, ByVal lngCompanyID As Long, ByVal strPLUCode As String, ByVal dtPriceDate As Date, Optional ByVal blnOverride As Boolean = False) As Decimal
        ' The PLU is resolved without a transaction on the SMS connection. Every later step works
        ' from this ProductID.
        Dim intProductID As Integer = GetIDByPLU(cnnSMS, strPLUCode)
        ' GetIDByPLU returns -1 for an unknown code, so this returns 0 before any price is read.
        If intProductID <= 0 Then Return 0
        ' For example, company 0 with a known PLU returns GetPrice, which is the list price or 0.
        If lngCompanyID <= 0 Then Return GetPrice(cnnSMS, intProductID)
        ' CInt throws OverflowException for a company ID above the Integer range. The remaining
        ' parameters are not passed to the sell-price lookup.
        Return clsSMSOrdersDetails.GetSellPricePrioritiseExcSpecial(cnnSMS, Nothing, CInt(lngCompanyID), intProductID)
    End Function

    ''' <summary>
    ''' Shared by the table readers below. The DataTable is named "Product", so it keeps that name
    ''' inside the DataSet built by GetDataSet. The caller's parameters are attached to the command
    ''' before the adapter runs.
    ''' </summary>
    Private Shared Function Fill(ByVal strSQL As String, ByVal cnn As SqlConnection, ByVal aspParams() As SqlParameter) As DataTable
        Dim dt As New DataTable("Product")
        Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, cnn, Nothing)
            cmd.Parameters.AddRange(aspParams)
            Using sda As New SqlDataAdapter(cmd)
                ' SqlDataAdapter.Fill opens a closed connection and closes it again afterwards. An
                ' open connection is left open.
                sda.Fill(dt)
            End Using
        End Using
        ' The table is fully filled before the command and adapter are disposed, so it stays
        ' usable after they are released.
        Return dt
    End Function

    Friend Shared Function GetProductTable(ByVal cnn As SqlConnection) As DataTable
        ' Loads every column of every row with no parameters.
        Return Fill("SELECT * FROM Product", cnn, {})
    End Function

    Friend Shared Function GetDataSet(ByVal cnn As SqlConnection) As DataSet
        Dim ds As New DataSet
        ' The DataSet holds this single "Product" table.
        ds.Tables.Add(GetProductTable(cnn))
        Return ds
    End Function

    ''' <summary>Rows where every "[Column] LIKE @Column" of the parameters holds.</summary>
    Friend Shared Function GetProductTableLike(ByVal cnn As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataTable
        ' Each parameter name, minus its leading "@", is used as the column name. For example,
        ' "@ProductDescription" with value "%beef%" becomes "[ProductDescription] LIKE
        ' @ProductDescription". Callers supply any wildcards in the value. The conditions are
        ' joined with AND.
        Dim lstWhere = aspParams.Select(Function(sp) "[" & sp.ParameterName.TrimStart("@"c) & "] LIKE " & sp.ParameterName).ToList()
        ' With no parameters, lstWhere is empty, no WHERE clause is added, and every row is
        ' returned.
        Return Fill("SELECT * FROM Product" & If(lstWhere.Count > 0, " WHERE " & String.Join(" AND ", lstWhere), ""), cnn, aspParams)
    End Function

    ''' <summary>The active products, with code, description and list price.</summary>
    Friend Shared Function GetProductListForSalesForceExporting(ByVal strConnectionString As String) As DataTable
        ' Unlike the other readers, this one owns its connection. It opens the connection here and
        ' disposes it when the Using ends.
        Using cnn As New SqlConnection(strConnectionString)
            cnn.Open()
            ' ISNULL treats a NULL ProductInactive as active, so such rows are included. The
            ' result is returned before the connection is disposed; because the rows are already
            ' loaded into the DataTable, they survive.
            Return Fill("SELECT ProductID, ProductPLUCode, ProductDescription, ProductPrice FROM Product WHERE ISNULL(ProductInactive, 0) = 0 ORDER BY ProductPLUCode", cnn, {})
        End Using
    End Function

    ''' <summary>Sets each "@Column" parameter's column of the product.</summary>
    Friend Shared Sub Update(ByVal cnn As SqlConnection, ByVal intProductID As Integer, ByVal ParamArray aspParams() As SqlParameter)
        Try
            ' Builds one "[Column] = @Column" pair per parameter. For example, "@ProductPrice"
            ' gives "[ProductPrice] = @ProductPrice", and two parameters are joined with ", ".
            Dim lstSet = aspParams.Select(Function(sp) "[" & sp.ParameterName.TrimStart("@"c) & "] = " & sp.ParameterName).ToList()
            ' With no parameters, the SET list is empty and the statement fails on the server.
            ' That failure is rewrapped by the Catch below.
            Using cmd As SqlCommand = SqlCommandFactory.Create("UPDATE [Product] SET " & String.Join(", ", lstSet) & " WHERE [ProductID] = @ProductID", cnn, Nothing)
                ' @ProductID is added before the caller's parameters. A caller parameter with the
                ' same name would be a second @ProductID in the collection.
                cmd.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID
                ' The same SqlParameter objects are attached to this command, so they must not
                ' already belong to another command's collection.
                cmd.Parameters.AddRange(aspParams)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Any failure is rethrown as an ApplicationException that names the table and carries
            ' the original as its inner exception.
            Throw New ApplicationException("clsSMSProduct.Update: Error updating record in table ""Product"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>Adds a product and returns its new ProductID. Nothing is stored as NULL.</summary>
    Friend Shared Function Insert(ByVal cnn As SqlConnection, ByVal strProductPLUCode As String, ByVal intProductTypeID As Integer?, ByVal strProductDescription As String, ByVal intProductPackagingID As Integer?, ByVal decProductPrice As Decimal?,
                                  ByVal decPrice1 As Decimal?, ByVal decPrice2 As Decimal?, ByVal decPrice3 As Decimal?, ByVal decPrice4 As Decimal?, ByVal decPrice5 As Decimal?, ByVal decPrice6 As Decimal?, ByVal decPrice7 As Decimal?, ByVal decPrice8 As Decimal?, ByVal decPrice9 As Decimal?, ByVal decPrice10 As Decimal?,
                                  ByVal decPrice11 As Decimal?, ByVal decPrice12 As Decimal?, ByVal decPrice13 As Decimal?, ByVal decPrice14 As Decimal?, ByVal decPrice15 As Decimal?, ByVal decPrice16 As Decimal?, ByVal decPrice17 As Decimal?, ByVal decPrice18 As Decimal?, ByVal decPrice19 As Decimal?, ByVal decPrice20 As Decimal?,
                                  ByVal blnProductInactive As Boolean, ByVal blnProductWeightBased As Boolean, ByVal lngProductEANBarcode As Long?, ByVal strProductCypherType As String, ByVal intCompanyTypeID As Integer?, ByVal strProductAccountingCode As String,
                                  ByVal intProductLocationID As Integer?, ByVal blnProductTax As Boolean?, ByVal decProductWeight As Decimal?, ByVal strProductTypeOrder As String, ByVal shtSpecieCode As Short?,
                                  ByVal intProductAreaID As Integer?, ByVal intProductGroupID As Integer?, ByVal decProductCost As Decimal?, ByVal strProductCustomText1 As String, ByVal strProductCustomText2 As String,
                                  ByVal strProductCustomerCode As String, ByVal blnProductOrderWarn As Boolean?, ByVal strProductBrandName As String, ByVal intUnitOfMeasureID As Integer?, ByVal decProductCurrentQTY As Decimal?,
                                  ByVal decProductCurrentWeight As Decimal?, ByVal decPrice21 As Decimal?, ByVal decPrice22 As Decimal?, ByVal decPrice23 As Decimal?, ByVal decPrice24 As Decimal?, ByVal decPrice25 As Decimal?,
                                  ByVal decPrice26 As Decimal?, ByVal decPrice27 As Decimal?, ByVal decPrice28 As Decimal?, ByVal decPrice29 As Decimal?, ByVal decPrice30 As Decimal?,
                                  ByVal strProductCustomText3 As String, ByVal strProductCustomText4 As String, ByVal strProductCustomText5 As String,
                                  ByVal intPackSizeID As Integer?, ByVal strProductReplacementCode1 As String, ByVal strProductReplacementCode2 As String, ByVal blnProductExcludeOrderSearch As Boolean?,
                                  ByVal dtProductLastSyncBL As Date?, ByVal dtProductLastSyncBN As Date?, ByVal dtProductLastSyncFS As Date?, ByVal decProductMinPrice As Decimal?, ByVal strProductGLCode As String,
                                  ByVal guidGSTSettingID As Guid?, ByVal intPackSizeQTY As Decimal?, ByVal blnIsTradeItem As Boolean?) As Integer
        ' Values are boxed into the dictionary, so a Nullable with no value becomes Nothing.
        ' InsertRow then stores it as NULL. Keys are the Product column names, spelled exactly as
        ' the columns, including "CyhperType". The 30 price arguments are passed in level order 1
        ' to 30, even though 21 to 30 come later in the signature.
        Return InsertRow(cnn, New Dictionary(Of String, Object) From {
            {"ProductPLUCode", strProductPLUCode}, {"ProductTypeID", intProductTypeID}, {"ProductDescription", strProductDescription}, {"ProductPackagingID", intProductPackagingID},
            {"ProductPrice", decProductPrice}, {"ProductInactive", blnProductInactive}, {"ProductWeightBased", blnProductWeightBased}, {"ProductEANBarcode", lngProductEANBarcode},
            {"CyhperType", strProductCypherType}, {"CompanyTypeID", intCompanyTypeID}, {"ProductAccountingCode", strProductAccountingCode}, {"ProductLocationID", intProductLocationID},
            {"ProductTax", blnProductTax}, {"ProductWeight", decProductWeight}, {"ProductTypeOrder", strProductTypeOrder}, {"SpecieCode", shtSpecieCode},
            {"ProductAreaID", intProductAreaID}, {"ProductGroupID", intProductGroupID}, {"ProductCost", decProductCost}, {"ProductCustomText1", strProductCustomText1},
            {"ProductCustomText2", strProductCustomText2}, {"ProductCustomText3", strProductCustomText3}, {"ProductCustomText4", strProductCustomText4}, {"ProductCustomText5", strProductCustomText5},
            {"ProductCustomerCode", strProductCustomerCode}, {"ProductOrderWarn", blnProductOrderWarn}, {"ProductBrandName", strProductBrandName}, {"UnitOfMeasureID", intUnitOfMeasureID},
            {"ProductCurrentQTY", decProductCurrentQTY}, {"ProductCurrentWeight", decProductCurrentWeight}, {"PackSizeID", intPackSizeID}, {"ProductReplacementCode1", strProductReplacementCode1},
            {"ProductReplacementCode2", strProductReplacementCode2}, {"ProductExcludeOrderSearch", blnProductExcludeOrderSearch}, {"ProductLastSyncBL", dtProductLastSyncBL},
            {"ProductLastSyncBN", dtProductLastSyncBN}, {"ProductLastSyncFS", dtProductLastSyncFS}, {"ProductMinPrice", decProductMinPrice}, {"ProductGLCode", strProductGLCode},
            {"GSTSettingID", guidGSTSettingID}, {"PackSizeQTY", intPackSizeQTY}, {"IsTradeItem", blnIsTradeItem}},
            {decPrice1, decPrice2, decPrice3, decPrice4, decPrice5, decPrice6, decPrice7, decPrice8, decPrice9, decPrice10, decPrice11, decPrice12, decPrice13, decPrice14, decPrice15,
             decPrice16, decPrice17, decPrice18, decPrice19, decPrice20, decPrice21, decPrice22, decPrice23, decPrice24, decPrice25, decPrice26, decPrice27, decPrice28, decPrice29, decPrice30})
    End Function

    ''' <summary>The form the Sybiz product import calls: each value goes to the Product column its name gives, with the unit, synch flag, category and freight cost.</summary>
    Friend Shared Function Insert(ByVal cnn As SqlConnection, ByVal strProductPLUCode As String, ByVal intProductTypeID As Integer, ByVal vcProductDescription As String, ByVal intProductPackagingID As Integer, ByVal decProductPrice As Decimal,
                                  ByVal decPriceLvl1 As Decimal, ByVal decPriceLvl2 As Decimal, ByVal decPriceLvl3 As Decimal, ByVal decPriceLvl4 As Decimal, ByVal decPriceLvl5 As Decimal, ByVal decPriceLvl6 As Decimal, ByVal decPriceLvl7 As Decimal,
                                  ByVal decPriceLvl8 As Decimal, ByVal decPriceLvl9 As Decimal, ByVal decPriceLvl10 As Decimal, ByVal decPriceLvl11 As Decimal, ByVal decPriceLvl12 As Decimal, ByVal decPriceLvl13 As Decimal, ByVal decPriceLvl14 As Decimal,
                                  ByVal decPriceLvl15 As Decimal, ByVal decPriceLvl16 As Decimal, ByVal decPriceLvl17 As Decimal, ByVal decPriceLvl18 As Decimal, ByVal decPriceLvl19 As Decimal, ByVal decPriceLvl20 As Decimal,
                                  ByVal bdeProductInactive As Boolean, ByVal bdeProductWeightBased As Boolean, ByVal lngCompanyTypeID As Long, ByVal vcProductEANBarcode As String, ByVal cphCyhperType As Short, ByVal vcProductAccountingCode As String,
                                  ByVal intProductLocationID As Integer, ByVal intProductTax As Boolean, ByVal decProductWeight As Decimal, ByVal vcProductUnit As String, ByVal intProductTypeOrder As Short, ByVal intProductAreaID As Integer,
                                  ByVal intProductGroupID As Integer, ByVal decProductCost As Decimal, ByVal vcProductCustomText2 As String, ByVal vcProductCustomText1 As String, ByVal vcProductCustomerCode As String, ByVal bitProductOrderWarn As Boolean,
                                  ByVal vcProductBrandName As String, ByVal intUnitOfMeasureID As Integer, ByVal decProductCurrentQTY As Decimal, ByVal decProductCurrentWeight As Decimal,
                                  ByVal decPriceLvl21 As Decimal, ByVal decPriceLvl22 As Decimal, ByVal decPriceLvl23 As Decimal, ByVal decPriceLvl24 As Decimal, ByVal decPriceLvl25 As Decimal,
                                  ByVal decPriceLvl26 As Decimal, ByVal decPriceLvl27 As Decimal, ByVal decPriceLvl28 As Decimal, ByVal decPriceLvl29 As Decimal, ByVal decPriceLvl30 As Decimal,
                                  ByVal vcProductCustomText3 As String, ByVal vcProductCustomText4 As String, ByVal vcProductCustomText5 As String, ByVal intPackSizeID As Integer, ByVal vcProductReplacementCode1 As String,
                                  ByVal vcProductReplacementCode2 As String, ByVal bitProductIsSynch As Boolean, ByVal dtProductLastSyncBL As Date, ByVal dtProductLastSyncBN As Date, ByVal dtProductLastSyncFS As Date,
                                  ByVal decProductMinPrice As Decimal, ByVal vcProductGLCode As String, ByVal guidProductCategoryID As Guid, ByVal decProductFeightCost As Decimal, ByVal bitProductExcludeOrderSearch As Boolean) As Integer
        ' Nearly every argument here is a non-nullable value type, so only strings that are
        ' Nothing become NULL. This form writes ProductUnit, ProductIsSynch, ProductCategoryID and
        ' ProductFeightCost. It does not write SpecieCode, GSTSettingID, PackSizeQTY or
        ' IsTradeItem. ProductEANBarcode arrives as a string here, not a Long.
        Return InsertRow(cnn, New Dictionary(Of String, Object) From {
            {"ProductPLUCode", strProductPLUCode}, {"ProductTypeID", intProductTypeID}, {"ProductDescription", vcProductDescription}, {"ProductPackagingID", intProductPackagingID},
            {"ProductPrice", decProductPrice}, {"ProductInactive", bdeProductInactive}, {"ProductWeightBased", bdeProductWeightBased}, {"CompanyTypeID", lngCompanyTypeID},
            {"ProductEANBarcode", vcProductEANBarcode}, {"CyhperType", cphCyhperType}, {"ProductAccountingCode", vcProductAccountingCode}, {"ProductLocationID", intProductLocationID},
            {"ProductTax", intProductTax}, {"ProductWeight", decProductWeight}, {"ProductUnit", vcProductUnit}, {"ProductTypeOrder", intProductTypeOrder},
            {"ProductAreaID", intProductAreaID}, {"ProductGroupID", intProductGroupID}, {"ProductCost", decProductCost}, {"ProductCustomText1", vcProductCustomText1},
            {"ProductCustomText2", vcProductCustomText2}, {"ProductCustomText3", vcProductCustomText3}, {"ProductCustomText4", vcProductCustomText4}, {"ProductCustomText5", vcProductCustomText5},
            {"ProductCustomerCode", vcProductCustomerCode}, {"ProductOrderWarn", bitProductOrderWarn}, {"ProductBrandName", vcProductBrandName}, {"UnitOfMeasureID", intUnitOfMeasureID},
            {"ProductCurrentQTY", decProductCurrentQTY}, {"ProductCurrentWeight", decProductCurrentWeight}, {"PackSizeID", intPackSizeID}, {"ProductReplacementCode1", vcProductReplacementCode1},
            {"ProductReplacementCode2", vcProductReplacementCode2}, {"ProductIsSynch", bitProductIsSynch}, {"ProductLastSyncBL", dtProductLastSyncBL}, {"ProductLastSyncBN", dtProductLastSyncBN},
            {"ProductLastSyncFS", dtProductLastSyncFS}, {"ProductMinPrice", decProductMinPrice}, {"ProductGLCode", vcProductGLCode}, {"ProductCategoryID", guidProductCategoryID},
            {"ProductFeightCost", decProductFeightCost}, {"ProductExcludeOrderSearch", bitProductExcludeOrderSearch}},
            {decPriceLvl1, decPriceLvl2, decPriceLvl3, decPriceLvl4, decPriceLvl5, decPriceLvl6, decPriceLvl7, decPriceLvl8, decPriceLvl9, decPriceLvl10, decPriceLvl11, decPriceLvl12, decPriceLvl13, decPriceLvl14, decPriceLvl15,
             decPriceLvl16, decPriceLvl17, decPriceLvl18, decPriceLvl19, decPriceLvl20, decPriceLvl21, decPriceLvl22, decPriceLvl23, decPriceLvl24, decPriceLvl25, decPriceLvl26, decPriceLvl27, decPriceLvl28, decPriceLvl29, decPriceLvl30})
    End Function

    ''' <summary>Inserts one Product row from the column values and the 30 price levels (PriceLvl1 to PriceLvl30).</summary>
    Private Shared Function InsertRow(ByVal cnn As SqlConnection, ByVal dicValues As Dictionary(Of String, Object), ByVal aobjPriceLevels As IList) As Integer
        ' Adds the keys PriceLvl1 to PriceLvl30 to the dictionary each Insert overload builds
        ' fresh for the call. The list must hold at least 30 items, or indexing fails. A
        ' dictionary that already contains a PriceLvl key makes Add throw.
        For intLevel As Integer = 1 To 30
            dicValues.Add("PriceLvl" & intLevel, aobjPriceLevels(intLevel - 1))
        Next
        Try
            ' The column list and the VALUES list both come from the same Keys collection, so
            ' their positions line up. For example, key ProductPLUCode yields "[ProductPLUCode]"
            ' in the column list and "@ProductPLUCode" in VALUES. SCOPE_IDENTITY gives the
            ' identity created by this INSERT. It is cast to int so the scalar converts directly.
            Using cmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Product] (" & String.Join(", ", dicValues.Keys.Select(Function(k) "[" & k & "]")) & ") VALUES (" &
                                                               String.Join(", ", dicValues.Keys.Select(Function(k) "@" & k)) & "); SELECT CAST(SCOPE_IDENTITY() AS int)", cnn, Nothing)
                For Each kv In dicValues
                    ' AddWithValue infers each parameter's type from its value. Nothing is
                    ' replaced by DBNull.Value, which stores NULL.
                    cmd.Parameters.AddWithValue("@" & kv.Key, If(kv.Value, DBNull.Value))
                Next
                ' The INSERT returns no rows, so ExecuteScalar reads the new identity from the
                ' trailing SELECT.
                Return CInt(cmd.ExecuteScalar())
            End Using
        Catch ex As Exception
            ' Failures from building the command, a bad column name or a constraint are all
            ' rewrapped with the table name, keeping the original as the inner exception.
            Throw New ApplicationException("clsSMSProduct.Insert: Error inserting record to table ""Product"": " & ex.Message, ex)
        End Try
    End Function

End Class
End Namespace
