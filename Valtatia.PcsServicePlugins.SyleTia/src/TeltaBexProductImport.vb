Imports System.Data.SqlClient
Imports Valtatia.TeltaBexLib
Imports Newtonsoft.Json
Imports PlantControlSystem.Service.DataContracts


<ScheduledTask2Attribute("Import TeltaBex API Products", "Imports product data from TeltaBex.

Overrides:
  Any field in Lot or Kill can be overridden by specifying a dotted parameter (case sensitive).
  PP.<field> - Overrides a field in Pcs.Product table for any created PCS product records.
  PPA.<field> - Overrides a field in Pcs.ProductAdditional table for any created PCS product additional records.
  SP.<field> - Overrides a field in Sms.Product table for any created SMS product records.", True)>
<ScheduledTask2ParamAttribute("Task Parameters", "TeltaBexHost", GetType(String), True, "The host name or IP address to connect to.")>
<ScheduledTask2ParamAttribute("Task Parameters", "TeltaBexPort", GetType(Integer), True, "The port number to connect to.")>
<ScheduledTask2ParamAttribute("Task Parameters", "TeltaBexApiKey", GetType(String), True, "The API key used to access the API.")>
<ScheduledTask2ParamAttribute("Task Parameters", "DryRun", GetType(Boolean), False, "When True, the process will run but no changes will be saved and no files will be moved. Defaults to False.")>
<ScheduledTask2ParamAttribute("Import Parameters", "ProductExternalSyncSource", GetType(String), False, "When set, specifies the external product sync source name to use for imported products. Defaults to ""TeltaBex"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "ProductSyncTemplatePLU", GetType(String), False, "Specifies the product PLU to use as a template for products added from TeltaBex product sync. If not set, or is an empty string, product sync is disabled.")>
<ScheduledTask2ParamAttribute("Import Parameters", "ProductSyncEmail", GetType(String), False, "List of email addresses, separated by semicolons, to send a list of imported products to. Leave blank to disable email.")>
<ScheduledTask2ParamAttribute("Import Parameters", "LogBadProducts", GetType(Boolean), False, "When True, products that could not be imported will be logged. Defaults to False.")>
<ScheduledTask2ParamAttribute("Import Parameters", "ProductSyncMatchMethod", GetType(ProductSyncMatchMethodEnum), False, "Determines how local products are matched to TeltaBex products, either by GTIN or by PCS.ProductExternalID/JD.ProductID. Defaults to GTIN.")>
<ScheduledTask2ParamAttribute("Import Parameters", "UpdateExistingExternalProductIDs", GetType(Boolean), False, "When true, ProductExternalSyncID and ProductExternalSyncSource fields in PCS/SMS will be updated. Useful for initial sync, when setting ProductSyncMatchMethod to GTIN. Defaults to False.")>
Public Class TeltaBexProductImport

  Implements IScheduledTask2

  Dim _logger As IPluginLoggerService
  Dim _emailService As IPluginEmailService
  Dim _database As IPluginDatabaseService

  Private Class TaskData

    Public ReadOnly Property TeltaBexHost As String
    Public ReadOnly Property TeltaBexPort As Integer
    Public ReadOnly Property TeltaBexApiKey As String

    Public ReadOnly Property DryRun As Boolean = False

    Public ReadOnly Property ProductSyncTemplatePLU As String
    Public ReadOnly Property ProductSyncEmail As String = Nothing
    Public ReadOnly Property LogBadProducts As Boolean = False
    Public ReadOnly Property ProductExternalSyncSource As String = "TeltaBex"
    Public ReadOnly Property ProductSyncMatchMethod As ProductSyncMatchMethodEnum = ProductSyncMatchMethodEnum.GTIN
    Public ReadOnly Property UpdateExistingExternalProductIDs As Boolean = False
    Public ReadOnly Property Params As Dictionary(Of String, String)

    Public Sub New(dicParameters As Dictionary(Of String, String))

      TeltaBexHost = GetParamString(dicParameters, "TeltaBexHost")
      TeltaBexPort = GetParamString(dicParameters, "TeltaBexPort")
      TeltaBexApiKey = GetParamString(dicParameters, "TeltaBexApiKey")

      DryRun = GetParamBool(dicParameters, "DryRun", DryRun)

      ProductSyncTemplatePLU = GetParamString(dicParameters, "ProductSyncTemplatePLU")
      ProductSyncEmail = GetParamString(dicParameters, "ProductSyncEmail", ProductSyncEmail)
      LogBadProducts = GetParamBool(dicParameters, "LogBadProducts", LogBadProducts)
      ProductExternalSyncSource = GetParamString(dicParameters, "ProductExternalSyncSource", ProductExternalSyncSource)
      ProductSyncMatchMethod = GetParamEnum(Of ProductSyncMatchMethodEnum)(dicParameters, "ProductSyncMatchMethod", ProductSyncMatchMethod)
      UpdateExistingExternalProductIDs = GetParamBool(dicParameters, "UpdateExistingExternalProductIDs", UpdateExistingExternalProductIDs)

      Params = dicParameters

    End Sub

  End Class

  Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync

    _logger = pspServiceProvider.GetService(Of IPluginLoggerService)
    _emailService = pspServiceProvider.GetService(Of IPluginEmailService)
    _database = pspServiceProvider.GetService(Of IPluginDatabaseService)

    Dim tdTaskData As New TaskData(dicParameters)

    'Create the web service object.
    Dim jdws As New TeltaBexLib.TeltaBexWebService(tdTaskData.TeltaBexHost, tdTaskData.TeltaBexPort, tdTaskData.TeltaBexApiKey)

    Dim jdpsProductSync = New TeltaBexProductSync() With {
      .IntegrationSystemProductSource = tdTaskData.ProductExternalSyncSource,
      .TemplatePlu = tdTaskData.ProductSyncTemplatePLU,
      .Parameters = dicParameters,
      .EmailService = _emailService,
      .LoggingService = _logger,
      .NotificationEmails = tdTaskData.ProductSyncEmail,
      .LogBadProducts = tdTaskData.LogBadProducts,
      .ProductSyncMatchMethod = tdTaskData.ProductSyncMatchMethod,
      .UpdateExistingExternalProductIDs = tdTaskData.UpdateExistingExternalProductIDs
    }

    Using cnPCS As New SqlConnection(_database.PcsConnectionString)
      Await cnPCS.OpenAsync()

      'Download all new products from TeltaBex.
      _logger?.LogDebug("Downloading product specs...")
      Dim lJDProducts As List(Of JDProduct) = Await jdws.QueryProdSpecsAsync(Nothing, Nothing)

      'Process product data.

      _logger?.LogInfo("Checking for any new products from TeltaBex...")

      Using cnSMS As New SqlConnection(_database.SmsConnectionString)
        Await cnSMS.OpenAsync()

        Using tnPCS As SqlTransaction = cnPCS.BeginTransaction,
              tnSMS As SqlTransaction = cnSMS.BeginTransaction

          Await jdpsProductSync.SyncTeltaBexProductsAsync(lJDProducts, cnPCS, cnSMS, tnPCS, tnSMS)

          If tdTaskData.DryRun Then
            tnPCS.Rollback()
            tnSMS.Rollback()
          Else
            tnPCS.Commit()
            tnSMS.Commit()
          End If

        End Using

        cnSMS.Close()
      End Using

      cnPCS.Close()
    End Using

  End Function

End Class
