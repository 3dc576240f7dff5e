''' <summary>
''' Holds the settings for uploading system data (products, customers, prices and order history) to
''' a remote file system, built from a string-keyed parameter dictionary. Load creates an instance
''' through the private constructor, so every property initializer default is in place first. It
''' then overwrites each property by calling the params service's GetParam, using the property's own
''' name as the key and its current default as the fallback. The nested ProductFilterSettings reads
''' its six filter lists from the same dictionary in the same way, but with Nothing as the fallback.
''' Load finishes by keeping the raw dictionary in Params.
''' </summary>
Friend Class TaskDataUploadSystemData

    Public Property FileSystem As FileSystem = FileSystem.SFTP
    Public Property Host As String = String.Empty
    ''' <summary>
    ''' Port defaults to 22 to go with the SFTP default above, but Load reads FileSystem and Port
    ''' independently, so choosing another file system does not change the port.
    ''' </summary>
    Public Property Port As Integer = 22
    Public Property User As String = String.Empty
    Public Property Pass As String = String.Empty
    Public Property Path As String = "system_data"
    Public Property ApiVersion As FreshoVersion = FreshoVersion.Version2
    ''' <summary>
    ''' The four upload switches default to True and are read independently, so each one has to be
    ''' turned off explicitly in the parameters.
    ''' </summary>
    Public Property EnableProductUpload As Boolean = True
    Public Property EnableCustomerUpload As Boolean = True
    Public Property EnablePerCustomerPriceUpload As Boolean = True
    Public Property EnableOrderHistoryUpload As Boolean = True
    Public Property SiteName As String = String.Empty
    Public Property CompanyIdentity As CompanyIdentity = CompanyIdentity.CompanyID
    Public Property CompanyAddressSource As CompanyAddressSource = CompanyAddressSource.CompanyAddress
    Public Property OnlyAssignedProducts As Boolean = False
    ''' <summary>
    ''' Load does not range-check this Integer, so a zero or negative value in the parameters passes
    ''' through unchanged.
    ''' </summary>
    Public Property OrderHistoryMonths As Integer = 6
    Public Property ProductIdentity As ProductIdentity = ProductIdentity.SMSProductPLU
    Public Property EnableMultiUomProduct As Boolean = False
    Public Property EnableGlobalSpecialPrice As Boolean = True
    Public Property EnableGlobalTemplatePrice As Boolean = False
    Public Property EnableCompanyPriceExceptionPrice As Boolean = True
    Public Property EnableCompanySpecialPrice As Boolean = True
    Public Property EnableCompanyRetailSpecialPrice As Boolean = True
    Public Property EnableCompanyTemplatePrice As Boolean = False
    Public Property AllowZeroPriceProducts As Boolean = False
    ''' <summary>
    ''' The default is a list with one entry (empty name, value 0), not an empty list, and each
    ''' instance gets its own list from this initializer. Load assigns whatever GetParam returns, so
    ''' a supplied list replaces this entry rather than being merged with it.
    ''' </summary>
    Public Property PriceLevelList As New List(Of PriceLevelItem) From {
        New PriceLevelItem() With {.FreshoPriceLevelName = "", .Value = 0}}
    Public Property FreshoProductUnitOfOrderCode As ProductUploadFieldSourceMapping = ProductUploadFieldSourceMapping.SMSWeightBasedKiloEach
    Public Property FreshoProductQuantityTypeMapping As ProductUploadFieldSourceMapping = ProductUploadFieldSourceMapping.SMSProductTypeOrder
    Public Property FreshoProductNameMapping As ProductUploadFieldSourceMapping = ProductUploadFieldSourceMapping.SMSProductDescription
    Public Property FreshoProductGroupMapping As ProductUploadFieldSourceMapping = ProductUploadFieldSourceMapping.None
    Public Property FreshoMarketplaceCategoryMapping As ProductUploadFieldSourceMapping = ProductUploadFieldSourceMapping.None
    Public Property FreshoExtraDetailsTemplate As String = "{UomMismatchMessage}"
    Public Property FreshoEnableVisibilityGroups As Boolean = False
    ''' <summary>
    ''' The configuration key for this value is produced by NameOf in Load, so it must use exactly
    ''' this property spelling.
    ''' </summary>
    Public Property FreshoProductDefaultVisiblityGroup As String = "Default"
    Public Property ProductUomMismatchNoteWeightBased As String = String.Empty
    Public Property ProductUomMismatchNoteQuantityBased As String = String.Empty
    Public Property RemoveCrLf As Boolean = False
    Public Property ProductForceTitleCase As Boolean = False
    Public Property CategoryForceTitleCase As Boolean = False
    ''' <summary>
    ''' Starts as Nothing and Nothing is also the fallback passed in Load, so code that reads this
    ''' property has to allow for a null dictionary.
    ''' </summary>
    Public Property QuantityTypeTranslations As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' There is no initializer here; the value is set only by Load, and Load assigns it on every
    ''' instance it returns.
    ''' </summary>
    Public Property ProductFilters As ProductFilterSettings


    ''' <summary>
    ''' Groups six product filter lists that have no setters, so they are fixed once constructed.
    ''' Any of them can be Nothing because Load passes Nothing as every fallback.
    ''' </summary>
    Public Class ProductFilterSettings
        Public ReadOnly Property ProductSpeciesFilter As List(Of String)
        Public ReadOnly Property ProductTypeFilter As List(Of String)
        Public ReadOnly Property ProductLocationFilter As List(Of String)
        Public ReadOnly Property ProductCategoryFilter As List(Of String)
        Public ReadOnly Property ProductGroupFilter As List(Of String)
        Public ReadOnly Property ProductAreaFilter As List(Of String)

        ''' <summary>
        ''' Stores the given list references as they are, with no copy, so the caller and this
        ''' object share the same list instances.
        ''' </summary>
        Private Sub New(lstProductSpeciesFilter As List(Of String), lstProductTypeFilter As List(Of String), lstProductLocationFilter As List(Of String), lstProductCategoryFilter As List(Of String), lstProductGroupFilter As List(Of String), lstProductAreaFilter As List(Of String))
            _ProductSpeciesFilter = lstProductSpeciesFilter
            _ProductTypeFilter = lstProductTypeFilter
            _ProductLocationFilter = lstProductLocationFilter
            _ProductCategoryFilter = lstProductCategoryFilter
            _ProductGroupFilter = lstProductGroupFilter
            _ProductAreaFilter = lstProductAreaFilter
        End Sub


        ''' <summary>
        ''' Looks up each list under its property's name (for example "ProductSpeciesFilter") in the
        ''' same dictionary the outer Load uses. Unlike the outer Load, there are no non-null
        ''' defaults here.
        ''' </summary>
        Public Shared Function Load(dicParameters As Dictionary(Of String, String), [params] As PlantControlSystem.Service.DataContracts.IPluginParamsService) As ProductFilterSettings
            Dim speciesFilter = [params].GetParam(Of List(Of String))(dicParameters, NameOf(ProductSpeciesFilter), Nothing)
            Dim typeFilter = [params].GetParam(Of List(Of String))(dicParameters, NameOf(ProductTypeFilter), Nothing)
            Dim locationFilter = [params].GetParam(Of List(Of String))(dicParameters, NameOf(ProductLocationFilter), Nothing)
            Dim categoryFilter = [params].GetParam(Of List(Of String))(dicParameters, NameOf(ProductCategoryFilter), Nothing)
            Dim groupFilter = [params].GetParam(Of List(Of String))(dicParameters, NameOf(ProductGroupFilter), Nothing)
            Dim areaFilter = [params].GetParam(Of List(Of String))(dicParameters, NameOf(ProductAreaFilter), Nothing)

            Return New ProductFilterSettings(speciesFilter, typeFilter, locationFilter, categoryFilter, groupFilter, areaFilter)
        End Function

    End Class

    ''' <summary>
    ''' These two customer mappings are declared after the nested class, but Load reads them near
    ''' the end, after the product filters.
    ''' </summary>
    Public Property FreshoCustomerTruckRunCodeMapping As CustomerUploadFieldSourceMapping = CustomerUploadFieldSourceMapping.None
    Public Property FreshoCustomerLegalEntityNameMapping As CustomerUploadFieldSourceMapping = CustomerUploadFieldSourceMapping.None

    ''' <summary>
    ''' A private constructor means instances can only be created from inside this class, in
    ''' practice through Load, so the initializer defaults above always exist before Load overrides
    ''' them.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each line passes the property's current value as the fallback, so the initializer default is
    ''' what GetParam receives. For example, the Port lookup is called with key "Port" and fallback
    ''' 22. The key strings come from NameOf, so renaming a property silently changes which
    ''' configuration entry it reads.
    ''' </summary>
    Public Shared Function Load(parameters As Dictionary(Of String, String), paramsService As PlantControlSystem.Service.DataContracts.IPluginParamsService) As TaskDataUploadSystemData
        Dim Self As New TaskDataUploadSystemData
        ' NameOf(FileSystem) yields "FileSystem" whether it resolves to the property or to the
        ' enum type, so the key is the same either way.
        Self.FileSystem = paramsService.GetParam(Of FileSystem)(parameters, NameOf(FileSystem), Self.FileSystem)
        Self.Host = paramsService.GetParam(Of String)(parameters, NameOf(Host), Self.Host)
        Self.Port = paramsService.GetParam(Of Integer)(parameters, NameOf(Port), Self.Port)
        Self.User = paramsService.GetParam(Of String)(parameters, NameOf(User), Self.User)
        Self.Pass = paramsService.GetParam(Of String)(parameters, NameOf(Pass), Self.Pass)
        Self.Path = paramsService.GetParam(Of String)(parameters, NameOf(Path), Self.Path)
        ' ApiVersion is read as a FreshoVersion, with Version2 as the fallback.
        Self.ApiVersion = paramsService.GetParam(Of FreshoVersion)(parameters, NameOf(ApiVersion), Self.ApiVersion)

        Self.EnableProductUpload = paramsService.GetParam(Of Boolean)(parameters, NameOf(EnableProductUpload), Self.EnableProductUpload)
        Self.EnableCustomerUpload = paramsService.GetParam(Of Boolean)(parameters, NameOf(EnableCustomerUpload), Self.EnableCustomerUpload)
        Self.EnablePerCustomerPriceUpload = paramsService.GetParam(Of Boolean)(parameters, NameOf(EnablePerCustomerPriceUpload), Self.EnablePerCustomerPriceUpload)
        Self.EnableOrderHistoryUpload = paramsService.GetParam(Of Boolean)(parameters, NameOf(EnableOrderHistoryUpload), Self.EnableOrderHistoryUpload)

        Self.SiteName = paramsService.GetParam(Of String)(parameters, NameOf(SiteName), Self.SiteName)
        Self.CompanyIdentity = paramsService.GetParam(Of CompanyIdentity)(parameters, NameOf(CompanyIdentity), Self.CompanyIdentity)
        Self.CompanyAddressSource = paramsService.GetParam(Of CompanyAddressSource)(parameters, NameOf(CompanyAddressSource), Self.CompanyAddressSource)
        Self.OnlyAssignedProducts = paramsService.GetParam(Of Boolean)(parameters, NameOf(OnlyAssignedProducts), Self.OnlyAssignedProducts)
        Self.OrderHistoryMonths = paramsService.GetParam(Of Integer)(parameters, NameOf(OrderHistoryMonths), Self.OrderHistoryMonths)
        Self.ProductIdentity = paramsService.GetParam(Of ProductIdentity)(parameters, NameOf(ProductIdentity), Self.ProductIdentity)
        Self.EnableMultiUomProduct = paramsService.GetParam(Of Boolean)(parameters, NameOf(EnableMultiUomProduct), Self.EnableMultiUomProduct)
        Self.EnableGlobalSpecialPrice = paramsService.GetParam(Of Boolean)(parameters, NameOf(EnableGlobalSpecialPrice), Self.EnableGlobalSpecialPrice)
        Self.EnableGlobalTemplatePrice = paramsService.GetParam(Of Boolean)(parameters, NameOf(EnableGlobalTemplatePrice), Self.EnableGlobalTemplatePrice)
        ' The four company price switches are read with the same pattern, just split across two
        ' lines each.
        Self.EnableCompanyPriceExceptionPrice = paramsService.
            GetParam(Of Boolean)(parameters, NameOf(EnableCompanyPriceExceptionPrice), Self.EnableCompanyPriceExceptionPrice)
        Self.EnableCompanySpecialPrice = paramsService.
            GetParam(Of Boolean)(parameters, NameOf(EnableCompanySpecialPrice), Self.EnableCompanySpecialPrice)
        Self.EnableCompanyRetailSpecialPrice = paramsService.
            GetParam(Of Boolean)(parameters, NameOf(EnableCompanyRetailSpecialPrice), Self.EnableCompanyRetailSpecialPrice)
        Self.EnableCompanyTemplatePrice = paramsService.
            GetParam(Of Boolean)(parameters, NameOf(EnableCompanyTemplatePrice), Self.EnableCompanyTemplatePrice)
        Self.AllowZeroPriceProducts = paramsService.GetParam(Of Boolean)(parameters, NameOf(AllowZeroPriceProducts), Self.AllowZeroPriceProducts)
        ' The fallback passed here is the one-entry default list created by the initializer.
        Self.PriceLevelList = paramsService.GetParam(Of List(Of PriceLevelItem))(parameters, NameOf(PriceLevelList), Self.PriceLevelList)
        Self.FreshoProductUnitOfOrderCode = paramsService.GetParam(Of ProductUploadFieldSourceMapping)(parameters, NameOf(FreshoProductUnitOfOrderCode), Self.FreshoProductUnitOfOrderCode)
        Self.FreshoProductQuantityTypeMapping = paramsService.GetParam(Of ProductUploadFieldSourceMapping)(parameters, NameOf(FreshoProductQuantityTypeMapping), Self.FreshoProductQuantityTypeMapping)
        Self.FreshoProductNameMapping = paramsService.GetParam(Of ProductUploadFieldSourceMapping)(parameters, NameOf(FreshoProductNameMapping), Self.FreshoProductNameMapping)
        Self.FreshoProductGroupMapping = paramsService.GetParam(Of ProductUploadFieldSourceMapping)(parameters, NameOf(FreshoProductGroupMapping), Self.FreshoProductGroupMapping)
        Self.FreshoMarketplaceCategoryMapping = paramsService.GetParam(Of ProductUploadFieldSourceMapping)(parameters, NameOf(FreshoMarketplaceCategoryMapping), Self.FreshoMarketplaceCategoryMapping)
        Self.FreshoExtraDetailsTemplate = paramsService.GetParam(Of String)(parameters, NameOf(FreshoExtraDetailsTemplate), Self.FreshoExtraDetailsTemplate)
        Self.FreshoEnableVisibilityGroups = paramsService.GetParam(Of Boolean)(parameters, NameOf(FreshoEnableVisibilityGroups), Self.FreshoEnableVisibilityGroups)
        Self.FreshoProductDefaultVisiblityGroup = paramsService.GetParam(Of String)(parameters, NameOf(FreshoProductDefaultVisiblityGroup), Self.FreshoProductDefaultVisiblityGroup)
        Self.ProductUomMismatchNoteWeightBased = paramsService.GetParam(Of String)(parameters, NameOf(ProductUomMismatchNoteWeightBased), Self.ProductUomMismatchNoteWeightBased)
        Self.ProductUomMismatchNoteQuantityBased = paramsService.GetParam(Of String)(parameters, NameOf(ProductUomMismatchNoteQuantityBased), Self.ProductUomMismatchNoteQuantityBased)
        Self.RemoveCrLf = paramsService.GetParam(Of Boolean)(parameters, NameOf(RemoveCrLf), Self.RemoveCrLf)
        Self.ProductForceTitleCase = paramsService.GetParam(Of Boolean)(parameters, NameOf(ProductForceTitleCase), Self.ProductForceTitleCase)
        Self.CategoryForceTitleCase = paramsService.GetParam(Of Boolean)(parameters, NameOf(CategoryForceTitleCase), Self.CategoryForceTitleCase)
        ' Nothing is passed as the fallback, so this property can stay Nothing after Load.
        Self.QuantityTypeTranslations = paramsService.GetParam(Of Dictionary(Of String, String))(parameters, NameOf(QuantityTypeTranslations), Self.QuantityTypeTranslations)
        ' The filters are built by the nested Load from the same dictionary and service rather
        ' than from per-property defaults.
        Self.ProductFilters = ProductFilterSettings.Load(parameters, paramsService)
        Self.FreshoCustomerTruckRunCodeMapping = paramsService.GetParam(Of CustomerUploadFieldSourceMapping)(parameters, NameOf(FreshoCustomerTruckRunCodeMapping), Self.FreshoCustomerTruckRunCodeMapping)
        Self.FreshoCustomerLegalEntityNameMapping = paramsService.GetParam(Of CustomerUploadFieldSourceMapping)(parameters, NameOf(FreshoCustomerLegalEntityNameMapping), Self.FreshoCustomerLegalEntityNameMapping)

        ' Params is assigned last and keeps a reference to the caller's dictionary, not a copy, so
        ' later changes to that dictionary are visible through Params.
        Self.Params = parameters

        Return Self
    End Function

    ''' <summary>
    ''' Declared after Load but set only inside it, so an instance returned by Load always has this
    ''' populated with the dictionary it was built from.
    ''' </summary>
    Public Property Params As Dictionary(Of String, String)

End Class
