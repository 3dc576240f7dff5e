-- Schema of the accounting system's database that part 006's Sybiz tasks read and write (PCS Config keys
-- ConnectionStringSybiz and ConnectionStringSybizTransfer name it), for the SQL Server stand-in: the tables and
-- columns of its ic (inventory) and ABS (import) schemas that the stocktake export uses.

CREATE SCHEMA ic

CREATE SCHEMA ABS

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
    [Description] nvarchar(100) NULL,
    [IsActive] bit NULL,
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

-- The customer view that the SMS side's "Sybiz Import SMS Data" reads, in its plainest form: a table.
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
