Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json

''' <summary>A loopback replacement of the TeltaBex API for the tests: serves the records a test hands it, filtered by
''' the query the client sends (dates, barcode, product, ownership), to callers that send its API key.</summary>
Public Class TeltaBexStandIn
    Implements IDisposable
    Public Const ApiKey As String = "teltabex-test-key"
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property Cartons As New List(Of JDCarton)
    Public ReadOnly Property Products As New List(Of JDProduct)
    Public ReadOnly Property Lots As New List(Of JDLot)
    Public ReadOnly Property Orders As New List(Of JDOrder)
    Private ReadOnly m_hlListener As New HttpListener()

    Public Sub New()
        Dim tlPort As New TcpListener(IPAddress.Loopback, 0)
        tlPort.Start()
        Port = CType(tlPort.LocalEndpoint, IPEndPoint).Port
        tlPort.Stop()
        m_hlListener.Prefixes.Add($"http://127.0.0.1:{Port}/api/")
        m_hlListener.Start()
        Call New Threading.Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    ''' <summary>The task parameters that point a TeltaBex task at this server.</summary>
    Public Function Params(ParamArray arrOthers As String()) As String()
        Return {"TeltaBexHost=127.0.0.1", "TeltaBexPort=" & Port, "TeltaBexApiKey=" & ApiKey}.Concat(arrOthers).ToArray()
    End Function

    Private Shared Function InRange(dValue As Date?, dFrom As Date?, dTo As Date?) As Boolean
        Return dValue.HasValue AndAlso (Not dFrom.HasValue OrElse dValue.Value.Date >= dFrom.Value.Date) AndAlso (Not dTo.HasValue OrElse dValue.Value.Date <= dTo.Value.Date)
    End Function

    Private Sub Serve()
        While m_hlListener.IsListening
            Dim hlcContext As HttpListenerContext
            Try
                hlcContext = m_hlListener.GetContext()
            Catch ex As HttpListenerException
                Return
            End Try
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
            hlcContext.Response.StatusCode = If(hlcContext.Request.Headers("ApiKey") <> ApiKey, 401, If(oResult Is Nothing, 404, 200))
            Dim abytBody = Text.Encoding.UTF8.GetBytes(If(hlcContext.Response.StatusCode = 200, JsonConvert.SerializeObject(oResult), "{}"))
            hlcContext.Response.OutputStream.Write(abytBody, 0, abytBody.Length)
            hlcContext.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_hlListener.Close()
    End Sub
End Class
