' Stand-in for the Garrolor delivery web service: answers the service-days lookup and the delivery import
' that part 010 calls, checking the bearer key, and keeps each imported delivery as a JSON file.
Imports System.Configuration

Public Module Program

    Public Sub Main()
        Dim gsService As New GarrolorService(ConfigurationManager.AppSettings("ApiKey"), ConfigurationManager.AppSettings("ServiceDays"),
                                             Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("DeliveryFolder")))
        gsService.Serve(ConfigurationManager.AppSettings("Prefix"))
    End Sub

End Module

Public Class GarrolorService
    Private ReadOnly m_strApiKey As String
    Private ReadOnly m_lstServiceDays As List(Of DayOfWeek)
    Private ReadOnly m_strDeliveryFolder As String

    Public Sub New(strApiKey As String, strServiceDays As String, strDeliveryFolder As String)
        m_strApiKey = strApiKey
        m_lstServiceDays = strServiceDays.Split(","c).Select(Function(s) CType([Enum].Parse(GetType(DayOfWeek), s.Trim(), True), DayOfWeek)).ToList()
        m_strDeliveryFolder = strDeliveryFolder
    End Sub

    ''' <summary>Answers requests on the prefix until the process ends.</summary>
    Public Sub Serve(strPrefix As String)
        Dim hlListener As New HttpListener()
        hlListener.Prefixes.Add(strPrefix)
        hlListener.Start()
        Console.WriteLine("Garrolor stand-in listening on " & strPrefix)
        Do
            Dim hlcContext = hlListener.GetContext()
            Dim intStatus As Integer = 200
            Dim jtReply As JToken
            Try
                If hlcContext.Request.Headers("Authorization") <> "Bearer " & m_strApiKey Then
                    intStatus = 401
                    jtReply = ErrorReply("unauthorized", "The API key is not valid.")
                ElseIf hlcContext.Request.Url.AbsolutePath.TrimEnd("/"c).EndsWith("/api/serviceable/service-days") Then
                    jtReply = ServiceDays(hlcContext.Request.QueryString("postcode"), CInt(If(hlcContext.Request.QueryString("weeksToShow"), "1")), intStatus)
                ElseIf hlcContext.Request.HttpMethod = "POST" AndAlso hlcContext.Request.Url.AbsolutePath.EndsWith("/delivery/import") Then
                    Using srBody As New StreamReader(hlcContext.Request.InputStream)
                        jtReply = ImportDeliveries(JObject.Parse(srBody.ReadToEnd()))
                    End Using
                Else
                    intStatus = 404
                    jtReply = ErrorReply("not_found", "No such endpoint.")
                End If
            Catch ex As Exception
                intStatus = 400
                jtReply = ErrorReply("bad_request", ex.Message)
            End Try
            Console.WriteLine("{0} {1} -> {2}", hlcContext.Request.HttpMethod, hlcContext.Request.Url.PathAndQuery, intStatus)
            Dim arrBody = Text.Encoding.UTF8.GetBytes(jtReply.ToString())
            hlcContext.Response.StatusCode = intStatus
            hlcContext.Response.ContentType = "application/json"
            hlcContext.Response.OutputStream.Write(arrBody, 0, arrBody.Length)
            hlcContext.Response.Close()
        Loop
    End Sub

    Private Shared Function ErrorReply(strCode As String, strMessage As String) As JObject
        Return New JObject From {{"errors", New JArray From {New JObject From {{"code", strCode}, {"type", "error"}, {"displayMessage", strMessage}}}}}
    End Function

    ''' <summary>Every service day of the coming weeks, from tomorrow on.</summary>
    Private Function ServiceDays(strPostcode As String, intWeeks As Integer, ByRef intStatus As Integer) As JToken
        If Not Integer.TryParse(strPostcode, Nothing) Then
            intStatus = 400
            Return ErrorReply("address_postcode_invalid", "Please add a valid postcode.")
        End If
        Dim jaDays As New JArray
        For intDay As Integer = 1 To intWeeks * 7
            Dim dDay = Date.Today.AddDays(intDay)
            If m_lstServiceDays.Contains(dDay.DayOfWeek) Then jaDays.Add(New JObject From {{"day", dDay.DayOfWeek.ToString()}, {"nextDeliveryDate", dDay.ToString("yyyy-MM-dd")}, {"deliveriesCount", 0}})
        Next
        Return New JObject From {{"zoneCode", strPostcode}, {"days", jaDays}}
    End Function

    ''' <summary>Imports each delivery that has its identifier, date and address; the others are errored deliveries.</summary>
    Private Function ImportDeliveries(joRequest As JObject) As JToken
        Directory.CreateDirectory(m_strDeliveryFolder)
        Dim jaErrored As New JArray, jaImported As New JArray
        Dim jaDeliveries = If(TryCast(joRequest("deliveries"), JArray), New JArray)
        For intPosition As Integer = 0 To jaDeliveries.Count - 1
            Dim joDelivery = DirectCast(jaDeliveries(intPosition), JObject)
            Dim strMissing = {"deliveryIdentifier", "deliveryDate", "addressLine1", "addressLocality", "addressState", "addressPostcode"}.
                FirstOrDefault(Function(f) String.IsNullOrWhiteSpace(CStr(joDelivery(f))) OrElse CStr(joDelivery(f)) = "0")
            If strMissing IsNot Nothing Then
                jaErrored.Add(New JObject From {{"code", strMissing & "_missing"}, {"type", "missing"}, {"displayMessage", "Please add a value for " & strMissing & "."},
                                                {"reference", joDelivery("deliveryIdentifier")}, {"position", intPosition}, {"errors", New JArray}})
                Continue For
            End If
            Dim intID As Integer = Directory.GetFiles(m_strDeliveryFolder, "*.json").Length + 1
            File.WriteAllText(Path.Combine(m_strDeliveryFolder, intID & ".json"), joDelivery.ToString())
            jaImported.Add(New JObject From {{"id", intID}, {"externalDeliveryId", intID}, {"clientDeliveryIdentifier", joDelivery("deliveryIdentifier")}, {"geocodeStatus", True}})
        Next
        Return New JObject From {{"erroredDeliveries", jaErrored}, {"isValidate", False}, {"importedDeliveryCount", jaImported.Count},
                                 {"importedDeliveries", jaImported}, {"validatedDeliveries", New JArray}}
    End Function
End Class
