Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml

''' <summary>A loopback replacement of the HQ SOAP web service for this part's tests: it runs the queries it is
''' sent on the HQ databases (HQ_PCS and HQ_SMS) and takes the
''' orders it is sent, each kept in Requests.</summary>
Public Class HqWebService
    Private Const Ns As String = "http://tempuri.org//PCSWebServices"
    Public ReadOnly HqPcs As String = SiteDatabase("HQ_PCS", "PCS")
    Public ReadOnly HqSms As String = SiteDatabase("HQ_SMS", "SMS")
    Public ReadOnly Url As String
    Public ReadOnly Requests As New Concurrent.ConcurrentQueue(Of KeyValuePair(Of String, DataSet))
    Private m_intOrderID As Integer

    Public Sub New()
        Dim tlPort As New TcpListener(IPAddress.Loopback, 0)
        tlPort.Start()
        Url = "http://127.0.0.1:" & CType(tlPort.LocalEndpoint, IPEndPoint).Port & "/PCSWebServices.asmx"
        tlPort.Stop()
        Dim hlListener As New HttpListener()
        hlListener.Prefixes.Add(Url.Replace("PCSWebServices.asmx", ""))
        hlListener.Start()
        Call New Threading.Thread(Sub()
                                      Do
                                          Dim hlcContext = hlListener.GetContext()
                                          Threading.Tasks.Task.Run(Sub() Answer(hlcContext))
                                      Loop
                                  End Sub) With {.IsBackground = True}.Start()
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
                    Dim dsOrder = ReadDataSet(arrArgs(0))
                    Requests.Enqueue(New KeyValuePair(Of String, DataSet)(strOperation & " " & arrArgs(1).Value, dsOrder))
                    strResult = XmlConvert.ToString(dsOrder.Tables(0).Rows.Count > 0)
                Case "InsertNewOrderWithDate"
                    Dim dsOrder = ReadDataSet(arrArgs(0))
                    Requests.Enqueue(New KeyValuePair(Of String, DataSet)(strOperation & " " & arrArgs(1).Value, dsOrder))
                    Dim intID = Threading.Interlocked.Increment(m_intOrderID)
                    strResult = String.Format("<Success>{0}</Success><OrderID>{1}</OrderID><PONumber>HQ{1}</PONumber><OrderedDate>{2}</OrderedDate><DeliverDate>{3}</DeliverDate>",
                                              XmlConvert.ToString(dsOrder.Tables(0).Rows.Count > 0), intID, XmlConvert.ToString(Date.Now, XmlDateTimeSerializationMode.Unspecified), arrArgs(2).Value)
                Case Else
                    Throw New NotSupportedException(strOperation)
            End Select
            Respond(hlcContext, 200, String.Format("<{0}Response xmlns=""{1}""><{0}Result>{2}</{0}Result></{0}Response>", strOperation, Ns, strResult))
        Catch ex As Exception
            Respond(hlcContext, 500, "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & System.Security.SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>")
        End Try
    End Sub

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
