' Converts between cXML purchase-order documents and the order model, and builds cXML invoices
' back from that model, all through stateless Shared methods. AuthenticateXCmlOrder checks the
' inbound header credentials against a list of CXmlHeaderField values and returns the mismatches.
' ConvertCXmlOrderToSmsOrder validates the OrderRequest, throwing ApplicationException at the
' first failed check, then maps it into an SMSOrder. It returns that order alongside a stored
' record that keeps the raw document and its payloadID. CreateCXmlInvoiceFromSmsOrder reads that
' record and order back and assembles header, item and summary elements into an
' InvoiceDetailRequest. CreateCXmlDocument wraps the request in a cXML envelope whose
' From/To/Sender credentials come from the same kind of header field list.
Imports Valtatia.SMSOrders.Data
Imports System.Xml.XPath

Public Class CXmlProcessor
    ''' <summary>
    ''' Returns one message per expected header field that does not match, so an empty list means
    ''' every field matched, including when the array itself is empty. Each field is looked up
    ''' independently, and only the first matching element counts.
    ''' </summary>
    Public Shared Function AuthenticateXCmlOrder(xdDocument As XDocument, achfAuth As CXmlHeaderField()) As List(Of String)
        Dim strErrors As New List(Of String)
        Dim xeElement As XElement
        Dim strElementValue As String
        For Each chfAuth As CXmlHeaderField In achfAuth
            ' The leading // matches a Header at any depth. For example, Section "From", Domain
            ' "NetworkID" and Element "Identity" give
            ' //Header/From/Credential[@domain='NetworkID']/Identity.
            xeElement = xdDocument.XPathSelectElement(String.Format("//Header/{0}/Credential[@domain='{1}']/{2}",
                                                                      chfAuth.Section, chfAuth.Domain, chfAuth.Element))
            ' A missing element leaves Nothing here, which equals only a Nothing expected value.
            strElementValue = xeElement?.Value
            ' Object.Equals on two strings compares them exactly, so case and surrounding
            ' whitespace must match.
            If Not Object.Equals(strElementValue, chfAuth.Value) Then
                strErrors.Add(String.Format(
                                       "Authentication failure: Incorrect header value for {0}/Credential[@domain='{1}']/{2}. Got ""{3}"".",
                                       chfAuth.Section, chfAuth.Domain, chfAuth.Element, strElementValue))
            End If
        Next

        Return strErrors
    End Function
    ''' <summary>
    ''' Validates first and maps second, so a document that reaches the mapping has a header,
    ''' payloadID, type "new", AUD amounts, a ShipTo address with DeliverTo, and an orderID. It also
    ''' needs strOrderSource, which is reused as the stored record's site name.
    ''' </summary>
    Public Shared Function ConvertCXmlOrderToSmsOrder(xdDocument As XDocument, strOrderSource As String, strOrderCreationSource As String) As CXmlOrderData

        Dim xeOrderHeader As XElement
        xeOrderHeader = xdDocument.XPathSelectElement("//Request/OrderRequest/OrderRequestHeader")
        If xeOrderHeader Is Nothing Then
            Throw New ApplicationException("cXML document missing element: cXML/Request/OrderRequest/OrderRequestHeader")
        End If

        ' The payloadID is read from the root element and is stored so a later invoice can
        ' reference this order.
        Dim strPayloadID = xdDocument.Root.Attribute("payloadID")?.Value
        If String.IsNullOrWhiteSpace(strPayloadID) Then
            Throw New ApplicationException("cXML document missing element: cXML/@payloadID")
        End If

        ' Verify the attributes and elements of the XML for consistency and compatibility with the Coupa API.
        If xeOrderHeader.Attribute("type")?.Value <> "new" Then
            Throw New ApplicationException("Order type must be 'new'")
        End If
        ' A missing type, Total, Money or currency attribute yields Nothing, which VB's string <>
        ' treats as empty, so absence throws here just like a wrong value.
        If xeOrderHeader.Element("Total")?.Element("Money")?.Attribute("currency")?.Value <> "AUD" Then
            Throw New ApplicationException("All monetary values must be expressed in AUD; order total amount is not AUD")
        End If
        ' Counts line unit prices in a currency other than AUD; any count above zero rejects the
        ' whole order.
        If xdDocument.XPathEvaluate("count(//Request/OrderRequest/ItemOut/ItemDetail/UnitPrice/Money[@currency!='AUD'])") <> 0 Then
            Throw New ApplicationException("All monetary values must be expressed in AUD; order line amount is not AUD")
        End If

        Dim xeDeliveryDetails As XElement, xeDeliveryAddress As XElement

        xeDeliveryDetails = xeOrderHeader.XPathSelectElement("ShipTo/Address")
        If xeDeliveryDetails Is Nothing Then
            Throw New ApplicationException("cXML document missing element: cXML/Request/OrderRequest/OrderRequestHeader/ShipTo/Address")
        End If

        xeDeliveryAddress = xeDeliveryDetails.Element("PostalAddress")
        If xeDeliveryAddress Is Nothing Then
            Throw New ApplicationException("cXML document missing element: cXML/Request/OrderRequest/OrderRequestHeader/ShipTo/Address/PostalAddress")
        ElseIf xeDeliveryAddress.Element("DeliverTo")?.Value Is Nothing Then
            ' Only a missing DeliverTo element fails; an empty one passes and becomes an empty
            ' company name.
            Throw New ApplicationException("cXML document missing element: cXML/Request/OrderRequest/OrderRequestHeader/ShipTo/Address/PostalAddress/DeliverTo")
        End If

        If xeOrderHeader.Attribute("orderID") Is Nothing Then
            Throw New ApplicationException("cXML document missing attribute: cXML/Request/OrderRequest/OrderRequestHeader, attribute orderID")
        End If

        ' Splits at the first space into at most two parts, so "Ann Lee Smith" becomes first name
        ' "Ann" and last name "Lee Smith". A single word leaves the last name empty, and a missing
        ' Name leaves both empty.
        Dim strNameParts = xeDeliveryDetails.Element("Name")?.Value?.Split(New Char() {" "c}, 2)

        ' All Street lines are collected in document order, but only the first two are mapped, to
        ' Address1 and Address2.
        Dim strAddressLines = xeDeliveryAddress.Elements("Street").Select(Function(e) e.Value).ToArray()

        ' orderDate is required: a missing attribute throws at .Value, and text Date.Parse cannot
        ' read throws a FormatException.
        Dim dtOrderDate = Date.Parse(xeOrderHeader.Attribute("orderDate").Value)
        ' The despatch date is the requestedDeliveryDate attribute of the first To credential that
        ' has one. If there is none, it falls back to the order date plus one day. A value there
        ' that CDate cannot convert throws.
        Dim dDespatchDate = CDate(If(xdDocument.XPathSelectElements("//Header/To/Credential[@requestedDeliveryDate]").FirstOrDefault()?.Attribute("requestedDeliveryDate")?.Value,
                                     dtOrderDate.AddDays(1)))
        ' The record gets a new GUID, the full document text, the download time, and is flagged as
        ' not yet uploaded.
        Dim objCoupaOrder = New DbSmsCoupaOrder() With {
                .CoupaOrdersID = Guid.NewGuid(),
                .CoupaOrderFile = xdDocument.ToString(),
                .CoupaOrderDownloadedDate = Date.Now,
                .CoupaOrderIsUploaded = False,
                .CoupaOrderSiteName = strOrderSource,
                .CoupaOrderPayloadID = strPayloadID
        }
        ' Each optional address element that is absent becomes an empty string rather than
        ' Nothing. The country comes from the isoCountryCode attribute, not the element text.
        Dim soDeliveryDetails As New SMSOrderDelivery With {
            .Email = If(xeDeliveryDetails.Element("Email")?.Value, String.Empty),
            .CompanyName = If(xeDeliveryAddress.Element("DeliverTo")?.Value, String.Empty),
            .FirstName = If(strNameParts IsNot Nothing AndAlso strNameParts.Length > 0, strNameParts(0), String.Empty),
            .LastName = If(strNameParts IsNot Nothing AndAlso strNameParts.Length > 1, strNameParts(1), String.Empty),
            .Address1 = If(strAddressLines.Length > 0, strAddressLines(0), String.Empty),
            .Address2 = If(strAddressLines.Length > 1, strAddressLines(1), String.Empty),
            .City = If(xeDeliveryAddress.Element("City")?.Value, String.Empty),
            .State = If(xeDeliveryAddress.Element("State")?.Value, String.Empty),
            .Postcode = If(xeDeliveryAddress.Element("PostalCode")?.Value, String.Empty),
            .Country = If(xeDeliveryAddress.Element("Country")?.Attribute("isoCountryCode")?.Value, String.Empty)
        }
        ' OrderNumber is safe to read directly because orderID presence was checked above.
        Dim soOrder As New SMSOrder With {
                    .DeliveryDetails = soDeliveryDetails,
                    .OrderNumber = xeOrderHeader.Attribute("orderID").Value,
                    .OrderDate = dtOrderDate,
                    .DeliveryInstructions = If(xeOrderHeader.Element("Comments")?.Value, String.Empty),
                    .DespatchDate = dDespatchDate,
                    .OrderSource = strOrderSource,
                    .OrderCreationSource = strOrderCreationSource
        }
        Dim soiOrderItem As SMSOrderItem
        ' Each ItemOut becomes one order item. quantity, ItemID/SupplierPartID,
        ' ItemDetail/UnitPrice/Money and UnitOfMeasure must all be present, since a missing one
        ' throws at .Value or in Decimal.Parse. Only the notes are optional.
        For Each xeItem In xdDocument.XPathSelectElements("//Request/OrderRequest/ItemOut")
            soiOrderItem = New SMSOrderItem With {
                                .Qty = Decimal.Parse(xeItem.Attribute("quantity").Value),
                                .ProductCode = xeItem.Element("ItemID").Element("SupplierPartID").Value,
                                .PriceExTax = Decimal.Parse(xeItem.Element("ItemDetail").Element("UnitPrice").Element("Money").Value),
                                .ItemType = xeItem.Element("ItemDetail").Element("UnitOfMeasure").Value,
                                .ItemNotes = If(xeItem.Element("ItemDetail").XPathSelectElement("Extrinsic[@name='F01']")?.Value, String.Empty)
                            }
            soOrder.OrderItems.Add(soiOrderItem)
        Next

        ' Returns the mapped order together with the record that holds the raw document.
        Return New CXmlOrderData(soOrder, objCoupaOrder)
    End Function
    ''' <summary>
    ''' Assembles the header, an order section with one item per order line, and a summary with zero
    ''' freight into an InvoiceDetailRequest, then wraps it in a cXML document.
    ''' </summary>
    Public Shared Function CreateCXmlInvoiceFromSmsOrder(soOrder As SMSOrder, coOrder As DbSmsCoupaOrder,
                                                         strPayloadDomain As String, achfHeaders As CXmlHeaderField()) _
        As XDocument
        Const strNamespace As String = ""
        Dim xeOrderInfo = New XElement(XName.Get("InvoiceDetailOrderInfo", strNamespace))
        Dim xeInvoiceDetailOrder = New XElement(XName.Get("InvoiceDetailOrder", strNamespace), xeOrderInfo)

        ' The order reference is written only when the record holds the inbound payloadID captured
        ' during conversion.
        If Not String.IsNullOrEmpty(coOrder.CoupaOrderPayloadID) Then
            xeOrderInfo.Add(New XElement(XName.Get("OrderReference", strNamespace),
                                         New XElement(XName.Get("DocumentReference", strNamespace),
                                                      New XAttribute(XName.Get("payloadID"), coOrder.CoupaOrderPayloadID))))
        End If

        ' orderID is added only when the record carries an order number. The order date is written
        ' in either case, in round-trip "O" format.
        If Not String.IsNullOrEmpty(coOrder.CoupaOrderOrderNo) Then
            xeOrderInfo.Add(New XElement(XName.Get("OrderIDInfo", strNamespace),
                                         New XAttribute(XName.Get("orderID"), coOrder.CoupaOrderOrderNo),
                                         New XAttribute(XName.Get("orderDate"), soOrder.OrderDate.ToString("O"))))
        Else
            xeOrderInfo.Add(New XElement(XName.Get("OrderIDInfo", strNamespace),
                                         New XAttribute(XName.Get("orderDate"), soOrder.OrderDate.ToString("O"))))
        End If

        ' Item elements are appended after the order info, keeping the order info as the first
        ' child.
        For Each soiItem As SMSOrderItem In soOrder.OrderItems
            xeInvoiceDetailOrder.Add(CreateCXmlInvoiceDetailItem(soiItem))
        Next

        ' Children are created in the order header, order, summary. The freight total passed here
        ' is 0, so ShippingAmount is always zero for invoices built by this method.
        Dim xeInvoiceDetailRequest = New XElement(XName.Get("InvoiceDetailRequest", strNamespace),
                                                  {CreateCXmlInvoiceDetailRequestHeader(soOrder),
                                                   xeInvoiceDetailOrder,
                                                   CreateCXmlInvoiceDetailSummary(soOrder, 0)})

        ' OrderID 42 gives a local ID of "Invoice-42-" followed by the 14-digit order timestamp.
        ' CreateCXmlDocument then appends "@" and the domain to form the payloadID.
        Return CreateCXmlDocument(
                   String.Format("Invoice-{0}-{1:yyyyMMddHHmmss}", soOrder.OrderID, soOrder.OrderDate), DateTime.Now,
                   xeInvoiceDetailRequest, strPayloadDomain, achfHeaders)
    End Function

    ''' <summary>
    ''' Produces the request header: the invoice ID, operation "new", the invoice date and the two
    ''' indicator elements.
    ''' </summary>
    Private Shared Function CreateCXmlInvoiceDetailRequestHeader(soOrder As SMSOrder) As XElement
        Const strNamespace As String = ""
        Dim het As New XElement(XName.Get("InvoiceDetailRequestHeader", strNamespace))
        ' Boxing lets a null OrderID become Nothing. XElement.Add ignores Nothing, so the
        ' invoiceID attribute is simply omitted.
        het.Add(If(CObj(soOrder.OrderID) Is Nothing, Nothing,
                   New XAttribute(XName.Get("invoiceID", strNamespace), soOrder.OrderID)))
        het.Add(New XAttribute(XName.Get("operation", strNamespace), "new"))
        ' The invoice date is the order's despatch date, not the time of generation.
        het.Add(New XAttribute(XName.Get("invoiceDate", strNamespace),
                                  soOrder.DespatchDate.ToString("O")))
        ' The invoice detail header indicator element must be the first element in the invoice detail request header.
        het.Add(New XElement(XName.Get("InvoiceDetailHeaderIndicator", strNamespace)))
        ' isTaxInLine "yes" matches the per-line Tax element that CreateCXmlInvoiceDetailItem
        ' writes.
        het.Add(New XElement(XName.Get("InvoiceDetailLineIndicator", strNamespace),
                             New XAttribute(XName.Get("isTaxInLine", strNamespace), "yes")))
        Return het
    End Function

    ''' <summary>
    ''' Builds one invoice line. Amounts are copied from the item's precomputed totals, except the
    ''' unit price, which is derived here.
    ''' </summary>
    Private Shared Function CreateCXmlInvoiceDetailItem(soiOrderItem As SMSOrderItem) As XElement
        Const strNamespace As String = ""
        Dim ideItem As New XElement(XName.Get("InvoiceDetailItem", strNamespace))
        ' The invoiced quantity is the supplied quantity, not the ordered Qty, and the attribute
        ' is omitted when it is null.
        ideItem.Add(If(CObj(soiOrderItem.SuppliedQuantity) Is Nothing, Nothing,
                       New XAttribute(XName.Get("quantity", strNamespace), soiOrderItem.SuppliedQuantity)))
        ideItem.Add(New XElement(XName.Get("UnitOfMeasure", strNamespace), soiOrderItem.ItemType))
        ' Taxable must have a value, because .Value on an empty nullable throws. A taxable line
        ' priced 20.00 ex tax is shown as 22.000, and an untaxed line keeps its price.
        ideItem.Add(New XElement(
                        XName.Get("UnitPrice", strNamespace),
                        New XElement(XName.Get("Money", strNamespace),
                                     New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                     soiOrderItem.PriceExTax * If(soiOrderItem.Taxable.Value, 1.1D, 1D))))
        ideItem.Add(New XElement(
                        XName.Get("InvoiceDetailItemReference", strNamespace),
                        New XElement(XName.Get("ItemID", strNamespace),
                                     New XElement(XName.Get("SupplierPartID", strNamespace), soiOrderItem.ProductCode)),
                        New XElement(XName.Get("Description", strNamespace), soiOrderItem.ProductDescription)))
        ' SubtotalAmount and NetAmount below both use the tax-inclusive line total.
        ideItem.Add(New XElement(
                        XName.Get("SubtotalAmount", strNamespace),
                        New XElement(XName.Get("Money", strNamespace),
                                     New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                     soiOrderItem.LineTotalIncTax)))
        ' GST is always written at 10 percent, but the amount is the item's LineTotalTax as given,
        ' not recalculated from the rate.
        ideItem.Add(New XElement(
                        XName.Get("Tax", strNamespace),
                        New XElement(XName.Get("Money", strNamespace),
                                     New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                     soiOrderItem.LineTotalTax),
                        New XElement(XName.Get("Description", strNamespace),
                                     New XAttribute(XName.Get("lang", "http://www.w3.org/XML/1998/namespace"), "EN"), "GST"),
                        New XElement(XName.Get("TaxDetail", strNamespace),
                                     New XAttribute(XName.Get("category", strNamespace), "GST"),
                                     New XAttribute(XName.Get("percentageRate", strNamespace), "10"),
                                     New XElement(XName.Get("TaxAmount", strNamespace),
                                                  New XElement(XName.Get("Money", strNamespace),
                                                               New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                                               soiOrderItem.LineTotalTax)))))
        ' Duplicates the subtotal; this file applies no line-level discount or charge that would
        ' set them apart.
        ideItem.Add(New XElement(
                        XName.Get("NetAmount", strNamespace),
                        New XElement(XName.Get("Money", strNamespace),
                                     New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                     soiOrderItem.LineTotalIncTax)))

        Return ideItem
    End Function

    ''' <summary>
    ''' Totals the order's lines into the summary. Freight appears only as ShippingAmount and is not
    ''' added into the net or due amounts.
    ''' </summary>
    Private Shared Function CreateCXmlInvoiceDetailSummary(soOrder As SMSOrder, decFreightTotal As Decimal) As XElement
        Const strNamespace As String = ""

        ' GetValueOrDefault makes a line with no tax or inc-tax total count as zero instead of
        ' failing the sum.
        Dim decTaxTotal As Decimal = soOrder.OrderItems.Sum(Function(soi) soi.LineTotalTax.GetValueOrDefault())
        Dim decOrderTotalIncTax As Decimal =
                soOrder.OrderItems.Sum(Function(soi) soi.LineTotalIncTax.GetValueOrDefault())
        ' Untaxed lines count as zero, so the taxable base covers taxable lines only. A taxable
        ' line of 100 plus an untaxed line of 50 gives 100. Sum over nullable decimals skips nulls
        ' and returns 0 for no lines, so .Value does not throw on an empty order.
        Dim decOrderTotalExTax As Decimal =
                soOrder.OrderItems.Sum(
                    Function(soi) If(Not soi.Taxable.GetValueOrDefault(), Decimal.Zero, soi.LineTotalExTax)).Value
        Dim xeSummary As New XElement(XName.Get("InvoiceDetailSummary", strNamespace))

        ' The subtotal is the tax-inclusive total of all lines, taxable or not.
        xeSummary.Add(New XElement(
                          XName.Get("SubtotalAmount", strNamespace),
                          New XElement(XName.Get("Money", strNamespace),
                                       New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                       decOrderTotalIncTax)))

        ' The tax point date is the day the invoice is generated, unlike the line and header
        ' dates, which come from the order.
        xeSummary.Add(New XElement(
                          XName.Get("Tax", strNamespace),
                          New XElement(XName.Get("Money", strNamespace),
                                       New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                       decTaxTotal),
                          New XElement(XName.Get("Description", strNamespace),
                                       New XAttribute(XName.Get("lang", "http://www.w3.org/XML/1998/namespace"), "EN"),
                                       "GST"),
                          New XElement(XName.Get("TaxDetail", strNamespace),
                                       New XAttribute(XName.Get("purpose", strNamespace), "tax"),
                                       New XAttribute(XName.Get("category", strNamespace), "GST"),
                                       New XAttribute(XName.Get("percentageRate", strNamespace), "10.00"),
                                       New XAttribute(XName.Get("taxPointDate", strNamespace), Date.Now.Date.ToString("O")),
                                       New XElement(XName.Get("TaxableAmount", strNamespace),
                                                    New XElement(XName.Get("Money", strNamespace),
                                                                 New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                                                 decOrderTotalExTax)),
                                       New XElement(XName.Get("TaxAmount", strNamespace),
                                                    New XElement(XName.Get("Money", strNamespace),
                                                                 New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                                                 decTaxTotal)),
                                       New XElement(XName.Get("TaxLocation", strNamespace),
                                                    New XAttribute(XName.Get("lang", "http://www.w3.org/XML/1998/namespace"), "en"),
                                                    "AU"))))

        ' Carries the freight argument unchanged; it is zero for every call in this file.
        xeSummary.Add(New XElement(
                          XName.Get("ShippingAmount", strNamespace),
                          New XElement(XName.Get("Money", strNamespace),
                                       New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                       decFreightTotal)))

        ' Net and due amounts both equal the tax-inclusive line total, with no freight added.
        xeSummary.Add(New XElement(
                          XName.Get("NetAmount", strNamespace),
                          New XElement(XName.Get("Money", strNamespace),
                                       New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                       decOrderTotalIncTax)))

        xeSummary.Add(New XElement(
                          XName.Get("DueAmount", strNamespace),
                          New XElement(XName.Get("Money", strNamespace),
                                       New XAttribute(XName.Get("currency", strNamespace), "AUD"),
                                       decOrderTotalIncTax)))
        Return xeSummary
    End Function
    ''' <summary>
    ''' The From, To and Sender elements are always emitted, even when no header field targets them.
    ''' The payloadID is the given ID plus "@" plus the domain, and the timestamp is written in "O"
    ''' format.
    ''' </summary>
    Private Shared Function CreateCXmlDocument(strPayloadID As String, dTimestamp As Date,
                                               xeRequest As XElement, strPayloadDomain As String,
                                               achfHeaders As CXmlHeaderField()) As XDocument
        Dim xeFrom = New XElement("From")
        Dim xeTo = New XElement("To")
        Dim xeSender = New XElement("Sender")

        For Each chfHeaders In achfHeaders
            ' Section names match case-insensitively, and fields with any other section are
            ' ignored.
            Select Case chfHeaders.Section.ToLower
                Case "from"
                    AddUpdateHeaderCredentialField(xeFrom, chfHeaders)
                Case "to"
                    AddUpdateHeaderCredentialField(xeTo, chfHeaders)
                Case "sender"
                    AddUpdateHeaderCredentialField(xeSender, chfHeaders)
            End Select
        Next chfHeaders

        Return New XDocument(New XDeclaration("1.0", "UTF-8", "yes"),
                             {New XElement("cXML",
                                           {New XAttribute(XName.Get("lang", "http://www.w3.org/XML/1998/namespace"), "en-US"),
                                            New XAttribute("payloadID",
                                                           String.Format("{0}@{1}", strPayloadID, strPayloadDomain)),
                                            New XAttribute("timestamp", dTimestamp.ToString("O")),
                                            New XElement("Header", {xeFrom, xeTo, xeSender}),
                                            New XElement("Request", xeRequest)})})

    End Function
    ''' <summary>
    ''' Fields with the same section and domain merge into one Credential element. If the same
    ''' element name appears twice, the later value overwrites the earlier one.
    ''' </summary>
    Private Shared Sub AddUpdateHeaderCredentialField(xeParent As XElement, chfHeaders As CXmlHeaderField)
        Dim xeCredential = xeParent.XPathSelectElement($"Credential[@domain='{chfHeaders.Domain}']")
        If xeCredential Is Nothing Then
            xeParent.Add(New XElement("Credential",
                                      New XAttribute("domain", chfHeaders.Domain),
                                      New XElement(chfHeaders.Element, chfHeaders.Value)))
        Else
            If xeCredential.Element(chfHeaders.Element) IsNot Nothing Then
                xeCredential.Element(chfHeaders.Element).Value = chfHeaders.Value
            Else
                xeCredential.Add(New XElement(chfHeaders.Element, chfHeaders.Value))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pairs the mapped order with the stored record that holds the raw document. The parameterless
    ''' constructor leaves both Nothing.
    ''' </summary>
    Public Class CXmlOrderData
        Public Property Order As SMSOrder
        Public Property CoupaOrder As DbSmsCoupaOrder
        Public Sub New()
        End Sub

        Public Sub New(soOrder As SMSOrder, coCoupaOrder As DbSmsCoupaOrder)
            Me.Order = soOrder
            Me.CoupaOrder = coCoupaOrder
        End Sub
    End Class

    ''' <summary>
    ''' Describes one credential value: the header section, the Credential domain attribute, the
    ''' child element name and its value. It serves both as the expected value when authenticating
    ''' and as the emitted value when building headers.
    ''' </summary>
    Public Class CXmlHeaderField
        Public Property Section As String

        Public Property Domain As String

        Public Property Element As String

        Public Property Value As String
        Public Sub New(strSection As String, strDomain As String, strElement As String, strValue As String)
            Me.Section = strSection
            Me.Domain = strDomain
            Me.Element = strElement
            Me.Value = strValue
        End Sub
    End Class
End Class
