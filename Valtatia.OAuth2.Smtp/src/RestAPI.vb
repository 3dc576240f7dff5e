' Sends JSON-oriented HTTP requests through HttpWebRequest and turns the replies into typed
' results or RestException errors. Every public Perform method, sync or async, takes the same
' path: CreateRequest or CreateRequestAsync builds the request and writes any body, the reply is
' fetched, and a HandleResponse overload checks its status. When the framework raises an error
' status as a WebException, the response it carries is recovered first, so the error still reaches
' HandleResponse. Overloads with a Tresponse type parameter ask for JSON and deserialize the body,
' while the others send no Accept header and only check the status. The class holds no state of
' its own.
Imports System.IO
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Net.Security
Imports System.Text
Imports Newtonsoft.Json


Friend NotInheritable Class RestAPI
    ''' <summary>
    ''' Private, so the class cannot be instantiated and is reached only through its Shared members.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Sends a GET with no body and Accept set to application/json. A 2xx reply is deserialized
    ''' into Tresponse, so a 200 reply whose body is a JSON object comes back as that object mapped
    ''' onto Tresponse.
    ''' </summary>
    Public Shared Function PerformGet(Of Tresponse)(uri As Uri, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Tresponse
        Dim request = CreateRequest(uri, "GET", "application/json", Nothing, Nothing, auth, certCallback)

        Dim response As HttpWebResponse
        ' GetResponse throws WebException for error statuses such as 404. When the exception
        ' carries a response, that response is taken back here so HandleResponse can read the body
        ' and raise RestException. Failures with no response at all, such as a refused connection
        ' or a timeout, are not caught and reach the caller as WebException.
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Return HandleResponse(Of Tresponse)(response)
    End Function

    ''' <summary>
    ''' Serializes requestContent as described in CreateRequest and expects a JSON reply of type
    ''' Tresponse.
    ''' </summary>
    Public Shared Function PerformPost(Of Tresponse)(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Tresponse
        Dim request = CreateRequest(uri, "POST", "application/json", requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Return HandleResponse(Of Tresponse)(response)
    End Function

    ''' <summary>
    ''' Untyped POST: Accept is Nothing, so no Accept header is sent, and on success only the status
    ''' is checked while any reply body is discarded.
    ''' </summary>
    Public Shared Sub PerformPost(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing)
        Dim request = CreateRequest(uri, "POST", Nothing, requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        HandleResponse(response)
    End Sub

    ''' <summary>
    ''' PUT whose JSON reply is deserialized into Tresponse, with the same error handling as
    ''' PerformGet.
    ''' </summary>
    Public Shared Function PerformPut(Of Tresponse)(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Tresponse
        Dim request = CreateRequest(uri, "PUT", "application/json", requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Return HandleResponse(Of Tresponse)(response)
    End Function

    ''' <summary>
    ''' PUT that only checks the status. A 3xx or higher reply raises RestException.
    ''' </summary>
    Public Shared Sub PerformPut(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing)
        Dim request = CreateRequest(uri, "PUT", Nothing, requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        HandleResponse(response)
    End Sub

    ''' <summary>
    ''' PATCH with a JSON body whose reply is deserialized into Tresponse.
    ''' </summary>
    Public Shared Function PerformPatch(Of Tresponse)(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Tresponse
        Dim request = CreateRequest(uri, "PATCH", "application/json", requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Return HandleResponse(Of Tresponse)(response)
    End Function

    ''' <summary>
    ''' PATCH that checks only the status and returns nothing.
    ''' </summary>
    Public Shared Sub PerformPatch(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing)
        Dim request = CreateRequest(uri, "PATCH", Nothing, requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        HandleResponse(response)
    End Sub

    ''' <summary>
    ''' DELETE with no body that still asks for JSON and deserializes the reply.
    ''' </summary>
    Public Shared Function PerformDelete(Of Tresponse)(uri As Uri, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Tresponse
        Dim request = CreateRequest(uri, "DELETE", "application/json", Nothing, Nothing, auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Return HandleResponse(Of Tresponse)(response)
    End Function

    ''' <summary>
    ''' DELETE with no body, no Accept header and no content type. Only the status matters.
    ''' </summary>
    Public Shared Sub PerformDelete(uri As Uri, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing)
        Dim request = CreateRequest(uri, "DELETE", Nothing, Nothing, Nothing, auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        HandleResponse(response)
    End Sub

    ''' <summary>
    ''' Builds the request and, when content is given, also writes the body, so the returned request
    ''' is ready for GetResponse. Every header has to be set before the request stream is opened,
    ''' because HttpWebRequest rejects header changes once writing has started.
    ''' </summary>
    Private Shared Function CreateRequest(uri As Uri, method As String, acceptMimeType As String, requestContent As Object, requestContentMimeType As String, auth As AuthenticationHeaderValue, certCallback As RemoteCertificateValidationCallback) As HttpWebRequest
        Dim request = WebRequest.CreateHttp(uri)

        request.Method = method
        ' Passing Nothing leaves the Accept header out, which is what the untyped overloads do.
        request.Accept = acceptMimeType
        ' Nothing here means no Content-Type header. Bodiless calls pass Nothing.
        request.ContentType = requestContentMimeType
        ' With Nothing, certificate checks fall back to the process-wide default. A supplied
        ' callback decides for this request only.
        request.ServerCertificateValidationCallback = certCallback

        ' The header value is the scheme, a space, then the parameter, so scheme Bearer with
        ' parameter xyz gives "Bearer xyz". A Nothing parameter formats as empty, leaving the
        ' scheme followed by a trailing space.
        If auth IsNot Nothing Then
            request.Headers.Add(
                "Authorization",
                String.Format("{0} {1}", auth.Scheme, auth.Parameter)
            )
        End If

        ' Byte arrays skip JSON serialization and are written verbatim, under whatever
        ' requestContentMimeType the caller passed.
        If TypeOf requestContent Is Byte() Then
            Dim data = CType(requestContent, Byte())

            Using stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
        ElseIf requestContent IsNot Nothing Then
            ' Any other non-Nothing object is serialized with Newtonsoft's default settings. A
            ' plain String becomes a JSON string literal with its quotes, so abc is sent as "abc".
            Dim body As String = JsonConvert.SerializeObject(requestContent)
            Dim data = Encoding.UTF8.GetBytes(body)

            ' The length is the UTF-8 byte count, not the character count: ten characters
            ' including one é make 11 bytes. It must be set before the request stream is opened.
            request.ContentLength = data.Length

            Using stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
        End If

        Return request
    End Function

    Private Shared Sub HandleResponse(response As HttpWebResponse)
        ' Anything at or above 300 counts as a failure. On success the body is never read: the
        ' response is closed, which frees its connection for the next request to the host.
        If response.StatusCode >= HttpStatusCode.MultipleChoices Then
            ' Starts as Nothing so the exception carries Nothing when the body cannot be read.
            Dim data As String = Nothing

            ' Reading the error body is best effort. Any read failure is swallowed so that the
            ' RestException below is thrown in its place.
            Try
                Using streamReader = New StreamReader(response.GetResponseStream())
                    data = streamReader.ReadToEnd()
                End Using
            Catch
                ' ignore
            End Try

            ' For a 404 reply the message reads "Server returned response 404: Not Found", and the
            ' exception carries the numeric status and the raw body text.
            Throw New RestException(
                $"Server returned response {CInt(response.StatusCode)}: {response.StatusDescription}",
                response.StatusCode,
                data
            )
        End If
        response.Close()
    End Sub

    ''' <summary>
    ''' Only 200 to 299 counts as success here, so unlike the untyped overload an informational 1xx
    ''' status also throws. Malformed JSON surfaces as Newtonsoft's own exception rather than
    ''' RestException.
    ''' </summary>
    Private Shared Function HandleResponse(Of Tresponse)(response As HttpWebResponse) As Tresponse
        Dim data As String

        ' And evaluates both comparisons, and the range tested is 200 <= status < 300. A 204
        ' passes, and its empty body deserializes to the default value of Tresponse.
        If response.StatusCode >= HttpStatusCode.OK And response.StatusCode < HttpStatusCode.MultipleChoices Then
            ' Disposing the reader also closes the response stream, and this path makes no
            ' separate Close call.
            Using streamReader = New StreamReader(response.GetResponseStream())
                data = streamReader.ReadToEnd()
            End Using

            Return JsonConvert.DeserializeObject(Of Tresponse)(data)
        Else
            ' Reset so that the exception carries Nothing if the read below fails.
            data = Nothing

            Try
                Using streamReader = New StreamReader(response.GetResponseStream())
                    data = streamReader.ReadToEnd()
                End Using
            Catch
                ' ignore
            End Try

            Throw New RestException(
                $"Server returned response {CInt(response.StatusCode)}: {response.StatusDescription}",
                response.StatusCode,
                data
            )
        End If
    End Function


#Region "Async"

    ''' <summary>
    ''' Async form of the untyped PerformPut. Each step is awaited, so no thread is blocked while
    ''' the body is written or the reply is awaited.
    ''' </summary>
    Public Shared Async Function PerformPutAsync(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Task
        Dim request = Await CreateRequestAsync(uri, "PUT", Nothing, requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        ' Same recovery as in the synchronous methods: an error status surfaces as a WebException
        ' from GetResponseAsync, and its response is passed on to HandleResponseAsync.
        Try
            response = CType(Await request.GetResponseAsync(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Await HandleResponseAsync(response)
    End Function

    ''' <summary>
    ''' Async PATCH that deserializes a 2xx JSON reply into Tresponse.
    ''' </summary>
    Public Shared Async Function PerformPatchAsync(Of Tresponse)(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Task(Of Tresponse)
        Dim request = Await CreateRequestAsync(uri, "PATCH", "application/json", requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(Await request.GetResponseAsync(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Return Await HandleResponseAsync(Of Tresponse)(response)
    End Function

    ''' <summary>
    ''' Async PATCH that only checks the status, throwing RestException at 300 or above.
    ''' </summary>
    Public Shared Async Function PerformPatchAsync(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Task
        Dim request = Await CreateRequestAsync(uri, "PATCH", Nothing, requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(Await request.GetResponseAsync(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Await HandleResponseAsync(response)
    End Function

    ''' <summary>
    ''' Async DELETE with no body that asks for and deserializes a JSON reply.
    ''' </summary>
    Public Shared Async Function PerformDeleteAsync(Of Tresponse)(uri As Uri, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Task(Of Tresponse)
        Dim request = Await CreateRequestAsync(uri, "DELETE", "application/json", Nothing, Nothing, auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(Await request.GetResponseAsync(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Return Await HandleResponseAsync(Of Tresponse)(response)
    End Function

    ''' <summary>
    ''' Async DELETE that sends neither an Accept nor a Content-Type header.
    ''' </summary>
    Public Shared Async Function PerformDeleteAsync(uri As Uri, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Task
        Dim request = Await CreateRequestAsync(uri, "DELETE", Nothing, Nothing, Nothing, auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(Await request.GetResponseAsync(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Await HandleResponseAsync(response)
    End Function

    ''' <summary>
    ''' Mirrors CreateRequest step for step but awaits opening and writing the request stream. The
    ''' header and body rules are the same, so a change to one method needs the same change in the
    ''' other.
    ''' </summary>
    Private Shared Async Function CreateRequestAsync(uri As Uri, method As String, acceptMimeType As String, requestContent As Object, requestContentMimeType As String, auth As AuthenticationHeaderValue, certCallback As RemoteCertificateValidationCallback) As Task(Of HttpWebRequest)
        Dim request = WebRequest.CreateHttp(uri)

        request.Method = method
        request.Accept = acceptMimeType
        request.ContentType = requestContentMimeType
        request.ServerCertificateValidationCallback = certCallback

        If auth IsNot Nothing Then
            request.Headers.Add(
                "Authorization",
                String.Format("{0} {1}", auth.Scheme, auth.Parameter)
            )
        End If

        ' Byte arrays are written as given, with no JSON encoding.
        If TypeOf requestContent Is Byte() Then
            Dim data = CType(requestContent, Byte())

            Using stream = Await request.GetRequestStreamAsync()
                Await stream.WriteAsync(data, 0, data.Length)
            End Using
        ElseIf requestContent IsNot Nothing Then
            ' Same Newtonsoft serialization as the synchronous path, so equal content produces
            ' identical bytes on the wire.
            Dim body As String = JsonConvert.SerializeObject(requestContent)
            Dim data = Encoding.UTF8.GetBytes(body)

            ' UTF-8 byte count, set before GetRequestStreamAsync opens the stream.
            request.ContentLength = data.Length

            Using stream = Await request.GetRequestStreamAsync()
                Await stream.WriteAsync(data, 0, data.Length)
            End Using
        End If

        Return request
    End Function

    ''' <summary>
    ''' The async counterpart of HandleResponse. A status of 300 or above throws, and the body
    ''' is read only to attach it to the exception; a successful response is closed.
    ''' </summary>
    Private Shared Async Function HandleResponseAsync(response As HttpWebResponse) As Task
        If response.StatusCode >= HttpStatusCode.MultipleChoices Then
            Dim data As String = Nothing

            ' Read failures, including faults raised while awaiting, are swallowed, and the
            ' RestException is thrown either way.
            Try
                Using streamReader = New StreamReader(response.GetResponseStream())
                    data = Await streamReader.ReadToEndAsync()
                End Using
            Catch
                ' ignore
            End Try

            Throw New RestException(
                $"Server returned response {CInt(response.StatusCode)}: {response.StatusDescription}",
                response.StatusCode,
                data
            )
        End If
        response.Close()
    End Function

    ''' <summary>
    ''' Async counterpart of the typed HandleResponse: success is 200 to 299, the body is read in
    ''' full and then deserialized, and any other status raises RestException with whatever body
    ''' could be read.
    ''' </summary>
    Private Shared Async Function HandleResponseAsync(Of Tresponse)(response As HttpWebResponse) As Task(Of Tresponse)
        Dim data As String

        ' Both bounds are tested, so a 1xx status falls to the error branch.
        If response.StatusCode >= HttpStatusCode.OK And response.StatusCode < HttpStatusCode.MultipleChoices Then
            Using streamReader = New StreamReader(response.GetResponseStream())
                data = Await streamReader.ReadToEndAsync()
            End Using

            Return JsonConvert.DeserializeObject(Of Tresponse)(data)
        Else
            ' Reset so that an unreadable error body reaches the exception as Nothing.
            data = Nothing

            Try
                Using streamReader = New StreamReader(response.GetResponseStream())
                    data = Await streamReader.ReadToEndAsync()
                End Using
            Catch
                ' ignore
            End Try

            Throw New RestException(
                $"Server returned response {CInt(response.StatusCode)}: {response.StatusDescription}",
                response.StatusCode,
                data
            )
        End If
    End Function

    ''' <summary>
    ''' Async GET with Accept application/json. The result is the deserialized 2xx body.
    ''' </summary>
    Public Shared Async Function PerformGetAsync(Of Tresponse)(uri As Uri, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Task(Of Tresponse)
        Dim request = Await CreateRequestAsync(uri, "GET", "application/json", Nothing, Nothing, auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(Await request.GetResponseAsync(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Return Await HandleResponseAsync(Of Tresponse)(response)
    End Function

    ''' <summary>
    ''' Async POST that serializes requestContent and deserializes the JSON reply into Tresponse.
    ''' </summary>
    Public Shared Async Function PerformPostAsync(Of Tresponse)(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Task(Of Tresponse)
        Dim request = Await CreateRequestAsync(uri, "POST", "application/json", requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(Await request.GetResponseAsync(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Return Await HandleResponseAsync(Of Tresponse)(response)
    End Function

    ''' <summary>
    ''' Async POST that sends no Accept header and discards a successful reply body.
    ''' </summary>
    Public Shared Async Function PerformPostAsync(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Task
        Dim request = Await CreateRequestAsync(uri, "POST", Nothing, requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(Await request.GetResponseAsync(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Await HandleResponseAsync(response)
    End Function

    ''' <summary>
    ''' Async PUT whose JSON reply is deserialized into Tresponse.
    ''' </summary>
    Public Shared Async Function PerformPutAsync(Of Tresponse)(uri As Uri, requestContent As Object, Optional auth As AuthenticationHeaderValue = Nothing, Optional certCallback As RemoteCertificateValidationCallback = Nothing) As Task(Of Tresponse)
        Dim request = Await CreateRequestAsync(uri, "PUT", "application/json", requestContent, "application/json", auth, certCallback)

        Dim response As HttpWebResponse
        Try
            response = CType(Await request.GetResponseAsync(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try

        Return Await HandleResponseAsync(Of Tresponse)(response)
    End Function

#End Region

End Class
