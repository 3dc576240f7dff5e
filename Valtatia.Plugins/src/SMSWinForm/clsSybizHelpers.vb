' Copies customers and sales orders from an external SQL Server accounting database into the SMS
' database. The constructor reads connection details, an enable flag and two last-synced
' timestamps from SMS configuration. ImportData is the entry point: it runs the customer pass
' (skipped for back-to-back runs) and then the order pass, and stores a new timestamp after each
' pass completes. Customers are fetched incrementally and matched by account code, then by name,
' before an insert or update. Orders come from an external SQL script whose rows are kept twice,
' once reduced to one row per order and once in full in m_dsOrderDetails for building lines.
' Option Compare Text makes the column-name tests and InStr checks below case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports Valtatia.Logging
Imports PlantControlSystem.Service.DataContracts

Namespace SMSWinForm
    Public Class clsSybizHelpers

        ''' <summary>
        ''' Holds per-order error text appended by ImportSalesOrders and returned by both import
        ''' methods. Nothing in this class resets it, so its text grows across calls on the same
        ''' instance.
        ''' </summary>
        Private m_strErrorMsg As String = ""
        Private m_strConnectionString_PCS As String = ""
        Private m_strConnectionString_SMS As String = ""
        ''' <summary>
        ''' Built by LoadSybizConfiguration from SMS configuration; each external query opens its
        ''' own connection with it.
        ''' </summary>
        Private m_strConnectionString_Sybiz As String = ""
        ''' <summary>
        ''' Read once at construction. ImportData writes new values straight to configuration and
        ''' not to these fields, so only a newly constructed instance sees an updated timestamp.
        ''' </summary>
        Private m_dtmLastSyncedCustomers As DateTime = Nothing
        Private m_dtmLastSyncedOrders As DateTime = Nothing
        ''' <summary>
        ''' Start time of the current pass, captured before fetching and then stored as the next
        ''' last-synced value once the pass finishes.
        ''' </summary>
        Private m_dtmSyncStarted As DateTime = Nothing
        ''' <summary>
        ''' When False, ImportData only logs that integration is disabled and imports nothing.
        ''' </summary>
        Private m_blnEnableIntegration As Boolean = False
        ''' <summary>
        ''' Full, ungrouped result of the order script, with every line row. GetSybizSalesOrders
        ''' fills it and ImportSalesOrders reads it, so it holds current data only after
        ''' GetSybizSalesOrders has run.
        ''' </summary>
        Private m_dsOrderDetails As DataSet

        ''' <summary>
        ''' Loads configuration immediately, so a failure to reach the SMS database or to read a
        ''' setting is raised from New.
        ''' </summary>
        Public Sub New(strPCSConnection As String, strSMSConnection As String)
            m_strConnectionString_PCS = strPCSConnection
            m_strConnectionString_SMS = strSMSConnection
            LoadSybizConfiguration()
        End Sub
        Private Sub LoadSybizConfiguration()
            ' All settings are read by key over this one open SMS connection before the external
            ' connection string is assembled.
            Using sqlConn As New Data.SqlClient.SqlConnection(m_strConnectionString_SMS)
                sqlConn.Open()
                Dim strSybizSQLServerName As String = clsSMSConfig.GetValue(sqlConn, "SybizSQLServerName")
                Dim strSybizSQLDBName As String = clsSMSConfig.GetValue(sqlConn, "SybizSQLDBName")
                Dim blnSybizSQLUseWindowAuth As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(sqlConn, "SybizSQLUseWindowAuth"), False)
                Dim strSybizSQLUsername As String = clsSMSConfig.GetValue(sqlConn, "SybizSQLUsername")
                Dim strSybizSQLPassword As String = clsSMSConfig.GetValue(sqlConn, "SybizSQLPassword")
                Dim strSybizSQLConnectionTimeout As String = clsSMSConfig.GetValue(sqlConn, "SybizSQLConnectionTimeout")

                m_blnEnableIntegration = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(sqlConn, "SybizEnableIntegration"), False)
                m_dtmLastSyncedCustomers = clsGeneralMethods.ParseDateTime(clsSMSConfig.GetValue(sqlConn, "SybizLastSyncedCustomers"), "")
                m_dtmLastSyncedOrders = clsGeneralMethods.ParseDateTime(clsSMSConfig.GetValue(sqlConn, "SybizLastSyncedOrders"), "")
                ' The external connection string combines server, database and timeout with either
                ' Windows authentication or the configured username and password, depending on the
                ' flag.
                m_strConnectionString_Sybiz = clsGeneralMethods.BuildConnectionString(blnSybizSQLUseWindowAuth, strSybizSQLServerName, strSybizSQLDBName, strSybizSQLConnectionTimeout, strSybizSQLUsername, strSybizSQLPassword)
                sqlConn.Close()
            End Using
        End Sub

        ''' <summary>
        ''' Returns active customers whose LastModifiedOn is strictly later than the customer
        ''' timestamp, ordered by CustomerId. A row modified exactly at the stored time is not
        ''' returned. Any failure is rethrown as an ApplicationException naming the source table,
        ''' with the original exception kept as the inner one.
        ''' </summary>
        Private Function GetSybizCustomers() As DataTable
            Dim dtCustomers As DataTable
            Try
                Dim strSQL As String =
                    "SELECT CustomerId, Code, Name, TradingName, [PhysicalStreet], [PhysicalSuburb], [PhysicalState], [PhysicalPostCode], [PostalStreet], [PostalSuburb], [PostalState], [PostalPostCode], Telephone1, Email, Fax, Website, CreatedOn, LastModifiedOn"
                strSQL &= " FROM DR.CustomerExpanded"
                strSQL &= " WHERE IsActive=1 AND LastModifiedOn>@LastModifiedOn"
                strSQL &= " ORDER BY CustomerId"
                Using sqlConn As New SqlClient.SqlConnection(m_strConnectionString_Sybiz)
                    sqlConn.Open()
                    Using sqlComm As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                        ' The timestamp is sent as a parameter rather than concatenated into the
                        ' SQL text.
                        sqlComm.Parameters.Add(New SqlParameter("@LastModifiedOn", m_dtmLastSyncedCustomers))
                        Using sqlAdep As New SqlDataAdapter(sqlComm)
                            dtCustomers = New DataTable("Customers")
                            sqlAdep.Fill(dtCustomers)
                        End Using
                    End Using
                    sqlConn.Close()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsSybizHelper.GetCustomers: Error retrieving data from table ""DR.CustomerExpanded"": " & ex.Message, ex)
            End Try
            Return dtCustomers
        End Function

        ''' <summary>
        ''' Runs one of two SQL scripts from the startup folder and returns one row per sales order.
        ''' As a side effect, it replaces m_dsOrderDetails with every row of the same result, which
        ''' ImportSalesOrders uses to build order lines.
        ''' </summary>
        Private Function GetSybizSalesOrders(blnBack2Back As Boolean) As DataTable
            Dim strSQLFile As String = ""
            Dim strSQL As String, strFierPath As String
            Dim dtPurchases As DataTable
            Try
                If blnBack2Back Then
                    ' The back-to-back flag selects which script file is read. The file text is
                    ' executed verbatim as the command, with no parameters added.
                    strFierPath = IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "SybizOrderScript B2B.txt")
                    If Not System.IO.File.Exists(strFierPath) Then
                        Log.LogError("Missing script file - " & strFierPath)
                        ' On a missing script the path is logged and control jumps past the
                        ' queries straight to the return statement, so nothing is fetched.
                        GoTo LABEL_UNKNOWN_ERROR
                    End If
                    strSQLFile = My.Computer.FileSystem.ReadAllText(strFierPath)
                Else
                    strFierPath = IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "SybizOrderScript.txt")
                    If Not System.IO.File.Exists(strFierPath) Then
                        Log.LogError("Missing script file - " & strFierPath)
                        GoTo LABEL_UNKNOWN_ERROR
                    End If
                    strSQLFile = My.Computer.FileSystem.ReadAllText(strFierPath)
                End If

                strSQL = strSQLFile

                ' The same script runs twice on one connection. The first result goes to
                ' dtPurchases and is trimmed to one row per order; the second goes to
                ' m_dsOrderDetails and keeps all rows.
                Using sqlConn As New SqlClient.SqlConnection(m_strConnectionString_Sybiz)
                    sqlConn.Open()
                    Using sqlComm As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                        Using sqlAdep As New SqlDataAdapter(sqlComm)
                            dtPurchases = New DataTable("Orders")
                            sqlAdep.Fill(dtPurchases)
                        End Using
                    End Using
                    Using sqlComm As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                        Dim sqlReader As SqlDataAdapter = New SqlDataAdapter(sqlComm)

                        ' A new DataSet is created on each call, so detail rows from an earlier
                        ' run never mix with this one.
                        m_dsOrderDetails = New DataSet()
                        sqlReader.Fill(m_dsOrderDetails, "Orders")
                    End Using
                    sqlConn.Close()
                End Using

                Dim lngSOID As Integer = 0

                ' Drops a row only when its SalesOrderId equals the previous row's. For ids 5, 5,
                ' 7, 5, the rows kept are the 1st, 3rd and 4th. The script must therefore return
                ' rows grouped by SalesOrderId for the result to hold exactly one row per order.
                For Each objDR As DataRow In dtPurchases.Rows
                    If lngSOID = objDR.Item("SalesOrderId") Then
                        lngSOID = objDR.Item("SalesOrderId")
                        ' After Fill, rows are Unchanged, so Delete only marks this row as Deleted
                        ' and the For Each can keep enumerating. Deleted rows still in the
                        ' collection are skipped through the Else path only if not adjacent.
                        objDR.Delete()
                    Else
                        lngSOID = objDR.Item("SalesOrderId")
                    End If
                Next

                ' AcceptChanges physically removes the rows marked Deleted above, so Rows.Count in
                ' the caller counts orders rather than lines.
                dtPurchases.AcceptChanges()

            Catch ex As Exception
                ' Wraps any failure with the method context and the original exception, so
                ' ImportData logs a single readable message.
                Throw New ApplicationException("clsSybizHelpers.GetSybizOrders: Error retrieving data from table ""DR.SalesOrderExpanded"": " & ex.Message, ex)
            End Try
