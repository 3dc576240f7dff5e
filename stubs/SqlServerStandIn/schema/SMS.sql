-- Stand-in schema of the site's SMS database (no copy of the real one is to be had): the tables and columns that the
-- jobs read and write, from the SMS record classes and the SQL run on the SMS connection. The SQL Server stand-in
-- runs it at each start and passes over what exists. Tables that only a plug-in's own SMSDatabase.xml declares come from there.

CREATE TABLE [aStatements] (
    [CompanyCode] nvarchar(255) NULL,
    [CurrentBal] decimal(18,4) NULL,
    [OutstandingBal] decimal(18,4) NULL,
    [Period1Bal] decimal(18,4) NULL,
    [Period2Bal] decimal(18,4) NULL,
    [Period3Bal] decimal(18,4) NULL,
    [StatementDate] datetime NULL,
    [UnallocBal] decimal(18,4) NULL
)

CREATE TABLE [CallTransaction] (
    [CallTransactionID] int IDENTITY PRIMARY KEY,
    [CallCompleted] bit NULL,
    [CallDate] datetime NULL,
    [CallNote] nvarchar(max) NULL,
    [CallOrder] int NULL,
    [CompanyContactID] int NULL,
    [EmployeeID] int NULL,
    [ExportedDate] datetime NULL,
    [IsExported] bit NULL
)

CREATE TABLE [Company] (
    [CompanyID] int IDENTITY PRIMARY KEY,
    [CompanyABN] nvarchar(255) NULL,
    [CompanyAddress] nvarchar(255) NULL,
    [CompanyCode] nvarchar(255) NULL,
    [CompanyConsumerKey] nvarchar(255) NULL,
    [CompanyConsumerSecret] nvarchar(255) NULL,
    [CompanyContact] nvarchar(255) NULL,
    [CompanyCreditDays] nvarchar(255) NULL,
    [CompanyCurrencyCode] nvarchar(255) NULL,
    [CompanyCustomText1] nvarchar(255) NULL,
    [CompanyCustomText2] nvarchar(255) NULL,
    [CompanyCustomText3] nvarchar(255) NULL,
    [CompanyCustomText4] nvarchar(255) NULL,
    [CompanyCustomText5] nvarchar(255) NULL,
    [CompanyDeliveryNote] nvarchar(255) NULL,
    [CompanyDeliveryPriority] int NULL,
    [CompanyDiscount] decimal(18,4) NULL,
    [CompanyEditDate] datetime NULL,
    [CompanyEmailAddress] nvarchar(255) NULL,
    [CompanyEmailOnExport] bit NULL,
    [CompanyEnableBatchLot] bit NULL,
    [CompanyEntity] nvarchar(255) NULL,
    [CompanyExcludeReport] bit NULL,
    [CompanyExoAccNo] nvarchar(255) NULL,
    [CompanyFax] nvarchar(255) NULL,
    [CompanyInactive] bit NULL,
    [CompanyIsEnableCarton] bit NULL,
    [CompanyIsSynch] bit NULL,
    [CompanyMargin] decimal(18,4) NULL,
    [CompanyModified] datetime NULL,
    [CompanyName] nvarchar(255) NULL,
    [CompanyNote] nvarchar(255) NULL,
    [CompanyNotifyBackOrder] bit NULL,
    [CompanyOpeningTime] nvarchar(255) NULL,
    [CompanyOrderNote] nvarchar(255) NULL,
    [CompanyPostalAddress] nvarchar(255) NULL,
    [CompanyPostcode] nvarchar(255) NULL,
    [CompanyPricingLevel] smallint NULL,
    [CompanyRebate] decimal(18,4) NULL,
    [CompanyReferenceCode] nvarchar(255) NULL,
    [CompanyReqCtnPacking] bit NULL,
    [CompanyRequiresOrderNo] bit NULL,
    [CompanySalesNote] nvarchar(255) NULL,
    [CompanyShopKey] nvarchar(255) NULL,
    [CompanyStandingOrderNo] nvarchar(255) NULL,
    [CompanyStandingOrderNoDate] datetime NULL,
    [CompanyStatus] int NULL,
    [CompanyTel] nvarchar(255) NULL,
    [CompanyTerminalNo] int NULL,
    [CompanyTruckRunNo] int NULL,
    [CompanyTypeID] int NULL,
    [CompanyWebsite] nvarchar(255) NULL,
    [CountryID] uniqueidentifier NULL,
    [ExcludeEmailInvoice] bit NULL,
    [ExcludeExport] bit NULL,
    [FreightCompanyID] int NULL,
    [GroupID] int NULL,
    [HooksOnLoan] int NULL,
    [HQID] int NULL,
    [IncotermID] int NULL,
    [IntegrationSystemCompanyID] nvarchar(255) NULL,
    [IntegrationSystemCompanySource] nvarchar(255) NULL,
    [IsDistributionCentre] bit NULL,
    [MinDeliveryDays] int NULL,
    [PaymentTermID] int NULL,
    [SaleManager] nvarchar(255) NULL,
    [SalesForceAccountSFID] nvarchar(255) NULL,
    [SiteID] int NULL,
    [StateID] int NULL,
    [SuburbID] int NULL,
    [VendorName] nvarchar(255) NULL,
    [VendorNo] nvarchar(255) NULL
)

