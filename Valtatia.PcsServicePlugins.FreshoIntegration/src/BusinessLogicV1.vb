' Builds the Fresho export CSV files (products, customers, per-customer prices and order history)
' and uploads each one under the task's path. Each public Do...Async method gets typed records
' from a base-class getter and serializes them with one shared CSV setup. It then uploads the
' result to a fixed file name. Per-customer pricing first downloads the previously uploaded price
' file and clears every PriceExTax in it. It then overlays the current prices, keyed by customer,
' product and unit. Combinations that are no longer priced are therefore sent again with a cleared
' price instead of being dropped.
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.PcsServicePlugins.SmsIntegration.Interfaces
Imports Valtatia.SMSOrders
Imports System.Data.SqlClient

Friend Class BusinessLogicV1 : Inherits BusinessLogic


    ''' <summary>
    ''' The base class sees 8 as the highest price level, and nothing in this class changes that
    ''' value.
    ''' </summary>
    Private _MaxPriceLevel As Integer = 8
    Protected Overrides ReadOnly Property MaxPriceLevel As Integer
        Get
            Return _MaxPriceLevel
        End Get
    End Property

    Public Sub New(plsLogger As IPluginLoggerService, pdsDatabase As IPluginDatabaseService, tdTaskData As TaskDataUploadSystemData)
        MyBase.New(plsLogger, pdsDatabase, tdTaskData)
    End Sub

    ''' <summary>
    ''' All exports write booleans as TRUE/FALSE and dates as yyyy-MM-dd, so a date of the 5th of
    ''' March in year 2024 is written as 2024-03-05.
    ''' </summary>
    Private Function Serialize(Of T As {Class, New})(lstRecords As List(Of T)) As String
        Dim csvGeneratorNP = New CsvGenerator(Of T) With {
            .TrueValue = "TRUE",
            .FalseValue = "FALSE",
            .DateFormat = "yyyy-MM-dd",
            .DataSource = lstRecords
        }
        Return csvGeneratorNP.Serialize()
    End Function

#Region "Upload structures"

    ''' <summary>
    ''' These file names are fixed, so the pricing download and the pricing upload use the same file
    ''' under _taskData.Path.
    ''' </summary>
    Private ReadOnly Property ProductListUploadPath As String
        Get
            Return modGlobals.CombinePath(_taskData.Path, "product_and_standard_price_list.csv")
        End Get
    End Property

    Private ReadOnly Property CustomerListUploadPath As String
        Get
            Return modGlobals.CombinePath(_taskData.Path, "customer_list.csv")
        End Get
    End Property

    Private ReadOnly Property PerCustomerPriceUploadPath As String
        Get
            Return modGlobals.CombinePath(_taskData.Path, "negotiated_prices.csv")
        End Get
    End Property

    Private ReadOnly Property OrderHistoryUploadPath As String
        Get
            Return modGlobals.CombinePath(_taskData.Path, "order_history.csv")
        End Get
    End Property

