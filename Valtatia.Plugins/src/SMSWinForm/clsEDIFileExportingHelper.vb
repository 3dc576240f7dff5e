' Exports invoice data from the SMS database to one target, chosen by the "ediname" task
' parameter. For MYOBEXO, orders become header and line rows in the DR_INVHDR and DR_INVLINES
' tables of a separate EXO database; for NAV, each order becomes one CSV file in an export folder.
' ExportInvoices is the public entry point and must set m_EDIName first, because LoadConfiguration
' reads it to decide whether an export folder is needed. Both exports take unexported orders
' checked out in the last seven days and mark each one exported in SMS afterwards. A failure on
' one order is logged, and the loop moves on to the next order.
Imports System.Data.SqlClient

Imports Valtatia.Logging

Namespace SMSWinForm
    Public Class clsEDIFileExportingHelper

        ''' <summary>
        ''' Every log entry from this class uses this one tag, including those from the NAV export
        ''' and from ExportInvoices.
        ''' </summary>
        Private Const LOG_TAG As String = "ExportInvoiceToMYOBEXO"

        ''' <summary>
        ''' The PCS string is only stored; each query and update here goes through the SMS string,
        ''' or through the EXO string read from SMS config.
        ''' </summary>
        Private m_strConnectionString_PCS As String = ""
        Private m_strConnectionString_SMS As String = ""

        ''' <summary>
        ''' These are the task parameters from the constructor; only the "ediname" key is read, and
        ''' the dictionary may be Nothing.
        ''' </summary>
        Private m_dicParameters As Dictionary(Of String, String) = Nothing
        ''' <summary>
        ''' Filled by ExportInvoices with every EDIName except NONE; it is used only to build the
        ''' error message that lists the accepted names.
        ''' </summary>
        Private m_lstEDINames As New List(Of String)
        ''' <summary>
        ''' Stays NONE until ExportInvoices parses a valid name, and NONE means no export runs.
        ''' </summary>
        Private m_EDIName As EDIName = EDIName.NONE

        ''' <summary>
        ''' Only the NAV path uses this folder; LoadConfiguration fills it from the EDIExportFolder
        ''' config key while it is still blank.
        ''' </summary>
        Private m_strExportFolder As String = ""

        ''' <summary>
        ''' This and the following SMTP and e-mail fields are filled by LoadConfiguration from SMS
        ''' config keys, with the defaults given there.
        ''' </summary>
        Private m_strSMTPServer As String = ""

        Private m_strSMTPPort As String = ""

        Private m_blnUseSSL As Boolean

        Private m_strSMTPUser As String = ""

        Private m_strSMTPPass As String = ""

        Private m_strEmailFrom As String = ""

        Private m_blnIsHTMLBody As Boolean

        Private m_strEmailMethod As String = ""

        Private m_strChilkatCode As String = ""

        Private m_strSMTPEnableStartTLS As String = ""

        Private m_strEmailTo As String = ""

        Private m_strEmailSubject As String = ""

        Private m_strEmailBody As String = ""

        ''' <summary>
        ''' Only stores the connection strings and parameters; no connection is opened until an
        ''' export runs.
        ''' </summary>
        Public Sub New(strPCSConnection As String,
                       strSMSConnection As String,
                       Optional dicParameters As Dictionary(Of String, String) = Nothing)

            m_strConnectionString_PCS = strPCSConnection
            m_strConnectionString_SMS = strSMSConnection

            m_dicParameters = dicParameters

        End Sub

        ''' <summary>
        ''' Reads mail and export settings from SMS config over its own short-lived connection. It
        ''' returns False only when the NAV export folder is blank or missing, and in that case it
        ''' logs first. It returns True for every other EDI name without checking a folder. Any
        ''' exception is rethrown, so the calling export's outer catch logs it and that export
        ''' stops.
        ''' </summary>
        Private Function LoadConfiguration() As Boolean

            Try

                Using conSMS As New SqlConnection(m_strConnectionString_SMS)

                    conSMS.Open()

                    m_strSMTPServer = clsSMSConfig.GetValue(conSMS, "SMTPServer")
                    m_strSMTPPort = clsSMSConfig.GetValue(conSMS, "SMTPPort")
                    ' A missing or unparsable flag falls back to False.
                    m_blnUseSSL = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(conSMS, "SMTPEnableSSL"), False)
                    m_strSMTPUser = clsSMSConfig.GetValue(conSMS, "SMTPUser")
                    m_strSMTPPass = DESDecryptString(clsSMSConfig.GetValue(conSMS, "SMTPPassword"))
                    m_blnIsHTMLBody = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(conSMS, "DefaultEmailBodyFormatHTML"), False)
                    ' The two-argument GetValue calls above have no default; these calls supply
                    ' one for a missing key.
                    m_strEmailMethod = clsSMSConfig.GetValue(conSMS, "EmailMethod", "Exchange")
                    m_strChilkatCode = clsSMSConfig.GetValue(conSMS, "ChilkatCode", "")
                    m_strSMTPEnableStartTLS = clsSMSConfig.GetValue(conSMS, "SMTPEnableStartTLS", "True")
                    m_strEmailSubject = clsSMSConfig.GetValue(conSMS, "SMTPEmailSubjectEDIExportFailed", "EDI Exporting Error Log")
                    m_strEmailFrom = clsSMSConfig.GetValue(conSMS, "SMTPEmailFromEDI", "")
                    m_strEmailTo = clsSMSConfig.GetValue(conSMS, "SMTPEmailToEDIExportFailed", "")
                    m_strEmailBody = clsSMSConfig.GetValue(conSMS, "SMTPEmailBodyEDIExportFailed", "Hi there,<br><br>There are some errors in EDI Invoice Exporting:<br><br>[ErrorMessage]<br><h3><b></b></h3>")

                    ' Depends on m_EDIName already being set by ExportInvoices; if it were still
                    ' NONE, the folder check would be skipped.
                    Select Case m_EDIName

                        Case EDIName.NAV
                            ' A folder already held in the field wins over config, so config is
                            ' read only while the field is blank.
                            If m_strExportFolder.Trim().Length = 0 Then
                                m_strExportFolder = clsSMSConfig.GetValue(conSMS, "EDIExportFolder", "")
                            End If
                            ' Trim() guards against a value of only spaces, which would pass a
                            ' plain length test but name no usable folder.
                            If m_strExportFolder.Trim().Length = 0 OrElse Not System.IO.Directory.Exists(m_strExportFolder) Then
                                Log.LogError(LOG_TAG, "Invalid Export Folder " & m_strExportFolder.Trim() & ". Please check SMS Config Key: EDIExportFolder")
                                Return False
                            End If
                        Case Else
                            'do nothing

                    End Select

                    conSMS.Close()

                End Using

            Catch ex As Exception

                ' Rethrown so the export that called this sees the failure through its own catch
                ' and logs it there.
                Throw ex

            End Try

            ' Also reached for MYOBEXO, which has no folder requirement.
            Return True

        End Function

        ''' <summary>
        ''' Resolves the target from the "ediname" parameter and runs the matching export. The name
        ''' is trimmed and upper-cased, so "nav" and " NAV " both select NAV. An unknown name makes
        ''' Enum.Parse throw; that exception is swallowed, m_EDIName stays NONE, and an error
        ''' listing the valid names is logged. With NONE, neither branch of the final Select runs.
        ''' </summary>
        Public Sub ExportInvoices()

            ' Enum.GetNames returns the names in declaration order, so after NONE is removed the
            ' list is NAV, MYOBEXO.
            m_lstEDINames.AddRange(System.Enum.GetNames(GetType(EDIName)))
            m_lstEDINames.Remove(EDIName.NONE.ToString())

            ' With no parameters, or no "ediname" key, the name stays NONE and only the error
            ' message below is produced.
            If Not m_dicParameters Is Nothing AndAlso m_dicParameters.ContainsKey("ediname") Then
                Try
                    m_EDIName = System.Enum.Parse(GetType(EDIName), m_dicParameters.Item("ediname").Trim().ToUpper())
                Catch ex As Exception

                End Try
            End If

            ' This only logs; execution still reaches the Select below, which matches neither case
            ' for NONE.
            If m_EDIName = EDIName.NONE Then
                Dim strMessage As String = "EDIFileExporting error: Invalid EDI Name." & vbCrLf
                strMessage &= "Need to set ediname=XXX in fldServiceTasksParameters field in the PCS Service Tasks table." & vbCrLf
                strMessage &= "Where ediname is in lowercase and XXX=" & Join(m_lstEDINames.ToArray(), " or ") & vbCrLf
                ' With the current enum the first entry is NAV, so the example reads
                ' "ediname=NAV".
                strMessage &= "i.e. ediname=" & m_lstEDINames(0)

                Log.LogError(LOG_TAG, strMessage)
            End If

            ' Any other value, NONE included, falls through with no export.
            Select Case m_EDIName
                Case EDIName.NAV
                    ExportNAVInvoiceCSV()
                Case EDIName.MYOBEXO
                    ExportInvoiceToMYOBEXO()
            End Select

        End Sub

        ''' <summary>
        ''' Copies each qualifying SMS order into EXO as one DR_INVHDR row plus one DR_INVLINES row
        ''' per order detail, then flags the order exported in SMS. Each order runs under a pair of
        ''' transactions, one on each database, so its header, lines and SMS updates are kept or
        ''' discarded together. A failing order is rolled back and logged, and the loop continues.
        ''' Errors outside the per-order block, such as configuration, connection or query failures,
        ''' end the whole run and are logged by the outer catch.
        ''' </summary>
        Private Sub ExportInvoiceToMYOBEXO()

            Try

                ' A False result means the NAV folder check failed and was already logged; for
                ' MYOBEXO this returns True unless an exception is raised.
                If Not LoadConfiguration() Then
                    Exit Sub
                End If

                Dim strMYOBEXOConnectionString As String = ""

                Dim strInvNoPrefix As String = ""

                ' This is the fallback precision when DefaultAccountingAccuracyDigits is missing
                ' or not an integer.
                Dim intAccountingDigits As Integer = 4

                ' The window runs from one second before midnight seven days ago to one second
                ' before tomorrow's midnight. At 14:00 on day D, the start is 23:59:59 on day D-8
                ' and the end is 23:59:59 on day D; BETWEEN includes both ends.
                Dim dblDateWindowStart As DateTime = Now.AddDays(-7).Date.AddSeconds(-1)
                Dim dblDateWindowEnd As DateTime = Now.Date.AddDays(1).AddSeconds(-1)

                Using conSMS As New SqlConnection(m_strConnectionString_SMS)

                    conSMS.Open()

                    'get EXO connectionstring
                    strMYOBEXOConnectionString = clsSMSConfig.GetValue(conSMS, "MYOBEXOConnectionString")

                    ' DefaultSaleTax is used as a fraction: 0.15 adds 15% below and is sent as
                    ' TAXRATE 15.
                    Dim dblDefaultSaleTax As Decimal = clsSMSConfig.GetValue(conSMS, "DefaultSaleTax")
                    Dim blnExportUpdateLevels As Boolean = clsSMSConfig.GetValue(conSMS, "DefaultExportUpdateLevels")

                    strInvNoPrefix = clsSMSConfig.GetValue(conSMS, "InvoiceNoPrefix")
                    ' Quantities and line amounts are rounded to this many decimals before totals
                    ' are built; the final money values are rounded again to 2.
                    intAccountingDigits = clsGeneralMethods.ParseInteger(clsSMSConfig.GetValue(conSMS, "DefaultAccountingAccuracyDigits", "4"), 4)

                    '--------------------------------------------------------------------------
                    'EXPORT SMS DATA TO MYOB.DR_INVHDR & MYOB.DR_INVLINES
                    '-------------------------------------------------------------------------- 

                    Dim dtblOrders As DataTable

                    ' Picks orders in the window that are not yet exported and flagged inactive,
                    ' from companies whose ExcludeExport is 0 or NULL. It runs outside any
                    ' transaction, before the per-order loop.
                    Using cmdGetOrders As SqlCommand = SqlCommandFactory.Create( _
                    "SELECT Orders.OrderID, Orders.OrderNo, Orders.OrderExported, Orders.OrderCheckoutDate, " & _
                   "Company.CompanyCode, Orders.OrderAccountID, Company.CompanyName, Company.CompanyCreditDays, " & _
                   "Company.CompanyAddress, Company.CompanyExoAccNo " & _
                   "  FROM Orders " & _
                   " INNER JOIN Company ON Orders.CompanyID = Company.CompanyID " & _
                   "WHERE (OrderCheckoutDate BETWEEN @DateStart AND @DateEnd) AND (OrderExported = @OrderExported) AND (OrderInactive = @OrderInactive) " & _
                   "AND (Company.ExcludeExport = 0 OR Company.ExcludeExport IS NULL)", conSMS, Nothing)

                        With cmdGetOrders
                            .Parameters.AddWithValue("@DateStart", dblDateWindowStart)
                            .Parameters.AddWithValue("@DateEnd", dblDateWindowEnd)
                            ' Together with the update after each order, this keeps a committed
                            ' order from being picked up again on the next run.
                            .Parameters.AddWithValue("@OrderExported", False)
                            .Parameters.AddWithValue("@OrderInactive", True)
                        End With

                        Dim sdtAdapter As New SqlDataAdapter(cmdGetOrders)
                        dtblOrders = New DataTable("Orders")
                        sdtAdapter.Fill(dtblOrders)

                    End Using

                    ' With nothing to export, the method leaves before opening the EXO connection,
                    ' and no START or END entries are logged.
                    If dtblOrders.Rows.Count = 0 Then
                        Exit Sub
                    Else
                        Log.LogDebug(LOG_TAG, "START (" & dblDateWindowStart.ToString("dd/MM/yyyy HH:mm:ss") & "-" & dblDateWindowEnd.ToString("dd/MM/yyyy HH:mm:ss") & "): " & dtblOrders.Rows.Count.ToString() & " invoice(s)")
                    End If

                    ' The EXO column lengths are read once, before the loop, with no transaction
                    ' open, and are shared by every order. Only fixed-length character and binary
                    ' columns of the two tables are included.
                    Using conMYOBEXO As New SqlConnection(strMYOBEXOConnectionString)
                        conMYOBEXO.Open()

                        'Populate SMS OrderDetails for each SMS order
                        Dim objTfidToColumnLength = GetFieldLengths(New String() {"DR_INVHDR", "DR_INVLINES"}, conMYOBEXO)

                        ' Each order is read and written on the two connections opened above, so
                        ' both stay open for the whole loop.
                        For Each drwOrder As DataRow In dtblOrders.Rows

                            Dim lngOrderID As Long = drwOrder("OrderID")

                            ' Every SMS command for this order must use sTran_Sms, and every EXO
                            ' command sTran_Exo, because a connection with an open transaction
                            ' rejects commands that are not enlisted in it.
                            Using sTran_Sms As SqlTransaction = conSMS.BeginTransaction()

                                Using sTran_Exo As SqlTransaction = conMYOBEXO.BeginTransaction()

                                    Try
                                        Dim dtblOrderDetails As DataTable
                                        ' The detail query runs inside the SMS transaction for the
                                        ' reason given above.
                                        Using cmdGetOrderDetails As SqlCommand = SqlCommandFactory.Create( _
                                            "SELECT  OrdersDetails.OrderID, Product.ProductPLUCode, Product.ProductEANBarcode, Product.ProductDescription, " & _
                                            "Product.ProductTypeID, Product.ProductAccountingCode, Product.ProductTax, OrdersDetails.ItemUnitPrice, " & _
                                            " OrdersDetails.OrderItemWeight, OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemQuantity, OrdersDetails.OrderDetailsID " & _
                                            " FROM OrdersDetails " & _
                                            " INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID " & _
                                            " WHERE (OrdersDetails.OrderID = @OrderID)", conSMS, sTran_Sms)

                                            With cmdGetOrderDetails
                                                .Parameters.AddWithValue("@OrderID", lngOrderID)
                                                .Parameters.AddWithValue("@OrderExported", False)
                                            End With

                                            Using sdtAdapter As New SqlDataAdapter(cmdGetOrderDetails)

                                                dtblOrderDetails = New DataTable("OrdersDetails")
                                                sdtAdapter.Fill(dtblOrderDetails)

                                            End Using

                                        End Using

                                        ' The number of detail rows is stored in the header as
                                        ' ORDERLINE_NO.
                                        Dim intORDERLINE_NO As Integer = dtblOrderDetails.Rows.Count

                                        '---------------------
                                        '--- DR_INVHDR 
                                        '---------------------

                                        Dim dtmPOSTTIME As Date = Date.Now
                                        ' The transaction date is the order's checkout date, while
                                        ' POSTTIME above is the moment of export.
                                        Dim dtmTRANSDATE As Date = drwOrder.Item("OrderCheckoutDate")
                                        Dim intACCNO = 0
                                        ' A NULL or empty EXO account number becomes 0. Any other
                                        ' value is converted implicitly, so a non-numeric value
                                        ' throws and rolls back this order.
                                        If drwOrder.IsNull("CompanyExoAccNo") OrElse String.IsNullOrEmpty(drwOrder.Item("CompanyExoAccNo")) Then
                                            intACCNO = 0
                                        Else
                                            intACCNO = drwOrder.Item("CompanyExoAccNo")
                                        End If
                                        Dim intTRANSTYPE As Integer = 1
                                        Dim strINVNO As String = ""
                                        ' An order without an account ID gets one: the upper-cased
                                        ' prefix plus the order ID, so prefix "inv" and order 123
                                        ' give "INV123". It is written back through the SMS
                                        ' transaction, so a rollback removes it and a later run
                                        ' rebuilds the same value.
                                        If drwOrder.Item("OrderAccountID") Is DBNull.Value Then
                                            strINVNO = UCase(strInvNoPrefix) & lngOrderID.ToString()
                                            clsSMSOrders.Update(conSMS, sTran_Sms, lngOrderID, New SqlParameter() {New SqlParameter("@OrderAccountID", strINVNO)})
                                        Else
                                            strINVNO = drwOrder.Item("OrderAccountID")
                                        End If
                                        Dim strREF1 As String = ""
                                        Dim strREF2 As String
                                        If drwOrder.Item("OrderNo") IsNot DBNull.Value Then
                                            strREF2 = drwOrder.Item("OrderNo")
                                        Else
                                            strREF2 = ""
                                        End If
                                        Dim strNAME As String = drwOrder.Item("CompanyName")
                                        Dim dblSUBTOTAL As Double = 0
                                        Dim dblTAXTOTAL As Double = 0
                                        ' Quantity is the weight for weight-based items, otherwise
                                        ' the item count, rounded to the accounting digits. The
                                        ' subtotal adds each line rounded to those digits. Tax
                                        ' adds price × quantity × rate, without per-line rounding,
                                        ' for taxable products only. For example, price 2.00,
                                        ' quantity 3 and tax 0.15 add 6.00 to the subtotal and
                                        ' 0.90 to the tax total.
                                        For Each drwOrderDetails As DataRow In dtblOrderDetails.Rows
                                            Dim decQuantity As Decimal
                                            If drwOrderDetails.Item("OrderItemWeightBased") Then
                                                decQuantity = clsAccountingFunctions.RoundCommon(drwOrderDetails.Item("OrderItemWeight"), intAccountingDigits)
                                            Else
                                                decQuantity = clsAccountingFunctions.RoundCommon(drwOrderDetails.Item("OrderItemQuantity"), intAccountingDigits)
                                            End If
                                            dblSUBTOTAL = dblSUBTOTAL + clsAccountingFunctions.RoundCommon((drwOrderDetails.Item("ItemUnitPrice") * decQuantity), intAccountingDigits)
                                            If drwOrderDetails.Item("ProductTax") Then
                                                dblTAXTOTAL += (decQuantity * drwOrderDetails.Item("ItemUnitPrice") * dblDefaultSaleTax)
                                            End If
                                        Next
                                        ' Totals are rounded to cents only after all lines are
                                        ' summed, so per-line differences in rounding do not add
                                        ' up.
                                        dblSUBTOTAL = Math.Round(dblSUBTOTAL, 2)
                                        dblTAXTOTAL = Math.Round(dblTAXTOTAL, 2)
                                        ' This value is replaced by "N" further down before it is
                                        ' used, so the header marks its totals as excluding tax.
                                        Dim strTAXINC As String = 0 'no
                                        Dim dtmDUEDATE As Date
                                        ' The credit-days text is lower-cased and the word "days"
                                        ' is removed, so "30 Days" becomes 30 and the due date is
                                        ' 30 days from the time of export. The due date is not
                                        ' counted from checkout. A NULL, empty or non-numeric
                                        ' value gives a due date one day from now.
                                        If Not drwOrder.IsNull("CompanyCreditDays") AndAlso Not String.IsNullOrEmpty(drwOrder.Item("CompanyCreditDays")) Then
                                            Dim strCreditDays As String = Trim(Replace(LCase(drwOrder.Item("CompanyCreditDays")), "days", "", 1, -1, vbTextCompare))
                                            If IsNumeric(strCreditDays) Then
                                                dtmDUEDATE = Now.AddDays(CInt(strCreditDays))
                                            Else
                                                dtmDUEDATE = Now.AddDays(1)
                                            End If
                                        Else
                                            dtmDUEDATE = Now.AddDays(1)
                                        End If

                                        ' The address is split on CR-LF into at most six delivery
                                        ' lines of 30 characters. Address line i fills slot i+1,
                                        ' and its overflow goes into the slots after it in
                                        ' 30-character pieces; any later address line then
                                        ' overwrites those slots. A 45-character first line
                                        ' followed by a 10-character second line gives slot 1 =
                                        ' characters 1–30, slot 2 = the second line, and slots 3–6
                                        ' blank. Lines after the sixth are ignored.
                                        Dim arrstrDELIVADDR() As String = Split(drwOrder.Item("CompanyAddress"), vbCrLf, -1, vbTextCompare)
                                        Dim strAddressLine1 As String = String.Empty
                                        Dim strAddressLine2 As String = String.Empty
                                        Dim strAddressLine3 As String = String.Empty
                                        Dim strAddressLine4 As String = String.Empty
                                        Dim strAddressLine5 As String = String.Empty
                                        Dim strAddressLine6 As String = String.Empty

                                        ' Mid returns an empty string when the start is past the
                                        ' end of the text, so short lines clear the slots after
                                        ' them.
                                        For i As Integer = 0 To arrstrDELIVADDR.Length - 1
                                            Select Case i

                                                Case 0
                                                    strAddressLine1 = Mid(arrstrDELIVADDR(i), 1, 30)
                                                    strAddressLine2 = Mid(arrstrDELIVADDR(i), 31, 30)
                                                    strAddressLine3 = Mid(arrstrDELIVADDR(i), 61, 30)
                                                    strAddressLine4 = Mid(arrstrDELIVADDR(i), 91, 30)
                                                    strAddressLine5 = Mid(arrstrDELIVADDR(i), 121, 30)
                                                    strAddressLine6 = Mid(arrstrDELIVADDR(i), 151, 30)

                                                Case 1
                                                    strAddressLine2 = Mid(arrstrDELIVADDR(i), 1, 30)
                                                    strAddressLine3 = Mid(arrstrDELIVADDR(i), 31, 30)
                                                    strAddressLine4 = Mid(arrstrDELIVADDR(i), 61, 30)
                                                    strAddressLine5 = Mid(arrstrDELIVADDR(i), 91, 30)
                                                    strAddressLine6 = Mid(arrstrDELIVADDR(i), 121, 30)

                                                Case 2
                                                    strAddressLine3 = Mid(arrstrDELIVADDR(i), 1, 30)
                                                    strAddressLine4 = Mid(arrstrDELIVADDR(i), 31, 30)
                                                    strAddressLine5 = Mid(arrstrDELIVADDR(i), 61, 30)
                                                    strAddressLine6 = Mid(arrstrDELIVADDR(i), 91, 30)

                                                Case 3
                                                    strAddressLine4 = Mid(arrstrDELIVADDR(i), 1, 30)
                                                    strAddressLine5 = Mid(arrstrDELIVADDR(i), 31, 30)
                                                    strAddressLine6 = Mid(arrstrDELIVADDR(i), 61, 30)

                                                Case 4
                                                    strAddressLine5 = Mid(arrstrDELIVADDR(i), 1, 30)
                                                    strAddressLine6 = Mid(arrstrDELIVADDR(i), 31, 30)

                                                Case 5
                                                    strAddressLine6 = Mid(arrstrDELIVADDR(i), 1, 30)

                                            End Select
                                        Next

                                        ' "N" marks the totals as excluding tax. This agrees with
                                        ' SUBTOTAL and TAXTOTAL being computed separately above.
                                        strTAXINC = "N"
                                        Dim intBRANCHNO As Integer = 0
                                        Dim strORD_REF As String = ""
                                        Dim strCUSTORDERNO As String = ""
                                        ' X_VALTATIA_HDR_ID carries the SMS OrderID into EXO on
                                        ' both the header and every line, so each EXO row can be
                                        ' traced back to its SMS order.
                                        Dim intX_VALTATIA_HDR_ID As Integer = drwOrder.Item("OrderID")

                                        'LimitField() - Will make sure the imported Value can be Save to DB with current field length.
                                        dtmPOSTTIME = CType(LimitField(dtmPOSTTIME, "DR_INVHDR", "POSTTIME", objTfidToColumnLength), Date)
                                        ' Only string values are cut to the column length; dates
                                        ' and numbers pass through LimitField unchanged. Most
                                        ' header columns named here are therefore unaffected.
                                        dtmTRANSDATE = CType(LimitField(dtmTRANSDATE, "DR_INVHDR", "TRANSDATE", objTfidToColumnLength), Date)
                                        intACCNO = CType(LimitField(intACCNO, "DR_INVHDR", "ACCNO", objTfidToColumnLength), Integer)
                                        intTRANSTYPE = CType(LimitField(intTRANSTYPE, "DR_INVHDR", "TRANSTYPE", objTfidToColumnLength), Integer)
                                        strINVNO = CType(LimitField(strINVNO, "DR_INVHDR", "INVNO", objTfidToColumnLength), String)
                                        strREF1 = CType(LimitField(strREF1, "DR_INVHDR", "REF1", objTfidToColumnLength), String)
                                        strREF2 = CType(LimitField(strREF2, "DR_INVHDR", "REF2", objTfidToColumnLength), String)
                                        strNAME = CType(LimitField(strNAME, "DR_INVHDR", "NAME", objTfidToColumnLength), String)
                                        dblSUBTOTAL = CType(LimitField(dblSUBTOTAL, "DR_INVHDR", "SUBTOTAL", objTfidToColumnLength), Double)
                                        dblTAXTOTAL = CType(LimitField(dblTAXTOTAL, "DR_INVHDR", "TAXTOTAL", objTfidToColumnLength), Double)
                                        strTAXINC = CType(LimitField(strTAXINC, "DR_INVHDR", "TAXINC", objTfidToColumnLength), String)
                                        dtmDUEDATE = CType(LimitField(dtmDUEDATE, "DR_INVHDR", "DUEDATE", objTfidToColumnLength), Date)
                                        strAddressLine1 = CType(LimitField(strAddressLine1, "DR_INVHDR", "DELIVADDR1", objTfidToColumnLength), String)
                                        strAddressLine2 = CType(LimitField(strAddressLine2, "DR_INVHDR", "DELIVADDR2", objTfidToColumnLength), String)
                                        strAddressLine3 = CType(LimitField(strAddressLine3, "DR_INVHDR", "DELIVADDR3", objTfidToColumnLength), String)
                                        strAddressLine4 = CType(LimitField(strAddressLine4, "DR_INVHDR", "DELIVADDR4", objTfidToColumnLength), String)
                                        strAddressLine5 = CType(LimitField(strAddressLine5, "DR_INVHDR", "DELIVADDR5", objTfidToColumnLength), String)
                                        strAddressLine6 = CType(LimitField(strAddressLine6, "DR_INVHDR", "DELIVADDR6", objTfidToColumnLength), String)
                                        intBRANCHNO = CType(LimitField(intBRANCHNO, "DR_INVHDR", "BRANCHNO", objTfidToColumnLength), Integer)
                                        strORD_REF = CType(LimitField(strORD_REF, "DR_INVHDR", "ORD_REF", objTfidToColumnLength), String)
                                        strCUSTORDERNO = CType(LimitField(strCUSTORDERNO, "DR_INVHDR", "CUSTORDERNO", objTfidToColumnLength), String)
                                        intX_VALTATIA_HDR_ID = CType(LimitField(intX_VALTATIA_HDR_ID, "DR_INVHDR", "X_VALTATIA_HDR_ID", objTfidToColumnLength), Integer)
                                        intORDERLINE_NO = CType(LimitField(intORDERLINE_NO, "DR_INVHDR", "ORDERLINE_NO", objTfidToColumnLength), Integer)

                                        ' The returned sequence is the new header's key; every
                                        ' line below stores it as HDR_SEQNO.
                                        Dim intDR_INVHDR_Sequence As Integer = clsSMSDR_INVHDR.Insert( _
                                                    conMYOBEXO, sTran_Exo,
                                            dtmPOSTTIME, dtmTRANSDATE, intACCNO, intTRANSTYPE,
                                            strINVNO, strREF1, strREF2, strNAME,
                                            dblSUBTOTAL, dblTAXTOTAL, strTAXINC, dtmDUEDATE,
                                            strAddressLine1, strAddressLine2, strAddressLine3, strAddressLine4, strAddressLine5, strAddressLine6, intBRANCHNO, strORD_REF, strCUSTORDERNO, intX_VALTATIA_HDR_ID, intORDERLINE_NO, Nothing)

                                        '---------------------
                                        '--- DR_INVLINES
                                        '---------------------

                                        dblSUBTOTAL = 0
                                        ' The detail rows are walked a second time, now to write
                                        ' one DR_INVLINES row per detail.
                                        For Each drwOrderDetails As DataRow In dtblOrderDetails.Rows
                                            Dim strProductPLUCode As String = drwOrderDetails.Item("ProductPLUCode")

                                            Dim strDESCRIPTION As String = drwOrderDetails.Item("ProductDescription")

                                            Dim decQUANTITY As Decimal
                                            If drwOrderDetails.Item("OrderItemWeightBased") Then
                                                decQUANTITY = clsAccountingFunctions.RoundCommon(drwOrderDetails.Item("OrderItemWeight"), intAccountingDigits)
                                            Else
                                                decQUANTITY = clsAccountingFunctions.RoundCommon(drwOrderDetails.Item("OrderItemQuantity"), intAccountingDigits)
                                            End If

                                            ' This starts as the tax-exclusive line total, rounded
                                            ' to the accounting digits. For taxable products it is
                                            ' scaled by (1 + rate) below.
                                            Dim decLINETOTAL_INCTAX As Decimal = clsAccountingFunctions.RoundCommon((drwOrderDetails.Item("ItemUnitPrice") * decQUANTITY), intAccountingDigits)

                                            ' The unit price, rounded to cents, is the default;
                                            ' for taxable products it is replaced below by the
                                            ' tax-inclusive price.
                                            Dim decUNITPRICE_INCTAX As Decimal = CDbl(Math.Round(drwOrderDetails.Item("ItemUnitPrice"), 2))

                                            ' With price 2.00, quantity 3 and rate 0.15, the line
                                            ' total becomes 6.90 and the unit price including tax
                                            ' becomes 2.30.
                                            If drwOrderDetails.Item("ProductTax") Then
                                                decLINETOTAL_INCTAX = (1 + dblDefaultSaleTax) * decLINETOTAL_INCTAX
                                                decLINETOTAL_INCTAX = Math.Round(decLINETOTAL_INCTAX, 2)
                                                decUNITPRICE_INCTAX = CDbl(Math.Round(drwOrderDetails.Item("ItemUnitPrice") * (1 + dblDefaultSaleTax), 2))
                                            End If

                                            ' The fraction becomes a percentage, so 0.15 is sent
                                            ' as 15.
                                            Dim dblTAXRATE As Double = dblDefaultSaleTax * 100

                                            Dim decLINETOTAL_TAX As Decimal
                                            ' Line tax is the tax-inclusive total minus the
                                            ' tax-exclusive total; in the example above, 6.90 −
                                            ' 6.00 = 0.90.
                                            If drwOrderDetails.Item("ProductTax") Then
                                                decLINETOTAL_TAX = decLINETOTAL_INCTAX - clsAccountingFunctions.RoundCommon((drwOrderDetails.Item("ItemUnitPrice") * decQUANTITY), intAccountingDigits)
                                            End If
                                            decLINETOTAL_TAX = Math.Round(decLINETOTAL_TAX, 2)
                                            decLINETOTAL_INCTAX = Math.Round(decLINETOTAL_INCTAX, 2)

                                            ' These are limited again against the DR_INVLINES
                                            ' lengths, which can differ from the DR_INVHDR columns
                                            ' of the same name.
                                            intACCNO = CType(LimitField(intACCNO, "DR_INVLINES", "ACCNO", objTfidToColumnLength), Integer)
                                            strINVNO = CType(LimitField(strINVNO, "DR_INVLINES", "INVNO", objTfidToColumnLength), String)
                                            intDR_INVHDR_Sequence = CType(LimitField(intDR_INVHDR_Sequence, "DR_INVLINES", "HDR_SEQNO", objTfidToColumnLength), Integer)
                                            strProductPLUCode = CType(LimitField(strProductPLUCode, "DR_INVLINES", "STOCKCODE", objTfidToColumnLength), String)
                                            strDESCRIPTION = CType(LimitField(strDESCRIPTION, "DR_INVLINES", "DESCRIPTION", objTfidToColumnLength), String)
                                            decQUANTITY = CType(LimitField(decQUANTITY, "DR_INVLINES", "QUANTITY", objTfidToColumnLength), Decimal)
                                            ' UNITPRICE takes the raw unit price from SMS, not the
                                            ' cent-rounded value computed above.
                                            Dim dblUNITPRICE As Double = CType(LimitField(drwOrderDetails.Item("ItemUnitPrice"), "DR_INVLINES", "UNITPRICE", objTfidToColumnLength), Double)
                                            decUNITPRICE_INCTAX = CType(LimitField(decUNITPRICE_INCTAX, "DR_INVLINES", "UNITPRICE_INCTAX", objTfidToColumnLength), Decimal)
                                            intBRANCHNO = CType(LimitField(intBRANCHNO, "DR_INVLINES", "BRANCHNO", objTfidToColumnLength), Integer)
                                            dblTAXRATE = CType(LimitField(dblTAXRATE, "DR_INVLINES", "TAXRATE", objTfidToColumnLength), Double)
                                            decLINETOTAL_TAX = CType(LimitField(decLINETOTAL_TAX, "DR_INVLINES", "LINETOTAL_TAX", objTfidToColumnLength), Decimal)
                                            decLINETOTAL_INCTAX = CType(LimitField(decLINETOTAL_INCTAX, "DR_INVLINES", "LINETOTAL_INCTAX", objTfidToColumnLength), Decimal)
                                            ' Each line gets its own POSTTIME, taken when the line
                                            ' is written, so it can differ slightly from the
                                            ' header's POSTTIME.
                                            Dim dtmPOSTTIME_Sale As Date = CType(LimitField(Date.Now, "DR_INVLINES", "POSTTIME", objTfidToColumnLength), Date)
                                            intX_VALTATIA_HDR_ID = CType(LimitField(intX_VALTATIA_HDR_ID, "DR_INVLINES", "X_VALTATIA_HDR_ID", objTfidToColumnLength), Integer)

                                            ' Inserted inside sTran_Exo, so the rows do not
                                            ' persist if anything later for this order fails
                                            ' before the commit.
                                            clsSMSDR_INVLINES.Insert(conMYOBEXO, sTran_Exo,
                                                    intACCNO, strINVNO, intDR_INVHDR_Sequence, strProductPLUCode, strDESCRIPTION, decQUANTITY, dblUNITPRICE, decUNITPRICE_INCTAX, intBRANCHNO, dblTAXRATE, decLINETOTAL_TAX, decLINETOTAL_INCTAX, dtmPOSTTIME_Sale, intX_VALTATIA_HDR_ID, Nothing)

                                        Next drwOrderDetails

                                        '-------------------------------------------------
                                        'UPDATE SMS ORDER (OrderExported = True, OrderExportedDate = Now)
                                        '-------------------------------------------------
                                        clsSMSOrders.Update(conSMS, sTran_Sms, lngOrderID, New SqlParameter() {New SqlParameter("@OrderExported", True),
                                                                                                  New SqlParameter("@OrderExportedDate", Now)})

                                        Log.LogDebug(LOG_TAG, "Exported SMS OrderID " & CStr(lngOrderID))

                                        ' EXO is committed before SMS, so the order is flagged
                                        ' exported in SMS only after its EXO rows are committed.
                                        sTran_Exo.Commit()
                                        sTran_Sms.Commit()

                                    Catch ex As Exception
                                        '--- Rollback current order
                                        sTran_Exo.Rollback()
                                        ' Both transactions are rolled back, so EXO has no rows
                                        ' for this order and SMS keeps it unexported and without a
                                        ' new account ID; the next run within the date window
                                        ' retries it.
                                        sTran_Sms.Rollback()
                                        Log.LogError(LOG_TAG, String.Format("Export SM OrderID {0} failed. Error: {1}", lngOrderID, ex))
                                    End Try
                                End Using

                            End Using

                        Next drwOrder

                        conMYOBEXO.Close()

                    End Using

                    Log.LogDebug(LOG_TAG, "END")
                    conSMS.Close()

                End Using

            Catch ex As Exception
                ' Reached for failures outside the per-order block, such as loading config,
                ' opening a connection, the order query or reading field lengths; no further
                ' orders are exported in this run.
                Log.LogError(LOG_TAG, String.Format("Error exporting SMS orders to Exo: {0}", ex))
            End Try

        End Sub

        ''' <summary>
        ''' Writes each unexported, completed order of the last seven days (the same window and
        ''' filter as the MYOBEXO export) to "INV&lt;OrderID&gt;.csv" in the export folder, one line per
        ''' detail in the column order that NAV order files use: company code, order number, checkout
        ''' date, delivery date, invoice number, item code, unit price, line total, description and
        ''' quantity (the weight for weight-based items). The order is then marked exported.
        ''' </summary>
        Private Sub ExportNAVInvoiceCSV()
            Try
                ' A False result means the export folder is blank or missing, and that was already
                ' logged.
                If Not LoadConfiguration() Then Exit Sub
                Using conSMS As New SqlConnection(m_strConnectionString_SMS)
                    conSMS.Open()
                    Dim dtblOrders As New DataTable("Orders")
                    ' This uses the same date window and filters as the EXO export, written as
                    ' literals instead of parameters.
                    Using cmdGetOrders As SqlCommand = SqlCommandFactory.Create("SELECT Orders.OrderID, Orders.OrderNo, Orders.OrderCheckoutDate, Orders.OrderAccountID, Company.CompanyCode FROM Orders " &
                            "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID WHERE (OrderCheckoutDate BETWEEN @DateStart AND @DateEnd) AND (OrderExported = 0) AND (OrderInactive = 1) " &
                            "AND (Company.ExcludeExport = 0 OR Company.ExcludeExport IS NULL)", conSMS, Nothing)
                        ' At 14:00 on day D, this covers 23:59:59 on day D-8 through 23:59:59 on
                        ' day D.
                        cmdGetOrders.Parameters.AddWithValue("@DateStart", Now.AddDays(-7).Date.AddSeconds(-1))
                        cmdGetOrders.Parameters.AddWithValue("@DateEnd", Now.Date.AddDays(1).AddSeconds(-1))
                        Using sdtAdapter As New SqlDataAdapter(cmdGetOrders)
                            sdtAdapter.Fill(dtblOrders)
                        End Using
                    End Using
                    ' There are no transactions here; each order's file is written first, and the
                    ' order is then flagged in a separate update.
                    For Each drwOrder As DataRow In dtblOrders.Rows
                        Dim lngOrderID As Long = drwOrder("OrderID")
                        ' A failure is logged for this order only, and the loop goes on to the
                        ' next order.
                        Try
                            Dim dtblDetails As New DataTable("OrdersDetails")
                            Using cmdGetDetails As SqlCommand = SqlCommandFactory.Create("SELECT Product.ProductPLUCode, Product.ProductDescription, OrdersDetails.ItemUnitPrice, OrdersDetails.OrderItemWeight, " &
                                    "OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemQuantity FROM OrdersDetails INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID WHERE (OrdersDetails.OrderID = @OrderID)", conSMS, Nothing)
                                cmdGetDetails.Parameters.AddWithValue("@OrderID", lngOrderID)
                                Using sdtAdapter As New SqlDataAdapter(cmdGetDetails)
                                    sdtAdapter.Fill(dtblDetails)
                                End Using
                            End Using
                            ' Unlike the EXO export, a generated "INV" number is only used in the
                            ' file and is not stored back on the order.
                            Dim strINVNO As String = If(drwOrder.IsNull("OrderAccountID"), "INV" & lngOrderID.ToString(), drwOrder("OrderAccountID").ToString())
                            ' The checkout date fills both the checkout and the delivery columns.
                            Dim strCheckout As String = CDate(drwOrder("OrderCheckoutDate")).ToString("dd/MM/yyyy")
                            Dim lstLines As New List(Of String)
                            For Each drwDetail As DataRow In dtblDetails.Rows
                                ' Appending "" turns a DBNull flag into an empty string, which
                                ' ParseBoolean treats as False, so the item count is used.
                                Dim decQuantity As Decimal = clsGeneralMethods.ParseDecimal(If(clsGeneralMethods.ParseBoolean(drwDetail("OrderItemWeightBased") & "", False), drwDetail("OrderItemWeight"), drwDetail("OrderItemQuantity")), -1, 0D)
                                Dim decUnitPrice As Decimal = clsGeneralMethods.ParseDecimal(drwDetail("ItemUnitPrice"), -1, 0D)
                                ' Only the description is quoted, and its double quotes become
                                ' single quotes so the value stays one CSV field. The line total
                                ' is rounded with Math.Round on Decimal, which rounds halves to
                                ' even: 2.50 × 1.234 = 3.085 gives "3.08".
                                lstLines.Add(String.Join(",", {drwOrder("CompanyCode") & "", drwOrder("OrderNo") & "", strCheckout, strCheckout, strINVNO, drwDetail("ProductPLUCode") & "",
                                    decUnitPrice.ToString("0.00"), Math.Round(decUnitPrice * decQuantity, 2).ToString("0.00"), """" & (drwDetail("ProductDescription") & "").Replace("""", "'") & """", decQuantity.ToString()}))
                            Next
                            ' The file name depends only on the OrderID, so a retried order
                            ' overwrites its earlier file. An order with no details still produces
                            ' an empty file.
                            System.IO.File.WriteAllLines(System.IO.Path.Combine(m_strExportFolder, "INV" & lngOrderID.ToString() & ".csv"), lstLines)
                            ' The flag is set only after the file is written. If this update
                            ' fails, the file stays on disk and the order is picked up again on
                            ' the next run.
                            clsSMSOrders.Update(conSMS, lngOrderID, New SqlParameter("@OrderExported", True), New SqlParameter("@OrderExportedDate", Now))
                        Catch ex As Exception
                            ' The OrderID is logged so a failed order can be matched to its
                            ' missing or stale file.
                            Log.LogError(LOG_TAG, String.Format("Export SMS OrderID {0} to NAV failed. Error: {1}", lngOrderID, ex))
                        End Try
                    Next
                End Using
            Catch ex As Exception
                ' Reached when config loading, the connection or the order query fails; no orders
                ' are processed in that case.
                Log.LogError(LOG_TAG, String.Format("Error exporting SMS orders to NAV: {0}", ex))
            End Try
        End Sub

        'Truncates a string value to the column length of the target table field; other values are returned unchanged.
        Private Shared Function LimitField(objInput As Object, strTable As String, strField As String, lColumnLengths As ILookup(Of TableFieldKey, Integer)) As Object
            ' Nothing is returned as is, so a missing value reaches the insert unchanged.
            If objInput Is Nothing Then
                Return objInput
            End If

            ' Dates and numbers pass unchanged, since the length lookup only holds character and
            ' binary columns.
            If Not (TypeOf objInput Is String) Then
                Return objInput
            End If

            ' A table and field pair missing from the lookup yields an empty sequence, and
            ' FirstOrDefault makes that 0, which means no limit. With INVNO limited to 10,
            ' "INV12345678901" is returned as "INV1234567".
            Dim iFldLength As Integer = lColumnLengths(New TableFieldKey(strTable, strField)).FirstOrDefault
            If iFldLength > 0 AndAlso DirectCast(objInput, String).Length > iFldLength Then
                'Cut the string to specific expected length if original value is longer
                Return DirectCast(objInput, String).Substring(0, iFldLength)
            End If

            Return objInput
        End Function

        ''' <summary>
        ''' This is the lookup key for column lengths. Both parts are lower-cased, so
        ''' "DR_INVHDR"/"INVNO" matches catalog names in any case.
        ''' </summary>
        Private Structure TableFieldKey

            Public Table As String
            Public Field As String

            Public Sub New(strTable As String, strField As String)
                ' Lower-casing here is what makes the keys built in LimitField match those built
                ' in GetFieldLengths.
                Table = strTable.ToLower
                Field = strField.ToLower
            End Sub

        End Structure

        ''' <summary>
        ''' Returns the maximum length of every fixed-length char or binary column in the named dbo
        ''' tables, keyed by table and column. Table names are matched without regard to case. MAX
        ''' columns (length −1) and non-character types are left out, so LimitField does not cut
        ''' them. The temporary table lives in this connection's session, so every step must use the
        ''' same open connection. If a transaction is open on it, that transaction must be passed.
        ''' </summary>
        Private Shared Function GetFieldLengths(astrTables As String(), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As ILookup(Of TableFieldKey, Integer)
            Dim dicField As New Dictionary(Of TableFieldKey, Integer)()

            Dim strSQL As String
            ' The table is created before the Try, so the Finally only drops a table that exists.
            strSQL = "CREATE TABLE [#TableNames] ([Name] NVARCHAR(128))"
            Using scmd As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                scmd.ExecuteNonQuery()
            End Using

            ' From here on the Finally drops #TableNames even if filling or querying fails.
            Try

                Using dttbTables As New DataTable()
                    dttbTables.Columns.Add("Name", GetType(String))

                    For Each strTabName As String In astrTables
                        dttbTables.Rows.Add(strTabName)
                    Next strTabName

                    ' A bulk copy loads the names into #TableNames, which the query below joins
                    ' against.
                    Using sqlbc As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                        sqlbc.DestinationTableName = "#TableNames"
                        sqlbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(0, 0))
                        sqlbc.WriteToServer(dttbTables)
                    End Using

                End Using

                ' The join to INFORMATION_SCHEMA supplies CHARACTER_MAXIMUM_LENGTH. Both sides are
                ' collated case-insensitively, so "dr_invhdr" still matches DR_INVHDR.
                strSQL = "SELECT t.[name], c.[name], isc.[CHARACTER_MAXIMUM_LENGTH]" & vbCrLf &
                     "FROM [sys].[all_columns] c" & vbCrLf &
                     "INNER JOIN [sys].tables t ON t.[object_id] = c.[object_id]" & vbCrLf &
                     "INNER JOIN [sys].[schemas] s ON s.[schema_id] = t.[schema_id]" & vbCrLf &
                     "INNER JOIN [INFORMATION_SCHEMA].[COLUMNS] isc ON isc.[COLUMN_NAME] = c.[name] AND isc.[TABLE_NAME] = t.[name] AND isc.[TABLE_SCHEMA] = s.[name]" & vbCrLf &
                     "INNER JOIN [#TableNames] tn ON t.[name] COLLATE SQL_Latin1_General_CP1_CI_AS = tn.[Name] COLLATE SQL_Latin1_General_CP1_CI_AS" & vbCrLf &
                     "WHERE s.[name] = 'dbo'" & vbCrLf &
                     "AND isc.[DATA_TYPE] IN ('binary', 'char', 'nchar', 'nvarchar', 'varbinary', 'varchar')" & vbCrLf &
                     "AND isc.[CHARACTER_MAXIMUM_LENGTH] <> -1"

                Using scmd As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                    Using sdr As SqlDataReader = scmd.ExecuteReader
                        Try

                            While sdr.Read
                                ' Add throws on a repeated key; each dbo table and column pair is
                                ' returned once, because column names are unique within a table.
                                dicField.Add(New TableFieldKey(sdr.GetString(0), sdr.GetString(1)), sdr.GetInt32(2))
                            End While

                        Finally
                            sdr.Close()
                        End Try
                    End Using
                End Using

            Finally

                ' The table is dropped explicitly so a later call on the same session can create
                ' #TableNames again.
                strSQL = "DROP TABLE [#TableNames]"
                Using scmd As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
                    scmd.ExecuteNonQuery()
                End Using

            End Try

            ' A lookup is returned rather than the dictionary, because a missing key then gives an
            ' empty sequence instead of throwing.
            Return dicField.ToLookup(Function(x) x.Key, Function(x) x.Value)
        End Function


        ''' <summary>
        ''' This enum holds the accepted "ediname" values; the task parameter must match a member
        ''' name, in any case.
        ''' </summary>
        Public Enum EDIName
            ''' <summary>
            ''' NONE means no valid name was given; it is left out of the list of accepted names and
            ''' runs no export.
            ''' </summary>
            NONE
            NAV
            MYOBEXO
        End Enum

    End Class
End Namespace