CREATE TABLE [CompanyAccount] (
    [CompanyAccountID] uniqueidentifier DEFAULT NEWID() PRIMARY KEY,
    [CompanyAccountActive] bit NULL,
    [CompanyAccountDate] datetime NULL,
    [CompanyAccountGLAccount] nvarchar(255) NULL,
    [CompanyAccountGLAccountCost] nvarchar(255) NULL,
    [CompanyAccountName] nvarchar(255) NULL,
    [CompanyID] int NULL
)

CREATE TABLE [CompanyContact] (
    [CompanyContactID] int IDENTITY PRIMARY KEY,
    [CompanyContactAnotherCallDateTime] datetime NULL,
    [CompanyContactCallTime] nvarchar(255) NULL,
    [CompanyContactCompleted] bit NULL,
    [CompanyContactFirstName] nvarchar(255) NULL,
    [CompanyContactFriday] bit NULL,
    [CompanyContactInactive] bit NULL,
    [CompanyContactLastName] nvarchar(255) NULL,
    [CompanyContactMobile] nvarchar(255) NULL,
    [CompanyContactMonday] bit NULL,
    [CompanyContactNo] nvarchar(255) NULL,
    [CompanyContactSaturday] bit NULL,
    [CompanyContactSunday] bit NULL,
    [CompanyContactThursday] bit NULL,
    [CompanyContactTuesday] bit NULL,
    [CompanyContactWednesday] bit NULL,
    [CompanyEmail] nvarchar(255) NULL,
    [CompanyFaxNo] nvarchar(255) NULL,
    [CompanyID] int NULL,
    [EnableSMSBroadcast] bit NULL,
    [SalesForceContactSFID] nvarchar(255) NULL
)

CREATE TABLE [CompanyProduct] (
    [CompanyProductID] int IDENTITY PRIMARY KEY,
    [CompanyID] int NULL,
    [CompanyProductActive] bit NULL,
    [CompanyProductRequired] bit NULL,
    [ProductID] int NULL
)

CREATE TABLE [CompanyProductNote] (
    [CompanyID] int NULL,
    [Note] nvarchar(max) NULL,
    [ProductID] int NULL
)

CREATE TABLE [CompanyType] (
    [CompanyTypeID] int IDENTITY PRIMARY KEY,
    [CompanyTypeDesc] nvarchar(255) NULL
)

CREATE TABLE [Config] (
    [fldConfigKey] nvarchar(255) NULL,
    [fldConfigValue] nvarchar(255) NULL
)

CREATE TABLE [Country] (
    [CountryID] uniqueidentifier NOT NULL DEFAULT NEWID() PRIMARY KEY,
    [CountryIsActive] bit NULL,
    [CountryName] nvarchar(255) NULL
)

