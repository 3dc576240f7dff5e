Imports System.Data.SqlClient
Imports System.IO
Imports ClosedXML.Excel
Imports SmtpServerStandIn

''' <summary>Both tasks run through the PCS service stand-in on the SQL Server stand-in (started by .ci/run),
''' on a report definition of their own, and mail the SMTP stand-in run in process.</summary>
Public Class JobTests
    Implements IDisposable

    Private Const PCS As String = "Data Source=127.0.0.1,14330;Initial Catalog=PCS;User ID=sa;Password=standin"
    Private ReadOnly m_strKey As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly m_strFolder As String = Path.Combine(Path.GetTempPath(), m_strKey)
    Private ReadOnly m_ssServer As New SmtpServer(0, Path.Combine(m_strFolder, "mail"))

    Public Sub New()
        m_ssServer.Passwords("pcs@example.com") = "secret"
        m_ssServer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_ssServer.Stop()
        Directory.Delete(m_strFolder, True)
    End Sub

    Private Shared Function Exec(strSql As String, ParamArray arrValues As Object()) As Object
        Using scConnection As New SqlConnection(PCS), scCommand As New SqlCommand(strSql, scConnection)
            For i = 0 To arrValues.Length - 1
                scCommand.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            scConnection.Open()
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Runs the task on a report that lists the definitions of the given category with the day
    ''' its "Day" parameter formula gives, and returns the lines of the mails it sent.</summary>
    Private Function RunTask(strTask As String, strCategory As String, Optional strReport As String = "Daily") As String()
        Dim gID = Guid.NewGuid()
        Exec("INSERT INTO ReportDefinition (ReportDefinitionID, ReportDefinitionDatabase, ReportDefinitionCategory, ReportDefinitionName, ReportDefinitionSql, ReportDefinitionReport) VALUES (@p0, 'PCS', @p1, 'Daily', @p2, 'layout')",
             gID, m_strKey, "SELECT ReportDefinitionName AS Report, @Day AS Day FROM ReportDefinition WHERE ReportDefinitionCategory = @Category")
        Exec("INSERT INTO ReportDefinitionParam (ReportDefinitionID, ReportDefinitionParamOrder, ReportDefinitionParamName, ReportDefinitionParamDataType, ReportDefinitionParamLabel) VALUES (@p0, 1, '@Day', 'Date', 'Day'), (@p0, 2, '@Category', 'String', 'Category')", gID)
        Dim hsSettings As New PcsServiceHost.HostSettings With {.PcsConnectionString = PCS, .SmtpServer = "127.0.0.1", .SmtpPort = m_ssServer.Port, .SmtpUser = "pcs@example.com",
            .SmtpPassword = "secret", .SmtpFrom = "pcs@localhost", .ReportFolder = Path.Combine(m_strFolder, "reports")}
        Dim dicParams As New Dictionary(Of String, String) From {{"Category", m_strKey}, {"Report", strReport}, {"SendTo", "a@example.com; b@example.com"}, {"MailSubject", "Daily " & m_strKey},
            {"ParamDay", "ADD_DAYS(TRUNC_DATE(NOW()), -1)"}, {"ParamCategory", """" & strCategory & """"}, {"SkipEmptyReport", "True"}}
        Dim pcCatalog As New PcsServiceHost.PluginCatalog({AppDomain.CurrentDomain.BaseDirectory})
        PcsServiceHost.TaskRunner.RunAsync(pcCatalog, pcCatalog.FindTask(strTask), dicParams, hsSettings).Wait()
        Return Directory.GetFiles(m_ssServer.MailFolder).SelectMany(AddressOf File.ReadAllLines).ToArray()
    End Function

    ''' <summary>The Base64 lines of the named attachment in a written mail, decoded.</summary>
    Private Shared Function Attachment(astrLines As String(), strName As String) As Byte()
        Dim intStart = Array.FindIndex(astrLines, Function(l) l.Contains(strName)) + 1
        Dim intBody = Array.IndexOf(astrLines, String.Empty, intStart) + 1
        Return Convert.FromBase64String(String.Concat(astrLines.Skip(intBody).TakeWhile(Function(l) l <> String.Empty AndAlso Not l.StartsWith("--"))))
    End Function

    <Fact>
    Public Sub ScheduledReportsMailsTheRenderedReport()
        Dim astrMail = RunTask("E-mail scheduled PCS reports", m_strKey)

        Assert.Contains("Subject: Daily " & m_strKey, astrMail)
        Assert.Contains(astrMail, Function(l) l.Contains("Daily.pdf"))
        ' The renderer's stand-in writes the data and parameters it was given.
        Dim strReport = File.ReadAllText(Directory.GetFiles(Path.Combine(m_strFolder, "reports")).Single())
        ' The task runs under the site's culture.
        Dim strDay = Convert.ToString(Date.Today.AddDays(-1), New Globalization.CultureInfo("en-AU"))
        Assert.Contains("Day = " & strDay, strReport)
        Assert.Contains("Daily" & vbTab & strDay, strReport)

        Dim ex = Assert.Throws(Of AggregateException)(Function() RunTask("E-mail scheduled PCS reports", m_strKey, "Weekly"))
        Assert.Equal("Report named ""Weekly"" was not found.", ex.InnerException.Message)
    End Sub

    <Fact>
    Public Sub ExcelReportMailsTheDataAndSkipsAnEmptyOne()
        Assert.Empty(RunTask("E-mail scheduled PCS Excel", "no such category"))

        Dim astrMail = RunTask("E-mail scheduled PCS Excel", m_strKey)

        Assert.Contains(astrMail, Function(l) l.StartsWith("X-Envelope-To") AndAlso l.Contains("a@example.com") AndAlso l.Contains("b@example.com"))
        Using wbExcel As New XLWorkbook(New MemoryStream(Attachment(astrMail, "Daily.xlsx")))
            Dim wsData = wbExcel.Worksheet("Report Data")
            Assert.Equal({"Report", "Day"}, {wsData.Cell(1, 1).GetString(), wsData.Cell(1, 2).GetString()})
            ' Two definitions of this category now stand (one a run), so the report lists two rows.
            Assert.Equal({"Daily", "Daily"}, {wsData.Cell(2, 1).GetString(), wsData.Cell(3, 1).GetString()})
            Assert.Equal(Date.Today.AddDays(-1), wsData.Cell(2, 2).GetDateTime())
        End Using
    End Sub

End Class
