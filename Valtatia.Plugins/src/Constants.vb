Option Strict On
Option Explicit On
Imports Valtatia

''' <summary>
''' Constants class for Order Process plug-in.
''' </summary>
''' <remarks></remarks>
Module OrderCreatedSource
    ''' <summary>
    ''' Public Const values are copied into calling assemblies at compile time. A changed value
    ''' only takes effect in assemblies rebuilt against it.
    ''' </summary>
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

''' <summary>
''' Constants in process of creating order
''' </summary>
''' <remarks></remarks>
Module OrderSource
    Public Const StandingOrder As String = "StandingOrder"

End Module