CREATE TABLE [CoupaOrders] (
    [CoupaOrdersID] uniqueidentifier DEFAULT NEWID() PRIMARY KEY,
    [CoupaOrderDownloadedDate] datetime NULL,
    [CoupaOrderFile] nvarchar(max) NULL,
    [CoupaOrderIsUploaded] bit NULL,
    [CoupaOrderOrderNo] nvarchar(255) NULL,
    [CoupaOrderPayloadID] nvarchar(255) NULL,
    [CoupaOrderSiteName] nvarchar(255) NULL,
    [CoupaOrderUploadedDate] datetime NULL,
    [OrderID] bigint NULL
)

CREATE TABLE [CreditReason] (
    [CreditReasonID] int IDENTITY PRIMARY KEY,
    [CreditReasonDescription] nvarchar(max) NULL
)

CREATE TABLE [CustomerCode] (
    [CustomerCodeID] int IDENTITY PRIMARY KEY,
    [CompanyID] int NULL,
    [CustomerCodeActive] bit NULL,
    [CustomerCodeCode] nvarchar(255) NULL,
    [CustomerCodeCreated] datetime NULL,
    [CustomerCodeDescription] nvarchar(max) NULL,
    [CustomerCodeModified] datetime NULL,
    [GroupID] int NULL,
    [ProductID] int NULL
)

CREATE TABLE [Delivery] (
    [DeliveryID] int IDENTITY PRIMARY KEY,
    [DeliveryDate] datetime NULL
)

CREATE TABLE [DeliveryDetails] (
    [DeliveryDetailsID] int IDENTITY PRIMARY KEY,
    [DeliveryID] int NULL,
    [OrderID] int NULL
)

CREATE TABLE [EDIControlMessages] (
    [EDIControlMessagesID] int IDENTITY PRIMARY KEY,
    [CreatedDate] datetime NULL,
    [EDIAddressReceiver] nvarchar(255) NULL,
    [EDIAddressSender] nvarchar(255) NULL,
    [InterchangeControlNoFrom] nvarchar(255) NULL,
    [InterchangeControlNoTo] nvarchar(255) NULL,
    [MessageFileName] nvarchar(255) NULL,
    [MessageNo] nvarchar(255) NULL,
    [MessageStatus] nvarchar(255) NULL,
    [MessageType] nvarchar(255) NULL
)

CREATE TABLE [Employee] (
    [EmployeeID] int IDENTITY PRIMARY KEY,
    [EmployeeCode] int NULL,
    [EmployeeFirstName] nvarchar(255) NULL,
    [EmployeeLastName] nvarchar(255) NULL
)

CREATE TABLE [FreightCompany] (
    [FreightCompanyID] int IDENTITY PRIMARY KEY,
    [FreightCompanyActive] bit NULL,
    [FreightCompanyDescription] nvarchar(255) NULL
)

CREATE TABLE [Group] (
    [GroupID] int IDENTITY PRIMARY KEY,
    [GroupActive] bit NULL,
    [GroupEDIAddress] nvarchar(255) NULL,
    [GroupEDIFTPSubFolder] nvarchar(255) NULL,
    [GroupName] nvarchar(255) NULL
)

CREATE TABLE [lnkSaleRepCompany] (
    [CompanyID] int NULL,
    [EmployeeID] int NULL,
    [IsActive] bit NULL
)

CREATE TABLE [Log] (
    [fldLogID] int IDENTITY PRIMARY KEY,
    [EmployeeID] int NULL,
    [fldLogDateTime] datetime NULL,
    [fldLogDescription] nvarchar(255) NULL,
    [fldLogTypeID] int NULL
)

