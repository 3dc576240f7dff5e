' Authenticates an SMTP session with the XOAUTH2 SASL mechanism, using a username and an OAuth
' bearer token. CanAuth says whether the mechanism may be offered: both credentials must be set
' and the method enabled. PerformAuth or PerformAuthAsync then dispatches on the method name to a
' private routine. Each routine builds the same base64 payload, sends AUTH XOAUTH2, expects a 334
' reply, sends the payload and expects 235; any other reply throws MailException carrying the
' server's line.
Imports System.Text
Imports System.Threading

Public Class SmtpAuthProviderXOAuth2
    Implements ISmtpAuthProvider

    Public Property Username As String
    Public Property AccessToken As String
    ''' <summary>
    ''' Setting this False makes CanAuth return False even when both credentials are present.
    ''' </summary>
    Public Property EnableAuthMethodXOAuth2 As Boolean = True

    Public ReadOnly Property CanAuth(authMethod As String) As Boolean
        Get
            If Username Is Nothing Then Return False
            If AccessToken Is Nothing Then Return False
            ' The match is case-sensitive, so "xoauth2" falls to Case Else and yields False.
            Select Case authMethod
                Case "XOAUTH2"
                    Return EnableAuthMethodXOAuth2
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(username As String, accessToken As String)
        Me.Username = username
        Me.AccessToken = accessToken
    End Sub

    Public Sub PerformAuth(client As ExtendedSmtpClient, authMethod As String, connection As SmtpConnection) Implements ISmtpAuthProvider.PerformAuth
        Select Case authMethod
            Case "XOAUTH2"
                PerformAuthXOAuth2(connection)
            Case Else
                Throw New MailException("Unsupported authentication method selected.")
        End Select
    End Sub

    Private Sub PerformAuthXOAuth2(connection As SmtpConnection)
        ' The text is "user=", the username, a Chr(1) separator, "auth=Bearer " and the token,
        ' closed by two Chr(1). It is UTF-8 encoded, then base64 encoded. For user "a" and token
        ' "t" that is 22 bytes, or 32 base64 characters.
        Dim saslString As String = Convert.ToBase64String(_encoding.GetBytes("user=" & Me.Username & Chr(1) & "auth=Bearer " & Me.AccessToken & Chr(1) & Chr(1)))

        connection.WriteLine("AUTH XOAUTH2")
        Dim response As String = connection.ReadLine()
        ' The trailing space in the prefix means a bare "334" line with nothing after it is
        ' treated as a rejection.
        If Not response.StartsWith("334 ") Then Throw New MailException("AUTH XOAUTH2 request rejected: " & response)

        connection.WriteLine(saslString)
        response = connection.ReadLine()
        ' Any reply other than 235 ends authentication here with an exception, and nothing further
        ' is sent.
        If Not response.StartsWith("235 ") Then Throw New MailException("Server rejected authentication: " & response)
    End Sub

    Public Async Function PerformAuthAsync(client As ExtendedSmtpClient, authMethod As String, connection As SmtpConnection, Optional cancellationToken As CancellationToken = Nothing) As Task Implements ISmtpAuthProvider.PerformAuthAsync
        Select Case authMethod
            Case "XOAUTH2"
                Await PerformAuthXOAuth2Async(connection, cancellationToken)
            Case Else
                Throw New MailException("Unsupported authentication method selected.")
        End Select
    End Function

    ''' <summary>
    ''' Same steps as PerformAuthXOAuth2, passing the cancellation token to every read and write.
    ''' </summary>
    Private Async Function PerformAuthXOAuth2Async(connection As SmtpConnection, cancellationToken As CancellationToken) As Task
        Dim saslString As String = Convert.ToBase64String(_encoding.GetBytes("user=" & Me.Username & Chr(1) & "auth=Bearer " & Me.AccessToken & Chr(1) & Chr(1)))

        Await connection.WriteLineAsync("AUTH XOAUTH2", cancellationToken)
        Dim response As String = Await connection.ReadLineAsync(cancellationToken)
        If Not response.StartsWith("334 ") Then Throw New MailException("AUTH XOAUTH2 request rejected: " & response)

        Await connection.WriteLineAsync(saslString, cancellationToken)
        response = Await connection.ReadLineAsync(cancellationToken)
        If Not response.StartsWith("235 ") Then Throw New MailException("Server rejected authentication: " & response)
    End Function

    ''' <summary>
    ''' UTF8Encoding(False) emits no byte-order mark, so the encoded bytes begin directly with
    ''' "user=".
    ''' </summary>
    Private Shared ReadOnly _encoding As UTF8Encoding = New UTF8Encoding(False)

End Class
