' Moves data between the local SMS database and SalesForce in both directions: it pulls changed
' customers and sales orders into local company, contact and order records, pushes local customers
' and products to SalesForce, and writes unexported calls and credit orders to CSV files in a
' configured folder. The constructor loads API settings and sync timestamps from the SMS config
' table. IniSalesForceConnection must then build the wrapper before any method that talks to
' SalesForce, because those methods use it without a check. ImportData and ExportData are the
' entry points that honour the enable flag, and every step appends its errors to one shared
' message field. Option Compare Text makes string = and <> comparisons in this file
' case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports Infragistics.Documents.Excel
Imports Valtatia.GlobalFunctions
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Smtp
Imports Valtatia.Plugins.SalesForce
Imports Valtatia.Plugins.SalesForce.Model
Imports Valtatia.Plugins.SMSWinForm.Models
Imports Valtatia.Logging
Imports System.IO


Namespace SMSWinForm
Public Class clsSalesForceHelper
    ''' <summary>
    ''' Accumulates error text across calls on the same instance. Methods append to it and never
    ''' reset it, so a returned message can include text from earlier steps. ImportData compares its
    ''' length before and after an import to detect new errors.
    ''' </summary>
    Dim m_strErrorMsg As String = ""
    ''' <summary>
    ''' The PCS connection string is only handed on to the order importer; every query in this class
    ''' runs against the SMS connection.
    ''' </summary>
    Dim m_strConnectionString_PCS As String = ""
    Dim m_strConnectionString_SMS As String = ""
    ''' <summary>
    ''' Read from config. When False, ImportData and ExportData only log a message, but the other
    ''' public methods don't check it.
    ''' </summary>
    Dim m_blnEnableIntegration As Boolean = False
    ''' <summary>
    ''' Watermarks for incremental sync. A DateTime set to Nothing is DateTime.MinValue until the
    ''' config load replaces it. The customer and order values are sent to the wrapper as "changed
    ''' since" times.
    ''' </summary>
    Dim m_dtmLastSyncedCustomers As DateTime = Nothing
    Dim m_dtmLastSyncedOrders As DateTime = Nothing
    Dim m_dtmLastExportedProducts As DateTime = Nothing
    Dim m_dtmLastExportedCustomers As DateTime = Nothing
    Dim m_dtmLastExportedCredits As DateTime = Nothing
    Dim m_dtmLastExportedPhones As DateTime = Nothing
    ''' <summary>
    ''' Captured at the start of each import step, before anything is fetched, and saved as the new
    ''' watermark afterwards. A record changed while the import runs therefore falls after the saved
    ''' time and is fetched again on the next run.
    ''' </summary>
    Dim m_dtmSyncStarted As DateTime = Nothing
    ''' <summary>
    ''' Created on first use by IniSalesForceConnection and reused after that.
    ''' </summary>
    Dim m_objSalesForceWrapper As SalesForceWrapper
    Dim m_objAPIConfig As SalesForceAPIConfiguration

    ''' <summary>
    ''' Configuration is loaded immediately, so an unreachable SMS database or a failing config read
    ''' makes construction throw.
    ''' </summary>
    Public Sub New(ByVal strPCSConnection As String, ByVal strSMSConnection As String)
        m_strConnectionString_PCS = strPCSConnection
        m_strConnectionString_SMS = strSMSConnection
        GetSalesForceConfiguration()
    End Sub

    ''' <summary>
    ''' Runs from the constructor and again at the start of ImportData, so watermarks saved by a
    ''' previous run are reloaded. Each call replaces m_objAPIConfig with a new object, but a
    ''' wrapper built earlier keeps the configuration object it was given.
    ''' </summary>
    Private Sub GetSalesForceConfiguration()
        Using connSMS = New SqlConnection(m_strConnectionString_SMS)
            Try
                connSMS.Open()
                m_objAPIConfig = New SalesForceAPIConfiguration()

                ' Every API setting comes from the SMS config table by key; none is hard-coded
                ' here.
                m_objAPIConfig.APIURL = clsSMSConfig.GetValue(connSMS, "SalesForceAPIURL")
                m_objAPIConfig.TokenURL = clsSMSConfig.GetValue(connSMS, "SalesForceTokenURL")
                m_objAPIConfig.RedirectUrl = clsSMSConfig.GetValue(connSMS, "SalesForceRedirectURL")
                m_objAPIConfig.ClientId = clsSMSConfig.GetValue(connSMS, "SalesForceConsumerKey")
                m_objAPIConfig.ClientSecret = clsSMSConfig.GetValue(connSMS, "SalesForceConsumerSecret")
                m_objAPIConfig.Username = clsSMSConfig.GetValue(connSMS, "SalesForceUsername")
                m_objAPIConfig.Password = clsSMSConfig.GetValue(connSMS, "SalesForcePassword")
                m_objAPIConfig.PasswordToken = clsSMSConfig.GetValue(connSMS, "SalesForcePasswordToken")

                m_blnEnableIntegration = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(connSMS, "SalesForceEnableIntegration"), False)
                m_dtmLastSyncedCustomers = clsGeneralMethods.ParseDateTime(clsSMSConfig.GetValue(connSMS, "SalesForceLastSyncedCustomers"), "")
                m_dtmLastSyncedOrders = clsGeneralMethods.ParseDateTime(clsSMSConfig.GetValue(connSMS, "SalesForceLastSyncedOrders"), "")

                m_dtmLastExportedProducts = clsGeneralMethods.ParseDateTime(clsSMSConfig.GetValue(connSMS, "SalesForceLastExportedProducts"), "")
                m_dtmLastExportedCustomers = clsGeneralMethods.ParseDateTime(clsSMSConfig.GetValue(connSMS, "SalesForceLastExportedCustomers"), "")
                m_dtmLastExportedPhones = clsGeneralMethods.ParseDateTime(clsSMSConfig.GetValue(connSMS, "SalesForceLastExportedPhones"), "")
                m_dtmLastExportedCredits = clsGeneralMethods.ParseDateTime(clsSMSConfig.GetValue(connSMS, "SalesForceLastExportedCredits"), "")

                connSMS.Close()
            Catch ex As Exception
                Throw ex
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Export Sales/Calls to CSV
    ''' </summary>
    Public Function ExportSalesCallsToCSV() As String
        ' One table per output file. Calls are queried and exported first, then sales credits.
        Dim dtSalesData As New DataTable("SalesCredit")
        Dim dtCallData As New DataTable("CallActivity")
        Dim strSQL As String = ""

        Using connSMS = New SqlConnection(m_strConnectionString_SMS)
            connSMS.Open()

            ' The third argument supplies the file name used when the config key has no value.
            Dim strCallsFileName = clsSMSConfig.GetValue(connSMS, "SalesForceCallsExportFileName", "vwValtatiaCallsActivity.csv")
            Dim strSalesFileName = clsSMSConfig.GetValue(connSMS, "SalesForceSalesExportFileName", "vwValtatiaSalesCreditsExport.csv")
            Dim strExportPath As String = clsSMSConfig.GetValue(connSMS, "SalesForceBatchExportFolder")

            ' The folder is checked before any query runs. A bad path returns at once with nothing
            ' read or flagged, and the message is also left in the shared error field.
            If String.IsNullOrEmpty(strExportPath) OrElse Not Directory.Exists(strExportPath) Then
                m_strErrorMsg = "Invalid Batch Export Folder Path."
                Return m_strErrorMsg
            End If

            'Get Calls data not yet exported
            strSQL &= "SELECT dbo.CallTransaction.CallTransactionID, CONVERT(varchar, dbo.CallTransaction.CallDate, 120) AS [CallDate], dbo.CallTransaction.CallCompleted, dbo.CallTransaction.CallNote, dbo.CallTransaction.CallOrder, dbo.CallTransaction.EmployeeID"
            strSQL &= " ,dbo.Employee.EmployeeFirstName, dbo.Employee.EmployeeLastName, dbo.Company.CompanyID, dbo.Company.CompanyCode, dbo.Company.CompanyName, dbo.Company.CompanyReferenceCode"
            strSQL &= " ,dbo.Company.CompanyEmailAddress, dbo.CompanyContact.CompanyContactFirstName, dbo.CompanyContact.CompanyContactLastName, dbo.CompanyContact.CompanyContactNo, dbo.CompanyContact.CompanyEmail"
            strSQL &= " FROM dbo.Company"
            strSQL &= " RIGHT OUTER JOIN dbo.CompanyContact ON dbo.Company.CompanyID = dbo.CompanyContact.CompanyID"
            ' The RIGHT OUTER JOIN chain keeps every call transaction even when it has no contact
            ' or company, leaving those columns NULL in the CSV.
            strSQL &= " RIGHT OUTER JOIN dbo.CallTransaction ON dbo.CompanyContact.CompanyContactID = dbo.CallTransaction.CompanyContactID"
            strSQL &= " LEFT OUTER JOIN dbo.Employee ON dbo.CallTransaction.EmployeeID = dbo.Employee.EmployeeID"
            ' Only calls not yet exported are read. NULL is treated the same as 0, and the flag is
            ' set to True further down once the file is written.
            strSQL &= " WHERE ([CallTransaction].[IsExported] =0 OR [CallTransaction].[IsExported] IS NULL)"

            Using cmdSelect As SqlCommand = SqlCommandFactory.Create(strSQL, connSMS, Nothing)
                Using adpt As New SqlClient.SqlDataAdapter(cmdSelect)
                    adpt.Fill(dtCallData)
                End Using
            End Using

            'Get Order Credit data
            strSQL = ""
            ' The result has one row per order detail line, not one per order, because
            ' OrdersDetails is joined in.
            strSQL &= "SELECT dbo.Orders.OrderID, dbo.Orders.OrderAccountID, CONVERT(varchar, dbo.Orders.OrderedDate, 120) AS [OrderedDate], CONVERT(varchar, dbo.Orders.OrderCheckoutDate, 120) AS [OrderCheckoutDate], dbo.Employee.EmployeeID, dbo.Employee.EmployeeFirstName, dbo.Employee.EmployeeLastName, "
            strSQL &= " dbo.Orders.CompanyID, dbo.Company.CompanyCode, dbo.Company.CompanyReferenceCode, dbo.Company.CompanyName, dbo.Company.CompanyPostcode, dbo.Company.CompanyAddress, dbo.Company.SuburbID,"
            strSQL &= " dbo.Suburb.SuburbName, dbo.Suburb.SuburbPostcode, dbo.Suburb.SuburbState, dbo.Company.CompanyTruckRunNo, dbo.Company.CompanyDeliveryPriority, dbo.Company.GroupID, dbo.[Group].GroupName,"
            strSQL &= " dbo.Company.CompanyCreditDays, dbo.Company.CompanyEmailAddress, dbo.Company.CompanyTel, dbo.Company.CompanyFax, dbo.Company.CompanyABN, dbo.Orders.OrderInstructions, dbo.Orders.OrderNote,"
            strSQL &= " dbo.Orders.OrderNo, dbo.Orders.OrderInactive, dbo.Orders.OrderExported, dbo.Orders.OrderCartonCount, dbo.Orders.OrderPalletCount, dbo.Orders.OrderTotal, dbo.Orders.CreditInvoiceNum, dbo.Orders.CreditNote, "
            strSQL &= " dbo.Orders.CreditReasonID, dbo.Orders.FreightCompanyID, dbo.FreightCompany.FreightCompanyDescription, dbo.Product.ProductPLUCode, dbo.Product.ProductDescription, dbo.Product.ProductWeightBased,"
            strSQL &= " dbo.Product.ProductEANBarcode, dbo.Product.ProductTax, dbo.OrdersDetails.ItemQuantity, dbo.OrdersDetails.OrderItemType, dbo.OrdersDetails.ItemUnitPrice, dbo.OrdersDetails.OrderItemWeight, "
            strSQL &= " dbo.OrdersDetails.OrderItemQuantity, dbo.OrdersDetails.ProductPick, dbo.OrdersDetails.OrderItemNote, dbo.OrdersDetails.OrderItemCost"
            strSQL &= " FROM dbo.Suburb"
            strSQL &= " RIGHT OUTER JOIN dbo.Company ON dbo.Suburb.SuburbID = dbo.Company.SuburbID "
            strSQL &= " LEFT OUTER JOIN dbo.FreightCompany ON dbo.Company.FreightCompanyID = dbo.FreightCompany.FreightCompanyID "
            strSQL &= " LEFT OUTER JOIN dbo.[Group] ON dbo.Company.GroupID = dbo.[Group].GroupID"
            strSQL &= " RIGHT OUTER JOIN dbo.Orders  ON dbo.Company.CompanyID = dbo.Orders.CompanyID"
            strSQL &= " RIGHT OUTER JOIN dbo.OrdersDetails  ON dbo.Orders.OrderID = dbo.OrdersDetails.OrderID"
            strSQL &= " LEFT OUTER JOIN dbo.Product ON dbo.Product.ProductID = dbo.OrdersDetails.ProductID"
            strSQL &= " RIGHT OUTER JOIN dbo.Employee ON dbo.Employee.EmployeeID = dbo.Orders.EmployeeID"
            strSQL &= " RIGHT OUTER JOIN dbo.CreditReason ON dbo.CreditReason.CreditReasonID = dbo.Orders.CreditReasonID"
            ' Only inactive orders without the SalesForce export flag are picked up. Because the
            ' filter tests Orders columns, any row the right joins produced without an order is
            ' dropped.
            strSQL &= " WHERE Orders.OrderInactive=1 AND  (Orders.OrderExportedSalesForce IS NULL OR Orders.OrderExportedSalesForce=0) "

            Using cmdSelect As SqlCommand = SqlCommandFactory.Create(strSQL, connSMS, Nothing)
                Using adpt As New SqlClient.SqlDataAdapter(cmdSelect)
                    adpt.Fill(dtSalesData)
                End Using
            End Using

            ' A file is written only when there are rows for it. Rows are flagged only after the
            ' file call returns: if writing throws, the exception leaves the method before any
            ' flag is set, and the same rows are read again next time.
            If dtCallData.Rows.Count > 0 Then
                clsGeneralMethods.ExportTableToCSV(Path.Combine(strExportPath, strCallsFileName), dtCallData, True, True)

                'Update Call Exported
                For Each rowItem As DataRow In dtCallData.Rows
                    ' Each call row gets its own update, stamped with the current time.
                    Dim intCallTransactionID As Integer = rowItem("CallTransactionID")
                    clsSMSCallTransaction.Update(connSMS, intCallTransactionID, New SqlClient.SqlParameter() {New SqlClient.SqlParameter("@IsExported", True),
                                                                                                              New SqlClient.SqlParameter("@ExportedDate", Now)})
                Next
            End If
            If dtSalesData.Rows.Count > 0 Then
                clsGeneralMethods.ExportTableToCSV(Path.Combine(strExportPath, strSalesFileName), dtSalesData, True, True)

                'Update Order Export Status (Credit)
                For Each rowItem As DataRow In dtSalesData.Rows
                    ' Because the query returns one row per order line, an order with three lines
                    ' is updated three times with the same flag. The only difference between the
                    ' updates is a slightly later timestamp.
                    Dim intOrderID As Integer = rowItem("OrderID")
                    clsSMSOrders.Update(connSMS, intOrderID, New SqlClient.SqlParameter() {New SqlClient.SqlParameter("@OrderExportedSalesForce", True),
                                                                                                              New SqlClient.SqlParameter("@OrderExportedDateSalesForce", Now)})
                Next
            End If

            ' Everything here runs on this one open connection, so the reads, the CSV writes and
            ' the flag updates happen in sequence without a transaction.
            connSMS.Close()
        End Using

        ' Returns the shared error field. It is blank here only if nothing earlier on this
        ' instance wrote to it.
        Return m_strErrorMsg
    End Function

    ''' <summary>
    ''' Builds the wrapper once, from the API config and a token file name, then asks it to connect.
    ''' blnReLogin is passed straight through, and the Boolean result is whatever the wrapper
    ''' reports.
    ''' </summary>
    Public Async Function IniSalesForceConnection(Optional ByVal blnReLogin As Boolean = True) As Task(Of Boolean)
        If m_objSalesForceWrapper Is Nothing Then
            m_objSalesForceWrapper = New SalesForceWrapper(m_objAPIConfig, "SalesForceOAuth20Tokens.json")
        End If

        Return Await m_objSalesForceWrapper.ConnectToSalesForce(blnReLogin)
    End Function

    ''' <summary>
    ''' Fetches customers changed since the customer watermark. For each one it finds or creates a
    ''' local company and contact, and stores the SalesForce IDs on them so later runs can match by
    ''' ID.
    ''' </summary>
    Public Async Function ImportCustomers(Optional bgImportData As System.ComponentModel.BackgroundWorker = Nothing) As Task(Of String)
        Dim blnEmailPriceChange As Boolean = False
        ' These locals are never assigned, so the company insert below receives their default
        ' values: zero for the decimals and Nothing for the String and Object ones.
        Dim decCreditLimit As Decimal
        Dim decPreferredDeliveryDiscount As Decimal
        Dim guidCompanyGUID As Guid
        Dim strGTIN_CTN As String
        Dim objCTNs As Object
        Dim objGTIN_PLT As Object
        Dim objPLT_TI As Object
        Dim objPrintProductWeight As Object
        Dim objPLT_HI As Object

        'Get Customers Changed since last sync
        Dim oResponse As List(Of Customer) = Await m_objSalesForceWrapper.GetCustomers(m_dtmLastSyncedCustomers)
        Dim oList As List(Of Customer) = oResponse
        Dim intCount As Integer = oList.Count

        ' With no changed customers, nothing is opened, logged or reported, and the existing error
        ' field is returned unchanged.
        If intCount > 0 Then
            Log.LogInfo("SalesForce - Start Importing " & intCount.ToString() & " Customers")
            If bgImportData IsNot Nothing Then bgImportData.ReportProgress(0, "Start Importing " & intCount.ToString() & " Customers. Please wait...")

            Using connSMS = New SqlConnection(m_strConnectionString_SMS)
                connSMS.Open()

                ' The worker can cancel between records. Records already processed stay written,
                ' because each insert or update is its own statement.
                For intIndex As Integer = 0 To intCount - 1
                    If bgImportData IsNot Nothing AndAlso bgImportData.CancellationPending Then Exit For

                    'Map Record
                    '-----------------------------------------------------------------------------------------------------------------------------

                    Dim oItem As Model.Customer = oList(intIndex)
                    Dim strPLUCode As String = ""
                    Dim strCompanyName As String = oItem.companyName
                    Dim strFirstName As String = If(oItem.firstName, "")
                    Dim strLastName As String = If(oItem.lastName, "")
                    Dim strStreetAddress As String = If(oItem.billingStreet, "")
                    Dim strCity As String = If(oItem.billingCity, "")
                    Dim strState As String = If(oItem.billingState, "")
                    Dim strPostCode As String = If(oItem.billingPostCode, "")

                    ' The shipping values are read from the same billing fields, so the shipping
                    ' address equals the billing address.
                    Dim strShippingStreet As String = If(oItem.billingStreet, "")
                    Dim strShippingCity As String = If(oItem.billingCity, "")
                    Dim strShippingState As String = If(oItem.billingState, "")
                    Dim strShippingPostCode As String = If(oItem.billingPostCode, "")

                    ' Example: street "1 High St", city "Town", state "ST", code "1000" gives "1
                    ' High St, Town ST 1000". This is built before the N/A substitution below, so
                    ' empty parts stay empty here.
                    Dim strFullAddress As String = strShippingStreet & ", " & strShippingCity & " " & strShippingState & " " & strShippingPostCode
                    Dim strPhoneNumber As String = If(oItem.phone, "")
                    Dim strEmail As String = If(oItem.email, "")
                    Dim strFaxNumber As String = If(oItem.fax, "")
                    Dim strABN As String = ""
                    Dim strContactSFID As String = oItem.contactSFID
                    Dim strAccountSFID As String = oItem.accountSFID

                    ' An empty city or state becomes "N/A" so the suburb and state ID lookups
                    ' always receive a non-empty name.
                    If String.IsNullOrEmpty(strCity) Then
                        strCity = "N/A"
                    End If

                    If String.IsNullOrEmpty(strState) Then
                        strState = "N/A"
                    End If

                    Dim intSuburbID As Integer = clsSMSSuburb.GetID(connSMS, strCity)
                    Dim intStateID As Integer = clsSMSState.GetID(connSMS, strState)

                    Dim intCompanyID = 0
                    ' The truck run number is set to the looked-up suburb ID.
                    Dim intTruckRunNo As Integer = intSuburbID
                    Dim strTradingName As String = strCompanyName
                    Dim strCompanyAddress As String = strStreetAddress
                    Dim intCompanyStateID As Integer = intStateID
                    Dim intGroupID As Integer = 0
                    Dim strCompanyABN As String = strABN
                    Dim intCreditDays As Integer = 0
                    Dim intCreditTerms As Integer = 0
                    Dim intRouteID As Integer = 0
                    Dim intPriceLevel As Integer = 0
                    Dim strCompanyCode As String = strPLUCode
                    Dim strShippingAddressStreet As String = strFullAddress
                    Dim intDeliveryPriority As Integer = 0
                    Dim intOrderFrequency As Integer = 0
                    Dim strShippingInstructions As String = ""
                    Dim blnICFromEmail As Boolean = False
                    Dim strInvoiceEmailAddress As String = strEmail
                    Dim strCompanyFax As String = strFaxNumber
                    Dim strTelephoneNumber As String = strPhoneNumber
                    Dim strMobileNumber As String = ""
                    Dim strGLN As String = ""
                    Dim strRepName As String = ""
                    Dim strEDIAlias As String = ""
                    Dim strFreeTextField As String = ""
                    Dim dtmRepAssignDate As Date = Now
                    Dim strGPRINumber As String = ""
                    Dim strBillingContact As String = ""
                    Dim blnTransmitOrderToDispatchDONotCreated As Boolean = False
                    Dim blnAllowDespatchAdvice As Boolean = False
                    Dim strDeliveryClassInstruction As String = ""
                    Dim strPONumberPrefix As String = ""
                    Dim strPickRefPrefix As String = ""
                    Dim strAutoPredictCodes As String = ""
                    Dim strCompanyPostCode As String = strPostCode
                    Dim strStoreNo As String = ""
                    Dim blnCanOnlyOrderOnOrderingDays As Boolean = False
                    Dim blnCustomerSpecific As Boolean = True

                    'Check if AccountSFID mapped already
                    intCompanyID = clsSMSCompany.GetIDBySalesForceAccountSFID(connSMS, strAccountSFID)
                    ' A match on the SalesForce account ID is tried first, then a match on company
                    ' name; -1 means not found. Only when both fail is a new company inserted,
                    ' carrying the account ID as its last argument.
                    If intCompanyID = -1 Then intCompanyID = clsSMSCompany.GetIDByName(connSMS, strCompanyName)
                    If intCompanyID = -1 Then

                        intCompanyID = clsSMSCompany.InsertSalesForceCompany(connSMS, intTruckRunNo, strTradingName, strCompanyAddress, intCompanyStateID, intGroupID, blnEmailPriceChange, strCompanyABN, intCreditDays, intCreditTerms, intRouteID, intPriceLevel, strCompanyCode, strShippingAddressStreet, intDeliveryPriority, Now, decCreditLimit, intOrderFrequency, strShippingInstructions, blnICFromEmail, strInvoiceEmailAddress, strCompanyFax, strTelephoneNumber, strMobileNumber, strGLN, strRepName, strEDIAlias, strFreeTextField, dtmRepAssignDate, strGPRINumber, Nothing, strBillingContact, 0, strDeliveryClassInstruction, strPONumberPrefix, strPickRefPrefix, decPreferredDeliveryDiscount, strAutoPredictCodes, strCompanyPostCode, strStoreNo, blnTransmitOrderToDispatchDONotCreated, blnAllowDespatchAdvice, guidCompanyGUID, blnCanOnlyOrderOnOrderingDays, blnCustomerSpecific, False, Now, False, 0, strGTIN_CTN, objCTNs, objGTIN_PLT, objPLT_TI, "", objPrintProductWeight, objPLT_HI, strAccountSFID)
                    Else
                        ' On a name match this stores the account ID, so the next run matches by
                        ' ID instead of name. On an ID match it rewrites the same value.
                        clsSMSCompany.Update(connSMS, intCompanyID, New SqlParameter() {New SqlParameter("@SalesForceAccountSFID", strAccountSFID)})
                    End If

                    'Check if ContactSFID mapped already
                    Dim intCompanyContactID = clsSMSCompanyContact.GetCompanyContactIDBySalesForceContactSFID(connSMS, intCompanyID, strContactSFID)
                    If intCompanyContactID = -1 Then
                        ' New contacts take the customer's fax, email and phone. The invoice email
                        ' passed here is the customer email.
                        intCompanyContactID = clsSMSCompanyContact.InsertSalesForceContact(connSMS, intCompanyID, strFirstName, strLastName, "", strFaxNumber, strInvoiceEmailAddress, False, False, True, True, True, True, True, False, True, Nothing, "00:00", strPhoneNumber, strContactSFID)
                    Else
                        clsSMSCompanyContact.Update(connSMS, intCompanyContactID, New SqlParameter() {New SqlParameter("@SalesForceContactSFID", strContactSFID)})
                    End If

                    '-----------------------------------------------------------------------------------------------------------------------------

                    If Not bgImportData Is Nothing Then
                        ' Example: with intCount = 4, 100 / 4 = 25, so indexes 0 to 3 report 0,
                        ' 25, 50 and 75, and 100 is reported after the loop. intCount is above
                        ' zero inside this block, so the division is safe.
                        bgImportData.ReportProgress(Convert.ToInt32(intIndex * (100 / intCount)))
                    End If
                Next

                If Not bgImportData Is Nothing Then bgImportData.ReportProgress(100)
                ' Logs the whole accumulated field, which may include errors from earlier calls.
                If m_strErrorMsg.Trim.Length > 0 Then Log.LogError(m_strErrorMsg)

                connSMS.Close()
            End Using
        End If

        Return m_strErrorMsg
    End Function

    ''' <summary>
    ''' Fetches orders changed since the order watermark, maps each one to the importer's order
    ''' model, and hands it to clsSMSOrderImporting. Each order has its own Try, so one failing
    ''' order doesn't stop the rest. Unlike ImportCustomers, it logs and reports a start message
    ''' even when there are no orders.
    ''' </summary>
    Public Async Function ImportSalesOrders(Optional bgImportData As System.ComponentModel.BackgroundWorker = Nothing) As Task(Of String)

        Dim oResponse As List(Of Model.Order) = Await m_objSalesForceWrapper.GetOrders(m_dtmLastSyncedOrders)
        Dim oList As List(Of Model.Order) = oResponse
        Dim intCount As Integer = oList.Count
        Dim oOrderImporting As New clsSMSOrderImporting(m_strConnectionString_PCS, m_strConnectionString_SMS)
        Dim strOrderSO As String = ""

        Log.LogInfo("SalesForce - Start Importing " & intCount.ToString() & " Sales Orders")
        If Not bgImportData Is Nothing Then bgImportData.ReportProgress(0, "Start Importing " & intCount.ToString() & " Sales Orders. Please wait...")

        ' With zero orders the loop doesn't run, so the progress division inside it never divides
        ' by zero.
        For intIndex As Integer = 0 To intCount - 1
            If bgImportData IsNot Nothing Then
                If bgImportData.CancellationPending Then Exit For
            End If

            Try
                Dim oItem As Model.Order = oList(intIndex)
                Dim oSO As New Models.Order

                'Map SO
                oSO.OrderNumber = oItem.orderNumber
                ' The order number is captured before the lines are mapped, so an exception while
                ' mapping lines or importing names this order in the error text.
                strOrderSO = oSO.OrderNumber
                ' The local company code is taken from the order's companyID field.
                oSO.CompanyCode = oItem.companyID
                ' Both the order date and the checkout date come from the same checkout date.
                oSO.OrderDate = oItem.orderCheckOutDate
                oSO.OrderCheckoutDate = oItem.orderCheckOutDate
                oSO.OrderNotes = oItem.orderInstructions
                oSO.OrderLines = New List(Of OrderLine)

                ' Each line keeps only the PLU code, the parsed quantity and the item type as UOM.
                For Each oItemSO In oItem.orderLineItems
                    Dim oLine As New Models.OrderLine
                    oLine.ItemCode = oItemSO.productPLUCode
                    oLine.Quantity = clsGeneralMethods.ParseDecimal(oItemSO.itemQuantity, -1, 0D)
                    oLine.UOM = oItemSO.orderItemType
                    oSO.OrderLines.Add(oLine)
                Next

                oOrderImporting.ImportOrderEDI(oSO, "", False, True, False, True, False, False, False, 1, False, Nothing, 1, False)
            Catch ex As Exception
                ' Appending text here, rather than throwing, is what lets ImportData see that at
                ' least one order failed.
                m_strErrorMsg &= "---SO '" & strOrderSO & "' Error: ---" & vbCrLf & ex.Message & vbCrLf
            End Try

            If Not bgImportData Is Nothing Then
                bgImportData.ReportProgress(Convert.ToInt32(intIndex * (100 / intCount)))
            End If
        Next

        If Not bgImportData Is Nothing Then bgImportData.ReportProgress(100)
        If m_strErrorMsg.Trim.Length > 0 Then Log.LogError(m_strErrorMsg)

        Return m_strErrorMsg
    End Function


    ''' <summary>
    ''' An Async Sub can't be awaited, so the caller regains control at the first Await while the
    ''' sync continues. The method reloads the config, connects, then imports customers and then
    ''' orders, each in its own Try so a customer failure doesn't block the order import. The
    ''' connection result is not checked.
    ''' </summary>
    Public Async Sub ImportData()
        If m_blnEnableIntegration Then
            GetSalesForceConfiguration()
            Await IniSalesForceConnection()

            'Import Customers
            Try
                m_dtmSyncStarted = Date.Now
                Await ImportCustomers()
                ' The customer watermark advances whenever ImportCustomers finishes without
                ' throwing, even if it appended error text.
                clsSMSConfig.SetConfigItem(m_strConnectionString_SMS, "SalesForceLastSyncedCustomers", m_dtmSyncStarted)
                Log.LogInfo("SalesForce - End Importing Customers")
            Catch ex As Exception
                Log.LogError("SalesForce - Importing Customers Error: " & ex.Message)
            End Try

            'Import Sales Orders
            Try
                m_dtmSyncStarted = Date.Now
                ' Example: the field is 40 characters before the import and 40 after, so the
                ' watermark is saved. If one order fails and adds 60 characters, it is not saved,
                ' and every order since the old watermark, including those that succeeded, is
                ' fetched again next run.
                Dim intErrorLength As Integer = m_strErrorMsg.Length
                Await ImportSalesOrders()
                If m_strErrorMsg.Length = intErrorLength Then
                    clsSMSConfig.SetConfigItem(m_strConnectionString_SMS, "SalesForceLastSyncedOrders", m_dtmSyncStarted)
                End If
                Log.LogInfo("SalesForce - End Importing Orders")
            Catch ex As Exception
                Log.LogError("SalesForce - Importing Sales Orders Error: " & ex.Message)
            End Try
        Else
            Log.LogInfo("SalesForce - Integration mode is disabled.")
        End If
    End Sub
    ''' <summary>
    ''' Only the CSV export runs here. The body has no Await, so it runs to completion before
    ''' returning despite the Async modifier.
    ''' </summary>
    Public Async Sub ExportData()
        If m_blnEnableIntegration Then
            Try
                Dim strExportError As String = ExportSalesCallsToCSV()
                ' The returned string can include errors left in the shared field by earlier
                ' steps, not only this export's.
                If strExportError.Trim.Length > 0 Then Log.LogError("SalesForce - Sales/Calls to CSV: " & strExportError)
            Catch ex As Exception
                Log.LogError("SalesForce - Sales/Calls to CSV: " & ex.Message)
            End Try
        Else
            Log.LogInfo("SalesForce - Integration mode is disabled.")
        End If
    End Sub

    ''' <summary>
    ''' Builds one Customer per company row returned for exporting and sends the whole list in a
    ''' single wrapper call. Success is a blank or "OK" response; anything else is appended to the
    ''' shared error field and returned.
    ''' </summary>
    Public Async Function ExportCustomersToSalesForce(Optional bgImportData As System.ComponentModel.BackgroundWorker = Nothing) As Task(Of String)
        Dim strResponse As String = ""
        Dim oDataTable As DataTable = clsSMSCompany.GetCompanyListForSalesForceExporting(m_strConnectionString_SMS)
        Dim intCount As Integer = oDataTable.Rows.Count
        Dim oCustomers As New Customers
        Dim oList As New List(Of Customer)()

        Log.LogInfo("SalesForce - Start Exporting " & intCount.ToString() & " Customers")
        If Not bgImportData Is Nothing Then bgImportData.ReportProgress(0, "Start Exporting " & intCount.ToString() & " Customers to SalesForce. Please wait...")

        For intIndex As Integer = 0 To intCount - 1
            Dim oRowItem As DataRow = oDataTable.Rows(intIndex)

            Dim oItem As New Customer
            ' Appending an empty string turns a NULL column value into a String, so each property
            ' receives text rather than DBNull.
            oItem.phone = oRowItem("CompanyTel") & ""
            oItem.firstName = oRowItem("CompanyContactFirstName") & ""
            oItem.lastName = oRowItem("CompanyContactLastName") & ""
            oItem.inactive = False
            oItem.fax = oRowItem("CompanyFax") & ""
            oItem.email = oRowItem("CompanyEmailAddress") & ""
            oItem.description = ""

            oItem.contactSFID = oRowItem("SalesForceContactSFID") & ""
            oItem.companyName = oRowItem("CompanyName") & ""
            oItem.companyId = oRowItem("CompanyID") & ""
            oItem.billingStreet = oRowItem("CompanyAddress") & ""
            oItem.billingState = oRowItem("StateName") & ""
            oItem.billingPostCode = oRowItem("SuburbPostcode") & ""
            oItem.billingCity = oRowItem("SuburbName") & ""
            ' The stored SalesForce IDs are sent back, and they are blank for companies that have
            ' none.
            oItem.accountSFID = oRowItem("SalesForceAccountSFID") & ""

            oList.Add(oItem)

            If Not bgImportData Is Nothing Then
                bgImportData.ReportProgress(Convert.ToInt32(intIndex * (100 / intCount)))
            End If
        Next

        oCustomers.cstmrList = oList
        ' The wrapper is called only when there is at least one row. Otherwise strResponse stays
        ' blank, which counts as success below.
        If oList.Count > 0 Then
            strResponse = Await m_objSalesForceWrapper.ImportCustomers(oCustomers, 5)
        End If

        ' Under Option Compare Text, a response of "ok" or "Ok" also counts as success and is not
        ' recorded as an error.
        If strResponse.Trim.Length > 0 AndAlso strResponse <> "OK" Then
            m_strErrorMsg &= strResponse
        End If

        If Not bgImportData Is Nothing Then bgImportData.ReportProgress(100)
        If m_strErrorMsg.Trim.Length > 0 Then Log.LogError(m_strErrorMsg)

        Return m_strErrorMsg
    End Function

    ''' <summary>
    ''' Builds one Product per product row returned for exporting, using the PLU code as the product
    ''' ID and the description as both name and description. The list is sent in a single wrapper
    ''' call, and the same success rule as the customer export applies.
    ''' </summary>
    Public Async Function ExportProductsToSalesForce(Optional bgImportData As System.ComponentModel.BackgroundWorker = Nothing) As Task(Of String)
        Dim strResponse As String = ""
        Dim oDataTable As DataTable = clsSMSProduct.GetProductListForSalesForceExporting(m_strConnectionString_SMS)
        Dim intCount As Integer = oDataTable.Rows.Count
        Dim oProducts As New Products
        Dim oList As New List(Of Product)()

        Log.LogInfo("SalesForce - Start Exporting " & intCount.ToString() & " Products")
        If Not bgImportData Is Nothing Then bgImportData.ReportProgress(0, "Start Exporting " & intCount.ToString() & " Products to SalesForce. Please wait...")

        For intIndex As Integer = 0 To intCount - 1
            Dim oRowItem As DataRow = oDataTable.Rows(intIndex)
            Dim strPLUCode As String = oRowItem("ProductPLUCode") & ""
            Dim strProductDescription As String = oRowItem("ProductDescription") & ""
            ' The price is parsed to Decimal before being assigned to the product amount.
            Dim dblProductPrice As Decimal = clsGeneralMethods.ParseDecimal(oRowItem("ProductPrice"), -1, 0D)

            Dim oItem As New Product
            ' The ID is assigned the raw column value, without the empty-string append used for
            ' the other text fields.
            oItem.productId = oRowItem("ProductPLUCode")
            oItem.productName = strProductDescription
            oItem.prodDescription = strProductDescription
            oItem.amount = dblProductPrice
            oItem.isActive = True
            oList.Add(oItem)

            If Not bgImportData Is Nothing Then
                bgImportData.ReportProgress(Convert.ToInt32(intIndex * (100 / intCount)))
            End If
        Next

        oProducts.prdList = oList
        If oList.Count > 0 Then
            strResponse = Await m_objSalesForceWrapper.ImportProducts(oProducts, 5)
        End If

        ' A blank response, from an empty list or from the wrapper, is treated as success.
        If strResponse.Trim.Length > 0 AndAlso strResponse <> "OK" Then
            m_strErrorMsg &= strResponse
        End If

        If Not bgImportData Is Nothing Then bgImportData.ReportProgress(100)
        If m_strErrorMsg.Trim.Length > 0 Then Log.LogError(m_strErrorMsg)

        Return m_strErrorMsg
    End Function



End Class
End Namespace
