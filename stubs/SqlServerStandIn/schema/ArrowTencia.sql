-- Schema of the accounting system's database that part 006's "SMS ArrowTencia Import Data" reads (SMS Config key
-- SQLConnectionArrowTencia names it), for the SQL Server stand-in: the creditor table and the columns its supplier
-- sync selects.

CREATE TABLE [CRS_MASTER] (
    [CREDITOR_CODE] nvarchar(20) NOT NULL,
    [COMPANY_CODE] nvarchar(20) NOT NULL,
    [CREDITOR_NAME] nvarchar(100) NULL,
    [ADDRESS_1] nvarchar(100) NULL,
    [ADDRESS_3] nvarchar(100) NULL,
    [ADDRESS_4] nvarchar(100) NULL,
    [POSTCODE] nvarchar(10) NULL,
    [GENERAL_CONTACT] nvarchar(100) NULL,
    [GENERAL_PHONE_NBR] nvarchar(50) NULL,
    [GENERAL_FAX_NBR] nvarchar(50) NULL,
    [GENERAL_EMAIL] nvarchar(100) NULL,
    [ABN_VAT_NBR] nvarchar(50) NULL,
    [DELETE_CREDITOR] nvarchar(1) NULL
)
