' SMTP server stand-in: starts SmtpServer with the settings in SmtpServerStandIn.exe.config (App.config)
' and runs until it is stopped (Ctrl+C).
Imports System.Configuration
Imports System.Threading

''' <summary>
''' Starts SmtpServer configured from app settings, users and tokens read as "name:value;" lists,
''' and blocks forever.
''' </summary>
Public Module Program

    Public Sub Main()
        Dim settings = ConfigurationManager.AppSettings
        Dim server As New SmtpServer(CInt(settings("Port")), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, settings("MailFolder"))) With {
            .AuthRequired = CBool(settings("AuthRequired"))}
        ReadPairs(settings("Users"), server.Passwords)
        ReadPairs(settings("AccessTokens"), server.AccessTokens)
        server.Start()
        Console.WriteLine($"SMTP stand-in on 127.0.0.1:{server.Port}, writing mail to {IO.Path.GetFullPath(server.MailFolder)}")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Sub ReadPairs(value As String, target As Dictionary(Of String, String))
        For Each pair In If(value, String.Empty).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = pair.Split({":"c}, 2)
            target(parts(0).Trim()) = parts(1).Trim()
        Next
    End Sub
End Module
