' Imports supplier order files for the RALVEVO site. Each file in a configured folder is parsed by
' cXMLProcessor into a DataSet and matched to a company. It is then written inside one SQL
' transaction as an order header, order lines, required-product lines and a stored copy of the raw
' file. CoupaRALVEVOImport reads the folder settings and hands each file to Coupa_Process_Orders,
' moving it to the processed folder when True comes back. Problems are gathered as text in
' strErrMess. When the CoupaEmailLog setting is on, any gathered text rolls the transaction back,
' and CoupaErrorHandle emails the text and moves the file to the error folder. Option Compare Text
' makes every = string comparison here case-insensitive, including the site and company-group
' checks.
Option Compare Text

Imports Valtatia.Logging
Imports Valtatia.Plugins.SMSWinForm

Public Class clsCoupa

    ''' <summary>
    ''' Processes every file in the orders folder for site "RALVEVO". A file moves to the
    ''' processed folder only when processing returns True. Otherwise it stays in place and is
    ''' picked up again on the next run, unless the error handler has already moved it to the
    ''' error folder.
    ''' </summary>
    Public Shared Sub CoupaRALVEVOImport(strConnection As String)


        Dim strCoupaOrdersFolder As String = clsSMSConfig.GetValue(strConnection, "CoupaOrdersFolder")
        Dim strCoupaProcessedFolder As String = clsSMSConfig.GetValue(strConnection, "CoupaProcessedFolder")
        Dim strCoupaErrorFolder As String = clsSMSConfig.GetValue(strConnection, "CoupaErrorFolder")

        ' The setting is read as a string, defaulting to "1", and converted implicitly to Integer,
        ' so a non-numeric value throws here before any file is touched. This operator id becomes
        ' the login recorded on every order header.
        Dim intCoupaOperator As Integer = clsSMSConfig.GetValue(strConnection, "CoupaDefaultOperator", "1")

        Dim dir As New IO.DirectoryInfo(strCoupaOrdersFolder)
        ' GetFiles takes a snapshot of the folder and does not filter by extension. Files that
        ' arrive during the run wait for the next call, and every file present is handed to the
        ' processor.
        Dim strFile, strDestFile As String,
            fiArr As IO.FileInfo() = dir.GetFiles()

        'Process Orders
        For Each file As IO.FileInfo In fiArr
            ' The name is lowercased once and reused for both the source path and the processed
            ' name.
            strFile = LCase(file.Name)
            ' The timestamp prefix keeps repeated names apart in the processed folder. For
            ' example, "Order.xml" is moved as "yyMMddHHmmss_order.xml", with the current time
            ' filled in.
            strDestFile = IO.Path.Combine(strCoupaProcessedFolder, Format(Now, "yyMMddHHmmss") & "_" & strFile)
            strFile = IO.Path.Combine(strCoupaOrdersFolder, strFile)
            ' "CoupaOrdersURL" is the name of a config key that the processor reads, not the
            ' address itself. TableNames.BillTo selects the bill-to table, whose single row
            ' supplies the address id.
            If Coupa_Process_Orders(strConnection, intCoupaOperator, strFile, strCoupaErrorFolder, "RALVEVO", "CoupaOrdersURL", TableNames.BillTo) Then
                System.IO.File.Move(strFile, strDestFile)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns True only after the order transaction has committed. It returns False if the file
    ''' has no single bill-to row, the company group does not match, any error text was gathered
    ''' while email logging is on, or an exception was caught.
    ''' </summary>
    Private Shared Function Coupa_Process_Orders(strConnectionString As String,
                                      intCurrentLogin As Integer,
                                      strFilePath As String,
                                      strError_Folder As String,
                                      strSite As String,
                                      strCoupaOrdersUrl As String,
                                      tTableName As TableNames) As Boolean

        Dim blnReturn = False
        ' Declared outside the Try so the Catch block can still see whether email logging was
        ' switched on before the failure.
        Dim blnUseEmailLog As Boolean = False
        Dim strErrMess As String = ""

        Dim strCoupaDirectory As String = IO.Path.GetDirectoryName(strFilePath)
        Dim strFileName As String = IO.Path.GetFileName(strFilePath)
        ' The error copy keeps the original file name with no timestamp, so File.Move in
        ' CoupaErrorHandle throws if a file of that name is already in the error folder.
        Dim strErrorDestFilePath As String = IO.Path.Combine(strError_Folder, strFileName)


        Try

            Dim strCoupaURL As String = clsSMSConfig.GetValue(strConnectionString, strCoupaOrdersUrl, "")
            Dim strSenderDomain As String = clsSMSConfig.GetValue(strConnectionString, "CoupaOrdersDomain", "")
            Dim strSupplePDomain As String = clsSMSConfig.GetValue(strConnectionString, "CoupaOrdersSupplierID", "")
            Dim strSupplierPassword As String = clsSMSConfig.GetValue(strConnectionString, "CoupaOrdersKey", "")
            Dim strCustomAddressField As String = clsSMSConfig.GetValue(strConnectionString, "CoupaCustomAddressField", "")
            ' Any non-blank CoupaCustomAddressField switches both the company-type lookup and the
            ' company-id lookup to the custom-field variants.
            Dim blnHasCustomAddressField As Boolean = Not String.IsNullOrWhiteSpace(strCustomAddressField)
            Dim blnIgonreCompanyType As Boolean = clsSMSConfig.GetBooleanValue(strConnectionString, "CoupaIgnoreCompanyType", "FALSE")
            blnUseEmailLog = clsSMSConfig.GetBooleanValue(strConnectionString, "CoupaEmailLog", "FALSE")
            Dim blnUseCompanyPriceExceptions As Boolean = clsSMSConfig.GetBooleanValue(strConnectionString, "CoupaUseCompanyPriceExceptions", "FALSE")
            Dim blnUseDeliveryDate As Boolean = clsSMSConfig.GetBooleanValue(strConnectionString, "CoupaUseDeliveryDate", "FALSE")
            Dim blnUseCompanyOrderLocation As Boolean = clsSMSConfig.GetBooleanValue(strConnectionString, "CoupaUseCompanyOrderLocation", "FALSE")
            Dim blnUseDefaultDeliveryDate As Boolean = clsSMSConfig.GetBooleanValue(strConnectionString, "CoupaUseDefaultDeliveryDate", "TRUE")
            Dim blnUseShipVia As Boolean = clsSMSConfig.GetBooleanValue(strConnectionString, "CoupaUseShipVia", "FALSE")
            ' The default "..." is compared with the looked-up company type. Unless a real group
            ' is configured or CoupaIgnoreCompanyType is on, orders are then skipped.
            Dim strCoupaCompanyGroup As String = clsSMSConfig.GetValue(strConnectionString, "CoupaCompanyGroup", "...")

            ' The processor gets the orders folder and error folder alongside the sender and
            ' supplier credentials read above.
            Dim retCoupa As New cXMLProcessor(strCoupaURL, strCoupaDirectory, strError_Folder, strSenderDomain, strSupplePDomain, strSupplierPassword)


            Dim retSO As DataSet = retCoupa.RetrieveOrder(strFilePath, blnUseDefaultDeliveryDate)

            ' Only a DataSet with exactly one bill-to row is processed. With zero or several rows,
            ' nothing is written, no error text is gathered and False is returned, so the file
            ' stays in the orders folder and is retried on the next run.
            If retSO.Tables(tTableName).Rows.Count = 1 Then

                ' Trim removes padding from the address id before it is used to build the lookup
                ' patterns below.
                Dim strAddressID As String = Trim(retSO.Tables(tTableName).Rows(0).Item("AddressID"))

                ' For site "LANVAREL", ids are stored with an "R" prefix. For example, 123 is
                ' looked up as "R123".
                If strSite = "LANVAREL" Then strAddressID = "R" & strAddressID

                Using objSqlConnection As New System.Data.SqlClient.SqlConnection(strConnectionString)


                    objSqlConnection.Open()

                    ' UCase together with Option Compare Text makes "w" and "W" pick the same
                    ' branch.
                    Dim strDefaultApprove As String = UCase(clsSMSConfig.GetValue(objSqlConnection, "DefaultRequireApproval"))
                    Dim strOrderCode As String

                    ' Setting values "W" and "F" both mark the order with code "Coupa_approve".
                    ' Anything else, including an empty setting, gives "Coupa".
                    Select Case strDefaultApprove
                        Case "W"
                            strOrderCode = "Coupa_approve"
                        Case "F"
                            strOrderCode = "Coupa_approve"
                        Case Else
                            strOrderCode = "Coupa"
                    End Select

                    Dim strCompanyType As String
                    If blnHasCustomAddressField Then
                        ' The address id is passed with a leading "%", or "%-" in the other
                        ' branch. For example, 123 becomes "%-123".
                        strCompanyType = clsSMSCompany.GetCompanyTypeByCustom(objSqlConnection, strCustomAddressField, "%" & strAddressID)
                    Else
                        strCompanyType = clsSMSCompany.GetCompanyType(objSqlConnection, "%-" & strAddressID)
                    End If

                    ' Or evaluates both sides. A company whose type differs from the configured
                    ' group is skipped silently when the ignore flag is off: no order is written,
                    ' no error text is gathered and False is returned.
                    If strCoupaCompanyGroup = strCompanyType Or blnIgonreCompanyType Then

                        Dim iCompanyId As Integer
                        If blnHasCustomAddressField Then
                            iCompanyId = clsSMSCompany.GetIDByCustom(objSqlConnection, strCustomAddressField, "%" & strAddressID)
                        Else
                            ' The id lookup must use the same pattern as the type lookup above, so
                            ' that the company whose type passed the check is the one the order is
                            ' booked to.
                            iCompanyId = clsSMSCompany.GetIDByNameCoupa(objSqlConnection, "%-" & strAddressID)
                        End If

                        Dim intOrderLocationID As Integer = 0

                        If blnUseCompanyOrderLocation Then
                            Dim strOrderLocation As String = clsSMSCompany.GetCustomText4(objSqlConnection, iCompanyId)
                            intOrderLocationID = clsSMSOrdersLocation.GetID(objSqlConnection, strOrderLocation)
                            ' A negative result from the location lookup is clamped to 0, the same
                            ' value used when the setting is off.
                            If intOrderLocationID < 0 Then intOrderLocationID = 0
                        End If

                        Dim coFreightCompanyID As Object = Nothing
                        If blnUseShipVia Then
                            ' When ship-via is off, the freight company stays Nothing and is
                            ' passed as such to the header insert.
                            coFreightCompanyID = clsSMSCompany.GetFreightCompanyID(objSqlConnection, iCompanyId)
                        End If

                        ' The order number is the first column of the first row of table 2, the
                        ' OrderRequest table in TableNames. It is used both for the duplicate
                        ' check and as the order number on the header.
                        Dim strOrderNo As String = retSO.Tables(2).Rows(0).Item(0)

                        Dim strOrderDeliveryDate As String = ""
                        Dim dtOrderDeliveryDate As Date

                        Dim intOrderNo As Integer = 0

                        'Header Variables 
                        Dim intLogin As Integer = intCurrentLogin
                        Dim dtLoginTime As Date = Now
                        Dim strComments As String = ""
                        Dim blnApproved As Boolean = False
                        Dim blnComplete As Boolean = False
                        Dim blnFax As Boolean = False
                        Dim dtOrderDueFor As Date
                        Dim blnToShip As Boolean = False
                        Dim strDeliverToSuite As String = ""
                        Dim blnToClient As Boolean = False
                        Dim blnSeparateDelivery As Boolean = False
                        Dim blnToWarehouse As Boolean = False
                        Dim intShipperId As Integer = 0
                        Dim intPrintedBy As Integer = 0
                        Dim strShipInstruction As String = ""
                        Dim coOnHold As Object = Nothing
                        Dim dtDateTimePrinted As Date = Now
                        Dim blnPrintDone As Boolean = False
                        Dim blnToRamp As Boolean = False
                        Dim strSignature As String = ""
                        Dim strSuitID As String = ""
                        Dim coCourierID As Object = Nothing
                        Dim coDriverID As Object = Nothing
                        Dim coExchangeRate As Object = Nothing
                        Dim blnExcludeVATReports As Boolean = False
                        Dim coExchangeDate As Object = Nothing
                        Dim convAmount As Object = Nothing
                        Dim convTaxAmount As Object = Nothing
                        Dim convTotalAmount As Object = Nothing
                        Dim coPODueDate As Object = Nothing

                        'Detail Variables
                        Dim strProductCode As String
                        Dim intProductID As Integer
                        Dim strUnitType As String
                        Dim intUnitPrice As Decimal
                        Dim dcmConfQty As Decimal = 0.0
                        Dim dcmItemOrd As Decimal = 0.0
                        Dim blnRejectStatus As Boolean = False
                        Dim strReasonforRej As String = ""
                        Dim blnWeightBased As Boolean
                        Dim blnUpdated As Boolean = False
                        Dim strOldValues As String = ""
                        Dim intLineNo As Integer
                        Dim coAlternate As Decimal = 0
                        Dim coOriginal As Object = Nothing
                        Dim coAlternateInc As Object
                        Dim decCostPrice As Decimal

                        Dim strOrderLineNo As String = ""

                        ' Despite its name, strOrderLineNo holds the due-date text. LANVAREL takes
                        ' it from column 3 of the first item row. Other sites take it from column
                        ' 10 of the OrderRequest row, but only when that row has more than 10
                        ' columns.
                        If strSite = "LANVAREL" Then
                            If retSO.Tables(5).Rows.Count > 0 AndAlso retSO.Tables(5).Rows(0).ItemArray.Length > 3 Then
                                ' Mid keeps the first 10 characters, so a value shaped like
                                ' "yyyy-MM-ddTHH:mm:ss" is cut down to its "yyyy-MM-dd" part.
                                strOrderLineNo = Mid(retSO.Tables(5).Rows(0).Item(3).ToString, 1, 10)
                            End If
                        ElseIf retSO.Tables(2).Rows(0).ItemArray.Length > 10 Then
                            strOrderLineNo = Mid(retSO.Tables(2).Rows(0).Item(10).ToString, 1, 10)
                        End If

                        ' With no date in the file, the due date is pushed to the next Monday from
                        ' Friday (+3 days) or Saturday (+2), and to tomorrow on any other day,
                        ' Sunday included (+1). The Date is stored as text here and converted back
                        ' below.
                        If String.IsNullOrEmpty(strOrderLineNo) Then
                            Select Case DateAndTime.Now.DayOfWeek
                                Case DayOfWeek.Friday
                                    strOrderLineNo = Now.AddDays(3)
                                Case DayOfWeek.Saturday
                                    strOrderLineNo = Now.AddDays(2)
                                Case DayOfWeek.Sunday
                                    strOrderLineNo = Now.AddDays(1)
                                Case Else
                                    strOrderLineNo = Now.AddDays(1)
                            End Select
                        End If

                        ' An implicit string-to-Date conversion. Text that cannot be read as a
                        ' date throws and ends up in the Catch block.
                        dtOrderDueFor = strOrderLineNo

                        If blnUseDeliveryDate Then

                            If retSO.Tables(5).Rows.Count > 0 AndAlso retSO.Tables(5).Rows(0).ItemArray.Length > 3 Then
                                strOrderDeliveryDate = Mid(retSO.Tables(5).Rows(0).Item(3).ToString, 1, 10)
                            End If

                            ' A missing delivery date is recorded as an error but also falls back
                            ' to the due date. So with email logging off, the order still imports
                            ' using that fallback.
                            If String.IsNullOrEmpty(strOrderDeliveryDate) Then
                                strErrMess &= "Delivery Date not found in XML!" & vbNewLine
                                strOrderDeliveryDate = strOrderLineNo
                            End If

                            dtOrderDeliveryDate = strOrderDeliveryDate
                            ' When delivery dates are on, the delivery date also overrides the due
                            ' date calculated above.
                            dtOrderDueFor = strOrderDeliveryDate

                        End If

                        ' All order writes happen inside this transaction. The company, location
                        ' and freight lookups above run on the connection before it starts.
                        Using objTransaction As SqlClient.SqlTransaction = objSqlConnection.BeginTransaction("CoupaProcessing")
                            'Check duplication?
                            Dim coCoupaOrgID As Object = Nothing
                            Dim coCoupaOrgType As Object = Nothing

                            ' A duplicate only adds error text. Processing continues, so the
                            ' repeat order is rolled back only when email logging is on. With it
                            ' off, a second copy is committed.
                            If clsSMSOrders.GetDataRow(objSqlConnection, objTransaction, New SqlClient.SqlParameter("@OrderNo", strOrderNo)) IsNot Nothing Then
                                strErrMess &= String.Format("[Duplicate Order] Order No ({0}) already imported!", strOrderNo) & vbNewLine
                            End If

                            ' Each row of table 5 (ItemOut) is one order line. Column 0 is the
                            ' product code, 1 the line number, 2 the quantity, 4 the unit price
                            ' and 6 the unit type.
                            For Each cRow As DataRow In retSO.Tables(5).Rows

                                strProductCode = CType(cRow(0), String)
                                strUnitType = CType(cRow.Item(6), String)
                                dcmConfQty = CType(cRow.Item(2), Decimal)
                                intLineNo = CType(cRow.Item(1), Integer)

                                ' The header is inserted lazily on the first item row, so a file
                                ' with no item rows creates no header. The later required-product
                                ' and stored-file steps are then skipped as well.
                                If intOrderNo = 0 Then

                                    intOrderNo = clsSMSOrders.Insert(objSqlConnection, objTransaction, intLogin, dtLoginTime, strComments, blnApproved, blnComplete,
                                                                      dtOrderDueFor, blnFax, strOrderNo, blnToShip, iCompanyId, strDeliverToSuite,
                                                                      blnToClient, blnSeparateDelivery, blnToWarehouse, intShipperId, intPrintedBy, strShipInstruction,
                                                                      coOnHold, dtDateTimePrinted, blnPrintDone, intOrderLocationID, blnToRamp,
                                                                      strSignature, strSuitID, coCourierID, coDriverID, coFreightCompanyID,
                                                                      coExchangeRate, blnExcludeVATReports, coExchangeDate, convAmount, convTaxAmount, convTotalAmount,
                                                                      coPODueDate, strOrderCode, coCoupaOrgID, coCoupaOrgType)

                                    If blnUseDeliveryDate Then
                                        ' The delivery date is written by a separate update after
                                        ' the insert, because the header insert has no parameter
                                        ' for it.
                                        clsSMSOrders.Update(objSqlConnection, objTransaction, intOrderNo, New SqlClient.SqlParameter("@OrderDeliveryDate", dtOrderDeliveryDate))
                                    End If
                                End If

                                ' This also guards against an insert that returned 0 or less. In
                                ' that case the lines are skipped without adding error text.
                                If intOrderNo > 0 Then
                                    intProductID = CInt(clsSMSProduct.GetIDByPLU(objSqlConnection, objTransaction, strProductCode))

                                    If blnUseCompanyPriceExceptions Then
                                        ' With price exceptions on, the file's price is ignored
                                        ' and the company's system price is used. This lookup runs
                                        ' even when the product code was not found.
                                        intUnitPrice = clsSMSOrdersDetails.GetSellPricePrioritiseExcSpecial(objSqlConnection, objTransaction, iCompanyId, intProductID)
                                    Else
                                        intUnitPrice = CType(cRow.Item(4), Decimal)
                                    End If

                                    If intProductID > 0 Then
                                        blnWeightBased = clsSMSProduct.GetWeightBase(objSqlConnection, objTransaction, strProductCode)
                                        decCostPrice = clsSMSProduct.GetCost(objSqlConnection, objTransaction, intProductID)
                                        clsSMSOrdersDetails.Insert(objSqlConnection, objTransaction, intOrderNo, intProductID, strUnitType, intUnitPrice, dcmConfQty, dcmItemOrd, blnRejectStatus, strReasonforRej, blnWeightBased, blnUpdated, strOldValues, coAlternate, intLineNo, coOriginal, coAlternateInc, Nothing, decCostPrice)
                                    Else
                                        ' The unknown product's line is left out. The message
                                        ' blocks the import only when email logging is on.
                                        strErrMess &= String.Format("Product Code ({0}) Not Found in System", strProductCode) & vbNewLine
                                    End If
                                End If
                            Next

                            'Insert already configured Required Products
                            If intOrderNo > 0 Then
                            Log.LogInfo($"RALVEVO Coupa Import - Insert Required Products for CompanyID: {iCompanyId}")
                            ' Products flagged as required for this company are added to every
                            ' imported order, each with quantity 1 and its configured price.
                            Dim requireProducts As DataTable = clsSMSCompanyProduct.GetRequireProducts(objSqlConnection, objTransaction, iCompanyId)
                            Log.LogInfo($"RALVEVO Coupa Import - Insert Required Products Count: {requireProducts.Rows.Count}")
                            For Each itemRow As DataRow In requireProducts.Rows
                                intProductID = itemRow("ProductID")
                                strUnitType = itemRow("ProductTypeOrder")
                                intUnitPrice = itemRow("ProductPrice")
                                decCostPrice = clsSMSProduct.GetCost(objSqlConnection, objTransaction, intProductID)
                                blnWeightBased = itemRow("ProductWeightBased")
                                dcmConfQty = 1
                                intLineNo += 1
                                clsSMSOrdersDetails.Insert(objSqlConnection, objTransaction, intOrderNo, intProductID, strUnitType, intUnitPrice, dcmConfQty, dcmItemOrd, blnRejectStatus, strReasonforRej, blnWeightBased, blnUpdated, strOldValues, coAlternate, intLineNo, coOriginal, coAlternateInc, Nothing, decCostPrice)
                                Log.LogInfo($"RALVEVO Coupa Import - Insert Required Products for ProductID: {intProductID}")
                            Next

                            'Write Header Info
                            Dim strCoupaOrderText As String = My.Computer.FileSystem.ReadAllText(strFilePath)
                            ' The stored copy is linked to the new order number, and the Guid it
                            ' returns is used for the site-name update that follows.
                            Dim intCoupaOrderID As Guid = clsSMSCoupaOrders.Insert(objSqlConnection, objTransaction, intOrderNo, strCoupaOrderText, Now, False, Now)

                            'Update Order Site Name
                            clsSMSCoupaOrders.Update(objSqlConnection, objTransaction, intCoupaOrderID, New SqlClient.SqlParameter("@CoupaOrderSiteName", strSite))
                            End If

                            ' The gathered error text decides the outcome only when email logging
                            ' is on. With it off, every branch below commits, even if product,
                            ' date or duplicate messages were gathered.
                            If blnUseEmailLog Then
                                If String.IsNullOrWhiteSpace(strErrMess) Then
                                    objTransaction.Commit()
                                    blnReturn = True
                                    ' This runs after the commit. If the email throws, the
                                    ' error is logged and the order still counts as imported.
                                    Try
                                        CoupaSuccessEmailNotification(strConnectionString, strFileName)
                                    Catch ex As Exception
                                        Log.LogError("Coupa_Process_Orders-" & ex.ToString)
                                    End Try
                                Else
                                    objTransaction.Rollback()
                                    ' The rollback comes first, so the error email and the move to
                                    ' the error folder happen with nothing of this order left in
                                    ' the database. blnReturn stays False, so the caller does not
                                    ' move the file again.
                                    CoupaErrorHandle(strConnectionString, strErrMess, strFilePath, strErrorDestFilePath)
                                    blnReturn = False
                                End If
                            Else
                                objTransaction.Commit()
                                blnReturn = True
                            End If

                        End Using
                    End If

                    ' Reached only on the normal path. An exception leaves through the Using
                    ' blocks, whose disposal closes the connection and discards an uncommitted
                    ' transaction.
                    objSqlConnection.Close()
                End Using
            End If

        Catch ex As Exception

            ' With email logging on, the exception text is added to any messages already gathered,
            ' and the file goes to the error folder. With it off, the exception is only logged,
            ' and the file stays in the orders folder to be retried on the next run.
            If blnUseEmailLog Then
                strErrMess &= ex.ToString & vbNewLine
                CoupaErrorHandle(strConnectionString, strErrMess, strFilePath, strErrorDestFilePath)
                blnReturn = False
            Else
                Log.LogError("Coupa_Process_Orders-" & ex.ToString)
            End If

        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Opens its own connection so it does not depend on the caller's connection or transaction. It
    ''' puts the gathered error text into the configured failure template in place of
    ''' "[ErrorMessage]".
    ''' </summary>
    Private Shared Sub CoupaErrorEmailNotification(strConnectionString As String, strErrors As String)

        Using objSqlConnection As New System.Data.SqlClient.SqlConnection(strConnectionString)

            objSqlConnection.Open()

            Dim strSMTPServer As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPServer")
            Dim strSMTPPort As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPPort")
            Dim strSMTPEnableSSL As Boolean = clsSMSConfig.GetBooleanValue(objSqlConnection, "SMTPEnableSSL")
            Dim strSMTPEmailMethod As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPEmailMethod")
            Dim strSMTPUser As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPUser")
            ' The stored SMTP password is decrypted before use. Both email routines read and
            ' decrypt it the same way.
            Dim strSMTPPassword As String = mdlGeneralCryptography.DESDecryptString(clsSMSConfig.GetValue(objSqlConnection, "SMTPPassword"))
            Dim strSMTPEmailFrom As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPEmailFrom")
            Dim strSMTPEmailToCoupa As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPEmailToCoupa", "")
            Dim strSMTPEmailSubjectCoupa As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPEmailSubjectCoupaImportFailed", "")
            Dim strSMTPEmailBodyCoupa As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPEmailBodyCoupaImportFailed", "").Replace("[ErrorMessage]", strErrors)

            ' CType turns the port setting into an Integer, so a blank or non-numeric SMTPPort
            ' throws here. CoupaErrorHandle then catches it, which also stops the file move that
            ' follows there.
            clsGeneralMethods.SendEmail(strSMTPServer,
                                        CType(strSMTPPort, Integer),
                                        strSMTPEnableSSL,
                                        strSMTPUser,
                                        strSMTPPassword,
                                        strSMTPEmailFrom,
                                        strSMTPEmailToCoupa,
                                        strSMTPEmailSubjectCoupa,
                                        strSMTPEmailBodyCoupa,
                                        strSMTPEmailMethod,
                                        True,
                                        Nothing,
                                        "",
                                        "",
                                        "",
                                        "TRUE")

            objSqlConnection.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Same steps as the error notification, but it uses the success templates and puts the file
    ''' name in place of "[SuccessMessage]".
    ''' </summary>
    Private Shared Sub CoupaSuccessEmailNotification(strConnectionString As String, strMessage As String)

        Using objSqlConnection As New System.Data.SqlClient.SqlConnection(strConnectionString)

            objSqlConnection.Open()

            Dim strSMTPServer As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPServer")
            Dim strSMTPPort As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPPort")
            Dim strSMTPEnableSSL As Boolean = clsSMSConfig.GetBooleanValue(objSqlConnection, "SMTPEnableSSL")
            Dim strSMTPEmailMethod As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPEmailMethod")
            Dim strSMTPUser As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPUser")
            Dim strSMTPPassword As String = mdlGeneralCryptography.DESDecryptString(clsSMSConfig.GetValue(objSqlConnection, "SMTPPassword"))
            Dim strSMTPEmailFrom As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPEmailFrom")
            Dim strSMTPEmailToCoupa As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPEmailToCoupa", "")
            Dim strSMTPEmailSubjectCoupa As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPEmailSubjectCoupaImportSuccess", "")
            Dim strSMTPEmailBodyCoupa As String = clsSMSConfig.GetValue(objSqlConnection, "SMTPEmailBodyCoupaImportSuccess", "").Replace("[SuccessMessage]", strMessage)

            clsGeneralMethods.SendEmail(strSMTPServer,
                                        CType(strSMTPPort, Integer),
                                        strSMTPEnableSSL,
                                        strSMTPUser,
                                        strSMTPPassword,
                                        strSMTPEmailFrom,
                                        strSMTPEmailToCoupa,
                                        strSMTPEmailSubjectCoupa,
                                        strSMTPEmailBodyCoupa,
                                        strSMTPEmailMethod,
                                        True,
                                        Nothing,
                                        "",
                                        "",
                                        "",
                                        "TRUE")

            objSqlConnection.Close()
        End Using

    End Sub

    ''' <summary>
    ''' The email is sent before the move. If the email or the move throws, the exception is logged
    ''' and the file stays in the orders folder, so the next run picks it up again.
    ''' </summary>
    Private Shared Sub CoupaErrorHandle(strConnectionString As String, strError As String, strFilePath As String, strErrorPath As String)
        Try
            CoupaErrorEmailNotification(strConnectionString, strError)
            System.IO.File.Move(strFilePath, strErrorPath)
        Catch ex As Exception
            Log.LogError("Coupa_Process_Orders-" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Positions of the tables in the DataSet returned by RetrieveOrder. The code elsewhere indexes
    ''' tables 2 and 5 directly, which match OrderRequest and ItemOut, so the order of these values
    ''' must match what the processor builds.
    ''' </summary>
    Private Enum TableNames
        File = 0
        Header = 1
        OrderRequest = 2
        ShipTo = 3
        BillTo = 4
        ItemOut = 5
    End Enum

End Class
