#Region " Imports "

Imports System.Threading.Tasks
Imports PlantControlSystem.Service.DataContracts

#End Region

''' <summary>
'''     Uploads (submits) various system data to Fresho.
''' </summary>
<ScheduledTask2("Fresho upload system data",
                "Uploads lookup data to Fresho. This includes products/prices, customers, per-customer pricing and order history.",
                True)>
<ScheduledTask2Param("Task Parameters", "FileSystem", GetType(FileSystem), False,
                     "What file system to use when interacting with invoice files. Values are ""SFTP"" Or ""Local"". Defaults to ""SFTP"".")>
<ScheduledTask2Param("Task Parameters", "Host", GetType(String), False,
                     "The SFTP hostname where the invoices are stored.")>
<ScheduledTask2Param("Task Parameters", "Port", GetType(Integer), False,
                     "The SFTP port to connect to. Defaults to 22.")>
<ScheduledTask2Param("Task Parameters", "User", GetType(String), False,
                     "The SFTP user to log in with.")>
<ScheduledTask2Param("Task Parameters", "Pass", GetType(String), False,
                     "The SFTP password to log in with.")>
<ScheduledTask2Param("Task Parameters", "Path", GetType(String), False,
                     "The file system path, starting from the filesystem root, where system data files are stored. Defaults to ""system_data"".")>
<ScheduledTask2Param("Task Parameters", "ApiVersion", GetType(FreshoVersion), False,
                     "The Fresho API version numbe rto use when uploading system data. Must match what the supplier Is configured for on Fresho. Defaults to ""Version2"".")>
<ScheduledTask2Param("Functionality", "EnableProductUpload", GetType(Boolean), False,
                     "When True, enables the product/base price upload. Defaults To True.")>
<ScheduledTask2Param("Functionality", "EnableCustomerUpload", GetType(Boolean), False,
                     "When True, enables the customer list upload. Defaults To True.")>
<ScheduledTask2Param("Functionality", "EnablePerCustomerPriceUpload", GetType(Boolean), False,
                     "When True, enables the per-customer pricing upload. Only enable this If customers And products match Or are being synced. Defaults To True.")>
<ScheduledTask2Param("Functionality", "EnableOrderHistoryUpload", GetType(Boolean), False,
                     "When True, enables the list Of products Each customer has ordered In the last 6 months. Defaults To True.")>
<ScheduledTask2Param("Options", "SiteName", GetType(String), False,
                     "The site name To Get company And product data from, as configured in PCS Manager. Not specifying this will allow all companies And products.")>
<ScheduledTask2Param("Options", "CompanyIdentity", GetType(CompanyIdentity), False,
                     "Defines which field to use when identifying companies to Fresho.  Values are ""CompanyID"", ""CompanyCode"", ""CompanyAccountName"". Defaults to ""CompanyID"".")>
<ScheduledTask2Param("Options", "CompanyAddressSource", GetType(CompanyAddressSource), False,
                     "Which field In SMS Company To use For the Default delivery address. Values are ""CompanyAddress"" Or ""PostalAddress"". Default value is ""CompanyAddress"".")>
<ScheduledTask2Param("Options", "OnlyAssignedProducts", GetType(Boolean), False,
                     "When True, customers will only be able To order from assigned products, instead Of all products. Defaults To False.")>
<ScheduledTask2Param("Options", "OrderHistoryMonths", GetType(Integer), False,
                     "How many months to go back when sending recently ordered products to Fresho. Default Is 6.")>
<ScheduledTask2Param("Options", "ProductIdentity", GetType(ProductIdentity), False,
                     "Defines how products are identified in PCS/SMS. Values are ""SMSProductID"", ""SMSProductPLU"", ""SMSProductAccountingCode"", ""PCSProductCode"", ""PCSProductBarcode"", ""PCSProductCustCode"", or ""PCSProductAccountingCode"". Defaults to ""SMSProductPLU"".")>
<ScheduledTask2Param("Options", "EnableMultiUomProduct", GetType(Boolean), False,
                     "When True, the Product Unit Translations feature In PCS Manager will be used To allow customers To order multiple UOMs For products. Defaults To False.")>
<ScheduledTask2Param("Pricing", "EnableGlobalSpecialPrice", GetType(Boolean), False,
                     "When True, global specials are applied to prices uploaded to Fresho. Default is True.")>
<ScheduledTask2Param("Pricing", "EnableGlobalTemplatePrice", GetType(Boolean), False,
                     "When True, global order template prices are applied to prices uploaded to Fresho. Default is False.")>
<ScheduledTask2Param("Pricing", "EnableCompanyPriceExceptionPrice", GetType(Boolean), False,
                     "When True, per-company price exceptions are applied to prices uploaded to Fresho. Default is True.")>
<ScheduledTask2Param("Pricing", "EnableCompanySpecialPrice", GetType(Boolean), False,
                     "When True, per-company specials are applied to prices uploaded to Fresho. Default is True.")>
<ScheduledTask2Param("Pricing", "EnableCompanyRetailSpecialPrice", GetType(Boolean), False,
                     "When True, per-company retail specials from PCS are applied to prices uploaded to Fresho. Default is True.")>
<ScheduledTask2Param("Pricing", "EnableCompanyTemplatePrice", GetType(Boolean), False,
                     "When True, per-company order template prices are applied to prices uploaded to Fresho. Default is False.")>
<ScheduledTask2Param("Pricing", "AllowZeroPriceProducts", GetType(Boolean), False,
                     "When true, products with a no price (all enabled levels are $0.00) will be uploaded. Default is False.")>
<ScheduledTask2Param("Product Filter", "ProductSpeciesFilter", GetType(List(Of String)), False,
                     "When list has one or more item, filters the products allowed to be uploaded to Fresho by the SMS product species description.")>
<ScheduledTask2Param("Product Filter", "ProductTypeFilter", GetType(List(Of String)), False,
                     "When list has one or more item, filters the products allowed to be uploaded to Fresho by the SMS product type description.")>
<ScheduledTask2Param("Product Filter", "ProductLocationFilter", GetType(List(Of String)), False,
                     "When list has one or more item, filters the products allowed to be uploaded to Fresho by the SMS product location description.")>
<ScheduledTask2Param("Product Filter", "ProductCategoryFilter", GetType(List(Of String)), False,
                     "When list has one or more item, filters the products allowed to be uploaded to Fresho by the SMS product category description.")>
<ScheduledTask2Param("Product Filter", "ProductGroupFilter", GetType(List(Of String)), False,
                     "When list has one or more item, filters the products allowed to be uploaded to Fresho by the SMS product group description.")>
<ScheduledTask2Param("Product Filter", "ProductAreaFilter", GetType(List(Of String)), False,
                     "When list has one or more item, filters the products allowed to be uploaded to Fresho by the SMS product area description.")>
<ScheduledTask2Param("Product Upload", "PriceLevelList", GetType(List(Of PriceLevelItem)), False,
                     "A list of up to 8 different SMS price levels, passed As a String containing comma-delimited integers. These price levels are mapped To the Fresho price levels. Price level 0 indicates the base SMS product price. Defaults To ""0"".")>
<ScheduledTask2Param("Product Upload", "FreshoProductUnitOfOrderCode", GetType(ProductUploadFieldSourceMapping), False,
                     "Determines which PCS/SMS field to use to populate the Fresho Unit of Order (UOM code) field. Only valid if EnableMultiUomProduct = False. Defaults to ""SMSWeightBasedKiloEach"".")>
<ScheduledTask2Param("Product Upload", "FreshoProductQuantityTypeMapping", GetType(ProductUploadFieldSourceMapping), False,
                     "Determines which PCS/SMS field to use to populate the Fresho Quantity Type (UOM display) field. Only valid if EnableMultiUomProduct = False. Defaults to ""SMSProductTypeOrder"".")>
<ScheduledTask2Param("Product Upload", "FreshoProductNameMapping", GetType(ProductUploadFieldSourceMapping), False,
                     "Determines which PCS/SMS field to use to populate the Fresho Product Name field. Defaults to ""SMSProductDescription"".")>
<ScheduledTask2Param("Product Upload", "FreshoProductGroupMapping", GetType(ProductUploadFieldSourceMapping), False,
                     "Determines which PCS/SMS field to use to populate the Fresho Product Group field. Defaults to ""None"".")>
<ScheduledTask2Param("Product Upload", "FreshoMarketplaceCategoryMapping",
                     GetType(ProductUploadFieldSourceMapping), False,
                     "Determines which PCS/SMS field to use to populate the Fresho Product Marketplace Category field. Defaults to ""None"".")>
<ScheduledTask2Param("Product Upload", "FreshoExtraDetailsTemplate", GetType(String), False,
                     "Contains a tagged string for resolving text to upload as the product name. Can use SMSProduct.*, PCSPRoduct.*, PCSProductAdditional.* or UomMismatchMessage. Defaults to ""{UomMismatchMessage}"".")>
<ScheduledTask2Param("Product Upload", "FreshoEnableVisibilityGroups", GetType(Boolean), False,
                     "When true, product visibility groups will be set on uploaded products. Defaults to false.")>
<ScheduledTask2Param("Product Upload", "FreshoProductDefaultVisiblityGroup", GetType(String), False,
                     "Product visiblity group name to use when a product's PCS/SMS Category field contains an invalid value (ProductCategoryID not found). Defaults to ""Default"".")>
<ScheduledTask2Param("Product Upload", "ProductUomMismatchNoteWeightBased", GetType(String), False,
                     "When set, weight-based multi-UOM products where the order item type is not ""KILO"" or ""KG"" will have this note added. Note this logic may be opposite to what you are expecting. Defaults to empty string.")>
<ScheduledTask2Param("Product Upload", "ProductUomMismatchNoteQuantityBased", GetType(String), False,
                     "When set, quantity-based multi-UOM products where the order item type is not ""EACH"" or ""EA"" will have this note added. Note this logic may be opposite to what you are expecting. Defaults to empty string.")>
<ScheduledTask2Param("Product Upload", "RemoveCrLf", GetType(Boolean), False,
                     "When True, CR / LF characters will be removed from strings before uploading. Default Is False.")>
<ScheduledTask2Param("Product Upload", "ProductForceTitleCase", GetType(Boolean), False,
                     "When True, product descriptions will be converted To Title Case. Default Is False.")>
<ScheduledTask2Param("Product Upload", "CategoryForceTitleCase", GetType(Boolean), False,
                     "When True, product categories will be converted To Title Case. Default Is False.")>
<ScheduledTask2Param("Product Upload", "QuantityTypeTranslations", GetType(Dictionary(Of String, String)), False,
                     "Contains a list Of translations (In the format ""<from>|<To>"") to apply to the SMS unit of measure to convert to the customer-visible Fresho order quantity type. Default is no translation.")>
<ScheduledTask2Param("Customer Upload", "FreshoCustomerTruckRunCodeMapping", GetType(CustomerUploadFieldSourceMapping),
                     False,
                     "Determines which SMS field to use to populate the Fresho Customer Delivery Run Code field. Defaults to ""None"".")>
<ScheduledTask2Param("Customer Upload", "FreshoCustomerLegalEntityNameMapping",
                     GetType(CustomerUploadFieldSourceMapping), False,
                     "Determines which SMS field to use to populate the Fresho Legal Entity Name field. Defaults to ""None"".")>
Public Class FreshoUploadSystemData
    Implements PlantControlSystem.Service.DataContracts.IScheduledTask2

#Region " Constructor "

    ''' <summary>
    ''' Kept for the life of the task instance. Each run passes it to BusinessLogic; it is never
    ''' written to directly here.
    ''' </summary>
    Private ReadOnly _logger As PlantControlSystem.Service.DataContracts.IPluginLoggerService

    ''' <summary>
    ''' Like the logger, this is handed to GetBusinessLogicAsync at the start of every run and is
    ''' not read anywhere else in this class. Being ReadOnly, it can only be set in the constructor,
    ''' so all runs of one instance work through the same database service. Any per-run database
    ''' work goes through the BusinessLogic instance rather than this field.
    ''' </summary>
    Private ReadOnly _database As PlantControlSystem.Service.DataContracts.IPluginDatabaseService

    ''' <summary>
    ''' Only used to turn the raw parameter dictionary into typed settings. BusinessLogic
    ''' receives the loaded settings, not this service.
    ''' </summary>
    Private ReadOnly _params As PlantControlSystem.Service.DataContracts.IPluginParamsService

    ''' <summary>
    ''' The host supplies all three services. They are stored as given and shared by every run
    ''' of this instance.
    ''' </summary>
    Public Sub New(logger As PlantControlSystem.Service.DataContracts.IPluginLoggerService,
                   database As PlantControlSystem.Service.DataContracts.IPluginDatabaseService,
                   params As PlantControlSystem.Service.DataContracts.IPluginParamsService)
        ' The three assignments are independent of each other, so their order here does not
        ' matter. Nothing is checked at this point: a Nothing argument is stored unchanged, and it
        ' would first be read when RunTaskAsync runs, not when the task is constructed.
        _logger = logger
        ' The constructor takes logger first and database second, but GetBusinessLogicAsync is
        ' called with the database first and the logger second. Keep that in mind when adding
        ' services or reordering parameters, because the two argument lists do not line up by
        ' position.
        _database = database
        ' This is the last of the three services. It is read in exactly one place, the
        ' TaskDataUploadSystemData.Load call at the top of RunTaskAsync, together with the raw
        ' parameter dictionary for that trigger. Because it is kept rather than used once, the
        ' typed settings can be rebuilt from fresh parameters on each run.
        _params = params
    End Sub

#End Region

#Region " IScheduledTask2 Implementation "

    ''' <summary>
    ''' Runs up to four uploads in a fixed order, and each one finishes before the next starts.
    ''' An exception from any step propagates out of this method and skips the steps after it.
    ''' So a failed product upload also stops the customer, pricing and history uploads for that
    ''' trigger.
    ''' </summary>
    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, parameters As Generic.Dictionary(Of String, String),
                                 pspServiceProvider As PlantControlSystem.Service.DataContracts.IPluginServiceProvider) _
                                 As Task _
        Implements PlantControlSystem.Service.DataContracts.IScheduledTask2.RunTaskAsync
        ' Parameters are loaded on every run, not once per instance. A changed task parameter
        ' therefore applies from the next trigger without recreating the task.
        Dim taskData As TaskDataUploadSystemData = TaskDataUploadSystemData.Load(parameters, _params)
        ' This is created before any Enable switch is checked, so it is built even when all
        ' four uploads are disabled. The same instance and settings serve every upload in the
        ' run.
        Dim businessLogic = Await Global.Valtatia.PcsServicePlugins.FreshoIntegration.BusinessLogic.GetBusinessLogicAsync(_database, _logger, taskData)

        ' Task real functionality in here
        If taskData.EnableProductUpload Then
            ' Products go first, so later steps in the same run can refer to products that
            ' have just been sent.
            Await businessLogic.DoFreshoProductUploadAsync()
        End If

        ' The four Enable switches are read separately, and none of them depends on another step
        ' having run. For example, with EnableProductUpload False and EnableCustomerUpload True,
        ' this step still runs. Customers are then sent without a product upload earlier in the
        ' same run, and the later steps follow in their usual order. Any combination of the four
        ' switches is allowed. The order between the enabled steps stays fixed.
        If taskData.EnableCustomerUpload Then
            ' Customers are sent before per-customer pricing, because those prices refer to
            ' both a product and a customer.
            Await businessLogic.DoFreshoCustomerUploadAsync()
        End If

        ' The parameter text says to enable this only when customers and products match or are
        ' being synced. Running it after both uploads means that, when those are enabled, the
        ' sync has already happened earlier in this same run.
        If taskData.EnablePerCustomerPriceUpload Then
            ' The call takes no arguments. The only run-specific input this file supplies is the
            ' taskData object given to GetBusinessLogicAsync when businessLogic was created. That
            ' object includes the Pricing group of parameters, such as EnableCompanySpecialPrice.
            ' It is awaited like the others, so order history does not start until pricing has
            ' finished. If pricing throws, the exception propagates and the history step is
            ' skipped.
            Await businessLogic.DoFreshoPerCustomerPricingUploadAsync()
        End If

        ' If all four switches are False, the method builds businessLogic and then returns without
        ' any upload. As a worked case, Enable switches of True, False, True, True run the
        ' product, per-customer pricing and order history steps, in that order. Every step is
        ' awaited in sequence, so the Task returned to the scheduler completes only after the last
        ' enabled upload finishes. If any awaited step throws, that Task ends in the faulted
        ' state.
        If taskData.EnableOrderHistoryUpload Then
            ' This is the last step. How far back it looks comes from OrderHistoryMonths,
            ' whose documented default is 6.
            Await businessLogic.DoFreshoOrderHistoryUploadAsync()
        End If
    End Function

#End Region

End Class