CREATE TABLE [Orders] (
    [OrderID] int IDENTITY PRIMARY KEY,
    [CompanyID] int NULL,
    [CreditInvoiceNum] nvarchar(255) NULL,
    [CreditNote] nvarchar(255) NULL,
    [CreditReasonID] int NULL,
    [EmployeeID] int NULL,
    [ExternalOrderID] nvarchar(255) NULL,
    [FreightCompanyID] int NULL,
    [OrderAccountID] nvarchar(255) NULL,
    [OrderASNNumber] nvarchar(255) NULL,
    [OrderASNUploaded] bit NULL,
    [OrderBuyerCode] nvarchar(255) NULL,
    [OrderCartonCount] int NULL,
    [OrderCheckoutDate] datetime NULL,
    [OrderCompanyDiscount] decimal(18,4) NULL,
    [OrderConNoteNo] nvarchar(255) NULL,
    [OrderCreatedSource] nvarchar(255) NULL,
    [OrderCreditID] int NULL,
    [OrderDelivery] bit NULL,
    [OrderDeliveryDate] datetime NULL,
    [OrderDiscount] money NULL,
    [OrderedDate] datetime NULL,
    [OrderEmailed] bit NULL,
    [OrderEmailedDate] datetime NULL,
    [OrderExported] bit NULL,
    [OrderExportedDate] datetime NULL,
    [OrderExportedDateSalesForce] datetime NULL,
    [OrderExportedSalesForce] bit NULL,
    [OrderFreshCarton] bit NULL,
    [OrderFrozenCarton] bit NULL,
    [OrderHalfPackaged] bit NULL,
    [OrderHookCount] int NULL,
    [OrderInactive] bit NULL,
    [OrderInstructions] nvarchar(255) NULL,
    [OrderIsSync] bit NULL,
    [OrderItemsOrdered] nvarchar(255) NULL,
    [OrderItemsPicked] nvarchar(255) NULL,
    [OrderLockDateTime] datetime NULL,
    [OrderLocked] bit NULL,
    [OrderManualDiscount] decimal(18,4) NULL,
    [OrderNo] nvarchar(255) NULL,
    [OrderNote] nvarchar(255) NULL,
    [OrderPackaged] bit NULL,
    [OrderPalletCount] int NULL,
    [OrderPickup] bit NULL,
    [OrderPOAUploaded] bit NULL,
    [OrderPOReceiveConfirmed] bit NULL,
    [OrderPrinted] bit NULL,
    [OrderPurchaseOrderNo] nvarchar(255) NULL,
    [OrderReady] bit NULL,
    [OrderShipToDCCode] nvarchar(255) NULL,
    [OrderSlip] bit NULL,
    [OrdersLocationID] int NULL,
    [OrderSource] nvarchar(255) NULL,
    [OrderSupplierCode] nvarchar(255) NULL,
    [OrderTotal] decimal(18,4) NULL,
    [OrderTotalInc] decimal(18,4) NULL,
    [OrderTypeID] int NULL,
    [OrderUpdatePackedDate] datetime NULL,
    [OrderUploaded] bit NULL,
    [OrderVersionNo] nvarchar(255) NULL,
    [SalesForceOrderSFID] nvarchar(255) NULL,
    [SalesRepID] int NULL
)

CREATE TABLE [OrdersDelivery] (
    [OrderDeliveryID] uniqueidentifier DEFAULT NEWID() PRIMARY KEY,
    [OnlineOrderID] bigint NULL,
    [OrderDeliveryAddress1] nvarchar(255) NULL,
    [OrderDeliveryAddress2] nvarchar(255) NULL,
    [OrderDeliveryAllowMarketing] bit NULL,
    [OrderDeliveryCity] nvarchar(255) NULL,
    [OrderDeliveryCompanyName] nvarchar(255) NULL,
    [OrderDeliveryCompleted] bit NULL,
    [OrderDeliveryCountry] nvarchar(255) NULL,
    [OrderDeliveryEmail] nvarchar(100) NULL,
    [OrderDeliveryExternalIdentifier] nvarchar(255) NULL,
    [OrderDeliveryFirstName] nvarchar(255) NULL,
    [OrderDeliveryLastName] nvarchar(255) NULL,
    [OrderDeliveryPaid] bit NULL,
    [OrderDeliveryPaymentAmount] decimal(18,4) NULL,
    [OrderDeliveryPaymentReference] nvarchar(255) NULL,
    [OrderDeliveryPhone] nvarchar(255) NULL,
    [OrderDeliveryPostcode] nvarchar(255) NULL,
    [OrderDeliveryState] nvarchar(255) NULL,
    [OrderID] int NULL
)

