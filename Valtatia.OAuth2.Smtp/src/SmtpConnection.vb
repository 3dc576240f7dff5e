Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' One connection to an SMTP server, plain or inside TLS, read and written line by line. Lines are
''' UTF-8 and end with CRLF.
''' </summary>
Public Class SmtpConnection
    Implements IDisposable

    Private Shared ReadOnly _encoding As UTF8Encoding = New UTF8Encoding(False)

    Private ReadOnly _client As TcpClient
    Private _stream As Stream
    Private _reader As StreamReader
    Private _writer As StreamWriter

    Private Sub New(client As TcpClient)
        _client = client
        SetStream(client.GetStream())
    End Sub

    Public Shared Function Connect(host As String, port As Integer) As SmtpConnection
        Dim client As New TcpClient()
        client.Connect(host, port)
        Return New SmtpConnection(client)
    End Function

    Public Shared Async Function ConnectAsync(host As String, port As Integer) As Task(Of SmtpConnection)
        Dim client As New TcpClient()
        Await client.ConnectAsync(host, port)
        Return New SmtpConnection(client)
    End Function

    ''' <summary>
    ''' Runs the TLS handshake on the open connection; everything after it is encrypted. Used at once
    ''' for SSL, and after the server's 220 reply to STARTTLS.
    ''' </summary>
    Public Sub StartTls(host As String, certificateCallback As RemoteCertificateValidationCallback)
        Dim sslStream As New SslStream(_stream, False, certificateCallback)
        sslStream.AuthenticateAsClient(host)
        SetStream(sslStream)
    End Sub

    Public Async Function StartTlsAsync(host As String, certificateCallback As RemoteCertificateValidationCallback) As Task
        Dim sslStream As New SslStream(_stream, False, certificateCallback)
        Await sslStream.AuthenticateAsClientAsync(host)
        SetStream(sslStream)
    End Function

    Private Sub SetStream(stream As Stream)
        _stream = stream
        _reader = New StreamReader(stream, _encoding, False, 1024, True)
        _writer = New StreamWriter(stream, _encoding, 4096, True) With {.NewLine = vbCrLf}
    End Sub

    Public Sub WriteLine(line As String)
        WriteLines({line})
    End Sub

    ''' <summary>
    ''' Writes the lines and sends them together.
    ''' </summary>
    Public Sub WriteLines(lines As IEnumerable(Of String))
        For Each line In lines
            _writer.WriteLine(line)
        Next
        _writer.Flush()
    End Sub

    ''' <summary>
    ''' One line of the server's reply, without its CRLF. A closed connection raises a MailException.
    ''' </summary>
    Public Function ReadLine() As String
        Return CheckLine(_reader.ReadLine())
    End Function

    Public Function WriteLineAsync(line As String, Optional cancellationToken As CancellationToken = Nothing) As Task
        Return WriteLinesAsync({line}, cancellationToken)
    End Function

    Public Async Function WriteLinesAsync(lines As IEnumerable(Of String), Optional cancellationToken As CancellationToken = Nothing) As Task
        For Each line In lines
            cancellationToken.ThrowIfCancellationRequested()
            Await _writer.WriteLineAsync(line)
        Next
        Await _writer.FlushAsync()
    End Function

    Public Async Function ReadLineAsync(Optional cancellationToken As CancellationToken = Nothing) As Task(Of String)
        cancellationToken.ThrowIfCancellationRequested()
        Return CheckLine(Await _reader.ReadLineAsync())
    End Function

    Private Shared Function CheckLine(line As String) As String
        If line Is Nothing Then
            Throw New MailException("The server closed the connection.")
        End If
        Return line
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _stream.Dispose()
        _client.Close()
    End Sub
End Class
