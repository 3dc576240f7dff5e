-- Schema of the accounting system's database that part 006's "SMS ArrowTencia Import Data" reads (SMS Config key
-- SQLConnectionArrowTencia names it), for the SQL Server stand-in: the creditor, debtor and stock tables and the
-- columns its supplier, customer and product syncs select.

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

CREATE TABLE [DRS_MASTER] (
    [CUSTOMER_CODE] nvarchar(20) NOT NULL,
    [COMPANY_CODE] nvarchar(20) NOT NULL,
    [CUSTOMER_NAME] nvarchar(100) NULL,
    [ADDRESS_1] nvarchar(100) NULL,
    [ADDRESS_2] nvarchar(100) NULL,
    [ADDRESS_3] nvarchar(100) NULL,
    [ADDRESS_4] nvarchar(100) NULL,
    [POSTCODE] nvarchar(10) NULL,
    [DELIVERY_NAME] nvarchar(100) NULL,
    [DELIVERY_ADDRESS_1] nvarchar(100) NULL,
    [DELIVERY_ADDRESS_2] nvarchar(100) NULL,
    [DELIVERY_ADDRESS_3] nvarchar(100) NULL,
    [DELIVERY_ADDRESS_4] nvarchar(100) NULL,
    [DELIVERY_POSTCODE] nvarchar(10) NULL,
    [GENERAL_CONTACT] nvarchar(100) NULL,
    [GENERAL_PHONE_NBR] nvarchar(50) NULL,
    [GENERAL_MOBILE_NBR] nvarchar(50) NULL,
    [ABN_VAT_NBR] nvarchar(50) NULL,
    [INACTIVE_FLAG] nvarchar(1) NULL,
    [AREA_CODE] nvarchar(20) NULL,
    [USER_FIELD_3] nvarchar(50) NULL,
    [USER_FIELD_4] nvarchar(50) NULL,
    [USER_FIELD_10] nvarchar(255) NULL,
    [PAYMENT_TERMS] nvarchar(20) NULL,
    [PAYMENT_DAYS] int NULL
)

CREATE TABLE [DRS_EMAIL_INVOICE] (
    [CUSTOMER_CODE] nvarchar(20) NOT NULL,
    [FORM_CODE] nvarchar(1) NULL,
    [EMAIL_ADDRESS] nvarchar(100) NULL
)

CREATE TABLE [STK_MASTER] (
    [UNIQUE_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [STOCK_CODE] nvarchar(30) NOT NULL,
    [COMPANY_CODE] nvarchar(20) NOT NULL,
    [STOCK_DESCRIPTION_1] nvarchar(100) NULL,
    [STOCK_DESCRIPTION_2] nvarchar(100) NULL,
    [SELL_PRICE_1] decimal(18,4) NULL,
    [SELL_PRICE_2] decimal(18,4) NULL,
    [SELL_PRICE_3] decimal(18,4) NULL,
    [SELL_PRICE_4] decimal(18,4) NULL,
    [SELL_PRICE_5] decimal(18,4) NULL,
    [SELL_PRICE_6] decimal(18,4) NULL,
    [LAST_COST] decimal(18,4) NULL,
    [UNIT_OF_MEASURE] nvarchar(10) NULL,
    [USER_FIELD_1] nvarchar(50) NULL,
    [SUB_CATEGORY] nvarchar(20) NULL,
    [SALES_TAX_TYPE] nvarchar(1) NULL
)

CREATE TABLE [STK_SUBCAT_NAMES] (
    [SUB_CATEGORY] nvarchar(20) NOT NULL,
    [COMPANY_CODE] nvarchar(20) NOT NULL,
    [DESCRIPTION] nvarchar(100) NULL
)