LABEL_UNKNOWN_ERROR:
            Return dtPurchases
        End Function

        ''' <summary>
        ''' Returns the lines of one sales order in LineNo order. The outstanding quantity is
        ''' computed in SQL as ordered minus delivered plus returned; for example, 10 ordered, 6
        ''' delivered and 1 returned gives 5.
        ''' </summary>
        Private Function GetSybizSalesOrderDetails(lngSalesOrderId As Long) As DataTable
            Dim dtLines As DataTable
            Try
                Dim strSQL As String =
                    "SELECT SOL.[LineNo], SOL.SalesOrderLineId, SOL.ProductId, SOL.ProductCode, SOL.Description, (SOL.QuantityOrdered - SOL.BaseQuantityDelivered + SOL.BaseQuantityReturned ) as QuantityOrdered, SOL.QuantityDelivered, SOL.QuantityInvoiced, SOL.Tax, SOL.UnitCharge, SOL.UnitOfMeasureCode" &
                    " FROM DR.SalesOrderLineExpanded SOL" &
                    " WHERE SOL.SalesOrderId=@SalesOrderId" &
                    " ORDER BY SOL.[LineNo]"
                Using sqlConn As New SqlClient.SqlConnection(m_strConnectionString_Sybiz)
                    sqlConn.Open()
                    Using sqlComm As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                        sqlComm.Parameters.Add(New SqlParameter("@SalesOrderId", lngSalesOrderId))
                        Using sqlAdep As New SqlDataAdapter(sqlComm)
                            dtLines = New DataTable("Orders")
                            sqlAdep.Fill(dtLines)
                        End Using
                    End Using
                    sqlConn.Close()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsSybizHelpers.GetSybizSalesOrderDetails: Error retrieving data from table ""DR.SalesOrderLineExpanded"": " & ex.Message, ex)
            End Try
            Return dtLines
        End Function

        ''' <summary>
        ''' Runs the full import when integration is enabled. Each pass has its own Try, so a failed
        ''' customer pass does not stop the order pass, and each pass's timestamp is saved only when
        ''' that pass returns normally.
        ''' </summary>
        Public Sub ImportData(blnIsBack2Back As Boolean)

            If m_blnEnableIntegration = True Then

                Dim timeZone As TimeZone = TimeZone.CurrentTimeZone
                Dim utc As DateTime = timeZone.ToUniversalTime(Date.Now)
                Dim dstOffset As TimeSpan = timeZone.GetUtcOffset(Date.Now)

                Try
                    ' The start time is UTC plus a fixed eight hours, so 02:00 UTC is stored as
                    ' 10:00. It is taken before fetching so that records changed during the import
                    ' are later than the stored value and are picked up next time.
                    m_dtmSyncStarted = utc.AddHours(8)
                    ' A back-to-back run skips customers entirely and leaves the customer
                    ' timestamp as it was.
                    If blnIsBack2Back Then
                    Else
                        ImportCustomers()
                        ' Saved only if ImportCustomers returns. That method catches per-customer
                        ' errors itself, so mainly a failed fetch prevents this write.
                        clsSMSConfig.SetConfigItem(m_strConnectionString_SMS, "SybizLastSyncedCustomers", m_dtmSyncStarted)
                    End If

                    ' This line is logged for back-to-back runs too, even though no customers were
                    ' processed.
                    Log.LogInfo("Sybiz - End Importing Customers")
                Catch ex As Exception
                    Log.LogError("Sybiz - Importing Customers Error: " & ex.Message)
                End Try

                Try
                    ' Recomputed from the same utc value, so both stored timestamps receive the
                    ' same time.
                    m_dtmSyncStarted = utc.AddHours(8)

                    ImportSalesOrders(blnIsBack2Back)

                    ' If ImportSalesOrders throws, this write is skipped and the previous order
                    ' timestamp stays in configuration.
                    clsSMSConfig.SetConfigItem(m_strConnectionString_SMS, "SybizLastSyncedOrders", m_dtmSyncStarted)
                    Log.LogInfo("Sybiz - End Importing Orders")
                Catch ex As Exception
                    Log.LogError("Sybiz - Importing Sales Orders Error: " & ex.Message)
                End Try

            Else
                Log.LogInfo("Sybiz - Integration mode is disabled.")
            End If

        End Sub

        ''' <summary>
        ''' Fetches changed customers, then inserts or updates each one in SMS over a single
        ''' connection. It reports progress and honours cancellation when a BackgroundWorker is
        ''' given. A failure on one customer is logged and the loop moves on to the next.
        ''' </summary>
        Public Function ImportCustomers(Optional bgImportData As BackgroundWorker = Nothing) As String
            Dim dtSybizCustomers As DataTable = Me.GetSybizCustomers()
            Dim intTotal As Integer = dtSybizCustomers.Rows.Count
            Dim strCompanyCode As String
            Dim drSybizCustomer As DataRow
            Dim strBillingCompanyName As String
            Dim strEmailAddress As String
            Dim intSuburbIDPhysical As Integer
            Dim lngCompanyID As Integer
            Dim intCompanySuburbID As Integer
            Dim strCompanyName As String
            Dim strCompanyAddress As String
            Dim intCompanyStateID As Integer
            Dim intCompanyType As Integer
            Dim blnInactive As Boolean
            Dim strCompanyWebsite As String
            Dim intPriceLevel As Integer
            Dim intSalesRepID As Integer
            Dim intAreaID As Integer
            Dim intCreditPeriod As Integer
            Dim strCompanyAccno As String
            Dim strBillingAddress As String
            Dim intCompanyStatus As Integer
            Dim dtmCompanyLastDeliveryDate As DateTime
            Dim lngGuaranteedCredit As Decimal
            Dim intCreditLimit As Integer
            Dim strCreditDays As String
            Dim blnCheckCredit As Boolean
            Dim strCompanyEmailAddress As String
            Dim strCompanyFax As String
            Dim strCompanyTel As String
            Dim strFieldStreet As String
            Dim strFieldSuburb As String
            Dim strFieldIP As String
            Dim strCreditApprovedByName As String
            Dim strCreditApprovedByEmail As String
            Dim dtmCreationDate As DateTime
            Dim strCreditApprovedByContact As String
            Dim strCreditBlockNote As String
            Dim blnCreditApproved As Boolean
            Dim blnTagActive As Boolean
            Dim strCompanyCreationUsername As String
            Dim decCompanyPriceCode As Decimal
            Dim strCompanyModificationUsername As String
            Dim strCompanyUsername As String
            Dim strSpecialCompanyConditios As String
            Dim strFieldPostCode As String
            Dim strTagID As String
            Dim gCompanyGUID As Guid
            Dim blnAllowRemoveReservations As Boolean
            Dim blnActive As Boolean
            Dim strLastDeliveryLocationAddress As String
            Dim objDOTLicenceNumber1 As Object
            Dim objDOTLicenceNumber2 As Object
            Dim objLimitDeliveryMaxNumber As Object
            Dim objMandatorySinglePerDay As Object
            Dim objMaxTonLimit As Object

            ' One SMS connection is shared by every lookup, insert and update in the loop below.
            Using sqlConn As New Data.SqlClient.SqlConnection(m_strConnectionString_SMS)
                sqlConn.Open()
                Log.LogInfo("Sybiz - Start Importing " & intTotal.ToString & " Customers")
                If Not bgImportData Is Nothing Then
                    bgImportData.ReportProgress(0, "Start Importing " & intTotal.ToString & " Customers. Please wait...")
                End If

                ' Cancellation is checked before each customer. Customers already written stay
                ' written, and progress still jumps to 100 after the loop.
                For i As Integer = 0 To intTotal - 1
                    If Not bgImportData Is Nothing Then
                        If bgImportData.CancellationPending Then
                            Exit For
                        End If
                    End If
                    ' Reset before the Try so the Catch logs the current row's code, or an empty
                    ' code if the failure came before Code was read.
                    strCompanyCode = ""
                    Try
                        drSybizCustomer = dtSybizCustomers.Rows(i)

                        'Customer Details
                        strCompanyCode = drSybizCustomer("Code") & ""
                        ' Appending an empty string turns DBNull into an empty string, so nullable
                        ' text columns do not throw.
                        strBillingCompanyName = drSybizCustomer("Name") & ""
                        Dim strCLName As String = drSybizCustomer("TradingName") & ""
                        Dim strCLPhysicalStreet As String = drSybizCustomer("PhysicalStreet") & ""
                        Dim strCLPhysicalSuburb As String = drSybizCustomer("PhysicalSuburb") & ""
                        Dim strCLPhysicalState As String = drSybizCustomer("PhysicalState") & ""
                        Dim strCLPhysicalPostCode As String = drSybizCustomer("PhysicalPostCode") & ""

                        Dim strCLPostalStreet As String = drSybizCustomer("PostalStreet") & ""
                        Dim strCLPostalSuburb As String = drSybizCustomer("PostalSuburb") & ""
                        Dim strCLPostalState As String = drSybizCustomer("PostalState") & ""
                        Dim strCLPostalPostCode As String = drSybizCustomer("PostalPostCode") & ""

                        ' Builds the billing address from the postal parts. For example, "1 Main
                        ' St", "Town", "WA" and "6000" give "1 Main St, Town WA 6000"; empty parts
                        ' still leave their separators.
                        Dim strCLPostalAddress As String = strCLPostalStreet & ", " & strCLPostalSuburb & " " & strCLPostalState & " " & strCLPostalPostCode

                        Dim strTelephone1 As String = drSybizCustomer("Telephone1") & ""
                        strEmailAddress = drSybizCustomer("Email") & ""
                        Dim strFax As String = drSybizCustomer("Fax") & ""
                        Dim strWebsite As String = drSybizCustomer("Website") & ""
                        ' The date columns are assigned without a DBNull check, so a null date
                        ' raises an error that the Catch logs, and that customer is skipped.
                        Dim dtmCreatedOn As DateTime = drSybizCustomer("CreatedOn")
                        Dim dtmLastModifiedOn As DateTime = drSybizCustomer("LastModifiedOn")

                        ' Physical suburb and state names are resolved to SMS ids through the
                        ' shared connection.
                        intSuburbIDPhysical = clsSMSSuburb.GetID(sqlConn, strCLPhysicalSuburb)
                        Dim intStateID As Integer = clsSMSState.GetID(sqlConn, strCLPhysicalState)

                        ' Most values below are fixed defaults that only the Insert uses. The
                        ' Update sends just the listed columns, so credit, pricing and rep
                        ' settings already in SMS are kept.
                        lngCompanyID = 0
                        intCompanySuburbID = intSuburbIDPhysical
                        strCompanyName = strBillingCompanyName
                        strCompanyAddress = strCLPhysicalStreet
                        intCompanyStateID = intStateID
                        intCompanyType = 0
                        strCompanyWebsite = strWebsite
                        intPriceLevel = 0
                        intSalesRepID = 0
                        intAreaID = 0
                        intCreditPeriod = 0
                        strCompanyAccno = strCompanyCode
                        strBillingAddress = strCLPostalAddress
                        intCompanyStatus = 0
                        dtmCompanyLastDeliveryDate = Now
                        intCreditLimit = 0
                        strCreditDays = ""
                        blnCheckCredit = False
                        strCompanyEmailAddress = strEmailAddress
                        strCompanyFax = strFax
                        strCompanyTel = strTelephone1
                        strFieldStreet = ""
                        strFieldSuburb = ""
                        strFieldIP = ""
                        strCreditApprovedByName = ""
                        strCreditApprovedByEmail = ""
                        dtmCreationDate = Now
                        strCreditApprovedByContact = ""
                        strCreditBlockNote = ""
                        blnCreditApproved = False
                        blnTagActive = False
                        strCompanyCreationUsername = ""
                        strCompanyModificationUsername = ""
                        strCompanyUsername = ""
                        strSpecialCompanyConditios = ""
                        strFieldPostCode = strCLPhysicalPostCode
                        strTagID = ""
                        blnAllowRemoveReservations = False
                        blnActive = True

                        ' The lookup is by account code first. Name matching is tried only when
                        ' the code lookup returns 0, and a new company is inserted only when the
                        ' final id is -1.
                        lngCompanyID = clsSMSCompany.GetIDByAccno(sqlConn, strCompanyCode)
                        If lngCompanyID = 0 Then
                            lngCompanyID = clsSMSCompany.GetIDByName(sqlConn, strBillingCompanyName)
                        End If

                        If lngCompanyID = -1 Then
                            'Insert company
                            lngCompanyID = clsSMSCompany.Insert(sqlConn, intCompanySuburbID, strCompanyName, strCompanyAddress, intCompanyStateID, intCompanyType, blnInactive,
                                                       strCompanyWebsite, intPriceLevel, intSalesRepID, intAreaID, intCreditPeriod, strCompanyAccno, strBillingAddress,
                                                       intCompanyStatus, Now, lngGuaranteedCredit, intCreditLimit, strCreditDays, blnCheckCredit, strCompanyEmailAddress,
                                                       strCompanyFax, strCompanyTel, strFieldStreet, strFieldSuburb, strFieldIP, strCreditApprovedByName,
                                                       strCreditApprovedByEmail, dtmCreationDate, strCreditApprovedByContact, Nothing, strCreditBlockNote, 0,
                                                       strCompanyCreationUsername, strCompanyModificationUsername, strCompanyUsername, decCompanyPriceCode,
                                                       strSpecialCompanyConditios, strFieldPostCode, strTagID, blnCreditApproved, blnTagActive, gCompanyGUID,
                                                       blnAllowRemoveReservations, blnActive, False, Now, False, 0D, strLastDeliveryLocationAddress,
                                                       objDOTLicenceNumber1, objDOTLicenceNumber2, objLimitDeliveryMaxNumber, "", objMandatorySinglePerDay, objMaxTonLimit)
                        Else
                            'Update company

                            clsSMSCompany.Update(sqlConn, lngCompanyID, New Data.SqlClient.SqlParameter() _
                                    {New Data.SqlClient.SqlParameter("@CompanyCode", strCompanyAccno),
                                    New Data.SqlClient.SqlParameter("@CompanyAddress", strCompanyAddress),
                                    New Data.SqlClient.SqlParameter("@SuburbID", intCompanySuburbID),
                                    New Data.SqlClient.SqlParameter("@StateID", intCompanyStateID),
                                    New Data.SqlClient.SqlParameter("@CompanyPostcode", strFieldPostCode),
                                    New Data.SqlClient.SqlParameter("@CompanyPostalAddress", strBillingAddress),
                                    New Data.SqlClient.SqlParameter("@CompanyCreditDays", strCreditDays),
                                    New Data.SqlClient.SqlParameter("@CompanyEmailAddress", strCompanyEmailAddress),
                                    New Data.SqlClient.SqlParameter("@CompanyInactive", blnInactive),
                                    New Data.SqlClient.SqlParameter("@CompanyNote", strCreditBlockNote),
                                    New Data.SqlClient.SqlParameter("@CompanyTel", strCompanyTel),
                                    New Data.SqlClient.SqlParameter("@CompanyStatus", intCompanyStatus),
                                    New Data.SqlClient.SqlParameter("@CompanyModified", DateAndTime.Now),
                                    New Data.SqlClient.SqlParameter("@CompanyName", strCompanyName)})
                        End If

                        ' Progress is the row index scaled to 100; with 200 customers, row 50
                        ' reports 25. An empty table never enters the loop, so intTotal is never a
                        ' zero divisor here.
                        If Not bgImportData Is Nothing Then
                            bgImportData.ReportProgress(Convert.ToInt32(i * (100 / intTotal)))
                        End If

                    Catch ex As Exception
                        ' Customer errors go to the log only; they are not added to m_strErrorMsg.
                        Log.LogError("clsSybizHelpers.ImportCustomers. Import Sybiz Customer Code '" & strCompanyCode & "'  Error: " & ex.Message)
                    End Try

                Next

                If Not bgImportData Is Nothing Then
                    bgImportData.ReportProgress(100)
                End If

                ' Customer rows do not add to m_strErrorMsg, so anything logged here was gathered
                ' by earlier order imports on this instance.
                If m_strErrorMsg.Trim.Length > 0 Then
                    Log.LogError(m_strErrorMsg)
                End If

                sqlConn.Close()
            End Using

            Return m_strErrorMsg
        End Function

        ''' <summary>
        ''' Fetches sales orders, builds one order model per row with lines taken from
        ''' m_dsOrderDetails, and hands each order to clsSMSOrderImporting. Afterwards it removes
        ''' zero-quantity lines and resets order status. Per-order failures are logged, added to
        ''' m_strErrorMsg, and the loop moves on.
        ''' </summary>
        Public Function ImportSalesOrders(blnBack2Back As Boolean, Optional bgImportData As BackgroundWorker = Nothing) As String
            Dim lngOrderID As Long = -1
            Dim strOrderNumber As String = ""
            Dim strCreditNote As String = ""
            Dim strOrderSource As String = ""
            Dim strOrderCreatedSource As String = ""
            Dim strLocation As String = ""

            ' Fetching also refills m_dsOrderDetails, which the line-building step depends on, so
            ' this call must come before the loop.
            Dim dtOrders As DataTable = Me.GetSybizSalesOrders(blnBack2Back)
            Dim intTotalOrders As Integer = dtOrders.Rows.Count
            Dim oClsOrderImporting As New clsSMSOrderImporting(m_strConnectionString_PCS, m_strConnectionString_SMS)
            Log.LogInfo("Sybiz - Start Importing " & intTotalOrders.ToString & " Sales Orders")
            If Not bgImportData Is Nothing Then
                bgImportData.ReportProgress(0, "Start Importing " & intTotalOrders.ToString & " Sales Orders. Please wait...")
            End If
            ' ResetOrderSync runs before any order is imported and ResetOrderStatus after all of
            ' them; the import relies on that bracketing order.
            oClsOrderImporting.ResetOrderSync()


            For r As Integer = 0 To intTotalOrders - 1
                If Not bgImportData Is Nothing Then
                    If bgImportData.CancellationPending Then
                        Exit For
                    End If
                End If

                Try
                    Dim drOrder As DataRow = dtOrders.Rows(r)
                    'Order Details
                    lngOrderID = drOrder("SalesOrderId")
                    strOrderNumber = drOrder("SalesOrderNumber")
                    ' Cleared for every order so that a column missing or null in this row cannot
                    ' carry over a value from the previous order.
                    strCreditNote = ""
                    strOrderSource = ""
                    strOrderCreatedSource = ""
                    strLocation = ""

                    ' The script output may or may not include these optional columns, so each
                    ' column name is tested instead of indexing directly. When both
                    ' location-description columns are present and non-null, the one appearing
                    ' later in the column order sets the value.
                    For Each objCol As DataColumn In dtOrders.Columns
                        If objCol.ColumnName = "SOLineLocationDescription" Then
                            ' These variables are declared outside the order loop and are
                            ' reset for each order. When a field is DBNull, the value stays
                            ' empty.
                            If drOrder("SOLineLocationDescription") IsNot DBNull.Value Then

                                strCreditNote = drOrder("SOLineLocationDescription")
                            End If
                        End If

                        If objCol.ColumnName = "LineLocationDescription" Then
                            If drOrder("LineLocationDescription") IsNot DBNull.Value Then

                                strCreditNote = drOrder("LineLocationDescription")
                            End If
                        End If

                        If objCol.ColumnName = "POS User" Then
                            If drOrder("POS User") IsNot DBNull.Value Then

                                strOrderCreatedSource = drOrder("POS User")
                            End If
                        End If

                        If objCol.ColumnName = "POS Terminal" Then
                            If drOrder("POS Terminal") IsNot DBNull.Value Then

                                strOrderSource = drOrder("POS Terminal")
                            End If
                        End If

                        If objCol.ColumnName = "LineSourceLocationDescription" Then
                            If drOrder("LineSourceLocationDescription") IsNot DBNull.Value Then
                                strLocation = drOrder("LineSourceLocationDescription")
                            End If
                        End If

                        If objCol.ColumnName = "POLocationDescription" Then
                            If drOrder("POLocationDescription") IsNot DBNull.Value Then
                                strLocation = drOrder("POLocationDescription")
                            End If
                        End If

                    Next

                    ' Date and text fields are read with an empty-string append, so a null becomes
                    ' an empty string rather than an exception.
                    Dim objOrder As New Models.Order

                    objOrder.OrderNumber = strOrderNumber

                    objOrder.CompanyCode = drOrder("OrderCustomerCode") & ""
                    objOrder.CompanyName = drOrder("OrderCustomerName") & ""

                    objOrder.OrderDate = drOrder("TransactionDate") & ""
                    objOrder.OrderCheckoutDate = drOrder("DeliveryDate") & ""
                    objOrder.OrderNotes = drOrder("Reference") & ""

                    ' Order Lines
                    objOrder.OrderLines = New List(Of Models.OrderLine)
                    objOrder.OrderInstructions = drOrder("DeliveryInstructions") & ""
                    objOrder.CreditNote = strCreditNote
                    objOrder.OrderSource = strOrderSource
                    objOrder.OrderCreatedSource = strOrderCreatedSource
                    ' Opens a separate SMS connection per order to map the location description to
                    ' an id, with a fallback location when there is no match.
                    objOrder.OrdersLocationID = GetOrderLocationID(m_strConnectionString_SMS, strLocation)
                    Dim strItemAlreadyProcessed As String = ""
                    ' Collects every detail row of this order; a product can appear on several
                    ' rows.
                    Dim rows() As DataRow = m_dsOrderDetails.Tables(0).Select("SalesOrderID = " & lngOrderID)

                    For Each row As DataRow In rows
                        If row("ProductCode") Is DBNull.Value = False Then

                            Dim strProductCode As String = row.Item("ProductCode")
                            ' Wrapping both strings in commas makes the match exact. With "ABC,XY"
                            ' processed, ",ABC,XY," does not contain ",AB,", so product AB is
                            ' still added as new.
                            If InStr("," & strItemAlreadyProcessed & ",", "," & strProductCode & ",") <= 0 Then 'Item not processed yet!
                                If String.IsNullOrEmpty(strItemAlreadyProcessed) Then
                                    strItemAlreadyProcessed = row.Item("ProductCode")
                                Else
                                    strItemAlreadyProcessed &= "," & row.Item("ProductCode")
                                End If

                                Dim objNewOrderLine As New Models.OrderLine
                                objNewOrderLine.Line = row.Item("LineNo")
                                objNewOrderLine.ItemCode = row.Item("ProductCode") & ""
                                objNewOrderLine.ItemDescription = row.Item("Description") & ""
                                objNewOrderLine.CustomerCodeCode = row.Item("ProductCode") & ""
                                Dim dblQty As Decimal = Nothing

                                ' Re-selects all rows of this product in the order so their
                                ' quantities can be summed into one line. Single quotes are
                                ' doubled so a code containing an apostrophe does not break the
                                ' filter expression.
                                Dim newrows() As DataRow = m_dsOrderDetails.Tables(0).Select("(SalesOrderID = " & lngOrderID & ") AND (ProductCode = '" & Replace(strProductCode, "'", "''") & "')")

                                For Each newrow As DataRow In newrows
                                    ' Back-to-back runs take the back-ordered quantity; normal
                                    ' runs take the quantity still to be picked.
                                    If blnBack2Back = True Then
                                        dblQty = newrow.Item("QuantityBackOrderedIncludingSaved") + dblQty
                                    Else
                                        dblQty = newrow.Item("QuantityToBePicked") + dblQty
                                    End If


                                Next
                                ' The quantity is the total across matching rows. For example,
                                ' rows of 3 and 2 give a single line of 5, which takes its LineNo,
                                ' description, price and unit from the first row seen.
                                objNewOrderLine.Quantity = dblQty
                                objNewOrderLine.PriceExGST = clsGeneralMethods.ParseDecimal(row.Item("UnitCharge"), -1, Nothing)
                                objNewOrderLine.UOM = row("UnitOfMeasureCode") & ""

                                objOrder.OrderLines.Add(objNewOrderLine)
                            End If



                        End If

                    Next

                    ' Each order is handed over individually, so a failure here affects only this
                    ' order and lands in the Catch.
                    oClsOrderImporting.ImportOrder(objOrder, "", False, 1)

                Catch ex As Exception
                    ' The full exception text, including the order number, is kept both in the log
                    ' and in the returned error string.
                    Log.LogError(ex.ToString)
                    m_strErrorMsg &= "---SO '" & strOrderNumber & "' Error: ---" & vbCrLf & ex.ToString & vbCrLf
                End Try
                If Not bgImportData Is Nothing Then
                    ' Progress is reported after each order, whether or not that order succeeded.
                    bgImportData.ReportProgress(Convert.ToInt32(r * (100 / intTotalOrders)))
                End If
            Next

            ' Runs once after all orders, clearing SMS detail lines whose ordered quantity is
            ' zero.
            clsSMSOrdersDetails.DeleteZeroOrderedQty(m_strConnectionString_SMS)
            ' The flag passed to ResetOrderStatus is the inverse of the back-to-back flag.
            If blnBack2Back = True Then
                oClsOrderImporting.ResetOrderStatus(False)
            Else
                oClsOrderImporting.ResetOrderStatus(True)
            End If


            If Not bgImportData Is Nothing Then
                bgImportData.ReportProgress(100)
            End If

            If m_strErrorMsg.Trim.Length > 0 Then
                Log.LogError(m_strErrorMsg)
            End If
            oClsOrderImporting = Nothing

            ' Returns every error text gathered on this instance so far, not only errors from this
            ' call.
            Return m_strErrorMsg
        End Function

        ''' <summary>
        ''' Looks up an SMS order location id by exact description. When there is no match, it falls
        ''' back to the first location returned. It yields -1 when the table is empty or an error
        ''' occurs before any id is read.
        ''' </summary>
        Private Function GetOrderLocationID(strConnectionString As String, strLocation As String) As Long
            Dim strSQL As String
            Dim lngID As Long
            Try
                lngID = -1

                strSQL = "SELECT OrdersLocationID FROM OrdersLocation" &
                         " WHERE (OrdersLocationDescription = @OrdersLocationDescription)"
                Using sqlConn As New SqlClient.SqlConnection(strConnectionString)
                    sqlConn.Open()
                    Using sqlComm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                        sqlComm.Parameters.AddWithValue("@OrdersLocationDescription", strLocation)
                        Using sqlReaderCustomerType As SqlClient.SqlDataReader = sqlComm.ExecuteReader()
                            Do While sqlReaderCustomerType.Read()
                                ' If several rows match, the last non-null id read is kept.
                                If sqlReaderCustomerType.Item(0) IsNot DBNull.Value Then
                                    lngID = sqlReaderCustomerType.Item(0)
                                End If
                            Loop
                            sqlReaderCustomerType.Close()
                        End Using
                    End Using

                    ' An empty or unmatched description reaches this fallback, so the order still
                    ' gets some location id.
                    If lngID < 0 Then
                        'Try to get 1st Location
                        strSQL = "SELECT TOP(1) OrdersLocationID FROM OrdersLocation"
                        Using sqlComm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                            Using sqlReaderCustomerType As SqlClient.SqlDataReader = sqlComm.ExecuteReader()
                                Do While sqlReaderCustomerType.Read()
                                    If sqlReaderCustomerType.Item(0) IsNot DBNull.Value Then
                                        lngID = sqlReaderCustomerType.Item(0)
                                    End If
                                Loop
                                sqlReaderCustomerType.Close()
                            End Using
                        End Using
                    End If

                    sqlConn.Close()
                End Using

            Catch ex As Exception
                ' Errors are only logged; the caller receives -1 or whatever id had been read
                ' before the failure.
                Log.LogError(ex.ToString)
            End Try
            Return lngID
        End Function

    End Class
End Namespace
