' Stand-in for the PCS service's settings: the site's culture, the connection strings, the mail server, the
' plug-in folders, the log file and the folders that the stand-in services write to, read from PcsServiceHost.exe.config.
Imports System.Configuration

Public Class HostSettings
    ''' <summary>The culture of the site's Windows, that tasks run under.</summary>
    Public Property Culture As String = "en-AU"
    Public Property PcsConnectionString As String
    Public Property SmsConnectionString As String
    Public Property PluginFolders As New List(Of String)
    Public Property LogFile As String
    Public Property SmtpServer As String
    Public Property SmtpPort As Integer = 25
    Public Property SmtpUser As String
    Public Property SmtpPassword As String
    Public Property SmtpEnableSsl As Boolean
    Public Property SmtpFrom As String
    Public Property SmtpPickupFolder As String
    Public Property ReportFolder As String
    Public Property LabelFolder As String

    ''' <summary>Reads the program's own configuration file.</summary>
    Public Shared Function Load() As HostSettings
        Dim strBase As String = AppDomain.CurrentDomain.BaseDirectory
        Return New HostSettings With {
            .Culture = Setting("Culture"),
            .PcsConnectionString = ConfigurationManager.ConnectionStrings("PCS").ConnectionString,
            .SmsConnectionString = ConfigurationManager.ConnectionStrings("SMS").ConnectionString,
            .PluginFolders = LoadPluginFolders(),
            .LogFile = FullPath(strBase, Setting("LogFile")),
            .SmtpServer = Setting("SmtpServer"),
            .SmtpPort = CInt(Setting("SmtpPort")),
            .SmtpUser = Setting("SmtpUser"),
            .SmtpPassword = Setting("SmtpPassword"),
            .SmtpEnableSsl = CBool(Setting("SmtpEnableSsl")),
            .SmtpFrom = Setting("SmtpFrom"),
            .SmtpPickupFolder = FullPath(strBase, Setting("SmtpPickupFolder")),
            .ReportFolder = FullPath(strBase, Setting("ReportFolder")),
            .LabelFolder = FullPath(strBase, Setting("LabelFolder"))}
    End Function

    ''' <summary>The program's PluginFolders setting, each folder from its RepoRoot setting (from the program's folder).</summary>
    Public Shared Function LoadPluginFolders() As List(Of String)
        Dim strRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Setting("RepoRoot")))
        Return Setting("PluginFolders").Split(";"c).Where(Function(s) s.Trim() <> "").Select(Function(s) Path.Combine(strRoot, s.Trim())).ToList()
    End Function

    Private Shared Function Setting(strKey As String) As String
        Return If(ConfigurationManager.AppSettings(strKey), "")
    End Function

    Private Shared Function FullPath(strBase As String, strPath As String) As String
        Return If(String.IsNullOrWhiteSpace(strPath), Nothing, Path.GetFullPath(Path.Combine(strBase, strPath)))
    End Function
End Class
