' Reads cXML purchase-order documents from a working folder into a DataSet, and builds cXML
' documents such as status responses and invoice fragments with LINQ to XML. To read an order,
' RetrieveOrder passes the file text to ProcessXML, which parses it with DTD processing ignored.
' ToDataSet then adds one DataTable for each section it finds, through the Get*Table helpers.
' Outgoing documents start from CreateCXML, have child elements appended, and are turned into text
' by XMLToString or saved by the Write*File methods. The constructor sets the folder paths and
' supplier credentials once, and the file and header methods read them afterwards.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath

Public Class cXMLProcessor

#Region "<<< Properties >>>"

  ''' <summary>
  ''' Endpoint address for outgoing posts; the constructor replaces this default with its first
  ''' argument.
  ''' </summary>
  Public Property CoupaURL As String = "https://procurement-test.example/cxml/invoices"
  ''' <summary>
  ''' Folder that RetrieveOrder reads from and WriteCXMLFile writes to; file names are combined onto
  ''' it.
  ''' </summary>
  Public Property XMLFilePath As String = "C:\Temp\PurchaseOrders"
  ''' <summary>
  ''' Folder the WriteErrorXMLFile overloads write into.
  ''' </summary>
  Public Property ErrorLogPath As String = "C:\Temp\Error_Logs"
  ''' <summary>
  ''' The constructor replaces the defaults of this and the two supplier credential properties
  ''' below.
  ''' </summary>
  Public Property SupplierDomain As String = "SupplierDomain"
  Public Property SupplierID As String = "SupplierIdentity"
  Public Property SupplierSharedSecret As String = "secretpwd"
  ''' <summary>
  ''' The constructor does not assign this, so it keeps its default unless a caller sets it.
  ''' </summary>
  Public Property Mode As String = "production"

#End Region

#Region "<<< Subroutines >>>"
  ''' <summary>
  ''' Stores the endpoint, folders and credentials, and creates either folder first if it does not
  ''' exist. CreateDirectory also creates any missing parent folders, so an invalid or inaccessible
  ''' path throws here rather than at the first read or write.
  ''' </summary>
  Public Sub New(strCoupaURL As String, strXMLFilePath As String, strErrorLogPath As String, strSupplierDomain As String, strSupplierID As String, strSupplierSharedSecret As String)
    CoupaURL = strCoupaURL
    If Not IO.Directory.Exists(strXMLFilePath) Then IO.Directory.CreateDirectory(strXMLFilePath)
    XMLFilePath = strXMLFilePath
    If Not IO.Directory.Exists(strErrorLogPath) Then IO.Directory.CreateDirectory(strErrorLogPath)
    ErrorLogPath = strErrorLogPath
    SupplierDomain = strSupplierDomain
    SupplierID = strSupplierID
    SupplierSharedSecret = strSupplierSharedSecret
  End Sub

#End Region

#Region "<<< Functions >>>"

  ''' <summary>
  ''' Loads one order file from XMLFilePath into a DataSet. If the file does not exist, the result
  ''' is an empty DataSet with no tables rather than an error, so callers can only tell the two
  ''' cases apart by Tables.Count. If strFilename is rooted, Path.Combine returns it unchanged and
  ''' the folder is ignored. blnDefaultDeliveryDate is passed on to the line-item table.
  ''' </summary>
  Public Function RetrieveOrder(strFilename As String, Optional blnDefaultDeliveryDate As Boolean = True) As DataSet
    Dim strPath As String = IO.Path.Combine(XMLFilePath, strFilename)
    Dim strXMLData As String
    Dim xDocument As XDocument
    Dim dsSet As New DataSet
    If IO.File.Exists(strPath) Then
      strXMLData = IO.File.ReadAllText(strPath)
      ' Malformed file content makes ProcessXML throw, and the exception propagates to the caller
      ' with no DataSet returned.
      xDocument = ProcessXML(strXMLData)
      dsSet = ToDataSet(xDocument, strPath, blnDefaultDeliveryDate)
    End If
    Return dsSet
  End Function

  ''' <summary>
  ''' Builds a cXML Response as text. The root comes from CreateCXML with the generic cXML.dtd
  ''' reference, followed by Response/Status. Status takes strStatusDesc as its text and the other
  ''' two arguments as its text and code attributes. The code parameter is a String despite its
  ''' prefix and is written as given, for example "200" with text "OK". XMLToString then writes the
  ''' result with a utf-8 declaration.
  ''' </summary>
  Public Function XMLResponse(strPayloadID As String, strStatusText As String, strStatusDesc As String, intStatusCode As String) As String
    Dim xDocument As XDocument = CreateCXML(strPayloadID, "http://xml.cxml.org/schemas/cXML//cXML.dtd")
    xDocument _
      .Element("cXML") _
      .Add(New XElement("Response", _
                        New XElement("Status", _
                                     strStatusDesc, _
                                     New XAttribute("text", strStatusText), _
                                     New XAttribute("code", intStatusCode))))
    Return XMLToString(xDocument, System.Text.Encoding.UTF8)
  End Function

  ''' <summary>
  ''' Builds the same document as XMLResponse but returns it as an XDocument, so a caller can
  ''' inspect it or save it with WriteCXMLFile or WriteErrorXMLFile.
  ''' </summary>
  Public Function XMLResponseObject(strPayloadID As String, strStatusText As String, strStatusDesc As String, intStatusCode As String) As XDocument
    Dim xDocument As XDocument = CreateCXML(strPayloadID, "http://xml.cxml.org/schemas/cXML//cXML.dtd")
    xDocument _
      .Element("cXML") _
      .Add(New XElement("Response", _
                        New XElement("Status", _
                                     strStatusDesc, _
                                     New XAttribute("text", strStatusText), _
                                     New XAttribute("code", intStatusCode))))
    Return xDocument
  End Function

