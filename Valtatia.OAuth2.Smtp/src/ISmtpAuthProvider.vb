' Defines how an extended SMTP client is authenticated on a connection, in blocking and
' cancellable asynchronous forms.
Imports System.Threading

Public Interface ISmtpAuthProvider
    Sub PerformAuth(client As ExtendedSmtpClient, authMethod As String, connection As SmtpConnection)
    ''' <summary>
    ''' An omitted token defaults to Nothing, which is CancellationToken.None, so the call cannot be
    ''' cancelled.
    ''' </summary>
    Function PerformAuthAsync(client As ExtendedSmtpClient, authMethod As String, connection As SmtpConnection, Optional cancellationToken As CancellationToken = Nothing) As Task
End Interface
