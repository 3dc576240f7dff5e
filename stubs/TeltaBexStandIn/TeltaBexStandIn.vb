' Stand-in for the TeltaBex API, a web service that can't be had: serves the lots with their bodies (the kills),
' cartons, product specifications and sales orders kept as JSON files in its data folder (or handed to it by a
' test), filtered by the query that Valtatia.TeltaBexLib's client sends, to callers that send its API key.
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json

Public Module Program

    Public Sub Main()
        Dim strFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("DataFolder"))
        Directory.CreateDirectory(strFolder)
        Dim tbsApi As New TeltaBexStandIn(ConfigurationManager.AppSettings("Host"), CInt(ConfigurationManager.AppSettings("Port")), ConfigurationManager.AppSettings("ApiKey"), strFolder)
        Console.WriteLine("TeltaBex stand-in listening on http://{0}:{1}/api/, serving {2}", ConfigurationManager.AppSettings("Host"), tbsApi.Port, strFolder)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module

''' <summary>Serves the records of its lists, filtered by the query the client sends (dates, barcode, product,
''' ownership), to callers that send its API key; with a data folder, the lists are read from its files on each call.</summary>
Public Class TeltaBexStandIn
    Implements IDisposable
    ''' <summary>The key that a stand-in made by a test accepts.</summary>
    Public Const ApiKey As String = "teltabex-test-key"
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property Cartons As New List(Of JDCarton)
    Public ReadOnly Property Products As New List(Of JDProduct)
    Public ReadOnly Property Lots As New List(Of JDLot)
    Public ReadOnly Property Orders As New List(Of JDOrder)
    Private ReadOnly m_hlListener As New HttpListener()
    Private ReadOnly m_strApiKey As String
    Private ReadOnly m_strDataFolder As String

    ''' <summary>A stand-in on a free loopback port that serves what the test adds to its lists.</summary>
    Public Sub New()
        Me.New("127.0.0.1", 0, ApiKey, Nothing)
    End Sub

    ''' <summary>A stand-in on the port (a free one when 0) that serves the files of the data folder, when one is given.</summary>
    Public Sub New(strHost As String, intPort As Integer, strApiKey As String, strDataFolder As String)
        If intPort = 0 Then
            Dim tlPort As New TcpListener(IPAddress.Loopback, 0)
            tlPort.Start()
            intPort = CType(tlPort.LocalEndpoint, IPEndPoint).Port
            tlPort.Stop()
        End If
        Port = intPort
        m_strApiKey = strApiKey
        m_strDataFolder = strDataFolder
        m_hlListener.Prefixes.Add($"http://{strHost}:{Port}/api/")
        m_hlListener.Start()
        Call New Threading.Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    ''' <summary>The task parameters that point a TeltaBex task at this server.</summary>
    Public Function Params(ParamArray arrOthers As String()) As String()
        Return {"TeltaBexHost=127.0.0.1", "TeltaBexPort=" & Port, "TeltaBexApiKey=" & m_strApiKey}.Concat(arrOthers).ToArray()
    End Function

    Private Shared Function InRange(dValue As Date?, dFrom As Date?, dTo As Date?) As Boolean
        Return dValue.HasValue AndAlso (Not dFrom.HasValue OrElse dValue.Value.Date >= dFrom.Value.Date) AndAlso (Not dTo.HasValue OrElse dValue.Value.Date <= dTo.Value.Date)
    End Function

    ''' <summary>Fills the list again from the data folder's files whose names start with the kind, each a JSON array.</summary>
    Private Sub Reload(Of T)(lstRecords As List(Of T), strKind As String)
        lstRecords.Clear()
        For Each strFile In Directory.GetFiles(m_strDataFolder, strKind & "*.json").OrderBy(Function(f) f)
            lstRecords.AddRange(JsonConvert.DeserializeObject(Of List(Of T))(File.ReadAllText(strFile)))
        Next
    End Sub

    Private Sub Serve()
        While m_hlListener.IsListening
            Dim hlcContext As HttpListenerContext
            Try
                hlcContext = m_hlListener.GetContext()
            Catch ex As HttpListenerException
                Return
            End Try
            If m_strDataFolder IsNot Nothing Then
                Reload(Cartons, "cartons")
                Reload(Products, "products")
                Reload(Lots, "lots")
                Reload(Orders, "orders")
            End If
            Dim q = hlcContext.Request.QueryString
            Dim dFrom As Date? = If(q("from") Is Nothing, CType(Nothing, Date?), Date.Parse(q("from")))
            Dim dTo As Date? = If(q("to") Is Nothing, CType(Nothing, Date?), Date.Parse(q("to")))
            Dim oResult As Object = Nothing
            Select Case hlcContext.Request.Url.Segments.Last().ToLowerInvariant()
                Case "cartons" ' changed (produced or last moved) in the range; owned means not deleted
                    oResult = Cartons.Where(Function(c) (InRange(c.ProducedDate, dFrom, dTo) OrElse InRange(c.LastTransaction, dFrom, dTo)) AndAlso
                        (q("barcode") Is Nothing OrElse c.Barcode = q("barcode")) AndAlso
                        (q("owned") Is Nothing OrElse q("owned") = "Any" OrElse (q("owned") = "Owned") = Not c.IsDeleted.GetValueOrDefault())).ToList()
                Case "prodspecs"
                    oResult = Products.Where(Function(p) (q("productId") Is Nothing OrElse p.ProductID = q("productId")) AndAlso (q("gtin") Is Nothing OrElse p.GTIN = q("gtin"))).ToList()
                Case "lotbodies"
                    oResult = Lots.Where(Function(l) InRange(l.LotKillDate, dFrom, dTo)).ToList()
                Case "orders"
                    oResult = Orders.Where(Function(o) InRange(o.OrderCreatedDateTime, dFrom, dTo)).ToList()
            End Select
            hlcContext.Response.StatusCode = If(hlcContext.Request.Headers("ApiKey") <> m_strApiKey, 401, If(oResult Is Nothing, 404, 200))
            Console.WriteLine("{0} {1} -> {2}", hlcContext.Request.HttpMethod, hlcContext.Request.Url.PathAndQuery, hlcContext.Response.StatusCode)
            Dim abytBody = Text.Encoding.UTF8.GetBytes(If(hlcContext.Response.StatusCode = 200, JsonConvert.SerializeObject(oResult), "{}"))
            hlcContext.Response.OutputStream.Write(abytBody, 0, abytBody.Length)
            hlcContext.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_hlListener.Close()
    End Sub
End Class
