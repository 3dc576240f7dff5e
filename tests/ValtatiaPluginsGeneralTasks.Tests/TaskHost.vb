Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>Runs this part's tasks as the PCS service stand-in does, on the SQL Server stand-in, with an
''' in-process SMTP stand-in and the HQ web service stand-in.</summary>
Public Module TaskHost
    Public Const PCS As String = "Data Source=127.0.0.1,14330;Initial Catalog=PCS;User ID=sa;Password=standin"
    Public Const SMS As String = "Data Source=127.0.0.1,14330;Initial Catalog=SMS;User ID=sa;Password=standin"
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "gt" & Guid.NewGuid().ToString("N").Substring(0, 8))).FullName
    Private ReadOnly m_lazyMail As New Lazy(Of SmtpServerStandIn.SmtpServer)(
        Function()
            Dim ssServer As New SmtpServerStandIn.SmtpServer(0, Path.Combine(Folder, "mail")) With {.AuthRequired = False}
            ssServer.Start()
            Return ssServer
        End Function)
    Private ReadOnly m_lazyCatalog As New Lazy(Of PcsServiceHost.PluginCatalog)(Function() New PcsServiceHost.PluginCatalog({AppDomain.CurrentDomain.BaseDirectory}))
    Public ReadOnly HQ As New Lazy(Of HqWebService)(Function() New HqWebService(SiteDatabase("HQ_PCS", "PCS"), SiteDatabase("HQ_SMS", "SMS")))

    ''' <summary>The site's databases with every plug-in's tables, as the host brings them up to date before a task runs.</summary>
    Private ReadOnly m_lazySite As New Lazy(Of String)(Function() SiteDatabase("PCS", "PCS") & SiteDatabase("SMS", "SMS"))

    ''' <summary>A fresh key for this run's rows, once the tables for them exist.</summary>
    Public Function NewKey() As String
        Dim strSite = m_lazySite.Value
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Public Function Exec(strConnection As String, strSql As String, ParamArray arrValues As Object()) As Object
        Using scConnection As New SqlConnection(strConnection), scCommand As New SqlCommand(strSql, scConnection)
            For i = 0 To arrValues.Length - 1
                scCommand.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            scConnection.Open()
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    Public Sub SetConfig(strKey As String, strValue As String, Optional strPcs As String = PCS)
        Dim csConfig As New PcsServiceHost.ConfigService(New PcsServiceHost.HostSettings With {.PcsConnectionString = strPcs})
        csConfig.PcsConfigValue(strKey) = strValue
    End Sub

    ''' <summary>A database on the SQL Server stand-in with the site's tables (from its schema script) and those that every
    ''' plug-in declares, made as the HQ web service stand-in makes HQ's.</summary>
    Public Function SiteDatabase(strName As String, strSite As String) As String
        Dim strConnection = PCS.Replace("Catalog=PCS", "Catalog=" & strName)
        Dim strRoot = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..")
        HqWebService.CreateSiteTables(strConnection, Path.Combine(strRoot, "stubs", "SqlServerStandIn", "schema", strSite & ".sql"),
                                      New PcsServiceHost.PluginCatalog(Directory.GetDirectories(strRoot, "Valtatia.*").Select(Function(d) Path.Combine(d, "src", "bin", "Debug"))), strSite = "PCS")
        Return strConnection
    End Function

    ''' <summary>A species of its own with one product, for the HQ order tasks.</summary>
    Public Function SeedSpecieProduct(strKey As String, Optional strPcs As String = PCS) As Long
        Dim intSpecie = NextCode(strPcs, "Specie", "fldSpecieCode")
        Dim lngEan As Long = New Random().Next(100000000, 999999999)
        Exec(strPcs, "INSERT INTO Specie (fldSpecieCode, fldSpecieDescription) VALUES (@p0, @p1)", intSpecie, "S" & strKey)
        Dim intType = Exec(strPcs, "INSERT INTO ProductType (fldProductTypeDescription) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "T" & strKey)
        Exec(strPcs, "INSERT INTO Product (fldProductCode, fldProductDescription, fldProductEANBarcode, fldSpecieCode, fldProductTypeID, fldProductActive, fldProductLevel, fldProductLevelWeight, fldProductMinLevel, fldProductMaxLevel, fldProductLevelDays, fldProductLevelDays2, fldProductShelfSize, fldProductHideReplenishment)" &
            " VALUES (@p0, @p0, @p1, @p2, @p3, 1, 2, 0, 3, 10, '1234567', '', 4, 0)", "H" & strKey, lngEan, intSpecie, intType)
        SetConfig("DefaultHQWebService", HQ.Value.Url, strPcs)
        SetConfig("RemoteOrdersRemoteSMSCompanyID", "77", strPcs)
        Return lngEan
    End Function

    ''' <summary>A code that the table's smallint key column does not hold yet.</summary>
    Public Function NextCode(strConnection As String, strTable As String, strColumn As String) As Integer
        Return CInt(Exec(strConnection, $"SELECT COALESCE(MAX({strColumn}), 999) + 1 FROM [{strTable}]"))
    End Function

    ''' <summary>Runs the task by its name through the host's catalog and runner.</summary>
    Public Sub Run(strTask As String, Optional dicParams As Dictionary(Of String, String) = Nothing, Optional strSms As String = SMS, Optional strPcs As String = PCS)
        Dim pcCatalog = m_lazyCatalog.Value
        Dim ptTask = pcCatalog.FindTask(strTask)
        Assert.NotNull(ptTask)
        PcsServiceHost.TaskRunner.RunAsync(pcCatalog, ptTask, If(dicParams, New Dictionary(Of String, String)), New PcsServiceHost.HostSettings With {
            .PcsConnectionString = strPcs, .SmsConnectionString = strSms, .SmtpServer = "127.0.0.1", .SmtpPort = m_lazyMail.Value.Port,
            .SmtpFrom = "pcs@localhost", .ReportFolder = Path.Combine(Folder, "reports"), .LabelFolder = Path.Combine(Folder, "labels")}).Wait()
        ' Mono's MailMessage.Dispose leaves attached files open; their finalizers close them, as the end of a host process would.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>The mails received that hold the text, with their base64 parts decoded.</summary>
    Public Function Mails(strText As String) As List(Of String)
        Dim strFolder = m_lazyMail.Value.MailFolder
        Return Directory.GetFiles(strFolder, "*.eml").Select(Function(f) Decoded(File.ReadAllText(f))).Where(Function(m) m.Contains(strText)).ToList()
    End Function

    Private Function Decoded(strMail As String) As String
        Return Regex.Replace(strMail, "(?<=base64\r?\n(?:[^\r\n]+\r?\n)*\r?\n)([A-Za-z0-9+/=]+\r?\n)+",
                             Function(m) Text.Encoding.UTF8.GetString(Convert.FromBase64String(Regex.Replace(m.Value, "\s", ""))) & vbCrLf)
    End Function
End Module