CREATE TABLE [OrdersDetails] (
    [InPickingList] bit NULL,
    [ItemQuantity] money NULL,
    [ItemQuantityOriginal] decimal(18,4) NULL,
    [ItemUnitPrice] decimal(18,4) NULL,
    [OrderDetailMarkProduction] bit NULL,
    [OrderDetailsID] int NULL,
    [OrderID] int NULL,
    [OrderItemCost] decimal(18,4) NULL,
    [OrderItemNote] nvarchar(255) NULL,
    [OrderItemPickInfo] nvarchar(255) NULL,
    [OrderItemPieces] int NULL,
    [OrderItemQuantity] decimal(18,4) NULL,
    [OrderItemReady] bit NULL,
    [OrderItemStatusCode] nvarchar(255) NULL,
    [OrderItemType] nvarchar(255) NULL,
    [OrderItemWeight] decimal(18,4) NULL,
    [OrderItemWeightBased] bit NULL,
    [OrdersDetailBatchNo] nvarchar(255) NULL,
    [OrdersDetailCartonCount] int NULL,
    [OrdersDetailConsumerUnit] nvarchar(255) NULL,
    [OrdersDetailEANCode] nvarchar(255) NULL,
    [OrdersDetailItemRefNo] nvarchar(255) NULL,
    [OrdersDetailItemVendorRefNo] nvarchar(255) NULL,
    [OrdersDetailLayerPerPallet] int NULL,
    [OrdersDetailMaxBBD] nvarchar(255) NULL,
    [OrdersDetailMetaData] nvarchar(max) NULL,
    [OrdersDetailMinBBD] nvarchar(255) NULL,
    [OrdersDetailProductTax] bit NULL,
    [OrdersDetailUnitPerLayer] int NULL,
    [OrdersDetailUOM] nvarchar(255) NULL,
    [PriceChangeReason] nvarchar(255) NULL,
    [ProductID] int NULL,
    [ProductPick] bit NULL
)

CREATE TABLE [OrdersInformation] (
    [OrdersInformationID] int IDENTITY PRIMARY KEY,
    [BookingNo] nvarchar(255) NULL,
    [Consignee] nvarchar(255) NULL,
    [Country] nvarchar(255) NULL,
    [DateDeparture] datetime NULL,
    [FinalDestination] nvarchar(255) NULL,
    [InterimHalalNo] nvarchar(255) NULL,
    [Marks] nvarchar(255) NULL,
    [MTCNo] nvarchar(255) NULL,
    [NotifyParty] nvarchar(255) NULL,
    [OrderID] int NULL,
    [PalletNo] nvarchar(255) NULL,
    [PortDischarge] nvarchar(255) NULL,
    [PortLoading] nvarchar(255) NULL,
    [VesselAircraft] nvarchar(255) NULL,
    [VoyageNo] nvarchar(255) NULL
)

CREATE TABLE [OrdersLocation] (
    [OrdersLocationID] int IDENTITY PRIMARY KEY,
    [OrdersLocationActive] bit NULL,
    [OrdersLocationDescription] nvarchar(255) NULL
)

CREATE TABLE [OrderTemplates] (
    [OrderTemplateID] int IDENTITY PRIMARY KEY,
    [CompanyID] int NULL,
    [OrderTemplateActive] bit NULL,
    [OrderTemplateAll] bit NULL,
    [OrderTemplateDescription] nvarchar(255) NULL,
    [OrderTemplateFri] bit NULL,
    [OrderTemplateMon] bit NULL,
    [OrderTemplateOrderInstructions] nvarchar(max) NULL,
    [OrderTemplateOrderNo] nvarchar(255) NULL,
    [OrderTemplateOrderNote] nvarchar(max) NULL,
    [OrderTemplateSat] bit NULL,
    [OrderTemplateSun] bit NULL,
    [OrderTemplateThu] bit NULL,
    [OrderTemplateTue] bit NULL,
    [OrderTemplateWed] bit NULL
)

