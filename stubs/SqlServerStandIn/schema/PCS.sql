-- Schema of the site's PCS database for the SQL Server stand-in: the tables and columns the jobs read and
-- write that no plug-in declares in its own PCSDatabase.xml (those the PCS service stand-in creates).
-- Run by the stand-in each time it starts; what already exists is passed over.

CREATE TABLE [Config] (
    [fldConfigKey] nvarchar(100) NOT NULL PRIMARY KEY,
    [fldConfigValue] nvarchar(max) NULL
)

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
