' Holds the settings for an invoice upload task and builds them from a string parameter
' dictionary. Load starts from a new instance whose property initializers supply every default,
' then asks the params service for each setting by a key spelled like the property, passing that
' default as the fallback. The settings cover the file transfer connection, tax and credit
' defaults, order source, customer and product identity mapping, and minimum-order limits. The
' constructor is private, so Load is the only way to get an instance.
Imports System.Data.SqlClient
Imports Valtatia.SMSOrders

Friend Class TaskDataUploadInvoices

    ''' <summary>
    ''' The connection settings default to SFTP on port 22, with empty host and credentials.
    ''' </summary>
    Property FileSystem As FileSystem = FileSystem.SFTP
    Property Host As String = String.Empty
    Property Port As Integer = 22
    Property User As String = String.Empty
    Property Pass As String = String.Empty
    Property Path As String = "system_data/system_invoices"

    Property TaxMult As Decimal = 0.1D
    Property DefaultCreditUnit As CreditUnit = CreditUnit.Days
    Property DefaultCredTime As Integer = 0
    Property OrderSource As String = "Fresho"
    Property CustomerIDSource As CustomerIDSource = CustomerIDSource.IntegrationID
    Property ProductIdentity As ProductIdentity = ProductIdentity.SMSProductPLU
    Property ProductTranslateToParent As Boolean = False
    ''' <summary>
    ''' These two identities are loaded whether or not ProductTranslateToParent is True.
    ''' </summary>
    Property ProductTranslateToParentFromIdentity As ProductIdentity = ProductIdentity.SMSProductAccountingCode
    Property ProductTranslateToParentToIdentity As ProductIdentity = ProductIdentity.SMSProductPLU
    Property ProductUnitOfOrderCode As ProductUnitOfOrderMapping = ProductUnitOfOrderMapping.SMSProductTypeOrder

    Property FreshoBoxCountProductCode As String = ""
    Property FreshoBoxCountProductName As String = "Total Count"

    ''' <summary>
    ''' The three minimum-order limits default to Nothing, and a missing key leaves them Nothing.
    ''' </summary>
    Property MinOrderID As Integer? = Nothing
    Property MinOrderCreatedDateTime As Date? = Nothing
    Property MinOrderCheckoutDate As Date? = Nothing

    ''' <summary>
    ''' Load never assigns Params, so it stays Nothing unless a caller sets it afterwards.
    ''' </summary>
    Property Params As Dictionary(Of String, String)

    ''' <summary>
    ''' Private, so instances are made only through the shared Load function.
    ''' </summary>
    Private Sub New()
    End Sub

    Shared Function Load(parameters As Dictionary(Of String, String), paramsService As PlantControlSystem.Service.DataContracts.IPluginParamsService) As TaskDataUploadInvoices
        Dim ret As New TaskDataUploadInvoices

        ' Each call passes the value already on ret as the fallback, so a key absent from
        ' parameters keeps the property initializer's value. The calls are independent of each
        ' other, so their order does not matter. Key strings must match exactly, because a
        ' misspelt key silently falls back to the default.
        ret.FileSystem = paramsService.GetParam(Of FileSystem)(parameters, "FileSystem", ret.FileSystem)
        ret.Host = paramsService.GetParam(Of String)(parameters, "Host", ret.Host)
        ret.Port = paramsService.GetParam(Of Integer)(parameters, "Port", ret.Port)
        ret.User = paramsService.GetParam(Of String)(parameters, "User", ret.User)
        ret.Pass = paramsService.GetParam(Of String)(parameters, "Pass", ret.Pass)
        ret.Path = paramsService.GetParam(Of String)(parameters, "Path", ret.Path)
        ret.TaxMult = paramsService.GetParam(Of Decimal)(parameters, "TaxMult", ret.TaxMult)
        ret.DefaultCreditUnit = paramsService.GetParam(Of CreditUnit)(parameters, "DefaultCreditUnit", ret.DefaultCreditUnit)
        ret.DefaultCredTime = paramsService.GetParam(Of Integer)(parameters, "DefaultCredTime", ret.DefaultCredTime)
        ret.OrderSource = paramsService.GetParam(Of String)(parameters, "OrderSource", ret.OrderSource)
        ret.CustomerIDSource = paramsService.GetParam(Of CustomerIDSource)(parameters, "CustomerIDSource", ret.CustomerIDSource)
        ret.ProductIdentity = paramsService.GetParam(Of ProductIdentity)(parameters, "ProductIdentity", ret.ProductIdentity)
        ret.ProductTranslateToParent = paramsService.GetParam(Of Boolean)(parameters, "ProductTranslateToParent", ret.ProductTranslateToParent)
        ret.ProductTranslateToParentFromIdentity = paramsService.GetParam(Of ProductIdentity)(parameters, "ProductTranslateToParentFromIdentity", ret.ProductTranslateToParentFromIdentity)
        ret.ProductTranslateToParentToIdentity = paramsService.GetParam(Of ProductIdentity)(parameters, "ProductTranslateToParentToIdentity", ret.ProductTranslateToParentToIdentity)
        ret.ProductUnitOfOrderCode = paramsService.GetParam(Of ProductUnitOfOrderMapping)(parameters, "ProductUnitOfOrderCode", ret.ProductUnitOfOrderCode)

        ret.FreshoBoxCountProductCode = paramsService.GetParam(Of String)(parameters, "FreshoBoxCountProductCode", ret.FreshoBoxCountProductCode)
        ret.FreshoBoxCountProductName = paramsService.GetParam(Of String)(parameters, "FreshoBoxCountProductName", ret.FreshoBoxCountProductName)

        ' The nullable type argument lets the fallback be Nothing, so a missing MinOrderID stays
        ' Nothing instead of becoming zero.
        ret.MinOrderID = paramsService.GetParam(Of Integer?)(parameters, "MinOrderID", ret.MinOrderID)
        ret.MinOrderCreatedDateTime = paramsService.GetParam(Of Date?)(parameters, "MinOrderCreatedDateTime", ret.MinOrderCreatedDateTime)
        ret.MinOrderCheckoutDate = paramsService.GetParam(Of Date?)(parameters, "MinOrderCheckoutDate", ret.MinOrderCheckoutDate)

        Return ret
    End Function

End Class
