-- Schema of the warehouse management database that part 006's WMS tasks write to (PCS Config key
-- SQLConnectionSMS names it), for the SQL Server stand-in: the tables and columns those tasks' SQL uses.
-- The stand-in runs it the first time it opens a database of this name; a table that already exists is passed over.

CREATE TABLE [Config] (
    [ConfigKey] nvarchar(100) NOT NULL,
    [ConfigValue] nvarchar(max) NULL,
    [ConfigMachine] nvarchar(100) NULL
)

CREATE TABLE [Warehouse] (
    [WarehouseID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID(),
    [WarehouseName] nvarchar(50) NULL
)

CREATE TABLE [Location] (
    [LocationID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID(),
    [AisleNumber] int NULL,
    [RowNumber] int NULL,
    [ShelfNumber] int NULL,
    [WarehouseID] uniqueidentifier NULL
)

CREATE TABLE [Status] (
    [StatusID] uniqueidentifier NOT NULL PRIMARY KEY,
    [StatusDescription] nvarchar(100) NULL
)

CREATE TABLE [SampleState] (
    [SampleStateID] uniqueidentifier NOT NULL PRIMARY KEY,
    [SampleStateDescription] nvarchar(100) NULL
)

CREATE TABLE [Sample] (
    [SampleGuid] uniqueidentifier NOT NULL PRIMARY KEY,
    [SampleCode] nvarchar(50) NULL,
    [SampleDate] datetime NULL,
    [SampleDescription] nvarchar(100) NULL,
    [SampleStateID] uniqueidentifier NULL,
    [SampleCreated] datetime NULL
)

CREATE TABLE [Bag] (
    [BagGuid] uniqueidentifier NOT NULL PRIMARY KEY,
    [BagID] nvarchar(50) NULL,
    [SampleGuid] uniqueidentifier NULL,
    [ProductCode] nvarchar(50) NULL,
    [BagWeight] decimal(18,4) NULL,
    [LocationID] uniqueidentifier NULL,
    [LoadingDetailID] uniqueidentifier NULL,
    [TruckID] uniqueidentifier NULL,
    [OrderDetailID] uniqueidentifier NULL,
    [StatusID] uniqueidentifier NULL,
    [BagNote] nvarchar(max) NULL,
    [TrailerID] uniqueidentifier NULL,
    [IsManuallyCreated] bit NULL,
    [BagFC] decimal(18,4) NULL,
    [BagLoadingDatetime] datetime NULL,
    [BagLoadingEmployeeID] uniqueidentifier NULL,
    [BagPickingDatetime] datetime NULL,
    [BagPickingEmployeeID] uniqueidentifier NULL,
    [BagProducedDate] datetime NULL,
    [BagPline8DateEntered] datetime NULL,
    [BaggingLine] nvarchar(50) NULL,
    [IsMisclassified] bit NULL
)

CREATE TABLE [BaggingLines] (
    [BaggingLine] nvarchar(50) NULL,
    [ProductCode] nvarchar(50) NULL
)

CREATE TABLE [Customer] (
    [CustomerID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID(),
    [CustomerName] nvarchar(100) NULL
)

CREATE TABLE [Order] (
    [OrderGuid] uniqueidentifier NOT NULL PRIMARY KEY,
    [OrderID] nvarchar(50) NULL,
    [CustomerID] uniqueidentifier NULL,
    [OrderDate] datetime NULL,
    [OrderDeliveryDate] datetime NULL,
    [OrderActualDeliveryDate] datetime NULL,
    [OrderedQty] decimal(18,4) NULL,
    [DispatchedQty] decimal(18,4) NULL,
    [DispatchedWeight] decimal(18,4) NULL,
    [StatusID] uniqueidentifier NULL,
    [OrderGrade] nvarchar(50) NULL,
    [OrderColor] nvarchar(50) NULL,
    [OrderPickPriority] int NULL,
    [OrderLoadPriority] int NULL,
    [OrderComment] nvarchar(max) NULL,
    [OrderCOONumber] nvarchar(50) NULL
)

CREATE TABLE [OrderDetail] (
    [OrderDetailID] uniqueidentifier NOT NULL PRIMARY KEY,
    [OrderID] uniqueidentifier NULL,
    [ProductCode] nvarchar(50) NULL,
    [OrderLineNumber] int NULL,
    [OrderedQty] decimal(18,4) NULL,
    [PickedQty] decimal(18,4) NULL,
    [StatusID] uniqueidentifier NULL,
    [OrderDetailGrade] decimal(18,4) NULL
)

CREATE TABLE [Employee] (
    [EmployeeUserCode] nvarchar(50) NULL,
    [EmployeeFirstName] nvarchar(50) NULL,
    [EmployeeLastName] nvarchar(50) NULL
)

CREATE TABLE [Journal] (
    [JournalID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID(),
    [JournalType] nvarchar(50) NULL,
    [RecordID] nvarchar(50) NULL,
    [JournalDate] datetime NULL,
    [JournalOperatorCode] nvarchar(50) NULL,
    [GroupingID] uniqueidentifier NULL,
    [LocationFromID] uniqueidentifier NULL,
    [LocationToID] uniqueidentifier NULL,
    [SampleSubmissionSent] bit NULL
)

CREATE TABLE [LoadingDetail] (
    [LoadingDetailID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID()
)

CREATE TABLE [Truck] (
    [TruckID] uniqueidentifier NOT NULL PRIMARY KEY DEFAULT NEWID()
)
