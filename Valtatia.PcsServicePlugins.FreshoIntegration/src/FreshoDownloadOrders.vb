Imports System.Data.SqlClient
Imports Valtatia.SMSOrders
Imports Valtatia.SMSOrders.Data
Imports Valtatia.SMSOrders.Pcs
Imports Valtatia.Data.Strings
Imports PlantControlSystem.Service.DataContracts
Imports System.Xml.Serialization
Imports System.Data.Common

<ScheduledTask2("Fresho download orders", "Download orders from Fresho online sales platform.

Overrides:
  Any field in Order and OrderItems can be overridden by specifying a dotted parameter (case sensitive). Eg:
  O.<field>=<value> - Overrides a field in the created SMSOrder object. This refers to the fields in Valtatia.SMSImport.Data.SMSOrder, not the SMS Orders table.
  OI.<field>=<value> - Overrides a field in the created SMSOrderItem object. This refers to the fields in Valtatia.SMSImport.Data.SMSOrderItem, not the SMS OrdersDetails table.
  OD.<field>=<value> - Overrides a field in the created SMSOrderDelivery object. This refers to the fields in Valtatia.SMSImport.Data.SMSOrderDelivery, not the SMS OrdersDelivery table.
  SC.<field>=<value> - Overrides a field in the created SMSCompany object when creating new customers. This refers to database field names directly.
  SCA.<field>=<value> - Overrides a field in the created SMSCompanyAccount object when creating new customer accounts. This refers to database field names directly.", True)>
<ScheduledTask2ParamAttribute("Task Parameters", "FileSystem", GetType(FileSystem), True, "What file system to use when interacting with invoice files. Values are ""SFTP"" or ""Local"".")>
<ScheduledTask2ParamAttribute("Task Parameters", "Host", GetType(String), False, "The SFTP hostname where the invoices are stored.")>
<ScheduledTask2ParamAttribute("Task Parameters", "Port", GetType(Int32), False, "The SFTP port to connect to. Defaults to 22.")>
<ScheduledTask2ParamAttribute("Task Parameters", "User", GetType(String), False, "The SFTP user to log in with.")>
<ScheduledTask2ParamAttribute("Task Parameters", "Pass", GetType(String), False, "The SFTP password to log in with.")>
<ScheduledTask2ParamAttribute("Task Parameters", "Path", GetType(String), False, "The file system path, starting from the filesystem root, where invoice files are stored. Defaults to ""fresho_orders"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "CompanyIdentity", GetType(OrderDownloadCompanyIdentity), False, "Defines how companies are identified in PCS/SMS when downloading orders. Defaults to ""CompanyID"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "ProductIdentitySearchList", GetType(List(Of ProductIdentity)), False, "List of fields that specifies the search order for products in PCS/SMS when downloading orders. Values are ""SMSProductID"", ""SMSProductPLU"", ""SMSProductAccountingCode"", ""PCSProductCode"", ""PCSProductBarcode"", ""PCSProductCustCode"", or ""PCSProductAccountingCode"". Defaults to ""SMSProductPLU"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "DisableActiveCheck", GetType(Boolean), False, "When true, the active/inactive state of products and companies will not be checked.")>
<ScheduledTask2ParamAttribute("Import Parameters", "EmployeeCode", GetType(Integer), True, "The SMS EmployeeCode to use for the employee when creating orders.")>
<ScheduledTask2ParamAttribute("Import Parameters", "SalesRepCode", GetType(Integer), True, "The SMS EmployeeCode to use for the sales rep when creating orders.")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderLocation", GetType(String), False, "The SMS OrderLocation description to use when creating orders. Defaults to null.")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderSource", GetType(String), False, "The OrderSource value to use when creating comapnies and orders. Defaults to ""Fresho"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderNote", GetType(String), False, "Templated text to add to the order note, in addition to AdditionalNotes and PickingInstructions. Include fields from original Fresho order by using ""{<object>.<field>}"" tags. Valid objects are ""FreshoOrder"", and ""SmsCompany"".Defaults to empty string.")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderLineNote", GetType(String), False, "Templated text to add to the order line note, in addition to CustomerNotes and SupplierNotes. Include fields from original Fresho order line by using ""{<object>.<field>}"" tags. Valid objects are ""FreshoOrder"", ""FreshoLine"", ""PcsProduct"", and ""SmsProduct"". Defaults to empty string.")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderApprove", GetType(Boolean), False, "Whether or not to approve the order when importing. Defaults to False.")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderItemTypeSource", GetType(OrderItemTypeSource), False, "Where to get the SMS unit of measure from. Values are ""SMSDefault"", ""FreshoUnitOfOrder"" or ""StaticValue"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderItemTypeStaticWeightBased", GetType(String), False, "The SMS unit of measure to use for weight-based items. Defaults to ""KILO"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderItemTypeStaticNonWeightBased", GetType(String), False, "The SMS unit of measure to use for non-weight-based items. Defaults to ""EACH"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderDeliveryOverride", GetType(Boolean), False, "When True, customer/delivery details from Fresho will override the customer's details in SMS. Defaults to True.")>
<ScheduledTask2ParamAttribute("Import Parameters", "CreateCompanyIfNotFound", GetType(Boolean), False, "When True, if a company from Fresho is not found in SMS, a new company will be created with the details from Fresho. Defaults to False.")>
<ScheduledTask2ParamAttribute("Import Parameters", "CompanyCodePrefix", GetType(String), False, "Prefix to use for the CompanyCode when searching for and creating new companies. Defaults to a blank stirng.")>
<ScheduledTask2ParamAttribute("Import Parameters", "CreateCompanySMSPriceLevel", GetType(Int16), False, "If CreateCompanyIfNotFound is True, the SMS price level to use for the created company. 0 means base price. Defaults to 0.")>
<ScheduledTask2ParamAttribute("Import Parameters", "CreateCompanySMSCompanyTypeDesc", GetType(String), False, "If CreateCompanyIfNotFound is True, the SMS company type description to use for the created company. The company type will be looked up by this description. Defaults to ""N/A"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "StateLocationMapping", GetType(List(Of TaskDataDownloadOrders.TaskDataStateLocationMapping)), False, "Provides a state -> OrderLocation mapping table.")>
<ScheduledTask2ParamAttribute("Import Parameters", "IgnoreFreshoProductCodes", GetType(List(Of String)), False, "Product codes to ignore from Fresho. Used to ignore levis, CC surcharges, announcements, etc.")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderLinePriceSource", GetType(OrderLinePriceSource), False, "Where to source order line prices from, either from SMS or from Fresho. Defaults to SMS.")>
Public Class FreshoDownloadOrders
    Implements IScheduledTask2

    Private Shared Function GetItemType(taskData As TaskDataDownloadOrders, line As FreshoOrderLine, smsProduct As DbSmsProduct) As String
        Select Case taskData.OrderItemTypeSource
            Case OrderItemTypeSource.SMSDefault
                Return Nothing
            Case OrderItemTypeSource.FreshoUnitOfOrder
                Return line.UnitOfOrder
            Case OrderItemTypeSource.FreshoUnit
                Return line.Unit
            Case OrderItemTypeSource.StaticValue
                If smsProduct.ProductWeightBased Then
                    Return taskData.OrderItemTypeStaticWeightBased
                Else
                    Return taskData.OrderItemTypeStaticNonWeightBased
                End If
            Case Else
                Return Nothing
        End Select
    End Function

    Private Shared Sub AggregateProducts(targetOrder As SMSOrder)
        Dim productDict As New Dictionary(Of String, SMSOrderItem)
        Dim orderItem As SMSOrderItem = Nothing
        Dim aggregatedItems As New List(Of SMSOrderItem)

        For Each item In targetOrder.OrderItems
            If productDict.TryGetValue(item.ProductCode, orderItem) Then
                orderItem.Qty += item.Qty
                aggregatedItems.Add(item)
            Else
                productDict.Add(item.ProductCode, item)
            End If
        Next

        For Each item In aggregatedItems
            targetOrder.OrderItems.Remove(item)
        Next
    End Sub

    Private Class LookupData
        Public Property SmsEmployee As DbSmsEmployee
        Public Property SmsSalesRep As DbSmsEmployee
        Public Property SmsOrdersLocation As DbSmsOrdersLocation
        Public Property DefaultAccountingAccuracyDigits As Integer
        Public Property OrdersLocationsLookupByDescription As ILookup(Of String, DbSmsOrdersLocation)

        Private Sub New()
        End Sub

        Public Shared Async Function LoadAsync(taskData As TaskDataDownloadOrders, smsConn As SqlConnection, config As IPluginConfigService) As Task(Of LookupData)
            Dim result As New LookupData

            result.SmsEmployee = Await DbSmsEmployee.LoadByCodeAsync(taskData.EmployeeCode, smsConn, Nothing)

            If result.SmsEmployee Is Nothing Then
                Throw New ApplicationException($"Employee code {taskData.EmployeeCode} was not found in the SMS database")
            End If

            result.SmsSalesRep = Await DbSmsEmployee.LoadByCodeAsync(taskData.SalesRepCode, smsConn, Nothing)

            If result.SmsSalesRep Is Nothing Then
                Throw New ApplicationException($"Sales rep code {taskData.SalesRepCode} was not found in the SMS database")
            End If

            Dim accuracyDigits As String = config.SmsConfigValue("DefaultAccountingAccuracyDigits")
            If Not String.IsNullOrEmpty(accuracyDigits) Then
                If Not Integer.TryParse(accuracyDigits, result.DefaultAccountingAccuracyDigits) Then
                    Throw New ApplicationException("SMS config value ""DefaultAccountingAccuracyDigits"" did not parse")
                End If
            End If

            Dim allOrderLocations = Await DbSmsOrdersLocation.LoadAllActiveAsync(smsConn, Nothing)
            result.OrdersLocationsLookupByDescription = allOrderLocations.ToLookup(Function(x) x.OrdersLocationDescription)

            Return result
        End Function
    End Class

    Private Class Product
        Public ReadOnly Property PCSProduct As DbPcsProduct
        Public ReadOnly Property SMSProduct As DbSmsProduct

        Private Sub New(pcsRecord As DbPcsProduct, smsRecord As DbSmsProduct)
            Me.PCSProduct = pcsRecord
            Me.SMSProduct = smsRecord
        End Sub

        Public Shared Async Function Load(pcsConn As SqlConnection, pcsTrans As SqlTransaction, smsConn As SqlConnection, smsTrans As SqlTransaction) As Task(Of List(Of Product))
            Dim allPcsProducts As List(Of DbPcsProduct) = Await DbPcsProduct.LoadAllAsync(pcsConn, pcsTrans)
            Dim allSmsProducts As List(Of DbSmsProduct) = Await DbSmsProduct.LoadAllAsync(smsConn, smsTrans)

            Dim pcsProductDict As ILookup(Of String, DbPcsProduct) = allPcsProducts.ToLookup(Function(x) x.fldProductCode)

            Dim result As New List(Of Product)
            For Each smsItem In allSmsProducts
                Dim matchingPcsProduct As DbPcsProduct = pcsProductDict(smsItem.ProductPLUCode).FirstOrDefault
                result.Add(New Product(matchingPcsProduct, smsItem))
            Next

            Return result
        End Function
    End Class

    Private Class FailedOrder
        Public ReadOnly File As String
        Public ReadOnly Order As FreshoOrder
        Public ReadOnly Reason As String

        Public Sub New(fileName As String, freshoOrder As FreshoOrder, failReason As String)
            Me.File = fileName
            Me.Order = freshoOrder
            Me.Reason = failReason
        End Sub
    End Class

    Private Shared Async Function GetFileStoreAsync(taskData As TaskDataDownloadOrders) As Task(Of FileStoreBase)
        Dim store As FileStoreBase

        Select Case taskData.FileSystem
            Case FileSystem.SFTP
                store = New FileStoreSftp(taskData.Host, taskData.Port, taskData.User, taskData.Pass)
            Case FileSystem.Local
                store = New FileStoreLocal()
            Case Else
                store = New FileStoreLocal()
        End Select

        Await store.ConnectAsync()

        Return store
    End Function

    Public Sub New(logger As IPluginLoggerService, database As IPluginDatabaseService, config As IPluginConfigService, params As IPluginParamsService)
        _logger = logger
        _database = database
        _config = config
        _params = params
    End Sub

    Public Async Function RunTaskAsync(triggerTimestamp As Date, parameters As Dictionary(Of String, String), serviceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        Dim failedOrders As New List(Of FailedOrder)
        Dim allProducts As List(Of Product) = Nothing

        Dim taskData As TaskDataDownloadOrders = TaskDataDownloadOrders.Load(parameters, _params)

        Dim smsConn As New SqlConnection(_database.SmsConnectionString)
        Dim lookups As LookupData
        Try
            Await smsConn.OpenAsync
            lookups = Await LookupData.LoadAsync(taskData, smsConn, _config)
            smsConn.Close
        Finally
            If smsConn IsNot Nothing Then smsConn.Dispose
        End Try

        _logger?.LogDebug("Checking for new orders")

        _logger?.LogDebug("Connecting to Fresho...")
        Using store As FileStoreBase = Await GetFileStoreAsync(taskData)
            _logger?.LogDebug("Listing order files...")

            For Each file As String In Await store.ListFilesAsync(taskData.Path)
                If Not file.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Dim orderXml As String
                Try
                    _logger?.LogDebug($"Downloading order file ""{file}""")
                    orderXml = Await store.ReadFileAsync(CombinePath(taskData.Path, file))
                Catch ex As Exception
                    _logger?.LogWarning($"Failed to download order file ""{file}"". {ex.GetType.Name}: {ex.Message}")
                    Continue For
                End Try

                If allProducts Is Nothing Then
                    Dim pcsConn As New SqlConnection(_database.PcsConnectionString)
                    Try
                        Await pcsConn.OpenAsync

                        Dim smsConn2 As New SqlConnection(_database.SmsConnectionString)
                        Try
                            Await smsConn2.OpenAsync

                            allProducts = Await Product.Load(pcsConn, Nothing, smsConn2, Nothing)
                        Finally
                            If smsConn2 IsNot Nothing Then smsConn2.Dispose
                        End Try
                    Finally
                        If pcsConn IsNot Nothing Then pcsConn.Dispose
                    End Try
                End If

                Dim processedAllOrders As Boolean = True
                Dim orderIds As New List(Of Integer)
                Try
                    _logger?.LogDebug("Deserialing XML order document")
                    Dim container As FreshoOrderContainer = DeserializeXmlString(Of FreshoOrderContainer)(orderXml)

                    If container.Orders Is Nothing OrElse container.Orders.Count = 0 Then
                        Throw New ApplicationException("Failed to parse order. XML structure is not understood.")
                    End If

                    For Each order In container.Orders
                        Try
                            orderIds.Add(Await ProcessOrderFileAsync(order, allProducts, taskData, lookups))
                        Catch ex As Exception
                            failedOrders.Add(New FailedOrder(file, order, ex.Message))
                            processedAllOrders = False
                        End Try
                    Next
                Catch ex As Exception
                    _logger?.LogWarning($"Failed to import order file ""{file}"". {ex.GetType.Name}: {ex.Message}")
                    processedAllOrders = False
                End Try

                If Not processedAllOrders Then
                    Continue For
                End If

                Try
                    Await store.MoveFileAsync(CombinePath(taskData.Path, file),
                                              CombinePath(taskData.Path, "processed", file))
                Catch ex As Exception
                    _logger?.LogWarning($"Successfully imported order file ""{file}"", but failed to move order file to ""processed"" folder. Order may duplicate! OrderIDs are {String.Join(", ", orderIds)}. {ex.GetType.Name}: {ex.Message}")
                    Continue For
                End Try

                _logger?.LogInfo($"Successfully imported Fresho order file ""{file}"" as OrderIDs {String.Join(", ", orderIds)}")
            Next

            _logger?.LogDebug("Disconnecting...")
        End Using

        If failedOrders.Count > 0 Then
            _logger?.LogWarning("List of failing orders:")
            _logger?.LogWarning($"File{vbTab}Fresho #{vbTab}Customer{vbTab}Reason")
            For Each orderFailure In failedOrders
                _logger?.LogWarning($"{orderFailure.File}{vbTab}{orderFailure.Order?.OrderNumber}{vbTab}{orderFailure.Order.CustomerName}{vbTab}{orderFailure.Reason}")
            Next
        End If

        _logger?.LogDebug("New order checking process complete")
    End Function

    Private Async Function ProcessOrderFileAsync(order As FreshoOrder, products As List(Of Product), taskData As TaskDataDownloadOrders, lookups As LookupData) As Task(Of Integer)
        _logger?.LogDebug($"Order from: {order.CustomerName}")

        Dim company As DbSmsCompany
        Dim convertedOrder As SMSOrder

        Using smsConn As New SqlConnection(_database.SmsConnectionString)
            Await smsConn.OpenAsync

            ' A file that another of its orders failed in stays to be tried again; the orders of it already imported are not imported twice.
            Dim existingOrder As DbSmsOrder = Await DbSmsOrder.LoadByExternalOrderIDAsync(String.Join(" - ", {order.OrderNumber, order.Ref}.Where(Function(s) Not String.IsNullOrEmpty(s))), "Fresho", smsConn, Nothing)
            If existingOrder IsNot Nothing Then Return existingOrder.OrderID

            Using pcsConn As New SqlConnection(_database.PcsConnectionString)
                Await pcsConn.OpenAsync

                Using smsTrans As SqlTransaction = smsConn.BeginTransaction
                    Using pcsTrans As SqlTransaction = pcsConn.BeginTransaction
                        company = Await GetOrCreateCompanyAsync(order, taskData, smsConn, smsTrans)

                        pcsTrans.Commit
                        smsTrans.Commit
                    End Using
                End Using

                Using smsTrans As SqlTransaction = smsConn.BeginTransaction
                    Using pcsTrans As SqlTransaction = pcsConn.BeginTransaction
                        convertedOrder = ConvertOrder(order, company, products, taskData, lookups)
                        AggregateProducts(convertedOrder)

                        If taskData.DisableActiveCheck Then
                            Await SMSImport.ImportIgnoreInactiveAsync(smsConn, smsTrans, pcsConn, pcsTrans, convertedOrder)
                        Else
                            Await SMSImport.ImportAsync(smsConn, smsTrans, pcsConn, pcsTrans, convertedOrder)
                        End If

                        pcsTrans.Commit
                        smsTrans.Commit
                    End Using
                End Using
            End Using
        End Using

        Return convertedOrder.OrderID
    End Function

    Private Async Function GetOrCreateCompanyAsync(order As FreshoOrder, taskData As TaskDataDownloadOrders, smsConn As SqlConnection, smsTrans As SqlTransaction) As Task(Of DbSmsCompany)
        Dim company As DbSmsCompany = Nothing
        Dim companyAccount As DbSmsCompanyAccount = Nothing

        Select Case taskData.CompanyIdentity
            Case OrderDownloadCompanyIdentity.CompanyCode
                company = Await DbSmsCompany.LoadByCompanyCodeAsync($"{taskData.CompanyCodePrefix}{order.CustomerID}", smsConn, smsTrans)
                If company Is Nothing AndAlso Not taskData.CreateCompanyIfNotFound Then
                    Throw New ApplicationException($"Company code ""{taskData.CompanyCodePrefix}{order.CustomerID}"" was not found in the SMS database")
                End If
                If company IsNot Nothing Then
                    companyAccount = Await DbSmsCompanyAccount.LoadByCompanyIDSortedAsync(company.CompanyID, smsConn, smsTrans)
                End If
            Case OrderDownloadCompanyIdentity.CompanyAccountingCode
                companyAccount = Await DbSmsCompanyAccount.LoadByCompanyAccountNameSortedAsync(order.CustomerID, smsConn, smsTrans)
                If companyAccount IsNot Nothing AndAlso companyAccount.CompanyID.HasValue Then
                    company = Await DbSmsCompany.LoadByIDAsync(companyAccount.CompanyID.Value, smsConn, smsTrans)
                End If
                If company Is Nothing AndAlso Not taskData.CreateCompanyIfNotFound Then
                    Throw New ApplicationException($"Company account code ""{taskData.CompanyCodePrefix}{order.CustomerID}"" was not found in the SMS database")
                End If
            Case OrderDownloadCompanyIdentity.CompanyName
                company = Await DbSmsCompany.LoadByCompanyNameAsync(order.CustomerName, smsConn, smsTrans)
                If company Is Nothing AndAlso Not taskData.CreateCompanyIfNotFound Then
                    Throw New ApplicationException($"Company name ""{order.CustomerName}"" was not found in the SMS database")
                End If
                If company IsNot Nothing Then
                    companyAccount = Await DbSmsCompanyAccount.LoadByCompanyIDSortedAsync(company.CompanyID, smsConn, smsTrans)
                End If
            Case OrderDownloadCompanyIdentity.CompanyID
                Dim parsedCompanyId As Integer
                If Not Integer.TryParse(order.CustomerID, parsedCompanyId) Then
                    Throw New ApplicationException($"Fresho customer code ""{order.CustomerID}"" failed to parse as an integer")
                End If
                company = Await DbSmsCompany.LoadByIDAsync(parsedCompanyId, smsConn, smsTrans)
                If company Is Nothing AndAlso Not taskData.CreateCompanyIfNotFound Then
                    Throw New ApplicationException($"CompanyID ""{order.CustomerID}"" was not found in the SMS database")
                End If
                If company IsNot Nothing Then
                    companyAccount = Await DbSmsCompanyAccount.LoadByCompanyIDSortedAsync(company.CompanyID, smsConn, smsTrans)
                End If
            Case Else
                Throw New ApplicationException($"Invalid value for task parameter ""CompanyIdentity""")
        End Select

        If Not taskData.DisableActiveCheck AndAlso company IsNot Nothing AndAlso company.CompanyInactive Then
            Throw New ApplicationException($"CompanyID {company.CompanyID} (""{company.CompanyName}"") was found in the SMS database, but is inactive")
        End If

        If company Is Nothing Then
            Dim suburb As DbSmsSuburb = Nothing
            Dim state As DbSmsState = Nothing
            Dim country As DbSmsCountry = Nothing

            ' First validate key items and stop quickly if there are critical issues
            Dim companyType = Await DbSmsCompanyType.LoadByCompanyTypeDescAsync(CStr(taskData.CreateCompanySMSCompanyTypeDesc), smsConn, smsTrans)
            If companyType Is Nothing Then
                Throw New ApplicationException($"Company type description ""{taskData.CreateCompanySMSCompanyTypeDesc}"" was not found in the SMS database when creating new company")
            End If

            ' AddressParser is used to parse out components of the Fresho address
            Dim addressString As String = order.DeliveryAddress.Trim
            If addressString.StartsWith(order.CustomerName) Then
                addressString = addressString.Substring(order.CustomerName.Length).TrimStart(","c, " "c).Trim
            End If

            Dim components = AddressParser.Parse(addressString)
            Dim addressToSave As String
            If components.Success Then
                addressToSave = components.Address

                suburb = Await DbSmsSuburb.LoadBySuburbPostcodeAsync(components.Suburb, components.PostCode, smsConn, smsTrans)
                state = Await DbSmsState.LoadByStateNameAsync(components.State, smsConn, smsTrans)
                country = Await DbSmsCountry.LoadByNameAsync(components.Country, smsConn, smsTrans)
            Else
                addressToSave = addressString
            End If

            ' Default to Australia if country is not found from parser
            If country Is Nothing Then
                country = Await DbSmsCountry.LoadByNameAsync("Australia", smsConn, smsTrans)
            End If

            Dim companyCode As String
            Select Case taskData.CompanyIdentity
                Case OrderDownloadCompanyIdentity.CompanyID
                    Throw New ApplicationException("Cannot create new companies when using CompanyID as the Fresho company identifier")
                Case OrderDownloadCompanyIdentity.CompanyCode, OrderDownloadCompanyIdentity.CompanyAccountingCode, OrderDownloadCompanyIdentity.CompanyName
                    companyCode = $"{taskData.CompanyCodePrefix}{order.CustomerID}"
                Case Else
                    Throw New ApplicationException($"Invalid value for task parameter ""CompanyIdentity""")
            End Select

            ' Create the company record
            company = New DbSmsCompany With {
                .SuburbID = suburb?.SuburbID,
                .CompanyName = order.CustomerName,
                .CompanyAddress = addressToSave,
                .StateID = state?.StateID,
                .CompanyPricingLevel = taskData.CreateCompanySMSPriceLevel,
                .CompanyInactive = False,
                .CompanyWebsite = String.Empty,
                .CompanyTruckRunNo = 0,
                .CompanyDeliveryPriority = 0,
                .CompanyTerminalNo = 0,
                .CompanyTypeID = companyType.CompanyTypeID,
                .CompanyCode = companyCode,
                .CompanyPostalAddress = addressString,
                .CompanyStatus = 0,
                .CompanyEditDate = Nothing,
                .CompanyRebate = Nothing,
                .GroupID = 0,
                .CompanyCreditDays = "14",
                .CompanyRequiresOrderNo = False,
                .CompanyEmailAddress = order.AccountsEmail,
                .CompanyFax = String.Empty,
                .CompanyTel = order.DeliveryContactPhone,
                .CompanyCustomText1 = String.Empty,
                .CompanyCustomText2 = String.Empty,
                .CompanyCustomText3 = String.Empty,
                .CompanyCustomText4 = String.Empty,
                .CompanyCustomText5 = String.Empty,
                .CompanyStandingOrderNoDate = Nothing,
                .CompanyStandingOrderNo = Nothing,
                .CompanyNote = "Created from Fresho order",
                .HooksOnLoan = 0,
                .CompanyReferenceCode = String.Empty,
                .CompanyDiscount = 0,
                .CompanyOrderNote = String.Empty,
                .CompanySalesNote = String.Empty,
                .CompanyEntity = String.Empty,
                .CompanyPostcode = components.PostCode,
                .CompanyContact = order.DeliveryContactName,
                .CompanyIsSynch = False,
                .CompanyIsEnableCarton = False,
                .CountryID = country?.CountryID,
                .ExcludeExport = False,
                .CompanyNotifyBackOrder = False,
                .CompanyReqCtnPacking = False,
                .CompanyModified = Date.Now,
                .CompanyEmailOnExport = False,
                .CompanyMargin = Nothing,
                .CompanyExoAccNo = String.Empty,
                .CompanyConsumerKey = String.Empty,
                .CompanyConsumerSecret = String.Empty,
                .CompanyABN = order.BusinessTaxNumber,
                .CompanyEnableBatchLot = False,
                .FreightCompanyID = Nothing,
                .SiteID = Nothing,
                .VendorNo = String.Empty,
                .VendorName = String.Empty,
                .SalesForceAccountSFID = Nothing,
                .SaleManager = String.Empty,
                .ExcludeEmailInvoice = True,
                .CompanyCurrencyCode = "AUD",
                .IsDistributionCentre = False,
                .PaymentTermID = -1,
                .IncotermID = Nothing,
                .MinDeliveryDays = 0,
                .CompanyExcludeReport = False,
                .IntegrationSystemCompanyID = order.CustomerID,
                .IntegrationSystemCompanySource = taskData.OrderSource,
                .CompanyDeliveryNote = String.Empty,
                .CompanyShopKey = String.Empty,
                .CompanyOpeningTime = Nothing
            }
            ' Apply overrides, save, and log
            ApplyOverrides("SC.", company, taskData.ExtraParams)
            company.Save(smsConn, smsTrans)
            _logger.LogInfo($"Created new company ""{company.CompanyName}"" with CompanyID {company.CompanyID}")
        Else
            company.IntegrationSystemCompanyID = order.CustomerID
            company.IntegrationSystemCompanySource = taskData.OrderSource
            If company.IsDirty Then
                _logger.LogDebug($"Updated company integration ID for company ""{company.CompanyName}"" with CompanyID {company.CompanyID}")
                company.Save(smsConn, smsTrans)
            End If
        End If

        If companyAccount Is Nothing Then
            companyAccount = New DbSmsCompanyAccount With {
                .CompanyAccountName = order.CustomerID,
                .CompanyID = company.CompanyID,
                .CompanyAccountDate = Date.Now,
                .CompanyAccountActive = True
            }

            ApplyOverrides("SCA.", companyAccount, taskData.ExtraParams)
            companyAccount.Save(smsConn, smsTrans)
            _logger.LogDebug($"Created new company account ""{company.CompanyName}"" with CompanyID {company.CompanyID}")
        Else
            companyAccount.CompanyAccountActive = True
            companyAccount.CompanyAccountName = order.CustomerID
            companyAccount.CompanyID = company.CompanyID
            If companyAccount.IsDirty Then
                _logger.LogDebug($"Updated existing company account ""{company.CompanyName}"" with CompanyID {company.CompanyID}")
                companyAccount.Save(smsConn, smsTrans)
            End If
        End If

        Return company
    End Function

    Private Function ConvertOrder(order As FreshoOrder, smsCompany As DbSmsCompany, products As List(Of Product), taskData As TaskDataDownloadOrders, lookups As LookupData) As SMSOrder
        ' Resolve the order note and add the component fields from the original fresho order
        Dim orderNoteTags As New TaggedString(taskData.OrderNote)
        orderNoteTags.Add("FreshoOrder", order)
        orderNoteTags.Add("SmsCompany", smsCompany)
        Dim orderNote As String = orderNoteTags.ResolveTags(Nothing)

        Dim addressString As String = order.DeliveryAddress
        If addressString.StartsWith(order.CustomerName) Then
            addressString = addressString.Substring(order.CustomerName.Length).TrimStart(","c, " "c)
        End If
        Dim components As AddressParser.Result = AddressParser.Parse(addressString.Trim)

        If components Is Nothing Then
            Throw New ApplicationException($"Failed to parse delivery address ""{addressString}"". CompanyID: {smsCompany.CompanyID}, CompanyName: ""{smsCompany.CompanyName}"", FreshoOrderNum:{order.OrderNumber}")
        End If

        Dim orderLocation As DbSmsOrdersLocation = If(String.IsNullOrWhiteSpace(taskData.OrderLocation), Nothing, lookups.OrdersLocationsLookupByDescription(taskData.OrderLocation).FirstOrDefault)

        Dim stateLocation As TaskDataDownloadOrders.TaskDataStateLocationMapping
        If taskData.StateLocationMapping Is Nothing OrElse String.IsNullOrWhiteSpace(components?.State) Then
            stateLocation = Nothing
        Else
            stateLocation = taskData.StateLocationMapping(components.State).FirstOrDefault
        End If
        If stateLocation IsNot Nothing Then
            orderLocation = lookups.OrdersLocationsLookupByDescription(stateLocation.OrderLocation).FirstOrDefault
        End If

        Dim newOrder As New SMSOrder() With {
            .EmployeeID = lookups.SmsEmployee.EmployeeID,
            .CustomerID = smsCompany.CompanyID,
            .SalesRepID = lookups.SmsSalesRep.EmployeeID,
            .OrderDate = Date.Now,
            .OrderNumber = String.Join(" - ", {order.OrderNumber, order.Ref}.Where(Function(s) Not String.IsNullOrEmpty(s))),
            .OrderNote = String.Join(". ", {orderNote, order.AdditionalNotes, order.PickingInstructions}.Where(Function(s) Not String.IsNullOrEmpty(s))),
            .DespatchDate = order.InvoiceDate,
            .DeliveryInstructions = order.DeliveryInstructions,
            .OrderSource = $"{taskData.OrderSource}{If(taskData.OrderApprove, "_Approve", String.Empty)}",
            .OrderCreationSource = "Fresho",
            .Active = True,
            .OrderLocationID = orderLocation?.OrdersLocationID,
            .IsPickup = False,
            .ExternalOrderID = String.Join(" - ", {order.OrderNumber, order.Ref}.Where(Function(s) Not String.IsNullOrEmpty(s))),
            .UseSpecifiedPrice = taskData.OrderLinePriceSource <> OrderLinePriceSource.SmsPrice
        }

        ' Handle O. overrides
        ApplyOverrides("O.", newOrder, taskData.ExtraParams)

        Dim pids As New Dictionary(Of FreshoOrderLine, Product)
        Dim failedLines = New List(Of String)
        For Each orderLine In order.OrderLines
            If taskData IsNot Nothing AndAlso taskData.IgnoreFreshoProductCodes IsNot Nothing AndAlso taskData.IgnoreFreshoProductCodes.Contains(orderLine.ProductCode) Then
                _logger?.LogDebug($"Ignoring Fresho product code ""{orderLine.ProductCode}"" for order ""{order.OrderNumber}""")
                Continue For
            End If

            Dim matchedProduct As Product = Nothing
            For Each productIdentity In taskData.ProductIdentitySearchList
                Select Case productIdentity
                    Case ProductIdentity.SMSProductID
                        matchedProduct = products.FirstOrDefault(Function(x) If(x.SMSProduct Is Nothing, False, x.SMSProduct.ProductID.ToString = orderLine.ProductCode))
                    Case ProductIdentity.SMSProductPLU
                        matchedProduct = products.FirstOrDefault(Function(x) If(x.SMSProduct Is Nothing, False, x.SMSProduct.ProductPLUCode = orderLine.ProductCode))
                    Case ProductIdentity.SMSProductAccountingCode
                        matchedProduct = products.FirstOrDefault(Function(x) If(x.SMSProduct Is Nothing, False, x.SMSProduct.ProductAccountingCode = orderLine.ProductCode))
                    Case ProductIdentity.PCSProductCode
                        matchedProduct = products.FirstOrDefault(Function(x) If(x.PCSProduct Is Nothing, False, x.PCSProduct.fldProductCode = orderLine.ProductCode))
                    Case ProductIdentity.PCSProductBarcode
                        matchedProduct = products.FirstOrDefault(Function(x) If(x.PCSProduct Is Nothing, False, x.PCSProduct.fldProductEANBarcode.ToString = orderLine.ProductCode))
                    Case ProductIdentity.PCSProductCustCode
                        matchedProduct = products.FirstOrDefault(Function(x) If(x.PCSProduct Is Nothing, False, x.PCSProduct.fldProductCustCode = orderLine.ProductCode))
                    Case ProductIdentity.PCSProductAccountingCode
                        matchedProduct = products.FirstOrDefault(Function(x) If(x.PCSProduct Is Nothing, False, x.PCSProduct.fldProductAccountingCode = orderLine.ProductCode))
                    Case Else
                        Throw New ApplicationException($"Invalid value for task parameter ""ProductIdentitySearchList""")
                End Select

                If matchedProduct IsNot Nothing Then Exit For
            Next

            If matchedProduct Is Nothing Then
                Throw New ApplicationException($"Product for identifier ""{orderLine.ProductCode}"" was not found (product name ""{orderLine.ProductName}"" )")
            End If

            If matchedProduct.SMSProduct Is Nothing Then
                Throw New ApplicationException($"PCS product code ""{matchedProduct.PCSProduct.fldProductCode}"" was found, but matching SMS product was not found. Please make sure PCS and SMS products have been synchronized.")
            End If

            If matchedProduct.PCSProduct Is Nothing Then
                Throw New ApplicationException($"SMS product code ""{matchedProduct.SMSProduct.ProductPLUCode}"" was found, but matching PCS product was not found. Please make sure PCS and SMS products have been synchronized.")
            End If

            If Not taskData.DisableActiveCheck AndAlso matchedProduct.SMSProduct.ProductInactive Then
                failedLines.Add($"SMS product code ""{matchedProduct.SMSProduct.ProductPLUCode}"" was found, but is not an active product. Please make sure this product is active.")
                Continue For
            ElseIf Not taskData.DisableActiveCheck AndAlso Not matchedProduct.PCSProduct.fldProductActive Then
                failedLines.Add($"PCS product code ""{matchedProduct.PCSProduct.fldProductCode}"" was found, but is not an active product. Please make sure this product is active.")
                Continue For
            End If

            pids.Add(orderLine, matchedProduct)
        Next

        If failedLines.Count > 0 Then
            Throw New ApplicationException(String.Join(" ", failedLines))
        End If

        For Each orderLine In order.OrderLines
            Dim matchedProduct As Product = Nothing

            If pids.TryGetValue(orderLine, matchedProduct) Then

                ' Resolve the order line note and add the component fields from the original fresho order and line. Note the original line's property bag is added as "Fresho" prefix for backwards compatibility
                Dim taggedString1 As TaggedString = New TaggedString(taskData.OrderLineNote)
                taggedString1.Add("Fresho", orderLine)
                taggedString1.Add("FreshoOrder", order)
                taggedString1.Add("FreshoLine", orderLine)
                taggedString1.Add("PcsProduct", matchedProduct.PCSProduct)
                taggedString1.Add("SmsProduct", matchedProduct.SMSProduct)
                Dim orderLineNote As String = taggedString1.ResolveTags(Nothing)

                Dim priceExTax As Decimal?
                Select Case taskData.OrderLinePriceSource
                    Case OrderLinePriceSource.SmsPrice
                        priceExTax = Nothing
                    Case OrderLinePriceSource.FreshoPrice
                        If orderLine.UnitPrice.HasValue Then
                            priceExTax = orderLine.UnitPrice.Value - If(orderLine.Quantity = 0, 0D, orderLine.Tax.GetValueOrDefault / orderLine.Quantity)
                        Else
                            priceExTax = Nothing
                        End If
                    Case Else
                        priceExTax = Nothing
                End Select

                Dim item As New SMSOrderItem With {
                    .ProductCode = matchedProduct.SMSProduct.ProductPLUCode,
                    .Qty = orderLine.Quantity,
                    .ItemType = GetItemType(taskData, orderLine, matchedProduct.SMSProduct),
                    .HasBeenPicked = False,
                    .ItemNotes = String.Join(". ", {orderLineNote, orderLine.CustomerNotes, orderLine.SupplierNotes}.Where(Function(s) Not String.IsNullOrEmpty(s))),
                    .AccuracyDigits = lookups.DefaultAccountingAccuracyDigits,
                    .PriceExTax = priceExTax.GetValueOrDefault,
                    .MetaData = XDocument.Parse(SerializeXml(orderLine))
                }

                ' Handle OI. overrides
                ApplyOverrides("OI.", item, taskData.ExtraParams)

                newOrder.OrderItems.Add(item)
            End If
        Next

        If taskData.OrderDeliveryOverride Then
            newOrder.DeliveryDetails = New SMSOrderDelivery() With {
                .OnlineOrderID = Nothing,
                .Email = LimitString(order.AccountsEmail, DbSmsOrderDelivery.FieldLength_OrderDeliveryEmail),
                .CompanyName = order.CustomerName,
                .FirstName = order.DeliveryContactName,
                .LastName = String.Empty,
                .Address1 = components.Address,
                .Address2 = String.Empty,
                .City = If(components.Suburb, String.Empty),
                .State = If(components.State, String.Empty),
                .Postcode = If(components.PostCode, String.Empty),
                .Phone = order.DeliveryContactPhone,
                .AllowMarketing = False,
                .Completed = False,
                .Paid = False,
                .PaymentReference = Nothing,
                .PaymentAmount = Nothing,
                .ExternalIdentifier = order.OrderNumber
            }

            ' Handle OD. overrides
            ApplyOverrides("OD.", newOrder.DeliveryDetails, taskData.ExtraParams)
        End If

        Return newOrder
    End Function

    Private ReadOnly _logger As IPluginLoggerService
    Private ReadOnly _database As IPluginDatabaseService
    Private ReadOnly _config As IPluginConfigService
    Private ReadOnly _params As IPluginParamsService
End Class
