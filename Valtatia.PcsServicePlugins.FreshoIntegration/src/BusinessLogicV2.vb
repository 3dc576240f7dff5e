' Builds four kinds of Fresho data (products, customers, per-customer prices and order history)
' through the inherited getters, turns each list into CSV and uploads it as a file under the task
' data's path. Each public upload method follows the same order: build the records, serialize
' them, work out the target path, log it, then call UploadFileAsync. Serialization always writes
' booleans as Yes/No and dates as yyyy-MM-dd. Product, pricing and history files get a new
' timestamped name on every upload, while the customer list always goes to one fixed file.
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.PcsServicePlugins.FreshoIntegration.modGlobals

Friend Class BusinessLogicV2
    Inherits BusinessLogic

    Public Sub New(plsLogger As IPluginLoggerService, pdsDatabase As IPluginDatabaseService, tdTaskData As TaskDataUploadSystemData)
        MyBase.New(plsLogger, pdsDatabase, tdTaskData)
    End Sub

    Private Function GetUniqueFile() As String
        ' The name has UTC time to the second, so it is "upload_" plus 14 digits plus "UTC.csv".
        ' Two uploads of the same kind within one second get the same name.
        Return $"upload_{Date.UtcNow:yyyyMMddHHmmss}UTC.csv"
    End Function

    ''' <summary>
    ''' Overrides the base limit, and the same value sets how many price level columns are renamed
    ''' in the product CSV.
    ''' </summary>
    Protected Overrides ReadOnly Property MaxPriceLevel As Integer = 50

    Private Function Serialize(Of T As {Class, New})(lstRecords As List(Of T)) As String
        Dim cCsv As New CsvGenerator(Of T) With {
            .TrueValue = "Yes",
            .FalseValue = "No",
            .DateFormat = "yyyy-MM-dd",
            .DataSource = lstRecords
        }

        ' Only the product type gets renamed price level columns. The other record types keep the
        ' generator's default column names.
        If GetType(T) Is GetType(FreshoProductV2) Then
            ' Override the price level column names
            cCsv.ColumnNameOverrides = GetPriceLevelColumnOverrides(MaxPriceLevel)
        End If

        Return cCsv.Serialize()
    End Function

#Region "Uploads"

    Public Overrides Async Function DoFreshoProductUploadAsync() As Task
        Me._logger?.LogDebug("Starting Fresho product upload")

        Dim lstFreshoProducts = Me.GetFreshoProducts(Of FreshoProductV2)()

        Me._logger?.LogDebug("Uploading product list...")
        Await Me.UploadProductsAsync(lstFreshoProducts)

        Me._logger?.LogDebug("Fresho product upload complete")
    End Function

    Public Overrides Async Function DoFreshoCustomerUploadAsync() As Task
        Me._logger?.LogDebug("Starting Fresho customer upload")

        Me._logger?.LogDebug("Building customer list...")
        Dim lstFreshoCustomers = Me.GetFreshoCustomers(Of FreshoCustomerV2)()

        Me._logger?.LogDebug("Uploading customer list...")
        Await Me.UploadCustomersAsync(lstFreshoCustomers)

        Me._logger?.LogDebug("Fresho customer upload complete")
    End Function

    Public Overrides Async Function DoFreshoPerCustomerPricingUploadAsync() As Task
        Me._logger?.LogDebug("Starting Fresho customer pricing upload")

        Me._logger?.LogDebug("Building customer pricing...")
        GetFreshoCustomers(Of FreshoCustomerV2)()
        Dim lstCustomerPrices = Me.GetPerCustomerPricing(Of FreshoCustomerPriceV2)

        ' Keying on customer, product and unit-of-order drops duplicate rows, and a later row
        ' replaces an earlier one. If two rows share customer C1, product P1 and unit EA, only the
        ' second is uploaded.
        Dim dicCustomerPrices As New Dictionary(Of (String, String, String), FreshoCustomerPriceV2)
        For Each p In lstCustomerPrices
            dicCustomerPrices((p.CustomerCode, p.ProductCode, p.UnitOfOrderCode)) = p
        Next

        Me._logger?.LogDebug("Uploading customer pricing list...")
        Await Me.UploadCustomerPriceListAsync(dicCustomerPrices.Values.ToList())

        Me._logger?.LogDebug("Fresho customer pricing upload complete")
    End Function

    Public Overrides Async Function DoFreshoOrderHistoryUploadAsync() As Task
        Me._logger?.LogDebug("Starting Fresho order history upload")

        Me._logger?.LogDebug("Building Fresho customer order history...")
        ' Unlike the other builders, this one is awaited, so the history is built asynchronously
        ' before serializing.
        Dim lstFreshoCustomerOrderHistory = Await Me.GetOrderHistoryAsync(Of FreshoCustomerOrderHistoryV2)()

        Me._logger?.LogDebug("Uploading customer order history...")
        Await UploadOrderHistoryAsync(lstFreshoCustomerOrderHistory)

        Me._logger?.LogDebug("Fresho order history upload complete")
    End Function

