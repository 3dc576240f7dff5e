Imports System.Net
Imports System.Net.Mail
Imports System.Net.Security
Imports System.Threading

''' <summary>
''' Sends a MailMessage to an SMTP server: greeting, EHLO, STARTTLS or SSL as EncryptionMethod asks,
''' AUTH through AuthProvider, MAIL FROM, RCPT TO for each of MessageCompiler's recipients, DATA with
''' MessageCompiler's lines, QUIT. Every reply code is checked; a refusal raises a MailException that
''' carries the server's line.
''' </summary>
Public Class ExtendedSmtpClient

    Public Property Host As String
    Public Property Port As Integer = 25
    Public Property EncryptionMethod As EncryptionMethod = EncryptionMethod.None

    ''' <summary>
    ''' Nothing sends without AUTH. Otherwise the first method in the server's AUTH list for which the
    ''' provider's CanAuth is True is used; the provider knows PLAIN as "BASIC".
    ''' </summary>
    Public Property AuthProvider As ISmtpAuthProvider

    Public Property MessageCompiler As MessageCompiler = New MessageCompiler()

    ''' <summary>
    ''' The name sent with EHLO.
    ''' </summary>
    Public Property ClientName As String = Dns.GetHostName()

    ''' <summary>
    ''' Nothing keeps the default certificate check.
    ''' </summary>
    Public Property ServerCertificateValidationCallback As RemoteCertificateValidationCallback

    Public Sub New()
    End Sub

    Public Sub New(host As String, port As Integer, encryptionMethod As EncryptionMethod, authProvider As ISmtpAuthProvider)
        Me.Host = host
        Me.Port = port
        Me.EncryptionMethod = encryptionMethod
        Me.AuthProvider = authProvider
    End Sub

    Public Sub Send(message As MailMessage)
        Using connection = SmtpConnection.Connect(Host, Port)
            If EncryptionMethod = EncryptionMethod.SSL Then
                connection.StartTls(Host, ServerCertificateValidationCallback)
            End If
            ReadReply(connection, "connect", "220")
            Dim capabilities = Command(connection, "EHLO " & ClientName, "250")
            If EncryptionMethod = EncryptionMethod.StartTLS Then
                Command(connection, "STARTTLS", "220")
                connection.StartTls(Host, ServerCertificateValidationCallback)
                capabilities = Command(connection, "EHLO " & ClientName, "250")
            End If
            If AuthProvider IsNot Nothing Then
                AuthProvider.PerformAuth(Me, ChooseAuthMethod(capabilities), connection)
            End If
            Command(connection, $"MAIL FROM:<{message.From.Address}>", "250")
            For Each recipient In MessageCompiler.GetRecipients(message)
                Command(connection, $"RCPT TO:<{recipient}>", "250", "251")
            Next
            Command(connection, "DATA", "354")
            connection.WriteLines(MessageCompiler.EncodeMessage(message))
            Command(connection, ".", "250")
            Command(connection, "QUIT", "221")
        End Using
    End Sub

    Public Async Function SendAsync(message As MailMessage, Optional cancellationToken As CancellationToken = Nothing) As Task
        Using connection = Await SmtpConnection.ConnectAsync(Host, Port)
            If EncryptionMethod = EncryptionMethod.SSL Then
                Await connection.StartTlsAsync(Host, ServerCertificateValidationCallback)
            End If
            Await ReadReplyAsync(connection, cancellationToken, "connect", "220")
            Dim capabilities = Await CommandAsync(connection, cancellationToken, "EHLO " & ClientName, "250")
            If EncryptionMethod = EncryptionMethod.StartTLS Then
                Await CommandAsync(connection, cancellationToken, "STARTTLS", "220")
                Await connection.StartTlsAsync(Host, ServerCertificateValidationCallback)
                capabilities = Await CommandAsync(connection, cancellationToken, "EHLO " & ClientName, "250")
            End If
            If AuthProvider IsNot Nothing Then
                Await AuthProvider.PerformAuthAsync(Me, ChooseAuthMethod(capabilities), connection, cancellationToken)
            End If
            Await CommandAsync(connection, cancellationToken, $"MAIL FROM:<{message.From.Address}>", "250")
            For Each recipient In MessageCompiler.GetRecipients(message)
                Await CommandAsync(connection, cancellationToken, $"RCPT TO:<{recipient}>", "250", "251")
            Next
            Await CommandAsync(connection, cancellationToken, "DATA", "354")
            Await connection.WriteLinesAsync(Await MessageCompiler.EncodeMessageAsync(message), cancellationToken)
            Await CommandAsync(connection, cancellationToken, ".", "250")
            Await CommandAsync(connection, cancellationToken, "QUIT", "221")
        End Using
    End Function

    Private Function ChooseAuthMethod(capabilities As List(Of String)) As String
        Dim methods = capabilities.Where(Function(c) c.StartsWith("AUTH ", StringComparison.OrdinalIgnoreCase)).
            SelectMany(Function(c) c.Substring(5).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).ToList()
        Dim provider As Object = AuthProvider
        For Each method In methods
            Dim providerMethod = If(method.ToUpperInvariant() = "PLAIN", "BASIC", method.ToUpperInvariant())
            If provider.CanAuth(providerMethod) Then
                Return providerMethod
            End If
        Next
        Throw New MailException("The server offers no authentication method that can be used: " & String.Join(" ", methods))
    End Function

    ''' <summary>
    ''' Sends one command and reads its reply; returns the reply's texts after the codes.
    ''' </summary>
    Private Shared Function Command(connection As SmtpConnection, line As String, ParamArray codes As String()) As List(Of String)
        connection.WriteLine(line)
        Return ReadReply(connection, line, codes)
    End Function

    Private Shared Async Function CommandAsync(connection As SmtpConnection, cancellationToken As CancellationToken, line As String, ParamArray codes As String()) As Task(Of List(Of String))
        Await connection.WriteLineAsync(line, cancellationToken)
        Return Await ReadReplyAsync(connection, cancellationToken, line, codes)
    End Function

    ''' <summary>
    ''' Reads a reply of one or more lines ("250-..." goes on, "250 ..." ends it) and checks its code.
    ''' </summary>
    Private Shared Function ReadReply(connection As SmtpConnection, command As String, ParamArray codes As String()) As List(Of String)
        Dim lines As New List(Of String)
        Do
            lines.Add(connection.ReadLine())
        Loop While IsContinued(lines.Last)
        Return CheckReply(lines, command, codes)
    End Function

    Private Shared Async Function ReadReplyAsync(connection As SmtpConnection, cancellationToken As CancellationToken, command As String, ParamArray codes As String()) As Task(Of List(Of String))
        Dim lines As New List(Of String)
        Do
            lines.Add(Await connection.ReadLineAsync(cancellationToken))
        Loop While IsContinued(lines.Last)
        Return CheckReply(lines, command, codes)
    End Function

    Private Shared Function IsContinued(line As String) As Boolean
        Return line.Length > 3 AndAlso line(3) = "-"c
    End Function

    Private Shared Function CheckReply(lines As List(Of String), command As String, codes As String()) As List(Of String)
        Dim last = lines.Last
        If last.Length < 3 OrElse Not codes.Contains(last.Substring(0, 3)) Then
            ' The command name only, so no address or secret is repeated in the message.
            Throw New MailException($"Server rejected {command.Split(" "c, ":"c)(0)}: {last}")
        End If
        Return lines.Select(Function(l) If(l.Length > 4, l.Substring(4), String.Empty)).ToList()
    End Function
End Class
