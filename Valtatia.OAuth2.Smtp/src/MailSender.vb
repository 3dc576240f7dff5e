Imports System.IO
Imports System.Net.Http.Headers
Imports System.Net.Mail
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Valtatia.OAuth2.Core

''' <summary>
''' Sends a MailMessage the way SmtpAuthMethod says: over SMTP with no AUTH, with user and password,
''' or with XOAUTH2 and a Microsoft token; or through the Microsoft Graph or Gmail API with a token.
''' Tokens come from OAuth2KeyStore and are refreshed there first when they are expiring. Drafts can
''' only be saved through the two APIs.
''' </summary>
Public Class MailSender

    ''' <summary>
    ''' Both bases end in a slash, so ApiUri's relative paths append to them.
    ''' </summary>
    Public Shared GraphApiUri As Uri = New Uri("https://graph.microsoft.com/v1.0/")
    Public Shared GmailApiUri As Uri = New Uri("https://gmail.googleapis.com/gmail/v1/")

    ''' <summary>
    ''' MSGraphAPI and GoogleOAuth2 send through REST. MSOAuth2 uses SMTP with XOAUTH2 and Plain
    ''' uses SMTP with user and password. Any other value uses SMTP without AUTH.
    ''' </summary>
    Public Property SmtpAuthMethod As SmtpAuthMethod
    Public Property SmtpServer As String
    Public Property SmtpPort As Integer = 25
    Public Property SmtpEncryption As EncryptionMethod
    Public Property SmtpUsername As String
    Public Property SmtpPassword As String

    ''' <summary>
    ''' Used only when a token is involved, to build the refresh client. OAuth2KeyStore must be set
    ''' then, because it is read without a check.
    ''' </summary>
    Public Property OAuth2ClientID As String
    Public Property OAuth2ClientSecret As String
    Public Property OAuth2TenantID As String
    Public Property OAuth2Scope As String
    Public Property OAuth2KeyStore As OAuth2KeyStore

    ''' <summary>
    ''' Cancellation is checked only here. The synchronous path does not pass the token any further.
    ''' </summary>
    Public Sub SendMail(message As MailMessage, saveAsDraft As Boolean, Optional cancellationToken As CancellationToken = Nothing)
        cancellationToken.ThrowIfCancellationRequested()
        If UsesToken AndAlso OAuth2KeyStore.IsExpired Then
            ' The refreshed token is saved back to the store, and Bearer and GetSmtpClient read
            ' the access token from it afterwards.
            OAuth2KeyStore.Token = GetApi().RefreshToken(OAuth2KeyStore.Token)
        End If
        If UsesApi Then
            RestAPI.PerformPost(ApiUri(saveAsDraft), ApiContent(message, saveAsDraft), Bearer())
        Else
            ' Checked before GetSmtpClient, so a draft request fails before any connection is
            ' opened.
            CheckNoDraft(saveAsDraft)
            GetSmtpClient().Send(message)
        End If
    End Sub

    Public Async Function SendMailAsync(message As MailMessage, saveAsDraft As Boolean, Optional cancellationToken As CancellationToken = Nothing) As Task
        cancellationToken.ThrowIfCancellationRequested()
        If UsesToken AndAlso OAuth2KeyStore.IsExpired Then
            OAuth2KeyStore.Token = Await GetApi().RefreshTokenAsync(OAuth2KeyStore.Token)
        End If
        If UsesApi Then
            Await RestAPI.PerformPostAsync(ApiUri(saveAsDraft), ApiContent(message, saveAsDraft), Bearer())
        Else
            CheckNoDraft(saveAsDraft)
            ' Only the SMTP path receives the cancellation token.
            Await GetSmtpClient().SendAsync(message, cancellationToken)
        End If
    End Function

    Private ReadOnly Property UsesApi As Boolean
        Get
            Return SmtpAuthMethod = SmtpAuthMethod.MSGraphAPI OrElse SmtpAuthMethod = SmtpAuthMethod.GoogleOAuth2
        End Get
    End Property

    Private ReadOnly Property UsesToken As Boolean
        Get
            Return UsesApi OrElse SmtpAuthMethod = SmtpAuthMethod.MSOAuth2
        End Get
    End Property

    ''' <summary>
    ''' Anything other than GoogleOAuth2 gets the Microsoft client, which covers both MSGraphAPI and
    ''' MSOAuth2. A missing tenant falls back to "common".
    ''' </summary>
    Private Function GetApi() As OAuth2ApiBase
        If SmtpAuthMethod = SmtpAuthMethod.GoogleOAuth2 Then
            Return New OAuth2Google() With {.ClientID = OAuth2ClientID, .ClientSecret = OAuth2ClientSecret, .Scope = OAuth2Scope}
        End If
        Return New OAuth2Microsoft() With {.ClientID = OAuth2ClientID, .ClientSecret = OAuth2ClientSecret, .Scope = OAuth2Scope, .Tenant = If(OAuth2TenantID, "common")}
    End Function

    Private Function Bearer() As AuthenticationHeaderValue
        Return New AuthenticationHeaderValue("Bearer", OAuth2KeyStore.Token.AccessToken)
    End Function

    Private Shared Sub CheckNoDraft(saveAsDraft As Boolean)
        If saveAsDraft Then
            Throw New NotSupportedException("Drafts can only be saved with the msgraphapi or oauth2_google method.")
        End If
    End Sub

    Private Function GetSmtpClient() As ExtendedSmtpClient
        ' Passing Nothing as the provider makes ExtendedSmtpClient skip AUTH.
        Dim client As New ExtendedSmtpClient(SmtpServer, SmtpPort, SmtpEncryption, Nothing)
        If SmtpAuthMethod = SmtpAuthMethod.Plain Then
            client.AuthProvider = New SmtpAuthProviderUserPass(SmtpUsername, SmtpPassword)
        ElseIf SmtpAuthMethod = SmtpAuthMethod.MSOAuth2 Then
            client.AuthProvider = New SmtpAuthProviderXOAuth2(SmtpUsername, OAuth2KeyStore.Token.AccessToken)
        End If
        Return client
    End Function

    ''' <summary>
    ''' Gmail uses users/me/drafts or users/me/messages/send. Graph uses me/messages, which creates
    ''' a draft, or me/sendMail.
    ''' </summary>
    Private Function ApiUri(saveAsDraft As Boolean) As Uri
        If SmtpAuthMethod = SmtpAuthMethod.GoogleOAuth2 Then
            Return New Uri(GmailApiUri, If(saveAsDraft, "users/me/drafts", "users/me/messages/send"))
        End If
        Return New Uri(GraphApiUri, If(saveAsDraft, "me/messages", "me/sendMail"))
    End Function

    ''' <summary>
    ''' Gmail takes the whole message as Base64Url text; Graph takes it as JSON fields.
    ''' </summary>
    Private Function ApiContent(message As MailMessage, saveAsDraft As Boolean) As Object
        If SmtpAuthMethod = SmtpAuthMethod.GoogleOAuth2 Then
            Dim gmailMessage As New GmailMessage With {.Raw = RawMessage(message)}
            ' Gmail's send endpoint takes {raw}, while a draft wraps it as {message: {raw}}.
            Return If(saveAsDraft, New With {.message = gmailMessage}, CObj(gmailMessage))
        End If
        ' Json.NET writes contentBytes as a Base64 string, which is the form Graph expects for a
        ' fileAttachment.
        Dim graphMessage = New With {
            .subject = message.Subject,
            .body = New With {.contentType = If(message.IsBodyHtml, "HTML", "Text"), .content = message.Body},
            .toRecipients = GraphRecipients(message.To),
            .ccRecipients = GraphRecipients(message.CC),
            .bccRecipients = GraphRecipients(message.Bcc),
            .attachments = message.Attachments.Select(Function(a) New Dictionary(Of String, Object) From {
                {"@odata.type", "#microsoft.graph.fileAttachment"},
                {"name", a.Name},
                {"contentType", a.ContentType.MediaType},
                {"contentBytes", ReadAll(a.ContentStream)}}).ToList()}
        ' sendMail wants the message wrapped together with saveToSentItems, while me/messages
        ' takes the message object itself.
        Return If(saveAsDraft, CObj(graphMessage), New With {.message = graphMessage, .saveToSentItems = True})
    End Function

    Private Shared Function GraphRecipients(addresses As MailAddressCollection) As Object
        ' Each address becomes {emailAddress: {address, name}}. An empty collection gives an empty
        ' list.
        Return addresses.Select(Function(a) New With {.emailAddress = New With {.address = a.Address, .name = a.DisplayName}}).ToList()
    End Function

    ''' <summary>
    ''' MessageCompiler's lines without the SMTP dot-stuffing, with a Bcc header for Gmail to deliver.
    ''' </summary>
    Private Shared Function RawMessage(message As MailMessage) As Byte()
        ' Undoes dot-stuffing: a line "..foo" becomes ".foo", and other lines stay as they are.
        Dim lines = New MessageCompiler().EncodeMessage(message).Select(Function(l) If(l.StartsWith(".."), l.Substring(1), l)).ToList()
        If message.Bcc.Count > 0 Then
            ' Inserted at position 1, straight after the first header line.
            ' MailAddressCollection.ToString joins the addresses with ", ".
            lines.Insert(1, "Bcc: " & message.Bcc.ToString())
        End If
        Return Encoding.UTF8.GetBytes(String.Join(vbCrLf, lines))
    End Function

    Private Shared Function ReadAll(stream As Stream) As Byte()
        Using ms As New MemoryStream()
            ' Rewinds first, so a stream that was read earlier is sent whole. This needs a
            ' seekable stream.
            stream.Position = 0
            stream.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    Private Class GmailMessage
        ''' <summary>
        ''' Serialized as "raw" in Base64Url, instead of Json.NET's default Base64, as the Gmail API
        ''' expects.
        ''' </summary>
        <JsonProperty("raw"), JsonConverter(GetType(Base64UrlByteArrayConverter))>
        Public Property Raw As Byte()
    End Class
End Class
