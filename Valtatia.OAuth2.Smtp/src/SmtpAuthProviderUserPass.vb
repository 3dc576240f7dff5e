' Authenticates an SMTP session with a stored username and password, implementing
' ISmtpAuthProvider through the LOGIN, PLAIN and CRAM-MD5 exchanges. A caller can ask CanAuth
' whether a method name is usable, then pass the same name to PerformAuth or PerformAuthAsync,
' which hand off to a private routine that writes AUTH commands and reads replies over the
' SmtpConnection. Each routine needs a 334 reply before sending credentials and a 235 reply at the
' end, and throws MailException otherwise. The synchronous and asynchronous routines send the same
' bytes in the same order, and the async ones pass the cancellation token to every read and write.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

Public Class SmtpAuthProviderUserPass

    Implements ISmtpAuthProvider

    Public Property Username As String

    Public Property Password As String

    ''' <summary>
    ''' LOGIN and PLAIN default to enabled and CRAM-MD5 to disabled; these flags are read only by
    ''' CanAuth.
    ''' </summary>
    Public Property EnableAuthMethodLogin As Boolean = True

    Public Property EnableAuthMethodPlain As Boolean = True

    Public Property EnableAuthMethodCramMd5 As Boolean = False

    ''' <summary>
    ''' Returns False when either credential is Nothing. Method names are matched case-sensitively,
    ''' and the name "BASIC" is the one that selects the PLAIN exchange. The flags and null checks
    ''' are applied only here, and PerformAuth does not repeat them.
    ''' </summary>
    Public ReadOnly Property CanAuth(authMethod As String) As Boolean
        Get
            If Username Is Nothing Then Return False
            If Password Is Nothing Then Return False
            Select Case authMethod
                Case "LOGIN"
                    Return EnableAuthMethodLogin
                Case "BASIC"
                    Return EnableAuthMethodPlain
                Case "CRAM-MD5"
                    Return EnableAuthMethodCramMd5
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Shared UTF-8 encoder for the credentials and the CRAM-MD5 response; GetBytes output carries
    ''' no byte-order mark.
    ''' </summary>
    Private Shared ReadOnly _encoding As UTF8Encoding = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)

    Public Sub New()
    End Sub

    Public Sub New(username As String, password As String)
        Me.Username = username
        Me.Password = password
    End Sub

    ''' <summary>
    ''' Any name other than the three CanAuth accepts raises MailException before anything is
    ''' written to the connection.
    ''' </summary>
    Public Sub PerformAuth(client As ExtendedSmtpClient, authMethod As String, connection As SmtpConnection) Implements ISmtpAuthProvider.PerformAuth
        Select Case authMethod
            Case "LOGIN"
                Me.PerformAuthLogin(connection)
            Case "BASIC"
                Me.PerformAuthPlain(connection)
            Case "CRAM-MD5"
                Me.PerformAuthCramMd5(connection)
            Case Else
                Throw New MailException("Unsupported authentication method selected.")
        End Select
    End Sub

    ''' <summary>
    ''' Three round trips: the AUTH LOGIN command, then the base64 username, then the base64
    ''' password, each sent only after a reply beginning "334 ". The final reply must begin "235 ".
    ''' Because of the trailing space in the prefix, a continuation reply such as "334-..." counts
    ''' as a rejection.
    ''' </summary>
    Private Sub PerformAuthLogin(connection As SmtpConnection)
        connection.WriteLine("AUTH LOGIN")
        Dim line As String = connection.ReadLine()
        If Not line.StartsWith("334 ") Then
            Throw New MailException("Server rejected login request: " & line)
        End If
        connection.WriteLine(Convert.ToBase64String(_encoding.GetBytes(Me.Username)))
        line = connection.ReadLine()
        If Not line.StartsWith("334 ") Then
            Throw New MailException("Server rejected login username: " & line)
        End If
        connection.WriteLine(Convert.ToBase64String(_encoding.GetBytes(Me.Password)))
        line = connection.ReadLine()
        If Not line.StartsWith("235 ") Then
            Throw New MailException("Server rejected authentication: " & line)
        End If
    End Sub

    ''' <summary>
    ''' Both credentials are encoded before AUTH PLAIN is written, so a Nothing credential throws
    ''' from GetBytes before anything reaches the server.
    ''' </summary>
    Private Sub PerformAuthPlain(connection As SmtpConnection)
        Dim encodedUsername As Byte() = _encoding.GetBytes(Me.Username)
        Dim encodedPassword As Byte() = _encoding.GetBytes(Me.Password)
        connection.WriteLine("AUTH PLAIN")
        Dim line As String = connection.ReadLine()
        If Not line.StartsWith("334 ") Then
            Throw New MailException("Server rejected login request: " & line)
        End If
        ' Lays out username, zero byte, username, zero byte, password, so the username is sent as
        ' both the authorization and authentication identity. New Byte(n - 1) allocates n elements
        ' and leaves the two separators at zero. For username "bob" and password "pw" this gives
        ' 3+1+3+1+2 = 10 bytes, with copies at offsets 0, 4 and 8.
        Dim buf As Byte() = New Byte(encodedUsername.Length + 1 + encodedUsername.Length + 1 + encodedPassword.Length - 1) {}
        Dim idx As Integer = 0
        Array.Copy(encodedUsername, 0, buf, idx, encodedUsername.Length)
        idx += encodedUsername.Length + 1
        Array.Copy(encodedUsername, 0, buf, idx, encodedUsername.Length)
        idx += encodedUsername.Length + 1
        Array.Copy(encodedPassword, 0, buf, idx, encodedPassword.Length)
        connection.WriteLine(Convert.ToBase64String(buf))
        line = connection.ReadLine()
        If Not line.StartsWith("235 ") Then
            Throw New MailException("Server rejected authentication: " & line)
        End If
    End Sub

    Private Sub PerformAuthCramMd5(connection As SmtpConnection)
        Dim encodedPassword As Byte() = _encoding.GetBytes(Me.Password)
        connection.WriteLine("AUTH CRAM-MD5")
        Dim line As String = connection.ReadLine()
        If Not line.StartsWith("334 ") Then
            Throw New MailException("Server rejected login request: " & line)
        End If
        ' The challenge is the base64 text after the four-character "334 " prefix; text that is
        ' not valid base64 makes Convert throw FormatException.
        Dim challenge As Byte() = Convert.FromBase64String(line.Substring(4))
        Dim hash As Byte()
        ' HMAC-MD5 keyed with the UTF-8 password over the raw challenge bytes yields a 16-byte
        ' digest.
        Using md5 As HMACMD5 = New HMACMD5(encodedPassword)
            hash = md5.ComputeHash(challenge)
        End Using
        Dim hashStr As String = String.Empty
        Dim s As Byte
        ' Each byte becomes two lowercase hex digits, so byte 10 becomes "0a" and the digest
        ' becomes 32 characters.
        For Each s In hash
            hashStr += s.ToString("x2")
        Next
        ' The response line is the username, one space and the hex digest, base64-encoded as a
        ' whole.
        hashStr = Me.Username & " " & hashStr
        hashStr = Convert.ToBase64String(_encoding.GetBytes(hashStr))
        connection.WriteLine(hashStr)
        line = connection.ReadLine()
        If Not line.StartsWith("235 ") Then
            Throw New MailException("Server rejected authentication: " & line)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same method names as PerformAuth. An omitted token is the default
    ''' CancellationToken, which never signals cancellation.
    ''' </summary>
    Public Async Function PerformAuthAsync(client As ExtendedSmtpClient,
                                           authMethod As String,
                                           connection As SmtpConnection,
                                           Optional cancellationToken As CancellationToken = Nothing) As Task Implements ISmtpAuthProvider.PerformAuthAsync
        Select Case authMethod
            Case "LOGIN"
                Await Me.PerformAuthLoginAsync(connection, cancellationToken)
            Case "BASIC"
                Await Me.PerformAuthPlainAsync(connection, cancellationToken)
            Case "CRAM-MD5"
                Await Me.PerformAuthCramMd5Async(connection, cancellationToken)
            Case Else
                Throw New MailException("Unsupported authentication method selected.")
        End Select
    End Function

    ''' <summary>
    ''' Follows the same steps as PerformAuthLogin, awaiting each write and read in turn.
    ''' </summary>
    Private Async Function PerformAuthLoginAsync(connection As SmtpConnection, cancellationToken As CancellationToken) As Task
        Await connection.WriteLineAsync("AUTH LOGIN", cancellationToken)
        Dim line As String = Await connection.ReadLineAsync(cancellationToken)
        If Not line.StartsWith("334 ") Then
            Throw New MailException("Server rejected login request: " & line)
        End If
        Await connection.WriteLineAsync(Convert.ToBase64String(_encoding.GetBytes(Me.Username)), cancellationToken)
        line = Await connection.ReadLineAsync(cancellationToken)
        If Not line.StartsWith("334 ") Then
            Throw New MailException("Server rejected login username: " & line)
        End If
        Await connection.WriteLineAsync(Convert.ToBase64String(_encoding.GetBytes(Me.Password)), cancellationToken)
        line = Await connection.ReadLineAsync(cancellationToken)
        If Not line.StartsWith("235 ") Then
            Throw New MailException("Server rejected authentication: " & line)
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as PerformAuthPlain, and a Nothing credential likewise throws before
    ''' AUTH PLAIN is sent.
    ''' </summary>
    Private Async Function PerformAuthPlainAsync(connection As SmtpConnection, cancellationToken As CancellationToken) As Task
        Dim encodedUsername As Byte() = _encoding.GetBytes(Me.Username)
        Dim encodedPassword As Byte() = _encoding.GetBytes(Me.Password)
        Await connection.WriteLineAsync("AUTH PLAIN", cancellationToken)
        Dim line As String = Await connection.ReadLineAsync(cancellationToken)
        If Not line.StartsWith("334 ") Then
            Throw New MailException("Server rejected login request: " & line)
        End If
        ' Uses the same layout and size as the synchronous buffer: username, zero byte, username,
        ' zero byte, password.
        Dim buf As Byte() = New Byte(encodedUsername.Length + 1 + encodedUsername.Length + 1 + encodedPassword.Length - 1) {}
        Dim idx As Integer = 0
        Array.Copy(encodedUsername, 0, buf, idx, encodedUsername.Length)
        idx += encodedUsername.Length + 1
        Array.Copy(encodedUsername, 0, buf, idx, encodedUsername.Length)
        idx += encodedUsername.Length + 1
        Array.Copy(encodedPassword, 0, buf, idx, encodedPassword.Length)
        Await connection.WriteLineAsync(Convert.ToBase64String(buf), cancellationToken)
        line = Await connection.ReadLineAsync(cancellationToken)
        If Not line.StartsWith("235 ") Then
            Throw New MailException("Server rejected authentication: " & line)
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as PerformAuthCramMd5; only the network reads and writes are awaited,
    ''' and the hashing runs synchronously.
    ''' </summary>
    Private Async Function PerformAuthCramMd5Async(connection As SmtpConnection, cancellationToken As CancellationToken) As Task
        Dim encodedPassword As Byte() = _encoding.GetBytes(Me.Password)
        Await connection.WriteLineAsync("AUTH CRAM-MD5", cancellationToken)
        Dim line As String = Await connection.ReadLineAsync(cancellationToken)
        If Not line.StartsWith("334 ") Then
            Throw New MailException("Server rejected login request: " & line)
        End If
        Dim challenge As Byte() = Convert.FromBase64String(line.Substring(4))
        Dim hash As Byte()
        Using md5 As HMACMD5 = New HMACMD5(encodedPassword)
            hash = md5.ComputeHash(challenge)
        End Using
        Dim hashStr As String = String.Empty
        Dim s As Byte
        For Each s In hash
            hashStr += s.ToString("x2")
        Next
        hashStr = Me.Username & " " & hashStr
        hashStr = Convert.ToBase64String(_encoding.GetBytes(hashStr))
        Await connection.WriteLineAsync(hashStr, cancellationToken)
        line = Await connection.ReadLineAsync(cancellationToken)
        If Not line.StartsWith("235 ") Then
            Throw New MailException("Server rejected authentication: " & line)
        End If
    End Function

End Class
