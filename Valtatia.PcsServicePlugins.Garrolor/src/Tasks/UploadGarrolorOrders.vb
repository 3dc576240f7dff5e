' Reads SMS orders for a configured freight company, turns them into GARROLOR delivery requests
' built from company addresses and PCS transactions, posts them in one import call, and marks the
' imported orders as synced. RunTaskAsync opens the SMS connection and loads TaskData first, then
' opens a PCS connection only while GetGarrolorOrders builds the deliveries. GetGarrolorOrders
' calls CreateDeliveryItems for box barcodes and GetDeliveryDate for each order's date. One
' HttpClient carrying the bearer key serves both the service-days lookups and the import post.
' ProcessResult maps the response back to orders, and errors from both phases are merged, logged
' and optionally emailed.
Imports System.Net.Mail
Imports Newtonsoft.Json
Imports PlantControlSystem.Service.DataContracts
Imports System.Text
Imports Valtatia.PcsServicePlugins.Garrolor.GARROLOR_API.Requests
Imports System.Net.Http
Imports System.Data.SqlClient
Imports Valtatia.PcsServicePlugins.Garrolor.GARROLOR_API.Responses
Imports Valtatia.Logging
Imports System.Net.Http.Headers
Imports FluentResults

Namespace Tasks

    <ScheduledTask2Attribute("GARROLOR Order/Deliveries Upload",
                         "Creates Deliveries in the GARROLOR system for SMS orders" & vbCrLf & vbCrLf &
                         "Task Parameters:" & vbCrLf &
                         "   BaseUri (string, required): This is the base Uri for the GARROLOR API." & vbCrLf &
                         "   ApiKey (string, required): The bearer authentication token for the GARROLOR API." & vbCrLf &
                         "   FreightCompanyDescription(string, required): Because we need to lookup the GARROLOR Primary Key based on FreightCompanyDescription field and this might change set the value in this field. Defaults to GARROLOR." & vbCrLf &
                         "   DeliveryWindow (string, required): The GARROLOR delivery window. Defaults to STANDARD_DAY." & vbCrLf &
                         "   POPrefix (string, required): The Purchase order number prefix and SMS OrderNumber are concatenated with the prefix before being sent to GARROLOR e.g. FETT-123456. Defaults to FETT-." & vbCrLf &
                         "   SendTo (string, required): Email adress(es) to send failure alert emails to. " & vbCrLf &
                         "   EnableEmail (boolean, required): Send Email on failure alert." & vbCrLf,
                         False)>
    Public Class UploadGarrolorOrders
        Implements IScheduledTask2
        ''' <summary>
        ''' Tag passed to the debug, error and fatal log calls so this task's entries can be told
        ''' apart.
        ''' </summary>
        Private Const LOG_TAG As String = "GARROLOROrderUpload"
        Private ReadOnly m_hcHttpClient As HttpClient

        Public Sub New()
            m_hcHttpClient = New HttpClient
        End Sub

        ''' <summary>
        ''' Takes a caller-supplied client and stores it in the same field the parameterless
        ''' constructor fills.
        ''' </summary>
        Public Sub New(hcHttpClient As HttpClient)
            m_hcHttpClient = hcHttpClient
        End Sub

        ''' <summary>
        ''' Writes each success message at info level; RunTaskAsync calls it with the merged
        ''' successes from ProcessResult.
        ''' </summary>
        Private Sub LogSuccesses(lstSuccesses As List(Of ISuccess))
            For Each sSuccess In lstSuccesses
                Log.LogInfo(sSuccess.Message)
            Next
        End Sub

        ''' <summary>
        ''' Asks the service-days endpoint for up to 12 weeks of delivery days for the suburb and
        ''' postcode. It returns the earliest day on or after the order's checkout date as
        ''' yyyy-MM-dd. For example, with service days on Tuesday and Thursday and a Wednesday
        ''' checkout, the sorted list yields Thursday. If no listed day qualifies, the result is Ok
        ''' with an empty string rather than a failure.
        ''' </summary>
        Private Async Function GetDeliveryDate(hcHttpClient As HttpClient, strSuburb As String, strPostcode As String, tdTaskData As TaskData, dbOrder As DbSmsOrder) As Task(Of Result(Of String))
            ' Setting Path replaces any path already on BaseUri, so BaseUri only supplies the
            ' scheme, host and port.
            Dim ubUri As New UriBuilder(tdTaskData.BaseUri) With {.Path = "api/serviceable/service-days", .Query = $"suburb={strSuburb}&postcode={strPostcode}&weeksToShow=12"}
            Dim httpResponse = Await hcHttpClient.GetAsync(ubUri.Uri)

            If httpResponse.IsSuccessStatusCode = False Then
                Dim hbrrErrorRsponse = JsonConvert.DeserializeObject(Of GARROLORBadRequestResponse)(Await httpResponse.Content.ReadAsStringAsync)
                Return Result.Fail(New FluentResults.Error($"Bad Request Calling GARROLOR service-days endpoint. Error: {hbrrErrorRsponse}"))
            End If

            Dim srSuccessResponse = JsonConvert.DeserializeObject(Of GarrolorServiceDaysResponse)(Await httpResponse.Content.ReadAsStringAsync)
            Dim lstGarrolorDays As List(Of Date) = srSuccessResponse.GarrolorDeliveryDays.Select(Function(x) x.NextDeliveryDate).ToList
            ' Sorting ascending is what lets the loop below stop at the first qualifying day and
            ' treat it as the earliest.
            lstGarrolorDays.Sort(Function(x, y) x.Date.CompareTo(y.Date))

            ' Nothing for a Date is its minimum value, which the check on the return line uses to
            ' detect that no day was found.
            Dim dDeliveryDate As Date = Nothing
            For Each dGarrolorDate In lstGarrolorDays
                If dGarrolorDate >= dbOrder.OrderCheckoutDate.Date Then
                    dDeliveryDate = dGarrolorDate
                    Exit For
                End If
            Next

            Return Result.Ok(If(dDeliveryDate = Nothing, String.Empty, dDeliveryDate.ToString("yyyy-MM-dd")))
        End Function

        ''' <summary>
        ''' Keeps the outgoing request together with the SMS orders it was built from, so
        ''' ProcessResult can find each order again by its prefixed account ID. Request starts as a
        ''' new, empty request that GetGarrolorOrders appends deliveries to.
        ''' </summary>
        Private Class GarrolorOrderWrapper
            Public Property Request() As New CreateGarrolorDeliveryRequest
            Public Property SmsOrdersByPurchaseOrder() As List(Of DbSmsOrder)
        End Class

        ''' <summary>
        ''' Builds one box per PCS transaction of the order, with a barcode of the prefix plus the
        ''' transaction ID. For example, prefix FETT- and transaction 42 give FETT-42. The
        ''' connection passed in by GetGarrolorOrders is the PCS one. An order with no transactions
        ''' fails outright.
        ''' </summary>
        Private Async Function CreateDeliveryItems(dbOrder As DbSmsOrder, scSmsConnection As SqlConnection, tdTaskData As TaskData) As Task(Of Result(Of List(Of GarrolorBox)))
            Dim lstErrors As List(Of FluentResults.Error) = New List(Of FluentResults.Error)
            Dim lstGarrolorBoxes As New List(Of GarrolorBox)()
            Dim lstPcsTransactions As List(Of DbPcsTransaction) = Await DbPcsTransaction.LoadByOrderIDAsync(dbOrder.OrderID, scSmsConnection, Nothing)
            If lstPcsTransactions Is Nothing OrElse lstPcsTransactions.Count = 0 Then
                Return FluentResults.Result.Fail($"Transactions for order {dbOrder.OrderID} not found in the PCS database! This order has not been sent to GARROLOR.")
            End If

            lstPcsTransactions.ForEach(
            Sub(x)
                ' Transactions whose product code is missing from TaskData still let the loop
                ' continue, but each adds an error. Because FluentResults treats any attached
                ' error as failure, the caller then skips the whole order.
                If tdTaskData.ProductsByCode.ContainsKey(x.fldProductCode) Then
                    lstGarrolorBoxes.Add(New GarrolorBox With {
                        .Barcode = $"{tdTaskData.PurchaseOrderNumberPrefix}{x.fldTransactionID}"
                    })
                Else
                    lstErrors.Add(New FluentResults.Error($"Product {x.fldProductCode} attached to Transaction for order {dbOrder.OrderID} not found in the SMS database! This order has not been sent to GARROLOR."))
                End If
            End Sub)

            Return Result.Ok(lstGarrolorBoxes).WithErrors(lstErrors)
        End Function

        ''' <summary>
        ''' Posts every gathered delivery in one import request and returns the parsed response.
        ''' </summary>
        Private Async Function CreateDelivery(tdTaskData As TaskData, chdrRequest As CreateGarrolorDeliveryRequest, hcHttpClient As HttpClient) As Task(Of GarrolorCreateDeliveriesResponse)
            Dim ubUri As New UriBuilder(tdTaskData.BaseUri) With {.Path = "/v2021-02/delivery/import"}
            ' Ignoring default values leaves out properties that are null, zero or false, so an
            ' unset AddressLine2 is not sent at all.
            Dim strSerialized = JsonConvert.SerializeObject(chdrRequest, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.Ignore})
            Dim hrmHttpResponse = Await hcHttpClient.PostAsync(ubUri.Uri, New StringContent(strSerialized, Encoding.UTF8, "application/json"))

            ' A non-success status throws here, which skips ProcessResult entirely and lands in
            ' the general catch of RunTaskAsync, so no orders are marked synced.
            hrmHttpResponse.EnsureSuccessStatusCode()
            Dim strResponse = Await hrmHttpResponse.Content.ReadAsStringAsync
            Dim hcdrGarrolorResponse = JsonConvert.DeserializeObject(Of GarrolorCreateDeliveriesResponse)(strResponse)

            Return hcdrGarrolorResponse
        End Function

        ''' <summary>
        ''' Entry point called by the scheduler. All exceptions are caught and logged as fatal
        ''' rather than rethrown, so a failed run ends quietly apart from the log.
        ''' </summary>
        Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
            Try
                Dim idsDatabaseService As IPluginDatabaseService = pspServiceProvider.GetService(Of IPluginDatabaseService)
                Dim iclConfigService As IPluginConfigService = pspServiceProvider.GetService(Of IPluginConfigService)
                Using scSmsConnection As New SqlConnection(idsDatabaseService.SmsConnectionString)
                    Log.LogDebug(LOG_TAG, "Task Initialised......")
                    Await scSmsConnection.OpenAsync
                    Log.LogDebug(LOG_TAG, "Connected to SMS DB......")
                    ' TaskData needs the open SMS connection, so the connection must be opened
                    ' before this call.
                    Dim tdTaskData As TaskData = Await TaskData.Load(dicParameters, scSmsConnection, idsDatabaseService)
                    Log.LogDebug(LOG_TAG, "Loaded Config Data......")
                    ' This client carries the bearer key and JSON accept header, and is passed to
                    ' both GetGarrolorOrders and CreateDelivery.
                    Using hcdrResponse As New HttpClient
                        hcdrResponse.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", tdTaskData.ApiKey)
                        hcdrResponse.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                        Dim rrGarrolorRequest As Result(Of GarrolorOrderWrapper)
                        ' The PCS connection is needed only to read transactions while orders are
                        ' gathered, so it is closed before the upload starts.
                        Using scPcsConnection As New SqlConnection(idsDatabaseService.PcsConnectionString)
                            Await scPcsConnection.OpenAsync
                            Log.LogDebug(LOG_TAG, "Connected to PCS DB......")

                            Log.LogDebug(LOG_TAG, "Get order Data......")
                            rrGarrolorRequest = Await GetGarrolorOrders(tdTaskData, scSmsConnection, scPcsConnection, hcdrResponse)
                        End Using

                        ' Null-propagation makes the comparison Nothing when any part is missing,
                        ' which If treats as false. ValueOrDefault is used because the gathering
                        ' result can carry errors, and FluentResults then marks it failed while
                        ' still holding the value.
                        If rrGarrolorRequest.ValueOrDefault?.Request?.Deliveries?.Count > 0 Then
                            Log.LogDebug(LOG_TAG, "Uploading Order Data to GARROLOR......")
                            Dim hcdrGarrolorResponse As GarrolorCreateDeliveriesResponse = Await CreateDelivery(tdTaskData, rrGarrolorRequest.ValueOrDefault?.Request, hcdrResponse)
                            Log.LogInfo($"Uploaded {hcdrGarrolorResponse.ImportedDeliveries?.Count} orders to GARROLOR.")
                            Log.LogDebug(LOG_TAG, "Processing Result......")
                            Dim rProcessResult = Await ProcessResult(hcdrGarrolorResponse, rrGarrolorRequest.ValueOrDefault?.SmsOrdersByPurchaseOrder, scSmsConnection, tdTaskData)

                            ' Merging puts the gathering errors and the import errors into one
                            ' result, so a single log pass and email cover both phases.
                            Dim rFinalResult = FluentResults.Result.Merge(rrGarrolorRequest, rProcessResult)
                            If rFinalResult.IsFailed Then
                                LogErrors(rFinalResult.Errors, pspServiceProvider, tdTaskData)
                            End If
                            If rFinalResult.Successes.Count > 0 Then
                                LogSuccesses(rFinalResult.Successes)
                            End If
                        Else
                            ' Even with nothing to upload, errors from gathering (blank account
                            ' IDs, missing items or transactions) are still reported.
                            If (rrGarrolorRequest.IsFailed) Then
                                LogErrors(rrGarrolorRequest.Errors, pspServiceProvider, tdTaskData)
                            End If

                            Log.LogInfo($"No orders to upload.")
                        End If
                    End Using
                    Log.LogDebug(LOG_TAG, "Task Complete......")
                End Using
            Catch ex As AggregateException
                For Each aeException In ex.InnerExceptions
                    Log.LogFatal(LOG_TAG, "AggregateException occurred in UploadGarrolorOrders.RunTaskAsync", ex)
                Next
            Catch ex As Exception
                Log.LogFatal(LOG_TAG, "Fatal error occurred in UploadGarrolorOrders.RunTaskAsync", ex)
            End Try
        End Function

        ''' <summary>
        ''' Declared Async Sub, so callers carry on without waiting for the email to be sent. Every
        ''' error message is logged, and the same messages become the email body, one per line.
        ''' </summary>
        Private Async Sub LogErrors(lstErrors As List(Of IError), pspServiceProvider As IPluginServiceProvider, tdTaskData As TaskData)
            Dim eesEmailService As IPluginEmailService = pspServiceProvider.GetService(Of IPluginEmailService)
            Dim sbBodyText As New StringBuilder
            For Each eeAdd As IError In lstErrors
                Log.LogError(eeAdd.Message)
                sbBodyText.AppendLine(eeAdd.Message)
            Next

            If tdTaskData.EnableEmail Then
                Dim mmMsg As New MailMessage With {.From = New MailAddress("PCSService@mailer.example")}
                ' SendTo is given to MailAddressCollection.Add as one string, which accepts
                ' several comma-separated addresses.
                mmMsg.To.Add(tdTaskData.SendTo)
                mmMsg.Subject = "GARROLOR Order Upload Failed"
                mmMsg.Body = sbBodyText.ToString
                mmMsg.IsBodyHtml = False

                Await eesEmailService.Send(mmMsg)
            End If
        End Sub

        ''' <summary>
        ''' Marks as synced, and saves, each order whose prefixed account ID appears among the
        ''' imported deliveries; other orders are left untouched. Every errored delivery and every
        ''' validated delivery is logged as JSON and becomes an error. The result is therefore
        ''' failed when either list has entries, and it carries the successes either way.
        ''' </summary>
        Private Async Function ProcessResult(hcdrResponse As GarrolorCreateDeliveriesResponse, lstSmsOrders As List(Of DbSmsOrder), scSmsConnection As SqlConnection, tdTaskData As TaskData) As Task(Of Result)
            Dim lstResultErrors As New List(Of FluentResults.Error)
            Dim lstResultSuccesses As New List(Of FluentResults.Success)
            ' ToDictionary throws if two imported deliveries share an identifier; that exception
            ' reaches the catch in RunTaskAsync.
            Dim dicImportedDeliveries = hcdrResponse.ImportedDeliveries.ToDictionary(Function(x) x.ClientDeliveryIdentifier)

            Dim strSearchKey As String
            For Each dbOrder In lstSmsOrders
                ' Must produce the same string as DeliveryIdentifier in GetGarrolorOrders, or
                ' imported orders would never match and be marked synced.
                strSearchKey = $"{tdTaskData.PurchaseOrderNumberPrefix}{dbOrder.OrderAccountID}"
                If dicImportedDeliveries.ContainsKey(strSearchKey) Then
                    dbOrder.OrderIsSync = True
                    Await dbOrder.SaveAsync(scSmsConnection, Nothing)
                    lstResultSuccesses.Add(New FluentResults.Success($"Order {strSearchKey} successfully imported."))
                End If
            Next

            For Each hdedFailureInfo In hcdrResponse.ErroredDeliveries
                Log.LogError(LOG_TAG, JsonConvert.SerializeObject(hdedFailureInfo))
                lstResultErrors.Add(New FluentResults.Error($"Order {hdedFailureInfo.Reference} Failed to upload to GARROLOR. See Log."))
            Next

            ' Deliveries in this list are treated as failed uploads because of validation
            ' problems, not as successes.
            For Each hvdFailureInfo In hcdrResponse.ValidatedDeliveries
                Log.LogError(LOG_TAG, JsonConvert.SerializeObject(hvdFailureInfo))
                lstResultErrors.Add(New FluentResults.Error($"Order {hvdFailureInfo?.RequestDelivery?.DeliveryIdentifier} Failed to upload to GARROLOR. Due to validation errors. See Log."))
            Next

            Return If(lstResultErrors.Count > 0,
                      FluentResults.Result.Fail(lstResultErrors).WithSuccesses(lstResultSuccesses),
                      FluentResults.Result.Ok.WithSuccesses(lstResultSuccesses))
        End Function

        ''' <summary>
        ''' Loads the freight company's SMS orders and builds one delivery per usable order. An
        ''' order is skipped with an error if it has no account ID, no detail rows, a null company
        ''' address, failing box creation or a failing date lookup. An order whose company is
        ''' missing from CompaniesByID is only logged at info level, so it adds no error. The
        ''' returned wrapper lists every order with an account ID, including skipped ones.
        ''' </summary>
        Private Async Function GetGarrolorOrders(tdTaskData As TaskData, scSmsConnection As SqlConnection, scPcsConnection As SqlConnection, hcHttpClient As HttpClient) As Task(Of Result(Of GarrolorOrderWrapper))
            Dim hrGarrolorRequestWrapper As New GarrolorOrderWrapper
            Dim lstResultErrors As New List(Of FluentResults.Error)
            Dim lstSmsOrders As List(Of DbSmsOrder)
            Dim lstFilteredSmsOrders = Await DbSmsOrder.LoadByFreightCompanyAsync(tdTaskData.FreightCompanyDescription, scSmsConnection, Nothing)
            lstResultErrors.AddRange((From x In lstFilteredSmsOrders
                                     Where String.IsNullOrWhiteSpace(x.OrderAccountID)
                                     Select New FluentResults.Error($"Order {x.OrderAccountID} has no order no order number/purchase order! This order has not been sent to GARROLOR.")))

            ' Only orders with an account ID go on, because that ID forms the delivery identifier
            ' used to match the import response.
            lstSmsOrders = lstFilteredSmsOrders.Where(Function(x) Not String.IsNullOrWhiteSpace(x.OrderAccountID)).ToList

            Log.LogDebug($"Got {lstSmsOrders.Count} orders for upload to GARROLOR....")
            For Each dbOrder In lstSmsOrders
                If String.IsNullOrWhiteSpace(dbOrder.OrderAccountID) Then
                    lstResultErrors.Add(New FluentResults.Error($"Order {dbOrder.OrderID} has no order no order number/purchase order! This order has not been sent to GARROLOR."))
                Else
                    Dim lstSmsOrderDetails As List(Of DbSmsOrderDetail) = Await DbSmsOrderDetail.LoadByOrderIDAsync(dbOrder.OrderID, scSmsConnection, Nothing)
                    If lstSmsOrderDetails.Count = 0 Then
                        lstResultErrors.Add(New FluentResults.Error($"Order {dbOrder.OrderID} has no order items in the SMS database! This order has not been sent to GARROLOR."))
                    Else
                        If tdTaskData.CompaniesByID.ContainsKey(dbOrder.CompanyID.Value) Then
                            Dim scSmsCompany As DbSmsCompany = tdTaskData.CompaniesByID(dbOrder.CompanyID.Value)

                            ' Trim is applied only when the address is not null; a null address
                            ' makes the check below skip the order.
                            Dim strAddress = scSmsCompany.CompanyAddress?.Trim

                            If strAddress Is Nothing Then
                                lstResultErrors.Add(New FluentResults.Error($"Order {dbOrder.OrderID} Purchase order number {dbOrder.OrderPurchaseOrderNo} has no address set! This order has not been sent to GARROLOR."))
                                Continue For
                            End If

                            Dim strAddressLine1 As String = strAddress
                            Dim strAddressLine2 As String = Nothing
                            ' Addresses over 100 characters are split at 99. For example, a
                            ' 150-character address gives a 99-character first line and a
                            ' 51-character second line. With 250 characters the 151-character
                            ' remainder is cut to 99. An address of exactly 100 characters stays
                            ' on one line.
                            If strAddressLine1.Length > 100 Then
                                strAddressLine1 = strAddress.Substring(0, 99)
                                strAddressLine2 = strAddress.Remove(0, 99)

                                If strAddressLine2.Length > 100 Then
                                    strAddressLine2 = strAddressLine2.Substring(0, 99)
                                End If
                            End If

                            Dim hdReqGarrolorDelivery As New GarrolorDelivery With {
                            .CustomerBusinessName = scSmsCompany.CompanyName,
                            .AddressLocality = tdTaskData.SuburbsByID(scSmsCompany.SuburbID).SuburbName,
                            .AddressState = tdTaskData.StatesByID(scSmsCompany.StateID).StateName,
                            .AddressPostcode = tdTaskData.SuburbsByID(scSmsCompany.SuburbID).SuburbPostcode,
                            .AddressLine1 = strAddressLine1,
                            .AddressLine2 = strAddressLine2,
                            .AddressCountryAbbr = "Australia",
                            .DeliveryIdentifier = $"{tdTaskData.PurchaseOrderNumberPrefix}{dbOrder.OrderAccountID}",
                            .DeliveryWindow = tdTaskData.DeliveryWindow
                          }

                            Dim hrResult As Result(Of List(Of GarrolorBox)) = Await CreateDeliveryItems(dbOrder, scPcsConnection, tdTaskData)
                            If hrResult.IsFailed Then
                                lstResultErrors.AddRange(hrResult.Errors.Cast(Of FluentResults.Error))
                                Continue For
                            End If

                            hdReqGarrolorDelivery.GarrolorBoxes = hrResult.Value

                            ' The locality and postcode already set on the delivery feed the
                            ' service-days query, so the date matches the address being sent.
                            Dim rDeliveryDate = Await GetDeliveryDate(hcHttpClient, hdReqGarrolorDelivery.AddressLocality, CStr(hdReqGarrolorDelivery.AddressPostcode), tdTaskData, dbOrder)
                            If rDeliveryDate.IsFailed Then
                                lstResultErrors.AddRange(rDeliveryDate.Errors.Cast(Of FluentResults.Error))
                                Continue For
                            End If

                            hdReqGarrolorDelivery.DeliveryDate = rDeliveryDate.Value
                            hrGarrolorRequestWrapper.Request.Deliveries.Add(hdReqGarrolorDelivery)
                        Else
                            Log.LogInfo($"Order for an inactive company cannot be processed. Company ID {dbOrder.CompanyID} Order ID {dbOrder.OrderID} PO {dbOrder.OrderAccountID}")

                        End If
                    End If
                End If
            Next

            hrGarrolorRequestWrapper.SmsOrdersByPurchaseOrder = lstSmsOrders
            ' Errors are attached to an Ok result so the wrapper value survives. FluentResults
            ' still reports it as failed, which is why RunTaskAsync reads it through
            ' ValueOrDefault.
            Return If(lstResultErrors.Count > 0, Result.Ok(hrGarrolorRequestWrapper).WithErrors(lstResultErrors), FluentResults.Result.Ok(hrGarrolorRequestWrapper))
        End Function
    End Class
End Namespace