CREATE TABLE [OrderTemplatesDetails] (
    [OrderTemplatesDetailID] int IDENTITY PRIMARY KEY,
    [OrderTemplateID] int NULL,
    [OrderTemplateItemType] nvarchar(255) NULL,
    [OrderTemplateNote] nvarchar(255) NULL,
    [OrderTemplatePrice] decimal(18,4) NULL,
    [OrderTemplateQty] money NULL,
    [OrderTemplatesOrder] int NULL,
    [ProductID] int NULL
)

CREATE TABLE [Product] (
    [ProductID] int IDENTITY PRIMARY KEY,
    [CompanyTypeID] int NULL,
    [CyhperType] nvarchar(255) NULL,
    [GSTSettingID] uniqueidentifier NULL,
    [IntegrationSystemProductID] nvarchar(255) NULL,
    [IntegrationSystemProductSource] nvarchar(255) NULL,
    [IsTradeItem] bit NULL,
    [PackSizeID] int NULL,
    [PackSizeQTY] decimal(18,4) NULL,
    [PriceLvl1] decimal(18,4) NULL,
    [PriceLvl10] decimal(18,4) NULL,
    [PriceLvl11] decimal(18,4) NULL,
    [PriceLvl12] decimal(18,4) NULL,
    [PriceLvl13] decimal(18,4) NULL,
    [PriceLvl14] decimal(18,4) NULL,
    [PriceLvl15] decimal(18,4) NULL,
    [PriceLvl16] decimal(18,4) NULL,
    [PriceLvl17] decimal(18,4) NULL,
    [PriceLvl18] decimal(18,4) NULL,
    [PriceLvl19] decimal(18,4) NULL,
    [PriceLvl2] decimal(18,4) NULL,
    [PriceLvl20] decimal(18,4) NULL,
    [PriceLvl21] decimal(18,4) NULL,
    [PriceLvl22] decimal(18,4) NULL,
    [PriceLvl23] decimal(18,4) NULL,
    [PriceLvl24] decimal(18,4) NULL,
    [PriceLvl25] decimal(18,4) NULL,
    [PriceLvl26] decimal(18,4) NULL,
    [PriceLvl27] decimal(18,4) NULL,
    [PriceLvl28] decimal(18,4) NULL,
    [PriceLvl29] decimal(18,4) NULL,
    [PriceLvl3] decimal(18,4) NULL,
    [PriceLvl30] decimal(18,4) NULL,
    [PriceLvl4] decimal(18,4) NULL,
    [PriceLvl5] decimal(18,4) NULL,
    [PriceLvl6] decimal(18,4) NULL,
    [PriceLvl7] decimal(18,4) NULL,
    [PriceLvl8] decimal(18,4) NULL,
    [PriceLvl9] decimal(18,4) NULL,
    [ProductAccountingCode] nvarchar(255) NULL,
    [ProductAreaID] int NULL,
    [ProductBrandName] nvarchar(255) NULL,
    [ProductCategoryID] uniqueidentifier NULL,
    [ProductCost] decimal(18,4) NULL,
    [ProductCurrentQTY] decimal(18,4) NULL,
    [ProductCurrentWeight] decimal(18,4) NULL,
    [ProductCustomerCode] nvarchar(255) NULL,
    [ProductCustomText1] nvarchar(255) NULL,
    [ProductCustomText2] nvarchar(255) NULL,
    [ProductCustomText3] nvarchar(255) NULL,
    [ProductCustomText4] nvarchar(255) NULL,
    [ProductCustomText5] nvarchar(255) NULL,
    [ProductDescription] nvarchar(255) NULL,
    [ProductEANBarcode] bigint NULL,
    [ProductExcludeOrderSearch] bit NULL,
    [ProductFeightCost] decimal(18,4) NULL,
    [ProductGLCode] nvarchar(255) NULL,
    [ProductGroupID] int NULL,
    [ProductInactive] bit NULL,
    [ProductIsSynch] bit NULL,
    [ProductLastSyncBL] datetime NULL,
    [ProductLastSyncBN] datetime NULL,
    [ProductLastSyncFS] datetime NULL,
    [ProductLocationID] int NULL,
    [ProductMarkProduction] bit NULL,
    [ProductMinPrice] decimal(18,4) NULL,
    [ProductOrderWarn] bit NULL,
    [ProductPackagingID] int NULL,
    [ProductPLUCode] nvarchar(255) NULL,
    [ProductPrice] decimal(18,4) NULL,
    [ProductReplacementCode1] nvarchar(255) NULL,
    [ProductReplacementCode2] nvarchar(255) NULL,
    [ProductTax] bit NULL,
    [ProductTypeID] int NULL,
    [ProductTypeOrder] nvarchar(255) NULL,
    [ProductUnit] nvarchar(255) NULL,
    [ProductWebDescription] nvarchar(255) NULL,
    [ProductWeight] decimal(18,4) NULL,
    [ProductWeightBased] bit NULL,
    [SpecieCode] smallint NULL,
    [UnitOfMeasureID] int NULL
)

