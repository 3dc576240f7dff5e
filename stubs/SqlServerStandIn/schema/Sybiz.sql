-- Schema of the accounting system's database that part 006's Sybiz tasks read and write (PCS Config keys
-- ConnectionStringSybiz and ConnectionStringSybizTransfer name it), for the SQL Server stand-in: the tables and
-- columns of its ic (inventory), cr (creditors), DR (debtors), sy (users) and ABS (import) schemas that the Sybiz jobs read
-- and write. Its "Expanded" views are plain tables of the same names and columns here, their plainest working form.

CREATE SCHEMA ic

CREATE SCHEMA ABS

CREATE SCHEMA cr

CREATE SCHEMA sy

CREATE TABLE ic.Location (
    [LocationId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NULL,
    [Description] nvarchar(100) NULL,
    [IsActive] bit NULL,
    [LastModifiedOn] datetime NULL
)

CREATE TABLE ic.Product (
    [ProductId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NULL,
    [Description] nvarchar(100) NOT NULL DEFAULT '',
    [IsActive] bit NULL,
    [LastModifiedOn] datetime NOT NULL DEFAULT GETDATE(),
    [IsSerialTracked] bit NOT NULL DEFAULT 0,
    [ExtendedDescription] nvarchar(255) NOT NULL DEFAULT '',
    [SortCodeId] int NULL,
    [ProductGroupId] int NOT NULL DEFAULT 0,
    [CostingMethodId] int NULL,
    [Remarks] nvarchar(255) NULL,
    [LastCost] money NOT NULL DEFAULT 0,
    [StandardCost] money NULL,
    [SalesTaxCodeId] int NULL,
    [PurchasesTaxCodeId] int NULL,
    [Notes] nvarchar(max) NULL,
    [SalesNotes] nvarchar(max) NULL,
    [CreatedOn] datetime NULL
)

CREATE TABLE ic.ProductGroup (
    [ProductGroupId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NULL,
    [Description] nvarchar(100) NULL,
    [IsActive] bit NULL,
    [CreatedOn] datetime NULL,
    [LastModifiedOn] datetime NULL
)

CREATE TABLE ic.ProductBarcode (
    [ProductBarcodeId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductId] int NOT NULL,
    [Barcode] nvarchar(50) NULL,
    [LocationId] int NULL,
    [UnitOfMeasureId] int NULL
)

-- The quantity of each product at each location.
CREATE TABLE ic.ProductBalance (
    [ProductId] int NOT NULL,
    [LocationId] int NOT NULL,
    [Quantity] money NULL,
    [QuantityHeld] money NULL
)

CREATE TABLE ic.ProductLocation (
    [ProductId] int NOT NULL,
    [LocationId] int NOT NULL,
    [BinNo] nvarchar(50) NULL
)

CREATE TABLE ic.SerialNumber (
    [SerialNumberId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SerialNumber] nvarchar(50) NULL,
    [SourceProductId] int NULL,
    [SourceLocationId] int NULL,
    [IsAvailable] bit NULL,
    [LastModifiedOn] datetime NULL
)

CREATE TABLE ic.PriceScale (
    [PriceScaleId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(100) NULL
)

CREATE TABLE ic.ProductPrice (
    [ProductPriceId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductId] int NOT NULL,
    [PriceScaleId] int NOT NULL,
    [Price] money NULL,
    [TaxCodeId] int NULL,
    [LastModifiedOn] datetime NULL
)

CREATE TABLE cr.Supplier (
    [SupplierId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NULL,
    [Name] nvarchar(100) NULL,
    [LastModifiedOn] datetime NULL,
    [IsActive] bit NULL,
    [TaxNumber] nvarchar(50) NULL,
    [Website] nvarchar(100) NULL,
    [Notes] nvarchar(max) NULL,
    [Telephone1] nvarchar(50) NULL,
    [Fax] nvarchar(50) NULL,
    [Email] nvarchar(100) NULL
)

CREATE TABLE cr.PurchaseOrderExpanded (
    [PurchaseOrderId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderNumber] nvarchar(50) NULL,
    [SupplierId] int NULL,
    [InvoiceSupplierId] int NULL,
    [OrderSupplierId] int NULL,
    [TransactionDate] datetime NULL,
    [DeliveryDate] datetime NULL,
    [Reference] nvarchar(100) NULL,
    [LocationCode] nvarchar(50) NULL,
    [LocationDescription] nvarchar(100) NULL,
    [Notes] nvarchar(max) NULL,
    [Total] money NULL,
    [CreatedBy] int NULL,
    [CreatedOn] datetime NULL,
    [LastModifiedOn] datetime NULL,
    [SourceSalesOrderNumber] nvarchar(50) NULL
)

CREATE TABLE cr.PurchaseOrderLineExpanded (
    [PurchaseOrderLineId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderId] int NOT NULL,
    [LineNo] int NULL,
    [ProductId] int NULL,
    [ProductCode] nvarchar(50) NULL,
    [Description] nvarchar(100) NULL,
    [LocationCode] nvarchar(50) NULL,
    [LocationDescription] nvarchar(100) NULL,
    [QuantityOrdered] money NULL,
    [QuantityDelivered] money NULL,
    [QuantityInvoiced] money NULL,
    [UnitCost] money NULL,
    [UnitCostIncl] money NULL,
    [Tax] money NULL,
    [Total] money NULL,
    [IsLineOutstanding] bit NULL,
    [LastModifiedOn] datetime NULL
)

CREATE TABLE ABS.Stocktake (
    [StocktakeId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(100) NULL,
    [CountedOn] date NULL,
    [LocationId] int NULL,
    [IsSynced] bit NULL
)

CREATE TABLE ABS.StocktakeLine (
    [StocktakeLineId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StocktakeId] int NULL,
    [ProductId] int NULL,
    [Quantity] money NULL,
    [SerialNumbers] nvarchar(max) NULL
)

-- The deliveries and transfers that the exports hand to the accounting system.
CREATE TABLE ABS.PurchaseDelivery (
    [PurchaseDeliveryId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SupplierId] int NULL,
    [Reference] nvarchar(100) NULL,
    [TransactionDate] datetime NULL,
    [DeliveryDate] datetime NULL,
    [IsSynced] bit NULL,
    [SourceSalesOrderNumber] nvarchar(50) NULL,
    [LocationId] int NULL
)

CREATE TABLE ABS.PurchaseDeliveryLine (
    [PurchaseDeliveryLineId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseDeliveryId] int NULL,
    [SourceOrderId] int NULL,
    [SourceOrderLineId] int NULL,
    [ProductId] int NULL,
    [QuantityDeliver] money NULL,
    [SerialNumbers] nvarchar(max) NULL
)

CREATE TABLE ABS.SalesDelivery (
    [SalesDeliveryId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerId] int NULL,
    [Reference] nvarchar(100) NULL,
    [TransactionDate] datetime NULL,
    [DeliveryDate] datetime NULL,
    [IsSynced] bit NULL
)

CREATE TABLE ABS.SalesDeliveryLine (
    [SalesDeliveryLineId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesDeliveryId] int NULL,
    [SourceOrderId] int NULL,
    [SourceOrderLineId] int NULL,
    [ProductId] int NULL,
    [QuantityDeliver] money NULL,
    [SerialNumbers] nvarchar(max) NULL
)

CREATE TABLE ABS.Transfer (
    [TransferId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(100) NULL,
    [TransactionDate] date NULL,
    [IsSynced] bit NULL
)

CREATE TABLE ABS.TransferLine (
    [TransferLineId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TransferId] int NULL,
    [ProductId] int NULL,
    [FromLocation] int NULL,
    [ToLocation] int NULL,
    [Quantity] money NULL,
    [SerialNumbers] nvarchar(max) NULL,
    [SourceSalesOrderNumber] nvarchar(50) NULL
)

-- The customer and sales order views that "Sybiz Import SMS Data" and "Sybiz Export Data" read.
CREATE SCHEMA DR

CREATE TABLE DR.CustomerExpanded (
    [CustomerId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NULL,
    [Name] nvarchar(100) NULL,
    [TradingName] nvarchar(100) NULL,
    [PhysicalStreet] nvarchar(100) NULL,
    [PhysicalSuburb] nvarchar(50) NULL,
    [PhysicalState] nvarchar(50) NULL,
    [PhysicalPostCode] nvarchar(10) NULL,
    [PostalStreet] nvarchar(100) NULL,
    [PostalSuburb] nvarchar(50) NULL,
    [PostalState] nvarchar(50) NULL,
    [PostalPostCode] nvarchar(10) NULL,
    [Telephone1] nvarchar(50) NULL,
    [Email] nvarchar(100) NULL,
    [Fax] nvarchar(50) NULL,
    [Website] nvarchar(100) NULL,
    [IsActive] bit NULL,
    [CreatedOn] datetime NULL,
    [LastModifiedOn] datetime NULL
)

CREATE TABLE DR.SalesOrderExpanded (
    [SalesOrderId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesOrderNumber] nvarchar(50) NULL,
    [OrderCustomerId] int NULL,
    [DeliveryCustomerId] int NULL,
    [InvoiceCustomerCode] nvarchar(50) NULL,
    [OrderCustomerCode] nvarchar(50) NULL,
    [Reference] nvarchar(100) NULL,
    [OrderCustomerName] nvarchar(100) NULL,
    [TransactionDate] datetime NULL,
    [DeliveryDate] datetime NULL,
    [DeliveryInstructions] nvarchar(max) NULL
)

CREATE TABLE DR.SalesOrderLineExpanded (
    [SalesOrderLineId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesOrderId] int NOT NULL,
    [ProductId] int NULL,
    [ProductCode] nvarchar(50) NULL,
    [ProductDescription] nvarchar(100) NULL,
    [LineNo] int NULL,
    [QuantityToBePicked] money NULL,
    [QuantityBackOrderedIncludingSaved] money NULL,
    [UnitCharge] money NULL,
    [UnitOfMeasureCode] nvarchar(20) NULL,
    [LocationDescription] nvarchar(100) NULL,
    [SourceLocationDescription] nvarchar(100) NULL
)

-- The accounting system's users, that the employee script reads.
CREATE TABLE sy.Users (
    [UserId] int NOT NULL PRIMARY KEY,
    [UserName] nvarchar(100) NULL,
    [IsActive] bit NULL
)
