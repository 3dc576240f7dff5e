' Stand-in for the SalesForce CRM's REST service that part 006's "SalesForce Import SMS Data" calls: a
' password grant on the token path gives a bearer token, and GET {api}/orders/{date} and {api}/customers/{date}
' answer the records of its data folder whose file was written after that date, or "NO RESULT".
Imports System.Configuration
Imports System.Globalization

Public Module Program

    Public Sub Main()
        Dim sfService As New SalesForceService(ConfigurationManager.AppSettings("Username"), ConfigurationManager.AppSettings("Password") & ConfigurationManager.AppSettings("SecurityToken"),
                                               Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("DataFolder")))
        sfService.Serve(ConfigurationManager.AppSettings("Prefix"))
    End Sub

End Module

Public Class SalesForceService
    Private ReadOnly m_strUsername As String
    Private ReadOnly m_strPassword As String
    Private ReadOnly m_strDataFolder As String
    ''' <summary>
    ''' Tokens stay in this set until the process ends, so a session here never expires, unlike the
    ''' real service, whose sessions time out.
    ''' </summary>
    Private ReadOnly m_hsTokens As New HashSet(Of String)

    ''' <param name="strPassword">The user's password joined with the security token, as the client sends it.</param>
    Public Sub New(strUsername As String, strPassword As String, strDataFolder As String)
        m_strUsername = strUsername
        m_strPassword = strPassword
        m_strDataFolder = strDataFolder
    End Sub

    ''' <summary>Answers requests on the prefix until the process ends.</summary>
    Public Sub Serve(strPrefix As String)
        Dim hlListener As New HttpListener()
        hlListener.Prefixes.Add(strPrefix)
        hlListener.Start()
        Console.WriteLine("SalesForce stand-in listening on " & strPrefix)
        Do
            Dim hlcContext = hlListener.GetContext()
            Dim intStatus As Integer = 200
            Dim strReply As String
            Try
                strReply = Answer(hlcContext.Request, intStatus)
            Catch ex As Exception
                intStatus = 400
                strReply = New JArray From {New JObject From {{"message", ex.Message}, {"errorCode", "MALFORMED_QUERY"}}}.ToString()
            End Try
            Console.WriteLine("{0} {1} -> {2}", hlcContext.Request.HttpMethod, hlcContext.Request.Url.AbsolutePath, intStatus)
            Dim arrBody = Text.Encoding.UTF8.GetBytes(strReply)
            hlcContext.Response.StatusCode = intStatus
            hlcContext.Response.ContentType = "application/json"
            hlcContext.Response.OutputStream.Write(arrBody, 0, arrBody.Length)
            hlcContext.Response.Close()
        Loop
    End Sub

    Private Function Answer(hlrRequest As HttpListenerRequest, ByRef intStatus As Integer) As String
        If hlrRequest.HttpMethod = "POST" Then
            Dim nvcForm As Specialized.NameValueCollection
            Using srBody As New StreamReader(hlrRequest.InputStream)
                nvcForm = Web.HttpUtility.ParseQueryString(srBody.ReadToEnd())
            End Using
            If nvcForm("grant_type") <> "password" OrElse nvcForm("username") <> m_strUsername OrElse nvcForm("password") <> m_strPassword Then
                intStatus = 400
                Return "{""error"":""invalid_grant"",""error_description"":""authentication failure""}"
            End If
            Dim strToken = Guid.NewGuid().ToString("N")
            SyncLock m_hsTokens
                m_hsTokens.Add(strToken)
            End SyncLock
            ' The password grant here answers only these four fields, while the real one also
            ' returns id and signature.
            Return New JObject From {{"access_token", strToken}, {"instance_url", hlrRequest.Url.GetLeftPart(UriPartial.Authority)}, {"token_type", "Bearer"},
                                     {"issued_at", DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString()}}.ToString()
        End If
        Dim strAuthorization = If(hlrRequest.Headers("Authorization"), "")
        SyncLock m_hsTokens
            If Not strAuthorization.StartsWith("Bearer ") OrElse Not m_hsTokens.Contains(strAuthorization.Substring(7)) Then
                intStatus = 401
                Return "[{""message"":""Session expired or invalid"",""errorCode"":""INVALID_SESSION_ID""}]"
            End If
        End SyncLock
        Dim arrSegments = hlrRequest.Url.Segments
        Dim strKind = If(arrSegments.Length < 2, "", arrSegments(arrSegments.Length - 2).TrimEnd("/"c))
        If strKind <> "orders" AndAlso strKind <> "customers" Then
            intStatus = 404
            Return "[{""message"":""The requested resource does not exist"",""errorCode"":""NOT_FOUND""}]"
        End If
        Dim dtFrom = DateTimeOffset.Parse(Uri.UnescapeDataString(arrSegments.Last()), CultureInfo.InvariantCulture).UtcDateTime
        Dim jaRecords As New JArray
        Dim strFolder = Path.Combine(m_strDataFolder, strKind)
        If Directory.Exists(strFolder) Then
            For Each strFile In Directory.GetFiles(strFolder, "*.json").Where(Function(f) File.GetLastWriteTimeUtc(f) > dtFrom).OrderBy(Function(f) f)
                Dim jtRecords = JToken.Parse(File.ReadAllText(strFile))
                For Each jtRecord In If(TryCast(jtRecords, JArray), New JArray From {jtRecords})
                    jaRecords.Add(jtRecord)
                Next
            Next
        End If
        Return If(jaRecords.Count = 0, "NO RESULT", jaRecords.ToString())
    End Function
End Class
