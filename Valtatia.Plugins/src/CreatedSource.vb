''' <summary>
''' Holds the fixed names that identify where an order came from. The standing-order code writes
''' TemplateImport into an order's created-source field after inserting it, and the names are
''' compared as exact, case-sensitive strings.
''' </summary>
Module CreatedSource

    'SMS, Spotless, CaterCare, SMSWebsite, Shopify, WooCommerce, ExcelUpload, ExcelImport, TemplateImport
    Public Const SMS As String = "SMS"
    Public Const Spotless As String = "Spotless"
    Public Const CaterCare As String = "CaterCare"
    Public Const SMSWebsite As String = "SMSWebsite"
    Public Const Shopify As String = "Shopify"
    Public Const WooCommerce As String = "WooCommerce"
    Public Const ExcelUpload As String = "ExcelUpload"
    Public Const ExcelImport As String = "ExcelImport"
    Public Const TemplateImport As String = "TemplateImport"

End Module
