' Turns purchase order files from several sources into one EDIOrderTemplate that carries a list of
' EDIOrderDetailTemplate lines. The sources are delimited text, XML, JSON, HTML, Excel and PDF.
' Each public shared function takes a file path and reads the file through a helper:
' clsGeneralMethods, clsXML, HtmlAgilityPack, Newtonsoft.Json or Syncfusion PDF. It then fills the
' header fields, adds one detail per accepted item and returns the order. The functions keep no
' shared state, and the two private table builders serve only the HTML reader. Option Compare Text
' makes every string = and Select Case here ignore case, but List.Contains in the duplicate checks
' still compares exactly.
Option Compare Text

Imports Syncfusion.Pdf

Namespace SMSWinForm
Public Class clsEDIParser

    Private Const SYNCFUSION_KEY As String = "YOUR_SYNCFUSION_LICENSE_KEY"

    Public Shared Function ParseEDIObnoLioCSV(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate

        Try

            Dim aryLines As DataTable = clsGeneralMethods.ReadTextFileToDataTable(strFilePath, "Orders", True)
            If aryLines.Rows.Count > 0 Then
                For i As Integer = 0 To aryLines.Rows.Count - 1
                    Dim lineData As DataRow = aryLines.Rows(i)
                    ' Appending "" turns a DBNull or Nothing cell into a string, so Trim does not
                    ' fail on an empty first column.
                    Dim rowType As String = lineData(0) & ""
                    rowType = rowType.Trim().ToUpper
                    ' An H row creates a new order object, so an H row has to come before any I, D
                    ' or T row. If a second H row appears, it replaces the order built so far and
                    ' only the last one is returned.
                    If rowType = "H" Then
                        objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
                        objOrder.CompanyCode = lineData(1)
                        objOrder.OrderDate = clsGeneralMethods.ParseDateTime(lineData(6), "")
                        objOrder.OrderNumber = lineData(7)
                        objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                    ElseIf rowType = "I" Then
                        Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                        ' LineNo is the row index, and the row index counts the H row. An item on
                        ' the second row of the file therefore gets 1.
                        orderDetail.LineNo = i
                        orderDetail.ItemCode = lineData(1)
                        orderDetail.ItemDescription = lineData(2)
                        orderDetail.PriceExGST = clsGeneralMethods.ParseDecimal(lineData(3), -1, 0D)
                        orderDetail.Quantity = clsGeneralMethods.ParseDecimal(lineData(6), -1, 0D)
                        orderDetail.CustomerCodeCode = lineData(11)
                        orderDetail.UOM = ""
                        objOrder.OrderDetails.Add(orderDetail)
                    ElseIf rowType = "D" Then
                        ' A D row puts delivery instructions in column 1 and the delivery date in
                        ' column 2. The date is assigned as it stands, without going through
                        ' ParseDateTime.
                        objOrder.DeliveryInstructions = lineData(1)
                        objOrder.DeliveryDate = lineData(2)
                    ElseIf rowType = "T" Then
                        ' A T row carries the order total in column 2. Columns 0 and 1 are not
                        ' read for this row type.
                        objOrder.TotalValue = clsGeneralMethods.ParseDecimal(lineData(2), -1, 0D)
                    End If
                Next
            Else
                ' A file that yields no rows at all is reported with the same message that every
                ' reader in this class uses.
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objOrder
    End Function

    ''' <summary>
    ''' Reads an XML order in which the header sits in a TempPurchaseOrder element under the root
    ''' and each item is a TempPurchaseItems element beside it.
    ''' </summary>
    Public Shared Function ParseEDIObnoLioXMl(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Try
            Dim xmlDOC As New System.Xml.XmlDocument
            xmlDOC.Load(strFilePath)
            ' The document is loaded a second time from the text that clsXML.RemoveAllNameSpaces
            ' returns. The unprefixed names in the XPath queries below are run against that
            ' reloaded document.
            xmlDOC.LoadXml(clsXML.RemoveAllNameSpaces(xmlDOC.OuterXml))
            ' The order node is looked up as a direct child of the root. Every header field below
            ' is read relative to this node.
            Dim nodeOrder As System.Xml.XmlNode = xmlDOC.DocumentElement.SelectSingleNode("TempPurchaseOrder")
            objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
            objOrder.CompanyCode = clsXML.GetSingleNodeInnerText(nodeOrder, "AccountID")
            objOrder.OrderDate = clsGeneralMethods.ParseDateTime(clsXML.GetSingleNodeInnerText(nodeOrder, "Posting_Date"), "")
            objOrder.OrderNumber = clsXML.GetSingleNodeInnerText(nodeOrder, "PurchaseOrder")
            objOrder.DeliveryDate = clsGeneralMethods.ParseDateTime(clsXML.GetSingleNodeInnerText(nodeOrder, "RequiredDeliveryDate"), "")
            ' LocationName and DeliveryInstructions are joined with a single space, for example
            ' "Dock 2" and "Rear door" become "Dock 2 Rear door". The same text is copied into
            ' OrderNotes.
            objOrder.DeliveryInstructions = clsXML.GetSingleNodeInnerText(nodeOrder, "LocationName") & " " & clsXML.GetSingleNodeInnerText(nodeOrder, "DeliveryInstructions")
            objOrder.OrderNotes = objOrder.DeliveryInstructions
            objOrder.TotalValue = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(nodeOrder, "Transaction_Total"), -1, 0D)

            ' Items are siblings of the order node under the root, not children of
            ' TempPurchaseOrder. That is why they are selected from DocumentElement.
            Dim nodeOrderitemList As System.Xml.XmlNodeList = xmlDOC.DocumentElement.SelectNodes("TempPurchaseItems")
            If (nodeOrderitemList IsNot Nothing) AndAlso (nodeOrderitemList.Count > 0) Then
                objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                ' LineNo is a running count that starts at 1, because the file carries no line
                ' number of its own.
                Dim i As Integer = 0
                For Each nodeOrderItem In nodeOrderitemList
                    i = i + 1
                    Dim orUOMderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                    orUOMderDetail.LineNo = i
                    orUOMderDetail.ItemCode = clsXML.GetSingleNodeInnerText(nodeOrderItem, "Supplier_Code")
                    orUOMderDetail.ItemDescription = clsXML.GetSingleNodeInnerText(nodeOrderItem, "Description")
                    orUOMderDetail.PriceExGST = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(nodeOrderItem, "Item_Cost"), -1, 0D)
                    orUOMderDetail.Quantity = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(nodeOrderItem, "Posting_Qty"), -1, 0D)
                    orUOMderDetail.CustomerCodeCode = clsXML.GetSingleNodeInnerText(nodeOrderItem, "Inventory_Code")
                    orUOMderDetail.UOM = clsXML.GetSingleNodeInnerText(nodeOrderItem, "Size")
                    orUOMderDetail.Notes = clsXML.GetSingleNodeInnerText(nodeOrderItem, "ItemOrderNotes")
                    objOrder.OrderDetails.Add(orUOMderDetail)
                Next

            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return objOrder
    End Function

    ''' <summary>
    ''' Reads an XML order whose root element holds the header fields directly, with the items under
    ''' order_items/orderitem.
    ''' </summary>
    Public Shared Function ParseEDIBuyForceGroupXMl(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Try
            Dim xmlDOC As New System.Xml.XmlDocument
            xmlDOC.Load(strFilePath)
            xmlDOC.LoadXml(clsXML.RemoveAllNameSpaces(xmlDOC.OuterXml))
            ' SelectSingleNode(".") returns the root element itself, so the header fields are read
            ' from the root's own children.
            Dim orderHeader As System.Xml.XmlNode = xmlDOC.DocumentElement.SelectSingleNode(".")
            objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
            objOrder.CompanyCode = clsXML.GetSingleNodeInnerText(orderHeader, "Supplier_acct_id")
            objOrder.OrderDate = clsGeneralMethods.ParseDateTime(clsXML.GetSingleNodeInnerText(orderHeader, "Order_date"), "")
            objOrder.OrderNumber = clsXML.GetSingleNodeInnerText(orderHeader, "Order_ID")
            objOrder.DeliveryDate = clsGeneralMethods.ParseDateTime(clsXML.GetSingleNodeInnerText(orderHeader, "Requested_delivery_date"), "")
            objOrder.DeliveryInstructions = clsXML.GetSingleNodeInnerText(orderHeader, "Delivery_Instructions")
            objOrder.OrderNotes = objOrder.DeliveryInstructions
            objOrder.TotalValue = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(orderHeader, "Order_total"), -1, 0D)

            ' When no orderitem elements are found, the order is discarded and the shared
            ' exception is thrown instead.
            Dim orderitemList As System.Xml.XmlNodeList = xmlDOC.DocumentElement.SelectNodes("./order_items/orderitem")
            If (orderitemList IsNot Nothing) AndAlso (orderitemList.Count > 0) Then
                objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                For Each orderItem In orderitemList
                    Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                    ' The line number comes from the Item_number element. ParseInteger is given -1
                    ' as its second argument.
                    orderDetail.LineNo = clsGeneralMethods.ParseInteger(clsXML.GetSingleNodeInnerText(orderItem, "Item_number"), -1)
                    orderDetail.ItemCode = clsXML.GetSingleNodeInnerText(orderItem, "Product_code")
                    orderDetail.ItemDescription = clsXML.GetSingleNodeInnerText(orderItem, "Product_name")
                    orderDetail.PriceExGST = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(orderItem, "Price_ex_gst"), -1, 0D)
                    orderDetail.Quantity = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(orderItem, "Quantity"), -1, 0D)
                    orderDetail.UOM = clsXML.GetSingleNodeInnerText(orderItem, "UOM")
                    orderDetail.Notes = clsXML.GetSingleNodeInnerText(orderItem, "ItemOrderNotes")
                    objOrder.OrderDetails.Add(orderDetail)
                Next
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return objOrder
    End Function

    ''' <summary>
    ''' Reads an XML order from the root's children and from ./Items/Item. This reader also fills
    ''' CompanyName, ProcessingDate and ExternalOrderID, plus a price-change reason on each line.
    ''' </summary>
    Public Shared Function ParseFreshlineEmailSMSXMl(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Try
            Dim xmlDOC As New System.Xml.XmlDocument
            xmlDOC.Load(strFilePath)
            xmlDOC.LoadXml(clsXML.RemoveAllNameSpaces(xmlDOC.OuterXml))
            Dim orderHeader As System.Xml.XmlNode = xmlDOC.DocumentElement.SelectSingleNode(".")
            objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate

            objOrder.CompanyCode = clsXML.GetSingleNodeInnerText(orderHeader, "CompanyCode")
            objOrder.CompanyName = clsXML.GetSingleNodeInnerText(orderHeader, "CustomerName")
            objOrder.OrderDate = clsGeneralMethods.ParseDateTime(clsXML.GetSingleNodeInnerText(orderHeader, "OrderDate"), "")
            objOrder.DeliveryDate = clsGeneralMethods.ParseDateTime(clsXML.GetSingleNodeInnerText(orderHeader, "DeliveryDate"), "")
            objOrder.ProcessingDate = clsGeneralMethods.ParseDateTime(clsXML.GetSingleNodeInnerText(orderHeader, "ProcessingDate"), "")
            objOrder.OrderNumber = clsXML.GetSingleNodeInnerText(orderHeader, "OrderNo")
            objOrder.DeliveryInstructions = clsXML.GetSingleNodeInnerText(orderHeader, "Note")
            ' Unlike the other XML readers, DeliveryInstructions and OrderNotes come from two
            ' separate elements, Note and InvoiceNote.
            objOrder.OrderNotes = clsXML.GetSingleNodeInnerText(orderHeader, "InvoiceNote")
            objOrder.ExternalOrderID = clsXML.GetSingleNodeInnerText(orderHeader, "ExternalOrderID")

            Dim itemList As System.Xml.XmlNodeList = xmlDOC.DocumentElement.SelectNodes("./Items/Item")
            If (itemList IsNot Nothing) AndAlso (itemList.Count > 0) Then
                objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                For Each orderItem In itemList
                    Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                    ' "./@number" selects the item's number attribute rather than a child element,
                    ' so the line number is the attribute's text.
                    orderDetail.LineNo = clsGeneralMethods.ParseInteger(clsXML.GetSingleNodeInnerText(orderItem, "./@number"), -1)
                    orderDetail.ItemCode = clsXML.GetSingleNodeInnerText(orderItem, "Code")
                    orderDetail.ItemDescription = clsXML.GetSingleNodeInnerText(orderItem, "Description")
                    orderDetail.Quantity = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(orderItem, "Quantity"), -1, 0D)
                    orderDetail.UOM = clsXML.GetSingleNodeInnerText(orderItem, "UOM")
                    orderDetail.PriceExGST = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(orderItem, "UnitPrice"), -1, 0D)
                    orderDetail.PriceChangeReason = clsXML.GetSingleNodeInnerText(orderItem, "PriceChangeReason")
                    orderDetail.Notes = clsXML.GetSingleNodeInnerText(orderItem, "Note")
                    objOrder.OrderDetails.Add(orderDetail)
                Next
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return objOrder
    End Function

    ''' <summary>
    ''' Reads an XML order held in a customer_order element under the root, with its lines under
    ''' order_lines/order_line.
    ''' </summary>
    Public Shared Function ParseEDIFreshoXMl(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate

        Try
            Dim xmlDOC As New System.Xml.XmlDocument
            xmlDOC.Load(strFilePath)
            xmlDOC.LoadXml(clsXML.RemoveAllNameSpaces(xmlDOC.OuterXml))
            Dim orderHeader As System.Xml.XmlNode = xmlDOC.DocumentElement.SelectSingleNode("customer_order")
            objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
            objOrder.CompanyCode = clsXML.GetSingleNodeInnerText(orderHeader, "customer_id")
            ' OrderDate is the time of import, because no order date is read from this file.
            ' DeliveryDate is taken from invoice_date.
            objOrder.OrderDate = Date.Now()
            objOrder.OrderNumber = clsXML.GetSingleNodeInnerText(orderHeader, "order_number")
            objOrder.DeliveryDate = clsGeneralMethods.ParseDateTime(clsXML.GetSingleNodeInnerText(orderHeader, "invoice_date"), "")
            objOrder.DeliveryInstructions = clsXML.GetSingleNodeInnerText(orderHeader, "picking_instructions")
            objOrder.OrderNotes = clsXML.GetSingleNodeInnerText(orderHeader, "additional_notes")

            ' Lines are selected relative to the customer_order node, not the root. They must
            ' therefore be nested inside that element.
            Dim orderItemList As System.Xml.XmlNodeList = orderHeader.SelectNodes("./order_lines/order_line")
            If (orderItemList IsNot Nothing) AndAlso (orderItemList.Count > 0) Then
                objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                Dim i As Integer = 0
                For Each orderItem In orderItemList
                    i = i + 1
                    Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                    ' The line element's text is assigned straight to LineNo and relies on
                    ' implicit conversion.
                    orderDetail.LineNo = clsXML.GetSingleNodeInnerText(orderItem, "line")
                    orderDetail.ItemCode = clsXML.GetSingleNodeInnerText(orderItem, "product_code")
                    orderDetail.ItemDescription = clsXML.GetSingleNodeInnerText(orderItem, "product_name")
                    orderDetail.PriceExGST = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(orderItem, "unit_price"), -1, 0D)
                    orderDetail.Quantity = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(orderItem, "quantity"), -1, 0D)
                    orderDetail.UOM = clsXML.GetSingleNodeInnerText(orderItem, "unit")
                    ' Both lookups fall back to an empty string when the lookup yields Nothing.
                    ' That way the concatenation below always produces a string.
                    Dim suppliernotes As String = clsXML.GetSingleNodeInnerText(orderItem, "supplier_notes")
                    If suppliernotes Is Nothing Then suppliernotes = ""
                    Dim customernotes As String = If(clsXML.GetSingleNodeInnerText(orderItem, "customer_notes"), "")
                    ' The two notes are joined with "; " and the separator is then stripped from
                    ' either end. "" and "Ring bell" give "; Ring bell", which trims to "Ring
                    ' bell". Two empty notes give "; ", which ends as "". When both are present,
                    ' "A; B" is kept.
                    Dim notes As String = suppliernotes & "; " & customernotes
                    notes = notes.Trim().TrimStart(";").TrimEnd(";").Trim()
                    orderDetail.Notes = notes
                    objOrder.OrderDetails.Add(orderDetail)
                Next

            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If


        Catch ex As Exception
            Throw ex
        End Try

        Return objOrder
    End Function

    ''' <summary>
    ''' Reads a delimited file with no row-type column. The first row supplies the header fields,
    ''' and every row, the first included, supplies one item.
    ''' </summary>
    Public Shared Function ParseEDINAV_CSV(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim arrItems As New List(Of String)
        Try

            Dim aryLines As DataTable = clsGeneralMethods.ReadTextFileToDataTable(strFilePath, "NAVOrders", False)
            If aryLines.Rows.Count > 0 Then
                For i As Integer = 0 To aryLines.Rows.Count - 1
                    Dim lineData As DataRow = aryLines.Rows(i)
                    Dim rowType As String = lineData(0) & ""
                    ' Header fields are taken only from row 0: company code, order number, order
                    ' date and delivery date in columns 0 to 3. Later rows are read for their item
                    ' columns only.
                    If i = 0 Then
                        objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
                        objOrder.CompanyCode = lineData(0)
                        objOrder.OrderNumber = lineData(1)
                        objOrder.OrderDate = clsGeneralMethods.ParseDateTime(lineData(2), "")
                        objOrder.DeliveryDate = lineData(3)
                        objOrder.DeliveryInstructions = ""
                        objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                    End If
                    ' This runs for every row, so row 0 is both the header and the first item.
                    ' LineNo is the row index plus one.
                    Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                    orderDetail.LineNo = i + 1
                    orderDetail.ItemCode = lineData(5)
                    orderDetail.ItemDescription = lineData(8)
                    orderDetail.Quantity = clsGeneralMethods.ParseDecimal(lineData(9), -1, 0D)
                    orderDetail.UOM = ""
                    ' Only the first row for each item code is kept, and later rows with the same
                    ' code are dropped without adding their quantities. The match is exact, so
                    ' "ab1" and "AB1" both stay.
                    If Not arrItems.Contains(orderDetail.ItemCode) Then
                        objOrder.OrderDetails.Add(orderDetail)
                        arrItems.Add(orderDetail.ItemCode)
                    End If
                Next
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objOrder
    End Function

    ''' <summary>
    ''' Reads a JSON order that is deserialized with Newtonsoft.Json into the Crown Order model,
    ''' then mapped onto the shared template.
    ''' </summary>
    Public Shared Function ParseEDICROWN_JSON(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim crownOrder As Valtatia.Plugins.SMSWinForm.Models.Json.Crown.Order = Nothing
        Dim arrItems As New List(Of String)
        Dim strJSON As String = ""
        Const ADDRESS_SEPARATOR_COMMA As String = ", "

        Try
            Dim strAddress As String = ""

            strJSON = clsGeneralMethods.ReadFile(strFilePath)
            ' A file that is empty or only whitespace leaves crownOrder as Nothing. That leads to
            ' the exception below.
            If strJSON.Trim() <> "" Then
                crownOrder = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Valtatia.Plugins.SMSWinForm.Models.Json.Crown.Order)(strJSON)
                strAddress = crownOrder.DeliveryStreet & ADDRESS_SEPARATOR_COMMA & crownOrder.DeliverySuburb & ADDRESS_SEPARATOR_COMMA & crownOrder.DeliveryState & ADDRESS_SEPARATOR_COMMA & crownOrder.DeliveryPostcode
            End If

            If crownOrder IsNot Nothing Then
                objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
                objOrder.OrderNumber = crownOrder.OrderNumber
                ' Company code and name are set to empty strings. The venue number and venue name
                ' go into the vendor fields instead.
                objOrder.CompanyCode = ""
                objOrder.CompanyName = ""
                objOrder.VendorNo = crownOrder.VenueNumber
                objOrder.VendorName = crownOrder.VenueName

                ' An order with no lines is still returned, just without any details. Unlike the
                ' other readers, this case raises no exception.
                If (crownOrder.OrderLines IsNot Nothing) AndAlso (crownOrder.OrderLines.Count > 0) Then
                    For i = 0 To crownOrder.OrderLines.Count - 1
                        Dim orderLine As Valtatia.Plugins.SMSWinForm.Models.Json.Crown.OrderLine = crownOrder.OrderLines.Item(i)
                        Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                        orderDetail.LineNo = orderLine.Line
                        orderDetail.ItemCode = orderLine.VendorArticleNumber
                        orderDetail.ItemDescription = orderLine.ArticleDescription
                        orderDetail.CustomerCodeCode = orderLine.ArticleNumber
                        orderDetail.Quantity = orderLine.Quantity
                        orderDetail.UOM = orderLine.UOM
                        ' The order's delivery date is the DueDate of the first line. Due dates on
                        ' later lines are ignored.
                        If i = 0 Then
                            objOrder.DeliveryDate = orderLine.DueDate
                        End If
                        objOrder.OrderDetails.Add(orderDetail)
                    Next
                End If
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objOrder
    End Function

    ''' <summary>
    ''' Reads a delimited file in which row 0 holds only the header and every later row is an item.
    ''' </summary>
    Public Shared Function ParseEDIAVC_CSV(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim arrItems As New List(Of String)
        Try

            Dim aryLines As DataTable = clsGeneralMethods.ReadTextFileToDataTable(strFilePath, "Orders", False)
            If aryLines.Rows.Count > 0 Then
                For i As Integer = 0 To aryLines.Rows.Count - 1
                    Dim lineData As DataRow = aryLines.Rows(i)
                    Dim rowType As String = lineData(0) & ""
                    ' Columns 0 to 4 of the first row are order number, order date, delivery date,
                    ' vendor number and vendor name. Delivery instructions are read from column
                    ' 11.
                    If i = 0 Then
                        objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
                        objOrder.OrderNumber = lineData(0)
                        objOrder.OrderDate = clsGeneralMethods.ParseDateTime(lineData(1), "")
                        objOrder.DeliveryDate = clsGeneralMethods.ParseDateTime(lineData(2), "")
                        objOrder.VendorNo = lineData(3)
                        objOrder.VendorName = lineData(4)
                        objOrder.DeliveryInstructions = lineData(11)
                        objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                    Else
                        Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                        ' The line number is read from column 0 of the item row. Quantity comes
                        ' from column 3 and the description from column 9.
                        orderDetail.LineNo = lineData(0)
                        orderDetail.ItemCode = lineData(1)
                        orderDetail.Quantity = clsGeneralMethods.ParseDecimal(lineData(3), -1, 0D)
                        orderDetail.ItemDescription = lineData(9)
                        orderDetail.UOM = ""
                        ' Rows that repeat an item code already taken are skipped, and the first
                        ' occurrence wins.
                        If Not arrItems.Contains(orderDetail.ItemCode) Then
                            objOrder.OrderDetails.Add(orderDetail)
                            arrItems.Add(orderDetail.ItemCode)
                        End If
                    End If
                Next
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objOrder
    End Function

    ''' <summary>
    ''' Copies every row of an HTML table that has td cells into a DataTable with six generic
    ''' columns, Column0 to Column5. The HTML reader then picks header values by row and column
    ''' position.
    ''' </summary>
    Private Shared Function GetOrderHeaderTable(htmlRootNode As HtmlAgilityPack.HtmlNode) As DataTable

        Dim dt As New DataTable

        ' There are exactly six columns. DataTable.Rows.Add fills missing trailing cells with
        ' defaults, but it throws when a row has more than six cells.
        For i = 0 To 5
            dt.Columns.Add("Column" & i)
        Next

        ' The "./tr[td]" path keeps only direct tr children that contain at least one td, so
        ' heading rows made only of th cells are left out.
        For Each tr In htmlRootNode.SelectNodes("./tr[td]")
            dt.Rows.Add(tr.SelectNodes("td").Select(Function(td) td.InnerText).ToArray)
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Builds a DataTable whose column names are the th texts of the table and whose rows are the
    ''' td texts of each data row. Cells are matched to columns by position.
    ''' </summary>
    Private Shared Function GetOrderDetailTable(htmlRootNode As HtmlAgilityPack.HtmlNode)
        Dim dt As New DataTable
        ' Each th found under a direct tr child becomes a column, in document order. A repeated
        ' header text would make Columns.Add throw.
        Dim cols = htmlRootNode.SelectNodes("./tr/th")
        For Each th In cols
            dt.Columns.Add(th.InnerText)
        Next

        For Each tr In htmlRootNode.SelectNodes("./tr[td]")
            dt.Rows.Add(tr.SelectNodes("td").Select(Function(td) td.InnerText).ToArray)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Reads an HTML order laid out in several tables. The second table is a positional header grid
    ''' and the fourth is the item list.
    ''' </summary>
    Public Shared Function ParseEDIIHG_HTML(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim arrItems As New List(Of String)
        Try
            Dim htmlDoc As New HtmlAgilityPack.HtmlDocument()
            htmlDoc.Load(strFilePath)

            ' lstTables(1) and lstTables(3) are the second and fourth table elements anywhere in
            ' the document, so the page needs at least four tables.
            Dim lstTables = htmlDoc.DocumentNode.SelectNodes("//table")

            Dim dtOder As DataTable = GetOrderHeaderTable(lstTables(1))

            Dim dtOderDetail As DataTable = CType(GetOrderDetailTable(lstTables(3)), DataTable)

            ' The header grid must have at least four data rows, because rows 0, 1 and 3 are read
            ' by position below.
            If (dtOder.Rows.Count >= 4) Then
                objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
                objOrder.OrderNumber = dtOder.Rows(0)("Column1")
                ' The order date is in row 0, Column3, wrapped in parentheses. The parentheses are
                ' stripped before parsing.
                Dim strDate As String = dtOder.Rows(0)("Column3").ToString.Replace("(", "").Replace(")", "")
                objOrder.OrderDate = clsGeneralMethods.ParseDateTime(strDate, "")
                objOrder.DeliveryDate = clsGeneralMethods.ParseDateTime(dtOder.Rows(1)("Column1"), "")
                Dim strAddress As String = dtOder.Rows(3)("Column1")
                objOrder.VendorNo = ""
                ' The vendor name is the address text before its first comma, trimmed. For
                ' example, "Kitchen, Level 2" gives "Kitchen". The full address becomes the
                ' delivery instructions.
                objOrder.VendorName = strAddress.Split(",")(0).Trim
                objOrder.DeliveryInstructions = strAddress
                objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                If dtOderDetail.Rows.Count > 1 Then
                    ' The loop starts at 1 and stops one short of the last row, so the first and
                    ' last data rows of the item table are never read as items. A table with
                    ' exactly two data rows yields no items.
                    For i = 1 To dtOderDetail.Rows.Count - 2
                        Dim lineData As DataRow = dtOderDetail.Rows(i)
                        ' InnerText keeps HTML entities such as &amp;, so both cells are decoded
                        ' before trimming and the emptiness checks.
                        Dim strCode As String = System.Net.WebUtility.HtmlDecode(lineData(0) & "").Trim()
                        Dim strDesc As String = System.Net.WebUtility.HtmlDecode(lineData(1) & "").Trim()

                        ' Rows with an empty code are ignored. A row that has a code but no
                        ' description is treated as a note for the most recently added line.
                        If strCode.Length > 0 Then
                            If strDesc.Length > 0 Then
                                Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                                orderDetail.LineNo = i
                                orderDetail.ItemCode = strCode
                                orderDetail.ItemDescription = strDesc
                                orderDetail.UOM = lineData(2).ToString.ToUpper
                                ' Quantity is read from the fifth cell and rounded up, so 2.3
                                ' becomes 3.
                                orderDetail.Quantity = Math.Ceiling(clsGeneralMethods.ParseDecimal(lineData(4), -1, 0D))
                                If Not arrItems.Contains(orderDetail.ItemCode) Then
                                    objOrder.OrderDetails.Add(orderDetail)
                                    arrItems.Add(orderDetail.ItemCode)
                                End If
                            Else
                                ' The code cell's text is stored as the note of the last line in
                                ' the list. If that row's item was a dropped duplicate, the note
                                ' goes to whichever line was added last.
                                objOrder.OrderDetails(objOrder.OrderDetails.Count - 1).Notes = strCode
                            End If
                        End If
                    Next
                Else
                    Throw New Exception("Unable to extract data. There is no record or invalid data!")
                End If

            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objOrder
    End Function

    ''' <summary>
    ''' Reads an Excel sheet by column name. The first row supplies the header, and every row whose
    ''' Abattoir Code is not blank becomes a line.
    ''' </summary>
    Public Shared Function ParseEDIPARDOO_EXCEL(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim arrItems As New List(Of String)

        Try

            ' The result is used as a single table, and columns are looked up by their header
            ' text.
            Dim dtData = clsGeneralMethods.ReadExcelIntoDatasetOleDB(strFilePath, True)

            If dtData.Rows.Count > 0 Then
                For i As Integer = 0 To dtData.Rows.Count - 1
                    Dim lineData As DataRow = dtData.Rows(i)
                    Dim rowType As String = lineData(0) & ""
                    ' Only row 0 supplies header fields. The same row is still checked below as a
                    ' possible item.
                    If i = 0 Then
                        objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
                        objOrder.CompanyName = lineData("Customer Name") & ""
                        objOrder.OrderNumber = lineData("Order No") & ""
                        objOrder.OrderDate = clsGeneralMethods.ParseDateTime(lineData("Order Date"), "")
                        ' Loadout Date is assigned to DeliveryDate as it stands, without
                        ' ParseDateTime.
                        objOrder.DeliveryDate = lineData("Loadout Date")
                        objOrder.DeliveryInstructions = ""
                        objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                    End If
                    Dim strCode As String = lineData("Abattoir Code") & ""
                    ' The code is stored as CustomerCodeCode, and ItemCode is left unset for this
                    ' source.
                    If (strCode.Trim.Length > 0) Then
                        Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                        orderDetail.LineNo = i + 1
                        orderDetail.CustomerCodeCode = strCode
                        orderDetail.PriceExGST = clsGeneralMethods.ParseDecimal(lineData("Price"), -1, 0D)
                        orderDetail.Quantity = clsGeneralMethods.ParseDecimal(lineData("Quantity"), -1, 0D)
                        orderDetail.Weight = clsGeneralMethods.ParseDecimal(lineData("Weight"), -1, 0D)
                        orderDetail.Notes = lineData("Notes") & ""
                        orderDetail.UOM = ""

                        ' Duplicates are detected on CustomerCodeCode, and only the first row for
                        ' each code is kept.
                        If Not arrItems.Contains(orderDetail.CustomerCodeCode) Then
                            objOrder.OrderDetails.Add(orderDetail)
                            arrItems.Add(orderDetail.CustomerCodeCode)
                        End If
                    End If
                Next
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return objOrder
    End Function

    ''' <summary>
    ''' Reads a purchase order PDF. Header lines are "Label: value" (Order No, Customer Code, Vendor No,
    ''' Vendor Name, Order Date, Delivery Date, Delivery Instructions, Notes). The lines follow the row
    ''' that starts with "Code": item code, description, quantity and unit, space-separated; a customer
    ''' code may follow the unit.
    ''' </summary>
    Public Shared Function ParseEDIRegency_PDF(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        ' Because there is no Try block, errors from opening or reading the PDF go straight to the
        ' caller.
        Dim objOrder As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim lstLines As New List(Of String)
        ' The text of all pages is collected into lstLines before any parsing, so the document is
        ' disposed as soon as extraction finishes.
        Using pdfDocument As New Syncfusion.Pdf.Parsing.PdfLoadedDocument(strFilePath)
            For Each pdfPage In pdfDocument.Pages
                ' Splitting on both CR and LF with RemoveEmptyEntries means CRLF endings and blank
                ' lines leave no empty entries.
                lstLines.AddRange(pdfPage.ExtractText().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
            Next
        End Using
        ' Stays False until the row that starts with "Code" has been seen. After that it stays
        ' True, so every following unlabelled line is tried as an item.
        Dim blnInLines As Boolean = False
        For Each strLine As String In lstLines.Select(Function(x) x.Trim())
            Dim intColon As Integer = strLine.IndexOf(":"c)
            ' A label exists only when a colon appears after the first character. Lines without
            ' one get an empty label and fall to Case Else with the whole line.
            Dim strLabel As String = If(intColon > 0, strLine.Substring(0, intColon).Trim().ToUpper(), "")
            Dim strValue As String = If(intColon > 0, strLine.Substring(intColon + 1).Trim(), "")
            Select Case strLabel
                Case "ORDER NO" : objOrder.OrderNumber = strValue
                Case "CUSTOMER CODE" : objOrder.CompanyCode = strValue
                Case "VENDOR NO" : objOrder.VendorNo = strValue
                Case "VENDOR NAME" : objOrder.VendorName = strValue
                Case "ORDER DATE" : objOrder.OrderDate = clsGeneralMethods.ParseDateTime(strValue, "")
                Case "DELIVERY DATE" : objOrder.DeliveryDate = clsGeneralMethods.ParseDateTime(strValue, "")
                Case "DELIVERY INSTRUCTIONS" : objOrder.DeliveryInstructions = strValue
                Case "NOTES" : objOrder.OrderNotes = strValue
                Case Else
                    Dim astrWords() As String = strLine.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    ' The heading row only switches on line parsing and is not added as an item
                    ' itself.
                    If astrWords.Length > 0 AndAlso astrWords(0).ToUpper() = "CODE" Then
                        blnInLines = True
                    ElseIf blnInLines AndAlso astrWords.Length >= 4 Then
                        ' The quantity is the last number before the unit.
                        Dim intQty As Integer = Array.FindLastIndex(astrWords, Function(w) IsNumeric(w))
                        ' The quantity index must leave at least the code and one description word
                        ' before it, and a unit after it. For "A12 Beef mince 5 KG" the index is
                        ' 3.
                        If intQty >= 2 AndAlso intQty < astrWords.Length - 1 Then
                            Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                            orderDetail.LineNo = objOrder.OrderDetails.Count + 1
                            orderDetail.ItemCode = astrWords(0)
                            ' The description is made of the words from index 1 to just before the
                            ' quantity. In the example that gives "Beef mince", with quantity 5
                            ' and unit KG.
                            orderDetail.ItemDescription = String.Join(" ", astrWords, 1, intQty - 1)
                            orderDetail.Quantity = clsGeneralMethods.ParseDecimal(astrWords(intQty), -1, 0D)
                            orderDetail.UOM = astrWords(intQty + 1)
                            ' A word after the unit is taken as the customer code. "A12 Beef mince
                            ' 5 KG C77" sets it to C77.
                            If intQty + 2 < astrWords.Length Then orderDetail.CustomerCodeCode = astrWords(intQty + 2)
                            objOrder.OrderDetails.Add(orderDetail)
                        End If
                    End If
            End Select
        Next
        ' A PDF that yields no item lines is rejected, even if header labels were found.
        If objOrder.OrderDetails.Count = 0 Then Throw New Exception("Unable to extract data. There is no record or invalid data!")
        Return objOrder
    End Function

    ''' <summary>
    ''' Reads a delimited file with named columns. The first row supplies the header, and every row
    ''' with a supplier product code becomes a line.
    ''' </summary>
    Public Shared Function ParseEDIWildGrocers_CSV(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim arrItems As New List(Of String)

        Try
            Dim aryLines As DataTable = clsGeneralMethods.ReadTextFileToDataTable(strFilePath, "Orders", True)
            If aryLines.Rows.Count > 0 Then
                For i As Integer = 0 To aryLines.Rows.Count - 1
                    Dim lineData As DataRow = aryLines.Rows(i)
                    Dim rowType As String = lineData(0) & ""
                    ' The order number, purchase date and expected arrival date come from row 0
                    ' only, using the column headings given here.
                    If i = 0 Then
                        objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
                        objOrder.OrderNumber = lineData("VENDOR AND DATE FORMULA (PO ID)")
                        objOrder.OrderDate = clsGeneralMethods.ParseDateTime(lineData("Purchase Date"), "")
                        objOrder.DeliveryDate = clsGeneralMethods.ParseDateTime(lineData("EXPECTED ARRIVAL DATE"), "")
                        objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                    End If
                    Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                    ' LineNo is the zero-based row index, so the first item gets 0.
                    orderDetail.LineNo = i
                    orderDetail.ItemCode = lineData("SUPPLIER PRODUCT CODE") & ""
                    orderDetail.Quantity = clsGeneralMethods.ParseDecimal(lineData("Total Purchased Quantity in Inventory Units"), -1, 0D)
                    orderDetail.ItemDescription = lineData("SUPPLIER PRODUCT TITLE") & ""
                    orderDetail.UOM = ""
                    ' Rows with a blank supplier product code are skipped, and repeated codes keep
                    ' only their first row.
                    If orderDetail.ItemCode.Trim.Length > 0 Then
                        If Not arrItems.Contains(orderDetail.ItemCode) Then
                            objOrder.OrderDetails.Add(orderDetail)
                            arrItems.Add(orderDetail.ItemCode)
                        End If
                    End If
                Next
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objOrder
    End Function

    ''' <summary>
    ''' Reads an Excel sheet in which only Product Code, Item Type and Quantity must exist. Every
    ''' other column is used only when the sheet has it.
    ''' </summary>
    Public Shared Function ParseEDISTANDARD_EXCEL(ByVal strFilePath As String) As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim objOrder As Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
        Dim arrItems As New List(Of String)

        Try

            Dim dtData = clsGeneralMethods.ReadExcelIntoDatasetOleDB(strFilePath, True)

            If dtData.Rows.Count > 0 Then
                For i As Integer = 0 To dtData.Rows.Count - 1
                    Dim lineData As DataRow = dtData.Rows(i)
                    Dim rowType As String = lineData(0) & ""
                    If i = 0 Then
                        objOrder = New Valtatia.Plugins.SMSWinForm.Models.EDIOrderTemplate
                        ' Each optional header column is checked with Columns.Contains before it
                        ' is read. A sheet that lacks it leaves that field untouched.
                        If dtData.Columns.Contains("Customer Name") Then
                            objOrder.CompanyName = lineData("Customer Name") & ""
                        End If
                        If dtData.Columns.Contains("Account Name") Then
                            objOrder.CompanyAccountName = lineData("Account Name") & ""
                        End If
                        If dtData.Columns.Contains("Order Date") Then
                            objOrder.OrderDate = clsGeneralMethods.ParseDateTime(lineData("Order Date"), "")
                        End If
                        ' Checkout Date is what fills DeliveryDate for this format.
                        If dtData.Columns.Contains("Checkout Date") Then
                            objOrder.DeliveryDate = clsGeneralMethods.ParseDateTime(lineData("Checkout Date"), "")
                        End If
                        If dtData.Columns.Contains("Order Number") Then
                            objOrder.OrderNumber = lineData("Order Number") & ""
                        End If
                        If dtData.Columns.Contains("Order Note") Then
                            objOrder.OrderNotes = lineData("Order Note") & ""
                        End If

                        objOrder.DeliveryInstructions = ""
                        objOrder.OrderDetails = New List(Of Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate)
                    End If
                    ' Product Code is read without a check, so the sheet must contain that column,
                    ' or the DataRow lookup throws. Rows where it is blank are skipped.
                    Dim strCode As String = lineData("Product Code") & ""
                    If (strCode.Trim.Length > 0) Then
                        Dim orderDetail As New Valtatia.Plugins.SMSWinForm.Models.EDIOrderDetailTemplate
                        orderDetail.LineNo = i + 1
                        orderDetail.ItemCode = strCode
                        ' The Item Type column is stored as the unit of measure.
                        orderDetail.UOM = lineData("Item Type") & ""
                        orderDetail.Quantity = clsGeneralMethods.ParseDecimal(lineData("Quantity"), -1, 0D)
                        If dtData.Columns.Contains("Price") Then
                            orderDetail.PriceExGST = clsGeneralMethods.ParseDecimal(lineData("Price"), -1, 0D)
                        End If
                        If dtData.Columns.Contains("Item Note") Then
                            orderDetail.Notes = lineData("Item Note") & ""
                        End If
                        If dtData.Columns.Contains("Picked Weight") Then
                            orderDetail.PickedWeight = clsGeneralMethods.ParseDecimal(lineData("Picked Weight"), -1, 0D)
                        End If
                        If dtData.Columns.Contains("Picked Quantity") Then
                            orderDetail.PickedQuantity = clsGeneralMethods.ParseDecimal(lineData("Picked Quantity"), -1, 0D)
                        End If


                        ' Duplicate product codes keep only their first row, and the match is
                        ' exact.
                        If Not arrItems.Contains(orderDetail.ItemCode) Then
                            objOrder.OrderDetails.Add(orderDetail)
                            arrItems.Add(orderDetail.ItemCode)
                        End If
                    End If
                Next
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return objOrder
    End Function

End Class
End Namespace
