' Imports customer orders into the SMS database, taking some prices from a second PCS database.
' ImportOrder resolves the company, then either inserts a new order or refreshes an existing one
' with the same number, and inserts or updates its lines. ImportOrderSaleForce inserts new orders
' only and tries more product and company lookups. Both run lookups and config writes on one SMS
' connection and send every order write through a transaction on a second SMS connection, which is
' committed only when every line resolved. Calling ResetOrderSync before a batch of ImportOrder
' calls and ResetOrderStatus after it marks each active order that the batch did not import as
' inactive and exported.
Imports System.Data.SqlClient
Imports Valtatia.Logging

Namespace SMSWinForm
''' <summary>
''' Holds only the two connection strings; each method opens and closes its own connections, so an
''' instance keeps nothing open between calls.
''' </summary>
Public Class clsSMSOrderInporting
    ''' <summary>
    ''' PCS connection string, used by the import methods for price lookups.
    ''' </summary>
    Dim m_strConnectionString_PCS As String = ""
    ''' <summary>
    ''' SMS connection string, used for order reads and writes and for config values.
    ''' </summary>
    Dim m_strConnectionString_SMS As String = ""
    Sub New(ByVal strPCSConnection As String, ByVal strSMSConnection As String)
        m_strConnectionString_PCS = strPCSConnection
        m_strConnectionString_SMS = strSMSConnection
    End Sub
    ''' <summary>
    ''' Clears the sync flag on every active order and returns the number of rows changed, or 0 when
    ''' the connection cannot open or the update throws, since the exception is caught and intResult
    ''' keeps its default.
    ''' </summary>
    Function ResetOrderSync() As Integer
        Dim strSQL As String
        Dim intResult As Integer

        Try
            Using SQLConnection_SMS As New SqlConnection(m_strConnectionString_SMS)
                SQLConnection_SMS.Open()

                strSQL = "UPDATE Orders SET OrderIsSync = 0" & _
                " WHERE (OrderInactive = 0)"

                Using objSQLCommand As New SqlCommand(strSQL, SQLConnection_SMS)
                    intResult = objSQLCommand.ExecuteNonQuery
                End Using

                SQLConnection_SMS.Close()
            End Using
        Catch ex As Exception

        End Try

        Return intResult
    End Function
    ''' <summary>
    ''' Marks every order whose sync flag is still 0 as inactive and exported, returning the rows
    ''' changed or 0 on any error. After ResetOrderSync and a batch of ImportOrder calls, which set
    ''' OrderIsSync to True, the orders still at 0 are the active ones the batch did not import.
    ''' </summary>
    Function ResetOrderStatus() As Integer
        Dim strSQL As String
        Dim intResult As Integer

        Try
            Using SQLConnection_SMS As New SqlConnection(m_strConnectionString_SMS)
                SQLConnection_SMS.Open()

                strSQL = "UPDATE Orders SET OrderInactive = 1, OrderExported = 1" & _
                " WHERE (OrderIsSync = 0)"

                Using objSQLCommand As New SqlCommand(strSQL, SQLConnection_SMS)
                    intResult = objSQLCommand.ExecuteNonQuery
                End Using

                SQLConnection_SMS.Close()
            End Using
        Catch ex As Exception

        End Try

        Return intResult
    End Function
    ''' <summary>
    ''' Resolves the company, finds or creates the order by number and writes each line, all in one
    ''' transaction that is committed only if every line's product was found. An existing order with
    ''' the same number for the company is updated, not rejected.
    ''' </summary>
    Sub ImportOrder(ByVal objOrder As Models.Order, ByVal strDefaultSMSCompanyCode As String, Optional ByVal blnThrowOrderExistingMsg As Boolean = True, Optional intCurrentEmmployeeIDLogin As Integer = 1)
        Dim objSQLTransaction_SMS As SqlTransaction = Nothing
        ' Lookups, config reads and config inserts use this connection, outside the transaction,
        ' so config defaults inserted below persist even when the import later fails.
        Dim objSqlConn_SMS As New SqlConnection(m_strConnectionString_SMS)
        ' Second connection to the same SMS database; it carries the transaction that all order
        ' and order-line writes go through.
        Dim objSqlConn_SMS_Trans As New SqlConnection(m_strConnectionString_SMS)
        Dim objSQLConnection_PCS As New SqlConnection(m_strConnectionString_PCS)
        Dim lngCompanyID As Long = -1
        Dim strSMSCompanyCode As String = ""
        Dim strSMSCompanyName As String = ""
        Dim datOrderDate, datDeliveryDate As DateTime
        Dim strOrderInstructions As String = ""
        Dim strOrderNotes As String = ""
        Dim strOrderNumber As String = ""
        Dim intLocationID As Integer
        Dim strAccount As String
        Dim lngOrderID As Long = -1
        Dim strErrorMsg As String = ""

        Try
            objSqlConn_SMS.Open()
            objSqlConn_SMS_Trans.Open()
            objSQLConnection_PCS.Open()

            objSQLTransaction_SMS = objSqlConn_SMS_Trans.BeginTransaction("UploadOrderTransaction")

            Dim blnOrderFound As Boolean
            ' ImportOrderPicked decides whether lines arrive as already picked. When the key is
            ' missing, it is created as FALSE so later imports find it.
            Dim strImportOrderPicked As String = clsSMSConfig.GetValue(objSqlConn_SMS, "ImportOrderPicked")
            If String.IsNullOrEmpty(strImportOrderPicked) = True Then
                strImportOrderPicked = "FALSE"
                clsSMSConfig.Insert(objSqlConn_SMS, "ImportOrderPicked", strImportOrderPicked)
            End If

            strSMSCompanyName = objOrder.CompanyName
            strSMSCompanyCode = objOrder.CompanyCode
            If strSMSCompanyName Is Nothing Then
                strSMSCompanyName = ""
            End If
            If strSMSCompanyCode Is Nothing Then
                strSMSCompanyCode = ""
            End If

            ' The default code stands in only when the order gives neither a name nor a code. A
            ' name alone skips the code lookups and goes to the name lookup below.
            If strSMSCompanyName.Trim.Length = 0 And strSMSCompanyCode.Trim.Length = 0 Then
                strSMSCompanyCode = strDefaultSMSCompanyCode
            End If
            If strSMSCompanyCode.Trim.Length > 0 Then
                ' The code is tried first as a company account name and, if that gives a negative
                ' ID, as a company code. For example, code C1 with no matching account gives -1,
                ' then the company-code lookup runs.
                lngCompanyID = clsSMSCompanyAccount.GetCompanyIDByAccountName(objSqlConn_SMS, strSMSCompanyCode)
                If lngCompanyID < 0 Then
                    lngCompanyID = clsSMSCompany.GetIDByCompanyCode(objSqlConn_SMS, strSMSCompanyCode)
                End If
            End If

            ' Any result of 0 or less falls back to a lookup by name. If that fails too, the
            ' import stops before anything has been written.
            If lngCompanyID <= 0 Then
                If strSMSCompanyName.Length > 0 Then
                    lngCompanyID = clsSMSCompany.GetIDByName(objSqlConn_SMS, strSMSCompanyName)
                End If
                If lngCompanyID <= 0 Then
                    Throw New Exception("Customer name - " & strSMSCompanyName & " does Not exists in the system.")
                End If
            End If
            ' In Visual Basic a Nothing string equals "", so a missing order date becomes now and
            ' a missing delivery date becomes this time tomorrow.
            If objOrder.OrderDate <> "" Then
                datOrderDate = clsGeneralMethods.ParseDateTime(objOrder.OrderDate.Trim)
            Else
                datOrderDate = System.DateTime.Now
            End If
            If objOrder.DeliveryDate <> "" Then
                datDeliveryDate = clsGeneralMethods.ParseDateTime(objOrder.DeliveryDate)
            Else
                datDeliveryDate = System.DateTime.Now.AddDays(1)
            End If

            strOrderNotes = objOrder.OrderNotes
            strOrderInstructions = objOrder.OrderInstructions
            strOrderNumber = objOrder.OrderNumber
            ' The ID of the first product location is passed to the order insert.
            intLocationID = clsSMSProductLocation.GetFirstID(objSqlConn_SMS)

            ' A return of 0 means this company has no order with this number; any other value is
            ' the existing order's ID and selects the update path.
            lngOrderID = clsSMSOrders.CheckByOrderNumber(objSqlConn_SMS, lngCompanyID, strOrderNumber)
            If lngOrderID = 0 Then
                blnOrderFound = False
                ' The insert runs inside the transaction, so the new order exists only there until
                ' commit.
                lngOrderID = clsSMSOrders.Insert(objSqlConn_SMS_Trans, objSQLTransaction_SMS, intCurrentEmmployeeIDLogin, datOrderDate, strOrderInstructions, False, False,
                               datDeliveryDate, False, strOrderNumber,
                               False, lngCompanyID, strOrderNotes, False, False, False, 0, 0, "",
                               False, Now, False, intLocationID, False, "", "",
                               Nothing, Nothing, Nothing, 0D, False, Nothing, 0D, 0D, Nothing, Nothing, "EDI Importing", 0D, Nothing)
                ' The account number is the InvoiceNoPrefix config value followed by the new ID,
                ' so prefix P and ID 1052 give P1052. It needs the ID, so it can only be set by an
                ' update after the insert.
                strAccount = clsSMSConfig.GetValue(objSqlConn_SMS, "InvoiceNoPrefix") & lngOrderID.ToString
                'update new invoice no
                clsSMSOrders.Update(objSqlConn_SMS_Trans, objSQLTransaction_SMS, lngOrderID, New SqlParameter("@OrderAccountID", strAccount),
                                                                               New SqlParameter("@OrderIsSync ", True))

            Else
                blnOrderFound = True
                ' An existing order is made active again, marked not exported and synced, and
                ' given the new dates and instructions. Its notes, company and location keep their
                ' values.
                clsSMSOrders.Update(objSqlConn_SMS_Trans, objSQLTransaction_SMS, lngOrderID, New SqlParameter("@OrderedDate", datOrderDate), New SqlParameter("@OrderCheckoutDate", datDeliveryDate), New SqlParameter("@OrderInactive", False), New SqlParameter("@OrderExported", False), New SqlParameter("@OrderIsSync ", True), New SqlParameter("@OrderInstructions", strOrderInstructions))

            End If

            ' A line whose product cannot be resolved adds a message to strErrorMsg and is
            ' skipped, so all bad lines are reported together when the import fails.
            For Each objOrderLine As Models.OrderLine In objOrder.OrderLines

                Dim strCustomerProdCode As String = If(objOrderLine.CustomerCodeCode, "")
                Dim strProdCode As String = If(objOrderLine.ItemCode, "")
                Dim strComment As String = objOrderLine.Notes
                If strComment Is Nothing Then
                    strComment = ""
                End If
                Dim decOrderQuantity, decUnitPrice As Decimal
                Dim strUOMCode As String = objOrderLine.UOM
                If strUOMCode Is Nothing Then
                    strUOMCode = ""
                End If
                Dim strQuantityType As String = ""
                Dim decWeight, decQuantity As Decimal
                Dim blnNoOrderedWeight As Boolean
                Dim intProductID As Integer = -1

                strUOMCode = strUOMCode.Trim.ToUpper

                Dim objDataTable As DataTable
                Dim blnIsWeightBased As Boolean
                Dim decProductCost As Decimal

                ' Line must hold a value: reading Value of an empty Nullable throws and ends the
                ' import. The number is passed as given to both the detail update and the detail
                ' insert.
                Dim intOrderLine As Integer = objOrderLine.Line.Value
                ' A quantity that is not numeric, including an empty one, defaults to 1; "2.5"
                ' gives 2.5 and "abc" gives 1.
                If IsNumeric(objOrderLine.Quantity) = True Then
                    decOrderQuantity = CDec(objOrderLine.Quantity)
                Else
                    decOrderQuantity = 1
                End If

                ' When a PLU is given, it decides the product and the customer code is ignored.
                ' Only without a PLU is the customer code mapped to a product, and that product's
                ' PLU is fetched because pricing and the weight check below need it.
                If strProdCode.Trim.Length = 0 And strCustomerProdCode.Trim.Length = 0 Then
                    strErrorMsg &= "Product Code is empty!" & vbCrLf
                    Continue For
                End If

                'Check if exists product plu code
                If strProdCode.Trim.Length = 0 Then
                    'check if exists Customer Product Code
                    objDataTable = clsSMSCustomerCode.GetDataTable(objSqlConn_SMS, New SqlParameter("@CustomerCodeCode", strCustomerProdCode))
                    If objDataTable.Rows.Count = 0 Then
                        strErrorMsg &= "Product - CustomerCodeCode " & strCustomerProdCode & " does Not exists in the system." & vbCrLf
                        Continue For
                    Else
                        'get product ID via customer codes
                        intProductID = objDataTable.Rows(0)("ProductID")
                        'get product plu 
                        strProdCode = clsSMSProduct.GetPLUCode(objSqlConn_SMS, intProductID)
                    End If
                Else
                    ' -1 means no product has this PLU.
                    intProductID = clsSMSProduct.GetIDByPLU(objSqlConn_SMS, strProdCode)
                    If intProductID = -1 Then
                        strErrorMsg &= "Product - PLU " & strProdCode & " does Not exists in the system." & vbCrLf
                        Continue For
                    End If
                End If


                ' Units are compared trimmed and upper-cased: "kg", "Kilogram" and "kilograms"
                ' become KILO, "ea" becomes EACH, and any other code, such as BOX, passes through
                ' unchanged.
                If strUOMCode <> "KG" Then
                    If strUOMCode = "KILOGRAM" Then
                        strQuantityType = "KILO"
                    ElseIf strUOMCode = "KILOGRAMS" Then
                        strQuantityType = "KILO"
                    ElseIf strUOMCode = "EA" Then
                        strQuantityType = "EACH"
                    Else
                        strQuantityType = strUOMCode
                    End If
                Else
                    strQuantityType = "KILO"
                End If
                ' Only an empty unit falls back to the product's own order type.
                If strQuantityType.Trim.Length = 0 Then

                    strQuantityType = clsSMSProduct.GetProductTypeOrder(objSqlConn_SMS, intProductID)
                End If
                ' Config is read again for each line. A missing DefaultUsePCSPrice is stored as
                ' the text False, because the Boolean is converted to a string; CBool below parses
                ' it back.
                Dim strDefaultUsePCSPrice As String = clsSMSConfig.GetValue(objSqlConn_SMS, "DefaultUsePCSPrice")
                If String.IsNullOrEmpty(strDefaultUsePCSPrice) = True Then
                    strDefaultUsePCSPrice = False
                    clsSMSConfig.Insert(objSqlConn_SMS, "DefaultUsePCSPrice", strDefaultUsePCSPrice)
                End If

                'Determine whether to use pricing category logic settings
                Dim strImportOrderUsePricingLogic As String = clsSMSConfig.GetValue(objSqlConn_SMS, "ImportOrderUsePricingLogic")
                ' A missing ImportOrderUsePricingLogic is stored as True here but as False in
                ' ImportOrderSaleForce. Both methods share the key, so whichever runs first on a
                ' database sets the value for both.
                If String.IsNullOrEmpty(strImportOrderUsePricingLogic) = True Then
                    strImportOrderUsePricingLogic = True
                    clsSMSConfig.Insert(objSqlConn_SMS, "ImportOrderUsePricingLogic", strImportOrderUsePricingLogic)
                End If

                'generate unit price
                If CBool(strDefaultUsePCSPrice) = True Then
                    ' Price is chosen in this order: the PCS price for the company when
                    ' DefaultUsePCSPrice is true; otherwise pricing logic if enabled; otherwise
                    ' the line's ex-GST price.
                    decUnitPrice = clsAccountingFunctions.GetProductPrice(objSQLConnection_PCS, lngCompanyID, strProdCode)
                    ' A PCS company price under one cent, such as 0.005, counts as none and is
                    ' replaced by the PCS product price.
                    If Convert.ToDouble(decUnitPrice) <= 0.009 Then
                        decUnitPrice = PlantControlSystem.clsPCSProduct.GetPrice(objSQLConnection_PCS, strProdCode)
                    End If
                ElseIf CBool(strImportOrderUsePricingLogic) = True Then
                    decUnitPrice = clsSMSProduct.GetPricingLogic(objSqlConn_SMS, objSQLConnection_PCS, lngCompanyID, strProdCode, Now)
                Else
                    decUnitPrice = objOrderLine.PriceExGST
                    ' A file price of 0 or less is replaced by the SMS product price.
                    If decUnitPrice <= 0 Then decUnitPrice = clsSMSProduct.GetPrice(objSqlConn_SMS, intProductID)
                End If

                ' The weight check uses the PLU, which the customer-code path fetched above.
                blnIsWeightBased = clsSMSProduct.IsWeightBased(objSqlConn_SMS, strProdCode)
                decProductCost = clsSMSProduct.GetCost(objSqlConn_SMS, intProductID)

                ' UCase makes the setting case-insensitive. When picked, a weight-based line with
                ' 2.5 ordered gets weight 2.5 and quantity 1, and a counted line with 3 ordered
                ' gets weight 0 and quantity 3. When not picked, both stay 0 and only the ordered
                ' quantity is stored.
                If UCase(strImportOrderPicked) = "TRUE" Then
                    If blnIsWeightBased = True Then
                        decWeight = decOrderQuantity
                        decQuantity = 1
                        blnNoOrderedWeight = True
                    Else
                        decWeight = 0
                        decQuantity = decOrderQuantity
                        blnNoOrderedWeight = True
                    End If
                Else
                    decWeight = 0
                    decQuantity = 0
                    blnNoOrderedWeight = False
                End If
                ' Lines of an order found by number go through the detail update; lines of a new
                ' order are inserted.
                If blnOrderFound = True Then
                    clsSMSOrdersDetails.Update(objSqlConn_SMS_Trans, objSQLTransaction_SMS, lngOrderID, intProductID, strQuantityType, decUnitPrice, decOrderQuantity, decWeight,
                                                        blnNoOrderedWeight, "", blnIsWeightBased, 0, strComment, decQuantity, intOrderLine, Nothing, Nothing, Nothing, decProductCost)
                Else
                    Log.LogInfo("Order ID:" & lngOrderID & " Order No.:" & strOrderNumber & " Product ID:" & intProductID.ToString)
                    clsSMSOrdersDetails.Insert(objSqlConn_SMS_Trans, objSQLTransaction_SMS, lngOrderID, intProductID, strQuantityType, decUnitPrice, decOrderQuantity, decWeight,
                                                          blnNoOrderedWeight, "", blnIsWeightBased, 0, strComment, decQuantity, intOrderLine, Nothing, Nothing, Nothing, decProductCost)
                End If
            Next
            ' Any skipped line fails the whole import here, before commit. The uncommitted
            ' transaction is then disposed in Finally, which rolls back the order and any lines
            ' already written.
            If strErrorMsg.Trim.Length > 0 Then
                Throw New Exception(strErrorMsg)
            End If


            ' If commit fails, a rollback is attempted, its own error is ignored, and the commit
            ' error is rethrown.
            Try
                Log.LogInfo("objSQLTransaction_SMS.Commit()")
                objSQLTransaction_SMS.Commit()
            Catch ex As Exception
                Log.LogInfo("objSQLTransaction_SMS.Commit() Error: " & ex.Message)
                Try
                    objSQLTransaction_SMS.Rollback()
                Catch ex2 As Exception

                End Try
                Throw
            End Try

        Catch ex As Exception
            Throw ex
        Finally
            ' The transaction is Nothing when a connection failed to open before BeginTransaction.
            ' It is disposed before its connection closes.
            If objSQLTransaction_SMS IsNot Nothing Then
                objSQLTransaction_SMS.Dispose()
            End If
            ' All three connections are closed and disposed on success and on failure alike.
            objSqlConn_SMS.Close()
            objSqlConn_SMS_Trans.Close()
            objSQLConnection_PCS.Close()
            objSqlConn_SMS.Dispose()
            objSqlConn_SMS_Trans.Dispose()
            objSQLConnection_PCS.Dispose()


        End Try
    End Sub
    ''' <summary>
    ''' Inserts a new order only. A company is matched by name or vendor name, or by the default
    ''' company code when the order gives neither, and products are matched by PLU or by external codes.
    ''' </summary>
    Sub ImportOrderSaleForce(ByVal objOrder As Models.Order, ByVal strDefaultSMSCompanyCode As String, Optional ByVal blnThrowOrderExistingMsg As Boolean = True, Optional intCurrentEmmployeeIDLogin As Integer = 1)
        Dim objSQLTransaction_SMS As SqlTransaction = Nothing
        Dim objSqlConn_SMS As New SqlConnection(m_strConnectionString_SMS)
        Dim objSqlConn_SMS_Trans As New SqlConnection(m_strConnectionString_SMS)
        Dim objSQLConnection_PCS As New SqlConnection(m_strConnectionString_PCS)
        Dim lngCompanyID As Long = -1
        Dim strSMSCompanyCode As String = ""
        Dim strSMSCompanyName As String = ""
        Dim datOrderDate, datDeliveryDate As DateTime
        Dim strOrderInstructions As String = ""
        Dim strOrderNotes As String = ""
        Dim strOrderNumber As String = ""
        Dim intLocationID As Integer
        Dim strAccount As String
        Dim lngOrderID As Long = -1
        Dim strErrorMsg As String = ""

        Try
            objSqlConn_SMS.Open()
            objSqlConn_SMS_Trans.Open()
            objSQLConnection_PCS.Open()

            ' Same split as ImportOrder: lookups and config inserts on objSqlConn_SMS, order
            ' writes in this transaction.
            objSQLTransaction_SMS = objSqlConn_SMS_Trans.BeginTransaction("UploadOrderTransaction")

            Dim strImportOrderPicked As String = clsSMSConfig.GetValue(objSqlConn_SMS, "ImportOrderPicked")
            If String.IsNullOrEmpty(strImportOrderPicked) = True Then
                strImportOrderPicked = "FALSE"
                clsSMSConfig.Insert(objSqlConn_SMS, "ImportOrderPicked", strImportOrderPicked)
            End If

            strSMSCompanyName = objOrder.CompanyName
            strSMSCompanyCode = objOrder.CompanyCode
            If strSMSCompanyName Is Nothing Then
                strSMSCompanyName = ""
            End If
            If strSMSCompanyCode Is Nothing Then
                strSMSCompanyCode = ""
            End If

            ' The order's own CompanyCode is never looked up here. Codes are tried only when the
            ' name and code are both empty and the default code is used, and a null or blank
            ' default skips the code lookups.
            If strSMSCompanyName.Trim.Length = 0 And strSMSCompanyCode.Trim.Length = 0 Then
                strSMSCompanyCode = strDefaultSMSCompanyCode
                If strSMSCompanyCode IsNot Nothing AndAlso strSMSCompanyCode.Trim.Length > 0 Then
                    lngCompanyID = clsSMSCompanyAccount.GetCompanyIDByAccountName(objSqlConn_SMS, strSMSCompanyCode)
                    If lngCompanyID < 0 Then
                        lngCompanyID = clsSMSCompany.GetIDByCompanyCode(objSqlConn_SMS, strSMSCompanyCode)
                    End If
                End If
            End If
            'Check Company/Supplier exists or not in SMS
            If lngCompanyID <= 0 Then
                If strSMSCompanyName.Length > 0 Then
                    lngCompanyID = clsSMSCompany.GetIDByName(objSqlConn_SMS, strSMSCompanyName)
                End If

                If lngCompanyID <= 0 Then
                    ' The vendor-name lookup runs whenever the name lookup failed or was skipped,
                    ' even for an empty name.
                    lngCompanyID = clsSMSCompany.GetIDByVendorName(objSqlConn_SMS, strSMSCompanyName)
                End If

                If lngCompanyID <= 0 Then
                    Throw New Exception("Company name - '" & strSMSCompanyName & "' does not exist in the system. It must match either Company Name and Vendor Name field in SMS.")
                End If

            End If

            If objOrder.OrderDate <> "" Then
                datOrderDate = clsGeneralMethods.ParseDateTime(objOrder.OrderDate.Trim)
            Else
                datOrderDate = System.DateTime.Now
            End If
            If objOrder.DeliveryDate <> "" Then
                datDeliveryDate = clsGeneralMethods.ParseDateTime(objOrder.DeliveryDate)
            Else
                datDeliveryDate = System.DateTime.Now.AddDays(1)
            End If

            ' Null fields become empty strings here, so the insert never receives Nothing for
            ' these three values.
            strOrderNotes = If(objOrder.OrderNotes, "")
            strOrderInstructions = If(objOrder.OrderInstructions, "")
            strOrderNumber = If(objOrder.OrderNumber, "")

            ' An existing number either throws or, with blnThrowOrderExistingMsg False, leaves
            ' through Exit Try. Nothing has been written by then; Finally still disposes the
            ' uncommitted transaction and closes the connections, and the caller sees a normal
            ' return.
            If clsSMSOrders.CheckByOrderNumber(objSqlConn_SMS, lngCompanyID, strOrderNumber) <> 0 Then
                If blnThrowOrderExistingMsg = True Then
                    Throw New Exception("Order Number - " & strOrderNumber & " already exists in the system.")
                End If

                Exit Try
            End If
            ' The location is fetched only on the path that inserts an order.
            intLocationID = clsSMSProductLocation.GetFirstID(objSqlConn_SMS)
            lngOrderID = clsSMSOrders.Insert(objSqlConn_SMS_Trans, objSQLTransaction_SMS, intCurrentEmmployeeIDLogin, datOrderDate, strOrderInstructions, False, False,
                               datDeliveryDate, False, strOrderNumber,
                               False, lngCompanyID, strOrderNotes, False, False, False, 0, 0, "",
                               False, Now, False, intLocationID, False, "", "",
                               Nothing, Nothing, Nothing, 0D, False, Nothing, 0D, 0D, Nothing, Nothing, "EDI Importing", 0D, Nothing)
            ' Same account number as in ImportOrder, prefix followed by the new ID. The update
            ' here sets only the account number and leaves OrderIsSync as the insert left it.
            strAccount = clsSMSConfig.GetValue(objSqlConn_SMS, "InvoiceNoPrefix") & lngOrderID.ToString
            'update new invoice no
            clsSMSOrders.Update(objSqlConn_SMS_Trans, objSQLTransaction_SMS, lngOrderID, New SqlParameter("@OrderAccountID", strAccount))

            ' An indexed loop, because the index supplies the line number below.
            For x As Integer = 0 To objOrder.OrderLines.Count - 1
                Dim objOrderLine As Models.OrderLine = objOrder.OrderLines(x)
                Dim strCustomerProdCode As String = objOrderLine.CustomerCodeCode
                Dim strProdCode As String = objOrderLine.ItemCode
                Dim strComment As String = objOrderLine.Notes
                If strComment Is Nothing Then
                    strComment = ""
                End If
                Dim decOrderQuantity, decUnitPrice As Decimal
                Dim strUOMCode As String = objOrderLine.UOM
                If strUOMCode Is Nothing Then
                    strUOMCode = ""
                End If
                Dim strQuantityType As String = ""
                Dim decWeight, decQuantity As Decimal
                Dim blnNoOrderedWeight As Boolean
                Dim intProductID As Integer = -1

                strUOMCode = strUOMCode.Trim.ToUpper
                If IsNumeric(objOrderLine.Quantity) = True Then
                    decOrderQuantity = CDec(objOrderLine.Quantity)
                Else
                    decOrderQuantity = 1
                End If

                ' String.IsNullOrEmpty is used here, so a code made only of spaces counts as
                ' given.
                If String.IsNullOrEmpty(strProdCode) And String.IsNullOrEmpty(strCustomerProdCode) Then
                    strErrorMsg &= "Product Code is empty!" & vbCrLf
                    Continue For
                End If

                'Check if exists product plu code
                If Not String.IsNullOrEmpty(strProdCode) AndAlso strProdCode.Trim.Length > 0 Then
                    ' The PLU is tried first, and only when it holds more than spaces.
                    intProductID = clsSMSProduct.GetIDByPLU(objSqlConn_SMS, strProdCode)
                End If

                'Check if Sup./Cust. Product Code exists as the not stock product in the system
                If intProductID = -1 Then
                    ' A product not found by PLU, or with no PLU, is looked up by the customer
                    ' code on the product itself, then through the customer code table. Either hit
                    ' replaces strProdCode with the product's PLU, so pricing and the weight check
                    ' use it.
                    intProductID = clsSMSProduct.GetIDByProductCustomerCode(objSqlConn_SMS, strCustomerProdCode)
                    If intProductID = -1 Then
                        'Check if Sup./Cust. Product Code exists as the supplier product code/customer's code
                        Dim objDataTable As DataTable
                        objDataTable = clsSMSCustomerCode.GetDataTable(objSqlConn_SMS, New SqlParameter("@CustomerCodeCode", strCustomerProdCode))
                        If objDataTable.Rows.Count > 0 Then
                            'get product ID via customer codes
                            intProductID = objDataTable.Rows(0)("ProductID")
                            'get product plu 
                            strProdCode = clsSMSProduct.GetPLUCode(objSqlConn_SMS, intProductID)
                        End If
                    Else
                        'get product plu 
                        strProdCode = clsSMSProduct.GetPLUCode(objSqlConn_SMS, intProductID)
                    End If
                End If

                ' The message names both codes, since either could have identified the product.
                If intProductID = -1 Then
                    strErrorMsg &= "Product - PLU '" & strProdCode & "' -  External Code '" & strCustomerProdCode & "' does not exist in the system." & vbCrLf
                    Continue For
                End If


                If strUOMCode <> "KG" Then
                    ' KGM is accepted as kilograms here as well as the units ImportOrder maps.
                    If strUOMCode = "KGM" Then
                        strQuantityType = "KILO"
                    ElseIf strUOMCode = "KILOGRAM" Then
                        strQuantityType = "KILO"
                    ElseIf strUOMCode = "KILOGRAMS" Then
                        strQuantityType = "KILO"
                    ElseIf strUOMCode = "EA" Then
                        strQuantityType = "EACH"
                    Else
                        strQuantityType = strUOMCode
                    End If
                Else
                    strQuantityType = "KILO"
                End If
                If strQuantityType.Trim.Length = 0 Then

                    strQuantityType = clsSMSProduct.GetProductTypeOrder(objSqlConn_SMS, intProductID)
                End If
                Dim strDefaultUsePCSPrice As String = clsSMSConfig.GetValue(objSqlConn_SMS, "DefaultUsePCSPrice")
                If String.IsNullOrEmpty(strDefaultUsePCSPrice) = True Then
                    strDefaultUsePCSPrice = False
                    clsSMSConfig.Insert(objSqlConn_SMS, "DefaultUsePCSPrice", strDefaultUsePCSPrice)
                End If

                'Determine whether to use pricing category logic settings
                Dim strImportOrderUsePricingLogic As String = clsSMSConfig.GetValue(objSqlConn_SMS, "ImportOrderUsePricingLogic")
                If String.IsNullOrEmpty(strImportOrderUsePricingLogic) = True Then
                    ' The missing-key default is False here, True in ImportOrder.
                    strImportOrderUsePricingLogic = False
                    clsSMSConfig.Insert(objSqlConn_SMS, "ImportOrderUsePricingLogic", strImportOrderUsePricingLogic)
                End If

                'generate unit price
                If CBool(strDefaultUsePCSPrice) = True Then
                    decUnitPrice = clsAccountingFunctions.GetProductPrice(objSQLConnection_PCS, lngCompanyID, strProdCode)
                    If Convert.ToDouble(decUnitPrice) <= 0.009 Then
                        decUnitPrice = PlantControlSystem.clsPCSProduct.GetPrice(objSQLConnection_PCS, strProdCode)
                    End If
                ElseIf CBool(strImportOrderUsePricingLogic) = True Then
                    decUnitPrice = clsSMSProduct.GetPricingLogic(objSqlConn_SMS, objSQLConnection_PCS, lngCompanyID, strProdCode, Now)
                Else
                    decUnitPrice = objOrderLine.PriceExGST
                    If decUnitPrice <= 0 Then decUnitPrice = clsSMSProduct.GetPrice(objSqlConn_SMS, intProductID)
                End If

                Dim blnIsWeightBased As Boolean = clsSMSProduct.IsWeightBased(objSqlConn_SMS, strProdCode)
                Dim decProductCost As Decimal = clsSMSProduct.GetCost(objSqlConn_SMS, intProductID)

                If UCase(strImportOrderPicked) = "TRUE" Then
                    If blnIsWeightBased = True Then
                        decWeight = decOrderQuantity
                        decQuantity = 1
                        blnNoOrderedWeight = True
                    Else
                        decWeight = 0
                        decQuantity = decOrderQuantity
                        blnNoOrderedWeight = True
                    End If
                Else
                    decWeight = 0
                    decQuantity = 0
                    blnNoOrderedWeight = False
                End If

                ' Line numbers come from position in the list, not from the file, so the third
                ' line gets 3 even if an earlier line was skipped, leaving a gap.
                Dim intLineNo As Integer = x + 1
                clsSMSOrdersDetails.Insert(objSqlConn_SMS_Trans, objSQLTransaction_SMS, lngOrderID, intProductID, strQuantityType, decUnitPrice, decOrderQuantity, decWeight,
                                                         blnNoOrderedWeight, "", blnIsWeightBased, 0, strComment, decQuantity, intLineNo, Nothing, Nothing, Nothing, decProductCost)
            Next

            ' As in ImportOrder, any unresolved line fails the import before commit and rolls back
            ' everything written so far.
            If strErrorMsg.Trim.Length > 0 Then
                Throw New Exception(strErrorMsg)
            End If


            Try
                ' Commit failure is handled as in ImportOrder, but without logging.
                objSQLTransaction_SMS.Commit()
            Catch ex As Exception
                Try
                    objSQLTransaction_SMS.Rollback()
                Catch ex2 As Exception

                End Try
                Throw
            End Try

        Catch ex As Exception
            Throw ex
        Finally
            ' Cleanup matches ImportOrder and also runs after Exit Try.
            If objSQLTransaction_SMS IsNot Nothing Then
                objSQLTransaction_SMS.Dispose()
            End If
            objSqlConn_SMS.Close()
            objSqlConn_SMS_Trans.Close()
            objSQLConnection_PCS.Close()
            objSqlConn_SMS.Dispose()
            objSqlConn_SMS_Trans.Dispose()
            objSQLConnection_PCS.Dispose()
        End Try
    End Sub

End Class
End Namespace
