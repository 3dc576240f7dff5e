' SMTP server stand-in: takes mail on a loopback port for the project's runs and tests, in place of
' a real mail server. It offers AUTH LOGIN, PLAIN, CRAM-MD5 and XOAUTH2, checks the credentials it was
' given, and writes each accepted message as a .eml file in MailFolder, headed by the envelope
' (X-Envelope-From, X-Envelope-To). No TLS, no relaying.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Public Class SmtpServer

    Private ReadOnly _listener As TcpListener

    Public ReadOnly Property Port As Integer
    Public Property MailFolder As String
    Public Property AuthRequired As Boolean = True

    ''' <summary>
    ''' User name to password, for LOGIN, PLAIN and CRAM-MD5.
    ''' </summary>
    Public ReadOnly Property Passwords As New Dictionary(Of String, String)

    ''' <summary>
    ''' User name to access token, for XOAUTH2.
    ''' </summary>
    Public ReadOnly Property AccessTokens As New Dictionary(Of String, String)

    ''' <summary>
    ''' Port 0 takes any free port; Port then tells which, once started.
    ''' </summary>
    Public Sub New(port As Integer, mailFolder As String)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _Port = port
        Me.MailFolder = mailFolder
    End Sub

    Public Sub Start()
        Directory.CreateDirectory(MailFolder)
        _listener.Start()
        _Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim thread As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim client = _listener.AcceptTcpClient()
                Dim thread As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                thread.Start()
            Loop
        Catch ex As SocketException
            ' Stopped.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim encoding As New UTF8Encoding(False)
            Dim reader As New StreamReader(client.GetStream(), encoding)
            Dim writer As New StreamWriter(client.GetStream(), encoding) With {.NewLine = vbCrLf, .AutoFlush = True}
            Dim authenticated = False
            Dim sender As String = Nothing
            Dim recipients As New List(Of String)
            writer.WriteLine("220 localhost SMTP stand-in ready")
            Try
                Do
                    ' Lines are read whole with no length limit, while the SMTP standard caps a
                    ' command line at 512 octets.
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim verb = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "HELO"
                            writer.WriteLine("250 localhost")
                        Case "EHLO"
                            writer.WriteLine("250-localhost")
                            writer.WriteLine("250-AUTH LOGIN PLAIN CRAM-MD5 XOAUTH2")
                            writer.WriteLine("250 8BITMIME")
                        Case "AUTH"
                            If authenticated Then
                                writer.WriteLine("503 Already authenticated")
                            ElseIf Authenticate(line, reader, writer) Then
                                authenticated = True
                                writer.WriteLine("235 2.7.0 Authentication successful")
                            Else
                                writer.WriteLine("535 5.7.8 Authentication credentials invalid")
                            End If
                        Case "MAIL"
                            If AuthRequired AndAlso Not authenticated Then
                                writer.WriteLine("530 5.7.0 Authentication required")
                            Else
                                sender = Address(line)
                                recipients.Clear()
                                writer.WriteLine("250 OK")
                            End If
                        Case "RCPT"
                            If sender Is Nothing Then
                                writer.WriteLine("503 Need MAIL first")
                            Else
                                recipients.Add(Address(line))
                                writer.WriteLine("250 OK")
                            End If
                        Case "DATA"
                            If recipients.Count = 0 Then
                                writer.WriteLine("503 Need RCPT first")
                            Else
                                writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                                Dim file = WriteMessage(reader, sender, recipients)
                                writer.WriteLine("250 OK queued as " & Path.GetFileName(file))
                                Console.WriteLine($"Mail from {sender} to {String.Join(", ", recipients)}: {file}")
                                sender = Nothing
                                recipients.Clear()
                            End If
                        Case "RSET"
                            sender = Nothing
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "NOOP"
                            writer.WriteLine("250 OK")
                        Case "QUIT"
                            writer.WriteLine("221 Bye")
                            Exit Do
                        Case Else
                            ' VRFY and EXPN also land here with 502, though the SMTP standard
                            ' counts VRFY among the commands every server implements.
                            writer.WriteLine("502 Command not implemented")
                    End Select
                Loop
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Runs one AUTH exchange; an initial response may come with the command.
    ''' </summary>
    Private Function Authenticate(line As String, reader As StreamReader, writer As StreamWriter) As Boolean
        Dim parts = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim mechanism = If(parts.Length > 1, parts(1).ToUpperInvariant(), String.Empty)
        Dim initial = If(parts.Length > 2, parts(2), Nothing)
        Dim user As String
        Dim secret As String = Nothing
        Try
            ' A missing or unoffered mechanism falls through to False and so gets 535 from Serve,
            ' where a standard server answers 504 for an unsupported mechanism.
            Select Case mechanism
                Case "LOGIN"
                    writer.WriteLine("334 " & Convert.ToBase64String(Encoding.ASCII.GetBytes("Username:")))
                    user = Decode(reader.ReadLine())
                    writer.WriteLine("334 " & Convert.ToBase64String(Encoding.ASCII.GetBytes("Password:")))
                    Return Passwords.TryGetValue(user, secret) AndAlso secret = Decode(reader.ReadLine())
                Case "PLAIN"
                    ' authorization identity NUL user NUL password
                    Dim fields = Decode(If(initial, Prompt(reader, writer))).Split(ChrW(0))
                    user = fields(1)
                    Return fields.Length = 3 AndAlso Passwords.TryGetValue(user, secret) AndAlso secret = fields(2)
                Case "CRAM-MD5"
                    Dim challenge = $"<{Guid.NewGuid():N}@localhost>"
                    writer.WriteLine("334 " & Convert.ToBase64String(Encoding.ASCII.GetBytes(challenge)))
                    Dim answer = Decode(reader.ReadLine()).Split(" "c)
                    user = answer(0)
                    If Not Passwords.TryGetValue(user, secret) Then Return False
                    Using hmac As New HMACMD5(Encoding.UTF8.GetBytes(secret))
                        Dim digest = String.Concat(hmac.ComputeHash(Encoding.ASCII.GetBytes(challenge)).Select(Function(b) b.ToString("x2")))
                        Return answer.Length = 2 AndAlso answer(1) = digest
                    End Using
                Case "XOAUTH2"
                    ' user=NAME ^A auth=Bearer TOKEN ^A ^A
                    Dim fields = Decode(If(initial, Prompt(reader, writer))).Split(ChrW(1))
                    Dim token = fields.FirstOrDefault(Function(f) f.StartsWith("auth=Bearer "))
                    user = fields.FirstOrDefault(Function(f) f.StartsWith("user="))?.Substring(5)
                    Return user IsNot Nothing AndAlso token IsNot Nothing AndAlso
                        AccessTokens.TryGetValue(user, secret) AndAlso secret = token.Substring(12)
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is ArgumentNullException
            ' Not Base64, or too few fields: refused below.
        End Try
        Return False
    End Function

    Private Shared Function Prompt(reader As StreamReader, writer As StreamWriter) As String
        writer.WriteLine("334 ")
        Return reader.ReadLine()
    End Function

    Private Shared Function Decode(base64 As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(base64))
    End Function

    ''' <summary>
    ''' The address inside &lt;&gt; of "MAIL FROM:&lt;a@b&gt;" or "RCPT TO:&lt;a@b&gt;".
    ''' </summary>
    Private Shared Function Address(line As String) As String
        Dim text = line.Substring(line.IndexOf(":"c) + 1).Trim()
        Return text.Trim("<"c, ">"c).Split(">"c)(0)
    End Function

    ''' <summary>
    ''' Reads the DATA lines up to the lone ".", removes the dot-stuffing and writes the file.
    ''' </summary>
    Private Function WriteMessage(reader As StreamReader, sender As String, recipients As List(Of String)) As String
        Dim lines As New List(Of String) From {
            $"X-Envelope-From: <{sender}>",
            $"X-Envelope-To: {String.Join(", ", recipients.Select(Function(r) $"<{r}>"))}"}
        Do
            Dim line = reader.ReadLine()
            If line Is Nothing Then Throw New IOException("Connection closed inside DATA.")
            If line = "." Then Exit Do
            lines.Add(If(line.StartsWith("."), line.Substring(1), line))
        Loop
        Dim file = Path.Combine(MailFolder, $"{Date.Now:yyyyMMdd-HHmmss}-{Guid.NewGuid():N}.eml")
        IO.File.WriteAllText(file, String.Join(vbCrLf, lines) & vbCrLf, New UTF8Encoding(False))
        Return file
    End Function
End Class
