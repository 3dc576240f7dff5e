' Imports customer orders into the SMS database and keeps their sync flags in step, drawing
' prices, product data and, in one path, serial-numbered stock from the PCS database. Each import
' method opens two SMS connections and one PCS connection. Most lookups run on the plain SMS
' connection, while order writes go through a transaction on the second SMS connection, so they
' commit together or not at all. Lines are resolved to products, priced, given a unit label and
' picked values, and line errors are gathered and thrown once after the loop. ResetOrderSync and
' ResetOrderStatus work on the OrderIsSync and OrderLocked flags that ImportOrder resets for
' existing orders. Text comparison is set for the file, so = on strings and Select Case ignore
' case.
Option Compare Text

Imports Valtatia.Plugins.PlantControlSystem
Imports System.Data.SqlClient
Imports Valtatia.Logging

Namespace SMSWinForm
''' <summary>
''' Holds only the two connection strings; every method opens and closes its own connections, so an
''' instance carries no other state between calls.
''' </summary>
Public Class clsSMSOrderImporting

	''' <summary>
	''' Connection string for the PCS database, used for PCS prices, average weights and stock
	''' transactions.
	''' </summary>
	Private m_strConnectionString_PCS As String = ""
	''' <summary>
	''' Connection string for the SMS database; each import opens two connections with it, one for
	''' reads and one for the transaction.
	''' </summary>
	Private m_strConnectionString_SMS As String = ""
	''' <summary>
	''' Stores the strings without checking them; a bad string only surfaces when a method first
	''' opens a connection.
	''' </summary>
	Sub New(strPCSConnection As String, strSMSConnection As String)
		m_strConnectionString_PCS = strPCSConnection
		m_strConnectionString_SMS = strSMSConnection
	End Sub

	''' <summary>
	''' Clears OrderIsSync on every active order, then sets OrderLocked on every unlocked order, on
	''' one connection with no transaction, so the first update stays even if the second fails. The
	''' returned count is that of the second statement only. Errors are logged and rethrown. When
	''' ImportOrder later finds an existing order again, it reverses both flags on it, and
	''' ResetOrderStatus relies on that.
	''' </summary>
	Public Function ResetOrderSync() As Integer
		Dim intNoOfRows As Integer
		Try
			Using SQLConnection As New SqlConnection(m_strConnectionString_SMS)
				SQLConnection.Open()
				' We mark complete order to IsSync
				Using objCMD As SqlCommand = SqlCommandFactory.Create("UPDATE Orders SET OrderIsSync = 0 WHERE (OrderInactive = 0)", SQLConnection, Nothing)
					' The row count from this update is overwritten by the next statement, so it
					' is never returned.
					intNoOfRows = objCMD.ExecuteNonQuery
				End Using
				Using objCMD As SqlCommand = SqlCommandFactory.Create("UPDATE Orders SET OrderLocked = 1 WHERE (OrderLocked = 0)", SQLConnection, Nothing)
					intNoOfRows = objCMD.ExecuteNonQuery
				End Using
				SQLConnection.Close()
			End Using
		Catch ex As Exception
			Log.LogError(ex.ToString)
			Throw

		End Try
		Return intNoOfRows
	End Function


	''' <summary>
	''' Reopens orders that are unsynced yet unlocked and, when blnOrderComplete is True, marks
	''' every still-locked active order inactive and exported. Unlike ResetOrderSync, a failure is
	''' only logged, and the method returns whatever count it had by then: 0 if the first statement
	''' failed.
	''' </summary>
	Public Function ResetOrderStatus(blnOrderComplete As Boolean) As Integer
		Dim intNoOfRows As Integer
		Try
			Using SQLConnection As New SqlConnection(m_strConnectionString_SMS)
				SQLConnection.Open()
				Using objCMD As SqlCommand = SqlCommandFactory.Create("UPDATE Orders SET OrderInactive = 0, OrderExported = 0 WHERE (OrderIsSync = 0) AND (OrderLocked = 0)", SQLConnection, Nothing)
					intNoOfRows = objCMD.ExecuteNonQuery
				End Using
				' After ResetOrderSync has locked every order, the ImportOrder update path clears
				' OrderLocked for each order it sees again, so this statement closes only the
				' orders left out of the latest import. Example: active orders 10 and 11 are
				' locked by the reset and only 10 is re-imported, so only 11 becomes inactive and
				' exported.
				If blnOrderComplete Then
					'We mark complete order to complete + Inactive
					Using objCMD As SqlCommand = SqlCommandFactory.Create("UPDATE Orders SET OrderInactive = 1, OrderExported = 1 WHERE (OrderLocked = 1) AND (OrderInactive = 0)", SQLConnection, Nothing)
						intNoOfRows = objCMD.ExecuteNonQuery
					End Using
				End If
				' Logs the count of the last statement run, which is also the value returned.
				Log.LogInfo("Order Count:" & intNoOfRows)
				SQLConnection.Close()
			End Using
		Catch ex As Exception
			Log.LogError(ex.ToString)
		End Try
		Return intNoOfRows
	End Function

	''' <summary>
	''' Creates or refreshes one order by company and order number. A new order is inserted with its
	''' lines. An existing one has its header rewritten with OrderIsSync set and OrderLocked
	''' cleared, and each line goes to the line update instead of the insert. Any line error aborts
	''' the whole order, but only after all lines have been checked.
	''' </summary>
	Public Sub ImportOrder(objOrder As Models.Order, strDefaultSMSCompanyCode As String, Optional blnThrowOrderExistingMsg As Boolean = True, Optional intCurrentEmmployeeIDLogin As Integer = 1)
		Dim objSQLTransaction_SMS As SqlTransaction = Nothing
		' Reads and config inserts use this connection outside the transaction, so a missing
		' config key seeded below stays saved even when the import is rolled back.
		Dim objSQLConnection_SMS As New SqlConnection(m_strConnectionString_SMS)
		' Every order and line write goes through this connection and objSQLTransaction_SMS.
		Dim objSQLConnection_SMS_Q1 As New SqlConnection(m_strConnectionString_SMS)
		' PCS connection, used only for price lookups in this method.
		Dim objSQLConnection_PCS As New SqlConnection(m_strConnectionString_PCS)

		Dim lngCompanyID As Long = -1
		Dim strCompanyCode As String = ""
		Dim strCompanyName As String = ""
		Dim dateOrderedDate As DateTime
		Dim dateOrderedCheckoutDate As DateTime
		Dim strOrderInstructions As String = ""
		Dim strOrderNotes As String = ""
		Dim strOrderNumber As String = ""
		Dim intLocation As Integer
		Dim strOrderAccountID As String
		Dim lngOrderID As Long = -1
		Dim strCacheErrorMsg As String = ""
		Dim blnOrderExisting As Boolean
		Dim strCreditNote As String
		Dim strOrderSource As String
		Dim strOrderCreatedSource As String
		Try
			objSQLConnection_SMS.Open()
			objSQLConnection_SMS_Q1.Open()
			objSQLConnection_PCS.Open()
			' The transaction is opened on the Q1 connection only; statements on the other two
			' connections run outside it.
			objSQLTransaction_SMS = objSQLConnection_SMS_Q1.BeginTransaction("UploadOrderTransaction")

			' Buy End Detection
			Dim strConfigValue As String = clsSMSConfig.GetValue(objSQLConnection_SMS, "ImportOrderPicked")
			' When the ImportOrderPicked key is absent or empty, it is seeded as FALSE, so lines
			' are imported unpicked unless the setting is later turned on.
			If String.IsNullOrEmpty(strConfigValue) Then
				strConfigValue = "FALSE"
				clsSMSConfig.Insert(objSQLConnection_SMS, "ImportOrderPicked", strConfigValue)
			End If

			strCompanyName = objOrder.CompanyName
			If strCompanyName Is Nothing Then strCompanyName = ""
			strCompanyCode = objOrder.CompanyCode
			If strCompanyCode Is Nothing Then strCompanyCode = ""
			' Only when both name and code are blank does the default company code stand in; a
			' name on its own is kept for the name lookup further down.
			If strCompanyName.Trim.Length = 0 And strCompanyCode.Trim.Length = 0 Then
				strCompanyCode = strDefaultSMSCompanyCode
			End If

			' The code is tried first as a company account name, then as a company code. A
			' negative result falls through to the code lookup but 0 does not, though either still
			' reaches the name lookup. Example: the account lookup gives -1 and the code lookup
			' gives 42, so the order goes to company 42.
			If strCompanyCode.Trim.Length > 0 Then
				lngCompanyID = clsSMSCompanyAccount.GetCompanyIDByAccountName(objSQLConnection_SMS, strCompanyCode)
				If lngCompanyID < 0 Then
					lngCompanyID = clsSMSCompany.GetIDByCompanyCode(objSQLConnection_SMS, strCompanyCode)
				End If
			End If

			' Company name is the last resort. If it also yields 0 or less, the import fails
			' before anything is written, and the transaction is discarded in Finally.
			If lngCompanyID <= 0 Then
				If strCompanyName.Length > 0 Then
					lngCompanyID = clsSMSCompany.GetIDByName(objSQLConnection_SMS, strCompanyName)
				End If
				If lngCompanyID <= 0 Then Throw New Exception("Customer name - " & strCompanyName & " does Not exists in the system.")
			End If

			' Comparisons evaluate left to right, so this reads (OrderDate = vbNullString) <>
			' True. VB string comparison treats Nothing as equal to "", so a non-empty date string
			' is parsed and a missing one becomes now.
			If objOrder.OrderDate = vbNullString <> True Then
				dateOrderedDate = clsGeneralMethods.ParseDateTime(objOrder.OrderDate.Trim, "")
			Else
				dateOrderedDate = Date.Now
			End If

			' Same test as above; a missing checkout date defaults to one day after now, so an
			' order imported Monday afternoon checks out Tuesday afternoon.
			If objOrder.OrderCheckoutDate = vbNullString <> True Then
				dateOrderedCheckoutDate = clsGeneralMethods.ParseDateTime(objOrder.OrderCheckoutDate, "")
			Else
				dateOrderedCheckoutDate = Date.Now.AddDays(1)
			End If

			strOrderNotes = objOrder.OrderNotes
			strOrderInstructions = objOrder.OrderInstructions
			strOrderNumber = objOrder.OrderNumber
			strCreditNote = objOrder.CreditNote
			strOrderSource = objOrder.OrderSource
			strOrderCreatedSource = objOrder.OrderCreatedSource
			intLocation = objOrder.OrdersLocationID
			' The lookup is scoped to the company, so the same order number under two companies
			' gives two orders. A result of 0 leads to the insert branch, and any other value is
			' used as an existing order ID.
			lngOrderID = clsSMSOrders.CheckByOrderNumber(objSQLConnection_SMS, lngCompanyID, strOrderNumber)

			If lngOrderID = 0 Then
				blnOrderExisting = False
				' Creates the header inside the transaction and returns the new order ID, which
				' the account ID and every line below depend on.
				lngOrderID = clsSMSOrders.InsertOrderEDI(objSQLConnection_SMS_Q1, objSQLTransaction_SMS _
				, intCurrentEmmployeeIDLogin _
				, dateOrderedDate _
				, strOrderInstructions _
				, False _
				, False _
				, dateOrderedCheckoutDate _
				, False _
				, strOrderNumber _
				, False _
				, lngCompanyID _
				, strOrderNotes _
				, False _
				, False _
				, False _
				, 0 _
				, 0 _
				, "" _
				, False _
				, Now _
				, False _
				, intLocation _
				, False _
				, "" _
				, strCreditNote _
				, Nothing _
				, Nothing _
				, Nothing _
				, 0 _
				, False _
				, Nothing _
				, 0 _
				, 0 _
				, Nothing _
				, Nothing _
				, strOrderSource _
				, 0 _
				, Nothing _
				)

				' The account ID is the InvoiceNoPrefix config value followed by the new ID; with
				' a prefix of INV and order 1234 it becomes INV1234. It can only be built after
				' the insert, because the ID comes from the insert.
				strOrderAccountID = clsSMSConfig.GetValue(objSQLConnection_SMS, "InvoiceNoPrefix") & lngOrderID.ToString
				clsSMSOrders.Update(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, {New SqlParameter("@OrderAccountID", strOrderAccountID), New SqlParameter("@OrderCreatedSource ", strOrderCreatedSource), New SqlParameter("@OrderIsSync ", True)})
			Else
				blnOrderExisting = True

				' Rewrites the dates, instructions, credit note and location, and sets the order
				' active, unexported, synced and unlocked. Clearing OrderLocked is what keeps this
				' order out of the closing step in ResetOrderStatus.
				clsSMSOrders.Update(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, {New SqlParameter("@OrderedDate", dateOrderedDate), New SqlParameter("@OrderCheckoutDate", dateOrderedCheckoutDate), New SqlParameter("@OrderInactive", False), New SqlParameter("@OrderExported", False), New SqlParameter("@OrderIsSync ", True), New SqlParameter("@OrderInstructions", strOrderInstructions), New SqlParameter("@CreditNote", strCreditNote), New SqlParameter("@OrdersLocationID", intLocation), New SqlParameter("@OrderLocked", False)})
			End If


			' Lines are validated one by one. A bad line adds a message to strCacheErrorMsg and is
			' skipped, while writes for earlier good lines stay pending in the transaction until
			' the error check after the loop.
			For Each objOrderLine In objOrder.OrderLines
				Dim strCustomerCodeCode As String = objOrderLine.CustomerCodeCode
				Dim strItemCode As String = objOrderLine.ItemCode
				If strItemCode Is Nothing Then strItemCode = ""
				If strCustomerCodeCode Is Nothing Then strCustomerCodeCode = ""
				Dim strDescription As String = objOrderLine.Notes
				If strDescription Is Nothing Then strDescription = ""
				Dim strUOM As String = objOrderLine.UOM
				If strUOM Is Nothing Then strUOM = ""
				Dim strNote As String = ""
				Dim intOrderLine As Integer = -1

				strUOM = strUOM.Trim.ToUpper
				Dim intLine As Integer = objOrderLine.Line
				Dim decQty As Decimal
				Dim decUnitCost As Decimal
				Dim blnPicked As Boolean
				Dim decPickedQty As Decimal
				Dim decPickedWeight As Decimal
				Dim blnIsWeightBased As Boolean

				'Quantity
				If IsNumeric(objOrderLine.Quantity) Then
					decQty = objOrderLine.Quantity
				Else
					' A non-numeric quantity becomes 1 rather than failing the line.
					decQty = 1
				End If

				' A line needs either an item code or a customer code; with neither, it only adds
				' an error message.
				If strItemCode.Trim.Length = 0 And strCustomerCodeCode.Trim.Length = 0 Then
					strCacheErrorMsg &= "Product Code is empty!" & vbCrLf
					Continue For
				End If

				' Without an item code, the customer code table decides the product, and the first
				' row is taken when there are several. Its PLU is then fetched, because pricing
				' and the weight check below work by PLU.
				If strItemCode.Trim.Length = 0 Then
					Dim dataTable As DataTable = clsSMSCustomerCode.GetDataTable(objSQLConnection_SMS, New SqlParameter("@CustomerCodeCode", strCustomerCodeCode))
					If dataTable.Rows.Count = 0 Then
						strCacheErrorMsg &= "Product - CustomerCodeCode " & strCustomerCodeCode & " does Not exists in the system." & vbCrLf
						Continue For
					End If

					intOrderLine = CInt(dataTable.Rows(0)("ProductID"))
					strItemCode = clsSMSProduct.GetPLUCode(objSQLConnection_SMS, intOrderLine)
				Else
					intOrderLine = clsSMSProduct.GetIDByPLU(objSQLConnection_SMS, strItemCode)
					' GetIDByPLU reports an unknown PLU as -1.
					If intOrderLine = -1 Then
						strCacheErrorMsg &= "Product - PLU " & strItemCode & " does Not exists in the system." & vbCrLf
						Continue For
					End If
				End If

				'UOM
				' Check order line UOM "KG"
				Select Case strUOM
					' Kilogram spellings map to KILO and EA maps to EACH; any other value passes
					' through as it was trimmed and upper-cased earlier, so BOX stays BOX.
					Case "KG"
						strNote = "KILO"
					Case "KILOGRAM"
						strNote = "KILO"
					Case "KILOGRAMS"
						strNote = "KILO"
					Case "EA"
						strNote = "EACH"
					Case Else
						strNote = strUOM
				End Select

				'UOM Empty Logic
				If strNote.Trim.Length = 0 Then
					' Mapping runs before this fallback here, so the product's order type is
					' stored exactly as returned, without any KG to KILO translation.
					strNote = clsSMSProduct.GetProductTypeOrder(objSQLConnection_SMS, intOrderLine)
				End If

				'Price
				Dim strConfigValue_UsePCSPrice As String
				Dim strConfigValue_UsePricingLogic As String
				'UsePCS
				strConfigValue_UsePCSPrice = clsSMSConfig.GetValue(objSQLConnection_SMS, "DefaultUsePCSPrice")
				' These two settings are read, and seeded when missing, on every line; only the
				' first line that finds a key missing inserts it, and later lines read the stored
				' value.
				If String.IsNullOrEmpty(strConfigValue_UsePCSPrice) Then
					' The Boolean is stored as the string False and read back through CBool below;
					' ImportOrderUsePricingLogic is seeded as True the same way.
					strConfigValue_UsePCSPrice = False
					clsSMSConfig.Insert(objSQLConnection_SMS, "DefaultUsePCSPrice", strConfigValue_UsePCSPrice)
				End If

				'UsePricingLogic
				strConfigValue_UsePricingLogic = clsSMSConfig.GetValue(objSQLConnection_SMS, "ImportOrderUsePricingLogic")
				If String.IsNullOrEmpty(strConfigValue_UsePricingLogic) Then
					strConfigValue_UsePricingLogic = True
					clsSMSConfig.Insert(objSQLConnection_SMS, "ImportOrderUsePricingLogic", strConfigValue_UsePricingLogic)
				End If

				' Prices come from one of three sources. If DefaultUsePCSPrice is true, the PCS
				' customer price is used, then the PCS product price. If not, pricing logic is
				' used when enabled. Otherwise the line's own ex-GST price is used, falling back
				' to the SMS product price when it is 0 or less.
				If CBool(strConfigValue_UsePCSPrice) Then
					decUnitCost = clsAccountingFunctions.GetProductPrice(objSQLConnection_PCS, lngCompanyID, strItemCode)
					' A customer price of 0.009 or less counts as no price, so 0 and 0.005 both
					' fall through to the product's general PCS price.
					If CDbl(decUnitCost) <= 0.009 Then
						decUnitCost = PlantControlSystem.clsPCSProduct.GetPrice(objSQLConnection_PCS, strItemCode)
					End If
				ElseIf CBool(strConfigValue_UsePricingLogic) Then
					decUnitCost = clsSMSProduct.GetPricingLogic(objSQLConnection_SMS, objSQLConnection_PCS, lngCompanyID, strItemCode, Now, False)
				Else
					decUnitCost = objOrderLine.PriceExGST
					If decUnitCost <= 0 Then
						decUnitCost = clsSMSProduct.GetPrice(objSQLConnection_SMS, intOrderLine)
					End If
				End If
				' Weight-based status is looked up by PLU, which is why a customer-code line
				' resolves its PLU first.
				blnIsWeightBased = clsSMSProduct.IsWeightBased(objSQLConnection_SMS, strItemCode)

				' The product cost is stored on the line next to the selling price.
				Dim decProductCost As Decimal = clsSMSProduct.GetCost(objSQLConnection_SMS, intOrderLine)

				'BuyEnd 
				If UCase(strConfigValue) = "TRUE" Then
					If blnIsWeightBased Then
						decPickedWeight = decQty
						decPickedQty = 1
						blnPicked = True
					Else
						decPickedWeight = Nothing
						decPickedQty = decQty
						blnPicked = True
					End If
				Else
					decPickedWeight = Nothing
					decPickedQty = Nothing
					blnPicked = False
				End If


				' Existing orders use the line update, keyed by order and product, instead of the
				' insert.
				If blnOrderExisting Then
					clsSMSOrdersDetails.Update(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, intOrderLine, strNote, decUnitCost, decQty _
								 , decPickedWeight, blnPicked, "", blnIsWeightBased, False _
								 , strDescription, decPickedQty, intLine, Nothing, Nothing, Nothing, decProductCost)
				Else
					Log.LogInfo("Order ID:" & lngOrderID & " Order No.:" & strOrderNumber & " Product ID:" & intOrderLine)
					clsSMSOrdersDetails.Insert(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, intOrderLine, strNote, decUnitCost, decQty _
								 , decPickedWeight, blnPicked, "", blnIsWeightBased, False _
								 , strDescription, decPickedQty, intLine, Nothing, Nothing, Nothing, decProductCost)
				End If

			Next

			' Thrown only after every line has been tried, so the message lists all bad lines at
			' once. The commit below is then never reached, and disposing the transaction in
			' Finally rolls back the header and every line.
			If strCacheErrorMsg.Trim.Length > 0 Then
				Throw New Exception(strCacheErrorMsg)
			End If

			' A failed commit is logged, a rollback is attempted with its own errors ignored, and
			' the commit error is rethrown.
			Try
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
			' Disposing an uncommitted transaction rolls it back, which covers every throw and
			' early exit; the connections are then closed and disposed.
			If objSQLTransaction_SMS IsNot Nothing Then objSQLTransaction_SMS.Dispose()
			objSQLConnection_SMS.Close()
			objSQLConnection_SMS_Q1.Close()
			objSQLConnection_PCS.Close()

			objSQLConnection_SMS.Dispose()
			objSQLConnection_SMS_Q1.Dispose()
			objSQLConnection_PCS.Dispose()
		End Try
	End Sub


	''' <summary>
	''' Imports one EDI order with behaviour set by the optional flags. The company is matched
	''' through several fields. Duplicates are checked by OrderID through CheckBySalesForeSFID, by
	''' invoice number and by order number, and a match throws, exits quietly or switches to
	''' updating an existing order. The header is then created unless updating, extra fields are
	''' set, required company products are appended, and each line is resolved, priced, deduplicated
	''' and inserted before the delivery address and the commit.
	''' </summary>
	Public Sub ImportOrderEDI(objOrder As Models.Order, strDefaultSMSCompanyCode As String,
		Optional blnDefaultUseCompanyID As Boolean = False,
		Optional blnCheckOrderNoExisting As Boolean = True,
		Optional blnThrowOrderExistingMsg As Boolean = True,
		Optional blnThrowInvalidItemMsg As Boolean = True,
		Optional blnAutoApproveOrder As Boolean = False,
		Optional blnUpdateDuplicatedItem As Boolean = False,
		Optional blnUpdateOrder As Boolean = False,
		Optional intCurrentEmmployeeIDLogin As Integer = 1,
		Optional blnOverrideUnitPrice As Boolean = False,
		Optional strForceImportPicked As String = Nothing,
		Optional intDefaultOrderTypeID As Integer = 1,
		Optional blnIncludeInactiveProduct As Boolean = False
		)
		Dim objSQLTransaction_SMS As SqlTransaction = Nothing
		Dim objSQLConnection_SMS As New SqlConnection(m_strConnectionString_SMS)
		' Only this connection carries the transaction, and CheckOrderLineExisting runs on it too,
		' so that check sees lines inserted earlier in the same call.
		Dim objSQLConnection_SMS_Q1 As New SqlConnection(m_strConnectionString_SMS)
		Dim objSQLConnection_PCS As New SqlConnection(m_strConnectionString_PCS)

		Dim lngCompanyID As Long = -1
		Dim strCompanyCode As String = ""
		Dim strCompanyName As String = ""
		Dim strCompanyAccountName As String = ""
		Dim strVendorNo As String = ""
		Dim strVendorName As String = ""

		Dim dateOrderedDate As DateTime
		Dim dateOrderedCheckoutDate As DateTime
		Dim dateOrderedDeliveryDate As Nullable(Of DateTime)
		Dim strOrderInstructions As String = ""
		Dim strOrderNotes As String = ""
		Dim strOrderNumber As String = ""
		Dim intLocation As Integer
		Dim strOrderAccountID As String
		Dim lngOrderID As Long = -1
		Dim strOrderID As String = ""
		Dim strCacheErrorMsg As String = ""
		Dim blnOrderExisting As Boolean
		Dim strCreditNote As String = ""
		Dim strImportSource As String
		Dim objFreightCompanyID As Object = Nothing
		Dim intFreightCompanyID As Integer

		Try
			objSQLConnection_SMS.Open()
			objSQLConnection_SMS_Q1.Open()
			objSQLConnection_PCS.Open()
			objSQLTransaction_SMS = objSQLConnection_SMS_Q1.BeginTransaction("UploadOrderTransaction")

			Dim strDefaultCustomerCustomization As String = clsSMSConfig.GetValue(objSQLConnection_SMS, "DefaultCustomerCustomization")
			' Config values are parsed with fallbacks and, unlike in ImportOrder, are never seeded
			' when missing.
			Dim blnDefaultUsePCSPrice As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(objSQLConnection_SMS, "DefaultUsePCSPrice", "FALSE"), False)
			' The parsed Boolean is held in a String variable here and turned back with CBool
			' where prices are chosen.
			Dim blnConfigValue_UsePricingLogic As String = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(objSQLConnection_SMS, "ImportOrderUsePricingLogic", "TRUE"), False)
			' A template ID above 0 turns on template overrides for UOM, notes and price, and
			' makes weight-based status follow the unit label.
			Dim intImportOrderUseTemplateID As Integer = clsGeneralMethods.ParseInteger(clsSMSConfig.GetValue(objSQLConnection_SMS, "ImportOrderUseTemplateID", 0), -1)

			' Buy End Detection
			Dim strConfigValue As String = clsSMSConfig.GetValue(objSQLConnection_SMS, "ImportOrderPicked", "FALSE")
			' A strForceImportPicked value from the caller, even FALSE, overrides the
			' ImportOrderPicked setting for this order.
			If strForceImportPicked IsNot Nothing Then
				strConfigValue = strForceImportPicked
			End If

			strCompanyCode = objOrder.CompanyCode
			If strCompanyCode Is Nothing Then strCompanyCode = ""
			strCompanyName = objOrder.CompanyName
			If strCompanyName Is Nothing Then strCompanyName = ""
			strCompanyAccountName = objOrder.CompanyAccountName
			If strCompanyAccountName Is Nothing Then strCompanyAccountName = ""
			strVendorNo = objOrder.VendorNo
			If strVendorNo Is Nothing Then strVendorNo = ""
			strVendorName = objOrder.VendorName
			If strVendorName Is Nothing Then strVendorName = ""

			' Only an order with neither name nor code falls back to the default company code.
			If strCompanyName.Trim.Length = 0 And strCompanyCode.Trim.Length = 0 Then
				strCompanyCode = strDefaultSMSCompanyCode
			End If

			' Lookups run in a fixed order, each only while no positive ID has been found: code
			' (or company ID when blnDefaultUseCompanyID is set), vendor number, company name,
			' account name, vendor name. Example: with a blank code and vendor number V7 matching,
			' the chain stops at the vendor lookup.
			If strCompanyCode.Length > 0 Then
				If blnDefaultUseCompanyID Then
					lngCompanyID = clsSMSCompany.GetIDByCompanyID(objSQLConnection_SMS, strCompanyCode)
				Else
					lngCompanyID = clsSMSCompany.GetIDByCompanyCode(objSQLConnection_SMS, strCompanyCode)
				End If
			End If
			If lngCompanyID <= 0 And strVendorNo.Length > 0 Then
				lngCompanyID = clsSMSCompany.GetIDByVendorNo(objSQLConnection_SMS, strVendorNo)
			End If
			If lngCompanyID <= 0 And strCompanyName.Length > 0 Then
				lngCompanyID = clsSMSCompany.GetIDByName(objSQLConnection_SMS, strCompanyName)
			End If
			If lngCompanyID <= 0 And strCompanyAccountName.Length > 0 Then
				lngCompanyID = clsSMSCompanyAccount.GetCompanyIDByAccountName(objSQLConnection_SMS, strCompanyAccountName)
			End If
			If lngCompanyID <= 0 And strVendorName.Length > 0 Then
				lngCompanyID = clsSMSCompany.GetIDByVendorName(objSQLConnection_SMS, strVendorName)
			End If

			' The message names whichever fields were supplied, company fields before vendor
			' fields; with nothing supplied at all, the company message is used with empty parts.
			If lngCompanyID <= 0 Then
				If strCompanyCode.Length > 0 Or strCompanyName.Length > 0 Then
					Throw New Exception("Company '" & strCompanyCode & "-" & strCompanyName & "' does not exist in the system. It must match either Company Code, Company Name, Vendor No or Vendor Name field in SMS.")
				ElseIf strVendorNo.Length > 0 Or strVendorName.Length > 0 Then
					Throw New Exception("Vendor/Venue/DC '" & strVendorNo & "-" & strVendorName & "' does not exist in the system. It must match either Company Code, Company Name, Vendor No or Vendor Name field in SMS.")
				Else
					Throw New Exception("Company '" & strCompanyCode & "-" & strCompanyName & "' does not exist in the system. It must match either Company Code, Company Name, Vendor No or Vendor Name field in SMS.")
				End If
			End If
			' Overwrites the caller's order object with the company name stored in SMS.
			objOrder.CompanyName = clsSMSCompany.GetCompanyName(objSQLConnection_SMS, lngCompanyID)

			intFreightCompanyID = clsSMSCompany.GetFreightCompanyID(objSQLConnection_SMS, lngCompanyID)
			' A freight company of -1 is passed on as Nothing, so the header gets no freight
			' company rather than -1.
			If intFreightCompanyID <> -1 Then objFreightCompanyID = intFreightCompanyID

			If objOrder.OrderDate = vbNullString <> True Then
				dateOrderedDate = clsGeneralMethods.ParseDateTime(objOrder.OrderDate.Trim, "")
			Else
				dateOrderedDate = Date.Now
			End If

			If objOrder.OrderCheckoutDate = vbNullString <> True Then
				dateOrderedCheckoutDate = clsGeneralMethods.ParseDateTime(objOrder.OrderCheckoutDate, "")
			Else
				dateOrderedCheckoutDate = Date.Now.AddDays(1)
			End If

			' A missing delivery date copies the checkout date, so it also defaults to one day
			' after now.
			If objOrder.OrderDeliveryDate = vbNullString <> True Then
				dateOrderedDeliveryDate = clsGeneralMethods.ParseDateTime(objOrder.OrderDeliveryDate, "")
			Else
				dateOrderedDeliveryDate = dateOrderedCheckoutDate
			End If

			strOrderNotes = objOrder.OrderNotes
			If strOrderNotes Is Nothing Then strOrderNotes = ""
			strOrderInstructions = objOrder.OrderInstructions
			If strOrderInstructions Is Nothing Then strOrderInstructions = ""
			strOrderNumber = objOrder.OrderNumber
			If strOrderNumber Is Nothing Then strOrderNumber = ""

			strOrderID = objOrder.OrderID
			If strOrderID Is Nothing Then strOrderID = ""
			' The OrderID check runs only when blnThrowOrderExistingMsg is set and always throws
			' on a match; with the flag off, an OrderID already present does not stop the import.
			If strOrderID.Trim.Length > 0 And blnThrowOrderExistingMsg Then
				'Restrict to import order if we ID already available in the database...in order to avoid duplicated order.
				lngOrderID = clsSMSOrders.CheckBySalesForeSFID(objSQLConnection_SMS, strOrderID)
				If lngOrderID > 0 Then
					Throw New Exception("Order SFID  - " & strOrderID & " already exists in the system.")
				End If
			End If

			' A supplied invoice number is stored as the credit note and prevents the generated
			' account ID. If an order already has it, the method throws when
			' blnThrowOrderExistingMsg is set. Otherwise it reuses that order when blnUpdateOrder
			' is set, and if not, leaves the Sub with nothing written.
			If Not String.IsNullOrEmpty(objOrder.InvoiceNo) AndAlso Not objOrder.InvoiceNo.Trim.Length = 0 Then
				'We will restrict to import order if we invoice number is already available in the database...in order to avoid duplicated order.
				Dim blnOrderSupplyOnly As Boolean = False
				Dim decOrderBalance As Decimal = 0.0
				strCreditNote = objOrder.InvoiceNo
				Dim lngInvoiceOrderID As Long = clsSMSOrders.CheckByOrderAccountID(objSQLConnection_SMS, strCreditNote, blnOrderSupplyOnly, decOrderBalance)
				If lngInvoiceOrderID > 0 Then
					If blnThrowOrderExistingMsg Then
						Throw New Exception("Invoice Number - '" & strCreditNote & "' already exists in the system (SMS Order ID: " & lngInvoiceOrderID & ")")
					Else
						If blnUpdateOrder Then
							'update the order
							lngOrderID = lngInvoiceOrderID
						Else
							' Exit Sub still runs Finally, where the unused transaction is
							' disposed and the connections are closed.
							Exit Sub
						End If
					End If
				End If
			End If

			' Skipped only when updating an order found by invoice number. Otherwise, with
			' checking on, a match on company and order number throws or quietly ends the import,
			' depending on blnThrowOrderExistingMsg.
			If blnCheckOrderNoExisting And Not (blnUpdateOrder And lngOrderID > 0) Then
				'We will restrict to import order if we order number is already available in the database...in order to avoid duplicated order.
				lngOrderID = clsSMSOrders.CheckByOrderNumber(objSQLConnection_SMS, lngCompanyID, strOrderNumber)
				If lngOrderID > 0 Then
					If blnThrowOrderExistingMsg Then
						Throw New Exception("Order Number - '" & strOrderNumber & "' already exists in the system (SMS Order ID: " & lngOrderID & ")")
					Else
						Exit Sub
					End If
				End If
			End If

			' The first product location is the default. The FLT customization instead looks up an
			' order location named by the company's CustomText4, and any failure there leaves the
			' default in place.
			Dim intOrderDefaultLocationID As Integer = clsSMSProductLocation.GetFirstID(objSQLConnection_SMS)
			If strDefaultCustomerCustomization.ToUpper = "FLT" Then
				Try
					Dim strOrderLocationName As String = clsSMSCompany.GetCustomText4(objSQLConnection_SMS, lngCompanyID)
					Dim intOrderLocationID As Integer = clsSMSOrdersLocation.GetID(objSQLConnection_SMS, strOrderLocationName)
					If intOrderLocationID <> -1 Then
						intOrderDefaultLocationID = intOrderLocationID
					End If
				Catch ex As Exception

				End Try
			End If
			' The source label records the import and whether auto-approval was asked for, giving
			' EDI Importing or EDI Importing_Approve.
			strImportSource = "EDI Importing"
			If blnAutoApproveOrder Then
				strImportSource &= "_Approve"
			End If

			' In update mode no header is inserted, and the lines below are added to the order
			' held in lngOrderID.
			If blnUpdateOrder Then
				'Do Nothing
			Else
				lngOrderID = clsSMSOrders.InsertOrderEDI(objSQLConnection_SMS_Q1, objSQLTransaction_SMS _
			 , intCurrentEmmployeeIDLogin _
			 , dateOrderedDate _
			 , strOrderInstructions _
			 , False _
			 , False _
			 , dateOrderedCheckoutDate _
			 , objOrder.OrderInactive _
			 , strOrderNumber _
			 , False _
			 , lngCompanyID _
			 , strOrderNotes _
			 , False _
			 , False _
			 , False _
			 , 0 _
			 , 0 _
			 , strCreditNote _
			 , False _
			 , Now _
			 , False _
			 , intOrderDefaultLocationID _
			 , False _
			 , "" _
			 , "" _
			 , Nothing _
			 , Nothing _
			 , objFreightCompanyID _
			 , 0 _
			 , False _
			 , Nothing _
			 , 0 _
			 , 0 _
			 , Nothing _
			 , Nothing _
			 , strImportSource _
			 , 0 _
			 , Nothing _
			 , dateOrderedDeliveryDate
			 )
				' An order that carried an invoice number keeps it in place of a generated account
				' ID; otherwise the prefix plus the new ID is written, as in ImportOrder.
				If strCreditNote.Length = 0 Then
					strOrderAccountID = clsSMSConfig.GetValue(objSQLConnection_SMS, "InvoiceNoPrefix") & lngOrderID.ToString
					clsSMSOrders.Update(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, _
										{New SqlParameter("@OrderAccountID", strOrderAccountID)})
				End If
			End If

			' Optional header fields are collected and written in one update, and nothing is sent
			' when none applies. OrderTypeID is written only when above 1, so the default of 1
			' writes nothing.
			Dim arrParameters As New List(Of SqlParameter)
			If objOrder.CompanyDiscountPercentage > 0 Then
				arrParameters.Add(New SqlParameter("@OrderCompanyDiscount", objOrder.CompanyDiscountPercentage))
			End If

			If intDefaultOrderTypeID > 1 Then
				arrParameters.Add(New SqlParameter("@OrderTypeID", intDefaultOrderTypeID))
			End If

			If objOrder.ExternalOrderID.Trim.Length > 0 Then
				arrParameters.Add(New SqlParameter("@ExternalOrderID", objOrder.ExternalOrderID))
			End If

			If arrParameters.Count > 0 Then
				clsSMSOrders.Update(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, _
										arrParameters.ToArray)
			End If

			'Force Add: Other Required Product
			Dim objOtherRequiredProducts_DataTable As DataTable = clsSMSCompanyProduct.GetRequireProducts(objSQLConnection_SMS, lngCompanyID)
			' Products the company must always receive are appended to the caller's OrderLines
			' with quantity 1 and the product's order type as UOM. They then go through the same
			' loop, so one that was already ordered is merged or reported as a duplicate.
			For Each drow As DataRow In objOtherRequiredProducts_DataTable.Rows
				Dim objOrderLine As New Models.OrderLine
				objOrderLine.ItemCode = drow("ProductPLUCode")
				objOrderLine.Quantity = 1
				objOrderLine.UOM = drow("ProductTypeOrder")
				objOrder.OrderLines.Add(objOrderLine)
			Next

			Dim objSMSOrderTemplateDetails_DataTable As DataTable = Nothing
			If intImportOrderUseTemplateID > 0 Then
				objSMSOrderTemplateDetails_DataTable = clsSMSOrderTemplateDetails.GetOrderTemplateDetails(objSQLConnection_SMS, intImportOrderUseTemplateID)
			End If

			' The upper bound is fixed when the loop starts, and it already includes the appended
			' required products.
			For x As Integer = 0 To objOrder.OrderLines.Count - 1
				Dim objOrderLine As Models.OrderLine = objOrder.OrderLines(x)

				Dim strCustomerCodeCode As String = objOrderLine.CustomerCodeCode
				Dim strItemCode As String = objOrderLine.ItemCode
				Dim strDescription As String = objOrderLine.ItemDescription
				If strItemCode Is Nothing Then strItemCode = ""
				If strCustomerCodeCode Is Nothing Then strCustomerCodeCode = ""
				Dim strGTIN As String = ""
				Dim strUOM As String = objOrderLine.UOM
				If strUOM Is Nothing Then strUOM = ""
				Dim strLineNotes As String = objOrderLine.Notes
				If strLineNotes Is Nothing Then strLineNotes = ""
				Dim strNote As String = ""
				Dim strPriceChangeReason As String = objOrderLine.PriceChangeReason
				If strPriceChangeReason Is Nothing Then strPriceChangeReason = ""
				Dim intOrderLine As Integer = -1

				strUOM = strUOM.Trim.ToUpper

				Dim decQty As Decimal
				Dim decUnitCost As Decimal
				Dim blnPicked As Boolean
				Dim decPickedQty As Decimal
				Dim decPickedWeight As Decimal
				Dim blnIsWeightBased As Boolean

				'Quantity
				If IsNumeric(objOrderLine.Quantity) Then
					decQty = objOrderLine.Quantity
				Else
					decQty = 1
				End If

				' Null and empty codes both count as missing. A code of only spaces passes here
				' but fails every lookup below and gets the not-found message.
				If String.IsNullOrEmpty(strItemCode) And String.IsNullOrEmpty(strCustomerCodeCode) Then
					strCacheErrorMsg &= "Product Code is empty!" & vbCrLf
					Continue For
				End If

				' Products are looked up by PLU first, then by the product's customer code, then
				' through the customer code table.
				If strItemCode.Trim.Length > 0 Then
					intOrderLine = clsSMSProduct.GetIDByPLU(objSQLConnection_SMS, strItemCode)
				End If
				If intOrderLine = -1 And strCustomerCodeCode.Trim.Length > 0 Then
					intOrderLine = clsSMSProduct.GetIDByProductCustomerCode(objSQLConnection_SMS, strCustomerCodeCode)
					If intOrderLine = -1 Then
						Dim objDataTable As DataTable = clsSMSCustomerCode.GetCustomerCodeTable(objSQLConnection_SMS, strCustomerCodeCode)
						' A single row in the customer code table decides the product directly.
						' With several rows, a row whose CustomerCodeDescription starts with the
						' line's item description wins if it is the only such row; otherwise the
						' first row is used. Single quotes are doubled for the filter expression,
						' so Baker's becomes Baker''s.
						If objDataTable.Rows.Count = 1 Then
							intOrderLine = objDataTable.Rows(0)("ProductID")
							strItemCode = clsSMSProduct.GetPLUCode(objSQLConnection_SMS, intOrderLine)
						ElseIf objDataTable.Rows.Count > 1 Then
							Dim drow_multiple() As DataRow = objDataTable.Select("CustomerCodeDescription LIKE '" & Replace(strDescription, "'", "''") & "%'")
							If drow_multiple.Length = 1 Then
								intOrderLine = drow_multiple(0)("ProductID")
							Else
								intOrderLine = objDataTable.Rows(0)("ProductID")
							End If
							strItemCode = clsSMSProduct.GetPLUCode(objSQLConnection_SMS, intOrderLine)
						End If
					End If
				End If

				' No product found: an error is recorded and the line is skipped.
				If intOrderLine = -1 Then
					strCacheErrorMsg &= "Product - PLU '" & strItemCode & "' -  External Code '" & strCustomerCodeCode & "' does not exist in the system." & vbCrLf
					Continue For
				End If

				' The check runs inside the transaction, so two lines for the same product in one
				' order collide. The second adds its quantity to the first when
				' blnUpdateDuplicatedItem is set and is reported otherwise. Example: lines of 5
				' and 3 become one line of 8 with merging on.
				Dim intOrderDetailID As Integer = clsSMSOrdersDetails.CheckOrderLineExisting(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, intOrderLine)
				If intOrderDetailID > 0 Then
					If blnUpdateDuplicatedItem Then
						clsSMSOrdersDetails.AddMoreOrderQty(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, intOrderLine, decQty)
					Else
						strCacheErrorMsg &= "Product - PLU '" & strItemCode & "' -  External Code '" & strCustomerCodeCode & "' duplicated." & vbCrLf
					End If
					Continue For
				End If

				Dim strTemplateOrderLineNote As String = ""
				Dim strTemplateOrderLineUOM As String = ""
				Dim decTemplateOrderLinePrice As Decimal = 0

				' A template row for the product supplies a price and overrides the UOM and notes
				' when those are non-blank; the first matching row is used.
				If objSMSOrderTemplateDetails_DataTable IsNot Nothing AndAlso objSMSOrderTemplateDetails_DataTable.Rows.Count > 0 Then
					'Scan product template
					Dim drowItem() As DataRow = objSMSOrderTemplateDetails_DataTable.Select("ProductID=" & intOrderLine)
					If drowItem.Length > 0 Then
						Dim drowProduct As DataRow = drowItem(0)
						strTemplateOrderLineUOM = drowProduct("OrderTemplateItemType") & ""
						strTemplateOrderLineNote = drowProduct("OrderTemplateNote") & ""
						decTemplateOrderLinePrice = clsGeneralMethods.ParseDecimal(drowProduct("OrderTemplatePrice"), -1, 0)

						If strTemplateOrderLineUOM.Trim.Length > 0 Then
							strUOM = strTemplateOrderLineUOM.Trim
						End If
						If strTemplateOrderLineNote.Trim.Length > 0 Then
							strLineNotes = strTemplateOrderLineNote.Trim
						End If
					End If

				End If

				'UOM Empty Logic
				If strUOM.Trim.Length = 0 Then
					' Unlike ImportOrder, the fallback comes before the mapping, so a product type
					' of KG is still turned into KILO.
					strUOM = clsSMSProduct.GetProductTypeOrder(objSQLConnection_SMS, intOrderLine)
				End If

				'UOM
				' Check order line UOM "KG"
				Select Case strUOM
					' Adds KGM and CTN to the mappings used by ImportOrder.
					Case "KG"
						strNote = "KILO"
					Case "KGM"
						strNote = "KILO"
					Case "KILOGRAM"
						strNote = "KILO"
					Case "KILOGRAMS"
						strNote = "KILO"
					Case "EA"
						strNote = "EACH"
					Case "CTN"
						strNote = "CARTON"
					Case Else
						strNote = strUOM
				End Select

				' The company's note for the product and the line notes are joined with a space
				' and trimmed, then stored where ImportOrder stores the line notes. With no
				' company note and notes of Cut thin, the result is Cut thin.
				strGTIN = clsSMSCompanyProductNote.GetNoteByProductID(objSQLConnection_SMS, lngCompanyID, intOrderLine) & " " & strLineNotes
				strGTIN = strGTIN.Trim
				'Price
				If decTemplateOrderLinePrice = 0 Then
					' A template price other than 0 wins outright. With blnOverrideUnitPrice, the
					' line's own price is used, and only a price of 0 goes to pricing logic when
					' enabled; otherwise it stays 0. Without the flag, config chooses between PCS
					' price, pricing logic and line price, and any result of 0 or less falls back
					' to the SMS product price.
					If blnOverrideUnitPrice Then
						decUnitCost = objOrderLine.PriceExGST
						If decUnitCost = 0 Then
							If CBool(blnConfigValue_UsePricingLogic) Then
								decUnitCost = clsSMSProduct.GetPricingLogic(objSQLConnection_SMS, objSQLConnection_PCS, lngCompanyID, strItemCode, Now, True)
							End If
						End If
					Else
						If blnDefaultUsePCSPrice Then
							decUnitCost = clsAccountingFunctions.GetProductPrice(objSQLConnection_PCS, lngCompanyID, strItemCode)
							' Same 0.009 threshold as ImportOrder: anything at or below it falls
							' to the product's general PCS price.
							If CDbl(decUnitCost) <= 0.009 Then
								decUnitCost = PlantControlSystem.clsPCSProduct.GetPrice(objSQLConnection_PCS, strItemCode)
							End If
						Else
							If CBool(blnConfigValue_UsePricingLogic) Then
								decUnitCost = clsSMSProduct.GetPricingLogic(objSQLConnection_SMS, objSQLConnection_PCS, lngCompanyID, strItemCode, Now, True)
							Else
								decUnitCost = objOrderLine.PriceExGST
							End If
						End If
						If decUnitCost <= 0 Then decUnitCost = clsSMSProduct.GetPrice(objSQLConnection_SMS, intOrderLine)
					End If
				Else
					decUnitCost = decTemplateOrderLinePrice
				End If

				Dim decProductCost As Decimal = clsSMSProduct.GetCost(objSQLConnection_SMS, intOrderLine)

				' With a template in use, a line is weight-based when its mapped unit is KILO;
				' otherwise the product record decides by PLU. Example: a template UOM of KG maps
				' to KILO and marks the line weight-based.
				If intImportOrderUseTemplateID > 0 Then
					If strNote.Trim.ToUpper = "KILO" Then
						blnIsWeightBased = True
					Else
						blnIsWeightBased = False
					End If
				Else
					blnIsWeightBased = clsSMSProduct.IsWeightBased(objSQLConnection_SMS, strItemCode)
				End If

				'BuyEnd 
				If UCase(strConfigValue.Trim) = "TRUE" Then
					' When lines are picked, supplied picked values win if above 0. A weight-based
					' line takes its weight from PickedWeight or else the quantity, and its count
					' from PickedQuantity, else the quantity if a weight was given, else 1.
					' Example: quantity 2.4 with no picked values gives weight 2.4 and count 1;
					' PickedWeight 2.4 with quantity 3 gives count 3. When not picked, the line
					' keeps its own IsPicked flag with picked amounts of 0.
					blnPicked = True
					If blnIsWeightBased Then
						decPickedWeight = If(objOrderLine.PickedWeight > 0, objOrderLine.PickedWeight, decQty)
						decPickedQty = If(objOrderLine.PickedQuantity > 0, objOrderLine.PickedQuantity, If(objOrderLine.PickedWeight > 0, decQty, 1))
					Else
						decPickedWeight = If(objOrderLine.PickedWeight > 0, objOrderLine.PickedWeight, 0)
						decPickedQty = If(objOrderLine.PickedQuantity > 0, objOrderLine.PickedQuantity, decQty)
					End If
				Else
					decPickedWeight = Nothing
					decPickedQty = Nothing
					blnPicked = objOrderLine.IsPicked
				End If

				' A supplied line number above 0 sets the line's position; otherwise its place in
				' the list is used, counting from 1.
				Dim intTourOrder As Integer = x + 1
				If objOrderLine.Line.HasValue AndAlso objOrderLine.Line > 0 Then
					intTourOrder = objOrderLine.Line
				End If

				clsSMSOrdersDetails.Insert(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, CInt(lngOrderID), intOrderLine, strNote, decUnitCost, decQty _
							 , decPickedWeight, blnPicked, strPriceChangeReason, blnIsWeightBased, False _
							 , strGTIN, decPickedQty, intTourOrder, Nothing, Nothing, Nothing, decProductCost)
			Next

			' Bad lines stop the order only when blnThrowInvalidItemMsg is set; with it off, they
			' are dropped and the rest is committed.
			If strCacheErrorMsg.Trim.Length > 0 And blnThrowInvalidItemMsg Then
				Throw New Exception(strCacheErrorMsg)
			End If

			' A delivery address, when given, is written in the same transaction as the order.
			If objOrder.OrderDelivery IsNot Nothing Then
				clsSMSOrdersDelivery.InsertOrderDelivery(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, CInt(lngOrderID) _
														 , Nothing _
														 , "" _
														 , objOrder.OrderDelivery.OrderDeliveryCompanyName _
														 , "" _
														 , "" _
														 , objOrder.OrderDelivery.OrderDeliveryAddress1 _
														 , objOrder.OrderDelivery.OrderDeliveryAddress2 _
														 , objOrder.OrderDelivery.OrderDeliveryCity _
														 , objOrder.OrderDelivery.OrderDeliveryState _
														 , "" _
														 , objOrder.OrderDelivery.OrderDeliveryPostcode _
														 , "" _
														 , False
														 )
			End If

			' As in ImportOrder, rollback errors are ignored and the commit error is rethrown.
			Try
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
			If objSQLTransaction_SMS IsNot Nothing Then objSQLTransaction_SMS.Dispose()
			objSQLConnection_SMS.Close()
			objSQLConnection_SMS_Q1.Close()
			objSQLConnection_PCS.Close()

			objSQLConnection_SMS.Dispose()
			objSQLConnection_SMS_Q1.Dispose()
			objSQLConnection_PCS.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Imports an order as a new, approved order with every line picked, with no duplicate-order
	''' check. Each line is priced from the order or, if 0, from pricing logic and then PCS. Serial
	''' numbers in the line notes pull matching unsold PCS stock, whose count and net weight become
	''' the line's quantity and weight. Those stock records are marked sold on the PCS connection
	''' after all lines are in and before the SMS commit.
	''' </summary>
	Public Sub ImportOrderEDI_Lorverel(objOrder As Models.Order, Optional intCurrentEmmployeeIDLogin As Integer = 1)
		Dim objSQLTransaction_SMS As SqlTransaction = Nothing
		Dim objSQLConnection_SMS As New SqlConnection(m_strConnectionString_SMS)
		Dim objSQLConnection_SMS_Q1 As New SqlConnection(m_strConnectionString_SMS)
		Dim objSQLConnection_PCS As New SqlConnection(m_strConnectionString_PCS)

		Dim lngCompanyID As Long = -1
		Dim strCompanyCode As String = ""
		Dim strCompanyName As String = ""
		Dim strVendorNo As String = ""
		Dim strVendorName As String = ""
		Dim dateOrderedDate As DateTime
		Dim dateOrderedCheckoutDate As DateTime
		Dim dateOrderedDeliveryDate As Nullable(Of DateTime)
		Dim strOrderInstructions As String = ""
		Dim strOrderNotes As String = ""
		Dim strOrderNumber As String = ""
		Dim intLocation As Integer
		Dim strOrderAccountID As String
		Dim lngOrderID As Long = -1
		Dim strCacheErrorMsg As String = ""
		Dim blnOrderExisting As Boolean
		Dim strCreditNote As String = ""
		Dim strImportSource As String
		Dim objFreightCompanyID As Object = Nothing
		Dim intFreightCompanyID As Integer
		Dim lstSoldTransactionIDs As New List(Of Long)

		Try
			objSQLConnection_SMS.Open()
			objSQLConnection_SMS_Q1.Open()
			objSQLConnection_PCS.Open()
			objSQLTransaction_SMS = objSQLConnection_SMS_Q1.BeginTransaction("UploadOrderTransaction")

			strCompanyName = objOrder.CompanyName
			If strCompanyName Is Nothing Then strCompanyName = ""
			strCompanyCode = objOrder.CompanyCode
			If strCompanyCode Is Nothing Then strCompanyCode = ""
			strVendorNo = objOrder.VendorNo
			If strVendorNo Is Nothing Then strVendorNo = ""
			strVendorName = objOrder.VendorName
			If strVendorName Is Nothing Then strVendorName = ""

			' Same lookup chain as ImportOrderEDI, minus the account-name step and the default
			' company.
			If strCompanyCode.Length > 0 Then
				lngCompanyID = clsSMSCompany.GetIDByCompanyCode(objSQLConnection_SMS, strCompanyCode)
			End If
			If lngCompanyID <= 0 And strVendorNo.Length > 0 Then
				lngCompanyID = clsSMSCompany.GetIDByVendorNo(objSQLConnection_SMS, strVendorNo)
			End If
			If lngCompanyID <= 0 And strCompanyName.Length > 0 Then
				lngCompanyID = clsSMSCompany.GetIDByName(objSQLConnection_SMS, strCompanyName)
			End If
			If lngCompanyID <= 0 And strVendorName.Length > 0 Then
				lngCompanyID = clsSMSCompany.GetIDByVendorName(objSQLConnection_SMS, strVendorName)
			End If

			If lngCompanyID <= 0 Then
				If strCompanyCode.Length > 0 Or strCompanyName.Length > 0 Then
					Throw New Exception("Company '" & strCompanyCode & "-" & strCompanyName & "' does not exist in the system. It must match either Company Code, Company Name, Vendor No or Vendor Name field in SMS.")
				ElseIf strVendorNo.Length > 0 Or strVendorName.Length > 0 Then
					Throw New Exception("Vendor/Venue/DC '" & strVendorNo & "-" & strVendorName & "' does not exist in the system. It must match either Company Code, Company Name, Vendor No or Vendor Name field in SMS.")
				Else
					Throw New Exception("Company '" & strCompanyCode & "-" & strCompanyName & "' does not exist in the system. It must match either Company Code, Company Name, Vendor No or Vendor Name field in SMS.")
				End If
			End If
			objOrder.CompanyName = clsSMSCompany.GetCompanyName(objSQLConnection_SMS, lngCompanyID)

			intFreightCompanyID = clsSMSCompany.GetFreightCompanyID(objSQLConnection_SMS, lngCompanyID)
			If intFreightCompanyID <> -1 Then objFreightCompanyID = intFreightCompanyID

			If objOrder.OrderDate = vbNullString <> True Then
				dateOrderedDate = clsGeneralMethods.ParseDateTime(objOrder.OrderDate.Trim, "")
			Else
				dateOrderedDate = Date.Now
			End If

			If objOrder.OrderCheckoutDate = vbNullString <> True Then
				dateOrderedCheckoutDate = clsGeneralMethods.ParseDateTime(objOrder.OrderCheckoutDate, "")
			Else
				dateOrderedCheckoutDate = Date.Now.AddDays(1)
			End If

			' A missing delivery date stays Nothing here rather than copying the checkout date.
			If objOrder.OrderDeliveryDate = vbNullString <> True Then
				dateOrderedDeliveryDate = clsGeneralMethods.ParseDateTime(objOrder.OrderDeliveryDate, "")
			End If
			strOrderNotes = objOrder.OrderNotes
			If strOrderNotes Is Nothing Then strOrderNotes = ""
			strOrderInstructions = objOrder.OrderInstructions
			If strOrderInstructions Is Nothing Then strOrderInstructions = ""
			strOrderNumber = objOrder.OrderNumber
			If strOrderNumber Is Nothing Then strOrderNumber = ""
			' The first product location is always used as the order location.
			Dim intLocationID As Integer = clsSMSProductLocation.GetFirstID(objSQLConnection_SMS)

			' The source is always EDI Importing_Approve.
			strImportSource = "EDI Importing"
			strImportSource &= "_Approve"

			lngOrderID = clsSMSOrders.InsertOrderEDI(objSQLConnection_SMS_Q1, objSQLTransaction_SMS _
		   , intCurrentEmmployeeIDLogin _
		   , dateOrderedDate _
		   , strOrderInstructions _
		   , False _
		   , False _
		   , dateOrderedCheckoutDate _
		   , False _
		   , strOrderNumber _
		   , False _
		   , lngCompanyID _
		   , strOrderNotes _
		   , False _
		   , False _
		   , False _
		   , 0 _
		   , 0 _
		   , strCreditNote _
		   , False _
		   , Now _
		   , False _
		   , intLocationID _
		   , False _
		   , "" _
		   , "" _
		   , Nothing _
		   , Nothing _
		   , objFreightCompanyID _
		   , 0 _
		   , False _
		   , Nothing _
		   , 0 _
		   , 0 _
		   , Nothing _
		   , Nothing _
		   , strImportSource _
		   , 0 _
		   , Nothing _
		   , dateOrderedDeliveryDate
		   )
			If strCreditNote.Length = 0 Then
				strOrderAccountID = clsSMSConfig.GetValue(objSQLConnection_SMS, "InvoiceNoPrefix") & lngOrderID.ToString
				clsSMSOrders.Update(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, _
									{New SqlParameter("@OrderAccountID", strOrderAccountID)})
			End If


			'Force Add: Other Required Product
			Dim objOtherRequiredProducts_DataTable As DataTable = clsSMSCompanyProduct.GetRequireProducts(objSQLConnection_SMS, lngCompanyID)
			For Each drow As DataRow In objOtherRequiredProducts_DataTable.Rows
				Dim objOrderLine As New Models.OrderLine
				objOrderLine.ItemCode = drow("ProductPLUCode")
				objOrderLine.Quantity = 1
				objOrderLine.UOM = drow("ProductTypeOrder")
				objOrder.OrderLines.Add(objOrderLine)
			Next


			For x As Integer = 0 To objOrder.OrderLines.Count - 1
				Dim objOrderLine As Models.OrderLine = objOrder.OrderLines(x)

				Dim strCustomerCodeCode As String = objOrderLine.CustomerCodeCode
				Dim strItemCode As String = objOrderLine.ItemCode
				Dim strDescription As String = objOrderLine.ItemDescription
				If strItemCode Is Nothing Then strItemCode = ""
				If strCustomerCodeCode Is Nothing Then strCustomerCodeCode = ""
				Dim strNote As String = ""
				' The line's own ex-GST price is kept unless it is 0.
				Dim decUnitCost As Decimal = objOrderLine.PriceExGST
				Dim strUOM As String = objOrderLine.UOM
				If strUOM Is Nothing Then strUOM = ""
				Dim decTotalWeight As Decimal
				Dim strGTIN As String = ""
				Dim intOrderLine As Integer = -1

				strUOM = strUOM.Trim.ToUpper

				Dim decQty As Decimal
				Dim blnPicked As Boolean
				Dim decPickedQty As Decimal
				Dim blnIsWeightBased As Boolean

				'Quantity
				If IsNumeric(objOrderLine.Quantity) Then
					decQty = objOrderLine.Quantity
				Else
					decQty = 1
				End If

				If String.IsNullOrEmpty(strItemCode) And String.IsNullOrEmpty(strCustomerCodeCode) Then
					strCacheErrorMsg &= "Product Code is empty!" & vbCrLf
					Continue For
				End If

				If strItemCode.Trim.Length > 0 Then
					intOrderLine = clsSMSProduct.GetIDByPLU(objSQLConnection_SMS, strItemCode)
				End If
				If intOrderLine = -1 And strCustomerCodeCode.Trim.Length > 0 Then
					intOrderLine = clsSMSProduct.GetIDByProductCustomerCode(objSQLConnection_SMS, strCustomerCodeCode)
					If intOrderLine = -1 Then
						Dim objDataTable As DataTable = clsSMSCustomerCode.GetCustomerCodeTable(objSQLConnection_SMS, strCustomerCodeCode)
						If objDataTable.Rows.Count = 1 Then
							' Same customer code resolution as ImportOrderEDI, except that the PLU
							' is fetched once after the not-found check instead of in each branch.
							intOrderLine = objDataTable.Rows(0)("ProductID")
						ElseIf objDataTable.Rows.Count > 1 Then
							Dim drow_multiple() As DataRow = objDataTable.Select("CustomerCodeDescription LIKE '" & Replace(strDescription, "'", "''") & "%'")
							If drow_multiple.Length = 1 Then
								intOrderLine = drow_multiple(0)("ProductID")
							Else
								intOrderLine = objDataTable.Rows(0)("ProductID")
							End If
						End If
					End If
				End If

				If intOrderLine = -1 Then
					strCacheErrorMsg &= "Product - PLU '" & strItemCode & "' -  External Code '" & strCustomerCodeCode & "' does not exist in the system." & vbCrLf
					Continue For
				End If

				'reassign pcs product code to sms product code
				strItemCode = clsSMSProduct.GetPLUCode(objSQLConnection_SMS, intOrderLine)

				'Check dup order
				Dim intOrderDetailID As Integer = clsSMSOrdersDetails.CheckOrderLineExisting(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, intOrderLine)
				' Repeated products always merge into the first line's quantity here, with no
				' duplicate error; the merged line's notes are then never scanned for serials.
				If intOrderDetailID > 0 Then
					'Update
					clsSMSOrdersDetails.AddMoreOrderQty(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, lngOrderID, intOrderLine, decQty)
					Continue For
				End If

				'UOM
				' Check order line UOM "KG"
				Select Case strUOM
					Case "KG"
						strNote = "KILO"
					Case "KGM"
						strNote = "KILO"
					Case "KILOGRAM"
						strNote = "KILO"
					Case "KILOGRAMS"
						strNote = "KILO"
					Case "EA"
						strNote = "EACH"
					Case "CTN"
						strNote = "CARTON"
					Case Else
						strNote = strUOM
				End Select

				'UOM Empty Logic
				If strNote.Trim.Length = 0 Then
					' The fallback comes after the mapping, as in ImportOrder, so the product type
					' is stored untranslated.
					strNote = clsSMSProduct.GetProductTypeOrder(objSQLConnection_SMS, intOrderLine)
				End If

				Dim decProductCost As Decimal = clsSMSProduct.GetCost(objSQLConnection_SMS, intOrderLine)
				blnIsWeightBased = clsSMSProduct.IsWeightBased(objSQLConnection_SMS, strItemCode)

				'Price
				If decUnitCost = 0 Then
					' A line price of 0 goes to pricing logic, and a result of 0.009 or less then
					' goes to the PCS product price; a negative line price is kept as it is.
					decUnitCost = clsSMSProduct.GetPricingLogic(objSQLConnection_SMS, objSQLConnection_PCS, lngCompanyID, strItemCode, Now, False)
					If CDbl(decUnitCost) <= 0.009 Then
						decUnitCost = PlantControlSystem.clsPCSProduct.GetPrice(objSQLConnection_PCS, strItemCode)
					End If
				End If

				'Auto pickup
				Dim decTotalItemWeight As Decimal = 0
				Dim intTotalItemQty As Integer = 0
				Dim arrSerialNos() As String = Nothing
				strDescription = objOrderLine.Notes
				If strDescription Is Nothing Then strDescription = ""
				If strDescription.Length > 0 Then
					If strDescription.ToUpper.Contains("SERIAL NO") Then
						' Everything from the first SERIAL NO, in any case, is taken, upper-cased,
						' stripped of the SERIAL NO: and SERIAL NOS: labels and split on commas.
						' Example: notes of Box SERIAL NOS: S101, 202 give " S101" and " 202".
						arrSerialNos = Mid(strDescription, InStr(strDescription, "SERIAL NO", CompareMethod.Text)).ToUpper.Replace("SERIAL NO:", "").Replace("SERIAL NOS:", "").Split(","c)
					End If
				End If
				If arrSerialNos IsNot Nothing AndAlso arrSerialNos.Length > 0 Then
					For Each strPCSItem As String In arrSerialNos
						' The letters S, E and R are removed before trimming, so SER101 and S101
						' both become 101; anything still not numeric is ignored.
						strPCSItem = strPCSItem.Replace("S", "")
						strPCSItem = strPCSItem.Replace("E", "")
						strPCSItem = strPCSItem.Replace("R", "")
						strPCSItem = strPCSItem.Trim

						If IsNumeric(strPCSItem) Then
							'Get the transaction record from PCS
							Dim objPCSTran_DataTable As DataTable = clsPCSTransaction.GetUnsoldTransactionRecordByExternalSerial(objSQLConnection_PCS, strPCSItem)
							If objPCSTran_DataTable.Rows.Count > 0 Then
								Dim drow As DataRow = objPCSTran_DataTable.Rows(0)
								Dim lngFlD_TransactionID As Long = drow("fldTransactionID")
								Dim decFld_TransactionNetWeight As Decimal = clsGeneralMethods.ParseDecimal(drow("fldTransactionNetWeight"), -1, 0)
								decTotalItemWeight += decFld_TransactionNetWeight
								intTotalItemQty += 1
								lstSoldTransactionIDs.Add(lngFlD_TransactionID)
							End If
						End If
					Next
				End If


				' Weight comes from the summed serial weights, then the line's Weight, then the
				' product's PCS average weight, then 15. Example: with no serial matches, a Weight
				' of 0 and an average of 0, the weight is 15.
				If decTotalItemWeight > 0 Then
					decTotalWeight = decTotalItemWeight
				Else
					If objOrderLine.Weight <= 0 Then
						decTotalWeight = clsPCSProductAdditional.GetProductAvgWeight(objSQLConnection_PCS, strItemCode)
						If decTotalWeight <= 0 Then decTotalWeight = 15
					Else
						decTotalWeight = objOrderLine.Weight
					End If
				End If

				' Matched serials replace the ordered quantity with their count, so 3 matches on a
				' line of 5 store quantity 3 and picked 3; without matches, the ordered quantity
				' is also the picked quantity.
				If intTotalItemQty > 0 Then
					decPickedQty = intTotalItemQty
					decQty = intTotalItemQty
				Else
					decPickedQty = decQty
				End If
				blnPicked = True

				' Joined as in ImportOrderEDI but from the raw Notes, so any serial text also ends
				' up in this description.
				strGTIN = clsSMSCompanyProductNote.GetNoteByProductID(objSQLConnection_SMS, lngCompanyID, intOrderLine) & " " & objOrderLine.Notes
				strGTIN = strGTIN.Trim

				Dim intTourOrder As Integer = x + 1
				If objOrderLine.Line.HasValue AndAlso objOrderLine.Line > 0 Then
					intTourOrder = objOrderLine.Line
				End If

				' The total weight goes in the picked weight position, and the line is always
				' stored as picked.
				clsSMSOrdersDetails.Insert(objSQLConnection_SMS_Q1, objSQLTransaction_SMS, CInt(lngOrderID), intOrderLine, strNote, decUnitCost, decQty _
							 , decTotalWeight, blnPicked, "", blnIsWeightBased, False _
							 , strGTIN, decPickedQty, intTourOrder, Nothing, Nothing, Nothing, decProductCost)

			Next

			If strCacheErrorMsg.Trim.Length > 0 Then
				Throw New Exception(strCacheErrorMsg)
			End If

			' The PCS stock is marked sold only once every line is in, so an order that fails
			' leaves it unsold.
			For Each lngFlD_TransactionID As Long In lstSoldTransactionIDs
				' These updates run on the PCS connection outside the SMS transaction. The note
				' and customer use the name stored in SMS, because objOrder.CompanyName was
				' overwritten after the company lookup.
				Dim strNewNote As String = "Imported Order No: " & lngOrderID & " / Customer: " & objOrder.CompanyName
				clsPCSTransaction.Update(objSQLConnection_PCS, lngFlD_TransactionID _
					, New SqlParameter("@fldTransactionSold", True) _
					, New SqlParameter("@fldTransactionCustomer", objOrder.CompanyName) _
					, New SqlParameter("@fldTrasnactionNote", strNewNote) _
					, New SqlParameter("@fldTransactionOrderID", lngOrderID)
				)
			Next

			' As in the other imports, rollback errors are ignored and the commit error is
			' rethrown.
			Try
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
			If objSQLTransaction_SMS IsNot Nothing Then objSQLTransaction_SMS.Dispose()
			objSQLConnection_SMS.Close()
			objSQLConnection_SMS_Q1.Close()
			objSQLConnection_PCS.Close()

			objSQLConnection_SMS.Dispose()
			objSQLConnection_SMS_Q1.Dispose()
			objSQLConnection_PCS.Dispose()
		End Try
	End Sub
End Class
End Namespace
