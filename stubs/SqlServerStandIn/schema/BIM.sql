-- Schema of the plant's business information database that part 006's WMS tasks read (PCS Config key
-- BIMConnectionString names it), for the SQL Server stand-in. The site's two views are tables of the same
-- names and columns here, their plainest working form.

CREATE TABLE [vw_Lot_Assay_Data] (
    [Sample Ref] nvarchar(50) NULL,
    [StockLotNumber] nvarchar(50) NULL,
    [Tonnes] decimal(18,4) NULL,
    [BWIP StockCode] nvarchar(50) NULL,
    [LIMSDeterminedFGStockCode] nvarchar(50) NULL,
    [Transaction Date] datetime NULL,
    [LotNumberStatus] nvarchar(50) NULL,
    [Date Sample Received From LIMS] datetime NULL,
    [ProductionDate] date NULL,
    [ProductionTime] time NULL,
    [FC] decimal(18,4) NULL,
    [Sales Order] nvarchar(50) NULL,
    [Pline-8 Date Entered] datetime NULL,
    [BFGStockCode] nvarchar(50) NULL,
    [BaggingLine] nvarchar(50) NULL
)

CREATE TABLE [vw_Sales_Orders] (
    [Sales Order] nvarchar(50) NULL,
    [Line Number] decimal(18,0) NULL,
    [Product] nvarchar(50) NULL,
    [Order Date] datetime NULL,
    [Actual Delivery Date] datetime NULL,
    [Deliver Date] datetime NULL,
    [Ordered Qty] decimal(18,4) NULL,
    [Despatched Qty] decimal(18,4) NULL,
    [Status] nvarchar(50) NULL,
    [Hold Reason] nvarchar(100) NULL,
    [Comments] nvarchar(max) NULL
)
