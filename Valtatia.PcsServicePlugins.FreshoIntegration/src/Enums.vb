''' <summary>
''' Named options for configuring the integration: where company addresses, customer and product
''' identifiers, product categories, order prices and item types come from, plus credit units, file
''' system and version. Every enum is backed by Integer with explicit values counting up from 0, so
''' a stored numeric value keeps its meaning only while these numbers stay unchanged; append new
''' members rather than renumbering existing ones. A variable of any of these types that is never
''' assigned holds 0, which selects the first member.
''' </summary>
Public Enum CompanyAddressSource As Integer
    CompanyAddress = 0
    PostalAddress = 1
End Enum

Public Enum CompanyIdentity As Integer
    CompanyID = 0
    CompanyCode = 1
    CompanyAccountName = 2
End Enum

Public Enum CreditUnit As Integer
    Days = 0
    Weeks = 1
    Months = 2
End Enum

Public Enum CustomerIDSource As Integer
    IntegrationID = 0
    CompanyID = 1
    CompanyCode = 2
    CompanyAccountingCode = 3
End Enum

''' <summary>
''' None is 0, so an unset mapping means no source; the SMS company fields run from 1 to 12 and the
''' two vendor fields take 13 and 14.
''' </summary>
Public Enum CustomerUploadFieldSourceMapping As Integer
    None = 0
    SMSCompanyID = 1
    SMSCompanyCode = 2
    SMSCompanyAccountName = 3
    SMSCompanyGLAcctSales = 4
    SMSCompanyGLAcctCost = 5
    SMSCompanyTruckRunNo = 6
    SMSCompanyName = 7
    SMSCompanyCustomText1 = 8
    SMSCompanyCustomText2 = 9
    SMSCompanyCustomText3 = 10
    SMSCompanyCustomText4 = 11
    SMSCompanyCustomText5 = 12
    SMSVendorName = 13
    SMSVendorNo = 14
End Enum

''' <summary>
''' Declared Friend, like FreshoVersion, so it can be used only inside this assembly, unlike the
''' Public enums here.
''' </summary>
Friend Enum FileSystem As Integer
    SFTP = 0
    Local = 1
End Enum

Friend Enum FreshoVersion As Integer
    Version1 = 0
    Version2 = 1
End Enum

Public Enum OrderDownloadCompanyIdentity As Integer
    CompanyID = 0
    CompanyCode = 1
    CompanyAccountingCode = 2
    CompanyName = 3
End Enum

Public Enum OrderItemTypeSource As Integer
    SMSDefault = 0
    FreshoUnitOfOrder = 1
    FreshoUnit = 2
    StaticValue = 3
End Enum

Public Enum OrderLinePriceSource As Integer
    SmsPrice = 0
    FreshoPrice = 1
End Enum

Public Enum ProductCategorySource As Integer
    Location = 0
    Species = 1
    Group = 2
    Brand = 3
    CustomText1 = 4
    CustomText2 = 5
    CustomText3 = 6
    CustomText4 = 7
    CustomText5 = 8
    Category = 9
End Enum

Public Enum ProductIdentity As Integer
    SMSProductID = 0
    SMSProductPLU = 1
    SMSProductAccountingCode = 2
    PCSProductCode = 3
    PCSProductBarcode = 4
    PCSProductCustCode = 5
    PCSProductAccountingCode = 6
End Enum

Public Enum ProductUnitOfOrderMapping As Integer
    SMSProductAccountingCode = 0
    SMSProductTypeOrder = 1
End Enum

''' <summary>
''' None is the 0 default. Values 1 to 16 alternate PCS and SMS sources for the same kind of field,
''' such as 1 and 2 for weight-based Kg/Ea. Values 17 to 27 are PCS only, and 28 to 35 are SMS only.
''' </summary>
Public Enum ProductUploadFieldSourceMapping As Integer
    None = 0
    PCSWeightBasedKgEa = 1
    SMSWeightBasedKgEa = 2
    PCSWeightBasedKiloEach = 3
    SMSWeightBasedKiloEach = 4
    PCSProductOrderType = 5
    SMSProductTypeOrder = 6
    PCSGradeDescription = 7
    SMSCypherType = 8
    PCSSpeciesCodeDescription = 9
    SMSSpeciesCodeDescription = 10
    PCSProductPackage = 11
    SMSProductPackaging = 12
    PCSProductType = 13
    SMSProductType = 14
    PCSProductLocation = 15
    SMSProductLocation = 16
    PCSProductGeneralStatement = 17
    PCSProductDescription = 18
    PCSProductRetailReadyDescription = 19
    PCSProductAccountingCode = 20
    PCSProductCustom1 = 21
    PCSProductCustom2 = 22
    PCSProductCustom3 = 23
    PCSProductCustom4 = 24
    PCSProductCustom5 = 25
    PCSProductCustomText1 = 26
    PCSProductCustomText2 = 27
    SMSProductAccountingCode = 28
    SMSProductDescription = 29
    SMSProductCustomText1 = 30
    SMSProductCustomText2 = 31
    SMSProductCustomText3 = 32
    SMSProductCustomText4 = 33
    SMSProductCustomText5 = 34
    SMSProductWebDescription = 35
End Enum
