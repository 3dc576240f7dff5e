-- Schema of the MYOB EXO accounting database that part 006's "SMS EDI File Exporting" (ediname=MYOBEXO) writes
-- invoices to (SMS Config key MYOBEXOConnectionString names it), for the SQL Server stand-in: the invoice header
-- and line import tables and the columns the export writes; SEQNO is the number that @@IDENTITY gives back.
-- Text lengths: the export cuts each address line to 30 characters itself; the others are cut to these lengths
-- from the catalog (GetFieldLengths).

CREATE TABLE [DR_INVHDR] (
    [SEQNO] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSTTIME] datetime NULL,
    [TRANSDATE] datetime NULL,
    [ACCNO] int NULL,
    [TRANSTYPE] int NULL,
    [INVNO] nvarchar(20) NULL,
    [REF1] nvarchar(20) NULL,
    [REF2] nvarchar(20) NULL,
    [NAME] nvarchar(40) NULL,
    [SUBTOTAL] float NULL,
    [TAXTOTAL] float NULL,
    [TAXINC] char(1) NULL,
    [DUEDATE] datetime NULL,
    [DELIVADDR1] nvarchar(30) NULL,
    [DELIVADDR2] nvarchar(30) NULL,
    [DELIVADDR3] nvarchar(30) NULL,
    [DELIVADDR4] nvarchar(30) NULL,
    [DELIVADDR5] nvarchar(30) NULL,
    [DELIVADDR6] nvarchar(30) NULL,
    [BRANCHNO] int NULL,
    [ORD_REF] nvarchar(20) NULL,
    [CUSTORDERNO] nvarchar(20) NULL,
    [X_VALTATIA_HDR_ID] int NULL,
    [ORDERLINE_NO] int NULL,
    [XX_Imported] datetime NULL
)

CREATE TABLE [DR_INVLINES] (
    [SEQNO] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ACCNO] int NULL,
    [INVNO] nvarchar(20) NULL,
    [HDR_SEQNO] int NULL,
    [STOCKCODE] nvarchar(23) NULL,
    [DESCRIPTION] nvarchar(40) NULL,
    [QUANTITY] float NULL,
    [UNITPRICE] float NULL,
    [UNITPRICE_INCTAX] float NULL,
    [BRANCHNO] int NULL,
    [TAXRATE] float NULL,
    [LINETOTAL_TAX] float NULL,
    [LINETOTAL_INCTAX] float NULL,
    [TRANSDATE] datetime NULL,
    [X_VALTATIA_HDR_ID] int NULL,
    [X_VALTATIA_LINE_ID] int NULL
)