CREATE TABLE [ProductArea] (
    [ProductAreaID] int IDENTITY PRIMARY KEY,
    [ProductAreaActive] bit NULL,
    [ProductAreaDescription] nvarchar(255) NULL
)

CREATE TABLE [ProductException] (
    [ProductExceptionID] int IDENTITY PRIMARY KEY,
    [CompanyID] int NULL,
    [ExceptionActive] bit NULL,
    [ExceptionDateRequired] bit NULL,
    [ExceptionEndDate] datetime NULL,
    [ExceptionPrice] decimal(18,4) NULL,
    [ExceptionStartDate] datetime NULL,
    [ProductID] int NULL
)

CREATE TABLE [ProductGroup] (
    [ProductGroupID] int IDENTITY PRIMARY KEY,
    [ProductGroupActive] bit NULL,
    [ProductGroupDescription] nvarchar(255) NULL
)

CREATE TABLE [ProductLocation] (
    [ProductLocationID] int IDENTITY PRIMARY KEY,
    [ProductLocationActive] bit NULL,
    [ProductLocationDescription] nvarchar(255) NULL
)

CREATE TABLE [ProductPackaging] (
    [ProductPackagingID] int IDENTITY PRIMARY KEY,
    [ProductPackaging] nvarchar(255) NULL
)

CREATE TABLE [ProductType] (
    [ProductTypeID] int IDENTITY PRIMARY KEY,
    [ProductType] nvarchar(255) NULL,
    [ProductTypeInActive] bit NULL
)

CREATE TABLE [Specials] (
    [SpecialID] int IDENTITY PRIMARY KEY,
    [SpecialActive] bit NULL,
    [SpecialAllLevels] bit NULL,
    [SpecialEndDate] datetime NULL,
    [SpecialStartDate] datetime NULL
)

CREATE TABLE [SpecialsCompany] (
    [CompanyID] int NULL,
    [SpecialID] int NULL
)

CREATE TABLE [SpecialsProducts] (
    [ProductID] int NULL,
    [SpecialID] int NULL,
    [SpecialPrice] decimal(18,4) NULL
)

CREATE TABLE [Specie] (
    [SpecieCode] smallint NULL,
    [SpecieDescription] nvarchar(255) NULL
)

CREATE TABLE [State] (
    [StateID] int IDENTITY PRIMARY KEY,
    [StateName] nvarchar(255) NULL
)

CREATE TABLE [Suburb] (
    [SuburbID] int IDENTITY PRIMARY KEY,
    [SuburbName] nvarchar(255) NULL,
    [SuburbPostcode] nvarchar(255) NULL,
    [SuburbState] nvarchar(255) NULL
)

CREATE TABLE [xAbbreviatedType] (
    [AbbreviatedTypeID] int IDENTITY PRIMARY KEY,
    [AbbreviatedString] nvarchar(255) NULL,
    [FullString] nvarchar(255) NULL
)

CREATE TABLE [xCompanyInvoice] (
    [CompanyID] int NULL,
    [CompanyInvoiceName] nvarchar(255) NULL
)
