' Turns a System.Net.Mail MailMessage into what an SMTP client sends: the envelope recipient list,
' and the message text as a list of lines, each without its line terminator. EncodeMessage and
' EncodeMessageAsync build the same multipart/mixed layout. It has the top-level headers, one body
' part, then one base64 part per attachment added by EncodeAttachment or EncodeAttachmentAsync,
' all separated by a random boundary made for each message. Attachment streams are rewound, read
' fully into memory, then cut into fixed-width base64 lines.
Imports System.Net.Mail

Public Class MessageCompiler


    Public Overridable Function GetRecipients(message As MailMessage) As List(Of String)

        Dim returnValue As New List(Of String)

        For Each address As MailAddress In message.To
            If Not returnValue.Contains(address.Address) Then
                returnValue.Add(address.Address)
            End If
        Next

        For Each address As MailAddress In message.CC
            If Not returnValue.Contains(address.Address) Then
                returnValue.Add(address.Address)
            End If
        Next

        For Each address As MailAddress In message.Bcc
            If Not returnValue.Contains(address.Address) Then
                returnValue.Add(address.Address)
            End If
        Next

        Return returnValue

    End Function

    Public Overridable Function EncodeMessage(message As MailMessage) As List(Of String)

        Dim returnValue As List(Of String) = New List(Of String)

        Dim boundaryBase As String = "Boundary-"
        ' A GUID suffix makes the delimiter practically impossible to collide with body or base64
        ' text, which would otherwise split a part early.
        Dim boundary As String = boundaryBase & Guid.NewGuid().ToString()

        returnValue.Add("From: " & message.From.ToString())
        returnValue.Add("To: " & message.To.ToString())
        ' MailAddressCollection.ToString yields a comma-separated list; the CC header is left out
        ' entirely when there are no CC addresses rather than written empty.
        If (message.CC.Count > 0) Then
            returnValue.Add("CC: " & message.CC.ToString())
        End If
        returnValue.Add("Subject: " & message.Subject)

        returnValue.Add("MIME-Version: 1.0")
        returnValue.Add("Content-type: multipart/mixed; boundary=""" & boundary & """")
        ' The empty line ends the top-level headers; the next line opens the first part, which
        ' carries the body.
        returnValue.Add(String.Empty)
        returnValue.Add("--" & boundary)
        If (message.IsBodyHtml()) Then
            returnValue.Add("Content-type: text/html; charset=UTF-8")
        Else
            returnValue.Add("Content-type: text/plain; charset=UTF-8")
        End If
        returnValue.Add(String.Empty)
        ' Only CRLF is treated as a line break, so a body using bare LF stays in one element.
        For Each row As String In message.Body.Split(New String() {vbCrLf}, StringSplitOptions.None)
            ' SMTP ends DATA with a line holding a single dot, so a leading dot is doubled: ".end"
            ' becomes "..end", and the receiver strips one dot again.
            If Not row.Length = 0 AndAlso row.StartsWith(".") Then row = "." & row
            returnValue.Add(row)
        Next

        ' Each attachment follows the body as its own part, in collection order.
        For Each attachment As Attachment In message.Attachments
            EncodeAttachment(returnValue, boundary, attachment)
        Next

        ' The trailing "--" marks the closing delimiter of the multipart body.
        returnValue.Add("--" & boundary & "--")

        Return returnValue

    End Function

    ''' <summary>
    ''' Appends one complete MIME part to the caller's list: delimiter, headers, an empty separator
    ''' line, base64 lines, then one trailing empty line.
    ''' </summary>
    Private Sub EncodeAttachment(lines As List(Of String), boundary As String, attachment As Attachment)

        Dim contentType As New List(Of String)()
        Dim contentDisposition As New List(Of String)()

        'add boundary
        lines.Add("--" & boundary)

        'add content type
        If (Not attachment.ContentType Is Nothing) Then
            ' The same list is reused for Content-Type and Content-Disposition parameters, so it
            ' is cleared before each fill.
            contentDisposition.Clear()
            For Each entry As DictionaryEntry In attachment.ContentType.Parameters
                contentDisposition.Add(entry.Key.ToString() & "=""" & entry.Value.ToString() & """")
            Next
            ' With MediaType "application/pdf" and parameter name=report.pdf, the line becomes
            ' Content-Type: application/pdf; name="report.pdf".
            If (String.IsNullOrEmpty(attachment.ContentType.MediaType)) Then
                'if no media type defined then use default value
                lines.Add(EncodeHeader("Content-Type", "application/octet-stream", contentDisposition))
            Else
                lines.Add(EncodeHeader("Content-Type", attachment.ContentType.MediaType, contentDisposition))
            End If
        End If

        'add content disposition
        If (Not attachment.ContentDisposition Is Nothing) Then
            contentDisposition.Clear()
            For Each entry As DictionaryEntry In attachment.ContentDisposition.Parameters
                contentDisposition.Add(entry.Key.ToString() & "=""" & entry.Value.ToString() & """")
            Next
            ' An empty disposition type falls back to "attachment" while still keeping any
            ' parameters collected above.
            If (String.IsNullOrEmpty(attachment.ContentDisposition.DispositionType)) Then
                'if no disposition type defined then use default value
                lines.Add(EncodeHeader("Content-Disposition", "attachment", contentDisposition))
            Else
                lines.Add(EncodeHeader("Content-Disposition", attachment.ContentDisposition.DispositionType, contentDisposition))
            End If
        End If

        ' Content-ID is written without parameters and only when set.
        If (Not String.IsNullOrEmpty(attachment.ContentId)) Then
            lines.Add(EncodeHeader("Content-ID", attachment.ContentId))
        End If

        lines.Add(EncodeHeader("Content-Transfer-Encoding", "base64"))
        lines.Add(String.Empty)

        ' The whole attachment is held in memory before encoding.
        Dim bytes() As Byte = StreamToByteArray(attachment.ContentStream)

        ' Base64 lines are 256 characters wide; the final line may be shorter.
        For Each encodedLine As String In SplitBase64(bytes, 256)
            lines.Add(encodedLine)
        Next

        lines.Add(String.Empty)


    End Sub


    ''' <summary>
    ''' Joins name and value with ": ", then appends each parameter after "; ". For example, ("X",
    ''' "v", {"a=""1"""}) gives X: v; a="1". A missing or empty parameter list yields just "X: v".
    ''' </summary>
    Private Function EncodeHeader(headerName As String, headerValue As String, Optional headerParams As List(Of String) = Nothing) As String

        Dim result As String = headerName & ": " & headerValue
        If Not headerParams Is Nothing AndAlso headerParams.Count > 0 Then
            result = result & "; " & String.Join("; ", headerParams.ToArray())
        End If
        Return result

    End Function


    Private Function StreamToByteArray(stream As IO.Stream) As Byte()
        Using ms As New IO.MemoryStream()
            ' Rewinding makes a stream that was already read be sent from its start; it also means
            ' the stream must support seeking.
            stream.Position = 0
            stream.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Produces the same lines as EncodeMessage; only the copying of attachment streams is awaited.
    ''' </summary>
    Public Overridable Async Function EncodeMessageAsync(message As MailMessage) As Task(Of List(Of String))

        Dim returnValue As New List(Of String)

        Dim boundaryBase As String = "Boundary-"
        Dim boundary As String = boundaryBase & Guid.NewGuid().ToString()

        returnValue.Add("From: " & message.From.ToString())
        returnValue.Add("To: " & message.To.ToString())
        If (message.CC.Count > 0) Then
            returnValue.Add("CC: " & message.CC.ToString())
        End If
        returnValue.Add("Subject: " & message.Subject)

        returnValue.Add("MIME-Version: 1.0")
        returnValue.Add("Content-type: multipart/mixed; boundary=""" & boundary & """")
        returnValue.Add(String.Empty)
        returnValue.Add("--" & boundary)
        If (message.IsBodyHtml()) Then
            returnValue.Add("Content-type: text/html; charset=UTF-8")
        Else
            returnValue.Add("Content-type: text/plain; charset=UTF-8")
        End If
        returnValue.Add(String.Empty)
        For Each row As String In message.Body.Split(New String() {vbCrLf}, StringSplitOptions.None)
            If Not row.Length = 0 AndAlso row.StartsWith(".") Then row = "." & row
            returnValue.Add(row)
        Next

        For Each attachment As Attachment In message.Attachments
            ' Each attachment is awaited before the next one starts, so parts keep attachment
            ' order and the shared list is never appended to concurrently.
            Await EncodeAttachmentAsync(returnValue, boundary, attachment)
        Next

        returnValue.Add("--" & boundary & "--")

        Return returnValue

    End Function

    ''' <summary>
    ''' Same part layout as EncodeAttachment, differing only in awaiting the stream copy.
    ''' </summary>
    Private Async Function EncodeAttachmentAsync(lines As List(Of String), boundary As String, attachment As Attachment) As Task

        Dim contentType As New List(Of String)()
        Dim contentDisposition As New List(Of String)()

        'add boundary
        lines.Add("--" & boundary)

        'add content type
        If (Not attachment.ContentType Is Nothing) Then
            contentDisposition.Clear()
            For Each entry As DictionaryEntry In attachment.ContentType.Parameters
                contentDisposition.Add(entry.Key.ToString() & "=""" & entry.Value.ToString() & """")
            Next
            If (String.IsNullOrEmpty(attachment.ContentType.MediaType)) Then
                'if no media type defined then use default value
                lines.Add(EncodeHeader("Content-Type", "application/octet-stream", contentDisposition))
            Else
                lines.Add(EncodeHeader("Content-Type", attachment.ContentType.MediaType, contentDisposition))
            End If
        End If

        'add content disposition
        If (Not attachment.ContentDisposition Is Nothing) Then
            contentDisposition.Clear()
            For Each entry As DictionaryEntry In attachment.ContentDisposition.Parameters
                contentDisposition.Add(entry.Key.ToString() & "=""" & entry.Value.ToString() & """")
            Next
            If (String.IsNullOrEmpty(attachment.ContentDisposition.DispositionType)) Then
                'if no disposition type defined then use default value
                lines.Add(EncodeHeader("Content-Disposition", "attachment", contentDisposition))
            Else
                lines.Add(EncodeHeader("Content-Disposition", attachment.ContentDisposition.DispositionType, contentDisposition))
            End If
        End If

        If (Not String.IsNullOrEmpty(attachment.ContentId)) Then
            lines.Add(EncodeHeader("Content-ID", attachment.ContentId))
        End If

        lines.Add(EncodeHeader("Content-Transfer-Encoding", "base64"))
        lines.Add(String.Empty)

        Dim bytes() As Byte = Await StreamToByteArrayAsync(attachment.ContentStream)

        For Each encodedLine As String In SplitBase64(bytes, 256)
            lines.Add(encodedLine)
        Next

        lines.Add(String.Empty)


    End Function

    Private Async Function StreamToByteArrayAsync(stream As IO.Stream) As Task(Of Byte())
        Using ms As New IO.MemoryStream()
            ' As in the synchronous copy, the stream is rewound first and must therefore be
            ' seekable.
            stream.Position = 0
            Await stream.CopyToAsync(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Lazily yields the base64 text in chunks of splitSize characters; an empty byte array yields
    ''' nothing.
    ''' </summary>
    Private Iterator Function SplitBase64(sourceBytes As Byte(), splitSize As Integer) As IEnumerable(Of String)

        Dim base64 As String = Convert.ToBase64String(sourceBytes)

        ' For 600 bytes the base64 text is 800 characters, so with size 256 the chunks are 256,
        ' 256, 256 and 32 characters, the last one cut by Math.Min.
        For i As Integer = 0 To base64.Length - 1 Step splitSize
            Yield base64.Substring(i, Math.Min(splitSize, base64.Length - i))
        Next

    End Function

End Class