#End Region

#Region "<<< Private Functions >>>"

  ''' <summary>
  ''' Root for an invoice document: an XML declaration, a DOCTYPE pointing at the InvoiceDetail DTD,
  ''' and a cXML element with version 1.2.020. The timestamp uses the K specifier, so a local time
  ''' is written with its offset, for example T14:05:00+10:00 after the date part. payloadID is
  ''' taken as given; nothing here makes it unique.
  ''' </summary>
  Private Function CreateCXML(strPayLoadID As String) As XDocument
    'Create Invoice cXML Request
    Return New XDocument(New XDeclaration("1.0", "utf-8", Nothing), _
                         New XDocumentType("cXML", Nothing, "http://xml.cXML.org/schemas/cXML/1.2.020/InvoiceDetail.dtd", Nothing), _
                         New XElement("cXML", _
                                      New XAttribute("timestamp", Now.ToString("yyyy-MM-dd\THH:mm:ssK")), _
                                      New XAttribute("payloadID", strPayLoadID), _
                                      New XAttribute("version", "1.2.020")))
  End Function

  ''' <summary>
  ''' Same root as the one-argument overload, but the caller supplies the DOCTYPE system identifier;
  ''' XMLResponse and XMLResponseObject pass the generic cXML DTD.
  ''' </summary>
  Private Function CreateCXML(strPayLoadID As String, strDocTypeUrl As String) As XDocument
    Return New XDocument(New XDeclaration("1.0", "utf-8", Nothing), _
                         New XDocumentType("cXML", Nothing, strDocTypeUrl, Nothing), _
                         New XElement("cXML", _
                                      New XAttribute("timestamp", Now.ToString("yyyy-MM-dd\THH:mm:ssK")), _
                                      New XAttribute("payloadID", strPayLoadID), _
                                      New XAttribute("version", "1.2.020")))
  End Function

  ''' <summary>
  ''' Builds the Header block. From and To each get a Credential with a domain attribute and an
  ''' Identity, and only Sender also carries the SharedSecret and a fixed UserAgent string. This is
  ''' the same structure that GetHeaderTable reads back through its cXML/Header paths.
  ''' </summary>
  Private Function CreateHeader(strFromDomain As String, strFromIdentity As String, _
                                strToDomain As String, strToIdentity As String, _
                                strSenderDomain As String, strSenderIdentity As String, _
                                strSharedSecret As String) As XElement
    Return New XElement("Header", _
                        New XElement("From", _
                                     New XElement("Credential", _
                                                  New XAttribute("domain", strFromDomain), _
                                                  New XElement("Identity", strFromIdentity))), _
                        New XElement("To", _
                                     New XElement("Credential", _
                                                  New XAttribute("domain", strToDomain), _
                                                  New XElement("Identity", strToIdentity))), _
                        New XElement("Sender", _
                                     New XElement("Credential", _
                                                  New XAttribute("domain", strSenderDomain), _
                                                  New XElement("Identity", strSenderIdentity), _
                                                  New XElement("SharedSecret", strSharedSecret)), _
                                     New XElement("UserAgent", "Valtatia SMS Invoice Generator v1.0")))
  End Function

  ''' <summary>
  ''' Builds only the Request and InvoiceDetailRequestHeader part of an invoice; nothing here adds
  ''' orders or items under InvoiceDetailRequest. dtCheckout becomes invoiceDate using the same
  ''' timestamp pattern as CreateCXML. isTaxInLine is fixed to yes, which matches the per-line Tax
  ''' element that CreateInvoiceDetailItem emits.
  ''' </summary>
  Private Function CreateInvoiceRequest(strDeploymentMode As String, strInvoiceID As String, dtCheckout As DateTime) As XElement
    Return New XElement("Request", _
                        New XAttribute("deploymentMode", strDeploymentMode), _
                        New XElement("InvoiceDetailRequest", _
                                     New XElement("InvoiceDetailRequestHeader", _
                                                  New XAttribute("invoiceDate", dtCheckout.ToString("yyyy-MM-dd\THH:mm:ssK")), _
                                                  New XAttribute("invoiceID", strInvoiceID), _
                                                  New XElement("InvoiceDetailHeaderIndicator"), _
                                                  New XElement("InvoiceDetailLineIndicator", _
                                                               New XAttribute("isTaxInLine", "yes")))))
  End Function

  ''' <summary>
  ''' Builds the same Contact layout as CreateContact, wrapped in an InvoicePartner element. The
  ''' Name language attribute is named from xnNamespace plus "lang", so passing XNamespace.Xml gives
  ''' xml:lang="en" and passing XNamespace.None gives a plain lang attribute.
  ''' </summary>
  Private Function CreateInvoicePartner(strRole As String, strAddressID As String, strName As String, strStreet As String, strCity As String, _
                                        strState As String, strPostalCode As String, strCountry As String, strIsoCountryCode As String,
                                        xnNamespace As XNamespace) As XElement
    Return New XElement("InvoicePartner", _
                        New XElement("Contact", _
                                     New XAttribute("role", strRole), _
                                     New XAttribute("addressID", strAddressID), _
                                     New XElement("Name", strName, New XAttribute(xnNamespace + "lang", "en")), _
                                     CreatePostalAddress(strStreet, strCity, strState, strPostalCode, strCountry, strIsoCountryCode)))

  End Function

  ''' <summary>
  ''' Same Contact layout as CreateInvoicePartner without the wrapper. role and addressID are
  ''' written as given, and the address comes from CreatePostalAddress.
  ''' </summary>
  Private Function CreateContact(strRole As String, strAddressID As String, strName As String, strStreet As String, strCity As String, _
                                        strState As String, strPostalCode As String, strCountry As String, strIsoCountryCode As String,
                                        xnNamespace As XNamespace) As XElement
    Return New XElement("Contact", _
                        New XAttribute("role", strRole), _
                        New XAttribute("addressID", strAddressID), _
                        New XElement("Name", strName, New XAttribute(xnNamespace + "lang", "en")), _
                        CreatePostalAddress(strStreet, strCity, strState, strPostalCode, strCountry, strIsoCountryCode))

  End Function

  ''' <summary>
  ''' strType becomes the name of the wrapper element, so "Phone" gives Phone/TelephoneNumber/...; a
  ''' value that is not a valid XML name makes the XElement constructor throw. strCountryCode is the
  ''' CountryCode text and the ISO code is its attribute, for example text 61 with isoCountryCode
  ''' AU.
  ''' </summary>
  Private Function CreateTelephoneNumber(strType As String, strCountryCode As String, strAreaOrCityCode As String, strNumber As String, strIsoCountryCode As String) As XElement
    Return New XElement(strType, _
                        New XElement("TelephoneNumber", _
                                     New XElement("CountryCode", strCountryCode, New XAttribute("isoCountryCode", strIsoCountryCode)), _
                                     New XElement("AreaOrCityCode", strAreaOrCityCode), _
                                     New XElement("Number", strNumber)))
  End Function

  ''' <summary>
  ''' Writes a single Street element, so a caller with several street lines must join them first.
  ''' Country holds the country name as text and the ISO code as an attribute, for example Australia
  ''' and AU. A Nothing argument produces an empty element rather than an error.
  ''' </summary>
  Private Function CreatePostalAddress(strStreet As String, strCity As String, strState As String, strPostalCode As String, strCountry As String, strIsoCountryCode As String) As XElement
    Return New XElement("PostalAddress", _
                        New XElement("Street", strStreet), _
                        New XElement("City", strCity), _
                        New XElement("State", strState), _
                        New XElement("PostalCode", strPostalCode), _
                        New XElement("Country", strCountry, New XAttribute("isoCountryCode", strIsoCountryCode)))
  End Function

  ''' <summary>
  ''' Links an invoice to its order by writing strOrderID into a payloadID attribute. That attribute
  ''' corresponds to the PayloadID column GetHeaderTable reads from an order, not to its OrderID
  ''' column.
  ''' </summary>
  Private Function CreateInvoiceDetailOrder(strOrderID As String) As XElement
    Return New XElement("InvoiceDetailOrder", _
                        New XElement("InvoiceDetailOrderInfo", _
                                     New XElement("OrderReference", _
                                                  New XElement("DocumentReference", New XAttribute("payloadID", strOrderID)))))
  End Function

  ''' <summary>
  ''' Builds one invoice line. Every amount is a string written as given, so number formatting such
  ''' as 12.50 is left to the caller, and one currency applies to UnitPrice, SubtotalAmount, tax and
  ''' GrossAmount. The Tax child is always zero GST with category "gst free" and an empty
  ''' TaxLocation, whatever the amounts. strInvoiceLineNumber numbers the invoice line, and
  ''' strLineNumber goes into the order-line reference.
  ''' </summary>
  Private Function CreateInvoiceDetailItem(strQuantity As String, strInvoiceLineNumber As String, strUnitOfMeasure As String, strCurrency As String, strUnitPrice As String, _
                                           strLineNumber As String, strSupplierPartID As String, strDescription As String, strSubtotalAmount As String, strGrossAmount As String, xnNamespace As XNamespace) As XElement
    Return New XElement("InvoiceDetailItem", _
                        New XAttribute("quantity", strQuantity), _
                        New XAttribute("invoiceLineNumber", strInvoiceLineNumber), _
                        New XElement("UnitOfMeasure", strUnitOfMeasure), _
                        New XElement("UnitPrice", New XElement("Money", strUnitPrice, New XAttribute("currency", strCurrency))), _
                        New XElement("InvoiceDetailItemReference", _
                                     New XAttribute("lineNumber", strLineNumber), _
                                     New XElement("ItemID", _
                                                  New XElement("SupplierPartID", strSupplierPartID)), _
                                     New XElement("Description", strDescription, New XAttribute(xnNamespace + "lang", "en"))), _
                       New XElement("SubtotalAmount", New XElement("Money", strSubtotalAmount, New XAttribute("currency", strCurrency))), _
                       CreateTax(strCurrency, "GST", "0", "gst free", "tax", "0", "0", "", xnNamespace), _
                       New XElement("GrossAmount", New XElement("Money", strGrossAmount, New XAttribute("currency", strCurrency))))

  End Function

  ''' <summary>
  ''' Builds the summary from the strings passed in: SubtotalAmount, a zero GST Tax like the
  ''' per-line one, NetAmount and DueAmount, all in strCurrency. No totals are computed here, so the
  ''' values must already agree with the lines; for example, two lines of 10.00 with no other
  ''' charges need 20.00 for subtotal, net and due.
  ''' </summary>
  Private Function CreateInvoiceDetailSummary(strSubTotal As String, strSpecialHandlingAmount As String, strhippingAmount As String, strNetAmount As String, strDueAmount As String, _
                                              strCurrency As String, xnNamespace As XNamespace) As XElement
    Return New XElement("InvoiceDetailSummary", _
                        New XElement("SubtotalAmount", New XElement("Money", strSubTotal, New XAttribute("currency", strCurrency))), _
                        CreateTax(strCurrency, "GST", "0", "gst free", "tax", "0", "0", "", xnNamespace), _
                        New XElement("NetAmount", New XElement("Money", strNetAmount, New XAttribute("currency", strCurrency))), _
                        New XElement("DueAmount", New XElement("Money", strDueAmount, New XAttribute("currency", strCurrency))))
  End Function

  ''' <summary>
  ''' Builds a Tax element whose Money and TaxDetail/TaxAmount both come from strTaxAmount, so the
  ''' two always match. Rates and amounts are written as given; passing "0" for the percentage and
  ''' both amounts gives the zero-tax block the invoice builders use.
  ''' </summary>
  Private Function CreateTax(strCurrency As String, strDescription As String, strTaxPercentage As String, strCategory As String, strPurpose As String, _
                             strTaxableAmount As String, strTaxAmount As String, strTaxLocation As String, xnNamespace As XNamespace) As XElement
    Return New XElement("Tax", _
                         New XElement("Money", strTaxAmount, New XAttribute("currency", strCurrency)), _
                         New XElement("Description", strDescription, New XAttribute(xnNamespace + "lang", "en")), _
                         New XElement("TaxDetail", _
                                      New XAttribute("percentageRate", strTaxPercentage), _
                                      New XAttribute("category", strCategory), _
                                      New XAttribute("purpose", strPurpose), _
                                      New XElement("TaxableAmount", New XElement("Money", strTaxableAmount, New XAttribute("currency", strCurrency))), _
                                      New XElement("TaxAmount", New XElement("Money", strTaxAmount, New XAttribute("currency", strCurrency))), _
                                      New XElement("TaxLocation", strTaxLocation, New XAttribute(xnNamespace + "lang", "en"))))
  End Function

  ''' <summary>
  ''' Builds the DataSet for one parsed order, adding tables in a fixed order. File and Header come
  ''' first. OrderRequestHeader, ShipTo and BillTo follow only when their elements exist, and
  ''' ItemOut comes last. Table names come from element names, so ShipTo and BillTo do not clash. A
  ''' document without the full cXML/Header structure throws in GetHeaderTable before any later
  ''' table is read.
  ''' </summary>
  Private Function ToDataSet(xDocument As XDocument, strPath As String, blnDefaultDeliveryDate As Boolean) As DataSet
    Dim dsSet As New DataSet
    Dim xeElement As XElement
    Dim xesElements As IEnumerable(Of XElement)
    ' Fallback used for default delivery dates when the order has no OrderRequestHeader.
    Dim dtOrderDate As Date = Date.Now

    'File
    dsSet.Tables.Add(GetFileDetails(strPath))

    'Header Table
    dsSet.Tables.Add(GetHeaderTable(xDocument))

    'OrderRequestHeader Table
    xeElement = xDocument.XPathSelectElement("cXML/Request/OrderRequest/OrderRequestHeader")
    If xeElement IsNot Nothing Then
      dsSet.Tables.Add(GetOrderRequestHeaderTable(xeElement))
      ' Reads the order date back from the row just added, after the cell was converted to
      ' DateTime. Column lookup by name ignores case when there is no exact match, so "orderDate"
      ' finds the OrderDate column.
      dtOrderDate = CDate(dsSet.Tables("OrderRequestHeader").Rows(0).Item("orderDate"))
    End If

    'Ship-To Address
    xeElement = xDocument.XPathSelectElement("cXML/Request/OrderRequest/OrderRequestHeader/ShipTo")
    If xeElement IsNot Nothing Then
      dsSet.Tables.Add(GetAddressTable(xeElement))
    End If

    'Bill-To Address
    xeElement = xDocument.XPathSelectElement("cXML/Request/OrderRequest/OrderRequestHeader/BillTo")
    If xeElement IsNot Nothing Then
      dsSet.Tables.Add(GetAddressTable(xeElement))
    End If

    'ItemOut Table
    xesElements = xDocument.XPathSelectElements("cXML/Request/OrderRequest/ItemOut")
    ' XPathSelectElements returns an empty sequence rather than Nothing, so when there is no
    ' ItemOut an ItemOut table with no rows is still added.
    If xesElements IsNot Nothing Then
      dsSet.Tables.Add(GetItemOutTable(xesElements, dtOrderDate, blnDefaultDeliveryDate))
    End If

    Return dsSet
  End Function

  ''' <summary>
  ''' One-row table recording where the order came from; Filename is the last path segment, so
  ''' orders\po1.xml gives po1.xml.
  ''' </summary>
  Private Function GetFileDetails(strPath As String) As DataTable
    'Create table schema
    Dim dtTable As New DataTable("File")
    dtTable.Columns.Add("Path", GetType(System.String))
    dtTable.Columns.Add("Filename", GetType(System.String))
    Dim drRow As DataRow = dtTable.NewRow

    'Load Data
    drRow("Path") = strPath
    drRow("Filename") = Path.GetFileName(strPath)
    dtTable.Rows.Add(drRow)

    Return dtTable
  End Function

  ''' <summary>
  ''' One-row table of the envelope fields. Every lookup here is mandatory: a missing attribute or
  ''' element yields Nothing, and the .Value access then throws NullReferenceException. A document
  ''' without complete From, To and Sender credentials therefore cannot be loaded.
  ''' </summary>
  Private Function GetHeaderTable(xDocument As XDocument) As DataTable
    'Create table schema
    Dim dtTable As New DataTable("Header")
    dtTable.Columns.Add("PayloadID", GetType(System.String))
    dtTable.Columns.Add("Timestamp", GetType(System.DateTime))
    dtTable.Columns.Add("FromDomain", GetType(System.String))
    dtTable.Columns.Add("FromIdentity", GetType(System.String))
    dtTable.Columns.Add("ToDomain", GetType(System.String))
    dtTable.Columns.Add("ToIdentity", GetType(System.String))
    dtTable.Columns.Add("SenderDomain", GetType(System.String))
    dtTable.Columns.Add("SenderIdentity", GetType(System.String))
    dtTable.Columns.Add("SharedSecret", GetType(System.String))
    Dim drRow As DataRow = dtTable.NewRow

    'Load Data
    drRow("PayloadID") = xDocument.Element("cXML").Attribute("payloadID").Value
    ' The timestamp text is converted to the DateTime column type when assigned, and a value that
    ' cannot be read as a date throws.
    drRow("Timestamp") = xDocument.Element("cXML").Attribute("timestamp").Value
    drRow("FromDomain") = xDocument.XPathSelectElement("cXML/Header/From/Credential").Attribute("domain").Value
    drRow("FromIdentity") = xDocument.XPathSelectElement("cXML/Header/From/Credential/Identity").Value
    drRow("ToDomain") = xDocument.XPathSelectElement("cXML/Header/To/Credential").Attribute("domain").Value
    drRow("ToIdentity") = xDocument.XPathSelectElement("cXML/Header/To/Credential/Identity").Value
    drRow("SenderDomain") = xDocument.XPathSelectElement("cXML/Header/Sender/Credential").Attribute("domain").Value
    drRow("SenderIdentity") = xDocument.XPathSelectElement("cXML/Header/Sender/Credential/Identity").Value
    drRow("SharedSecret") = xDocument.XPathSelectElement("cXML/Header/Sender/Credential/SharedSecret").Value
    dtTable.Rows.Add(drRow)

    Return dtTable
  End Function

  ''' <summary>
  ''' One-row table for OrderRequestHeader, named after that element. Every fixed column path is
  ''' required and throws if absent. Total and ShippingAmount are Decimal columns, so text such as
  ''' 125.50 is converted when assigned and non-numeric text throws.
  ''' </summary>
  Private Function GetOrderRequestHeaderTable(xeElement As XElement) As DataTable
    'Create table schema
    Dim dtTable As New DataTable(xeElement.Name.LocalName)
    dtTable.Columns.Add("OrderID", GetType(System.String))
    dtTable.Columns.Add("OrderDate", GetType(System.DateTime))
    dtTable.Columns.Add("Currency", GetType(System.String))
    dtTable.Columns.Add("Total", GetType(System.Decimal))
    dtTable.Columns.Add("ShippingCurrency", GetType(System.String))
    dtTable.Columns.Add("ShippingAmount", GetType(System.Decimal))
    dtTable.Columns.Add("ShippingDescription", GetType(System.String))
    dtTable.Columns.Add("ContactName", GetType(System.String))
    dtTable.Columns.Add("ContactEmail", GetType(System.String))
    Dim drRow As DataRow = dtTable.NewRow

    'Load Data
    drRow("OrderID") = xeElement.Attribute("orderID").Value
    drRow("OrderDate") = xeElement.Attribute("orderDate").Value
    drRow("Currency") = xeElement.XPathSelectElement("./Total/Money").Attribute("currency").Value
    drRow("Total") = xeElement.XPathSelectElement("./Total/Money").Value
    drRow("ShippingCurrency") = xeElement.XPathSelectElement("./Shipping/Money").Attribute("currency").Value
    drRow("ShippingAmount") = xeElement.XPathSelectElement("./Shipping/Money").Value
    drRow("ShippingDescription") = xeElement.XPathSelectElement("./Shipping/Description").Value
    drRow("ContactName") = xeElement.XPathSelectElement("./Contact/Name").Value
    drRow("ContactEmail") = xeElement.XPathSelectElement("./Contact/Email").Value

    ' Each Extrinsic child becomes an extra String column named by the value of its first
    ' attribute, so Extrinsic name="CostCenter" with text 4100 adds a CostCenter column holding
    ' 4100. Blank names are skipped, and a repeated name overwrites the earlier value. A name that
    ' matches a fixed column, such as Total, writes into that column instead of adding one. An
    ' Extrinsic with no attribute makes FirstAttribute Nothing and throws.
    For Each xeExtrinsic As XElement In xeElement.XPathSelectElements("./Extrinsic")
      'Add column if not existing
      If Not String.IsNullOrWhiteSpace(xeExtrinsic.FirstAttribute.Value) Then
        If Not dtTable.Columns.Contains(xeExtrinsic.FirstAttribute.Value) Then
          dtTable.Columns.Add(xeExtrinsic.FirstAttribute.Value, GetType(System.String))
        End If
        drRow(xeExtrinsic.FirstAttribute.Value) = xeExtrinsic.Value
      End If
    Next

    dtTable.Rows.Add(drRow)

    Return dtTable
  End Function

  ''' <summary>
  ''' One-row table for a ShipTo or BillTo element, named after it. Every path is required,
  ''' including DeliverTo and the Email element with its name attribute, so an address without an
  ''' email throws. Street joins all Street lines through GetElementsValue, while every other field
  ''' takes only the first match.
  ''' </summary>
  Private Function GetAddressTable(xeElement As XElement) As DataTable
    'Create table schema
    Dim dtTable As New DataTable(xeElement.Name.LocalName)
    dtTable.Columns.Add("AddressID", GetType(System.String))
    dtTable.Columns.Add("Name", GetType(System.String))
    dtTable.Columns.Add("DeliverTo", GetType(System.String))
    dtTable.Columns.Add("Street", GetType(System.String))
    dtTable.Columns.Add("City", GetType(System.String))
    dtTable.Columns.Add("State", GetType(System.String))
    dtTable.Columns.Add("Postcode", GetType(System.String))
    dtTable.Columns.Add("Country", GetType(System.String))
    dtTable.Columns.Add("IsoCountryCode", GetType(System.String))
    dtTable.Columns.Add("EmailName", GetType(System.String))
    dtTable.Columns.Add("Email", GetType(System.String))
    Dim drRow As DataRow = dtTable.NewRow

    'Load Data
    drRow("AddressID") = xeElement.XPathSelectElement("./Address").Attribute("addressID").Value
    drRow("Name") = xeElement.XPathSelectElement("./Address/Name").Value
    drRow("DeliverTo") = xeElement.XPathSelectElement("./Address/PostalAddress/DeliverTo").Value
    drRow("Street") = GetElementsValue(xeElement.XPathSelectElements("./Address/PostalAddress/Street"))
    drRow("City") = xeElement.XPathSelectElement("./Address/PostalAddress/City").Value
    drRow("State") = xeElement.XPathSelectElement("./Address/PostalAddress/State").Value
    drRow("Postcode") = xeElement.XPathSelectElement("./Address/PostalAddress/PostalCode").Value
    drRow("Country") = xeElement.XPathSelectElement("./Address/PostalAddress/Country").Value
    drRow("IsoCountryCode") = xeElement.XPathSelectElement("./Address/PostalAddress/Country").Attribute("isoCountryCode").Value
    drRow("EmailName") = xeElement.XPathSelectElement("./Address/Email").Attribute("name").Value
    drRow("Email") = xeElement.XPathSelectElement("./Address/Email").Value
    dtTable.Rows.Add(drRow)

    Return dtTable
  End Function

  ''' <summary>
  ''' One row per ItemOut, in document order. ItemDetail/UnitPrice, Classification and
  ''' Distribution/Charge/Money are required for every item. All rows share the table's columns, so
  ''' an extrinsic column added by a later item leaves earlier rows DBNull in that column.
  ''' </summary>
  Private Function GetItemOutTable(ieElements As IEnumerable(Of XElement), dtOrderDate As DateTime, blnDefaultDeliveryDate As Boolean) As DataTable
    'Create table schema
    Dim dtTable As New DataTable("ItemOut")
    dtTable.Columns.Add("ItemID", GetType(System.String))
    dtTable.Columns.Add("LineNumber", GetType(System.String))
    dtTable.Columns.Add("Quantity", GetType(System.Decimal))
    dtTable.Columns.Add("RequestedDeliveryDate", GetType(System.DateTime))
    dtTable.Columns.Add("UnitPrice", GetType(System.Decimal))
    dtTable.Columns.Add("Description", GetType(System.String))
    dtTable.Columns.Add("UnitOfMeasure", GetType(System.String))
    dtTable.Columns.Add("ClassificationDomain", GetType(System.String))
    dtTable.Columns.Add("Classification", GetType(System.String))
    dtTable.Columns.Add("ChargeCurrency", GetType(System.String))
    dtTable.Columns.Add("Charge", GetType(System.Decimal))
    Dim drRow As DataRow

    'For Each row
    For Each xeElement As XElement In ieElements
      'Create Row
      drRow = dtTable.NewRow

      'Load Data
      drRow("ItemID") = xeElement.XPathSelectElement("./ItemID/SupplierPartID").Value
      drRow("LineNumber") = xeElement.Attribute("lineNumber").Value
      drRow("Quantity") = xeElement.Attribute("quantity").Value
      ' When requestedDeliveryDate is missing and blnDefaultDeliveryDate is True, the row gets the
      ' order date plus one day; an order at 09:30 gives 09:30 the next day. When the flag is
      ' False the cell stays DBNull.
      If xeElement.Attribute("requestedDeliveryDate") Is Nothing Then
        If blnDefaultDeliveryDate = True Then drRow("RequestedDeliveryDate") = dtOrderDate.AddDays(1)
      Else
        ' The attribute text is converted to DateTime when assigned, and a value that cannot be
        ' read as a date throws.
        drRow("RequestedDeliveryDate") = xeElement.Attribute("requestedDeliveryDate").Value
      End If

      drRow("UnitPrice") = xeElement.XPathSelectElement("./ItemDetail/UnitPrice/Money").Value
      drRow("Description") = xeElement.XPathSelectElement("./ItemDetail/Description").Value
      drRow("UnitOfMeasure") = xeElement.XPathSelectElement("./ItemDetail/UnitOfMeasure").Value
      drRow("ClassificationDomain") = xeElement.XPathSelectElement("./ItemDetail/Classification").Attribute("domain").Value
      drRow("Classification") = xeElement.XPathSelectElement("./ItemDetail/Classification").Value

      ' Extrinsics follow the same rule as in the order header, but the column is added to the
      ' table shared by all rows.
      For Each xeExtrinsic As XElement In xeElement.XPathSelectElements("./Extrinsic")
        'Add column if not existing
        If Not String.IsNullOrWhiteSpace(xeExtrinsic.FirstAttribute.Value) Then
          If Not dtTable.Columns.Contains(xeExtrinsic.FirstAttribute.Value) Then
            dtTable.Columns.Add(xeExtrinsic.FirstAttribute.Value, GetType(System.String))
          End If
          drRow(xeExtrinsic.FirstAttribute.Value) = xeExtrinsic.Value
        End If
      Next

      drRow("ChargeCurrency") = xeElement.XPathSelectElement("./Distribution/Charge/Money").Attribute("currency").Value
      drRow("Charge") = xeElement.XPathSelectElement("./Distribution/Charge/Money").Value

      'Add row
      dtTable.Rows.Add(drRow)
    Next

    Return dtTable
  End Function

  ''' <summary>
  ''' Joins the text of each element with CRLF between them, so Street lines "Unit 4" and "12 High
  ''' St" give "Unit 4" CRLF "12 High St". One element gives its text alone, and none gives an empty
  ''' string.
  ''' </summary>
  Private Function GetElementsValue(ieElements As IEnumerable(Of XElement)) As String
    'Create ListOfValue
    Dim lstValues As New List(Of String)

    'For each element
    For Each xeElement As XElement In ieElements
      'Add to list
      lstValues.Add(xeElement.Value)
    Next

    'Join and return
    Return String.Join(vbCrLf, lstValues)
  End Function

  ''' <summary>
  ''' Parses a cXML string. With XmlResolver set to Nothing and DtdProcessing set to Ignore, the
  ''' DOCTYPE that cXML documents carry is skipped, and the DTD is neither fetched nor validated
  ''' against. Malformed XML makes Load throw XmlException.
  ''' </summary>
  Private Function ProcessXML(strCXML As String) As XDocument
    Dim stReader As New StringReader(strCXML)
    Dim xmlSettings As New XmlReaderSettings()
    Dim xDocument As XDocument = New XDocument

    xmlSettings.XmlResolver = Nothing
    xmlSettings.DtdProcessing = Xml.DtdProcessing.Ignore

    ' Load reads the whole document into memory before the reader is disposed, so the returned
    ' XDocument does not depend on the reader.
    Using objXMLReader As XmlReader = XmlReader.Create(stReader, xmlSettings)
      xDocument = XDocument.Load(objXMLReader)
    End Using

    Return xDocument
  End Function

  ''' <summary>
  ''' Checks the Sender credential of an incoming cXML string. Despite their names,
  ''' strSharedSecretSupplied holds the Identity text and strIdentitySupplied holds the SharedSecret
  ''' text. The comparison is therefore Identity against strIdentity and SharedSecret against
  ''' strSharedSecret, both ordinal and case-sensitive. A document that lacks either element throws
  ''' instead of returning False.
  ''' </summary>
  Public Function AuthenticateCXML(strXML As String, strIdentity As String, strSharedSecret As String) As Boolean
    Dim xDoc As XDocument = ProcessXML(strXML)
    Dim strSharedSecretSupplied As String = xDoc.XPathSelectElement("cXML/Header/Sender/Credential/Identity").Value()
    Dim strIdentitySupplied As String = xDoc.XPathSelectElement("cXML/Header/Sender/Credential/SharedSecret").Value()

    If strSharedSecretSupplied.Equals(strIdentity) And strIdentitySupplied.Equals(strSharedSecret) Then
      Return True
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Sends strData as a UTF-8 XML body with POST and returns the response body as text; Nothing
  ''' sends an empty body. ContentLength is set from the byte count before the request stream is
  ''' opened. Timeout is 10000 ms, 10 seconds, for GetRequestStream and GetResponse. A non-success
  ''' HTTP status makes GetResponse throw WebException, which the Catch passes on to the caller.
  ''' </summary>
  Private Function Post(ByVal strBaseUri As String, Optional ByVal strData As String = Nothing) As String
    Try
      Dim uri As New Uri(strBaseUri)
      Dim bytes As Byte() = Encoding.UTF8.GetBytes(If(strData, String.Empty))
      Dim request As HttpWebRequest = CType(WebRequest.Create(uri), HttpWebRequest)

      ' Lets the server compress the reply with gzip or deflate; the reader below receives the
      ' already decompressed text.
      request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
      request.ContentLength = bytes.Length
      request.ContentType = "application/xml"
      request.Method = "POST"
      request.Timeout = 10000

      Using reqStream As System.IO.Stream = request.GetRequestStream()
        reqStream.Write(bytes, 0, bytes.Length)
      End Using

      Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
        Using resStream As IO.Stream = response.GetResponseStream()
          Using oStreamReader As New IO.StreamReader(resStream)
            Return oStreamReader.ReadToEnd()
          End Using
        End Using
      End Using

    Catch ex As Exception
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' Writes strData as UTF-8 bytes to a file under XMLFilePath and returns the full path;
  ''' File.Create replaces any existing file of the same name.
  ''' </summary>
  Public Function WriteCXMLFile(strFilename As String, strData As String) As String
    Dim strPath As String = IO.Path.Combine(XMLFilePath, strFilename)
    Using fs As IO.FileStream = IO.File.Create(strPath)
      Dim info As Byte() = New UTF8Encoding(True).GetBytes(strData)
      fs.Write(info, 0, info.Length)
      fs.Close()
    End Using
    Return strPath
  End Function

  ''' <summary>
  ''' Saves through XDocument.Save, which writes the document's declaration and indents the output;
  ''' an existing file is replaced.
  ''' </summary>
  Public Function WriteCXMLFile(strFilename As String, xDocument As XDocument) As String
    Dim strPath As String = IO.Path.Combine(XMLFilePath, strFilename)
    xDocument.Save(strPath)
    Return strPath
  End Function

  ''' <summary>
  ''' Same as the string overload of WriteCXMLFile, but writes into ErrorLogPath.
  ''' </summary>
  Public Function WriteErrorXMLFile(strFilename As String, strData As String) As String
    Dim strPath As String = IO.Path.Combine(ErrorLogPath, strFilename)
    Using fs As IO.FileStream = IO.File.Create(strPath)
      Dim info As Byte() = New UTF8Encoding(True).GetBytes(strData)
      fs.Write(info, 0, info.Length)
      fs.Close()
    End Using
    Return strPath
  End Function

  ''' <summary>
  ''' Same as the XDocument overload of WriteCXMLFile, but writes into ErrorLogPath.
  ''' </summary>
  Public Function WriteErrorXMLFile(strFilename As String, xDocument As XDocument) As String
    Dim strPath As String = IO.Path.Combine(ErrorLogPath, strFilename)
    xDocument.Save(strPath)
    Return strPath
  End Function

  ''' <summary>
  ''' Turns the document into a string. The declaration is first reset to version 1.0 and utf-8,
  ''' which also changes the caller's document. UTF8StringWriter reports UTF-8, so the declaration
  ''' says utf-8; a plain StringWriter would make Save write encoding="utf-16".
  ''' </summary>
  Private Function XMLToString(xDocument As XDocument, eEncoding As System.Text.Encoding) As String
    Dim strXML As String

    ' ensure encoding
    xDocument.Declaration = New XDeclaration("1.0", "utf-8", Nothing)

    Using oStringWriter As New UTF8StringWriter()
      xDocument.Save(oStringWriter, SaveOptions.None)
      strXML = oStringWriter.ToString()
    End Using

    Return strXML
  End Function

  ''' <summary>
  ''' Adds a one-row address table to an existing DataSet, using the GetAddressTable layout without
  ''' DeliverTo and the email columns; columns added without a type are String. A table name already
  ''' in dsSet makes Tables.Add throw DuplicateNameException, so each call needs a distinct
  ''' strTableName.
  ''' </summary>
  Public Sub AddTableContact(dsSet As DataSet, strTableName As String, strAddressID As String, strRemitToName As String,
                              strRemitToStreet As String, strRemitToCity As String, strRemitToState As String,
                             strRemitToPostalCode As String, strRemitToCountry As String, strIsoCountry As String)
    Dim dtTable As New DataTable(strTableName)
    dtTable.Columns.Add("AddressID")
    dtTable.Columns.Add("Name")
    dtTable.Columns.Add("Street")
    dtTable.Columns.Add("City")
    dtTable.Columns.Add("State")
    dtTable.Columns.Add("Postcode")
    dtTable.Columns.Add("Country")
    dtTable.Columns.Add("IsoCountryCode")
    Dim drRow As DataRow = dtTable.NewRow
    drRow("AddressID") = strAddressID
    drRow("Name") = strRemitToName
    drRow("Street") = strRemitToStreet
    drRow("City") = strRemitToCity
    drRow("State") = strRemitToState
    drRow("Postcode") = strRemitToPostalCode
    drRow("Country") = strRemitToCountry
    drRow("IsoCountryCode") = strIsoCountry
    dtTable.Rows.Add(drRow)
    dsSet.Tables.Add(dtTable)
  End Sub

#End Region

#Region "<<< Class >>>"

  ''' <summary>
  ''' StringWriter whose Encoding property reports UTF-8, so XDocument.Save writes utf-8 in the
  ''' declaration while the text is still held as a .NET string.
  ''' </summary>
  Private Class UTF8StringWriter
    Inherits StringWriter
    Public Overrides ReadOnly Property Encoding As Encoding
      Get
        Return System.Text.Encoding.UTF8
      End Get
    End Property
  End Class

#End Region

End Class
