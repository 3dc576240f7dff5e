Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq
Imports Valtatia.Logging
Imports Valtatia.PcsServicePlugins.Garrolor

''' <summary>Runs the task through the PCS service stand-in on the SQL Server stand-in (started by .ci/run)
''' and the Garrolor stand-in.</summary>
Public Class GarrolorUploadTests
    ''' <summary>
    ''' Both catalogs sit on the same local server and the rows written there are not removed, so
    ''' every row this test adds carries the per-run key.
    ''' </summary>
    Private Const SMS As String = "Data Source=127.0.0.1,14330;Initial Catalog=SMS;User ID=sa;Password=standin"
    Private Const PCS As String = "Data Source=127.0.0.1,14330;Initial Catalog=PCS;User ID=sa;Password=standin"

    Private Shared Function Exec(strConnection As String, strSql As String, ParamArray arrValues As Object()) As Object
        Using scConnection As New SqlConnection(strConnection), scCommand As New SqlCommand(strSql, scConnection)
            For i = 0 To arrValues.Length - 1
                scCommand.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            scConnection.Open()
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub UploadsOrdersWithItemsAndMarksThemSynchronised()
        ' Eight hex characters keep this run's account IDs, product code, freight description and
        ' temp folder apart from rows and folders left by earlier runs.
        Dim strKey As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The SMS tables come from the site's schema script; the PCS [Transaction] table from the plug-in that declares it (part 005), as the host applies it.
        PcsServiceHost.SchemaUpdater.Apply(PCS, New Valtatia.PcsServicePlugins.SyleTia.DatabaseSchemaSource().GetPcsDatabaseSchemaXml())
        ' The same description is handed to the task below as FreightCompanyDescription.
        Dim intFreight = Exec(SMS, "INSERT INTO FreightCompany (FreightCompanyDescription) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "G" & strKey)
        ' State and suburb keys are not identities here, so one random value from 100000 to 999998
        ' is used for both.
        Dim intID As Integer = New Random().Next(100000, 999999)
        Exec(SMS, "INSERT INTO State (StateID, StateName) VALUES (@p0, 'NT')", intID)
        Exec(SMS, "INSERT INTO Suburb (SuburbID, SuburbName, SuburbPostcode) VALUES (@p0, 'Darwin', '0800')", intID)
        Dim strAddress As String = New String("a"c, 99) & New String("b"c, 120)
        Dim intCompany = Exec(SMS, "INSERT INTO Company (CompanyName, CompanyAddress, SuburbID, StateID, CompanyInactive) VALUES ('C', @p0, @p1, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", strAddress, intID, False)
        Dim intProduct = Exec(SMS, "INSERT INTO Product (ProductPLUCode, ProductInactive) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", "P" & strKey, False)
        Dim strInsertOrder = "INSERT INTO Orders (OrderAccountID, CompanyID, FreightCompanyID, OrderCheckoutDate, OrderIsSync) VALUES (@p0, @p1, @p2, @p3, @p4); SELECT CAST(SCOPE_IDENTITY() AS int)"
        Dim intOrder = Exec(SMS, strInsertOrder, "A" & strKey, intCompany, intFreight, Date.Today.AddDays(3), False)
        ' A second order with no OrdersDetails row, which must stay unsynchronised and be reported
        ' in both the log and the mail.
        Dim intEmptyOrder = Exec(SMS, strInsertOrder, "B" & strKey, intCompany, intFreight, Date.Today.AddDays(3), False)
        Exec(SMS, "INSERT INTO OrdersDetails (OrderID, ProductID) VALUES (@p0, @p1)", intOrder, intProduct)
        ' The transaction is tied to the first order by fldTransactionOrderID; its identity after
        ' the PO prefix is the box barcode the delivery must carry.
        Dim intTransaction = Exec(PCS, "INSERT INTO [Transaction] (fldProductCode, fldGradeCode, fldTransactionFresh, fldPackageCode, fldTransactionDateTime, fldTransactionExpiryOffset, fldTransactionExpiryDate," &
            " fldTransactionNetWeight, fldTransactionExport, fldOperatorCode, fldTransactionCarton, fldTransactionOrderID) VALUES (@p0, 'G', @p1, 'K', @p2, 0, @p2, 1, @p1, 1, @p1, @p3); SELECT CAST(SCOPE_IDENTITY() AS int)",
            "P" & strKey, False, Date.Today, intOrder)

        ' The Garrolor stand-in delivers on Mondays only, so the delivery date is the first Monday on or after checkout.
        Dim tlPort As New TcpListener(IPAddress.Loopback, 0)
        ' Binding to port 0 lets the OS pick a free port; the listener is stopped at once so the
        ' server thread can take that number.
        tlPort.Start()
        Dim strBaseUri = "http://127.0.0.1:" & CType(tlPort.LocalEndpoint, IPEndPoint).Port & "/"
        tlPort.Stop()
        Dim strFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), strKey)).FullName
        ' A background thread does not keep the test process alive afterwards; "k" matches the
        ' ApiKey parameter given to the task.
        Dim thServer As New Threading.Thread(Sub() Call New GarrolorStandIn.GarrolorService("k", "Monday", strFolder).Serve(strBaseUri)) With {.IsBackground = True}
        thServer.Start()
        ' Gives the server time to start listening before the task connects.
        Threading.Thread.Sleep(500)

        ' The alert mail goes to an SMTP stand-in of this test's own.
        Dim ssMail As New SmtpServerStandIn.SmtpServer(0, Path.Combine(strFolder, "mail")) With {.AuthRequired = False}
        ssMail.Start()
        ' Routes the task's log into the test folder for the assertion below; it is reset after
        ' the run so later code does not write there.
        Log.LogFile = Path.Combine(strFolder, "task.log")
        Dim pcCatalog As New PcsServiceHost.PluginCatalog({AppDomain.CurrentDomain.BaseDirectory})
        Dim dicParams As New Dictionary(Of String, String) From {{"BaseUri", strBaseUri}, {"ApiKey", "k"}, {"POPrefix", "FETT-"}, {"SendTo", "ops@localhost"}, {"EnableEmail", "True"}, {"FreightCompanyDescription", "G" & strKey}}
        ' Wait rethrows a task failure wrapped in an AggregateException, failing the test before
        ' any assertion.
        PcsServiceHost.TaskRunner.RunAsync(pcCatalog, pcCatalog.FindTask("GARROLOR Order/Deliveries Upload"), dicParams, New PcsServiceHost.HostSettings With {.SmsConnectionString = SMS, .PcsConnectionString = PCS,
            .SmtpServer = "127.0.0.1", .SmtpPort = ssMail.Port}).Wait()
        Log.LogFile = Nothing
        ssMail.Stop()

        Dim joDelivery = JObject.Parse(File.ReadAllText(Directory.GetFiles(strFolder, "*.json").Single()))
        Dim dExpected = Date.Today.AddDays(3)
        ' Worked: a checkout three days after a Thursday falls on a Sunday, which steps one day to
        ' Monday; a checkout that already falls on a Monday needs no step.
        Do Until dExpected.DayOfWeek = DayOfWeek.Monday
            dExpected = dExpected.AddDays(1)
        Loop
        ' The identifier is the POPrefix followed by the order's account ID.
        Assert.Equal("FETT-A" & strKey, CStr(joDelivery("deliveryIdentifier")))
        Assert.Equal(dExpected.ToString("yyyy-MM-dd"), CStr(joDelivery("deliveryDate")))
        Assert.Equal(New String("a"c, 99), CStr(joDelivery("addressLine1")))
        Assert.Equal(New String("b"c, 99), CStr(joDelivery("addressLine2")))
        Assert.Equal("0800", CStr(joDelivery("addressPostcode")))
        Assert.Equal("FETT-" & intTransaction, CStr(joDelivery("boxes")(0)("barcode")))
        ' Only the order that had items is flagged as synchronised.
        Assert.True(CBool(Exec(SMS, "SELECT OrderIsSync FROM Orders WHERE OrderID = @p0", intOrder)))
        Assert.False(CBool(Exec(SMS, "SELECT OrderIsSync FROM Orders WHERE OrderID = @p0", intEmptyOrder)))
        Assert.Contains($"Order {intEmptyOrder} has no order items", File.ReadAllText(Path.Combine(strFolder, "task.log")))
        Assert.Contains($"Order {intEmptyOrder} has no order items", File.ReadAllText(Directory.GetFiles(ssMail.MailFolder, "*.eml").Single()))
    End Sub

    <Fact>
    Public Sub BooleanParametersAcceptOnlyTheListedTokens()
        ' Yes reads as true and 0 as false, a missing key takes the given default, an unlisted
        ' token throws even when a default is given, and a missing string without a default
        ' throws.
        Dim dicParams As New Dictionary(Of String, String) From {{"A", "Yes"}, {"B", "0"}, {"C", "maybe"}}
        Assert.True(GetParamBool(dicParams, "A"))
        Assert.False(GetParamBool(dicParams, "B"))
        Assert.True(GetParamBool(dicParams, "Missing", True))
        Assert.Throws(Of ApplicationException)(Function() GetParamBool(dicParams, "C", True))
        Assert.Throws(Of ApplicationException)(Function() GetParamString(dicParams, "Missing"))
    End Sub

End Class
