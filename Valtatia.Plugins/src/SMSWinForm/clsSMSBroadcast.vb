Imports System.Net
Namespace SMSWinForm
''' <summary>
''' Sends text messages through the SMS gateway's HTTP API at APIURL (SMS config "SMSBroadcastAPIURL"):
''' one GET with the credentials, sender, numbers and text. The gateway answers one line per number,
''' starting "OK:", or "BAD:" / "ERROR:" for a number or request it refused.
''' </summary>
Public Class clsSMSBroadcast
    Public Property APIURL As String
    Public Property Username As String
    Public Property Password As String
    Public Property From As String

    ''' <summary>strTo is one number or a comma-separated list. A refused request throws with the gateway's answer.</summary>
    Public Sub Send(ByVal strTo As String, ByVal strMessage As String)
        Dim strQuery As String = "username=" & Uri.EscapeDataString(Username) & "&password=" & Uri.EscapeDataString(Password) &
            "&to=" & Uri.EscapeDataString(strTo) & "&from=" & Uri.EscapeDataString(From) & "&message=" & Uri.EscapeDataString(strMessage)
        Dim strAnswer As String
        Using wc As New WebClient()
            strAnswer = wc.DownloadString(APIURL & If(APIURL.Contains("?"), "&", "?") & strQuery)
        End Using
        For Each strLine As String In strAnswer.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If strLine.StartsWith("BAD", StringComparison.OrdinalIgnoreCase) OrElse strLine.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
                Throw New ApplicationException("clsSMSBroadcast.Send: " & strLine)
            End If
        Next
    End Sub
End Class
End Namespace
