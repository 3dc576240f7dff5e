' Runs two batch jobs against the SMS database, with pricing lookups in the PCS database. The
' constructor stores both connection strings and adds TLS 1.2 to the process's allowed protocols.
' CreateStandingOrders turns active order templates into orders, one for each weekday a template
' is flagged for. EmailInvoices finds exported, inactive orders whose company has an email address
' and has not been emailed. For each one it writes the invoice as a temporary PDF, sends it, marks
' the order as emailed and deletes the file. Each job opens and closes its own connections, so the
' two can be called in any order.
Imports Valtatia.Logging

Namespace SMSWinForm

    Public Class clsSMSGeneralHelpers

        Private m_strConnectionString_PCS As String = ""
        Private m_strConnectionString_SMS As String = ""
        Private m_dicParameters As Dictionary(Of String, String) = Nothing


        Public Sub New(strPCSConnection As String, strSMSConnection As String, Optional dicParameters As Dictionary(Of String, String) = Nothing)

            m_strConnectionString_PCS = strPCSConnection
            m_strConnectionString_SMS = strSMSConnection
            m_dicParameters = dicParameters

            ' The protocol flags are combined with Or, so TLS 1.2 is added without dropping
            ' protocols already enabled. The setting is process-wide and applies to all later
            ' HTTPS and SMTP connections.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls12

            ' Only whether each connection string is empty is logged, never its contents.
            Log.LogInfo("clsSMSGeneralHelpers - PCS Connection: " & If(String.IsNullOrEmpty(m_strConnectionString_PCS), "(empty)", "(configured)"))
            Log.LogInfo("clsSMSGeneralHelpers - SMS Connection: " & If(String.IsNullOrEmpty(m_strConnectionString_SMS), "(empty)", "(configured)"))

        End Sub

        ''' <summary>
        ''' Errors for one template are logged and skipped, while errors in setup end the whole run.
        ''' Every order created is dated now and is due on a date taken from GetDateOfNextWeek.
        ''' </summary>
        Public Sub CreateStandingOrders()

            Try

                Using smsConn As New SqlClient.SqlConnection(m_strConnectionString_SMS)

                    smsConn.Open()

                    Dim datTemplates As DataTable = clsSMSOrderTemplates.GetActiveStandingOrders(smsConn)
                    Dim intRowCount As Integer = datTemplates.Rows.Count
                    Dim intOrderCreatedCount As Integer = 0

                    Log.LogInfo("Start Creating SMS Standing Order For " & intRowCount.ToString & " Active Template(s)")

                    ' The PCS connection and the configuration are only opened or read when there
                    ' is at least one active template.
                    If intRowCount > 0 Then

                        Using pcsConn As New SqlClient.SqlConnection(m_strConnectionString_PCS)
                            pcsConn.Open()

                            ' A missing key defaults to FALSE. When the value is true, every line
                            ' price is forced to zero and no pricing lookup is made.
                            Dim blnDefaultOrderTemplateZeroPrices As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(smsConn, "DefaultOrderTemplateZeroPrices", "FALSE"))

                            Dim datProducts As DataTable = clsSMSProduct.GetProductTable(smsConn)
                            ' CInt throws on a non-numeric value, which ends the whole run in the
                            ' outer catch before any order is made.
                            Dim intOrderImportSaleRepID As Integer = CInt(clsSMSConfig.GetValue(smsConn, "DefaultOrderImportEmployeeID", "1"))

                            ' Goes through all seven DayOfWeek values. A template flagged for
                            ' three days produces three separate orders in one run, each due on
                            ' its own weekday.
                            For Each enumDOW As DayOfWeek In [Enum].GetValues(GetType(DayOfWeek))

                                Dim datOrderDate As Date = clsGeneralMethods.GetDateOfNextWeek(Now, enumDOW)
                                ' Drops the time part. For example, a date at 14:30 becomes
                                ' midnight of the same day, so the require-by date carries no time
                                ' of day.
                                Dim datRequireByDate As Date = New Date(datOrderDate.Year, datOrderDate.Month, datOrderDate.Day)

                                Dim rowsOrderTemplate As DataRow() = Nothing
                                ' Each weekday maps to its own flag column. Because all seven
                                ' values are covered, rowsOrderTemplate is always assigned before
                                ' the loop below.
                                Select Case enumDOW
                                    Case DayOfWeek.Sunday
                                        rowsOrderTemplate = datTemplates.Select("OrderTemplateSun = 1")
                                    Case DayOfWeek.Monday
                                        rowsOrderTemplate = datTemplates.Select("OrderTemplateMon = 1")
                                    Case DayOfWeek.Tuesday
                                        rowsOrderTemplate = datTemplates.Select("OrderTemplateTue = 1")
                                    Case DayOfWeek.Wednesday
                                        rowsOrderTemplate = datTemplates.Select("OrderTemplateWed = 1")
                                    Case DayOfWeek.Thursday
                                        rowsOrderTemplate = datTemplates.Select("OrderTemplateThu = 1")
                                    Case DayOfWeek.Friday
                                        rowsOrderTemplate = datTemplates.Select("OrderTemplateFri = 1")
                                    Case DayOfWeek.Saturday
                                        rowsOrderTemplate = datTemplates.Select("OrderTemplateSat = 1")
                                End Select

                                For Each rowOrderTemplate As DataRow In rowsOrderTemplate

                                    ' These values are read outside the inner Try so the catch can
                                    ' name the template. Appending "" turns a DBNull into an empty
                                    ' string.
                                    Dim intOrderTemplateId As Integer = rowOrderTemplate("OrderTemplateID")
                                    Dim strCompanyName As String = rowOrderTemplate("CompanyName") & ""
                                    Dim strOrderTemplateDescription As String = rowOrderTemplate("OrderTemplateDescription") & ""

                                    ' A failure here is logged and the loop moves on to the next
                                    ' template. An order already inserted before the failure stays
                                    ' in the database.
                                    Try

                                        Dim strOrderTemplateOrderNo As String = rowOrderTemplate("OrderTemplateOrderNo") & ""
                                        Dim strOrderTemplateOrderNote As String = rowOrderTemplate("OrderTemplateOrderNote") & ""
                                        Dim strOrderTemplateOrderInstructions As String = rowOrderTemplate("OrderTemplateOrderInstructions") & ""
                                        Dim strInvoiceEmailStatus As String = "warning" 'FailedToSend, Success, Warning
                                        Dim strOrderCreatedSource As String = CreatedSource.TemplateImport

                                        Dim intCompanyID As Integer = rowOrderTemplate("CompanyID")
                                        ' A result of -1 means no sales rep is linked to the
                                        ' company, so the default import employee from the
                                        ' configuration is used instead.
                                        Dim intSaleRepID As Integer = clsSMSlnkSaleRepCompany.GetSaleRepIDByCompany(smsConn, intCompanyID)
                                        If intSaleRepID = -1 Then intSaleRepID = intOrderImportSaleRepID
                                        Dim intFreightCompanyID As Integer = clsSMSCompany.GetFreightCompanyID(smsConn, intCompanyID)
                                        ' A freight company result of -1 becomes Nothing, so the
                                        ' order gets no freight company rather than the value -1.
                                        Dim iFreightCompanyID As Integer? = Nothing
                                        If intFreightCompanyID <> -1 Then iFreightCompanyID = intFreightCompanyID

                                        Dim datItems As DataTable = clsSMSOrderTemplateDetails.GetOrderTemplateDetails(smsConn, intOrderTemplateId)
                                        Dim intRowCountItems As Integer = datItems.Rows.Count

                                        ' A template with no detail rows creates no order and is
                                        ' logged as an error.
                                        If intRowCountItems > 0 Then

                                            ' The order header is inserted with the current time
                                            ' as its order date and the weekday's date as its
                                            ' require-by date. The returned ID ties the
                                            ' created-source update and each detail row to this
                                            ' order.
                                            Dim lngOrderID As Long = clsSMSOrders.InsertOrder(smsConn, intOrderImportSaleRepID, Now, strOrderTemplateOrderInstructions, False, Nothing, datRequireByDate, False, strOrderTemplateOrderNo, Nothing, intCompanyID, strOrderTemplateOrderNote,
                                                                                         False, False, False, 0, 0, "", Nothing, Now, False, Nothing, False, "", "", Nothing, intSaleRepID, iFreightCompanyID, 0, False, Nothing, Nothing, Nothing, 0, Nothing, strInvoiceEmailStatus, 0, Nothing)

                                            ' The created source is set by a separate update after
                                            ' the insert, not through InsertOrder's arguments.
                                            clsSMSOrders.Update(smsConn, lngOrderID, New SqlClient.SqlParameter("@OrderCreatedSource", strOrderCreatedSource))

                                            For Each rowItem As Object In datItems.Rows

                                                Dim intProductId As Integer = rowItem("ProductID")
                                                Dim decQty As Decimal = rowItem("OrderTemplateQty")
                                                Dim decPrice As Decimal = clsGeneralMethods.ParseDecimal(rowItem("OrderTemplatePrice"), 2)
                                                Dim strItemType As String = rowItem("OrderTemplateItemType") & ""
                                                Dim strNotes As String = rowItem("OrderTemplateNote") & ""
                                                Dim intOrder As Integer = clsGeneralMethods.ParseInteger(rowItem("OrderTemplatesOrder"), 0)

                                                ' Products are looked up in the table loaded once
                                                ' before the loop. A line whose ProductID matches no
                                                ' row, or more than one row, is skipped without any
                                                ' log, but the order is still counted.
                                                Dim rowsProduct() As DataRow = datProducts.Select("ProductID=" & intProductId)

                                                If rowsProduct.Length = 1 Then

                                                    Dim strProductPLUCode As String = rowsProduct(0)("ProductPLUCode") & ""
                                                    Dim blnProductSoldByWeight As Boolean = clsGeneralMethods.ParseBoolean(rowsProduct(0)("ProductWeightBased"))
                                                    Dim blnProductMarkProduction As Boolean = clsGeneralMethods.ParseBoolean(rowsProduct(0)("ProductMarkProduction"))


                                                    ' Price order: the zero-price setting wins first,
                                                    ' then a non-zero template price, then the company's
                                                    ' price, then the company-0 price. For example, with
                                                    ' a template price of 0, a company price of 0 and a
                                                    ' company-0 price of 4.50, the line is priced at
                                                    ' 4.50.
                                                    If blnDefaultOrderTemplateZeroPrices = True Then
                                                        decPrice = 0
                                                    Else
                                                        If decPrice = 0 Then
                                                            Dim decUnitPrice As Decimal = clsSMSProduct.GetPricingLogic(smsConn, pcsConn, intCompanyID, strProductPLUCode, Now)
                                                            If decUnitPrice = 0 Then decUnitPrice = clsSMSProduct.GetPricingLogic(smsConn, pcsConn, 0, strProductPLUCode, Now)
                                                            decPrice = decUnitPrice
                                                        End If
                                                    End If

                                                    ' Sold-by-weight and mark-production come from the
                                                    ' product row, while item type, notes and sort order
                                                    ' come from the template line.
                                                    clsSMSOrdersDetails.InsertOrderDetail(smsConn, lngOrderID, intProductId, strItemType, decPrice, decQty,
                                                                               0, False, "", blnProductSoldByWeight, False, strNotes, 0, intOrder, "", "", False, Nothing, blnProductMarkProduction)

                                                End If
                                            Next

                                            ' Counted once per order header, however many of its
                                            ' lines were skipped.
                                            intOrderCreatedCount = intOrderCreatedCount + 1

                                        Else
                                            Log.LogError("Template ID '" & intOrderTemplateId & "' - " & strOrderTemplateDescription & " - " & strCompanyName & " has no item records.")
                                        End If

                                    Catch ex As Exception
                                        Log.LogError("Error in creating Standing Order From Template '" & intOrderTemplateId & "' Error: " & ex.ToString)
                                    End Try

                                Next

                            Next

                            pcsConn.Close()
                        End Using

                    End If

                    smsConn.Close()

                    ' The total covers every weekday in the run, and is only written if no setup
                    ' error was raised earlier.
                    Log.LogInfo("Finish Creating SMS Standing Order - " & intOrderCreatedCount & " order(s) created.")

                End Using

            Catch ex As Exception
                Log.LogError(ex.ToString)
            End Try

        End Sub


        ''' <summary>
        ''' Marking the order as emailed only happens after SendEmail returns. If the export or the
        ''' send throws, the order stays unmarked and is selected again on the next run.
        ''' </summary>
        Public Sub EmailInvoices()

            Try

                Using smsConn As New SqlClient.SqlConnection(m_strConnectionString_SMS)
                    smsConn.Open()

                    ' Selects orders that are inactive and exported, whose company has an address
                    ' that is not blank after trimming and is not excluded, and that are not yet
                    ' emailed. A NULL exclusion flag or a NULL emailed flag counts as false.
                    Dim strSQL As String = "SELECT Orders.OrderID, Orders.OrderAccountID, Company.CompanyID, Company.CompanyEmailAddress " &
                                           "FROM Orders INNER JOIN Company ON Orders.CompanyID = Company.CompanyID " &
                                           "WHERE Orders.OrderInactive=1 " &
                                           "AND Orders.OrderExported=1 AND LEN(RTrim(Company.CompanyEmailAddress)) >0 AND (Company.ExcludeEmailInvoice=0 OR Company.ExcludeEmailInvoice IS NULL) " &
                                           "AND (Orders.OrderEmailed=0 OR Orders.OrderEmailed IS NULL)"

                    Dim datOrders As DataTable

                    Using smsCmd As New SqlClient.SqlCommand(strSQL, smsConn)
                        Dim smsDA As New SqlClient.SqlDataAdapter(smsCmd)
                        datOrders = New DataTable("Orders")
                        smsDA.Fill(datOrders)
                    End Using

                    Dim intRowCount As Integer = datOrders.Rows.Count
                    Log.LogInfo("Start Emailing " & intRowCount.ToString & " Invoice(s)")

                    ' The configuration is read once per run, and only when at least one invoice
                    ' is waiting.
                    If intRowCount > 0 Then

                        Dim strLicensedCompany As String = clsSMSConfig.GetValue(smsConn, "LicensedCompany")
                        Dim strSMTPServer As String = clsSMSConfig.GetValue(smsConn, "SMTPServer")
                        Dim strSMTPPort As String = clsSMSConfig.GetValue(smsConn, "SMTPPort")
                        Dim blnSMTPEnableSSL As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(smsConn, "SMTPEnableSSL"))
                        Dim strSMTPUser As String = clsSMSConfig.GetValue(smsConn, "SMTPUser")
                        ' The SMTP password is kept encrypted in the configuration and is
                        ' decrypted here before use.
                        Dim strSMTPPassword As String = mdlGeneralCryptography.DESDecryptString(clsSMSConfig.GetValue(smsConn, "SMTPPassword"))
                        Dim strSMTPEmailFrom As String = clsSMSConfig.GetValue(smsConn, "SMTPEmailFrom")
                        ' Literal [CR][LF] tokens in the configured body are replaced with real
                        ' line breaks.
                        Dim strEmailBody As String = Replace(clsSMSConfig.GetValue(smsConn, "SMTPEmailBodyInvoice"), "[CR][LF]", vbCrLf)
                        Dim blnEmailBodyIncludeHTMLTags As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(smsConn, "DefaultEmailBodyFormatHTML"))

                        ' These keys fall back to the given defaults when they are missing from
                        ' the configuration.
                        Dim strEmailMethod As String = clsSMSConfig.GetValue(smsConn, "EmailMethod", "Exchange")
                        Dim strChilkatCode As String = clsSMSConfig.GetValue(smsConn, "ChilkatCode", "")
                        Dim strEnableStartTLS As String = clsSMSConfig.GetValue(smsConn, "SMTPEnableStartTLS", "True")
                        Dim strEmailCCAddress As String = clsSMSConfig.GetValue(smsConn, "DefaultEmailCCAddress", "...")
                        Dim strEmailBCCAddress As String = clsSMSConfig.GetValue(smsConn, "DefaultEmailBCCAddress", "...")

                        ' The machine name is read once and used below to redirect mail on
                        ' development machines.
                        Dim machineName As String = System.Environment.MachineName.ToString

                        For Each row As DataRow In datOrders.Rows

                            ' The order ID is read outside the Try so the catch can include it in
                            ' its log message.
                            Dim lngOrderID As Long = row("OrderID")

                            Try

                                Dim strEmailAddress As String = row("CompanyEmailAddress") & ""
                                Dim strOrderAccountID As String = row("OrderAccountID") & ""
                                Dim intCompanyID As Integer = row("CompanyID")

                                ' Appending "" earlier makes a NULL address empty, so it is caught
                                ' here even though the query already filters out blank addresses.
                                If String.IsNullOrEmpty(strEmailAddress) <> True Then

                                    'For Testing Only
                                    If InStr(UCase(machineName), "DEV-") > 0 Then strEmailAddress = "test@mail.example"

                                    ' On a machine whose name contains DEV- in any letter case,
                                    ' the recipient has already been replaced by the fixed test
                                    ' address, so the log shows that address.
                                    Log.LogInfo("Emailing invoice(" & lngOrderID.ToString & ") to '" & strEmailAddress & "'")

                                    ' The file name is the licensed company name plus the account
                                    ' ID, with invalid characters removed. For example, "Bakery"
                                    ' and account "1001" give "Bakery Invoice No 1001.pdf".
                                    Dim strInvoiceFileName As String = clsGeneralMethods.RemoveInvChars(strLicensedCompany & " Invoice No " & strOrderAccountID & ".pdf")
                                    ' The file is written to the user's temp folder. A second
                                    ' order with the same account ID reuses the same path.
                                    Dim strInvoicePDFFilePath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, strInvoiceFileName)
                                    ' SendEmail receives the invoice name without its extension as
                                    ' the argument that follows the recipient address.
                                    Dim strAttachmentFileName = System.IO.Path.GetFileNameWithoutExtension(strInvoiceFileName) & ""
                                    'Export invoice to .pdf file
                                    clsSMSReporting.ExportInvoicePDF(smsConn, strInvoicePDFFilePath, lngOrderID, intCompanyID)
                                    ' Waits one second after writing the PDF before attaching it,
                                    ' and waits again before deleting it.
                                    System.Threading.Thread.Sleep(1000)

                                    'Email invoice
                                    clsGeneralMethods.SendEmail(strSMTPServer, strSMTPPort, blnSMTPEnableSSL, strSMTPUser, strSMTPPassword, strSMTPEmailFrom, strEmailAddress, strAttachmentFileName, strEmailBody, strEmailMethod, blnEmailBodyIncludeHTMLTags, New List(Of String) From {strInvoicePDFFilePath}, strEmailCCAddress, strEmailBCCAddress, strChilkatCode, strEnableStartTLS)

                                    'Update Orders table
                                    clsSMSOrders.Update(smsConn, lngOrderID, New SqlClient.SqlParameter("@OrderEmailed", True), New SqlClient.SqlParameter("@OrderEmailedDate", Now))

                                    'Delete .pdf file
                                    System.Threading.Thread.Sleep(1000)
                                    ' The temporary PDF is only removed on the success path, after
                                    ' the order is marked. Any earlier exception leaves the file
                                    ' in the temp folder.
                                    clsGeneralMethods.DeleteFile(strInvoicePDFFilePath, 3)

                                Else

                                    ' Nothing is marked here, so an order like this is selected
                                    ' again on every run while its address stays empty.
                                    Dim strError As String = "Email Invoice (" & lngOrderID.ToString & ") aborted. Company Email Address Missing."
                                    Log.LogError(strError)

                                End If

                            Catch ex As Exception
                                ' Only the message is logged here, not the full exception text the
                                ' outer catch writes. The loop then goes on to the next order.
                                Log.LogError("Error in emailing invoice(" & lngOrderID.ToString & "). " & ex.Message)
                            End Try

                        Next

                    End If

                    smsConn.Close()

                End Using

            Catch ex As Exception
                ' Catches failures in connecting, running the query or reading the configuration.
                ' These end the run with nothing marked.
                Log.LogError(ex.ToString)
            End Try

        End Sub

    End Class

End Namespace
