Imports System.Data.SqlClient
Imports System.Globalization
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Data.Strings

''' <summary>
''' What the V1 and V2 system data uploads share: the lookup data of one run, the Fresho rows built
''' from it, and the file store the CSV files go through. GetBusinessLogicAsync picks the version.
''' </summary>
Friend MustInherit Class BusinessLogic

    Protected ReadOnly _logger As IPluginLoggerService
    Protected ReadOnly _database As IPluginDatabaseService
    Protected ReadOnly _taskData As TaskDataUploadSystemData
    ''' <summary>
    ''' Nothing until GetBusinessLogicAsync has loaded it, so every member that reads lookups needs
    ''' an instance that came from that factory, not from the constructor alone.
    ''' </summary>
    Protected _lookups As LookupDataUploadSystemData
    ''' <summary>
    ''' Cache for GetLocalProducts. It is filled on the first call, and every later call returns the
    ''' same list, so the products, their prices and _unitMultipliers stay the same for the rest of
    ''' the run.
    ''' </summary>
    Private _localProducts As List(Of LocalProduct)
    ' The factor from an SMS price to the price of each local product's unit of order.
    Private ReadOnly _unitMultipliers As New Dictionary(Of LocalProduct, Decimal)

    ''' <summary>
    ''' How many Fresho price levels the version's product file has.
    ''' </summary>
    Protected MustOverride ReadOnly Property MaxPriceLevel As Integer

    ''' <summary>
    ''' Stores the services and task data but loads nothing. The lookups are attached afterwards by
    ''' GetBusinessLogicAsync, which needs the version's MaxPriceLevel, and so needs a constructed
    ''' subclass, before it can load them.
    ''' </summary>
    Protected Sub New(plsLogger As IPluginLoggerService, pdsDatabase As IPluginDatabaseService, tdTaskData As TaskDataUploadSystemData)
        _logger = plsLogger
        _database = pdsDatabase
        _taskData = tdTaskData
    End Sub

    ''' <summary>
    ''' The four upload steps of a run, implemented by each API version on top of the shared row
    ''' builders below.
    ''' </summary>
    Public MustOverride Function DoFreshoProductUploadAsync() As Task
    Public MustOverride Function DoFreshoCustomerUploadAsync() As Task
    Public MustOverride Function DoFreshoPerCustomerPricingUploadAsync() As Task
    Public MustOverride Function DoFreshoOrderHistoryUploadAsync() As Task

    ''' <summary>
    ''' The business logic of the task's API version, with the PCS and SMS lookup data loaded.
    ''' </summary>
    Public Shared Async Function GetBusinessLogicAsync(pdsDatabase As IPluginDatabaseService, plsLogger As IPluginLoggerService, tdTaskData As TaskDataUploadSystemData) As Task(Of BusinessLogic)
        Dim blLogic As BusinessLogic
        ' An ApiVersion other than the two known versions throws here, before any database
        ' connection is opened.
        Select Case tdTaskData.ApiVersion
            Case FreshoVersion.Version1
                blLogic = New BusinessLogicV1(plsLogger, pdsDatabase, tdTaskData)
            Case FreshoVersion.Version2
                blLogic = New BusinessLogicV2(plsLogger, pdsDatabase, tdTaskData)
            Case Else
                Throw New ApplicationException("Invalid value for task parameter ""ApiVersion""")
        End Select

        ' The logger may be Nothing, so every use in this method goes through the null-conditional
        ' operator.
        plsLogger?.LogDebug("Loading PCS and SMS lookups...")
        ' Both connections are open only while the lookups load and are disposed straight after.
        ' Later database reads, such as the order history query, open their own connection.
        Using pcsConn As New SqlConnection(pdsDatabase.PcsConnectionString)
            Await pcsConn.OpenAsync()
            Using smsConn As New SqlConnection(pdsDatabase.SmsConnectionString)
                Await smsConn.OpenAsync()
                ' MaxPriceLevel is read from the subclass just built, so the loader fetches only
                ' as many price levels as that version's product file can hold.
                blLogic._lookups = Await LookupDataUploadSystemData.LoadAsync(tdTaskData, pcsConn, smsConn, plsLogger, blLogic.MaxPriceLevel)
            End Using
        End Using
        Return blLogic
    End Function

