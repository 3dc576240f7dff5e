-- Schema of the site's PCS database for the SQL Server stand-in: the tables and columns that the jobs read and
-- write and that no plug-in declares in its own PCSDatabase.xml (the PCS service stand-in creates those), and
-- the columns that part 006, which has no schema resource, uses on tables that other plug-ins declare.
-- The stand-in runs it each time it starts; a table that already exists is passed over.

-- The PCS service's and the plug-ins' settings, one value a key.
CREATE TABLE [Config] (
    [fldConfigKey] nvarchar(100) NOT NULL PRIMARY KEY,
    [fldConfigValue] nvarchar(max) NULL,
    [ConfigDescription] nvarchar(max) NULL
)

-- Part 004: the reports that the report scheduler runs, and their parameters.
CREATE TABLE [ReportDefinition] (
    [ReportDefinitionID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID(),
    [ReportDefinitionDatabase] nvarchar(10) NULL,
    [ReportDefinitionCategory] nvarchar(100) NULL,
    [ReportDefinitionName] nvarchar(100) NULL,
    [ReportDefinitionSql] nvarchar(max) NULL,
    [ReportDefinitionReport] nvarchar(max) NULL,
    [ReportDefinitionActive] bit NOT NULL DEFAULT 1
)

CREATE TABLE [ReportDefinitionParam] (
    [ReportDefinitionParamID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID(),
    [ReportDefinitionID] uniqueidentifier NOT NULL,
    [ReportDefinitionParamOrder] int NOT NULL,
    [ReportDefinitionParamName] nvarchar(100) NULL,
    [ReportDefinitionParamDataType] nvarchar(50) NULL,
    [ReportDefinitionParamLabel] nvarchar(100) NULL,
    [ReportDefinitionParamRequired] bit NOT NULL DEFAULT 0
)

-- Part 006 PlantControlSystem: purchase orders and their lines (EDI, CyreBex and Sybiz).
CREATE TABLE [Order] (
    [OrderID] uniqueidentifier NOT NULL PRIMARY KEY,
    [OrderDate] datetime NULL,
    [OrderRequiredDate] datetime NULL,
    [OrderReceivedDate] datetime NULL,
    [OperatorCode] decimal(18,4) NULL,
    [OrderIsCompleted] bit NULL,
    [OrderNote] nvarchar(max) NULL,
    [OrderIsExported] bit NULL,
    [OrderIsLocked] bit NULL,
    [OrderLockDatetime] datetime NULL,
    [OrderIsInactive] bit NULL,
    [SupplierCode] nvarchar(50) NULL,
    [OrderNumber] nvarchar(50) NULL,
    [OrderInvoiceNumber] nvarchar(50) NULL,
    [OrderBillTo] nvarchar(255) NULL,
    [OrderShipTo] nvarchar(255) NULL,
    [OrderShippingCost] decimal(18,4) NULL,
    [OrderOtherCost] decimal(18,4) NULL,
    [OrderInternalNote] nvarchar(max) NULL,
    [OrderShipTo1] nvarchar(255) NULL,
    [OrderShipTo2] nvarchar(255) NULL,
    [OrderShipTo3] nvarchar(255) NULL,
    [OrderIsCollect] bit NULL,
    [OrderTemperature] decimal(18,4) NULL,
    [OrderIsCredit] bit NULL,
    [OrderParentID] uniqueidentifier NULL,
    [OrderIsHalal] bit NULL,
    [OrderBatchDescription] nvarchar(255) NULL,
    [OrderBatchComment] nvarchar(max) NULL
)

CREATE TABLE [OrderDetail] (
    [OrderDetailID] uniqueidentifier NOT NULL PRIMARY KEY,
    [OrderID] uniqueidentifier NOT NULL,
    [ProductCode] nvarchar(50) NULL,
    [OrderDetailsUnitPrice] decimal(18,4) NULL,
    [OrderDetailsQTYReceived] decimal(18,4) NULL,
    [OrderDetailsItemNote] nvarchar(max) NULL,
    [OrderDetailsQTYWeightReceived] decimal(18,4) NULL,
    [OrderDetailsQTY] decimal(18,4) NULL,
    [OrderDetailsItemType] nvarchar(50) NULL,
    [OrderDetailsItemWeightBase] bit NULL,
    [OrderDetailsItemPicked] bit NULL,
    [OrderDetailsItemTax] bit NULL,
    [OrderDetailDate] datetime NULL,
    [OrderDetailComplete] bit NULL,
    [OrderDetailCommitted] bit NULL,
    [OrderDetailIsAveCalc] bit NULL,
    [OrderDetailEstUnit] decimal(18,4) NULL,
    [OrderDetailUpdatePrice] bit NULL,
    [ExternalLineNumber] nvarchar(50) NULL,
    [SaleOrderID] int NULL DEFAULT 0
)

CREATE TABLE [Supplier] (
    [fldSupplierCode] nvarchar(50) NOT NULL PRIMARY KEY,
    [fldSupplierName] nvarchar(255) NULL,
    [fldSupplierAddress] nvarchar(255) NULL,
    [fldSupplierCity] nvarchar(100) NULL,
    [fldSupplierPostCode] nvarchar(20) NULL,
    [fldSupplierTel] nvarchar(50) NULL,
    [fldSupplierFax] nvarchar(50) NULL,
    [fldSupplierEmail] nvarchar(255) NULL,
    [fldSupplierWeb] nvarchar(255) NULL,
    [fldSupplierABN] nvarchar(50) NULL,
    [fldSupplierContact1] nvarchar(100) NULL,
    [fldSupplierContact2] nvarchar(100) NULL,
    [fldSupplierActive] bit NULL,
    [fldSupplierState] nvarchar(50) NULL,
    [fldSupplierTerms] nvarchar(100) NULL,
    [fldSupplierExcludeExport] bit NULL,
    [fldSupplierRefID] int NULL
)

-- Part 006 PlantControlSystem: stock-take lines, stock moves between locations, and transfers (Sybiz).
CREATE TABLE [StockTake] (
    [fldStockTakeID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldStockTakeDate] datetime NULL,
    [fldStockTakeProductDescription] nvarchar(255) NULL,
    [fldStockTakeProductPackage] nvarchar(50) NULL,
    [fldStockTakeProductWeight] decimal(18,4) NULL,
    [fldStockTakeProductQty] decimal(18,4) NULL,
    [fldStockTakeProductCode] nvarchar(50) NULL,
    [fldStockTakeProductBarCode] nvarchar(100) NULL,
    [fldStockTakeGrade] nvarchar(50) NULL,
    [fldStockTakeBBD] datetime NULL,
    [fldStockTakeEAN] bigint NULL,
    [fldStockTakeProductPrice] decimal(18,4) NULL,
    [fldStockTakeProductType] nvarchar(50) NULL,
    [fldStockTakeProductQtyCurrent] decimal(18,4) NULL,
    [fldStockTakeProductWeightCurrent] decimal(18,4) NULL,
    [fldStockTakeProductSpecie] nvarchar(50) NULL,
    [fldStockTakeSerial] nvarchar(50) NULL,
    [fldStockTakeLocationID] bigint NULL,
    [StockTakeScannedCode] nvarchar(100) NULL,
    [StockTakeNote] nvarchar(max) NULL,
    [StocktakeCommit] bit NULL,
    [StocktakeCommitDateTime] datetime NULL
)

CREATE TABLE [StockTransfer] (
    [StockTransferID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID(),
    [StockTransferDate] datetime NULL,
    [fldTransactionID] bigint NULL,
    [fldStockTakeLocationID] bigint NULL,
    [FromPalletLocationID] bigint NULL,
    [StockTransferType] int NULL,
    [PalletID] bigint NULL,
    [GroupingID] uniqueidentifier NULL,
    [fldOperatorCode] smallint NULL,
    [StockTransferComplete] bit NULL,
    [TransferID] uniqueidentifier NULL
)

CREATE TABLE [Transfer] (
    [TransferID] uniqueidentifier NOT NULL PRIMARY KEY,
    [TransferDate] datetime NULL,
    [ProductCode] nvarchar(50) NULL,
    [SalesOrderNumber] nvarchar(50) NULL,
    [TransferFromLocation] nvarchar(100) NULL,
    [TransferToLocation] nvarchar(100) NULL,
    [TransferRequestQty] decimal(18,4) NULL,
    [TransferPickedQty] decimal(18,4) NULL,
    [TransferExportedQty] decimal(18,4) NULL,
    [TransferCompleted] bit NULL,
    [TransferExported] bit NULL
)

-- Part 006 PlantControlSystem: product look-ups beside the Product table.
CREATE TABLE [ProductBarcodes] (
    [fldProductCode] nvarchar(50) NULL,
    [fldProductAltBarcodes] nvarchar(100) NULL,
    [fldProductAltSupplier] nvarchar(100) NULL,
    [fldProductAltSupplierCode] nvarchar(100) NULL
)

CREATE TABLE [ProductCategory] (
    [fldProductCategoryID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldProductCategoryDescription] nvarchar(100) NULL,
    [fldProductCategoryActive] bit NULL
)

CREATE TABLE [ProductRetail] (
    [fldProductRetailCompanyID] int NULL,
    [fldProductRetailLevel] decimal(18,4) NULL
)

CREATE TABLE [xExpiryTemplate] (
    [ExpiryTemplateIsFresh] bit NULL,
    [ExpiryTemplatePackage] nvarchar(50) NULL,
    [ExpiryTemplateOffset] int NULL
)

CREATE TABLE [ElectronicShelfLabel] (
    [TagNumber] nvarchar(50) NOT NULL PRIMARY KEY,
    [ProductCode] nvarchar(50) NULL,
    [Active] bit NULL
)

-- Part 006 (no schema resource of its own): its columns on the tables that plug-ins declare.
CREATE TABLE [Product] (
    [fldProductCode] nvarchar(255) NOT NULL PRIMARY KEY,
    [fldProductFixWeight] decimal(18,4) NULL,
    [fldProductMinWeight] decimal(18,4) NULL,
    [fldProductMaxWeight] decimal(18,4) NULL,
    [fldProductMSAGrade] smallint NULL,
    [fldProductHungStyle] nvarchar(255) NULL,
    [fldMSAGrillGradeID] bigint NULL,
    [fldMSACornGradeID] bigint NULL,
    [fldMSARoastGradeID] bigint NULL,
    [fldMSAStirFryGradeID] bigint NULL,
    [fldMSASlowCookGradeID] bigint NULL,
    [fldMSAThinSliceGradeID] bigint NULL,
    [fldProductTareWeight] decimal(18,4) NULL,
    [fldProductPackage] nvarchar(255) NULL,
    [fldProductPieces] int NULL,
    [fldProductTriger] bit NULL,
    [fldProductCounter] bit NULL,
    [fldProductPicked] int NULL,
    [fldProductNonInventory] bit NULL,
    [fldProductPackets] decimal(18,4) NULL,
    [fldProductPacked] decimal(18,4) NULL,
    [fldProductCategoryID] bigint NULL,
    [fldMSAShabuShabuGradeID] bigint NULL,
    [fldMSAYakinikuGradeID] bigint NULL,
    [fldProductExport] bit NULL,
    [fldProductWarningDays] int NULL,
    [fldPriceRetailPrice10] decimal(18,4) NULL,
    [fldPriceRetailPrice9] decimal(18,4) NULL,
    [fldPriceRetailPrice8] decimal(18,4) NULL,
    [fldPriceRetailPrice7] decimal(18,4) NULL,
    [fldProductPiecesDependent] bit NULL,
    [fldProductRetailReadyFixWeight] decimal(18,4) NULL,
    [fldProductPickedTargetWeight] decimal(18,4) NULL,
    [fldProductPickedTarget] int NULL,
    [fldProductRetailReadyPackage] nvarchar(255) NULL,
    [fldPriceRetailPrice6] decimal(18,4) NULL,
    [fldPriceRetailPrice5] decimal(18,4) NULL,
    [fldPriceRetailPrice4] decimal(18,4) NULL,
    [fldPriceRetailPrice3] decimal(18,4) NULL,
    [fldPriceRetailPrice2] decimal(18,4) NULL,
    [fldPriceRetailPrice1] decimal(18,4) NULL,
    [ProductIsSynch] bit NULL
)

CREATE TABLE [Operator] (
    [fldOperatorCode] smallint NOT NULL PRIMARY KEY,
    [fldOperatorPassword] nvarchar(255) NULL,
    [fldOperatorMaster] bit NULL,
    [fldOperatorActive] bit NULL,
    [fldOperatorDomainUser] nvarchar(255) NULL,
    [fldOperatorMSAGraderCode] nvarchar(255) NULL,
    [OperatorPreviledge] uniqueidentifier NULL
)

CREATE TABLE [Package] (
    [fldPackageCode] nvarchar(255) NOT NULL PRIMARY KEY,
    [fldPackageActive] bit NULL,
    [fldPackageButtonSet] smallint NULL,
    [fldPackageTare] money NULL
)

-- Each product's location: "Stock" for new Sybiz products, the Sybiz bin numbers ("Sybiz Import Product Data").
CREATE TABLE [ProductLocation] (
    [fldProductLocationID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldProductLocationDescription] nvarchar(255) NULL,
    [fldProductLocationActive] bit NULL,
    [fldProductCode] nvarchar(255) NULL,
    [fldPalletLocationID] bigint NULL,
    [BinNo] nvarchar(50) NULL
)

CREATE TABLE [PalletLocation] (
    [fldPalletLocationID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldPalletLocationDescription] nvarchar(255) NULL,
    [fldPalletLocationActive] bit NULL,
    [fldPalletLocationLabel] nvarchar(255) NULL
)

-- The Sybiz product groups are the product types (IDENTITY_INSERT keeps the group id).
CREATE TABLE [ProductType] (
    [fldProductTypeID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldProductTypeDescription] nvarchar(255) NULL,
    [fldProductTypeActive] bit NULL,
    [fldProductTypeOrder] int NULL,
    [fldProductTypeIsSubOp] bit NULL,
    [ProductExoGroupID] int NULL
)

CREATE TABLE [Specie] (
    [fldSpecieCode] smallint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [fldSpecieActive] bit NULL,
    [fldSpecieID] bigint NULL
)


-- Part 006's Remote Pallet Sync: the remote sites it reads, and the pallets it copies from them.
CREATE TABLE [xDBSynch] (
    [DBSynchID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID(),
    [DBSynchSiteName] nvarchar(100) NULL,
    [DBSynchURL] nvarchar(500) NULL,
    [DBSynchSupplierCode] nvarchar(50) NULL,
    [DBSynchLastPalletRowVersion] bigint NULL,
    [DBSynchIsActive] bit NULL,
    [DBSynchIsPallet] bit NULL
)

CREATE TABLE [PalletRemote] (
    [PalletRemoteID] uniqueidentifier NOT NULL PRIMARY KEY,
    [PalletRemotePalletID] bigint NOT NULL,
    [PalletRemoteSerial] nvarchar(50) NOT NULL,
    [PalletRemoteProductCode] nvarchar(50) NULL,
    [PalletRemoteDate] datetime NULL,
    [PalletRemoteExpDate] datetime NULL,
    [PalletRemotePieces] int NULL,
    [PalletRemoteWeight] numeric(18,4) NULL,
    [PalletRemoteSupplierCode] nvarchar(50) NULL,
    [PalletRemoteExternalSerial] nvarchar(250) NULL
)
