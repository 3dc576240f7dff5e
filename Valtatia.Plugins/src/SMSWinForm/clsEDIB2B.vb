' Converts EDIFACT B2B traffic between buyers and the order database in both directions.
' ParseEDIMessages splits inbound text into message objects. ImportOrder writes one ORDERS message
' into order and line rows, records a control message and can write a CONTRL acknowledgement file
' built by GenerateFAControl. The Generate methods read an order back to build order responses,
' despatch advices, a comma-separated despatch file and invoices, choosing each layout from the
' buyer that DetectEDIBuyerName derives from the customer group name. Option Compare Text makes
' every = and Select Case string test in the class case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Valtatia.Plugins.PlantControlSystem

Namespace SMSWinForm
''' <summary>
''' Holds only constants and Shared methods, with no fields, so nothing is kept between calls. Each
''' result depends only on the arguments and on what the database connections and configuration
''' settings return at the time of the call.
''' </summary>
Public Class clsEDIB2B
    '*********************************************************************************
    'This class analyses, processes, generates EDI B2B messages
    '*********************************************************************************
    Public Const intLOGTypeOrder = 600
    Public Const intLOGTypeOrderInsert = 601
    Public Const intLOGTypeOrderUpdate = 602
    Public Const intLOGTypeOrderDelete = 603
    ''' <summary>
    ''' ImportOrder passes this label to InsertOrder, with "_Approve" appended when
    ''' EDIAutoApproveOrder is true. In its last step it writes the label, without the suffix, to
    ''' OrderCreatedSource.
    ''' </summary>
    Public Const ORDER_SOURCE_NAME = "EDIB2B Order"

    '****************************************************************************
    'This function detects the EDI buyer from the group name
    '****************************************************************************
    Private Shared Function DetectEDIBuyerName(strGroupName As String) As EDIBuyerName
        ' Trim and ToUpper let padded or mixed-case group names match. A Nothing argument would
        ' throw here; callers that read the name from a DataRow append & "", which turns DBNull
        ' into an empty string. Any unmatched name, including an empty one, gives Unknown.
        strGroupName = strGroupName.Trim().ToUpper()
        Dim objEDIBuyer As EDIBuyerName = EDIBuyerName.Unknown
        If strGroupName = "COLES" Then
            objEDIBuyer = EDIBuyerName.Coles
        ElseIf strGroupName = "WOOLWORTH" Or strGroupName = "WOOLWORTHS" Then
            objEDIBuyer = EDIBuyerName.Woolworths
        ElseIf strGroupName = "COSTCO" Then
            objEDIBuyer = EDIBuyerName.Costco
        End If
        Return objEDIBuyer
    End Function


    '****************************************************************************
    'This function parse a EDI message into items including header and multiple lines
    'Note: Each EDI message should have one file for ease of administration
    '****************************************************************************
    Public Shared Function ParseEDIMessages(strMessageContent As String) As List(Of EDIB2BMessage)
        ' Works as one pass over the segments with a small state machine. UNB values are held in
        ' locals and copied into each message started by UNH. Every later segment writes into the
        ' current message or, for line-level segments, into the most recent LIN detail. UNT adds
        ' the finished message to the result, so a message without UNT is never returned and an
        ' input with no UNT gives an empty list.
        Dim splitMessageLines As String()

        Dim colEDIB2BMessages As New List(Of EDIB2BMessage)

        ' Interchange-level values from UNB, kept here so every message that follows in the same
        ' interchange inherits them.
        Dim strEDIAddressSender = ""
        Dim strEDIAddressReceiver = ""
        Dim strInterchangeControlRefFrom = ""

        Dim objEDIB2BMessage As EDIB2BMessage
        ' Target of the PIA, MEA, QTY and PRI segments. It is Nothing until the first LIN, so one
        ' of those segments arriving earlier throws a NullReferenceException.
        Dim objOrderDetail As EDIB2BOrderDetail

        ' Split by apostrophe to get individual segments
        splitMessageLines = strMessageContent.Split(CChar("'"))
        For Each Line In splitMessageLines
            Dim strSegment As String = Line
            strSegment = strSegment.Trim()
            If strSegment.Length > 0 Then
                ' Elements are split on '+', so segment(0) is the tag and segment(n) the n-th data
                ' element. Components within an element are split on ':' separately in each case
                ' below.
                Dim segment = strSegment.Split(CChar("+"))
                ' Select Case True runs the first Case whose StartsWith test passes, so the order
                ' of cases matters. Each prefix carries enough of its qualifier (DTM+137 versus
                ' DTM+2, or the full MEA+PD+LAY+NAR) to keep one segment kind from being taken by
                ' another case. Segments with any other tag are ignored.
                Select Case True
                    Case strSegment.StartsWith("UNB+")
                        ' Only the first 13 characters of the sender and receiver elements are
                        ' kept, which drops the ':qualifier' part: "1234567890123:14" gives
                        ' "1234567890123". An identifier shorter than 13 characters makes
                        ' Substring throw. Element 5 is the interchange control reference that an
                        ' acknowledgement later answers.
                        strEDIAddressSender = segment(2).Substring(0, 13)
                        strEDIAddressReceiver = segment(3).Substring(0, 13)
                        strInterchangeControlRefFrom = segment(5)
                    Case strSegment.StartsWith("UNH+")
                        ' A new message starts here. It inherits the sender, receiver and control
                        ' reference of the last UNB, so several messages in one interchange share
                        ' them.
                        objEDIB2BMessage = New EDIB2BMessage()
                        objEDIB2BMessage.EDIAddressSender = strEDIAddressSender
                        objEDIB2BMessage.EDIAddressReceiver = strEDIAddressReceiver
                        objEDIB2BMessage.InterchangeControlRefFrom = strInterchangeControlRefFrom
                        objEDIB2BMessage.EDIMessageNo = segment(1)
                        Dim strMessageType = segment(2).Trim().ToUpper()
                        ' The type is matched by prefix on the element text, so
                        ' "ORDERS:D:01B:UN:EAN010" becomes ORDERS. An unrecognised type leaves
                        ' EDIMessageType at its default.
                        Select Case True
                            Case strMessageType.StartsWith("ORDERS")
                                objEDIB2BMessage.EDIMessageType = EDIB2BMessageType.ORDERS
                            Case strMessageType.StartsWith("REMADV")
                                objEDIB2BMessage.EDIMessageType = EDIB2BMessageType.REMADV
                            Case strMessageType.StartsWith("CONTRL")
                                objEDIB2BMessage.EDIMessageType = EDIB2BMessageType.CONTRL
                        End Select
                    Case strSegment.StartsWith("UCI+")
                        ' Element 1 of UCI is the interchange reference being answered. Element 4,
                        ' the action code, is read only when the segment has at least five
                        ' elements.
                        objEDIB2BMessage.InterchangeControlRefTo = segment(1)
                        If segment.Length >= 5 Then
                            objEDIB2BMessage.EDIControlActionCode = segment(4)
                        End If
                    Case strSegment.StartsWith("BGM+")
                        ' Document code 230 marks a change order; every other code is treated as a
                        ' standard order. Element 2 holds order:...:version, so
                        ' "BGM+220+PO123::2+9" gives order number PO123 and version 2, while
                        ' "PO123" alone leaves the version unset.
                        If segment(1) = "230" Then
                            objEDIB2BMessage.EDIPOStatus = EDIB2BOrderState.ChangePO
                        Else
                            objEDIB2BMessage.EDIPOStatus = EDIB2BOrderState.StandardPO
                        End If
                        Dim bgmParts = segment(2).Split(CChar(":"))
                        objEDIB2BMessage.OrderNumber = bgmParts(0)
                        If bgmParts.Length >= 3 Then
                            objEDIB2BMessage.OrderVersionNumber = bgmParts(2)
                        End If
                    Case strSegment.StartsWith("DTM+137")
                        ' The value component is cut to its first eight characters and parsed as
                        ' yyyyMMdd. Both 8-digit and 12-digit date-and-time values therefore work,
                        ' and any time of day is dropped. A value with fewer than three components
                        ' or fewer than eight characters throws.
                        Dim dtmParts = segment(1).Split(CChar(":"))
                        Dim strMsgDate = dtmParts(1).Substring(0, 8)
                        Dim strMsgTime = dtmParts(2)
                        Dim dteDateTime = DateTime.ParseExact(strMsgDate, "yyyyMMdd", Nothing)

                        objEDIB2BMessage.OrderDate = dteDateTime
                    Case strSegment.StartsWith("DTM+2")
                        ' Parsed the same way as the order date and stored as the delivery date.
                        ' ImportOrder may later move it back one day for EDIBuyerName.Costco.
                        Dim dtmParts = segment(1).Split(CChar(":"))
                        Dim strMsgDate = dtmParts(1).Substring(0, 8)
                        Dim strMsgTime = dtmParts(2)
                        Dim dteDateTime = DateTime.ParseExact(strMsgDate, "yyyyMMdd", Nothing)

                        objEDIB2BMessage.DeliveryDate = dteDateTime
                    Case strSegment.StartsWith("NAD+BY")
                        ' Only the first component of element 2 is kept, so
                        ' "NAD+BY+1234567890123::9" stores 1234567890123. The same applies to the
                        ' ship-to and supplier parties below.
                        Dim strBuyerCode = segment(2).Split(CChar(":"))(0).Trim()
                        objEDIB2BMessage.BuyerCode = strBuyerCode
                    Case strSegment.StartsWith("NAD+ST")
                        ' ImportOrder uses this ship-to code to find the company, shortening codes
                        ' of 12 or more characters first.
                        Dim strShipToDCNumber = segment(2).Split(CChar(":"))(0).Trim()
                        objEDIB2BMessage.ShipToDCNumber = strShipToDCNumber
                    Case strSegment.StartsWith("NAD+SU")
                        Dim nadSUData = segment(2).Split(CChar(":"))
                        objEDIB2BMessage.VendorNo = nadSUData(0)
                    Case strSegment.StartsWith("LIN+")
                        'New product / order line
                        objOrderDetail = New EDIB2BOrderDetail()
                        ' CInt throws on a non-numeric line number. The detail is added to the
                        ' message before the element count is checked, and it stays the target of
                        ' the following PIA, MEA, QTY and PRI segments until the next LIN.
                        objOrderDetail.LineNo = CInt(segment(1))

                        objEDIB2BMessage.OrderDetails.Add(objOrderDetail)
                        ' Fewer than four elements (tag, line number, action, item number) throws.
                        ' Nothing in this method catches the exception, so the whole input fails
                        ' to parse.
                        If segment.Length < 4 Then
                            Throw New Exception("Invalid message at LIN+. It is missing line Status or GTIN.")
                        Else
                            ' Action codes 1, 2 and 3 map to Added, Deleted and Changed; any other
                            ' value leaves LineStage as it was. ImportOrder acts only on Deleted,
                            ' and only for change orders on existing lines.
                            Select Case segment(2)
                                Case "1"
                                    objOrderDetail.LineStage = EDIB2BOrderDetailState.Added
                                Case "2"
                                    objOrderDetail.LineStage = EDIB2BOrderDetailState.Deleted
                                Case "3"
                                    objOrderDetail.LineStage = EDIB2BOrderDetailState.Changed
                            End Select

                            Dim arrGTINData = segment(3).Split(":")
                            ' Only the item number is kept from number:type, so
                            ' "12345678901231:SRV" gives 12345678901231. ImportOrder later derives
                            ' a 12-digit barcode from it for the product lookup.
                            objOrderDetail.GTIN14 = arrGTINData(0)
                        End If
                    Case strSegment.StartsWith("PIA+")
                        Dim piaParts = segment(2).Split(CChar(":"))
                        ' The code after the colon decides which reference is set: IN fills
                        ' ItemRefNo, SA fills VendorItemRefNo, and other codes are ignored. A
                        ' value without ':' makes piaParts(1) throw.
                        If piaParts(1).ToUpper() = "IN" Then
                            objOrderDetail.ItemRefNo = piaParts(0)
                        ElseIf piaParts(1).ToUpper() = "SA" Then
                            objOrderDetail.VendorItemRefNo = piaParts(0)
                        End If
                    Case strSegment.StartsWith("MEA+PD+LAY+NAR")
                        Dim meaData = segment(3).Split(CChar(":"))
                        ' For "MEA+PD+LAY+NAR:12", element 3 is "NAR:12" and the count 12 is taken
                        ' from its second component. CInt throws on a non-integer. The per-layer
                        ' count below is read the same way.
                        objOrderDetail.LayerPerPallet = CInt(meaData(1))
                    Case strSegment.StartsWith("MEA+PD+ULY+NAR")
                        Dim meaData = segment(3).Split(CChar(":"))
                        objOrderDetail.UnitPerLayer = CInt(meaData(1))
                    Case strSegment.StartsWith("QTY+21")   'In Current case number of cases
                        Dim qtyData = segment(1).Split(CChar(":"))
                        ' For "QTY+21:40:KGM" the quantity is 40 and UOM is KGM. Without a third
                        ' component UOM keeps its earlier value. ImportOrder maps KGM and KG to
                        ' KILO and every other code to CARTON.
                        objOrderDetail.Quantity = CDec(qtyData(1))
                        If qtyData.Length >= 3 Then
                            objOrderDetail.UOM = qtyData(2)
                        End If
                    Case strSegment.StartsWith("QTY+59")   'In Current case number of retail items in a consumer unit
                        Dim qtyData = segment(1).Split(CChar(":"))
                        ' The consumer-unit count is kept as text because a later PRI+1E may
                        ' append '/multiplier' and a unit to it.
                        objOrderDetail.ConsumerUnit = qtyData(1).ToString()
                    Case strSegment.StartsWith("PRI+1E")
                        Dim priData = segment(1).Split(CChar(":"))
                        ' When a fifth component exists, ConsumerUnit becomes count/multiplier
                        ' plus the optional unit. With "QTY+59:6" followed by
                        ' "PRI+1E:30.00:::6:KGM" it becomes "6/6KGM". Without an earlier QTY+59
                        ' the multiplier fills both halves, giving the same text. ImportOrder and
                        ' the generators later split this on '/' and strip EA, KGM or KG to get
                        ' the multiplier back.
                        Dim decPriGST = clsGeneralMethods.ParseDecimal(priData(1), 2, 0)
                        objOrderDetail.UnitPriceGST = decPriGST
                        If priData.Length >= 5 Then
                            If objOrderDetail.ConsumerUnit.Length > 0 Then
                                objOrderDetail.ConsumerUnit += "/" & priData(4)
                            Else
                                objOrderDetail.ConsumerUnit = priData(4) & "/" & priData(4)
                            End If
                            If priData.Length >= 6 Then
                                objOrderDetail.ConsumerUnit += priData(5)
                            End If
                        End If
                    Case strSegment.StartsWith("PRI+AAA")
                        Dim priData = segment(1).Split(CChar(":"))
                        ' The ex-GST price is stored. When no PRI+1E price has been seen yet
                        ' (value 0), it is also copied into UnitPriceGST, so UnitPriceGST is
                        ' non-zero whenever either price was sent. A PRI+1E arriving after PRI+AAA
                        ' overwrites that copy.
                        Dim decPriExGST = clsGeneralMethods.ParseDecimal(priData(1), 2, 0)
                        objOrderDetail.UnitPriceExGST = decPriExGST
                        If objOrderDetail.UnitPriceGST = 0 Then
                            objOrderDetail.UnitPriceGST = objOrderDetail.UnitPriceExGST
                        End If
                    Case strSegment.StartsWith("UNT+")
                        'End of message marker
                        colEDIB2BMessages.Add(objEDIB2BMessage)
                End Select
            End If
        Next Line

        ' Messages are returned in the order in which their UNT segments appear.
        Return colEDIB2BMessages
    End Function

    '****************************************************************************
    'This function import a EDI B2B order (eg: ORDERS message) to SMS
    '****************************************************************************
    Public Shared Function ImportOrder(sqlConnSMS As SqlConnection, objEDIB2BOrder As EDIB2BMessage,
                                       blnSendFAControl As Boolean, strEDIFileName As String, ByRef strImportSuccessMessage As String) As String

        ' Returns accumulated error text, each entry starting with a line break; an empty result
        ' means no failure was recorded. The steps run in order: find the company, reject or
        ' absorb a repeated order, insert or update the header, add lines, record a control
        ' message, optionally write an acknowledgement file, then mark the order confirmed.
        ' strImportSuccessMessage is only appended to, so a caller can collect summaries over
        ' several calls.
        Dim strErrorMessage As String = ""

        Dim strEDIAddressSender = ""
        Dim strEDIAddressReceiver = ""

        ' After these declarations, strCompanyName and strGroupName are assigned only through the
        ' company lookup below. Whatever that call leaves in them decides the buyer layout and the
        ' summary text for the whole import.
        Dim intCompanyID As Integer, strCompanyName = "", strGroupName = "", strGroupEDIAddress = ""
        Dim strInvoiceNumber = "", strOrderNumber = ""
        Dim strOrderExtraNote = "", strBuyerCode = ""
        ' These amounts stay zero throughout this method and are passed to InsertOrder as zeros.
        Dim decBalanceAmtToChargeGST As Decimal = 0
        Dim decBalanceAmtToChargeExGST As Decimal = 0
        Dim decOrderedAmtExGST As Decimal = 0
        Dim decOrderTotalAmountExGST As Decimal = 0
        Dim strMsgSummary As String = ""

        Dim dtDetails As New DataTable
        Dim intOrderID As Integer
        Dim intOrderDetailID As Integer
        Try

            ' A ship-to code of 12 or more characters is reduced to the four characters just
            ' before its last one: for the 13 characters "ABCDEFGHIJKLM", Substring(8, 4) gives
            ' "IJKL". Shorter codes are used whole. The result and the interchange sender together
            ' select the company.
            Dim strStoreNumber As String = objEDIB2BOrder.ShipToDCNumber
            If strStoreNumber.Length >= 12 Then
                strStoreNumber = strStoreNumber.Substring(strStoreNumber.Length - 5, 4)
            End If
            intCompanyID = clsSMSCompany.GetIDForEDIB2Border(sqlConnSMS, strStoreNumber, objEDIB2BOrder.EDIAddressSender, strCompanyName, strGroupName)

            ' When no company matches, an error is recorded and every later step is skipped, so
            ' nothing is written for this message.
            If intCompanyID <= 0 Then
                strErrorMessage += vbCrLf & "Can not find company based on DC number: " & strStoreNumber
            Else
                ' CInt throws on a non-numeric DefaultOrderImportEmployeeID, and the Catch below
                ' then returns that message before any order is created. The same employee ID is
                ' used as the creator and in the log entry.
                Dim intEmployeeIDImport = CInt(clsSMSConfig.GetValue(sqlConnSMS, "DefaultOrderImportEmployeeID", "1"))
                Dim blnAutoApproveOrder As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(sqlConnSMS, "EDIAutoApproveOrder", "FALSE"), False)
                Dim strCustomerCustomization = clsSMSConfig.GetValue(sqlConnSMS, "DefaultCustomerCustomization", "Unknown")

                Dim strOrderSource As String = ORDER_SOURCE_NAME
                If blnAutoApproveOrder Then
                    strOrderSource += "_Approve"
                End If

                Dim objEDIBuyerName = DetectEDIBuyerName(strGroupName)
                Dim blnExported As Boolean = False
                Dim decOrderCheckoutAmount As Decimal = 0

                ' Returns the ID of an order with the same number for this company, or 0 when
                ' there is none. It also fills blnExported and decOrderCheckoutAmount, which
                ' decide whether a repeated order can be absorbed.
                Dim intExistingOrderID = clsSMSOrders.CheckByOrderNumber(sqlConnSMS, intCompanyID, objEDIB2BOrder.OrderNumber, blnExported, decOrderCheckoutAmount)
                ' A repeated standard order is accepted only for EDIBuyerName.Costco when the
                ' existing order is neither exported nor carries a checkout amount. It is then
                ' turned into a change order, and its lines are removed so they can be inserted
                ' again. Any other repeat returns at once, before anything is written. A change
                ' order (BGM 230) skips this test.
                If intExistingOrderID > 0 And objEDIB2BOrder.EDIPOStatus = EDIB2BOrderState.StandardPO Then
                    'Auto allows change orders from Costco
                    If objEDIBuyerName = EDIBuyerName.Costco AndAlso blnExported = False AndAlso decOrderCheckoutAmount = 0 Then
                        'Change order if Costco, not exported and not used
                        objEDIB2BOrder.EDIPOStatus = EDIB2BOrderState.ChangePO

                        'Delete all order details
                        clsSMSOrdersDetails.DeleteOrderDetail(sqlConnSMS, intExistingOrderID)
                    Else
                        'Any other cases prevents import
                        strErrorMessage += vbCrLf & "Order No " & objEDIB2BOrder.OrderNumber & "' already exists"
                        ' An exported order is named in the message in preference to a picked one.
                        If blnExported Then
                            strErrorMessage += " and exported."
                        ElseIf decOrderCheckoutAmount > 0 Then
                            strErrorMessage += " and being picked"
                        End If

                        Return strErrorMessage
                    End If
                End If

                ' For EDIBuyerName.Costco, when DefaultCustomerCustomization equals the name
                ' tested here, the delivery date is moved one day earlier before it is stored on
                ' the order and shown in the summary.
                If objEDIBuyerName = EDIBuyerName.Costco Then
                    'Backdate 1 day for this customer customization
                    If strCustomerCustomization.Trim().ToUpper() = UCase("Brookhaven") Then
                        objEDIB2BOrder.DeliveryDate = objEDIB2BOrder.DeliveryDate.AddDays(-1)
                    End If
                End If

                ' Any standard order reaching this point has no existing match, because repeats
                ' were either converted or rejected above, so it is inserted. A change order is
                ' also inserted when intExistingOrderID is 0. A change order that matches an
                ' existing order updates that order instead.
                If objEDIB2BOrder.EDIPOStatus = EDIB2BOrderState.StandardPO Or intExistingOrderID = 0 Then
                    'Create a new order on SMS
                    intOrderID = clsSMSOrders.InsertOrder(sqlConnSMS, intEmployeeIDImport, objEDIB2BOrder.OrderDate, strEDIAddressSender,
                                                          False, False, objEDIB2BOrder.DeliveryDate,
                                                          False, objEDIB2BOrder.OrderNumber,
                                                          False, intCompanyID, strOrderExtraNote,
                                                          False, False,
                                                          False, 0, 0,
                                                          strBuyerCode, False, Now(), False, 0,
                                                          False, "", "", 1, intEmployeeIDImport,
                                                          1, 0, False, Now(),
                                                          decBalanceAmtToChargeGST, decBalanceAmtToChargeExGST, decOrderedAmtExGST,
                                                          Nothing, strOrderSource,
                                                          decOrderTotalAmountExGST, 0, objEDIB2BOrder.BuyerCode,
                                                          objEDIB2BOrder.VendorNo, objEDIB2BOrder.ShipToDCNumber,
                                                          objEDIB2BOrder.OrderVersionNumber)
                    strMsgSummary = vbCrLf & "[New PO] " & strCompanyName & ":"
                Else
                    'Change the delivery date on existing order if this is a change PO
                    intOrderID = intExistingOrderID
                    ' Only the checkout date and the version number of the existing header change;
                    ' the other header fields keep their stored values.
                    clsSMSOrders.Update(sqlConnSMS, intOrderID,
                               New SqlClient.SqlParameter("@OrderCheckoutDate", objEDIB2BOrder.DeliveryDate),
                                   New SqlClient.SqlParameter("@OrderVersionNo", objEDIB2BOrder.OrderVersionNumber))

                    'Add note about EDI Change File to log file
                    Dim strLogEntry = intExistingOrderID & " - " & strCompanyName
                    strLogEntry += vbCrLf & "    EDI B2B PO Change Requested. EDI File Name: " & strEDIFileName
                    ' The log entry carries the order ID, the company and the EDI file name, so a
                    ' change can be traced back to its source file.
                    clsSMSLog.Insert(sqlConnSMS, Now(), intLOGTypeOrderUpdate, strLogEntry, intEmployeeIDImport)

                    ' The summary embeds an HTML span that highlights changed orders. It reaches
                    ' the caller only for EDIBuyerName.Costco imports.
                    strMsgSummary = vbCrLf & "<span style='background-color: #FFFF00'>[PO Changed]</span> " & strCompanyName & ":"
                End If
                strMsgSummary += vbCrLf & " -  Order Checkour Date: " & objEDIB2BOrder.DeliveryDate.ToString("dd/MM/yyyy")
                strMsgSummary += vbCrLf & " -  Order Number: " & objEDIB2BOrder.OrderNumber
                strMsgSummary += vbCrLf & " -  SMS Order ID: " & intOrderID.ToString()

                ' Counts only the lines whose product was found. Each InsertOrderDetail call
                ' receives the count reached so far.
                Dim countImportedItems As Integer = 0
                For Each objOrderDetail In objEDIB2BOrder.OrderDetails
                    ' The 12-digit lookup barcode comes from the line's item number. A
                    ' 14-character value loses its first and last characters ("01234567890128"
                    ' gives "123456789012"), and a 13-character value loses only its last.
                    ' Anything shorter than 13 characters makes Substring throw, which ends the
                    ' import through the Catch after the header has been written.
                    Dim strEANBarcode = objOrderDetail.GTIN14.Substring(1, 12)
                    If objOrderDetail.GTIN14.Length = 13 Then
                        strEANBarcode = objOrderDetail.GTIN14.Substring(0, 12)
                    End If

                    ' The first row returned is used. A line whose barcode finds no product is
                    ' skipped without an error, so the order can end up with fewer lines than the
                    ' message.
                    Dim dtProduct = clsSMSProduct.GetProductTableLike(sqlConnSMS,
                                                    New SqlClient.SqlParameter("@ProductEANBarcode", strEANBarcode))
                    If dtProduct.Rows.Count > 0 Then
                        countImportedItems += 1

                        Dim intProductID = CInt(dtProduct.Rows(0).Item("ProductID"))
                        Dim decOrderItemPrice As Decimal = 0
                        Dim decOrderItemPriceOriginal As Decimal = 0
                        ' Convert.ToInt32 rounds halves to the nearest even integer, so 2.5
                        ' becomes 2 and 3.5 becomes 4. The unrounded decimal quantity is passed
                        ' separately alongside it.
                        Dim decQuantityOrder As Integer = Convert.ToInt32(objOrderDetail.Quantity)

                        Dim blnOrderItemWeightBased = clsGeneralMethods.ParseBoolean(dtProduct.Rows(0).Item("ProductWeightBased"), False)
                        Dim strUOM = objOrderDetail.UOM.Trim().ToUpper()
                        Dim blnMarkProduction = clsGeneralMethods.ParseBoolean(dtProduct.Rows(0).Item("ProductMarkProduction"), False)
                        ' KGM and KG both become KILO. Every other code, including an empty one,
                        ' becomes CARTON.
                        Select Case strUOM
                            Case "KGM"
                                strUOM = "KILO"
                            Case "KG"
                                strUOM = "KILO"
                            Case Else
                                strUOM = "CARTON"
                        End Select

                        'Edi quote price is normally pre-GST so enter price exclude GST by default except Costco EDI
                        decOrderItemPrice = objOrderDetail.UnitPriceGST
                        decOrderItemPriceOriginal = objOrderDetail.UnitPriceGST
                        If objOrderDetail.UnitPriceExGST > 0 Then
                            decOrderItemPrice = objOrderDetail.UnitPriceExGST
                            decOrderItemPriceOriginal = objOrderDetail.UnitPriceExGST
                        End If

                        If objEDIBuyerName = EDIBuyerName.Woolworths Then
                            'WOW EDI Price exclude GST, quantity in KGM and is actually number of cartons
                            If blnOrderItemWeightBased = True Then
                                'Even though UOM is KGM, edi quantity is actual number of items not weight
                                'Actual order quantity = quantity * consumer units
                                Dim strConsumerUnit = objOrderDetail.ConsumerUnit.Split("/")
                                ' With a ConsumerUnit of "6/6KGM", the multiplier is 6 once EA,
                                ' KGM and KG are removed. KGM is removed before KG; the other
                                ' order would leave "6M". A received price of 30.00 becomes 5.00
                                ' per unit of weight, while decOrderItemPriceOriginal keeps 30.00.
                                ' Without a '/' part the price stays as received.
                                Dim decConsumerUnitUOM = clsGeneralMethods.ParseDecimal(strConsumerUnit(0), -1, 1)
                                Dim decConsumerUnitMultiplier As Decimal = 1
                                If strConsumerUnit.Length >= 2 Then
                                    decConsumerUnitMultiplier = clsGeneralMethods.ParseDecimal(strConsumerUnit(1).Replace("EA", "").Replace("KGM", "").Replace("KG", ""), -1, 1)

                                    'Convert price per consumer unit back to price per kg (or uom) for weight based items
                                    decOrderItemPrice = decOrderItemPrice / decConsumerUnitMultiplier
                                End If
                            End If

                            ' On a change order each line is matched to the existing order by
                            ' product. A matched line is deleted when its action is Deleted;
                            ' otherwise it gets the new price, and both its current and original
                            ' quantity are set. An unmatched line is inserted whatever its action.
                            If objEDIB2BOrder.EDIPOStatus = EDIB2BOrderState.ChangePO Then
                                Dim intCheckStatus = clsSMSOrdersDetails.CheckOrderLineExisting(sqlConnSMS, intOrderID, intProductID)
                                If intCheckStatus > 0 Then
                                    'Update existing order line
                                    If objOrderDetail.LineStage = EDIB2BOrderDetailState.Deleted Then
                                        'Delete order line when instructed to
                                        clsSMSOrdersDetails.DeleteOrderDetail(sqlConnSMS, intOrderID, intProductID)
                                    Else
                                        'Update an existing order line
                                        clsSMSOrdersDetails.Update(sqlConnSMS, intOrderID, intProductID,
                                                                   New SqlClient.SqlParameter("@ItemUnitPrice", decOrderItemPrice),
                                                                   New SqlClient.SqlParameter("@ItemQuantity", objOrderDetail.Quantity),
                                                                   New SqlClient.SqlParameter("@ItemQuantityOriginal", objOrderDetail.Quantity))
                                    End If
                                Else
                                    'Insert a new order line into existing order
                                    clsSMSOrdersDetails.InsertOrderDetail(sqlConnSMS, intOrderID, intProductID,
                                        strUOM, decOrderItemPrice, decQuantityOrder, 0, False, "",
                                        blnOrderItemWeightBased, False, "",
                                        0, countImportedItems,
                                        "", "",
                                        False, decOrderItemPriceOriginal,
                                        blnMarkProduction, objOrderDetail.Quantity,
                                        objOrderDetail.GTIN14,
                                        objOrderDetail.ItemRefNo,
                                        objOrderDetail.VendorItemRefNo,
                                        objOrderDetail.UOM,
                                        objOrderDetail.UnitPerLayer,
                                        objOrderDetail.LayerPerPallet,
                                        objOrderDetail.ConsumerUnit)
                                End If
                            Else
                                'Insert new detail line into new order
                                clsSMSOrdersDetails.InsertOrderDetail(sqlConnSMS, intOrderID, intProductID,
                                    strUOM, decOrderItemPrice, decQuantityOrder, 0, False, "",
                                    blnOrderItemWeightBased, False, "",
                                    0, countImportedItems,
                                    "", "",
                                    False, decOrderItemPriceOriginal,
                                    blnMarkProduction, objOrderDetail.Quantity,
                                    objOrderDetail.GTIN14,
                                    objOrderDetail.ItemRefNo,
                                    objOrderDetail.VendorItemRefNo,
                                    objOrderDetail.UOM,
                                    objOrderDetail.UnitPerLayer,
                                    objOrderDetail.LayerPerPallet,
                                    objOrderDetail.ConsumerUnit)
                            End If

                        ElseIf objEDIBuyerName = EDIBuyerName.Costco Then
                            ' This buyer's lines are always inserted. When a repeated standard
                            ' order was converted above, the existing lines were already deleted,
                            ' so this rebuilds the order's lines from the message.
                            clsSMSOrdersDetails.InsertOrderDetail(sqlConnSMS, intOrderID, intProductID,
                                    strUOM, decOrderItemPrice, decQuantityOrder, 0, False, "",
                                    blnOrderItemWeightBased, False, "",
                                    0, countImportedItems,
                                    "", "",
                                    False, decOrderItemPriceOriginal,
                                    blnMarkProduction, objOrderDetail.Quantity,
                                    objOrderDetail.GTIN14,
                                    objOrderDetail.ItemRefNo,
                                    objOrderDetail.VendorItemRefNo,
                                    objOrderDetail.UOM,
                                    objOrderDetail.UnitPerLayer,
                                    objOrderDetail.LayerPerPallet,
                                    objOrderDetail.ConsumerUnit)
                        Else
                            ' On a change PO an existing line for the product is updated, or removed
                            ' when marked Deleted, instead of being inserted again.
                            Dim blnLineExisting As Boolean = False
                            ' AndAlso keeps the line lookup from running for standard orders. The
                            ' flag then ensures each line ends in exactly one of delete, update or
                            ' insert.
                            If objEDIB2BOrder.EDIPOStatus = EDIB2BOrderState.ChangePO AndAlso clsSMSOrdersDetails.CheckOrderLineExisting(sqlConnSMS, intOrderID, intProductID) > 0 Then
                                blnLineExisting = True
                                If objOrderDetail.LineStage = EDIB2BOrderDetailState.Deleted Then
                                    clsSMSOrdersDetails.DeleteOrderDetail(sqlConnSMS, intOrderID, intProductID)
                                Else
                                    clsSMSOrdersDetails.Update(sqlConnSMS, intOrderID, intProductID,
                                                               New SqlClient.SqlParameter("@ItemUnitPrice", decOrderItemPrice),
                                                               New SqlClient.SqlParameter("@ItemQuantity", objOrderDetail.Quantity),
                                                               New SqlClient.SqlParameter("@ItemQuantityOriginal", objOrderDetail.Quantity))
                                End If
                            End If
                            If Not blnLineExisting Then
                                'Insert into SMS order detail table
                                clsSMSOrdersDetails.InsertOrderDetail(sqlConnSMS, intOrderID, intProductID,
                                        strUOM, decOrderItemPrice, decQuantityOrder, 0, False, "",
                                        blnOrderItemWeightBased, False, "",
                                        0, countImportedItems,
                                        "", "",
                                        False, decOrderItemPriceOriginal,
                                        blnMarkProduction, objOrderDetail.Quantity,
                                        objOrderDetail.GTIN14,
                                        objOrderDetail.ItemRefNo,
                                        objOrderDetail.VendorItemRefNo,
                                        objOrderDetail.UOM,
                                        objOrderDetail.UnitPerLayer,
                                        objOrderDetail.LayerPerPallet,
                                        objOrderDetail.ConsumerUnit)
                            End If
                        End If
                    End If
                Next

                'Record message for reply confirmations like FA (functional acknowledgement)
                If objEDIB2BOrder.EDIPOStatus = EDIB2BOrderState.ChangePO Then
                    ' The order is recorded with the inbound interchange reference, both EDI
                    ' addresses, the type "POC" for a change or PO otherwise, and a reference of
                    ' order ID, a dash and order number, for example "1234-PO5678".
                    clsSMSEDIControlMessages.InsertEDIControlMessages(sqlConnSMS, objEDIB2BOrder.InterchangeControlRefFrom, "",
                                                                   objEDIB2BOrder.EDIAddressSender, objEDIB2BOrder.EDIAddressReceiver,
                                                                   "POC", intOrderID.ToString() & "-" & objEDIB2BOrder.OrderNumber, "", strEDIFileName, DateTime.Now)
                Else
                    clsSMSEDIControlMessages.InsertEDIControlMessages(sqlConnSMS, objEDIB2BOrder.InterchangeControlRefFrom, "",
                                                               objEDIB2BOrder.EDIAddressSender, objEDIB2BOrder.EDIAddressReceiver,
                                                               MessageControlType.PO.ToString(), intOrderID.ToString() & "-" & objEDIB2BOrder.OrderNumber, "", strEDIFileName, DateTime.Now)
                End If

                'Send a FA control message confirming that the order have been imported
                If blnSendFAControl Then
                    Dim newInterchangeRef = ""
                    Dim intChkStatus As Integer
                    Dim strEDIFolder As String
                    Dim strEDIContent As String

                    strEDIFolder = clsSMSConfig.GetValue(sqlConnSMS, "FTPLocalUploadFolder", "")
                    ' CInt throws when the inbound interchange reference is not numeric. The order
                    ' and its lines are already saved at that point, and the error returns through
                    ' the Catch without the confirmation update below.
                    strEDIContent = GenerateFAControl(sqlConnSMS, strGroupName, intOrderID,
                                                CInt(objEDIB2BOrder.InterchangeControlRefFrom),
                                                objEDIB2BOrder.EDIAddressSender,
                                                newInterchangeRef)
                    'Write file containing Generated EDI content
                    intChkStatus = clsGeneralMethods.WriteFile(System.IO.Path.Combine(strEDIFolder, "F" & newInterchangeRef & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_FA_" & intOrderID.ToString() & ".txt"), strEDIContent, False)

                End If
                ' Marks the order as received and confirmed. Because this step runs last, an
                ' exception anywhere earlier leaves the flag unset on an order that may already
                ' have been created.
                clsSMSOrders.Update(sqlConnSMS, intOrderID, New SqlClient.SqlParameter("@OrderCreatedSource", ORDER_SOURCE_NAME),
                                    New SqlClient.SqlParameter("@OrderPOReceiveConfirmed", True))

                If objEDIBuyerName = EDIBuyerName.Costco Then
                    ' Only EDIBuyerName.Costco imports report a summary; imports for other buyers
                    ' add nothing to strImportSuccessMessage.
                    strImportSuccessMessage += vbCrLf & strMsgSummary
                End If
            End If

        Catch ex As Exception
            ' The exception text is appended rather than rethrown. Database writes made before the
            ' failure are not undone by this method.
            strErrorMessage += vbCrLf & ex.Message
        End Try

        Return strErrorMessage
    End Function

    '****************************************************************************
    'This function adds 1 to the previous number, stores and returns the result
    '****************************************************************************
    Public Shared Function GenerateInterchangeNo(sqlConn As SqlConnection) As String
        ' Reads the last number from EDIInterchangeNo, adds one, stores the result and returns it.
        ' A stored "104" gives "105", and the default "100" gives "101".
        Dim strControlRef As String = clsSMSConfig.GetValue(sqlConn, "EDIInterchangeNo", "100")
        strControlRef = CStr(clsGeneralMethods.ParseLong(strControlRef, 100) + 1)
        clsSMSConfig.UpdateValue(sqlConn, "EDIInterchangeNo", strControlRef)
        Return strControlRef
    End Function

    '****************************************************************************
    'This function generates a FA control message (CONTRL) in reply to a received interchange
    '****************************************************************************
    Public Shared Function GenerateFAControl(sqlConn As SqlConnection, strGroupName As String, lngOrderID As Long,
                                             intRespondToInterchangeNo As Integer,
                                             strReceiverEDIAddress As String,
                                             ByRef strInterchangeRef As String) As String

        ' Builds a CONTRL acknowledgement of one received interchange, laid out for the buyer
        ' detected from strGroupName. The order ID is the message reference in UNH and UNT. The
        ' outgoing interchange reference comes from the control record written below and is
        ' returned through strInterchangeRef for the caller's file name.
        Dim dtmMessageDate = DateTime.Now
        Dim strReceiverEDIQualifier = "ZZZ"
        Dim strClientMessageRef As String = CStr(lngOrderID)
        Dim strGeneratedEDIContent As String = ""
        Dim strSenderEDIAddress As String = clsSMSConfig.GetValue(sqlConn, "EDIAddress", "")
        Dim objEDIBuyer As EDIBuyerName = DetectEDIBuyerName(strGroupName)
        Dim messageActionType As String = "7"
        If objEDIBuyer = EDIBuyerName.Woolworths Or objEDIBuyer = EDIBuyerName.Costco Then
            ' messageActionType is a String, so the Integer 8 is stored as "8" for these two buyer
            ' types; other buyers keep "7". The same value goes to the control record and to the
            ' last element of UCI.
            messageActionType = 8
        End If

        ' Records the FA with the answered interchange number in the "to" reference. The return
        ' value becomes this interchange's own reference in UNB and UNZ.
        strInterchangeRef = clsSMSEDIControlMessages.InsertEDIControlMessages(sqlConn, "", CStr(intRespondToInterchangeNo),
                                                                   strSenderEDIAddress, strReceiverEDIAddress,
                                                                   MessageControlType.FA.ToString(), strClientMessageRef,
                                                                   messageActionType, "", System.DateTime.Now)

        Dim countFADetails = 0
        If objEDIBuyer = EDIBuyerName.Woolworths Then
            strReceiverEDIQualifier = "ZZZ"
            ' UNA declares the service characters used: ':' between components, '+' between
            ' elements, '.' as the decimal mark, '?' as the release character, a reserved space
            ' and the apostrophe as segment terminator. The default branch leaves UNA out.
            strGeneratedEDIContent = "UNA:+.? '"
            ' For EDIBuyerName.Woolworths the UNB uses syntax UNOC and writes the date as
            ' yyMMdd:HHmm. strReceiverEDIQualifier follows the sender address, and the receiver
            ' address carries 14.
            strGeneratedEDIContent += "UNB+UNOC:3+" & strSenderEDIAddress & ":" & strReceiverEDIQualifier & "+" & strReceiverEDIAddress & ":14+" & dtmMessageDate.ToString("yyMMdd:HHmm") & "+" & strInterchangeRef & "'"
            strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+CONTRL:D:3:UN:EAN004'"
            strGeneratedEDIContent += vbCrLf & "UCI+" & intRespondToInterchangeNo.ToString() & "+" & strReceiverEDIAddress & ":14+" & strSenderEDIAddress & ":14+" & messageActionType & "'"
        ElseIf objEDIBuyer = EDIBuyerName.Costco Then
            strReceiverEDIQualifier = "ZZ"
            strGeneratedEDIContent = "UNA:+.? '"
            ' EDIBuyerName.Costco uses syntax UNOB with ZZ after both addresses in UNB and UCI.
            strGeneratedEDIContent += "UNB+UNOB:3+" & strSenderEDIAddress & ":" & strReceiverEDIQualifier & "+" & strReceiverEDIAddress & ":ZZ+" & dtmMessageDate.ToString("yyMMdd:HHmm") & "+" & strInterchangeRef & "'"
            strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+CONTRL:D:3:UN:EAN004'"
            'Segment 0083, Data Element 0085 : FN = FA control
            strGeneratedEDIContent += vbCrLf & "UCI+" & intRespondToInterchangeNo.ToString() & "+" & strReceiverEDIAddress & ":ZZ+" & strSenderEDIAddress & ":" & strReceiverEDIQualifier & "+" & messageActionType & "'"
        Else
            ' The default layout has no UNA, uses syntax UNOA, writes the UNB date as ddMMyy:HHmm
            ' and puts the bare addresses in UCI.
            strGeneratedEDIContent = "UNB+UNOA:3+" & strSenderEDIAddress & ":ZZ+" & strReceiverEDIAddress & ":ZZ+" & dtmMessageDate.ToString("ddMMyy:HHmm") & "+" & strInterchangeRef & "'"
            strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+CONTRL:D:3:UN:EAN004'"
            'Segment 0083, Data Element 0085 : FN = FA control
            strGeneratedEDIContent += vbCrLf & "UCI+" & intRespondToInterchangeNo.ToString() & "+" & strReceiverEDIAddress & "+" & strSenderEDIAddress & "+" & messageActionType & "'"
        End If
        ' Splitting on line breaks gives one piece for UNB (with UNA when present) plus one per
        ' segment from UNH on. UNT is not added yet, so the UNB piece takes its place, and the
        ' count equals the number of segments from UNH to UNT. Every branch here has three pieces,
        ' so UNT carries 3.
        countFADetails = strGeneratedEDIContent.Split(vbCrLf).Length
        ' UNT and UNZ are appended without line breaks, so they stay out of the count. UNZ+1
        ' declares one message in the interchange.
        strGeneratedEDIContent += "UNT+" & countFADetails.ToString() & "+" & strClientMessageRef & "'"
        strGeneratedEDIContent += "UNZ+1+" & strInterchangeRef & "'"

        ' Removing the line breaks leaves one continuous string in which the apostrophes alone
        ' separate segments.
        strGeneratedEDIContent = strGeneratedEDIContent.Replace(vbCrLf, "")
        Return strGeneratedEDIContent
    End Function

    '****************************************************************************
    'This function generate EDI message of a confirmed order, containing order line details and quantity confirmed
    '****************************************************************************
    Public Shared Function GeneratePOA(sqlConn As SqlConnection, lngOrderID As Long, ByRef strInterchangeRef As String) As String

        'LIN + 1 + 113 + 74630092003173 : EN                     --74630092003173, GTIN14, EAN13 with an added 0
        'PIA + 1 + HOSHIZAKI.UC - 140MA - H.ACI / SUPP          --Item reference number (no spaces in values) - Buyer/Vendor
        'IMD + F ++:::HOSHIZAKI UC - 140MA - H, ACI / SUPPLIED.  --Item description
        'QTY + 113:3                                            --Quantity Ordered
        Dim strSQL As String
        ' Returns one row per order line, joined with its header, company, group and product, in
        ' OrderDetailsID order, which sets the LIN order. Header values are read from the first
        ' row, so an order without lines makes Rows(0) throw.
        strSQL = "SELECT Orders.OrderSource, Orders.OrderNo, Orders.OrderVersionNo, Orders.OrderBuyerCode, Orders.OrderSupplierCode, Orders.OrderCheckoutDate " &
                        " , OrdersDetails.OrderDetailsID, OrdersDetails.ItemQuantity, OrdersDetails.ItemQuantityOriginal, OrdersDetails.ItemUnitPrice, OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, OrdersDetails.OrderItemWeightBased, OrdersDetails.ProductPick " &
                        ", OrdersDetails.OrdersDetailEANCode, OrdersDetails.OrdersDetailUnitPerLayer, OrdersDetails.OrdersDetailLayerPerPallet, OrdersDetails.OrdersDetailConsumerUnit " &
                        " , Product.ProductEANBarcode, Product.ProductWeightBased " &
                        ", Company.VendorNo, Company.IsDistributionCentre " &
                        ", [Group].GroupName " &
                        ", [Group].GroupEDIAddress " &
                    "FROM Orders  " &
                    "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " &
                    "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID  " &
                    "INNER JOIN [Group] ON Company.GroupID = [Group].GroupID " &
                    "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID  " &
                    "WHERE (Orders.OrderID = @OrderID) " &
                    "ORDER BY OrdersDetails.OrderDetailsID"

        Dim dtOrderDetail As DataTable
        Using sqlCmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
            sqlCmd.Parameters.AddWithValue("@OrderID", lngOrderID)
            Dim sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)

            dtOrderDetail = New DataTable("OrdersDetail")
            sqlDa.Fill(dtOrderDetail)
        End Using

        Dim strReceiverEDIQualifier = "ZZZ"
        Dim strGeneratedEDIContent As String = ""
        Dim strSenderEDIAddress As String = clsSMSConfig.GetValue(sqlConn, "EDIAddress", "")
        ' Assigning the column straight to a String throws when GroupEDIAddress is NULL. The & ""
        ' used on the other columns turns NULL into an empty string instead.
        Dim strReceiverEDIAddress As String = dtOrderDetail.Rows(0)("GroupEDIAddress")
        Dim objEDIBuyer As EDIBuyerName = DetectEDIBuyerName(dtOrderDetail.Rows(0)("GroupName") & "")

        ' Constant True, so the EDIBuyerName.Woolworths UNB always ends with "++++1". In a UNB
        ' segment those separators skip the recipient reference, application reference and
        ' priority, and put 1 in the acknowledgement-request element.
        Dim blnGenerateDESADV As Boolean = True

        Dim strClientMessageRef = CStr(lngOrderID)
        Dim strMessageActionType = "7" 'Original


        ' The POA record and interchange reference are created before the buyer checks below.
        ' Calls that return an empty string, for EDIBuyerName.Costco or a company not flagged as a
        ' distribution centre, therefore still leave a control record behind.
        strInterchangeRef = clsSMSEDIControlMessages.InsertEDIControlMessages(sqlConn, "", "",
                                                           strSenderEDIAddress, strReceiverEDIAddress,
                                                           MessageControlType.POA.ToString(), strClientMessageRef, strMessageActionType, "", DateTime.Now)

        ' Used only in the default layout, where the supplier party comes from this setting and
        ' the ship-to party from the company's VendorNo.
        Dim strDCNo As String = clsSMSConfig.GetValue(sqlConn, "EDIVendorNo", "")
        Dim strVendorNo As String = dtOrderDetail.Rows(0)("VendorNo")
        Dim blnIsDistributionCentre As Boolean = clsGeneralMethods.ParseBoolean(dtOrderDetail.Rows(0)("IsDistributionCentre"), False)

        Dim strOrderNo As String = dtOrderDetail.Rows(0)("OrderNo") & ""
        Dim strOrderVersionNo As String = dtOrderDetail.Rows(0)("OrderVersionNo") & ""

        Dim strBuyerCode As String = dtOrderDetail.Rows(0)("OrderBuyerCode") & ""
        Dim strSupplierCode As String = dtOrderDetail.Rows(0)("OrderSupplierCode") & ""

        Dim dtmOrderDate = Date.Now
        Dim dtmDeliveryDate As Date = CDate(dtOrderDetail.Rows(0)("OrderCheckoutDate"))
        ' Starts as "29". It becomes "4" when a line quantity differs, and "27" for
        ' EDIBuyerName.Woolworths when every line has ItemQuantity 0.
        Dim strPOAMessageFunctioncode = "29" 'Original

        Dim countPOADetails = 0
        Dim countPOAQty = 0

        Dim decTotalAmount As Decimal = 0

        If objEDIBuyer = EDIBuyerName.Woolworths Then
            strReceiverEDIQualifier = "ZZZ"
            ' Only companies flagged IsDistributionCentre get a response for this buyer; others
            ' return an empty string.
            If Not blnIsDistributionCentre Then
                Return ""
            End If

            strGeneratedEDIContent = "UNA:+.? '"
            strGeneratedEDIContent += "UNB+UNOC:3+" & strSenderEDIAddress & ":" & strReceiverEDIQualifier & "+" & strReceiverEDIAddress & ":14+" & dtmOrderDate.ToString("yyMMdd:HHmm") & "+" & strInterchangeRef
            If blnGenerateDESADV Then
                strGeneratedEDIContent += "++++1"
            End If
            strGeneratedEDIContent += "'"
        ElseIf objEDIBuyer = EDIBuyerName.Costco Then
            Return ""
        Else
            ' The default layout always appends "++++1" to UNB and writes the date as yyMMdd:HHmm.
            strGeneratedEDIContent = "UNB+UNOA:3+" & strSenderEDIAddress & ":ZZ+" & strReceiverEDIAddress & ":ZZ+" & dtmOrderDate.ToString("yyMMdd:HHmm") & "+" & strInterchangeRef & "++++1'"
        End If

        strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+ORDRSP:D:01B:UN:EAN007'"

        'qty details
        countPOAQty = dtOrderDetail.Rows.Count
        Dim strLinItem As String = ""
        For Each dr As DataRow In dtOrderDetail.Rows
            ' The order detail ID is used as the LIN line number and, for EDIBuyerName.Woolworths,
            ' as the PIA reference.
            Dim lngOrderDetailID = CInt(dr.Item("OrderDetailsID"))
            Dim strLineStatus = "5"
            Dim strGTIN14 = CStr(dr("OrdersDetailEANCode"))
            Dim strUnitPerLayer = CStr(dr("OrdersDetailUnitPerLayer"))
            Dim strLayerPerPallet = CStr(dr("OrdersDetailLayerPerPallet"))
            Dim strConsumerUnit As String = dr("OrdersDetailConsumerUnit") & ""
            Dim decQtyInEaches = CDec(dr("ItemQuantity"))
            Dim decQtyOriginal = CDec(dr("ItemQuantityOriginal"))
            Dim decQtyChecked = CDec(dr("OrderItemQuantity"))
            Dim decUnitPrice = CDec(dr("ItemUnitPrice"))
            Dim blnOrderItemWeightBased As Boolean = clsGeneralMethods.ParseBoolean(dr("OrderItemWeightBased"), False)
            Dim blnPick = clsGeneralMethods.ParseBoolean(dr("ProductPick"), False)

            ' For a product not flagged ProductPick, the comparison is between the current
            ' ItemQuantity and the original quantity. For a picked product it is between
            ' ItemQuantity and OrderItemQuantity. Example, not picked: original 10 and current 8
            ' give a checked quantity of 8 against 10, so the line differs.
            If Not blnPick Then
                decQtyChecked = decQtyInEaches
                'Set remaining qty available to same as original qty
                decQtyInEaches = decQtyOriginal
            End If

            ' A differing line gets status 3 and switches the whole response to function code 4.
            ' The code stays 4 once set, even if later lines match.
            If decQtyInEaches <> decQtyChecked Then
                'LINE status 1 = add, 2 = cancel, 3 = change, 4 = short ship
                strLineStatus = "3"
                strPOAMessageFunctioncode = "4"
            End If

            ' The total uses the checked quantity, so 8 times the unit price in the example above.
            ' It is written only for EDIBuyerName.Coles, as MOA+86.
            decTotalAmount += decQtyChecked * decUnitPrice

            If objEDIBuyer = EDIBuyerName.Woolworths Then
                'WOW EDI Price exclude GST, quantity in KGM and is actually number of cartons
                'Even though UOM is KGM, edi quantity is actual number of items not weight
                'Actual order quantity = quantity * consumer units
                Dim strConsumerUnits = strConsumerUnit.Split(CChar("/"))
                Dim decConsumerUnitUOM = clsGeneralMethods.ParseDecimal(strConsumerUnits(0), -1, 1)
                Dim decConsumerUnitMultiplier As String = "1"
                If strConsumerUnits.Length >= 2 Then
                    ' The multiplier is kept as text with EA, KGM and KG removed ("6KGM" gives
                    ' "6") and is written unchanged into PRI+1E. The count before the '/' goes
                    ' into QTY+59.
                    decConsumerUnitMultiplier = strConsumerUnits(1).Replace("EA", "").Replace("KGM", "").Replace("KG", "")
                End If
                ' A remaining quantity of zero overrides a status of 3.
                If decQtyInEaches = 0 Then
                    strLineStatus = "7" 'deleted
                End If
                ' Each line sends the stored GTIN with SRV, the pack measures saved at import, the
                ' checked quantity without decimals, and the price to two decimals with its
                ' multiplier and unit, for example "PRI+1E:5.00:::6:KGM" for a weight-based line.
                strLinItem += vbCrLf & "LIN+" & lngOrderDetailID & "+" & strLineStatus & "+" & strGTIN14 & ":SRV'"
                strLinItem += vbCrLf & "PIA+1+" & lngOrderDetailID & ":LI'"
                strLinItem += vbCrLf & "MEA+PD+ULY+NAR:" & strUnitPerLayer & "'"
                strLinItem += vbCrLf & "MEA+PD+LAY+NAR:" & strLayerPerPallet & "'"

                strLinItem += vbCrLf & "QTY+113:" & decQtyChecked.ToString("F0") & "'"
                strLinItem += vbCrLf & "QTY+59:" & decConsumerUnitUOM.ToString("F0") & "'" 'An optional cell

                If blnOrderItemWeightBased Then
                    strLinItem += vbCrLf & "PRI+1E:" & decUnitPrice.ToString("F2") & ":::" & decConsumerUnitMultiplier & ":KGM'"
                Else
                    strLinItem += vbCrLf & "PRI+1E:" & decUnitPrice.ToString("F2") & ":::" & decConsumerUnitMultiplier & ":EA'"
                End If
            Else
                ' The default layout sends only LIN, QTY+113 and a PRI+1E whose price is converted
                ' with CStr and no format string.
                strLinItem += vbCrLf & "LIN+" & lngOrderDetailID & "+" & strLineStatus & "+" & strGTIN14 & ":SRV'"
                strLinItem += vbCrLf & "QTY+113:" & decQtyChecked.ToString("F0") & "'"
                strLinItem += vbCrLf & "PRI+1E:" & CStr(decUnitPrice) & "'"
            End If
        Next

        If objEDIBuyer = EDIBuyerName.Woolworths Then
            ' DataTable.Select returns the rows whose ItemQuantity is exactly 0. When that equals
            ' the row count, the code becomes 27 and overrides a 4 set in the loop. Three lines
            ' all at 0 give a response with no LIN segments and CNT+2:0.
            If dtOrderDetail.Select("ItemQuantity=0").Length = countPOAQty Then
                strPOAMessageFunctioncode = "27"
            End If
            ' Only a code 4 response adds the AC element and includes the line segments. Codes 29
            ' and 27 send the header alone and report zero lines.
            If strPOAMessageFunctioncode = "4" Then
                strGeneratedEDIContent += vbCrLf & "BGM+" & "231+" & strOrderNo & "+" & strPOAMessageFunctioncode & "+AC'" 'second char = action code, qty adjusted by vendor
            Else
                strGeneratedEDIContent += vbCrLf & "BGM+" & "231+" & strOrderNo & "+" & strPOAMessageFunctioncode & "'"
            End If
            ' For this buyer the dates use qualifier 203 with time (yyyyMMddHHmm); the default
            ' layout uses 102 with the date only. DTM+137 carries the time of generation, not the
            ' stored order date.
            strGeneratedEDIContent += vbCrLf & "DTM+137:" & dtmOrderDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period
            strGeneratedEDIContent += vbCrLf & "DTM+2:" & dtmDeliveryDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period

            ' The order version saved at import travels in the fifth component of RFF+ON.
            strGeneratedEDIContent += vbCrLf & "RFF+ON:" & strOrderNo & ":::" & strOrderVersionNo & "'"

            strGeneratedEDIContent += vbCrLf & "NAD+BY+" & strBuyerCode & "::92'" 'name and address
            strGeneratedEDIContent += vbCrLf & "NAD+SU+" & strSupplierCode & "::92'"

            If strPOAMessageFunctioncode = "4" Then
                strGeneratedEDIContent += strLinItem
            Else
                countPOAQty = 0
            End If
        Else
            strGeneratedEDIContent += vbCrLf & "BGM+" & "231+" & strOrderNo & "+" & strPOAMessageFunctioncode & "'"
            strGeneratedEDIContent += vbCrLf & "DTM+137:" & dtmOrderDate.ToString("yyyyMMdd") & ":102'"
            strGeneratedEDIContent += vbCrLf & "DTM+2:" & dtmDeliveryDate.ToString("yyyyMMdd") & ":102'"
            strGeneratedEDIContent += vbCrLf & "RFF+ON:" & strOrderNo & "'"
            ' The buyer party is the group's EDI address with qualifier 9, the ship-to party is
            ' the company's VendorNo, and the supplier party is the EDIVendorNo setting.
            strGeneratedEDIContent += vbCrLf & "NAD+BY+" & strReceiverEDIAddress & "::9'" 'name and address
            strGeneratedEDIContent += vbCrLf & "NAD+ST+" & strVendorNo & "::92'" 'ship to
            strGeneratedEDIContent += vbCrLf & "NAD+SU+" & strDCNo & "::92'" 'DC number

            ' The default layout always includes every line, whatever the function code.
            strGeneratedEDIContent += strLinItem
        End If

        strGeneratedEDIContent += vbCrLf & "UNS+S'"

        If objEDIBuyer = EDIBuyerName.Coles Then
            strGeneratedEDIContent += vbCrLf & "MOA+86:" & decTotalAmount.ToString("F2") & "'"
        End If
        strGeneratedEDIContent += vbCrLf & "CNT+2:" & countPOAQty.ToString() & "'"

        'count the total segments of the message including UNH & UNT
        countPOADetails = strGeneratedEDIContent.Split(vbCrLf).Length
        ' The count is taken the same way as in GenerateFAControl, with the UNB piece taking UNT's
        ' place.
        strGeneratedEDIContent += "UNT+" & countPOADetails.ToString() & "+" & strClientMessageRef & "'"
        strGeneratedEDIContent += "UNZ+1+" & strInterchangeRef & "'"

        strGeneratedEDIContent = strGeneratedEDIContent.Replace(vbCrLf, "")
        Return strGeneratedEDIContent
    End Function

    '*********************************************************************************************************
    'This function generate EDI message of a confirmed order, containing order line details and quantity sent
    'Updated: incl. palletID, palletQty, CSID (carton ID)
    '*********************************************************************************************************
    Public Shared Function GenerateASN2(sqlConnSMS As SqlConnection, sqlConnPCS As SqlConnection, lngOrderID As Long,
                                        blnSendASNOnExport As Boolean, ByRef strInterchangeRef As String, ByRef strASNNumber As String) As String
        'LIN + 1 + 113 + 74630092003173 : EN                     --74630092003173, GTIN14, EAN13 with an added 0
        'PIA + 1 + HOSHIZAKI.UC - 140MA - H.ACI / SUPP          --Item reference number (no spaces in values) - Buyer/Vendor
        'IMD + F ++:::HOSHIZAKI UC - 140MA - H, ACI / SUPPLIED.  --Item description
        'QTY + 113:3                                            --Quantity Ordered
        Dim strSQL As String = ""

        ' The two queries differ in where delivery data comes from. On export, the order's
        ' checkout date and OrderID are aliased as DeliveryDate and DeliveryDetailsID. Otherwise
        ' they come from the joined delivery records, newest DeliveryDetailsID first, so Rows(0)
        ' gives the latest delivery, and each order line appears once per joined delivery detail
        ' row.
        If blnSendASNOnExport Then
            strSQL = "SELECT Orders.OrderSource, Orders.OrderNo, Orders.OrderVersionNo, Orders.OrderBuyerCode, Orders.OrderSupplierCode, Orders.OrderShipToDCCode, " &
                        "Orders.OrderedDate, Orders.OrderCheckoutDate, Orders.OrderAccountID " &
                        " , OrdersDetails.OrderDetailsID, OrdersDetails.ItemQuantity, OrdersDetails.ItemUnitPrice, OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, " &
                        "OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemNote " &
                        ", OrdersDetails.OrdersDetailEANCode, OrdersDetails.OrdersDetailUnitPerLayer, OrdersDetails.OrdersDetailLayerPerPallet " &
                        ", Product.ProductDescription, Product.ProductEANBarcode, Product.ProductWeightBased, Product.ProductTax " &
                        ", Orders.OrderCheckoutDate AS [DeliveryDate], Orders.OrderID AS [DeliveryDetailsID] " &
                        ", Company.VendorNo, Company.IsDistributionCentre " &
                        ", [Group].GroupName " &
                        ", [Group].GroupEDIAddress " &
                    "FROM Orders  " &
                    "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " &
                    "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID  " &
                    "INNER JOIN [Group] ON Company.GroupID = [Group].GroupID " &
                    "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID  " &
                    "WHERE (Orders.OrderID = @OrderID) " &
                    "ORDER BY OrdersDetails.OrderDetailsID"
        Else
            strSQL = "SELECT Orders.OrderSource, Orders.OrderNo, Orders.OrderVersionNo, Orders.OrderBuyerCode, Orders.OrderSupplierCode, Orders.OrderShipToDCCode, " &
                        "Orders.OrderedDate, Orders.OrderCheckoutDate, Orders.OrderAccountID " &
                        " , OrdersDetails.OrderDetailsID, OrdersDetails.ItemQuantity, OrdersDetails.ItemUnitPrice, OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, " &
                        "OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemNote " &
                        ", OrdersDetails.OrdersDetailEANCode, OrdersDetails.OrdersDetailUnitPerLayer, OrdersDetails.OrdersDetailLayerPerPallet " &
                        ", Product.ProductDescription, Product.ProductEANBarcode, Product.ProductWeightBased, Product.ProductTax " &
                        ", Delivery.DeliveryDate, DeliveryDetails.DeliveryDetailsID " &
                        ", Company.VendorNo, Company.IsDistributionCentre " &
                        ", [Group].GroupName " &
                        ", [Group].GroupEDIAddress " &
                    "FROM Orders  " &
                    "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " &
                    "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID  " &
                    "INNER JOIN [Group] ON Company.GroupID = [Group].GroupID " &
                    "INNER JOIN DeliveryDetails ON  Orders.OrderID=DeliveryDetails.OrderID " &
                    "INNER JOIN Delivery ON DeliveryDetails.DeliveryID=Delivery.DeliveryID " &
                    "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID  " &
                    "WHERE (Orders.OrderID = @OrderID) " &
                    "ORDER BY DeliveryDetails.DeliveryDetailsID DESC, OrdersDetails.OrderDetailsID"
        End If

        Dim dtOrderDetail As DataTable
        Using sqlCmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlConnSMS, Nothing)
            sqlCmd.Parameters.AddWithValue("@OrderID", lngOrderID)
            Dim sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)

            dtOrderDetail = New DataTable("OrdersDetail")
            sqlDa.Fill(dtOrderDetail)
        End Using

        ' No check for zero rows is made here, so Rows(0) throws for an order without lines.
        Dim strReceiverEDIQualifier = "ZZZ"
        Dim strGeneratedEDIContent As String = ""
        Dim strSenderEDIAddress As String = clsSMSConfig.GetValue(sqlConnSMS, "EDIAddress", "")
        Dim strReceiverEDIAddress As String = dtOrderDetail.Rows(0)("GroupEDIAddress")
        Dim strClientMessageRef = CStr(lngOrderID)
        Dim messageActionType = "7" 'Original
        ' The ASN control record and interchange reference are created before the
        ' distribution-centre check, as in GeneratePOA.
        strInterchangeRef = clsSMSEDIControlMessages.InsertEDIControlMessages(sqlConnSMS, "", "",
                                                           strSenderEDIAddress, strReceiverEDIAddress,
                                                           MessageControlType.ASN.ToString(), strClientMessageRef,
                                                           messageActionType, "", DateTime.Now)

        ' The supplier party comes from the order's OrderSupplierCode. The delivery location comes
        ' from the company's VendorNo, which EDIBuyerName.Woolworths replaces with
        ' OrderShipToDCCode.
        Dim strVendorNo As String = dtOrderDetail.Rows(0)("OrderSupplierCode")
        Dim strDeliveryGLN As String = dtOrderDetail.Rows(0)("VendorNo")
        Dim blnIsDistributionCentre As Boolean = clsGeneralMethods.ParseBoolean(dtOrderDetail.Rows(0)("IsDistributionCentre"), False)

        Dim strOrderNo As String = dtOrderDetail.Rows(0)("OrderNo")
        Dim dtmOrderDate As Date = CDate(dtOrderDetail.Rows(0)("OrderedDate"))

        Dim objEDIBuyer As EDIBuyerName = DetectEDIBuyerName(dtOrderDetail.Rows(0)("GroupName") & "")

        ' The despatch number is the first row's DeliveryDetailsID: the newest delivery, or the
        ' order ID on export.
        strASNNumber = dtOrderDetail.Rows(0)("DeliveryDetailsID") & ""

        Dim dtmDeliveryDate As Date = CDate(dtOrderDetail.Rows(0)("DeliveryDate"))
        Dim dtmMessageDate As Date = DateTime.Now
        ' AddDays(0) leaves the value as it is, so the ship date equals the delivery date.
        Dim dtmShipDate As Date = dtmDeliveryDate.AddDays(0)

        Dim strASNMessageFunctioncode = "351" 'Original 

        Dim countDESADVDetails = 0
        Dim countDESADVQty = 0

        If objEDIBuyer = EDIBuyerName.Woolworths Then
            If Not blnIsDistributionCentre Then
                Return ""
            End If
            strReceiverEDIQualifier = "ZZZ"

            strDeliveryGLN = dtOrderDetail.Rows(0)("OrderShipToDCCode")

            strGeneratedEDIContent = "UNA:+.? '"
            ' This layout writes the UNB date as ddMMyy:HHmm, uses format 203 with time for the
            ' message, delivery and ship dates, and adds an RFF+CR carrying the order ID.
            strGeneratedEDIContent += "UNB+UNOC:3+" & strSenderEDIAddress & ":" & strReceiverEDIQualifier & "+" & strReceiverEDIAddress & ":14+" & dtmMessageDate.ToString("ddMMyy:HHmm") & "+" & strInterchangeRef & "++++1'"
            strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+DESADV:D:01B:UN:EAN007'"
            'Segment 0083, Data Element 0085 : FN = FA,  1E = EDI Response
            strGeneratedEDIContent += vbCrLf & "BGM+" & strASNMessageFunctioncode & "+" & strASNNumber & "+9'"

            strGeneratedEDIContent += vbCrLf & "DTM+137:" & dtmMessageDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period
            strGeneratedEDIContent += vbCrLf & "DTM+11:" & dtmDeliveryDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period
            strGeneratedEDIContent += vbCrLf & "DTM+17:" & dtmShipDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period

            strGeneratedEDIContent += vbCrLf & "RFF+ON:" & strOrderNo & "'"
            strGeneratedEDIContent += vbCrLf & "RFF+CR:" & lngOrderID.ToString() & "'"

            strGeneratedEDIContent += vbCrLf & "NAD+SU+" & strVendorNo & "::92'" 'name and address
            strGeneratedEDIContent += vbCrLf & "NAD+ST+" & strDeliveryGLN & "::9'"

        Else

            ' The default layout adds ALI and a DTM+171 with the stored order date, and writes the
            ' delivery and ship dates in date-only format 102.
            strGeneratedEDIContent = "UNB+UNOA:3+" & strSenderEDIAddress & ":ZZ+" & strReceiverEDIAddress & ":ZZ+" & dtmMessageDate.ToString("ddMMyy:HHmm") & "+" & strInterchangeRef & "++++1'"

            strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+DESADV:D:01B:UN:EAN007'"
            'Segment 0083, Data Element 0085 : FN = FA,  1E = EDI Response
            strGeneratedEDIContent += vbCrLf & "BGM+" & strASNMessageFunctioncode & "+" & strASNNumber & "+9'"

            strGeneratedEDIContent += vbCrLf & "DTM+137:" & dtmMessageDate.ToString("yyyyMMddHHmm") & ":203'"
            strGeneratedEDIContent += vbCrLf & "DTM+11:" & dtmDeliveryDate.ToString("yyyyMMdd") & ":102'"
            strGeneratedEDIContent += vbCrLf & "DTM+17:" & dtmShipDate.ToString("yyyyMMdd") & ":102'"
            strGeneratedEDIContent += vbCrLf & "ALI+++168+164'" 'shipment is a partial shipment, there are no more shipments for this order (Which can only be validated at receiver end)
            strGeneratedEDIContent += vbCrLf & "RFF+ON:" & strOrderNo & "'"

            strGeneratedEDIContent += vbCrLf & "DTM+171:" & dtmOrderDate.ToString("yyyyMMdd") & ":102'" 'date/time/period

            strGeneratedEDIContent += vbCrLf & "NAD+SU+" & strVendorNo & "::92'" 'name and address
            strGeneratedEDIContent += vbCrLf & "NAD+ST+" & strDeliveryGLN & "::92'"
        End If

        'qty details
        Dim ctrPallet As Int32 = 0
        ' Starts at 1 because CPS+1 is kept for the header package written after the loop. Each
        ' group increments it first, so groups are numbered from 2, and ctrCTN - 1 after the loop
        ' is the group count. ctrPallet totals the pallets found over all lines.
        Dim ctrCTN As Int32 = 1
        Dim strCTN_Pallet As String = ""
        'TOTAL_ITEM:Count of pallets. CPS is the number of items
        For Each dr As DataRow In dtOrderDetail.Rows
            Dim UnitPerLayer As String = CStr(dr("OrdersDetailUnitPerLayer"))
            Dim LayerPerPallet As String = CStr(dr("OrdersDetailLayerPerPallet"))
            ' Pallet IDs are read from the line's note text. A line with none stops the whole
            ' message with an exception naming the order.
            Dim lstPalletID As List(Of String) = clsGeneralMethods.GetPalletIDsFromOrderDetailNote(CStr(dr("OrderItemNote")))

            If lstPalletID.Count = 0 Then
                Throw New Exception("There are no pallets scanned to this order (" & lngOrderID & ")")
            End If

            Dim strPalletID As String = String.Join(",", lstPalletID.ToArray)

            ' The IDs are joined with commas and looked up on the plant connection. countLoops is
            ' the number of pallets actually found, which can be fewer than the IDs listed in the
            ' note.
            Dim dtPallet As DataTable = PlantControlSystem.clsPCSPallet.GetPalletTableByIDs(sqlConnPCS, strPalletID)

            Dim countLoops As Integer = dtPallet.Rows.Count
            ctrPallet = ctrPallet + countLoops

            'Multiply the number of pallets with the number of items per pallet, note for Coles 1 (per CPS) and for Woolworths N (per load)
            If countLoops > 0 Then
                Dim strGTIN14 = CStr(dr("OrdersDetailEANCode") & "")
                Dim qty = CDec(dr("OrderItemQuantity"))
                Dim dblPalletWeight = CDec(dr("OrderItemWeight"))

                Dim blnOrderItemWeightBased As Boolean = clsGeneralMethods.ParseBoolean(dr("ProductWeightBased"), False)
                ' The item code is rebuilt from the product barcode: its first 12 characters,
                ' prefixed with 9 for weight-based products or 1 otherwise. "1234567890128" gives
                ' "1123456789012". A barcode shorter than 12 characters makes Substring throw.
                Dim GTIN13 = dr("ProductEANBarcode").ToString().Substring(0, 12)

                If blnOrderItemWeightBased Then
                    GTIN13 = "9" & GTIN13
                Else
                    GTIN13 = "1" & GTIN13
                End If

                If objEDIBuyer = EDIBuyerName.Woolworths Then

                    ' The first pallet's use-by date is used for the whole line group; the column
                    ' value is converted to Date implicitly.
                    Dim PalletUsedBy As Date = dtPallet.Rows(0)("fldPalletUsedBy")

                    'For DSV. CPS is the qty of pallets. N is the number of items on the pallet (1)
                    'Conclusion above is incorrect. 
                    'Repeating group 0602
                    ctrCTN = ctrCTN + 1

                    ' EDIBuyerName.Woolworths gets one CPS group per order line covering all its
                    ' pallets. The group holds PAC with the pallet count, the stored layer data,
                    ' the line weight from OrderItemWeight when weight-based, the labels and date,
                    ' one GIN per pallet from the loop below, then LIN+1 and the line quantity.
                    strCTN_Pallet += vbCrLf & "CPS+" & ctrCTN.ToString() & "+1+3'"
                    'Segment 1960: PAC - Contains Pallet Qty(per load), PackageTypeID PK, FR, EUR, CT (Carton)
                    strCTN_Pallet += vbCrLf & "PAC+" & countLoops & "++09::9+F:LOSCAM'"
                    strCTN_Pallet += vbCrLf & "MEA+PD+ULY+NAR:" & UnitPerLayer & "'" 'Unit weight Packaging
                    strCTN_Pallet += vbCrLf & "MEA+PD+LAY+NAR:" & LayerPerPallet & "'" 'Unit weight Packaging

                    If blnOrderItemWeightBased Then
                        strCTN_Pallet += vbCrLf & "MEA+PD+AAA+KGM:" & dblPalletWeight.ToString("F2") & "'" 'Weight
                    End If
                    strCTN_Pallet += vbCrLf & "PCI+33E'" 'Marks and Label 
                    strCTN_Pallet += vbCrLf & "DTM+36:" & PalletUsedBy.ToString("yyyyMMdd") & ":102'"
                End If

                For Each drPallets As DataRow In dtPallet.Rows
                    Dim intPalletID As Integer = CInt(drPallets.Item("fldPalletID"))

                    ' The 18-digit pallet code is the first eight characters of the item code, the
                    ' pallet ID left-padded with zeros to nine digits, and a check digit. With
                    ' item code "1123456789012" and pallet 4521, the body is "11234567000004521".
                    Dim strPalletBody As String = GTIN13.Substring(0, 8) & intPalletID.ToString().PadLeft(9, "0")
                    Dim strGTIN18 As String = strPalletBody & clsGeneralMethods.CheckDigitCalculation(strPalletBody).ToString()

                    Dim intCarton As Integer = CInt(drPallets.Item("TotalCarton"))
                    Dim PalletUsedBy As Date = CDate(drPallets.Item("fldPalletUsedBy"))

                    If objEDIBuyer = EDIBuyerName.Woolworths Then
                        ' For this buyer GIN prefixes the code with "00", giving 20 characters;
                        ' the other branch sends the 18 digits alone.
                        strCTN_Pallet += vbCrLf & "GIN+AW+00" & strGTIN18 & "'"
                    Else
                        'Repeating group 0102
                        ctrCTN = ctrCTN + 1

                        strCTN_Pallet += vbCrLf & "CPS+" & ctrCTN.ToString() & "+1+3'"
                        'Decided not to use PAL (when based on pallets) or use PK (when using carton, so change to CT (carton))
                        'Segment 1960: PAC - Contains Pallet Qty, PackageTypeID PK, FR, EUR, PX (Jute Bag), PA = BAR (Bars)
                        strCTN_Pallet += vbCrLf & "PAC+" & intCarton & "++CT'"
                        strCTN_Pallet += vbCrLf & "PCI+33E'" 'Marks and Label 'FJ26
                        strCTN_Pallet += vbCrLf & "GIN+AW+" & strGTIN18 & "'" 'Identif. Class

                        'Pallet Number found. Add to related table at 0102 level..
                        'NADY.GTIN.XLS, Page 2, Pallet details. Multiple segments. Line 131 and 142 required, repeating group 0147

                        strCTN_Pallet += vbCrLf & "LIN+" & (ctrCTN - 1).ToString() & "++" & strGTIN14 & ":SRV'"
                        'Unsure. Its already defined above. Repeating group 0112 Carton
                        strCTN_Pallet += vbCrLf & "QTY+12:" & intCarton & "'" 'Qty
                        strCTN_Pallet += vbCrLf & "DTM+361:" & PalletUsedBy.ToString("yyyyMMdd") & ":102'"
                    End If
                Next

                If objEDIBuyer = EDIBuyerName.Woolworths Then
                    strCTN_Pallet += vbCrLf & "LIN+1++" & strGTIN14 & ":SRV'" 'Item details
                    strCTN_Pallet += vbCrLf & "QTY+12:" & qty.ToString("F0") & "'"
                    'Pallet Number found. Add to related table at 0131 level..
                End If
            End If
        Next

        ' Turns the counter into the number of CPS groups written. With 3 pallets in the default
        ' layout, ctrCTN goes 1, 2, 3, 4 for groups CPS+2 to CPS+4, and ends at 3, the figure
        ' written in PAC and CNT.
        ctrCTN = ctrCTN - 1

        'Scan items segments = N count of products
        'Ordered Total Item Qty = 218 AOB 
        'Product counted from the Order Detail table

        If objEDIBuyer = EDIBuyerName.Woolworths Then
            ' The header package is written only now because its PAC needs totals from the loop:
            ' the pallet total for EDIBuyerName.Woolworths, the group count otherwise. Two lines
            ' with 2 and 3 pallets give this buyer PAC+5 and CNT+2:2.
            strGeneratedEDIContent += vbCrLf & "CPS+1++1E'"
            'So for coles, when multiple pallets on a CPS header, PAC is the total pallet qty ,N = number of pallets, others = CT (Carton)
            strGeneratedEDIContent += vbCrLf & "PAC+" & ctrPallet.ToString() & "++09::9'"
            'Unsure, default back to Carton (CT) name instead of pallet. dealing with cases qty (carton) packaging units (seems to refer to 'PK' code value)
            'Missing pallet type. For Now, default to Pieces (PC)
        Else

            'So for coles, when multiple pallets on a CPS header, PAC is the total pallet qty ,N = number of pallets, others = CT (Carton)
            strGeneratedEDIContent += vbCrLf & "CPS+1++5'"
            strGeneratedEDIContent += vbCrLf & "PAC+" & ctrCTN.ToString() & "++09'"
        End If

        ' The groups follow the header package, so CPS+1 always comes before CPS+2 in the output.
        strGeneratedEDIContent += strCTN_Pallet
        strGeneratedEDIContent += vbCrLf & "CNT+2:" & ctrCTN.ToString() & "'"

        ' The count is taken as in GenerateFAControl, with the UNB piece taking UNT's place.
        countDESADVDetails = strGeneratedEDIContent.Split(vbCrLf).Length
        strGeneratedEDIContent += "UNT+" & countDESADVDetails.ToString() & "+" & strClientMessageRef & "'"
        strGeneratedEDIContent += "UNZ+1+" & strInterchangeRef & "'"

        strGeneratedEDIContent = strGeneratedEDIContent.Replace(vbCrLf, "")
        Return strGeneratedEDIContent
    End Function


    '*********************************************************************************************************
    'This function generate EDI ASN message of a confirmed order, containing order line details and quantity sent
    'Updated: incl. palletID, palletQty, CSID (carton ID)
    '*********************************************************************************************************
    Public Shared Function GenerateASN(sqlConnSMS As SqlConnection, sqlConnPCS As SqlConnection, lngOrderID As Long,
                                       blnSendASNOnExport As Boolean, ByRef strInterchangeRef As String,
                                       ByRef strASNNumber As String) As String
        'LIN + 1 + 113 + 74630092003173 : EN                     --74630092003173, GTIN14, EAN13 with an added 0
        'PIA + 1 + HOSHIZAKI.UC - 140MA - H.ACI / SUPP          --Item reference number (no spaces in values) - Buyer/Vendor
        'IMD + F ++:::HOSHIZAKI UC - 140MA - H, ACI / SUPPLIED.  --Item description
        'QTY + 113:3                                            --Quantity Ordered
        Dim strSQL As String = ""

        ' Builds the same kind of despatch advice as GenerateASN2, with these differences. An
        ' order without rows or an EDIBuyerName.Costco buyer gives an empty string. Lines without
        ' pallets are skipped instead of raising an error. EDIBuyerName.Woolworths gets one CPS
        ' group per pallet. Every default-layout LIN is numbered 1.
        If blnSendASNOnExport Then
            strSQL = "SELECT Orders.OrderSource, Orders.OrderNo, Orders.OrderVersionNo, Orders.OrderBuyerCode, Orders.OrderSupplierCode, Orders.OrderShipToDCCode, " &
                        "Orders.OrderedDate, Orders.OrderCheckoutDate, Orders.OrderAccountID " &
                        " , OrdersDetails.OrderDetailsID, OrdersDetails.ItemQuantity, OrdersDetails.ItemUnitPrice, OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, " &
                        "OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemNote " &
                        ", OrdersDetails.OrdersDetailEANCode, OrdersDetails.OrdersDetailUnitPerLayer, OrdersDetails.OrdersDetailLayerPerPallet " &
                        ", Product.ProductDescription, Product.ProductEANBarcode, Product.ProductWeightBased, Product.ProductTax " &
                        ", Orders.OrderCheckoutDate AS [DeliveryDate], Orders.OrderID AS [DeliveryDetailsID] " &
                        ", Company.VendorNo, Company.IsDistributionCentre " &
                        ", [Group].GroupName " &
                        ", [Group].GroupEDIAddress " &
                   "FROM Orders  " &
                    "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " &
                    "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID  " &
                    "INNER JOIN [Group] ON Company.GroupID = [Group].GroupID " &
                    "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID  " &
                    "WHERE (Orders.OrderID = @OrderID) " &
                    "ORDER BY OrdersDetails.OrderDetailsID"
        Else
            strSQL = "SELECT Orders.OrderSource, Orders.OrderNo, Orders.OrderVersionNo, Orders.OrderBuyerCode, Orders.OrderSupplierCode, Orders.OrderShipToDCCode, " &
                        "Orders.OrderedDate, Orders.OrderCheckoutDate, Orders.OrderAccountID " &
                        " , OrdersDetails.OrderDetailsID, OrdersDetails.ItemQuantity, OrdersDetails.ItemUnitPrice, OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, " &
                        "OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemNote " &
                        ", OrdersDetails.OrdersDetailEANCode, OrdersDetails.OrdersDetailUnitPerLayer, OrdersDetails.OrdersDetailLayerPerPallet " &
                        ", Product.ProductDescription, Product.ProductEANBarcode, Product.ProductWeightBased, Product.ProductTax " &
                        ", Delivery.DeliveryDate, DeliveryDetails.DeliveryDetailsID " &
                        ", Company.VendorNo, Company.IsDistributionCentre " &
                        ", [Group].GroupName " &
                        ", [Group].GroupEDIAddress " &
                   "FROM Orders  " &
                    "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " &
                    "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID  " &
                    "INNER JOIN [Group] ON Company.GroupID = [Group].GroupID " &
                    "INNER JOIN DeliveryDetails ON  Orders.OrderID=DeliveryDetails.OrderID " &
                    "INNER JOIN Delivery ON DeliveryDetails.DeliveryID=Delivery.DeliveryID " &
                    "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID  " &
                    "WHERE (Orders.OrderID = @OrderID) " &
                    "ORDER BY DeliveryDetails.DeliveryDetailsID DESC, OrdersDetails.OrderDetailsID"
        End If

        Dim dtOrderDetail As DataTable
        Using sqlCmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlConnSMS, Nothing)
            sqlCmd.Parameters.AddWithValue("@OrderID", lngOrderID)
            Dim sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)

            dtOrderDetail = New DataTable("OrdersDetail")
            sqlDa.Fill(dtOrderDetail)
        End Using

        ' Returning here, before the control record is written, means an order without lines
        ' consumes no interchange reference.
        If dtOrderDetail.Rows.Count = 0 Then
            Return ""
        End If

        Dim strReceiverEDIQualifier = "ZZZ"
        Dim strGeneratedEDIContent As String = ""
        Dim strCustomerCustomization As String = clsSMSConfig.GetValue(sqlConnSMS, "DefaultCustomerCustomization", "Unknown")
        Dim strSenderEDIAddress As String = clsSMSConfig.GetValue(sqlConnSMS, "EDIAddress", "")
        Dim strReceiverEDIAddress As String = dtOrderDetail.Rows(0)("GroupEDIAddress")
        Dim strClientMessageRef = CStr(lngOrderID)
        Dim messageActionType = "7" 'Original
        strInterchangeRef = clsSMSEDIControlMessages.InsertEDIControlMessages(sqlConnSMS, "", "",
                                                           strSenderEDIAddress, strReceiverEDIAddress,
                                                           MessageControlType.ASN.ToString(), strClientMessageRef,
                                                           messageActionType, "", DateTime.Now)

        Dim strVendorNo As String = dtOrderDetail.Rows(0)("OrderSupplierCode")
        Dim strDeliveryGLN As String = dtOrderDetail.Rows(0)("VendorNo")
        Dim blnIsDistributionCentre As Boolean = clsGeneralMethods.ParseBoolean(dtOrderDetail.Rows(0)("IsDistributionCentre"), False)

        Dim strOrderNo As String = dtOrderDetail.Rows(0)("OrderNo")
        Dim dtmOrderDate As Date = CDate(dtOrderDetail.Rows(0)("OrderedDate"))

        Dim objEDIBuyer As EDIBuyerName = DetectEDIBuyerName(dtOrderDetail.Rows(0)("GroupName") & "")
        Dim blnGenerateDESADV As Boolean = True

        strASNNumber = dtOrderDetail.Rows(0)("DeliveryDetailsID") & ""

        Dim dtmDeliveryDate As Date = CDate(dtOrderDetail.Rows(0)("DeliveryDate"))
        Dim dtmMessageDate As Date = DateTime.Now
        Dim dtmShipDate As Date = dtmDeliveryDate.AddDays(0)

        Dim strASNMessageFunctioncode = "351" 'Original 

        Dim countDESADVDetails = 0
        Dim countDESADVQty = 0

        If objEDIBuyer = EDIBuyerName.Woolworths Then
            strReceiverEDIQualifier = "ZZZ"
            ' A company not flagged as a distribution centre gets no despatch advice, but the
            ' control record above has already been created.
            If Not blnIsDistributionCentre Then
                Return ""
            End If

            strDeliveryGLN = dtOrderDetail.Rows(0)("OrderShipToDCCode")

            strGeneratedEDIContent = "UNA:+.? '"
            strGeneratedEDIContent += "UNB+UNOC:3+" & strSenderEDIAddress & ":" & strReceiverEDIQualifier & "+" & strReceiverEDIAddress & ":14+" & dtmMessageDate.ToString("ddMMyy:HHmm") & "+" & strInterchangeRef
            If blnGenerateDESADV Then
                strGeneratedEDIContent += "++++1"
            End If
            strGeneratedEDIContent += "'"
            strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+DESADV:D:01B:UN:EAN007'"
            'Segment 0083, Data Element 0085 : FN = FA,  1E = EDI Response
            strGeneratedEDIContent += vbCrLf & "BGM+" & strASNMessageFunctioncode & "+" & strASNNumber & "+9'"

            strGeneratedEDIContent += vbCrLf & "DTM+137:" & dtmMessageDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period
            strGeneratedEDIContent += vbCrLf & "DTM+11:" & dtmDeliveryDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period
            strGeneratedEDIContent += vbCrLf & "DTM+17:" & dtmShipDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period

            strGeneratedEDIContent += vbCrLf & "RFF+ON:" & strOrderNo & "'"
            strGeneratedEDIContent += vbCrLf & "RFF+CR:" & lngOrderID.ToString() & "'"

            strGeneratedEDIContent += vbCrLf & "NAD+SU+" & strVendorNo & "::92'" 'name and address
            strGeneratedEDIContent += vbCrLf & "NAD+ST+" & strDeliveryGLN & "::9'"

        ElseIf objEDIBuyer = EDIBuyerName.Costco Then
            ' EDIBuyerName.Costco gets no despatch advice. As with the check above, this return
            ' comes after the control record.
            Return ""
        ElseIf objEDIBuyer = EDIBuyerName.Coles OrElse objEDIBuyer = EDIBuyerName.Unknown Then
            strGeneratedEDIContent = "UNB+UNOA:3+" & strSenderEDIAddress & ":ZZ+" & strReceiverEDIAddress & ":ZZ+" & dtmMessageDate.ToString("ddMMyy:HHmm") & "+" & strInterchangeRef & "++++1'"

            strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+DESADV:D:01B:UN:EAN007'"
            'Segment 0083, Data Element 0085 : FN = FA,  1E = EDI Response
            strGeneratedEDIContent += vbCrLf & "BGM+" & strASNMessageFunctioncode & "+" & strASNNumber & "+9'"

            strGeneratedEDIContent += vbCrLf & "DTM+137:" & dtmMessageDate.ToString("yyyyMMddHHmm") & ":203'"
            strGeneratedEDIContent += vbCrLf & "DTM+11:" & dtmDeliveryDate.ToString("yyyyMMdd") & ":102'"
            strGeneratedEDIContent += vbCrLf & "DTM+17:" & dtmShipDate.ToString("yyyyMMdd") & ":102'"
            strGeneratedEDIContent += vbCrLf & "ALI+++168+164'" 'shipment is a partial shipment, there are no more shipments for this order (Which can only be validated at receiver end)
            strGeneratedEDIContent += vbCrLf & "RFF+ON:" & strOrderNo & "'"

            strGeneratedEDIContent += vbCrLf & "DTM+171:" & dtmOrderDate.ToString("yyyyMMdd") & ":102'" 'date/time/period

            strGeneratedEDIContent += vbCrLf & "NAD+SU+" & strVendorNo & "::92'" 'name and address
            strGeneratedEDIContent += vbCrLf & "NAD+ST+" & strDeliveryGLN & "::92'"
        End If

        'qty details
        Dim ctrPallet As Int32 = 0
        Dim ctrCTN As Int32 = 1
        Dim strCTN_Pallet As String = ""
        'TOTAL_ITEM:Count of pallets. CPS is the number of items
        For Each dr As DataRow In dtOrderDetail.Rows
            Dim UnitPerLayer As String = CStr(dr("OrdersDetailUnitPerLayer"))
            Dim LayerPerPallet As String = CStr(dr("OrdersDetailLayerPerPallet"))
            Dim lstPalletID As List(Of String) = clsGeneralMethods.GetPalletIDsFromOrderDetailNote(CStr(dr("OrderItemNote")))

            ' Lines whose note lists no pallets, or whose pallets are not found, add nothing to
            ' the message.
            If lstPalletID.Count > 0 Then
                Dim strPalletID As String = String.Join(",", lstPalletID.ToArray)

                Dim dtPallet As DataTable = PlantControlSystem.clsPCSPallet.GetPalletTableByIDs(sqlConnPCS, strPalletID)

                Dim countLoops As Integer = dtPallet.Rows.Count
                ctrPallet = ctrPallet + countLoops

                'Multiply the number of pallets with the number of items per pallet, note for Coles 1 (per CPS) and for Woolworths N (per load)
                If countLoops > 0 Then
                    Dim strGTIN14 = CStr(dr("OrdersDetailEANCode") & "")
                    Dim dblPalletWeight = CDec(dr("OrderItemWeight"))

                    Dim blnOrderItemWeightBased As Boolean = clsGeneralMethods.ParseBoolean(dr("ProductWeightBased"), False)
                    Dim GTIN13 = dr("ProductEANBarcode").ToString().Substring(0, 12)

                    If blnOrderItemWeightBased Then
                        GTIN13 = "9" & GTIN13
                    Else
                        GTIN13 = "1" & GTIN13
                    End If

                    For Each drPallets As DataRow In dtPallet.Rows
                        Dim intPalletID As Integer = CInt(drPallets.Item("fldPalletID"))

                        Dim strPalletBody As String = GTIN13.Substring(0, 8) & intPalletID.ToString().PadLeft(9, "0")
                        Dim strGTIN18 As String = strPalletBody & clsGeneralMethods.CheckDigitCalculation(strPalletBody).ToString()

                        Dim intCarton As Integer = CInt(drPallets.Item("TotalCarton"))
                        Dim dblWeight As Double = clsGeneralMethods.ParseDecimal(drPallets.Item("fldPalletWeight"), -1, 0)
                        Dim PalletUsedBy As Date = CDate(drPallets.Item("fldPalletUsedBy"))

                        ' Each pallet forms its own group: PAC+1 with the package type, the line's
                        ' layer data, the line weight from OrderItemWeight when weight-based
                        ' (repeated in every group of that line), the pallet's use-by date, its
                        ' code with the 00 prefix, then LIN+1 and that pallet's carton count.
                        If objEDIBuyer = EDIBuyerName.Woolworths Then
                            'For DSV. CPS is the qty of pallets. N is the number of items on the pallet (1)
                            'Conclusion above is incorrect.
                            'Repeating group 0602
                            ctrCTN = ctrCTN + 1

                            strCTN_Pallet += vbCrLf & "CPS+" & ctrCTN.ToString() & "+1+3'"
                            'Segment 1960: PAC - Contains Pallet Qty(per load), PackageTypeID PK, FR, EUR, CT (Carton)
                            strCTN_Pallet += vbCrLf & "PAC+1++09::9+F:LOSCAM'"
                            strCTN_Pallet += vbCrLf & "MEA+PD+ULY+NAR:" & UnitPerLayer & "'" 'Unit weight Packaging
                            strCTN_Pallet += vbCrLf & "MEA+PD+LAY+NAR:" & LayerPerPallet & "'" 'Unit weight Packaging

                            If blnOrderItemWeightBased Then
                                strCTN_Pallet += vbCrLf & "MEA+PD+AAA+KGM:" & dblPalletWeight.ToString("F2") & "'" 'Weight
                            End If
                            strCTN_Pallet += vbCrLf & "PCI+33E'" 'Marks and Label 
                            strCTN_Pallet += vbCrLf & "DTM+36:" & PalletUsedBy.ToString("yyyyMMdd") & ":102'"
                            strCTN_Pallet += vbCrLf & "GIN+AW+00" & strGTIN18 & "'"
                            strCTN_Pallet += vbCrLf & "LIN+1++" & strGTIN14 & ":SRV'" 'Item details
                            strCTN_Pallet += vbCrLf & "QTY+12:" & intCarton.ToString("F0") & "'"
                        ElseIf objEDIBuyer = EDIBuyerName.Coles OrElse objEDIBuyer = EDIBuyerName.Unknown Then
                            'Repeating group 0102
                            ctrCTN = ctrCTN + 1

                            strCTN_Pallet += vbCrLf & "CPS+" & ctrCTN.ToString() & "+1+3'"
                            'Decided not to use PAL (when based on pallets) or use PK (when using carton, so change to CT (carton))
                            'Segment 1960: PAC - Contains Pallet Qty, PackageTypeID PK, FR, EUR, PX (Jute Bag), PA = BAR (Bars)
                            strCTN_Pallet += vbCrLf & "PAC+" & intCarton & "++CT'"
                            strCTN_Pallet += vbCrLf & "PCI+33E'" 'Marks and Label 'FJ26
                            strCTN_Pallet += vbCrLf & "GIN+AW+" & strGTIN18 & "'" 'Identif. Class
                            strCTN_Pallet += vbCrLf & "LIN+1++" & strGTIN14 & ":SRV'" 'Item details

                            'Pallet Number found. Add to related table at 0102 level..
                            'NADY.GTIN.XLS, Page 2, Pallet details. Multiple segments. Line 131 and 142 required, repeating group 0147
                            'Unsure. Its already defined above. Repeating group 0112 Carton
                            strCTN_Pallet += vbCrLf & "QTY+12:" & intCarton & "'" 'Qty
                            strCTN_Pallet += vbCrLf & "DTM+361:" & PalletUsedBy.ToString("yyyyMMdd") & ":102'"
                        Else

                        End If
                    Next
                End If
            End If
        Next

        ' As in GenerateASN2, the counter becomes the number of groups written.
        ctrCTN = ctrCTN - 1


        ' Every pallet found now gets its own group, so both figures equal the pallet count: 5
        ' pallets over two lines give PAC+5 and CNT+2:5 for either layout.
        If objEDIBuyer = EDIBuyerName.Woolworths Then
            strGeneratedEDIContent += vbCrLf & "CPS+1++1E'"
            'So for coles, when multiple pallets on a CPS header, PAC is the total pallet qty ,N = number of pallets, others = CT (Carton)
            strGeneratedEDIContent += vbCrLf & "PAC+" & ctrPallet.ToString() & "++09::9'"
            'Unsure, default back to Carton (CT) name instead of pallet, dealing with cases qty (carton) packaging units
            'Missing pallet type. For Now, default to Pieces (PC)
        Else

            'So for coles, when multiple pallets on a CPS header, PAC is the total pallet qty ,N = number of pallets, others = CT (Carton)
            strGeneratedEDIContent += vbCrLf & "CPS+1++5'"
            strGeneratedEDIContent += vbCrLf & "PAC+" & ctrCTN.ToString() & "++09'"
        End If

        strGeneratedEDIContent += strCTN_Pallet
        strGeneratedEDIContent += vbCrLf & "CNT+2:" & ctrCTN.ToString() & "'"

        countDESADVDetails = strGeneratedEDIContent.Split(vbCrLf).Length
        strGeneratedEDIContent += "UNT+" & countDESADVDetails.ToString() & "+" & strClientMessageRef & "'"
        strGeneratedEDIContent += "UNZ+1+" & strInterchangeRef & "'"

        strGeneratedEDIContent = strGeneratedEDIContent.Replace(vbCrLf, "")
        Return strGeneratedEDIContent
    End Function

    '*********************************************************************************************************
    'This function generate EDI CSV ALDI message of a confirmed order, containing order line details and quantity sent
    'Updated: incl. palletID, palletQty, CSID (carton QTY)
    '*********************************************************************************************************
    Public Shared Function GenerateASN_ALDI(sqlConnSMS As SqlConnection, sqlConnPCS As SqlConnection, lngOrderID As Long,
                                            blnSendASNOnExport As Boolean, ByRef strInterchangeRef As String,
                                           ByRef strASNNumber As String) As String
        'LIN + 1 + 113 + 74630092003173 : EN                     --74630092003173, GTIN14, EAN13 with an added 0
        'PIA + 1 + HOSHIZAKI.UC - 140MA - H.ACI / SUPP          --Item reference number (no spaces in values) - Buyer/Vendor
        'IMD + F ++:::HOSHIZAKI UC - 140MA - H, ACI / SUPPLIED.  --Item description
        'QTY + 113:3                                            --Quantity Ordered
        Dim strSQL As String = ""

        ' Produces comma-separated text rather than EDIFACT: one H header line and one D line per
        ' pallet, separated by line breaks that are kept in the result. No control record is
        ' written. strInterchangeRef returns the company's VendorNo, and strASNNumber returns the
        ' order's OrderConNoteNo.
        If blnSendASNOnExport Then
            strSQL = "SELECT Orders.OrderSource, Orders.OrderNo, Orders.OrderVersionNo, Orders.OrderBuyerCode, Orders.OrderSupplierCode, Orders.OrderShipToDCCode, " &
                        "Orders.OrderedDate, Orders.OrderCheckoutDate, Orders.OrderAccountID, OrderConNoteNo " &
                        ", OrdersDetails.OrderDetailsID, OrdersDetails.ItemQuantity, OrdersDetails.ItemUnitPrice, OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, " &
                        "OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemNote " &
                        ", OrdersDetails.OrdersDetailEANCode, OrdersDetails.OrdersDetailUnitPerLayer, OrdersDetails.OrdersDetailLayerPerPallet " &
                        ", Product.ProductDescription, Product.ProductEANBarcode, Product.ProductWeightBased, Product.ProductTax " &
                        ", Orders.OrderCheckoutDate AS [DeliveryDate], Orders.OrderID AS [DeliveryDetailsID] " &
                        ", Company.VendorNo, Company.IsDistributionCentre " &
                        ", [Group].GroupName " &
                        ", [Group].GroupEDIAddress " &
                    "FROM Orders  " &
                    "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " &
                    "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID  " &
                    "INNER JOIN [Group] ON Company.GroupID = [Group].GroupID " &
                    "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID  " &
                    "WHERE (Orders.OrderID = @OrderID) " &
                    "ORDER BY OrdersDetails.OrderDetailsID"
        Else
            strSQL = "SELECT Orders.OrderSource, Orders.OrderNo, Orders.OrderVersionNo, Orders.OrderBuyerCode, Orders.OrderSupplierCode, Orders.OrderShipToDCCode, " &
                        "Orders.OrderedDate, Orders.OrderCheckoutDate, Orders.OrderAccountID, OrderConNoteNo " &
                        " , OrdersDetails.OrderDetailsID, OrdersDetails.ItemQuantity, OrdersDetails.ItemUnitPrice, OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, " &
                        "OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemNote " &
                        ", OrdersDetails.OrdersDetailEANCode, OrdersDetails.OrdersDetailUnitPerLayer, OrdersDetails.OrdersDetailLayerPerPallet " &
                        ", Product.ProductDescription, Product.ProductEANBarcode, Product.ProductWeightBased, Product.ProductTax " &
                        ", Delivery.DeliveryDate, DeliveryDetails.DeliveryDetailsID " &
                        ", Company.VendorNo, Company.IsDistributionCentre " &
                        ", [Group].GroupName " &
                        ", [Group].GroupEDIAddress " &
                   "FROM Orders  " &
                    "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " &
                    "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID  " &
                    "INNER JOIN [Group] ON Company.GroupID = [Group].GroupID " &
                    "INNER JOIN DeliveryDetails ON  Orders.OrderID=DeliveryDetails.OrderID " &
                    "INNER JOIN Delivery ON DeliveryDetails.DeliveryID=Delivery.DeliveryID " &
                    "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID  " &
                    "WHERE (Orders.OrderID = @OrderID) " &
                    "ORDER BY DeliveryDetails.DeliveryDetailsID DESC, OrdersDetails.OrderDetailsID"
        End If

        Dim dtOrderDetail As DataTable
        Using sqlCmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlConnSMS, Nothing)
            sqlCmd.Parameters.AddWithValue("@OrderID", lngOrderID)
            Dim sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)

            dtOrderDetail = New DataTable("OrdersDetail")
            sqlDa.Fill(dtOrderDetail)
        End Using

        If dtOrderDetail.Rows.Count = 0 Then
            Return ""
        End If

        Dim strGeneratedEDIContent As String = ""
        Dim strCustomerCustomization As String = clsSMSConfig.GetValue(sqlConnSMS, "DefaultCustomerCustomization", "Unknown")
        Dim strSenderEDIAddress As String = clsSMSConfig.GetValue(sqlConnSMS, "EDIAddress", "")
        Dim strOrderNo As String = dtOrderDetail.Rows(0)("OrderNo") & ""
        Dim dtmOrderDate As Date = CDate(dtOrderDetail.Rows(0)("OrderedDate"))
        Dim dtmDeliveryDate As Date = CDate(dtOrderDetail.Rows(0)("DeliveryDate"))
        Dim dtmMessageDate As Date = DateTime.Now
        strASNNumber = dtOrderDetail.Rows(0)("OrderConNoteNo") & ""
        Dim strVendorNo As String = dtOrderDetail.Rows(0)("VendorNo") & ""
        Dim strFromEDIAddress = strSenderEDIAddress

        strInterchangeRef = strVendorNo

        ' The header so far holds H, the OrderConNoteNo value, today's date, the delivery date
        ' (both yyyyMMdd), the company's VendorNo and the EDIAddress setting. The pallet count and
        ' a fixed literal are appended after the loop, because the count is known only then.
        strGeneratedEDIContent = "H"
        strGeneratedEDIContent += "," & strASNNumber 'UNIQUE DELIVERY NUMBER
        strGeneratedEDIContent += "," & dtmMessageDate.ToString("yyyyMMdd")
        strGeneratedEDIContent += "," & dtmDeliveryDate.ToString("yyyyMMdd") 'DELIVERY DATE (PLANNED)'
        strGeneratedEDIContent += "," & strVendorNo 'Supplier NUMBER
        strGeneratedEDIContent += "," & strFromEDIAddress

        Dim countDESADVQty = 0
        Dim countLineItem As Integer = 0
        Dim ctrCARTON As Int32 = 0
        Dim ctrPallet As Int32 = 0
        Dim strCOPY_PalletID As String = ""
        'Looping per line item (Each GTIN14)
        For Each dr As DataRow In dtOrderDetail.Rows
            Dim UnitPerLayer As String = CStr(dr("OrdersDetailUnitPerLayer"))
            Dim LayerPerPallet As String = CStr(dr("OrdersDetailLayerPerPallet"))
            Dim lstPalletID As List(Of String) = clsGeneralMethods.GetPalletIDsFromOrderDetailNote(CStr(dr("OrderItemNote")))

            If lstPalletID.Count > 0 Then
                Dim strPalletID As String = String.Join(",", lstPalletID.ToArray)

                Dim dtPallet As DataTable = PlantControlSystem.clsPCSPallet.GetPalletTableByIDs(sqlConnPCS, strPalletID)

                Dim countLoops As Integer = dtPallet.Rows.Count
                ctrPallet = ctrPallet + countLoops

                If countLoops > 0 Then
                    Dim blnOrderItemWeightBased As Boolean = clsGeneralMethods.ParseBoolean(dr("ProductWeightBased"), False)
                    Dim GTIN13 = dr("ProductEANBarcode").ToString().Substring(0, 12)

                    If blnOrderItemWeightBased Then
                        GTIN13 = "9" & GTIN13
                    Else
                        GTIN13 = "1" & GTIN13
                    End If
                    ' The item code on the D line is the prefixed 13-character code plus its check
                    ' digit, 14 characters in all.
                    Dim GTIN14 = GTIN13 & clsGeneralMethods.CheckDigitCalculation(GTIN13)

                    'Looping per line item (For each pallet)
                    For Each drPallets As DataRow In dtPallet.Rows
                        countLineItem = countLineItem + 1 'LineCounter
                        Dim intPalletID As Integer = CInt(drPallets.Item("fldPalletID"))

                        ' Unlike the EDIFACT generators, the pallet code always starts with 1,
                        ' followed by characters 2 to 8 of the item code, so a weight-based item
                        ' (prefix 9) gets the same leading digit. Item code "9123456789012" with
                        ' pallet 4521 gives the body "11234567000004521" before the check digit.
                        Dim strPalletBody As String = "1" & GTIN13.Substring(1, 7) & intPalletID.ToString().PadLeft(9, "0")
                        Dim strGTIN18 As String = strPalletBody & clsGeneralMethods.CheckDigitCalculation(strPalletBody).ToString()

                        Dim intCarton As Integer = CInt(drPallets.Item("TotalCarton"))
                        Dim decPalletTotalWgt As Decimal = clsGeneralMethods.ParseDecimal(drPallets.Item("PalletTotalWgt"), -1, 0)
                        Dim dtmPalletExpDate As Date = CDate(drPallets.Item("fldPalletUsedBy"))
                        Dim strBestBefore As String = dtmPalletExpDate.ToString("yyyyMMdd")
                        Dim strUseByDate As String = ""

                        ' Both date fields carry the pallet's use-by date in yyyyMMdd.
                        strUseByDate = strBestBefore
                        ' Each D line has 11 comma-separated fields: D, the digits of the order
                        ' number, the pallet code, the item code, the carton count, the literal
                        ' BBD, two date fields, an empty field, the pallet total weight to three
                        ' decimals and a trailing empty field.
                        strCOPY_PalletID += vbCrLf & "D"
                        ' The Regex keeps only the digits of the order number, so "PO-5678/A"
                        ' becomes "5678".
                        strCOPY_PalletID += "," & Regex.Replace(strOrderNo, "[^\d]", "") 'orderno
                        strCOPY_PalletID += "," & strGTIN18 'Buyer Item Code = PALLET NUMBER
                        strCOPY_PalletID += "," & GTIN14 'DESPATCHER'S ITEM CODE
                        strCOPY_PalletID += "," & intCarton
                        strCOPY_PalletID += ",BBD"
                        strCOPY_PalletID += "," & strBestBefore 'BEST BEFORE / USE BY DATE 1 (BBD / EXP)
                        strCOPY_PalletID += "," & strUseByDate
                        strCOPY_PalletID += ","
                        strCOPY_PalletID += "," & decPalletTotalWgt.ToString("F3")
                        strCOPY_PalletID += ","
                    Next
                End If
            End If
        Next
        ' countLineItem counts pallets, not order lines, since it grows once per pallet row found.
        strGeneratedEDIContent += "," & countLineItem 'NUMBER OF PALLETS (INTEGER)                            
        strGeneratedEDIContent += ",9326451000118"
        strGeneratedEDIContent += strCOPY_PalletID

        ' The result starts with the header line. When no pallets are found, it is the header
        ' alone with a count of 0.
        Return strGeneratedEDIContent
    End Function

    '****************************************************************************
    'This function generate EDI message of an invoice containing details of transaction and total amounts
    '****************************************************************************
    Public Shared Function GenerateInvoice(sqlConnSMS As SqlConnection, sqlConnPCS As SqlConnection, lngOrderID As Long, ByRef strInterchangeRef As String) As String
        Dim strSQL As String
        ' Returns one row per order line with header, company, group and product data. An empty
        ' result returns an empty string before any control record is written.
        strSQL = "SELECT Orders.OrderSource, Orders.OrderNo, Orders.OrderVersionNo, Orders.OrderBuyerCode, Orders.OrderSupplierCode, Orders.OrderShipToDCCode, " &
                        "Orders.OrderCheckoutDate, Orders.OrderAccountID, Orders.OrderASNNumber " &
                        ", OrdersDetails.OrderDetailsID, OrdersDetails.ItemQuantity, OrdersDetails.ItemUnitPrice " &
                        ", OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, OrdersDetails.OrderItemWeightBased " &
                        " , OrdersDetails.OrdersDetailEANCode, OrdersDetails.OrdersDetailItemRefNo, OrdersDetails.OrdersDetailItemVendorRefNo" &
                        ", OrdersDetails.OrdersDetailUOM, OrdersDetails.OrdersDetailUnitPerLayer, OrdersDetails.OrdersDetailLayerPerPallet" &
                        ", OrdersDetails.OrdersDetailConsumerUnit " &
                        " , Product.ProductPLUCode, Product.ProductDescription, Product.ProductEANBarcode, Product.ProductWeightBased, Product.ProductTax" &
                        ", Product.ProductCustomText4 " &
                        ", Company.VendorNo, Company.IsDistributionCentre " &
                        ", [Group].GroupName " &
                        ", [Group].GroupEDIAddress " &
                   "FROM Orders  " &
                    "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " &
                    "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID  " &
                    "INNER JOIN [Group] ON Company.GroupID = [Group].GroupID " &
                    "INNER JOIN  Product ON OrdersDetails.ProductID = Product.ProductID  " &
                    "WHERE (Orders.OrderID = @OrderID) " &
                    "ORDER BY OrdersDetails.OrderDetailsID"

        Dim dtOrderDetail As DataTable
        Using sqlCmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlConnSMS, Nothing)
            sqlCmd.Parameters.AddWithValue("@OrderID", lngOrderID)
            Dim sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)

            dtOrderDetail = New DataTable("OrdersDetail")
            sqlDa.Fill(dtOrderDetail)
        End Using

        If dtOrderDetail.Rows.Count = 0 Then
            Return ""
        End If

        Dim strReceiverEDIQualifier = "ZZZ"
        Dim strGeneratedEDIContent As String = ""
        Dim strSenderEDIAddress As String = clsSMSConfig.GetValue(sqlConnSMS, "EDIAddress", "")
        Dim strReceiverEDIAddress As String = dtOrderDetail.Rows(0)("GroupEDIAddress")
        Dim objEDIBuyer As EDIBuyerName = DetectEDIBuyerName(dtOrderDetail.Rows(0)("GroupName") & "")
        Dim blnGenerateDESADV As Boolean = True

        Dim strClientMessageRef = CStr(lngOrderID)
        Dim strMessageActionType = "7" 'Original
        ' The Invoice record supplies the interchange reference used in UNB and UNZ.
        strInterchangeRef = clsSMSEDIControlMessages.InsertEDIControlMessages(sqlConnSMS, "", "",
                                                           strSenderEDIAddress, strReceiverEDIAddress,
                                                           MessageControlType.Invoice.ToString(), strClientMessageRef,
                                                           strMessageActionType, "", DateTime.Now)
        Dim strCreditPeriod = "1" 'Assume 1 period
        Dim strSupplierBuyerCode = clsSMSConfig.GetValue(sqlConnSMS, "EDIVendorNo", "")
        ' The supplier tax number comes from the LicensedCompanyABN setting with spaces removed.
        Dim strSupplierGSTNumber = clsSMSConfig.GetValue(sqlConnSMS, "LicensedCompanyABN", "").Replace(" ", "")
        ' The delivery location defaults to the company's VendorNo and the supplier code to the
        ' EDIVendorNo setting. EDIBuyerName.Woolworths and EDIBuyerName.Costco replace both with
        ' the order's ship-to and supplier codes.
        Dim strDeliveryGLN As String = dtOrderDetail.Rows(0)("VendorNo")
        Dim blnIsDistributionCentre As Boolean = clsGeneralMethods.ParseBoolean(dtOrderDetail.Rows(0)("IsDistributionCentre"), False)

        Dim strOrderNo As String = dtOrderDetail.Rows(0)("OrderNo")
        ' Assigning OrderAccountID to a String throws on NULL. The value becomes the document
        ' number in BGM.
        Dim strBuyerAccount As String = dtOrderDetail.Rows(0)("OrderAccountID")
        Dim strASNNumber As String = dtOrderDetail.Rows(0)("OrderASNNumber") & ""
        Dim dtmInvoiceDate As Date = Date.Now
        Dim dtmDeliveryDate As Date = CDate(dtOrderDetail.Rows(0)("OrderCheckoutDate"))
        Dim countInvoiceDetails = 0
        Dim decSupTotalAmount As Decimal = 0
        Dim decSupTaxGSTAmount As Decimal = 0
        Dim decSupTotalAmountIncGST As Decimal = 0
        Dim strCurrency = "AUD"
        If objEDIBuyer = EDIBuyerName.Woolworths Then
            strReceiverEDIQualifier = "ZZZ"
            strDeliveryGLN = dtOrderDetail.Rows(0)("OrderShipToDCCode")
            strSupplierBuyerCode = dtOrderDetail.Rows(0)("OrderSupplierCode")
            strGeneratedEDIContent = "UNA:+.? '"
            strGeneratedEDIContent += "UNB+UNOC:3+" & strSenderEDIAddress & ":" & strReceiverEDIQualifier & "+" & strReceiverEDIAddress & ":14+" & dtmInvoiceDate.ToString("ddMMyy:HHmm") & "+" & strInterchangeRef
            If blnGenerateDESADV Then
                strGeneratedEDIContent += "++++1"
            End If
            strGeneratedEDIContent += "'"
            strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+INVOIC:D:01B:UN:EAN010'"
            ' BGM 388 carries the account ID with the credit period as its third component, for
            ' example "BGM+388:::TAX INVOICE+A123::1+9". The default layout leaves the period out.
            strGeneratedEDIContent += vbCrLf & "BGM+" & "388" & ":::TAX INVOICE" & "+" & strBuyerAccount & "::" & strCreditPeriod & "+" & "9" & "'"
            strGeneratedEDIContent += vbCrLf & "DTM+" & "137:" & dtmInvoiceDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period
            strGeneratedEDIContent += vbCrLf & "RFF+ON" & ":" & strOrderNo & "'"
            ' The despatch reference (OrderASNNumber) and the delivery date are sent only for
            ' distribution-centre companies. The default layout always sends RFF+AAK.
            If blnIsDistributionCentre Then
                strGeneratedEDIContent += vbCrLf & "RFF+AAK" & ":" & strASNNumber & "'"
                strGeneratedEDIContent += vbCrLf & "DTM+171:" & dtmDeliveryDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period
            End If
            strGeneratedEDIContent += vbCrLf & "NAD+BY+" & strDeliveryGLN & "::9'"
            ' A fixed literal is sent as the RFF+XA under NAD+BY. The supplier's own tax number
            ' follows in a second RFF+XA after NAD+RE.
            strGeneratedEDIContent += vbCrLf & "RFF+XA" & ":" & "88000014675" & "'"
            strGeneratedEDIContent += vbCrLf & "NAD+ST+" & strDeliveryGLN & "::9'"
            strGeneratedEDIContent += vbCrLf & "NAD+SU+" & strSupplierBuyerCode & "::92'"
            strGeneratedEDIContent += vbCrLf & "NAD+RE+" & strSupplierBuyerCode & "::92'"
            strGeneratedEDIContent += vbCrLf & "RFF+XA" & ":" & strSupplierGSTNumber.Replace(" ", "") & "'" 'Supplier ABN
        ElseIf objEDIBuyer = EDIBuyerName.Costco Then
            strReceiverEDIQualifier = "ZZ"
            strDeliveryGLN = dtOrderDetail.Rows(0)("OrderShipToDCCode")
            strSupplierBuyerCode = dtOrderDetail.Rows(0)("OrderSupplierCode")

            Dim strPATCurrency As String = "" 'USD
            strGeneratedEDIContent = "UNA:+.? '"
            strGeneratedEDIContent += "UNB+UNOB:3+" & strSenderEDIAddress & ":" & strReceiverEDIQualifier & "+" & strReceiverEDIAddress & ":ZZ+" & dtmInvoiceDate.ToString("ddMMyy:HHmm") & "+" & strInterchangeRef
            If blnGenerateDESADV Then
                strGeneratedEDIContent += "++++1"
            End If
            strGeneratedEDIContent += "'"
            strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+INVOIC:D:01B:UN:EAN010'"
            strGeneratedEDIContent += vbCrLf & "BGM+" & "388" & ":::TAX INVOICE" & "+" & strBuyerAccount & "::" & strCreditPeriod & "+" & "9" & "'"
            ' EDIBuyerName.Costco invoices use a date-only 102 invoice date and add CUX and PAT
            ' segments.
            strGeneratedEDIContent += vbCrLf & "DTM+" & "137:" & dtmInvoiceDate.ToString("yyyyMMdd") & ":102'" 'date/time/period
            strGeneratedEDIContent += vbCrLf & "RFF+ON" & ":" & strOrderNo & "'"
            strGeneratedEDIContent += vbCrLf & "NAD+BY+" & strDeliveryGLN & "::9'"
            strGeneratedEDIContent += vbCrLf & "NAD+SU+" & strSupplierBuyerCode & "::92'"
            strGeneratedEDIContent += vbCrLf & "RFF+AMT" & ":" & strSupplierGSTNumber.Replace(" ", "") & "'"
            strGeneratedEDIContent += vbCrLf & "CUX" & "+" & "2" & ":" & "AUD" & ":" & "4" & "'"
            strGeneratedEDIContent += vbCrLf & "PAT" & "+" & "1" & "+" & "ZZZ" & ":::" & strPATCurrency & "'"
        Else
            ' The default layout has no UNA, uses syntax UNOA with ZZ qualifiers and names the
            ' group's EDI address as buyer.
            strGeneratedEDIContent = "UNB+UNOA:3+" & strSenderEDIAddress & ":ZZ+" & strReceiverEDIAddress & ":ZZ+" & dtmInvoiceDate.ToString("ddMMyy:HHmm") & "+" & strInterchangeRef & "++++1'"
            strGeneratedEDIContent += vbCrLf & "UNH+" & strClientMessageRef & "+INVOIC:D:01B:UN:EAN010'"
            strGeneratedEDIContent += vbCrLf & "BGM+" & "388" & ":::TAX INVOICE" & "+" & strBuyerAccount & "+" & "9" & "'"
            strGeneratedEDIContent += vbCrLf & "DTM+" & "137:" & dtmInvoiceDate.ToString("yyyyMMddHHmm") & ":203'" 'date/time/period
            strGeneratedEDIContent += vbCrLf & "RFF+ON" & ":" & strOrderNo & "'"
            strGeneratedEDIContent += vbCrLf & "RFF+AAK" & ":" & strASNNumber & "'"
            strGeneratedEDIContent += vbCrLf & "NAD" & "+BY+" & strReceiverEDIAddress & "::9'" 'name and address
            strGeneratedEDIContent += vbCrLf & "NAD" & "+SU+" & strSupplierBuyerCode & "::92'" 'name and address
            strGeneratedEDIContent += vbCrLf & "RFF+AMT" & ":" & strSupplierGSTNumber.Replace(" ", "") & "'"
            strGeneratedEDIContent += vbCrLf & "NAD" & "+ST+" & strDeliveryGLN & "::92'" 'name and address
        End If


        Dim countLine = 0

        For Each dr As DataRow In dtOrderDetail.Rows
            Dim strGTIN14 = CStr(dr("OrdersDetailEANCode"))
            Dim strProductPLUCode = CStr(dr("ProductPLUCode"))
            ' The description is escaped for EDIFACT: apostrophes are removed, and ?, + and : get
            ' the release character in front. The '?' is doubled first so the ? characters added
            ' afterwards are not doubled again: "A+B?" becomes "A?+B??". Commas are later replaced
            ' with spaces and the text is upper-cased.
            Dim strProductName = dr("ProductDescription").ToString().Replace("'", "").Replace("?", "??").Replace("+", "?+").Replace(":", "?:")
            Dim intItemQuantity = CDec(dr("OrderItemQuantity"))
            Dim decItemWeight = CDec(dr("OrderItemWeight"))
            Dim decUnitPrice = CDec(dr("ItemUnitPrice"))
            Dim strConsumerUnit As String = dr("OrdersDetailConsumerUnit") & ""
            Dim blnOrderItemWeightBased As Boolean = clsGeneralMethods.ParseBoolean(dr("OrderItemWeightBased"), False)

            Dim decLineGSTAmount As Decimal = 0
            ' CalculateOrderLineAmountExGT returns the line amount before GST. decLineGSTAmount,
            ' passed in and read afterwards, supplies the GST part that the next line adds back
            ' for the GST-inclusive amount.
            Dim decLinTotalAmountExGST As Decimal = clsAccountingFunctions.CalculateOrderLineAmountExGT(sqlConnSMS, decUnitPrice, CDec(dr("OrderItemWeight")), CDec(dr("OrderItemQuantity")), dr("OrderItemWeightBased"), dr("ProductTax"), decLineGSTAmount, 4)
            Dim decLinTotalAmtIncGST As Decimal = decLineGSTAmount + decLinTotalAmountExGST

            ' The totals include every row, but only rows with a positive ex-GST amount produce
            ' line segments. countLine numbers those rows, so LIN numbers run without gaps and CNT
            ' matches. Rows of 10.00, 0 and 5.00 give LIN 1 and 2, CNT+2:2 and an ex-GST total of
            ' 15.00.
            decSupTotalAmount = decSupTotalAmount + decLinTotalAmountExGST

            decSupTotalAmountIncGST = decSupTotalAmountIncGST + decLinTotalAmtIncGST
            decSupTaxGSTAmount = decSupTaxGSTAmount + decLineGSTAmount

            If decLinTotalAmountExGST > 0 Then
                countLine = countLine + 1

                If objEDIBuyer = EDIBuyerName.Woolworths Then
                    Dim strConsumerUnits = strConsumerUnit.Split(CChar("/"))
                    Dim decConsumerUnitUOM = clsGeneralMethods.ParseDecimal(strConsumerUnits(0), -1, 1)
                    Dim decConsumerUnitMultiplier As String = "1"
                    Dim strItemRefNo As String = dr("OrdersDetailItemRefNo") & ""
                    Dim strVendorItemRefNo As String = dr("OrdersDetailItemVendorRefNo") & ""

                    Dim strUOM As String = dr("OrdersDetailUOM") & ""
                    ' The multiplier text is taken from after the '/' with EA, KGM and KG removed,
                    ' as at import.
                    If strConsumerUnits.Length >= 2 Then
                        decConsumerUnitMultiplier = strConsumerUnits(1).Replace("EA", "").Replace("KGM", "").Replace("KG", "")
                    End If
                    strGeneratedEDIContent += vbCrLf & "LIN+" & countLine & "++" & strGTIN14 & ":SRV'"
                    'Segment 1960: Line number 0116 in excel is the buyer item code. Currently order detail ID. Replace with each product
                    strGeneratedEDIContent += vbCrLf & "PIA+1+" & strItemRefNo & ":IN'" 'Item reference number (no spaces in values) - Buyer
                    strGeneratedEDIContent += vbCrLf & "PIA+1+" & strVendorItemRefNo & ":SA'" 'Item reference number (no spaces in values) - Vendor
                    strGeneratedEDIContent += vbCrLf & "IMD+" & "F++:::" & strProductName.Replace(",", " ").ToUpper & "'" 'Item description (plain text)
                    ' Weight-based lines report the weight to three decimals in KGM. Other lines
                    ' report the quantity with the stored UOM, or EA when it is blank.
                    If blnOrderItemWeightBased Then
                        strGeneratedEDIContent += vbCrLf & "QTY+47:" & decItemWeight.ToString("F3") & ":KGM'"
                    Else
                        If strUOM.Trim.Length = 0 Then
                            strUOM = "EA"
                        End If
                        strGeneratedEDIContent += vbCrLf & "QTY+47:" & intItemQuantity.ToString("F0") & ":" & strUOM & "'"
                    End If

                    'Segment 1960: QTY+59 = quantity in consumer unit. Needed because 1 UOM = multiple consumer unit and multiple consumer unit is compulsory for price
                    strGeneratedEDIContent += vbCrLf & "QTY+59:" & decConsumerUnitUOM.ToString("F0") & "'"
                    ' The line amounts are sent ex-GST (128), GST-inclusive (203) and GST (369),
                    ' each to four decimals with the currency.
                    strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "128" & ":" & decLinTotalAmountExGST.ToString("F4") & ":" & strCurrency & "'"
                    strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "203" & ":" & decLinTotalAmtIncGST.ToString("F4") & ":" & strCurrency & "'"
                    strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "369" & ":" & decLineGSTAmount.ToString("F4") & ":" & strCurrency & "'"


                    ' decUnitPriceExGST holds the parsed consumer-unit multiplier, not a price.
                    ' For a weight-based line the stored per-unit-of-weight price is multiplied
                    ' back: 5.00 times 6 gives PRI+1E:30.0000:::6:KGM, the reverse of the division
                    ' made in ImportOrder.
                    Dim decUnitPriceExGST As Decimal = clsGeneralMethods.ParseDecimal(decConsumerUnitMultiplier, -1, 1)
                    If blnOrderItemWeightBased Then
                        strGeneratedEDIContent += vbCrLf & "PRI+1E:" & (decUnitPrice * decUnitPriceExGST).ToString("F4") & ":::" & decUnitPriceExGST.ToString("F0") & ":KGM'"
                    Else
                        strGeneratedEDIContent += vbCrLf & "PRI+1E:" & decUnitPrice.ToString("F4") & ":::" & decUnitPriceExGST.ToString("F0") & ":EA'"
                    End If

                ElseIf objEDIBuyer = EDIBuyerName.Costco Then
                    Dim strConsumerUnits = strConsumerUnit.Split(CChar("/"))
                    Dim strItemRefNo As String = dr("OrdersDetailItemRefNo") & ""
                    Dim strVendorItemRefNo As String = dr("OrdersDetailItemVendorRefNo") & ""
                    Dim strUOM As String = dr("OrdersDetailUOM") & ""
                    strGeneratedEDIContent += vbCrLf & "LIN+" & countLine & "++" & strGTIN14 & ":SRV'"
                    'Segment 1960: Line number 0116 in excel is the buyer item code. Currently order detail ID. Replace with each product
                    strGeneratedEDIContent += vbCrLf & "PIA+1+" & strItemRefNo & ":IN'" 'Item reference number (no spaces in values) - Buyer
                    strGeneratedEDIContent += vbCrLf & "PIA+1+" & strVendorItemRefNo & ":SA'" 'Item reference number (no spaces in values) - Vendor
                    strGeneratedEDIContent += vbCrLf & "IMD+" & "F++:::" & strProductName.Replace(",", " ").ToUpper & "'" 'Item description (plain text)

                    ' This buyer's lines carry only the GST-inclusive amount, to two decimals, and
                    ' the same unit price in both PRI+AAA and PRI+AAB.
                    strGeneratedEDIContent += vbCrLf & "QTY+47:" & intItemQuantity.ToString("F0") & ":" & strUOM & "'"

                    strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "203" & ":" & decLinTotalAmtIncGST.ToString("F2") & ":" & strCurrency & "'"
                    strGeneratedEDIContent += vbCrLf & "PRI+AAA:" & decUnitPrice.ToString("F4") & "'"
                    strGeneratedEDIContent += vbCrLf & "PRI+AAB:" & decUnitPrice.ToString("F4") & "'"


                Else
                    'Segment 1960: Line number 0116 in excel is the buyer item code. Currently order detail ID. Replace with each product
                    strGeneratedEDIContent += vbCrLf & "LIN+" & countLine & "++" & strGTIN14 & ":SRV'" 'Item reference number (no spaces in values) - Buyer
                    ' The default layout writes its line amounts and price through & with no
                    ' format string.
                    strGeneratedEDIContent += vbCrLf & "IMD+" & "F++:::" & strProductName.Replace(",", " ").ToUpper & "'" 'Item description (plain text)
                    strGeneratedEDIContent += vbCrLf & "QTY+47:" & intItemQuantity.ToString("F0") & "'"
                    strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "128" & ":" & decLinTotalAmountExGST & "'"
                    strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "203" & ":" & decLinTotalAmtIncGST & "'"
                    strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "369" & ":" & decLineGSTAmount & "'"
                    strGeneratedEDIContent += vbCrLf & "PRI+1E:" & decUnitPrice & "'"
                End If
            End If
        Next

        strGeneratedEDIContent += vbCrLf & "UNS+S'" '+S = Service part  (ALI)

        strGeneratedEDIContent += vbCrLf & "CNT+2:" & countLine.ToString() & "'"

        ' EDIBuyerName.Woolworths sends ex-GST (128), total (39) and GST (369) to two decimals.
        ' EDIBuyerName.Costco sends only the ex-GST total under 86. Other buyers send the three
        ' totals without a format string.
        If objEDIBuyer = EDIBuyerName.Woolworths Then
            strGeneratedEDIContent += vbCrLf & "MOA+128:" & decSupTotalAmount.ToString("F2") & ":" & strCurrency & "'"
            strGeneratedEDIContent += vbCrLf & "MOA+39:" & decSupTotalAmountIncGST.ToString("F2") & ":" & strCurrency & "'"
            strGeneratedEDIContent += vbCrLf & "MOA+369:" & decSupTaxGSTAmount.ToString("F2") & ":" & strCurrency & "'"
        ElseIf objEDIBuyer = EDIBuyerName.Costco Then
            strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "86:" & decSupTotalAmount.ToString("F2") & "'" 'TOTAL_ITEM:Delivery
        Else
            strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "128:" & decSupTotalAmount & "'" 'TOTAL_ITEM:Delivery
            strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "39:" & decSupTotalAmountIncGST & "'"
            strGeneratedEDIContent += vbCrLf & "MOA" & "+" & "369:" & decSupTaxGSTAmount & "'"
        End If

        ' The count is taken as in GenerateFAControl, with the UNB piece taking UNT's place.
        countInvoiceDetails = strGeneratedEDIContent.Split(vbCrLf).Length
        strGeneratedEDIContent += "UNT+" & countInvoiceDetails.ToString() & "+" & strClientMessageRef & "'"
        strGeneratedEDIContent += "UNZ+1+" & strInterchangeRef & "'"
        strGeneratedEDIContent = strGeneratedEDIContent.Replace(vbCrLf, "")
        Return strGeneratedEDIContent
    End Function

    ''' <summary>
    ''' Unknown is the first member, so it is also the default value. DetectEDIBuyerName returns it
    ''' for any unmatched group name. The generators and ImportOrder send Unknown buyers through
    ''' their last, default branch, and GenerateASN pairs it with EDIBuyerName.Coles.
    ''' </summary>
    Private Enum EDIBuyerName
        Unknown

        Coles
        Woolworths
        Costco
    End Enum
End Class
End Namespace