#Region "File store"

    ''' <summary>
    ''' Builds and connects a new store on each call, and the caller owns it and must dispose it.
    ''' FileSystem.SFTP uses the task's host, port and credentials, and any other value falls back
    ''' to the local store.
    ''' </summary>
    Private Async Function GetFileStoreAsync() As Task(Of FileStoreBase)
        Dim store As FileStoreBase
        If _taskData.FileSystem = FileSystem.SFTP Then
            store = New FileStoreSftp(_taskData.Host, _taskData.Port, _taskData.User, _taskData.Pass)
        Else
            store = New FileStoreLocal()
        End If
        Await store.ConnectAsync()
        Return store
    End Function

    ''' <summary>
    ''' Each upload opens, writes and closes its own store connection, so uploads share no
    ''' connection state.
    ''' </summary>
    Protected Async Function UploadFileAsync(strPath As String, strContent As String) As Task
        Using store As FileStoreBase = Await GetFileStoreAsync()
            Await store.WriteFileAsync(strPath, strContent)
        End Using
    End Function

    Protected Async Function DownloadFileAsync(strPath As String) As Task(Of String)
        Using store As FileStoreBase = Await GetFileStoreAsync()
            Return Await store.ReadFileAsync(strPath)
        End Using
    End Function

#End Region

#Region "Products"

    ''' <summary>
    ''' Maps the price level properties (PriceLvlN) to the Fresho price level names of the task's
    ''' price level list; an entry with no name keeps the default column name.
    ''' </summary>
    Protected Function GetPriceLevelColumnOverrides(intMaxPriceLevel As Integer) As Dictionary(Of String, String)
        ' Levels run from 1 to the smaller of the list length and intMaxPriceLevel. With five list
        ' entries and a maximum of 3, only PriceLvl1 to PriceLvl3 can be renamed. An entry at
        ' level 2 that is Nothing or has a blank name adds no PriceLvl2 key.
        Dim dicOverrides As New Dictionary(Of String, String)
        For intLevel As Integer = 1 To Math.Min(_taskData.PriceLevelList.Count, intMaxPriceLevel)
            Dim item As PriceLevelItem = _taskData.PriceLevelList(intLevel - 1)
            If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.FreshoPriceLevelName) Then dicOverrides($"PriceLvl{intLevel}") = item.FreshoPriceLevelName
        Next
        Return dicOverrides
    End Function

    Private Shared Function GetSmsPrice(smsProduct As DbSmsProduct, intSmsPriceLevel As Integer) As Decimal?
        ' Level 0 means the product's base ProductPrice. Any other level reads the property
        ' PriceLvlN by reflection, and a level with no such property gives Nothing instead of
        ' throwing.
        If intSmsPriceLevel = 0 Then Return smsProduct.ProductPrice
        Return CType(GetType(DbSmsProduct).GetProperty($"PriceLvl{intSmsPriceLevel}")?.GetValue(smsProduct), Decimal?)
    End Function

    Private Function PassesFilter(lstFilter As List(Of String), strValue As String) As Boolean
        ' A Nothing or empty filter lets every product through. Otherwise the value must match one
        ' of the filter entries by CIEquals.
        Return lstFilter Is Nothing OrElse lstFilter.Count = 0 OrElse lstFilter.Any(Function(f) CIEquals(f, strValue))
    End Function

    ''' <summary>
    ''' All six filters must pass, and AndAlso stops at the first one that fails. A product with no
    ''' ID for a lookup is looked up under 0.
    ''' </summary>
    Private Function PassesFilters(smsProduct As DbSmsProduct) As Boolean
        Dim pfFilters = _taskData.ProductFilters
        Return PassesFilter(pfFilters.ProductSpeciesFilter, _lookups.SmsSpeciesLookup(smsProduct.SpecieCode.GetValueOrDefault).FirstOrDefault()?.SpecieDescription) AndAlso
            PassesFilter(pfFilters.ProductTypeFilter, _lookups.SmsProductTypeLookup(smsProduct.ProductTypeID.GetValueOrDefault).FirstOrDefault()?.ProductType) AndAlso
            PassesFilter(pfFilters.ProductLocationFilter, _lookups.SmsProductLocationLookup(smsProduct.ProductLocationID.GetValueOrDefault).FirstOrDefault()?.ProductLocationDescription) AndAlso
            PassesFilter(pfFilters.ProductCategoryFilter, _lookups.SmsProductCategoryLookup(smsProduct.ProductCategoryID.GetValueOrDefault).FirstOrDefault()?.ProductCategoryDescription) AndAlso
            PassesFilter(pfFilters.ProductGroupFilter, _lookups.SmsProductGroupLookup(smsProduct.ProductGroupID.GetValueOrDefault).FirstOrDefault()?.ProductGroupDescription) AndAlso
            PassesFilter(pfFilters.ProductAreaFilter, _lookups.SmsProductAreaLookup(smsProduct.ProductAreaID.GetValueOrDefault).FirstOrDefault()?.ProductAreaDescription)
    End Function

    ''' <summary>
    ''' The text of a product field that a Product Upload mapping parameter names.
    ''' </summary>
    Protected Function GetProductField(pufMapping As ProductUploadFieldSourceMapping, smsProduct As DbSmsProduct, pcsProduct As DbPcsProduct) As String
        ' PCS mappings return Nothing when the product has no PCS match. SMS mappings read
        ' smsProduct directly and so expect it to be present. A mapping value not listed here
        ' throws, which stops the whole run.
        Select Case pufMapping
            Case ProductUploadFieldSourceMapping.None : Return Nothing
            Case ProductUploadFieldSourceMapping.PCSWeightBasedKgEa : Return If(pcsProduct Is Nothing, Nothing, If(pcsProduct.fldProductWeightBase, "KG", "EA"))
            Case ProductUploadFieldSourceMapping.SMSWeightBasedKgEa : Return If(smsProduct.ProductWeightBased, "KG", "EA")
            Case ProductUploadFieldSourceMapping.PCSWeightBasedKiloEach : Return If(pcsProduct Is Nothing, Nothing, If(pcsProduct.fldProductWeightBase, "KILO", "EACH"))
            Case ProductUploadFieldSourceMapping.SMSWeightBasedKiloEach : Return If(smsProduct.ProductWeightBased, "KILO", "EACH")
            Case ProductUploadFieldSourceMapping.PCSProductOrderType : Return _lookups.PcsProductAdditionalLookup(pcsProduct?.fldProductCode).FirstOrDefault()?.ProductOrderType
            Case ProductUploadFieldSourceMapping.SMSProductTypeOrder : Return smsProduct.ProductTypeOrder
            Case ProductUploadFieldSourceMapping.PCSGradeDescription : Return _lookups.PcsGradeLookup(pcsProduct?.fldProductGrade).FirstOrDefault()?.fldGradeDescription
            Case ProductUploadFieldSourceMapping.SMSCypherType : Return smsProduct.CyhperType
            ' Where the PCS product is missing, the species, type and location lookups fall back
            ' to a zero key of the key's own type, so the result is whatever that lookup holds for
            ' 0.
            Case ProductUploadFieldSourceMapping.PCSSpeciesCodeDescription : Return _lookups.PcsSpeciesLookup(If(pcsProduct?.fldSpecieCode, 0S)).FirstOrDefault()?.fldSpecieDescription
            Case ProductUploadFieldSourceMapping.SMSSpeciesCodeDescription : Return _lookups.SmsSpeciesLookup(smsProduct.SpecieCode.GetValueOrDefault).FirstOrDefault()?.SpecieDescription
            Case ProductUploadFieldSourceMapping.PCSProductPackage : Return _lookups.PcsPackageLookup(pcsProduct?.fldProductPackage).FirstOrDefault()?.DisplayName()
            Case ProductUploadFieldSourceMapping.SMSProductPackaging : Return _lookups.SmsProductPackagingLookup(smsProduct.ProductPackagingID.GetValueOrDefault).FirstOrDefault()?.DisplayName()
            Case ProductUploadFieldSourceMapping.PCSProductType : Return _lookups.PcsProductTypeLookup(If(pcsProduct?.fldProductTypeID, 0)).FirstOrDefault()?.fldProductTypeDescription
            Case ProductUploadFieldSourceMapping.SMSProductType : Return _lookups.SmsProductTypeLookup(smsProduct.ProductTypeID.GetValueOrDefault).FirstOrDefault()?.ProductType
            Case ProductUploadFieldSourceMapping.PCSProductLocation : Return _lookups.PcsProductLocationLookup(If(pcsProduct?.fldProductLocationID, 0L)).FirstOrDefault()?.fldProductLocationDescription
            Case ProductUploadFieldSourceMapping.SMSProductLocation : Return _lookups.SmsProductLocationLookup(smsProduct.ProductLocationID.GetValueOrDefault).FirstOrDefault()?.ProductLocationDescription
            Case ProductUploadFieldSourceMapping.PCSProductGeneralStatement : Return pcsProduct?.fldProductGeneralStatement
            Case ProductUploadFieldSourceMapping.PCSProductDescription : Return pcsProduct?.fldProductDescription
            Case ProductUploadFieldSourceMapping.PCSProductRetailReadyDescription : Return pcsProduct?.fldProductRetailReadyDescription
            Case ProductUploadFieldSourceMapping.PCSProductAccountingCode : Return pcsProduct?.fldProductAccountingCode
            Case ProductUploadFieldSourceMapping.PCSProductCustom1 : Return pcsProduct?.fldProductCustom1
            Case ProductUploadFieldSourceMapping.PCSProductCustom2 : Return pcsProduct?.fldProductCustom2
            Case ProductUploadFieldSourceMapping.PCSProductCustom3 : Return pcsProduct?.fldProductCustom3
            Case ProductUploadFieldSourceMapping.PCSProductCustom4 : Return pcsProduct?.fldProductCustom4
            Case ProductUploadFieldSourceMapping.PCSProductCustom5 : Return pcsProduct?.fldProductCustom5
            Case ProductUploadFieldSourceMapping.PCSProductCustomText1 : Return pcsProduct?.fldProductCustomText1
            Case ProductUploadFieldSourceMapping.PCSProductCustomText2 : Return pcsProduct?.fldProductCustomText2
            Case ProductUploadFieldSourceMapping.SMSProductAccountingCode : Return smsProduct.ProductAccountingCode
            Case ProductUploadFieldSourceMapping.SMSProductDescription : Return smsProduct.ProductDescription
            Case ProductUploadFieldSourceMapping.SMSProductCustomText1 : Return smsProduct.ProductCustomText1
            Case ProductUploadFieldSourceMapping.SMSProductCustomText2 : Return smsProduct.ProductCustomText2
            Case ProductUploadFieldSourceMapping.SMSProductCustomText3 : Return smsProduct.ProductCustomText3
            Case ProductUploadFieldSourceMapping.SMSProductCustomText4 : Return smsProduct.ProductCustomText4
            Case ProductUploadFieldSourceMapping.SMSProductCustomText5 : Return smsProduct.ProductCustomText5
            Case ProductUploadFieldSourceMapping.SMSProductWebDescription : Return smsProduct.ProductWebDescription
            Case Else : Throw New ApplicationException($"Invalid product field mapping {pufMapping}")
        End Select
    End Function

    ''' <summary>
    ''' Any PCS identity returns Nothing when the local product has no PCS match, and such a product
    ''' then gets a Nothing product code in every file built from it.
    ''' </summary>
    Protected Shared Function GetProductIdentifier(lpProduct As LocalProduct, piIdentity As ProductIdentity) As String
        Select Case piIdentity
            Case ProductIdentity.SMSProductID : Return lpProduct.SMSProduct.ProductID.ToString()
            Case ProductIdentity.SMSProductPLU : Return lpProduct.SMSProduct.ProductPLUCode
            Case ProductIdentity.SMSProductAccountingCode : Return lpProduct.SMSProduct.ProductAccountingCode
            Case ProductIdentity.PCSProductCode : Return lpProduct.PCSProduct?.fldProductCode
            Case ProductIdentity.PCSProductBarcode : Return lpProduct.PCSProduct?.fldProductEANBarcode.ToString()
            Case ProductIdentity.PCSProductCustCode : Return lpProduct.PCSProduct?.fldProductCustCode
            Case ProductIdentity.PCSProductAccountingCode : Return lpProduct.PCSProduct?.fldProductAccountingCode
            Case Else : Throw New ApplicationException("Invalid value for task parameter ""ProductIdentity""")
        End Select
    End Function

    ''' <summary>
    ''' Removes CR/LF (RemoveCrLf) and applies title case where asked.
    ''' </summary>
    Protected Function CleanText(strText As String, blnTitleCase As Boolean) As String
        ' Nothing passes through unchanged, so callers can hand over a missing field without
        ' checking it first.
        If strText Is Nothing Then Return Nothing
        If _taskData.RemoveCrLf Then strText = strText.Replace(vbCr, String.Empty).Replace(vbLf, String.Empty)
        ' The text is lower-cased first because ToTitleCase leaves words that are all capitals
        ' unchanged. "FRESH APPLES" therefore becomes "Fresh Apples" and not "FRESH APPLES".
        If blnTitleCase Then strText = CultureInfo.InvariantCulture.TextInfo.ToTitleCase(strText.ToLowerInvariant())
        Return strText
    End Function

    Private Function TranslateQuantityType(strQuantityType As String) As String
        Dim strTranslated As String = Nothing
        ' Returns the translation when the task has one for this code, and otherwise the code as
        ' given, including Nothing.
        If strQuantityType IsNot Nothing AndAlso _taskData.QuantityTypeTranslations IsNot Nothing AndAlso _taskData.QuantityTypeTranslations.TryGetValue(strQuantityType, strTranslated) Then Return strTranslated
        Return strQuantityType
    End Function

    ''' <summary>
    ''' The units a product is sold in: its one mapped unit, or with EnableMultiUomProduct each of its
    ''' product unit translations, with the price multiplier and the mismatch note of that unit.
    ''' </summary>
    Private Function GetUnits(smsProduct As DbSmsProduct, pcsProduct As DbPcsProduct) As List(Of (UnitOfOrderCode As String, QuantityType As String, Multiplier As Decimal, MismatchMessage As String))
        Dim lstUnits As New List(Of (UnitOfOrderCode As String, QuantityType As String, Multiplier As Decimal, MismatchMessage As String))
        ' Multi-unit products get one entry for each unit linked to the product. A link whose unit
        ' record cannot be found is skipped.
        If _taskData.EnableMultiUomProduct Then
            For Each puom In _lookups.SmsProductUnitOfMeasureLookup(smsProduct.ProductID)
                Dim uom As DbSmsUnitOfMeasure = _lookups.SmsUnitOfMeasureLookup(puom.UnitOfMeasureID).FirstOrDefault()
                If uom Is Nothing Then Continue For
                ' The upper-cased code is used only for the mismatch test; the tuple keeps the
                ' code as stored. A weight-based product offered in "box" gets the weight-based
                ' note, because "BOX" is neither KILO nor KG.
                Dim strCode As String = uom.UnitOfMeasureCode.ToUpperInvariant()
                Dim strMismatch As String = String.Empty
                If smsProduct.ProductWeightBased AndAlso strCode <> "KILO" AndAlso strCode <> "KG" Then
                    strMismatch = _taskData.ProductUomMismatchNoteWeightBased
                ElseIf Not smsProduct.ProductWeightBased AndAlso strCode <> "EACH" AndAlso strCode <> "EA" Then
                    strMismatch = _taskData.ProductUomMismatchNoteQuantityBased
                End If
                lstUnits.Add((uom.UnitOfMeasureCode, TranslateQuantityType(uom.UnitOfMeasureCode), puom.ProductUnitOfMeasureMultiplier, strMismatch))
            Next
        End If
        ' Used when multi-unit is off or no linked unit survived. The single unit comes from the
        ' configured mappings, with multiplier 1 and no mismatch note.
        If lstUnits.Count = 0 Then
            lstUnits.Add((GetProductField(_taskData.FreshoProductUnitOfOrderCode, smsProduct, pcsProduct),
                          TranslateQuantityType(GetProductField(_taskData.FreshoProductQuantityTypeMapping, smsProduct, pcsProduct)), 1D, String.Empty))
        End If
        Return lstUnits
    End Function

    ''' <summary>
    ''' The lowest global template price of the product, or Nothing.
    ''' </summary>
    Private Function GetTemplatePrice(intProductID As Integer, intCompanyID As Integer?) As Decimal?
        ' Object.Equals lets a Nothing company ID match templates whose CompanyID is also Nothing,
        ' so the same query serves both the global and the per-company prices.
        Dim lstTemplateIDs = _lookups.SmsOrderTemplatelist.Where(Function(t) Object.Equals(t.CompanyID, intCompanyID)).Select(Function(t) t.OrderTemplateID).ToList()
        ' Min over nullable decimals gives Nothing when no template lists the product with a
        ' price, which callers read as having no template price.
        Return _lookups.SmsOrderTemplateDetailList.Where(Function(d) d.ProductID = intProductID AndAlso d.OrderTemplatePrice.HasValue AndAlso lstTemplateIDs.Contains(d.OrderTemplateID)).
            Select(Function(d) d.OrderTemplatePrice).Min()
    End Function

    ''' <summary>
    ''' The active, filtered SMS products of the run, one per unit of order, with their price at each
    ''' Fresho price level: the SMS price level that the task's price level list gives that Fresho
    ''' level, lowered by a global special and replaced by a global template price where enabled.
    ''' </summary>
    Protected Function GetLocalProducts() As List(Of LocalProduct)
        If _localProducts IsNot Nothing Then Return _localProducts
        _localProducts = New List(Of LocalProduct)
        For Each smsProduct In _lookups.SmsProductList
            ' Inactive and filtered-out products are dropped before any PCS lookup or pricing work
            ' is done.
            If smsProduct.ProductInactive OrElse Not PassesFilters(smsProduct) Then Continue For
            ' The SMS PLU code is the key into the PCS product and PCS additional lookups, so a
            ' product with no PCS row at that code carries Nothing for both.
            Dim pcsProduct As DbPcsProduct = _lookups.PcsProductLookup(smsProduct.ProductPLUCode).FirstOrDefault()
            Dim pcsProductAdditional As DbPcsProductAdditional = _lookups.PcsProductAdditionalLookup(smsProduct.ProductPLUCode).FirstOrDefault()
            ' A global special is the one stored under a Nothing company ID. It and the global
            ' template price are looked up once per product and shared by all its units.
            Dim globalSpecial As SpecialPrice = If(_taskData.EnableGlobalSpecialPrice, _lookups.SmsSpecialPriceLookup((smsProduct.ProductID, CType(Nothing, Integer?))).FirstOrDefault(), Nothing)
            Dim globalTemplatePrice As Decimal? = If(_taskData.EnableGlobalTemplatePrice, GetTemplatePrice(smsProduct.ProductID, Nothing), Nothing)

            ' Each unit becomes its own LocalProduct, with prices scaled by that unit's
            ' multiplier.
            For Each unit In GetUnits(smsProduct, pcsProduct)
                Dim lpProduct As New LocalProduct(smsProduct.ProductID, smsProduct, pcsProduct, pcsProductAdditional, unit.UnitOfOrderCode, unit.QuantityType, unit.MismatchMessage)
                For intLevel As Integer = 1 To Math.Min(_taskData.PriceLevelList.Count, MaxPriceLevel)
                    Dim item As PriceLevelItem = _taskData.PriceLevelList(intLevel - 1)
                    ' A Nothing entry in the price level list leaves that level with no price.
                    If item Is Nothing Then Continue For
                    Dim decPrice As Decimal? = GetSmsPrice(smsProduct, item.Value)
                    ' A special only lowers a price that exists. With a level price of 10, a
                    ' special of 8 gives 8, and a special of 12 leaves 10.
                    If decPrice.HasValue AndAlso globalSpecial IsNot Nothing AndAlso globalSpecial.PriceEx < decPrice.Value Then decPrice = globalSpecial.PriceEx
                    ' Applied after the special, a global template price replaces the level price
                    ' outright. It can raise the price, override a lower special, and fill a level
                    ' that had no price.
                    If globalTemplatePrice.HasValue Then decPrice = globalTemplatePrice
                    ' Prices are per base unit and are scaled here. A price of 10 with a unit
                    ' multiplier of 12 stores 120 for that unit.
                    lpProduct(intLevel) = If(decPrice.HasValue, decPrice.Value * unit.Multiplier, CType(Nothing, Decimal?))
                Next
                ' Unless zero-price products are allowed, a unit whose prices fail AnyPriceValid
                ' is dropped and gets no multiplier entry.
                If Not _taskData.AllowZeroPriceProducts AndAlso Not lpProduct.AnyPriceValid Then Continue For
                _localProducts.Add(lpProduct)
                ' GetCustomerPrice later scales SMS customer prices by this value, and it only
                ' ever receives products from this list, so the key is always present.
                _unitMultipliers(lpProduct) = unit.Multiplier
            Next
        Next
        Return _localProducts
    End Function

    Protected Function GetFreshoProducts(Of T As {FreshoProduct, New})() As List(Of T)
        Dim lstResult As New List(Of T)
        For Each lpProduct In GetLocalProducts()
            Dim smsProduct = lpProduct.SMSProduct
            Dim pcsProduct = lpProduct.PCSProduct
            ' The extra-details template is resolved against the SMS product, the PCS product and
            ' the PCS additional row, any of the PCS pair possibly Nothing.
            Dim tsDetails As New TaggedString(_taskData.FreshoExtraDetailsTemplate)
            tsDetails.Add("SMSProduct", smsProduct)
            tsDetails.Add("PCSProduct", pcsProduct)
            tsDetails.Add("PCSProductAdditional", lpProduct.PCSProductAdditional)
            Dim strVisibilityGroup As String = Nothing
            ' With visibility groups on, the group is the product's category description, or the
            ' task's default group when the category has none.
            If _taskData.FreshoEnableVisibilityGroups Then
                strVisibilityGroup = If(_lookups.SmsProductCategoryLookup(smsProduct.ProductCategoryID.GetValueOrDefault).FirstOrDefault()?.ProductCategoryDescription, _taskData.FreshoProductDefaultVisiblityGroup)
            End If

            Dim tProduct As New T With {
                .ProductCode = GetProductIdentifier(lpProduct, _taskData.ProductIdentity),
                .UnitOfOrderCode = lpProduct.UnitOfOrderCode,
                .ProductName = CleanText(GetProductField(_taskData.FreshoProductNameMapping, smsProduct, pcsProduct), _taskData.ProductForceTitleCase),
                .QuantityType = lpProduct.QuantityType,
                .ProductGroup = CleanText(GetProductField(_taskData.FreshoProductGroupMapping, smsProduct, pcsProduct), _taskData.CategoryForceTitleCase),
                .TaxApplicable = smsProduct.ProductTax.GetValueOrDefault(),
                .CostPrice = smsProduct.ProductCost,
                .VisibilityGroup = CleanText(strVisibilityGroup, _taskData.CategoryForceTitleCase),
                .MarketplaceCategory = CleanText(GetProductField(_taskData.FreshoMarketplaceCategoryMapping, smsProduct, pcsProduct), _taskData.CategoryForceTitleCase),
                .ExtraProductDetails = CleanText(tsDetails.ResolveTags(lpProduct), False)
            }
            ' Level 1 always carries a price; the other levels may have none.
            tProduct(1) = If(lpProduct(1), 0D)
            ' Levels 2 up to MaxPriceLevel are copied as they are, so a level with no price stays
            ' empty in the file.
            For intLevel As Integer = 2 To MaxPriceLevel
                tProduct(intLevel) = lpProduct(intLevel)
            Next
            lstResult.Add(tProduct)
        Next
        Return lstResult
    End Function

#End Region

#Region "Customers"

    Private Function GetCustomerCode(smsCompany As DbSmsCompany) As String
        ' A CompanyIdentity not listed here throws. CompanyAccountName gives Nothing when the
        ' company has no account row.
        Select Case _taskData.CompanyIdentity
            Case CompanyIdentity.CompanyID : Return smsCompany.CompanyID.ToString()
            Case CompanyIdentity.CompanyCode : Return smsCompany.CompanyCode
            Case CompanyIdentity.CompanyAccountName : Return _lookups.SmsCompanyAccountLookup(smsCompany.CompanyID).FirstOrDefault()?.CompanyAccountName
            Case Else : Throw New ApplicationException("Invalid value for task parameter ""CompanyIdentity""")
        End Select
    End Function

    Private Function GetCustomerField(cufMapping As CustomerUploadFieldSourceMapping, smsCompany As DbSmsCompany) As String
        ' The account row is fetched on every call, even for mappings that do not use it.
        Dim smsAccount As DbSmsCompanyAccount = _lookups.SmsCompanyAccountLookup(smsCompany.CompanyID).FirstOrDefault()
        Select Case cufMapping
            Case CustomerUploadFieldSourceMapping.None : Return Nothing
            Case CustomerUploadFieldSourceMapping.SMSCompanyID : Return smsCompany.CompanyID.ToString()
            Case CustomerUploadFieldSourceMapping.SMSCompanyCode : Return smsCompany.CompanyCode
            Case CustomerUploadFieldSourceMapping.SMSCompanyAccountName : Return smsAccount?.CompanyAccountName
            Case CustomerUploadFieldSourceMapping.SMSCompanyGLAcctSales : Return smsAccount?.CompanyAccountGLAccount
            Case CustomerUploadFieldSourceMapping.SMSCompanyGLAcctCost : Return smsAccount?.CompanyAccountGLAccountCost
            Case CustomerUploadFieldSourceMapping.SMSCompanyTruckRunNo : Return smsCompany.CompanyTruckRunNo?.ToString()
            Case CustomerUploadFieldSourceMapping.SMSCompanyName : Return smsCompany.CompanyName
            Case CustomerUploadFieldSourceMapping.SMSCompanyCustomText1 : Return smsCompany.CompanyCustomText1
            Case CustomerUploadFieldSourceMapping.SMSCompanyCustomText2 : Return smsCompany.CompanyCustomText2
            Case CustomerUploadFieldSourceMapping.SMSCompanyCustomText3 : Return smsCompany.CompanyCustomText3
            Case CustomerUploadFieldSourceMapping.SMSCompanyCustomText4 : Return smsCompany.CompanyCustomText4
            Case CustomerUploadFieldSourceMapping.SMSCompanyCustomText5 : Return smsCompany.CompanyCustomText5
            Case CustomerUploadFieldSourceMapping.SMSVendorName : Return smsCompany.VendorName
            Case CustomerUploadFieldSourceMapping.SMSVendorNo : Return smsCompany.VendorNo
            Case Else : Throw New ApplicationException($"Invalid customer field mapping {cufMapping}")
        End Select
    End Function

    ''' <summary>
    ''' The companies of the run that have a customer code, with that code.
    ''' </summary>
    Private Function GetCustomerCompanies() As List(Of (Company As DbSmsCompany, CustomerCode As String))
        ' Companies whose customer code is Nothing or blank are left out of the customer, pricing
        ' and order history files alike.
        Return _lookups.SmsCompanyList.Select(Function(c) (c, GetCustomerCode(c))).Where(Function(x) Not String.IsNullOrWhiteSpace(x.Item2)).ToList()
    End Function

    Protected Function GetFreshoCustomers(Of T As {FreshoCustomer, New})() As List(Of T)
        Dim lstResult As New List(Of T)
        For Each customer In GetCustomerCompanies()
            Dim smsCompany As DbSmsCompany = customer.Company
            ' A company with no payment term ID is looked up under 0, and no match leaves both
            ' payment term fields Nothing.
            Dim paymentTerm As DbSmsPaymentTerms = _lookups.SmsPaymentTermsLookup(smsCompany.PaymentTermID.GetValueOrDefault).FirstOrDefault()
            lstResult.Add(New T With {
                .CustomerCode = customer.CustomerCode,
                .CustomerName = smsCompany.CompanyName,
                .LegalEntityName = GetCustomerField(_taskData.FreshoCustomerLegalEntityNameMapping, smsCompany),
                .BusinessTaxNumber = smsCompany.CompanyABN,
                .DeliveryAddress = If(_taskData.CompanyAddressSource = CompanyAddressSource.PostalAddress, smsCompany.CompanyPostalAddress, smsCompany.CompanyAddress),
                .Active = Not smsCompany.CompanyInactive,
                .PriceLevel = _lookups.FreshoCompanyPriceLevelsLookup(smsCompany.CompanyID).FirstOrDefault().PriceLevel,
                .PaymentTermOption = paymentTerm?.PaymentTermCode,
                .PaymentTermDays = paymentTerm?.PaymentTermCreditDays,
                .ShowOnlyNegotiatedPrices = _taskData.OnlyAssignedProducts,
                .AccountsName1 = smsCompany.CompanyContact,
                .AccountsEmail1 = smsCompany.CompanyEmailAddress,
                .AccountsPhone1 = smsCompany.CompanyTel,
                .DeliveryRun = GetCustomerField(_taskData.FreshoCustomerTruckRunCodeMapping, smsCompany)
            })
        Next
        Return lstResult
    End Function