#End Region

    Public Overrides Async Function DoFreshoProductUploadAsync() As Task
        _logger?.LogDebug("Starting Fresho product upload")

        Dim lstFreshoProducts = GetFreshoProducts(Of FreshoProductV1)()

        _logger?.LogDebug("Uploading product list...")
        Await UploadProductsAsync(lstFreshoProducts)

        _logger?.LogDebug("Fresho product upload complete")
    End Function

    Public Overrides Async Function DoFreshoCustomerUploadAsync() As Task
        _logger?.LogDebug("Starting Fresho customer upload")

        _logger?.LogDebug("Building customer list...")
        Dim lstFreshoCustomers = GetFreshoCustomers(Of FreshoCustomerV1)()

        _logger?.LogDebug("Uploading customer list...")
        Await UploadCustomersAsync(lstFreshoCustomers)
        _logger?.LogDebug("Fresho customer upload complete")
    End Function

    Public Overrides Async Function DoFreshoPerCustomerPricingUploadAsync() As Task
        _logger?.LogDebug("Starting Fresho customer pricing upload")

        Dim lstHistoricalPricings As List(Of FreshoCustomerPriceV1)
        'get historical pricings
        _logger?.LogDebug("Downloading customer pricing list...")
        ' If the file is missing, empty or cannot be read, this returns an empty list, and only
        ' the current prices are uploaded.
        lstHistoricalPricings = Await DownloadLastUploadedPerCustomerPricingAsync()
        For Each historicalPrice In lstHistoricalPricings
            ' Historical entries keep their keys but lose their price, so an entry that current
            ' pricing does not cover is uploaded with PriceExTax set to Nothing.
            historicalPrice.PriceExTax = Nothing
        Next

        'map historical pricings for lookup
        Dim priceDictionary = New Dictionary(Of (String, String, String), FreshoCustomerPriceV1)
        For Each historicalPrice In lstHistoricalPricings
            ' If the downloaded file has the same key twice, the later row wins.
            priceDictionary((historicalPrice.CustomerCode, historicalPrice.ProductCode, historicalPrice.UnitOfOrderCode)) = historicalPrice
        Next

        ' The list variable is reused here to hold the current pricing from the base class.
        lstHistoricalPricings = GetPerCustomerPricing(Of FreshoCustomerPriceV1)()

        'overwrite historical pricings, when overlap found
        For Each historicalPricing In lstHistoricalPricings
            ' A current entry replaces the historical entry with the same key. Example: the
            ' history has (C1,P1,KG) and (C1,P2,KG), and current pricing has only (C1,P1,KG). The
            ' upload then holds the current price for P1 and a cleared price for P2.
            priceDictionary((historicalPricing.CustomerCode, historicalPricing.ProductCode, historicalPricing.UnitOfOrderCode)) = historicalPricing
        Next

        _logger?.LogDebug("Uploading customer pricing list...")
        Await UploadCustomerPriceListAsync(priceDictionary.Values.ToList())
        _logger?.LogDebug("Fresho customer pricing upload complete")
    End Function

    Public Overrides Async Function DoFreshoOrderHistoryUploadAsync() As Task
        _logger?.LogDebug("Starting Fresho order history upload")

        _logger?.LogDebug("Building Fresho customer order history...")
        ' Unlike the other getters, the order history getter is awaited.
        Dim lstFreshoOrders = Await GetOrderHistoryAsync(Of FreshoCustomerOrderHistoryV1)()

        _logger?.LogDebug("Uploading customer order history...")
        Await UploadOrderHistoryAsync(lstFreshoOrders)
        _logger?.LogDebug("Fresho order history upload complete")
    End Function

    Private Async Function DownloadLastUploadedPerCustomerPricingAsync() As Task(Of List(Of FreshoCustomerPriceV1))
        Dim lstPrices As List(Of FreshoCustomerPriceV1)

        ' Every exception is caught here, including parse errors, so a failed download looks the
        ' same as having no previous file.
        Try
            'get per customer pricing CSV from ftp
            Dim csvPrices As String
            csvPrices = Await DownloadFileAsync(PerCustomerPriceUploadPath)

            'parse to pricings to FreshoCustomerPriceV1 objects
            If Not String.IsNullOrEmpty(csvPrices) Then
                lstPrices = CsvParser.ParseModelString(Of FreshoCustomerPriceV1)(csvPrices)
                Return lstPrices
            End If
        Catch
        End Try

        lstPrices = New List(Of FreshoCustomerPriceV1)
        Return lstPrices
    End Function

    ''' <summary>
    ''' Each upload helper serializes the whole list and writes it to a single path.
    ''' </summary>
    Private Async Function UploadProductsAsync(lstFreshoProducts As List(Of FreshoProductV1)) As Task
        Dim csvProducts = Serialize(lstFreshoProducts)
        Await UploadFileAsync(ProductListUploadPath, csvProducts)
    End Function

    Private Async Function UploadCustomersAsync(lstFreshoCustomers As List(Of FreshoCustomerV1)) As Task
        Dim csvCustomers = Serialize(lstFreshoCustomers)
        Await UploadFileAsync(CustomerListUploadPath, csvCustomers)
    End Function

    Private Async Function UploadCustomerPriceListAsync(lstCustomerPrices As List(Of FreshoCustomerPriceV1)) As Task
        Dim csvPricings = Serialize(lstCustomerPrices)
        Await UploadFileAsync(PerCustomerPriceUploadPath, csvPricings)
    End Function

    Private Async Function UploadOrderHistoryAsync(lstHistory As List(Of FreshoCustomerOrderHistoryV1)) As Task
        Dim csvContent = Serialize(lstHistory)
        Await UploadFileAsync(OrderHistoryUploadPath, csvContent)
    End Function

End Class
