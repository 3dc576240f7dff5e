' Turns stored order data into new work for a single sales database, with a second database used
' only for price lookups. The constructor records both connection strings and must run first,
' because every task opens its own connections from them. CreateStandingOrders reads active order
' templates and creates one dated order per template for each weekday it is flagged for.
' AutoCompanyTemplateCreation builds or refreshes a named template for each company from that
' company's recent order lines. EmailInvoices exports each pending invoice to a PDF, emails it and
' marks the order as emailed, so a later run picks up only the orders that are still pending.
Option Compare Text

Imports System.Data.SqlClient

Imports Valtatia.Logging

Namespace SMSWinForm
''' <summary>
''' Holds the two connection strings between calls, and each task opens and closes its own
''' connections from them. Errors are logged through Log rather than thrown, so callers never see an
''' exception from the three public tasks.
''' </summary>
Public Class clsSMSGeneralTasks


    ''' <summary>
    ''' Used only by CreateStandingOrders, where it is passed to GetPricingLogic for the price
    ''' fallback.
    ''' </summary>
    Private m_strConnectionString_PCS As String = ""

    ''' <summary>
    ''' Connection string for the database that holds orders, templates, companies, products and
    ''' config, used by all three tasks.
    ''' </summary>
    Private m_strConnectionString_SMS As String = ""

    Private m_dicParameters As Dictionary(Of String, String) = Nothing


    ''' <summary>
    ''' Stores both connection strings and adds TLS 1.2 to the process-wide ServicePointManager
    ''' protocols with Or, so protocols already enabled stay enabled. It then logs both connection
    ''' strings with their passwords masked.
    ''' </summary>
    Public Sub New(ByVal strPCSConnection As String, ByVal strSMSConnection As String, Optional dicParameters As Dictionary(Of String, String) = Nothing)
        m_strConnectionString_PCS = strPCSConnection
        m_strConnectionString_SMS = strSMSConnection

        m_dicParameters = dicParameters

        'FIX TLS 1.2
        Net.ServicePointManager.SecurityProtocol = Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls12

        Log.LogInfo("clsSMSGeneralTasks - PCS Connection: " & MaskConnectionString(m_strConnectionString_PCS))
        Log.LogInfo("clsSMSGeneralTasks - SMS Connection: " & MaskConnectionString(m_strConnectionString_SMS))
    End Sub

    ''' <summary>
    ''' Parses the string with SqlConnectionStringBuilder and replaces a non-empty password with
    ''' asterisks before rebuilding it. A string that fails to parse returns a fixed placeholder
    ''' instead of throwing, so logging in the constructor cannot fail on a bad connection string.
    ''' </summary>
    Private Shared Function MaskConnectionString(ByVal strConnection As String) As String
        Try
            Dim csb As New SqlConnectionStringBuilder(strConnection)
            If csb.Password.Length > 0 Then csb.Password = "*****"
            Return csb.ConnectionString
        Catch ex As Exception
            Return "(unreadable connection string)"
        End Try
    End Function

    ''' <summary>
    ''' Creates next week's standing orders. The SMS connection is opened first, and the PCS
    ''' connection is opened only when at least one active template exists. A failure on one
    ''' template is logged and the loop moves on to the next template. A failure outside that loop,
    ''' such as opening a connection, ends the whole run with a single logged error.
    ''' </summary>
    Public Sub CreateStandingOrders(Optional dtmCurrentDate As DateTime = Nothing)

        Try

            Using cn_SMS As New SqlClient.SqlConnection(m_strConnectionString_SMS)

                cn_SMS.Open()

                ' The DateTime default of Nothing is DateTime.MinValue, so passing MinValue
                ' explicitly also falls back to the current time.
                If dtmCurrentDate = Nothing Then dtmCurrentDate = Now

                ' get all the current active standing templates for the new week
                Dim dt_SMS_Templates As DataTable = clsSMSOrderTemplates.GetActiveStandingOrders(cn_SMS)

                Dim intTemplateCount As Integer = dt_SMS_Templates.Rows.Count
                Dim intOrderCreatedCount As Integer = 0

                Log.LogInfo("Start Creating SMS Standing Order For " & intTemplateCount.ToString & " Active Template(s)")

                ' With no active templates, the PCS connection, config reads and product table are
                ' all skipped, and the finish log reports 0 orders.
                If intTemplateCount > 0 Then

                    Using cn_PCS As New SqlClient.SqlConnection(m_strConnectionString_PCS)
                        cn_PCS.Open()

                        ' These config values are read once per run and apply to every template.
                        ' Each one falls back to its default when the setting is missing.
                        Dim blnDefaultOrderTemplateZeroPrices As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(cn_SMS, "DefaultOrderTemplateZeroPrices", "FALSE"), False)

                        Dim intStandingOrderEmployeeID As Integer = clsSMSConfig.GetValue(cn_SMS, "DefaultOrderImportEmployeeID", "1")

                        Dim blnAutoApproveOrder As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(cn_SMS, "StandingOrderAutoApproveOrder", "FALSE"), False)
                        Dim strOrderSource As String = "StandingOrder"
                        Dim strOrderCreatedSource As String = "TemplateImport"
                        ' With auto-approve on, OrderSource becomes "StandingOrder_Approve".
                        ' Otherwise it stays "StandingOrder".
                        If blnAutoApproveOrder = True Then strOrderSource &= "_Approve"

                        ' The product table is loaded once and filtered in memory for each
                        ' template line, so there is one query instead of one per line.
                        Dim dt_SMS_Products As DataTable = clsSMSProduct.GetProductTable(cn_SMS)

                        ' Visits all seven DayOfWeek values, Sunday through Saturday. Each weekday
                        ' gets the delivery date that GetDateOfNextWeek returns for it relative to
                        ' dtmCurrentDate.
                        For Each dowWeek As DayOfWeek In [Enum].GetValues(GetType(DayOfWeek))

                            Dim dtmDeliveryDateOfWeek As DateTime = clsGeneralMethods.GetDateOfNextWeek(dtmCurrentDate, dowWeek)
                            ' Rebuilding from year, month and day drops the time of day, so a
                            ' value at 14:30 becomes midnight of the same date.
                            Dim dtmOrderDeliveryDateOfWeek As New DateTime(dtmDeliveryDateOfWeek.Year, dtmDeliveryDateOfWeek.Month, dtmDeliveryDateOfWeek.Day)

                            Dim rowSelectedTemplates() As DataRow
                            ' Each weekday matches a flag column on the template row. A template
                            ' flagged for both Monday and Thursday is selected twice and yields
                            ' two orders, one for each delivery date.
                            Select Case dowWeek
                                Case DayOfWeek.Sunday
                                    rowSelectedTemplates = dt_SMS_Templates.Select("OrderTemplateSun = 1")
                                Case DayOfWeek.Monday
                                    rowSelectedTemplates = dt_SMS_Templates.Select("OrderTemplateMon = 1")
                                Case DayOfWeek.Tuesday
                                    rowSelectedTemplates = dt_SMS_Templates.Select("OrderTemplateTue = 1")
                                Case DayOfWeek.Wednesday
                                    rowSelectedTemplates = dt_SMS_Templates.Select("OrderTemplateWed = 1")
                                Case DayOfWeek.Thursday
                                    rowSelectedTemplates = dt_SMS_Templates.Select("OrderTemplateThu = 1")
                                Case DayOfWeek.Friday
                                    rowSelectedTemplates = dt_SMS_Templates.Select("OrderTemplateFri = 1")
                                Case DayOfWeek.Saturday
                                    rowSelectedTemplates = dt_SMS_Templates.Select("OrderTemplateSat = 1")
                            End Select

                            'create orders if there are any active templates for the day
                            For Each rowTemplate As DataRow In rowSelectedTemplates

                                Dim intTemplateID As Integer = rowTemplate("OrderTemplateID")

                                Dim strCompanyName As String = rowTemplate("CompanyName") & ""
                                Dim strTemplateDesc As String = rowTemplate("OrderTemplateDescription") & ""

                                If strCompanyName.StartsWith("THE VALE") Then
                                End If

                                Try

                                    Dim strDefaultOrderNo As String = rowTemplate("OrderTemplateOrderNo") & ""
                                    Dim strOrderNote As String = rowTemplate("OrderTemplateOrderNote") & ""
                                    Dim strOrderInstructions As String = rowTemplate("OrderTemplateOrderInstructions") & ""

                                    Dim intOrderCompanyID As Integer = rowTemplate("CompanyID")

                                    ' A result of -1 means no sales rep is linked to the company,
                                    ' so the order falls back to DefaultOrderImportEmployeeID.
                                    Dim intOrderSaleRepID As Integer = clsSMSlnkSaleRepCompany.GetSaleRepIDByCompany(cn_SMS, intOrderCompanyID)
                                    If intOrderSaleRepID = -1 Then intOrderSaleRepID = intStandingOrderEmployeeID

                                    Dim intFreightCompanyID As Integer = clsSMSCompany.GetFreightCompanyID(cn_SMS, intOrderCompanyID)

                                    ' A freight ID of -1 is turned into Nothing, so the order is
                                    ' inserted without a freight company rather than with -1.
                                    Dim intFreightCompanyID_Nullable As Object = Nothing
                                    If intFreightCompanyID <> -1 Then intFreightCompanyID_Nullable = intFreightCompanyID


                                    'get and add order items - will skip the order if there is no items attached to the template
                                    Dim dt_SMS_TemplateDetails As DataTable = clsSMSOrderTemplateDetails.GetOrderTemplateDetails(cn_SMS, intTemplateID)
                                    ' A template with no detail rows creates no order. It is
                                    ' logged as an error and is not counted.
                                    If dt_SMS_TemplateDetails.Rows.Count > 0 Then

                                        ' The order is inserted before its lines are checked. If
                                        ' an exception occurs after this point, the inserted order
                                        ' and any lines already added stay in the database, and
                                        ' the catch below only logs the error.
                                        Dim lngCreatedOrderID As Long = clsSMSOrders.InsertOrder(cn_SMS, intStandingOrderEmployeeID, Now, strOrderInstructions, False, False, _
                                                                                                dtmOrderDeliveryDateOfWeek, False, strDefaultOrderNo, False, intOrderCompanyID, strOrderNote, _
                                                                                                False, False, False, 0, 0, "", , Now, False, Nothing, False, "", "", Nothing, _
                                                                                                intOrderSaleRepID, intFreightCompanyID_Nullable, 0, False, Nothing, Nothing, Nothing, 0, , strOrderSource)

                                        'update order creation source so that i can track if the order was imported from template automatically 
                                        clsSMSOrders.Update(cn_SMS, lngCreatedOrderID,
                                                            New SqlParameter("@OrderCreatedSource", strOrderCreatedSource))

                                        ' Each template line whose product matches exactly one row
                                        ' in the product table becomes an order line. Lines with
                                        ' no match, or with more than one match, are skipped
                                        ' without a log entry, yet the order still counts as
                                        ' created.
                                        For Each rowTemplateDetail In dt_SMS_TemplateDetails.Rows

                                            Dim intOrderProductID As Integer = rowTemplateDetail.Item("ProductID")
                                            Dim decOrderProductQty As Decimal = rowTemplateDetail.Item("OrderTemplateQty")
                                            Dim decOrderProductPrice As Decimal = clsGeneralMethods.ParseDecimal(rowTemplateDetail.Item("OrderTemplatePrice"), 2, 0)
                                            Dim strItemType As String = rowTemplateDetail.Item("OrderTemplateItemType") & ""
                                            Dim strOrderItemNote As String = rowTemplateDetail.Item("OrderTemplateNote") & ""
                                            Dim intOrderItemTemplateOrder As Integer = clsGeneralMethods.ParseInteger(rowTemplateDetail.Item("OrderTemplatesOrder"), 0)

                                            Dim rowSelectedProduct As DataRow() = dt_SMS_Products.Select("ProductID=" & intOrderProductID)
                                            If rowSelectedProduct.Length = 1 Then

                                                Dim strProductPLUCode As String = rowSelectedProduct(0)("ProductPLUCode") & ""
                                                Dim blnProductWeightBased As Boolean = clsGeneralMethods.ParseBoolean(rowSelectedProduct(0)("ProductWeightBased"), False)
                                                Dim blnProductMarkProduction As Boolean = clsGeneralMethods.ParseBoolean(rowSelectedProduct(0)("ProductMarkProduction"), False)

                                                ' The price is chosen in this order. When
                                                ' DefaultOrderTemplateZeroPrices is on, every line
                                                ' is 0. Otherwise a non-zero template price is kept.
                                                ' A zero template price tries the company's own
                                                ' price and then the general price lookup with
                                                ' company 0. For example, template price 0, company
                                                ' price 0 and general price 4.50 give a line price
                                                ' of 4.50.
                                                If blnDefaultOrderTemplateZeroPrices Then
                                                    decOrderProductPrice = 0
                                                Else

                                                    If decOrderProductPrice = 0 Then


                                                        Dim decProductPriceByCompany As Decimal = clsSMSProduct.GetPricingLogic(cn_SMS, cn_PCS, _
                                                                                                                                intOrderCompanyID, strProductPLUCode, dtmOrderDeliveryDateOfWeek, False)

                                                        ' Company ID 0 asks for the general price. If that
                                                        ' is also 0, the line is inserted at 0.
                                                        If decProductPriceByCompany = 0 Then


                                                            decProductPriceByCompany = clsSMSProduct.GetPricingLogic(cn_SMS, cn_PCS, _
                                                           0, strProductPLUCode, dtmOrderDeliveryDateOfWeek, False)


                                                        End If


                                                        decOrderProductPrice = decProductPriceByCompany

                                                    End If

                                                End If


                                                clsSMSOrdersDetails.InsertOrderDetail(cn_SMS, lngCreatedOrderID, intOrderProductID, _
                                                                                      strItemType, decOrderProductPrice, decOrderProductQty, 0, False, "", _
                                                                                      blnProductWeightBased, False, strOrderItemNote, , intOrderItemTemplateOrder, , , , , blnProductMarkProduction, decOrderProductQty)
                                            End If

                                        Next

                                        ' The count goes up once per order inserted, whatever
                                        ' number of its lines were actually added.
                                        intOrderCreatedCount += 1

                                    Else
                                        Log.LogError("Template ID '" & intTemplateID & "' - " & strTemplateDesc & " - " & strCompanyName & " has no item records.")
                                    End If

                                Catch ex As Exception
                                    ' The error is logged per template, so one bad template does
                                    ' not stop the others or the remaining weekdays.
                                    Log.LogError("Error in creating Standing Order From Template '" & intTemplateID & "' Error: " & ex.ToString())
                                End Try

                            Next

                        Next

                        cn_PCS.Close()

                    End Using


                End If

                cn_SMS.Close()
                ' The final count covers every weekday and template processed in this run.
                Log.LogInfo("Finish Creating SMS Standing Order - " & intOrderCreatedCount & " order(s) created.")

            End Using

        Catch ex As Exception
            Log.LogError(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Builds or refreshes a template named strTemplateName for each company, using products from
    ''' that company's last intFromLastXOrders orders. Products in lstExcludePLUCodes are passed
    ''' through to the tally query. Each company is handled in its own Try, so one failure is logged
    ''' and the remaining companies still run.
    ''' </summary>
    Public Sub AutoCompanyTemplateCreation(ByVal strTemplateName As String, ByVal intFromLastXOrders As Integer, ByVal intDefaultOrderedQty As Integer, Optional lstExcludePLUCodes As List(Of String) = Nothing)

        Try

            ' A blank name or a count of 0 or less returns before any connection is opened. For
            ' example, intFromLastXOrders = 0 does nothing.
            If strTemplateName.Trim.Length = 0 Or intFromLastXOrders <= 0 Then
                Exit Sub
            End If

            Using cn As New SqlClient.SqlConnection(m_strConnectionString_SMS)

                cn.Open()

                ' The company list is read once per run, and the loop then processes each returned
                ' company in turn.
                Dim dtCustomer As DataTable = clsSMSCompany.GetCompanyDataTable(cn, True)
                For Each drCustomer As DataRow In dtCustomer.Rows

                    Dim lngCompanyID As Long = CLng(drCustomer("CompanyID"))
                    Dim lngCompanyName As String = drCustomer("CompanyName") & ""

                    Try

                        Dim dt As DataTable = clsSMSOrders.GetCompanyRecentOrders(cn, lngCompanyID, intFromLastXOrders)
                        If dt.Rows.Count > 0 Then

                            ' Order IDs are turned into strings so the recent orders can be handed
                            ' to the tally query as a list.
                            Dim lstRecentOrders As List(Of String) = (From r In dt Select OrderID = r("OrderID").ToString()).ToList()

                            Dim dtOrderDetailsTally As DataTable = clsSMSOrdersDetails.GetOrderDetailsTallyTable(cn, lstRecentOrders, lstExcludePLUCodes)

                            ' A company whose recent orders yield no tally rows after the
                            ' exclusions is left untouched, and its template is neither created
                            ' nor trimmed.
                            Dim lstAllOrderedProductIDs As List(Of String) = (From r In dtOrderDetailsTally Select ProductID = r("ProductID").ToString()).Distinct().ToList()
                            If lstAllOrderedProductIDs.Count > 0 Then
                                Dim dtTemplateDetails As DataTable = clsSMSOrderTemplateDetails.GetOrderTemplateDetailsByName(cn, lngCompanyID, strTemplateName)

                                Dim intTemplateID As Integer = -1
                                ' An empty lookup inserts a new template for the company.
                                ' Otherwise the template ID is taken from the first detail row
                                ' found under that name.
                                If dtTemplateDetails.Rows.Count = 0 Then
                                    intTemplateID = clsSMSOrderTemplates.Insert(cn, True, strTemplateName, lngCompanyID, False)
                                Else
                                    intTemplateID = dtTemplateDetails.Rows(0)("OrderTemplateID")
                                End If

                                If intTemplateID <> -1 Then
                                    ' Runs before the upsert loop and receives the full list of
                                    ' products currently ordered, so the template is reconciled
                                    ' against exactly that list.
                                    clsSMSOrderTemplateDetails.DeleteIrrelevantProducts(cn, intTemplateID, lstAllOrderedProductIDs)

                                    For i As Integer = 0 To dtOrderDetailsTally.Rows.Count - 1
                                        Dim drDetailTally As DataRow = dtOrderDetailsTally.Rows(i)

                                        Dim intProductID As Integer = drDetailTally("ProductID")
                                        Dim strItemType As String = drDetailTally("OrderItemType") & ""
                                        Dim intLatestOrderQty As Decimal = clsGeneralMethods.ParseDecimal(drDetailTally("LatestItemQuantity") & "", -1, 0)

                                        ' An intDefaultOrderedQty of -1 means each line uses the
                                        ' quantity from the tally's LatestItemQuantity. Any other
                                        ' value sets every line to that fixed quantity. For
                                        ' example, 5 gives 5 on every line, while -1 with a latest
                                        ' quantity of 12 gives 12.
                                        Dim decOrderedQty As Decimal = IIf(intDefaultOrderedQty = -1, intLatestOrderQty, intDefaultOrderedQty)
                                        Dim decAllocatedQty As Decimal = 0
                                        Dim strNotes As String = ""
                                        ' The line order is 1-based and follows the row order of
                                        ' the tally table.
                                        Dim intOrder As Integer = i + 1

                                        ' Products already in the template are updated in place
                                        ' and new ones are inserted. A newly created template has
                                        ' an empty dtTemplateDetails, so all of its lines are
                                        ' inserted.
                                        Dim result() As DataRow = dtTemplateDetails.Select("ProductID=" & intProductID)
                                        If result.Length > 0 Then
                                            'update the product template
                                            clsSMSOrderTemplateDetails.Update(cn, intTemplateID, intProductID, decOrderedQty, decAllocatedQty, strNotes, strItemType.ToUpper(), intOrder)
                                        Else
                                            clsSMSOrderTemplateDetails.Insert(cn, intTemplateID, intProductID, decOrderedQty, decAllocatedQty, strNotes, strItemType.ToUpper(), intOrder)
                                        End If
                                    Next

                                End If

                            End If

                        End If



                    Catch ex As Exception
                        ' The error is logged per company, and the loop continues with the next
                        ' company.
                        Log.LogError("Error in creating template '" & strTemplateName & "' for company '" & lngCompanyName & "'. Error: " & ex.ToString())
                    End Try

                Next


                cn.Close()

            End Using

        Catch ex As Exception
            Log.LogError(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Emails invoice PDFs for orders that are inactive and exported, whose company has a non-blank
    ''' email address and is not excluded, and that are not yet marked as emailed. Because the order
    ''' is marked only after SendEmail returns, an order whose send throws stays pending and is
    ''' picked up again on the next run.
    ''' </summary>
    Public Sub EmailInvoices()

        Try

            Using cn As New SqlClient.SqlConnection(m_strConnectionString_SMS)

                cn.Open()

                ' get orders with invoice emails
                Dim dt As DataTable
                ' A NULL OrderEmailed or ExcludeEmailInvoice counts the same as 0, so rows that
                ' were never set are included.
                Using cmd As SqlCommand = SqlCommandFactory.Create( _
                        "SELECT Orders.OrderID, Orders.OrderAccountID, Company.CompanyID, Company.CompanyEmailAddress " & _
                            "FROM Orders INNER JOIN " & _
                                  "Company ON Orders.CompanyID = Company.CompanyID " & _
                            "WHERE Orders.OrderInactive=1 AND Orders.OrderExported=1 AND " & _
                            "LEN(RTrim(Company.CompanyEmailAddress)) >0 AND (Company.ExcludeEmailInvoice=0 OR Company.ExcludeEmailInvoice IS NULL) AND " & _
                            "(Orders.OrderEmailed=0 OR Orders.OrderEmailed IS NULL)", cn, Nothing)
                    Dim da As New SqlDataAdapter(cmd)
                    dt = New DataTable("Orders")
                    da.Fill(dt)
                End Using

                Dim intCount As Integer = dt.Rows.Count
                Log.LogInfo("Start Emailing " & intCount.ToString & " Invoice(s)")

                If intCount > 0 Then

                    ' Mail settings are read once, and every invoice in the run shares them. The
                    ' SMTP password is stored encrypted and decrypted here by
                    ' mdlGeneralCryptography.
                    Dim strLicenseMsg As String = clsSMSConfig.GetValue(cn, "LicensedCompany")

                    Dim strSMTPServer As String = clsSMSConfig.GetValue(cn, "SMTPServer")
                    Dim strSMTPPort As String = clsSMSConfig.GetValue(cn, "SMTPPort")
                    Dim blnSMTPEnableSSL As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(cn, "SMTPEnableSSL"), False)
                    Dim strSMTPUser As String = clsSMSConfig.GetValue(cn, "SMTPUser")
                    Dim strSMTPPassword As String = mdlGeneralCryptography.DESDecryptString(clsSMSConfig.GetValue(cn, "SMTPPassword"))

                    Dim mailFrom As String = clsSMSConfig.GetValue(cn, "SMTPEmailFrom")

                    ' A literal "[CR][LF]" in the stored body text is turned into a real line
                    ' break.
                    Dim mailBody As String = Replace(clsSMSConfig.GetValue(cn, "SMTPEmailBodyInvoice"), "[CR][LF]", vbCrLf)

                    Dim blnUseHTMLFormatDefault As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(cn, "DefaultEmailBodyFormatHTML"), False)

                    Dim strEmailMethod As String = clsSMSConfig.GetValue(cn, "EmailMethod", "Exchange")

                    Dim strChilkatCode As String = clsSMSConfig.GetValue(cn, "ChilkatCode", "")

                    Dim strEnableStartTLS As String = clsSMSConfig.GetValue(cn, "SMTPEnableStartTLS", "True")

                    Dim strDefaultEmailCCAddress As String = clsSMSConfig.GetValue(cn, "DefaultEmailCCAddress", "...")
                    Dim strDefaultEmailBBCAddress As String = clsSMSConfig.GetValue(cn, "DefaultEmailBCCAddress", "...")

                    ' The machine name is used only for the check below, which redirects every
                    ' invoice to one fixed address whenever the name contains "EXI-".
                    Dim SenderName As String = System.Environment.MachineName.ToString()


                    For Each dr As DataRow In dt.Rows

                        Dim lngOrderID As Long = dr("OrderID")

                        Try

                            Dim strCompanyLocEmailAddress As String = dr("CompanyEmailAddress") & ""

                            Dim strOrderAccountID As String = dr("OrderAccountID") & ""
                            Dim intOrderCompanyID As Integer = dr("CompanyID")

                            ' A blank address is logged and skipped without marking the order, so
                            ' the order stays pending.
                            If String.IsNullOrEmpty(strCompanyLocEmailAddress) Then
                                Log.LogError("Email Invoice (" & lngOrderID.ToString & ") aborted. Company Email Address Missing.")
                                Continue For
                            End If

                            If InStr(UCase(SenderName), "EXI-", vbTextCompare) > 0 Then
                                strCompanyLocEmailAddress = "invoice.tester@devteam.example"
                            End If


                            Log.LogInfo("Emailing invoice(" & lngOrderID.ToString & ") to '" & strCompanyLocEmailAddress & "'")

                            ' The file name is the licensed company text plus " Invoice No " and
                            ' the account ID, cleaned by RemoveInvChars. The subject is that name
                            ' without ".pdf", so "X Invoice No 1234.pdf" gets the subject "X
                            ' Invoice No 1234".
                            Dim strInvoiceFileName As String = clsGeneralMethods.RemoveInvChars(strLicenseMsg & " Invoice No " & strOrderAccountID & ".pdf")
                            Dim strInvoiceFilePath As String = IO.Path.Combine(IO.Path.GetTempPath(), strInvoiceFileName)
                            Dim strInvoiceSubject As String = IO.Path.GetFileNameWithoutExtension(strInvoiceFileName) & ""

                            ' The PDF is written to the temp folder and is followed by a
                            ' one-second pause before it is attached.
                            clsSMSReporting.ExportInvoicePDF(cn, strInvoiceFilePath, lngOrderID, intOrderCompanyID)
                            Threading.Thread.Sleep(1000)

                            Dim lstAttachFilePaths As New List(Of String)

                            lstAttachFilePaths.Add(strInvoiceFilePath)

                            ' CInt on the port runs for each order inside the Try, so a
                            ' non-numeric SMTPPort setting fails every invoice separately with a
                            ' logged error.
                            clsGeneralMethods.SendEmail(strSMTPServer, CInt(strSMTPPort), blnSMTPEnableSSL, strSMTPUser, strSMTPPassword, _
                                                            mailFrom, strCompanyLocEmailAddress, strInvoiceSubject, mailBody, strEmailMethod, blnUseHTMLFormatDefault, lstAttachFilePaths, _
                                                            strDefaultEmailCCAddress, strDefaultEmailBBCAddress, strChilkatCode, strEnableStartTLS)

                            ' Marking the order as emailed, with the current time, removes it from
                            ' the selection query on later runs.
                            clsSMSOrders.Update(cn, lngOrderID, New SqlParameter("@OrderEmailed", True), New SqlParameter("@OrderEmailedDate", Now))

                            Threading.Thread.Sleep(1000)

                            ' The temp PDF is removed only after a successful send and mark. An
                            ' exception earlier in the Try skips this step.
                            clsGeneralMethods.DeleteFile(strInvoiceFilePath, 3)

                        Catch ex As Exception
                            ' Only the exception message is logged here, not the full stack trace
                            ' used elsewhere in this class.
                            Log.LogError("Error in emailing invoice(" & lngOrderID.ToString & "). " & ex.Message)
                        End Try

                    Next

                End If


                cn.Close()

            End Using

        Catch ex As Exception
            Log.LogError(ex.ToString())
        End Try

    End Sub


End Class
End Namespace
