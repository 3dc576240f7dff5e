' Stand-in for TeltaBexWebService of the maker's Valtatia.TeltaBexLib: a client of the TeltaBex API, which it
' calls over HTTP at http://host:port/api/..., sending the API key in the "ApiKey" header and reading JSON lists.
Imports System.Net.Http
Imports Newtonsoft.Json

Public Class TeltaBexWebService

    ''' <summary>Which cartons a carton query returns: all, or only those the site owns or doesn't own.</summary>
    Public Enum Owned
        Any
        Owned
        NotOwned
    End Enum

    Private ReadOnly m_strBaseAddress As String
    Private ReadOnly m_strApiKey As String

    Public Sub New(strHost As String, intPort As Integer, strApiKey As String)
        m_strBaseAddress = $"http://{strHost}:{intPort}/api/"
        m_strApiKey = strApiKey
    End Sub

    Private Async Function GetListAsync(Of T)(strResource As String, ParamArray aQuery As (Name As String, Value As Object)()) As Task(Of List(Of T))
        Dim strQuery As String = String.Join("&", From q In aQuery Where q.Value IsNot Nothing
                                                  Select q.Name & "=" & Uri.EscapeDataString(If(TypeOf q.Value Is Date, CDate(q.Value).ToString("s"), q.Value.ToString)))
        Using hcClient As New HttpClient()
            Using hrmRequest As New HttpRequestMessage(HttpMethod.Get, m_strBaseAddress & strResource & If(strQuery = "", "", "?" & strQuery))
                hrmRequest.Headers.Add("ApiKey", m_strApiKey)
                Using hrmResponse As HttpResponseMessage = Await hcClient.SendAsync(hrmRequest)
                    Dim strBody As String = Await hrmResponse.Content.ReadAsStringAsync()
                    If Not hrmResponse.IsSuccessStatusCode Then Throw New HttpRequestException($"TeltaBex API {strResource} returned {CInt(hrmResponse.StatusCode)} {hrmResponse.ReasonPhrase}: {strBody}")
                    Return If(JsonConvert.DeserializeObject(Of List(Of T))(strBody), New List(Of T))
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Cartons changed between the two dates, optionally only one barcode and by ownership.</summary>
    Public Function QueryCartonsAsync(dFrom As Date, dTo As Date, blnUseActions As Boolean?, strBarcode As String, eOwned As Owned?) As Task(Of List(Of JDCarton))
        Return GetListAsync(Of JDCarton)("cartons", ("from", dFrom), ("to", dTo), ("useActions", blnUseActions), ("barcode", strBarcode), ("owned", eOwned))
    End Function

    ''' <summary>Product specifications, all of them when both filters are Nothing.</summary>
    Public Function QueryProdSpecsAsync(strProductID As String, strGTIN As String) As Task(Of List(Of JDProduct))
        Return GetListAsync(Of JDProduct)("prodspecs", ("productId", strProductID), ("gtin", strGTIN))
    End Function

    ''' <summary>Lots killed between the two dates, each with its bodies.</summary>
    Public Function QueryLotBodiesAsync(dFrom As Date, dTo As Date) As Task(Of List(Of JDLot))
        Return GetListAsync(Of JDLot)("lotbodies", ("from", dFrom), ("to", dTo))
    End Function

    ''' <summary>Sales orders created between the two dates, each with its lines.</summary>
    Public Function QueryOrdersAsync(dFrom As Date, dTo As Date) As Task(Of List(Of JDOrder))
        Return GetListAsync(Of JDOrder)("orders", ("from", dFrom), ("to", dTo))
    End Function

End Class