#End Region

#Region "Freshoupload generators"

    Private ReadOnly Property ProductListUploadPath As String
        Get
            ' The getter calls GetUniqueFile each time it runs, so two reads seconds apart can
            ' give different paths.
            Return CombinePath(Me._taskData.Path, $"product_availability_standard_pricing/purge_and_replace/{GetUniqueFile()}")
        End Get
    End Property

    Private ReadOnly Property CustomerListUploadPath As String
        Get
            ' Has no timestamp, so each customer upload goes to the same customer_list.csv path.
            Return CombinePath(_taskData.Path, $"customer_data/purge_and_replace/customer_list.csv")
        End Get
    End Property

    Private ReadOnly Property PerCustomerPriceUploadPath As String
        Get
            ' Has no purge_and_replace segment, unlike the product and customer paths.
            Return CombinePath(Me._taskData.Path, $"customer_specific_pricing/{GetUniqueFile()}")
        End Get
    End Property

    Private ReadOnly Property OrderHistoryUploadPath As String
        Get
            Return CombinePath(Me._taskData.Path, $"favourites/update/{GetUniqueFile()}")
        End Get
    End Property

    Private Async Function UploadProductsAsync(lstFreshoProducts As List(Of FreshoProductV2)) As Task
        Dim strResult = Serialize(lstFreshoProducts)
        ' The path is read once and stored, so the logged path is the one actually uploaded to,
        ' even if the timestamp moves on.
        Dim strPath = Me.ProductListUploadPath
        _logger.LogDebug($"Uploading to file ""{strPath}""")

        Await Me.UploadFileAsync(strPath, strResult)
    End Function

    Private Async Function UploadCustomersAsync(lstFreshoCustomers As List(Of FreshoCustomerV2)) As Task
        Dim strResult = Serialize(lstFreshoCustomers)
        Dim strPath = Me.CustomerListUploadPath
        _logger.LogDebug($"Uploading to file ""{strPath}""")

        Await Me.UploadFileAsync(strPath, strResult)
    End Function

    Private Async Function UploadCustomerPriceListAsync(lstCustomerPrices As List(Of FreshoCustomerPriceV2)) As Task
        Dim strResult = Serialize(lstCustomerPrices)
        Dim strPath = Me.PerCustomerPriceUploadPath
        _logger.LogDebug($"Uploading to file ""{strPath}""")

        Await Me.UploadFileAsync(strPath, strResult)
    End Function

    Private Async Function UploadOrderHistoryAsync(lstHistory As List(Of FreshoCustomerOrderHistoryV2)) As Task
        Dim strResult = Me.Serialize(lstHistory)
        ' Reads the property once, as in the other upload methods, so the log and the upload share
        ' one timestamped name.
        Dim strPath = OrderHistoryUploadPath
        _logger.LogDebug($"Uploading to file ""{strPath}""")

        Await Me.UploadFileAsync(strPath, strResult)
    End Function

#End Region

End Class
