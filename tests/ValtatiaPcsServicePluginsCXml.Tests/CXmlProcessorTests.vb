Imports System.IO
Imports System.Xml.XPath
Imports Valtatia.PcsServicePlugins.CXml

Friend Module SampleOrder
    ' The README example's order document.
    Function Load() As XDocument
        ' Read from the output folder, so order.xml has to be copied there with the build.
        Return XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "order.xml"))
    End Function
End Module

Public Class CXmlProcessorTests

    <Fact>
    Public Sub OrderAuthenticatedConvertedToAnSmsOrderAndInvoiced()
        ' Each field names a header section, a credential domain, the element under it and the
        ' expected value. The XPath on the invoice below reads a field of the same shape.
        Dim auth = {New CXmlProcessor.CXmlHeaderField("Sender", "NetworkID", "SharedSecret", "s3cret")}
        ' An empty list of errors means the order was accepted.
        Assert.Empty(CXmlProcessor.AuthenticateXCmlOrder(SampleOrder.Load(), auth))
        Dim data = CXmlProcessor.ConvertCXmlOrderToSmsOrder(SampleOrder.Load(), "Coupa", "cXML")
        Dim order = data.Order
        Assert.Equal({"PO-1001", "Northside Cafe", "Jo", "Citizen", "Leave at the back door"},
                     {order.OrderNumber, order.DeliveryDetails.CompanyName, order.DeliveryDetails.FirstName,
                      order.DeliveryDetails.LastName, order.DeliveryInstructions})
        Assert.Equal(New Date(2024, 5, 3), order.DespatchDate)
        Dim orderItem = Assert.Single(order.OrderItems)
        Assert.Equal({"BEEF01", "EA"}, {orderItem.ProductCode, orderItem.ItemType})
        Assert.Equal({2D, 25D}, {orderItem.Qty, orderItem.PriceExTax})
        Assert.Equal("1714554000.1@buyer.example", data.CoupaOrder.CoupaOrderPayloadID)
        ' The invoice uses the order ID and the line totals, so the test fills them in: 2 × 25 =
        ' 50 ex tax, a tenth of that is 5 tax, and 55 inc tax.
        order.OrderID = 1001
        For Each item In order.OrderItems
            item.SuppliedQuantity = item.Qty : item.Taxable = True
            item.LineTotalExTax = item.Qty * item.PriceExTax : item.LineTotalTax = item.LineTotalExTax / 10
            item.LineTotalIncTax = item.LineTotalExTax + item.LineTotalTax
        Next
        Dim sender = {New CXmlProcessor.CXmlHeaderField("From", "NetworkID", "Identity", "SUPPLIER1")}
        Dim invoice = CXmlProcessor.CreateCXmlInvoiceFromSmsOrder(order, data.CoupaOrder, "supplier.example", sender)

        ' The payload ID carries order ID 1001 and the domain passed in.
        Assert.Equal("Invoice-1001-20240501090000@supplier.example", invoice.Root.Attribute("payloadID").Value)
        Assert.Equal("SUPPLIER1", invoice.XPathSelectElement("//Header/From/Credential[@domain='NetworkID']/Identity").Value)
        ' The buyer's payload ID, kept with the converted order, ties the invoice back to that
        ' order.
        Assert.Equal("1714554000.1@buyer.example", invoice.XPathSelectElement("//OrderReference/DocumentReference").Attribute("payloadID").Value)
        ' 27.5 is the tax-inclusive line total of 55 divided by the quantity of 2.
        Assert.Equal(27.5D, CDec(invoice.XPathSelectElement("//InvoiceDetailItem/UnitPrice/Money").Value))
        Assert.Equal(5D, CDec(invoice.XPathSelectElement("//InvoiceDetailSummary/Tax/Money").Value))
        Assert.Equal(55D, CDec(invoice.XPathSelectElement("//InvoiceDetailSummary/DueAmount/Money").Value))
    End Sub

End Class

Public Class CXmlProcessorRefusalTests

    <Fact>
    Public Sub AuthenticateXCmlOrder_ReportsEachWrongOrMissingValue()
        ' The shared secret is wrong, and the sample has no DUNS credential under From.
        Dim auth = {New CXmlProcessor.CXmlHeaderField("Sender", "NetworkID", "SharedSecret", "wrong"),
                    New CXmlProcessor.CXmlHeaderField("From", "DUNS", "Identity", "123")}
        Dim errors = CXmlProcessor.AuthenticateXCmlOrder(SampleOrder.Load(), auth)
        ' One error for each failing field, in the order the fields are given.
        Assert.Equal(2, errors.Count)
        Assert.EndsWith("Got ""s3cret"".", errors(0))
        ' A value that is absent is reported as empty.
        Assert.EndsWith("Got """".", errors(1))
    End Sub

    <Fact>
    Public Sub ConvertCXmlOrderToSmsOrder_RefusesAnOrderWithoutDeliverTo()
        Dim doc = SampleOrder.Load()
        doc.Descendants("DeliverTo").Remove()
        ' The message ends with the path that was not found.
        Dim ex = Assert.Throws(Of ApplicationException)(Function() CXmlProcessor.ConvertCXmlOrderToSmsOrder(doc, "Coupa", "cXML"))
        Assert.EndsWith("PostalAddress/DeliverTo", ex.Message)
    End Sub

End Class

Public Class DatabaseSchemaSourceTests

    <Fact>
    Public Sub GetSmsDatabaseSchemaXml_HoldsTheCoupaOrdersTable()
        Dim xdSchema = XDocument.Parse(New DatabaseSchemaSource().GetSmsDatabaseSchemaXml())
        ' The schema is read as a Database root holding Table elements with Column children.
        Assert.NotNull(xdSchema.XPathSelectElement("/Database/Table[@Name='CoupaOrders']/Column[@Name='CoupaOrderPayloadID']"))
        Assert.Equal("Database", XDocument.Parse(New DatabaseSchemaSource().GetPcsDatabaseSchemaXml()).Root.Name.LocalName)
    End Sub

End Class
