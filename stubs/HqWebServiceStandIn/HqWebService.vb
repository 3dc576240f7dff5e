' Stand-in for HQ's PCS web service (the SOAP PCSWebServices.asmx that part 009's HQ tasks call through PCSWS),
' which can't be had: it runs the queries it is sent on HQ's PCS and SMS databases and takes the orders it is sent
' into HQ's SMS database, answering as the proxy expects.
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Xml

Public Module Program

    Public Sub Main()
        Dim strHqPcs = ConfigurationManager.ConnectionStrings("HQ_PCS").ConnectionString, strHqSms = ConfigurationManager.ConnectionStrings("HQ_SMS").ConnectionString
        Dim pcPlugins As New PcsServiceHost.PluginCatalog(PcsServiceHost.HostSettings.LoadPluginFolders())
        HqWebService.CreateSiteTables(strHqPcs, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("PcsSchema")), pcPlugins, True)
        HqWebService.CreateSiteTables(strHqSms, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("SmsSchema")), pcPlugins, False)
        Dim hwsService As New HqWebService(strHqPcs, strHqSms, ConfigurationManager.AppSettings("Prefix"))
        Console.WriteLine("HQ web service stand-in listening on " & hwsService.Url)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module

''' <summary>Answers GetDataSet2 and GetDataSetSMS with what the query gives on HQ's PCS or SMS database, and
''' InsertNewOrder and InsertNewOrderWithDate by adding the order for the company to HQ's SMS database.</summary>
Public Class HqWebService
    Private Const Ns As String = "http://tempuri.org//PCSWebServices"
    Public ReadOnly HqPcs As String
    Public ReadOnly HqSms As String
    Public ReadOnly Url As String

    ''' <summary>The service on the prefix, or on a free loopback port when it is Nothing.</summary>
    Public Sub New(strHqPcs As String, strHqSms As String, Optional strPrefix As String = Nothing)
        HqPcs = strHqPcs
        HqSms = strHqSms
        If strPrefix Is Nothing Then
            Dim tlPort As New TcpListener(IPAddress.Loopback, 0)
            tlPort.Start()
            strPrefix = "http://127.0.0.1:" & CType(tlPort.LocalEndpoint, IPEndPoint).Port & "/"
            tlPort.Stop()
        End If
        Url = strPrefix & "PCSWebServices.asmx"
        Dim hlListener As New HttpListener()
        hlListener.Prefixes.Add(strPrefix)
        hlListener.Start()
        Call New Threading.Thread(Sub()
                                      Do
                                          Dim hlcContext = hlListener.GetContext()
                                          Threading.Tasks.Task.Run(Sub() Answer(hlcContext))
                                      Loop
                                  End Sub) With {.IsBackground = True}.Start()
    End Sub

    ''' <summary>HQ is a site like the others: a database with the tables of the site's schema script (PCS.sql or SMS.sql) and those that
    ''' every loaded plug-in declares for it, as the PCS service applies them.</summary>
    Public Shared Sub CreateSiteTables(strConnection As String, strScriptPath As String, pcPlugins As PcsServiceHost.PluginCatalog, blnPcs As Boolean)
        CreateTables(strConnection, strScriptPath)
        For Each dssSource In pcPlugins.Assemblies.SelectMany(AddressOf PcsServiceHost.PluginCatalog.SchemaSources)
            PcsServiceHost.SchemaUpdater.Apply(strConnection, If(blnPcs, dssSource.GetPcsDatabaseSchemaXml(), dssSource.GetSmsDatabaseSchemaXml()))
        Next
    End Sub

    ''' <summary>Runs the CREATE statements of the schema script (statements apart by blank lines) on a database that holds no tables yet.</summary>
    Public Shared Sub CreateTables(strConnection As String, strScriptPath As String)
        Using scConnection As New SqlConnection(strConnection), scCount As New SqlCommand("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = 'public'", scConnection)
            scConnection.Open()
            If CInt(scCount.ExecuteScalar()) > 0 Then Return
            For Each strStatement In Regex.Split(Regex.Replace(File.ReadAllText(strScriptPath), "(?m)^--.*\n", ""), "\r?\n\s*\r?\n").Where(Function(s) s.TrimStart().StartsWith("CREATE"))
                Try
                    Using scCreate As New SqlCommand(strStatement, scConnection)
                        scCreate.ExecuteNonQuery()
                    End Using
                Catch ex As SqlException
                    ' The table exists.
                End Try
            Next
        End Using
    End Sub

    Private Sub Answer(hlcContext As HttpListenerContext)
        Dim xeCall As XElement = XElement.Load(hlcContext.Request.InputStream).Descendants().First(Function(x) x.Name.LocalName = "Body").Elements().First()
        Dim strOperation = xeCall.Name.LocalName
        Dim arrArgs = xeCall.Elements().ToArray()
        Dim strResult As String
        Try
            Select Case strOperation
                Case "GetDataSetSMS", "GetDataSet2"
                    Using scConnection As New SqlConnection(If(strOperation = "GetDataSetSMS", HqSms, HqPcs)), sdaAdapter As New SqlDataAdapter(arrArgs(0).Value, scConnection)
                        Dim dsResult As New DataSet("HQ")
                        sdaAdapter.Fill(dsResult)
                        strResult = DataSetXml(dsResult)
                    End Using
                Case "InsertNewOrder"
                    Dim dtOrder = ReadDataSet(arrArgs(0)).Tables(0)
                    InsertOrder(dtOrder, CLng(arrArgs(1).Value), Date.Today)
                    strResult = XmlConvert.ToString(dtOrder.Rows.Count > 0)
                Case "InsertNewOrderWithDate"
                    Dim dtOrder = ReadDataSet(arrArgs(0)).Tables(0)
                    Dim dDeliver = XmlConvert.ToDateTime(arrArgs(2).Value, XmlDateTimeSerializationMode.Unspecified)
                    Dim intID = InsertOrder(dtOrder, CLng(arrArgs(1).Value), dDeliver)
                    strResult = String.Format("<Success>{0}</Success><OrderID>{1}</OrderID><PONumber>HQ{1}</PONumber><OrderedDate>{2}</OrderedDate><DeliverDate>{3}</DeliverDate>",
                                              XmlConvert.ToString(dtOrder.Rows.Count > 0), intID, XmlConvert.ToString(Date.Now, XmlDateTimeSerializationMode.Unspecified), arrArgs(2).Value)
                Case Else
                    Throw New NotSupportedException(strOperation)
            End Select
            Respond(hlcContext, 200, String.Format("<{0}Response xmlns=""{1}""><{0}Result>{2}</{0}Result></{0}Response>", strOperation, Ns, strResult))
        Catch ex As Exception
            Respond(hlcContext, 500, "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & System.Security.SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>")
        End Try
        Console.WriteLine("{0} -> {1}", strOperation, hlcContext.Response.StatusCode)
    End Sub

    ''' <summary>Adds the order (PO number HQ and its ID) for the company to HQ's SMS database, one line per EAN and QTY row,
    ''' each for HQ's product of that EAN; returns its OrderID.</summary>
    Private Function InsertOrder(dtOrder As DataTable, lngCompanyID As Long, dCheckout As Date) As Integer
        Using scConnection As New SqlConnection(HqSms)
            scConnection.Open()
            Dim intID As Integer
            Using scOrder As New SqlCommand("INSERT INTO Orders (CompanyID, OrderedDate, OrderCheckoutDate) VALUES (@CompanyID, @OrderedDate, @CheckoutDate); SELECT CAST(SCOPE_IDENTITY() AS int)", scConnection)
                scOrder.Parameters.AddWithValue("@CompanyID", lngCompanyID)
                scOrder.Parameters.AddWithValue("@OrderedDate", Date.Now)
                scOrder.Parameters.AddWithValue("@CheckoutDate", dCheckout)
                intID = CInt(scOrder.ExecuteScalar())
            End Using
            Using scNumber As New SqlCommand("UPDATE Orders SET OrderNo = @OrderNo WHERE OrderID = @OrderID", scConnection)
                scNumber.Parameters.AddWithValue("@OrderNo", "HQ" & intID)
                scNumber.Parameters.AddWithValue("@OrderID", intID)
                scNumber.ExecuteNonQuery()
            End Using
            For Each drLine As DataRow In dtOrder.Rows
                Using scLine As New SqlCommand("INSERT INTO OrdersDetails (OrderID, ProductID, OrdersDetailEANCode, OrderItemQuantity) SELECT @OrderID, MIN(ProductID), @EANCode, @Quantity FROM Product WHERE ProductEANBarcode = @EAN", scConnection)
                    scLine.Parameters.AddWithValue("@OrderID", intID)
                    scLine.Parameters.AddWithValue("@EANCode", CStr(drLine("EAN")))
                    scLine.Parameters.AddWithValue("@Quantity", CDec(drLine("QTY")))
                    scLine.Parameters.AddWithValue("@EAN", CLng(drLine("EAN")))
                    scLine.ExecuteNonQuery()
                End Using
            Next
            Return intID
        End Using
    End Function

    Private Shared Function ReadDataSet(xeValue As XElement) As DataSet
        Dim dsData As New DataSet()
        dsData.ReadXmlSchema(xeValue.Elements().First(Function(x) x.Name.LocalName = "schema").CreateReader())
        dsData.ReadXml(xeValue.Elements().First(Function(x) x.Name.LocalName = "diffgram").CreateReader(), XmlReadMode.DiffGram)
        Return dsData
    End Function

    Private Shared Function DataSetXml(dsData As DataSet) As String
        Dim sbXml As New Text.StringBuilder()
        Dim xwsSettings As New XmlWriterSettings With {.OmitXmlDeclaration = True}
        Using xwSchema = XmlWriter.Create(sbXml, xwsSettings)
            dsData.WriteXmlSchema(xwSchema)
        End Using
        Using xwData = XmlWriter.Create(sbXml, xwsSettings)
            dsData.WriteXml(xwData, XmlWriteMode.DiffGram)
        End Using
        ' The data set's elements are in no namespace, inside the response's.
        Return sbXml.ToString().Replace("<HQ>", "<HQ xmlns="""">")
    End Function

    Private Shared Sub Respond(hlcContext As HttpListenerContext, intStatus As Integer, strBody As String)
        Dim arrBytes = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & strBody & "</soap:Body></soap:Envelope>")
        hlcContext.Response.StatusCode = intStatus
        hlcContext.Response.ContentType = "text/xml; charset=utf-8"
        hlcContext.Response.OutputStream.Write(arrBytes, 0, arrBytes.Length)
        hlcContext.Response.Close()
    End Sub
End Class