#End Region

#Region "Per-customer pricing"

    ''' <summary>
    ''' A company's own price of a product's unit, or Nothing: its order template price, replaced by
    ''' its price exception, then lowered by its special and its PCS retail special, each where
    ''' enabled (SMS prices, times the unit's multiplier). With OnlyAssignedProducts, an assigned
    ''' product without such a price gets the company's level price.
    ''' </summary>
    Private Function GetCustomerPrice(lpProduct As LocalProduct, smsCompany As DbSmsCompany, hsAssigned As HashSet(Of Integer)) As Decimal?
        ' Company prices start from SMS values and are scaled by the unit's multiplier. The level
        ' price needs no scaling, because GetLocalProducts already stored it per unit.
        Dim intProductID As Integer = lpProduct.ProductID
        Dim decMultiplier As Decimal = _unitMultipliers(lpProduct)
        Dim decPrice As Decimal? = Nothing
        ' Without a company template for the product, Nothing times the multiplier stays Nothing.
        If _taskData.EnableCompanyTemplatePrice Then decPrice = GetTemplatePrice(intProductID, smsCompany.CompanyID) * decMultiplier
        If _taskData.EnableCompanyPriceExceptionPrice Then
            Dim peException = _lookups.SmsProductExceptionLookup((intProductID, smsCompany.CompanyID)).FirstOrDefault()
            ' A price exception replaces any template price, and is not compared with it.
            If peException IsNot Nothing Then decPrice = peException.ExceptionPrice * decMultiplier
        End If
        Dim intLevel As Integer? = _lookups.FreshoCompanyPriceLevelsLookup(smsCompany.CompanyID).FirstOrDefault().PriceLevel
        ' A company with no price level has no level price. Its first lower candidate is then
        ' taken as it is, and later candidates are compared with that one.
        Dim decLevelPrice As Decimal? = If(intLevel.HasValue, lpProduct(intLevel.Value), Nothing)
        Dim lstLower As New List(Of Decimal)
        If _taskData.EnableCompanySpecialPrice Then lstLower.AddRange(_lookups.SmsSpecialPriceLookup((intProductID, smsCompany.CompanyID)).Select(Function(sp) sp.PriceEx * decMultiplier))
        If _taskData.EnableCompanyRetailSpecialPrice AndAlso lpProduct.PCSProduct IsNot Nothing Then
            lstLower.AddRange(_lookups.PcsProductRetailSpecialLookup((lpProduct.PCSProduct.fldProductCode, CLng(smsCompany.CompanyID))).Select(Function(rs) rs.fldProductRetailSpecialPrice * decMultiplier))
        End If
        ' Each candidate is compared with the company's own price so far, or with the level price
        ' when there is none yet. With no own price, a level price of 10 and specials of 9 and
        ' 9.5, the result is 9. A special of 12 against a level price of 10 leaves no price at
        ' all.
        For Each decLower In lstLower
            Dim decCurrent As Decimal? = If(decPrice, decLevelPrice)
            If Not decCurrent.HasValue OrElse decLower < decCurrent.Value Then decPrice = decLower
        Next
        ' With OnlyAssignedProducts, an assigned product still without its own price falls back to
        ' the level price, which may itself be Nothing.
        If Not decPrice.HasValue AndAlso hsAssigned IsNot Nothing AndAlso hsAssigned.Contains(intProductID) Then decPrice = decLevelPrice
        Return decPrice
    End Function

    Protected Function GetPerCustomerPricing(Of T As {FreshoCustomerPrice, New})() As List(Of T)
        Dim lstPrices As New List(Of (CustomerCode As String, Price As CustomerPrice))
        ' Assignments are grouped by company once, so each company's set is built without scanning
        ' the whole list again.
        Dim lkAssigned = _lookups.SmsCompanyProductList.ToLookup(Function(cp) cp.CompanyID, Function(cp) cp.ProductID)
        For Each customer In GetCustomerCompanies()
            ' The assigned set exists only with OnlyAssignedProducts. Otherwise it is Nothing, and
            ' GetCustomerPrice adds no fallback.
            Dim hsAssigned As HashSet(Of Integer) = If(_taskData.OnlyAssignedProducts, New HashSet(Of Integer)(lkAssigned(customer.Company.CompanyID)), Nothing)
            For Each lpProduct In GetLocalProducts()
                Dim decPrice As Decimal? = GetCustomerPrice(lpProduct, customer.Company, hsAssigned)
                ' Only units that end with a price produce a row, so a company with no special
                ' pricing adds no rows.
                If decPrice.HasValue Then lstPrices.Add((customer.CustomerCode, New CustomerPrice(customer.Company.CompanyID, lpProduct.ProductID, lpProduct, decPrice.Value)))
            Next
        Next
        Return lstPrices.Select(Function(p) New T With {
            .CustomerCode = p.CustomerCode,
            .ProductCode = GetProductIdentifier(p.Price.LocalProduct, _taskData.ProductIdentity),
            .UnitOfOrderCode = p.Price.LocalProduct.UnitOfOrderCode,
            .PriceExTax = p.Price.PriceEx
        }).ToList()
    End Function

#End Region

#Region "Order history"

    ''' <summary>
    ''' The last date each company ordered each product in each unit, over the last
    ''' OrderHistoryMonths months of SMS orders.
    ''' </summary>
    Private Async Function LoadRecentProductsAsync() As Task(Of List(Of RecentProduct))
        Dim lstResult As New List(Of RecentProduct)
        Using smsConn As New SqlConnection(_database.SmsConnectionString)
            Await smsConn.OpenAsync()
            ' Groups every order line since @FromDate by company, product and item type, and keeps
            ' the latest order date of each group. Orders with no company are excluded.
            Using scCommand As New SqlCommand("SELECT o.[CompanyID], d.[ProductID], d.[OrderItemType], MAX(o.[OrderedDate]) AS [LastDate]" &
                                              " FROM [Orders] o INNER JOIN [OrdersDetails] d ON d.[OrderID] = o.[OrderID]" &
                                              " WHERE o.[CompanyID] IS NOT NULL AND o.[OrderedDate] >= @FromDate" &
                                              " GROUP BY o.[CompanyID], d.[ProductID], d.[OrderItemType]", smsConn)
                ' The window counts back whole months from today. Six months on any day starts the
                ' window six calendar months before it.
                scCommand.Parameters.AddWithValue("@FromDate", Date.Today.AddMonths(-_taskData.OrderHistoryMonths))
                Using drReader = Await scCommand.ExecuteReaderAsync()
                    While Await drReader.ReadAsync()
                        ' A Nothing item type comes through as Nothing, and the unit match in
                        ' GetOrderHistoryAsync then falls back to the product's first unit.
                        lstResult.Add(New RecentProduct(drReader.GetInt32(0), drReader.GetInt32(1), If(drReader.IsDBNull(2), Nothing, drReader.GetString(2)), drReader.GetDateTime(3)))
                    End While
                End Using
            End Using
        End Using
        Return lstResult
    End Function

    Protected Async Function GetOrderHistoryAsync(Of T As {FreshoCustomerOrderHistory, New})() As Task(Of List(Of T))
        Dim lstResult As New List(Of T)
        ' One product ID can map to several local units, so products are grouped by ID and not
        ' keyed one to one.
        Dim lkProducts = GetLocalProducts().ToLookup(Function(p) p.ProductID)
        ' ToDictionary throws if the company list holds the same company ID twice.
        Dim dicCustomers = GetCustomerCompanies().ToDictionary(Function(c) c.Company.CompanyID, Function(c) c.CustomerCode)
        For Each rpRecent In Await LoadRecentProductsAsync()
            Dim strCustomerCode As String = Nothing
            ' History for companies without a customer code is skipped, in line with the customer
            ' file.
            If Not dicCustomers.TryGetValue(rpRecent.CompanyID, strCustomerCode) Then Continue For
            Dim lstUnits = lkProducts(rpRecent.ProductID).ToList()
            ' Picks the unit whose code matches the ordered item type by CIEquals, and otherwise
            ' the product's first unit. If a product has units EA and BOX, an order in BOX picks
            ' BOX and an order in KG picks EA. Two item types that both fall back give two rows
            ' for the same unit.
            Dim lpProduct As LocalProduct = If(lstUnits.FirstOrDefault(Function(p) CIEquals(p.UnitOfOrderCode, rpRecent.UnitOfMeasure)), lstUnits.FirstOrDefault())
            ' Products that are not in the local list, because they are inactive, filtered out or
            ' dropped for having no price, are left out of the history.
            If lpProduct Is Nothing Then Continue For
            lstResult.Add(New T With {
                .CustomerCode = strCustomerCode,
                .ProductCode = GetProductIdentifier(lpProduct, _taskData.ProductIdentity),
                .DeliveryDate = rpRecent.LastDate,
                .UnitOfOrder = lpProduct.UnitOfOrderCode
            })
        Next
        Return lstResult
    End Function

#End Region

End Class
