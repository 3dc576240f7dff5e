' Produces one order's invoice, or an adjustment note for a credit order, as a PDF using Crystal
' Reports. ExportInvoicePDF reads settings through the shared connection, updates the order data
' in the database, and loads the report template. It then enriches each row of the order report
' dataset with product, carton, date, species and delivery data before binding it. Next it writes
' extra values into named text objects, formula fields and parameters, and exports the result to
' the given path. The three private setters swallow every exception, so a template that lacks a
' named object is left unchanged; the ReportDocument is closed and disposed in every case, and
' export errors are logged and rethrown.
Option Compare Text

Imports System.IO

Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.SqlClient
Imports Valtatia.Logging

Namespace SMSWinForm

    Public Class clsSMSReporting

        ''' <summary>
        ''' Number of decimal places for line totals. It is used both when rounding the
        ''' ItemTotalPrice values and when formatting the ItemTotalPrice1 field, so the data and the
        ''' display stay in step.
        ''' </summary>
        Private Shared m_intLineTotalRoundingDecimalPlaces As Integer = 2

        ''' <summary>
        ''' Looks the object up by name and casts it to TextObject. A missing name, or an object of
        ''' another kind, raises an exception that is discarded. A Nothing value is written as an
        ''' empty string, and numeric arguments from callers are converted to text by VB.
        ''' </summary>
        Private Shared Sub SetReportTextObject(ByVal crReportDocument As ReportDocument, ByVal strReportObjectName As String, ByVal strReportObjectValue As String)
            Try
                Dim objText As TextObject

                objText = crReportDocument.ReportDefinition.ReportObjects.Item(strReportObjectName)

                If Not objText Is Nothing Then
                    objText.Text = If(strReportObjectValue, "")
                End If

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Appends one discrete value to the parameter's current values and reapplies them; any
        ''' failure, such as an unknown parameter name, is ignored.
        ''' </summary>
        Private Shared Sub SetReportParamValue(ByRef crReportDocument As ReportDocument, ByVal strReportParamName As String, ByVal objReportParamValue As Object)
            Try
                Dim crParamDefinitions As ParameterFieldDefinitions = crReportDocument.DataDefinition.ParameterFields
                Dim crParamDiscreteValue As New ParameterDiscreteValue
                Dim crParamDefinition As ParameterFieldDefinition = crParamDefinitions.Item(strReportParamName)
                crParamDiscreteValue.Value = objReportParamValue
                Dim crParamValue As ParameterValues = crParamDefinition.CurrentValues
                crParamValue.Add(crParamDiscreteValue)
                crParamDefinition.ApplyCurrentValues(crParamValue)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the whole formula text, so the value must be valid Crystal formula syntax; an
        ''' unknown field name is ignored.
        ''' </summary>
        Private Shared Sub SetReportFomularValue(ByVal crReportDocument As ReportDocument, ByVal strReportFomularFieldName As String, ByVal strReportFomularFieldValue As String)
            Try
                Dim crFomularFields As FormulaFieldDefinitions = crReportDocument.DataDefinition.FormulaFields
                Dim fFormular As FormulaFieldDefinition = crFomularFields.Item(strReportFomularFieldName)
                If fFormular IsNot Nothing Then
                    fFormular.Text = strReportFomularFieldValue
                End If

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Requires sqlConn to be usable for all the setting and order lookups, and requires the
        ''' chosen report file to exist; otherwise the exception is logged and rethrown.
        ''' </summary>
        Public Shared Sub ExportInvoicePDF(ByVal sqlConn As SqlConnection, ByVal strInvoiceFilePath As String, ByVal lngOrderID As Long, ByVal intCompanyID As Integer)
            Dim rptDocument As New ReportDocument
            Dim diskOpts As DiskFileDestinationOptions

            Try
                Dim strOutputFile As String = ""
                Dim orderProduct As DataSet = New DataSet
                Dim reportFilePath As String = clsSMSConfig.GetValue(sqlConn, "ReportInvoiceName")

                Dim intCreditState As Boolean = False
                Dim allowCreditNoteOnInvoice As String = clsSMSConfig.GetValue(sqlConn, "EnableCreditNoteOnInvoice", "FALSE")
                Dim rptCompanyInvoice As String = clsSMSxCompanyInvoice.GetValue(sqlConn, intCompanyID)
                Dim bAttachStatementToInv As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(sqlConn, "EnableAttacheStatementSync", "FALSE"), False)
                Dim strInvCustomTextLbl As String = ""
                Dim strInvRemCtnCountOrderNote As String = ""
                Dim strInvDisplayHooksCount As String = ""
                Dim strInvShowBatch As String
                Dim strInvShowExpDate As String


                '01
                strInvCustomTextLbl = clsSMSConfig.GetValue(sqlConn, "DefaultCompanyCustomText1Label")
                '02
                strInvRemCtnCountOrderNote = clsSMSConfig.GetValue(sqlConn, "RemoveCartonCountFromOrderNote", "FALSE")
                '03
                strInvDisplayHooksCount = clsSMSConfig.GetValue(sqlConn, "InvoiceEnableHookCount", "FALSE")
                '04
                strInvShowBatch = Trim(clsSMSConfig.GetValue(sqlConn, "InvoiceShowBatch", "FALSE"))
                '05
                strInvShowExpDate = Trim(clsSMSConfig.GetValue(sqlConn, "InvoiceShowExpDate", "FALSE"))

                ' A company-specific report path, when one is configured, takes precedence over
                ' the ReportInvoiceName setting.
                If Not String.IsNullOrEmpty(rptCompanyInvoice) Then reportFilePath = rptCompanyInvoice
                Log.LogInfo("Report File Path " + reportFilePath)
                If Not File.Exists(reportFilePath) Then
                    Throw New Exception("Can not find report file." & ControlChars.CrLf _
                        & reportFilePath)
                End If 'File.Exists(reportFilePath) = False

                '01: Distinguish Invoice and Credit Note Printing
                ' get the order product information
                '-----------------
                'If there is any data entry issue where for example BuyNowPrice is blank, then it occurs issue as the column is expected with data
                'Need to make sure there is no issue for data, especially numeric column not allow to be empty
                clsSMSOrdersDetails.SetItemReadyStatusNullToFalse(sqlConn, lngOrderID)
                'Calculate Discount
                clsSMSOrders.CalculateDiscount(sqlConn, lngOrderID)
                clsGeneralMethods.DeleteCrystalTempFiles()
                rptDocument.Load(reportFilePath)

                ' This is read after the null ready flags are fixed and the discount is
                ' calculated, so both the dataset and GetDiscount see the updated order.
                Dim orderReportdt As DataSet = clsSMSOrders.OrderReportDataSet(sqlConn, lngOrderID)
                ' The query result has no such column. It is added here, filled for each row below
                ' and bound to the report.
                orderReportdt.Tables(0).Columns.Add("ItemTotalPrice", GetType(Decimal))


                intCreditState = clsSMSOrders.CheckOrderCredit(sqlConn, lngOrderID)

                Dim decDiscount As Decimal = clsSMSOrders.GetDiscount(sqlConn, lngOrderID)

                Dim getProductData As DataSet
                Dim getCartonCount As DataSet
                Dim getDelivery As DataSet

                getProductData = clsSMSProduct.GetDataSet(sqlConn)
                getCartonCount = clsSMSOrdersDetails.GetDataSetCartonCount(sqlConn, lngOrderID)

                Dim strCreditString As String
                strCreditString = ""

                ' The credit note text is fetched once here. It is copied into each row's
                ' OrderNote only when the setting is TRUE in any letter case and the order is a
                ' credit.
                If UCase(allowCreditNoteOnInvoice) = "TRUE" Then
                    If intCreditState = True Then
                        strCreditString = clsSMSOrders.GetCreditNote(sqlConn, lngOrderID)
                    End If
                End If

                For Each row As DataRow In orderReportdt.Tables(0).Rows
                    ' A filter expression built from the row's ProductID. The first match supplies
                    ' the type and brand, so a line whose product is missing from the product
                    ' dataset causes an index error that ends the export.
                    Dim foundRows As DataRow() = getProductData.Tables(0).Select("ProductID = " & row.Item("ProductID"))

                    'CreditNote
                    If UCase(allowCreditNoteOnInvoice) = "TRUE" Then
                        If intCreditState = True Then
                            row.Item("OrderNote") = strCreditString
                        End If
                    End If

                    row.Item("ProductType") = foundRows(0).Item("ProductTypeOrder")
                    row.Item("ProductPackaging") = foundRows(0).Item("ProductBrandName")

                    Dim cartoncountData() As DataRow = getCartonCount.Tables(0).Select("ProductID = " & row.Item("ProductID"))

                    ' OrderHookCount is overwritten only when the InvoiceEnableHookCount setting
                    ' is FALSE. It takes the first carton-count row for the product, or 0 when
                    ' there is none.
                    If UCase(strInvDisplayHooksCount) = "FALSE" Then
                        If cartoncountData.Length < 1 Then
                            row.Item("OrderHookCount") = 0
                        Else
                            row.Item("OrderHookCount") = cartoncountData(0).Item("OrdersDetailCartonCount")
                        End If
                    End If

                    row.Item("CompanyRebate") = decDiscount
                    ' For a non-weight line with quantity 3 and unit price 2.5: FormatNumber(2.5,
                    ' 2) gives "2.50", 3 * 2.50 = 7.5, and 7.50 is stored. A weight-based line
                    ' uses the rounded OrderItemWeight in place of the quantity.
                    If Convert.ToBoolean(row.Item("OrderItemWeightBased")) Then

                        row.Item("ItemTotalPrice") = FormatNumber(Convert.ToDouble(clsAccountingFunctions.RoundCommon(sqlConn, row.Item("OrderItemWeight"))) * FormatNumber(row.Item("ItemUnitPrice"), 2), m_intLineTotalRoundingDecimalPlaces)
                    Else
                        row.Item("ItemTotalPrice") = FormatNumber(row.Item("OrderItemQuantity") * FormatNumber(row.Item("ItemUnitPrice"), 2), m_intLineTotalRoundingDecimalPlaces)
                    End If

                    ' DD MM YY Standard
                    If String.IsNullOrEmpty(strInvCustomTextLbl) Then
                        Dim blnRetVal As Boolean
                        Dim dtmFromPO As Date
                        Dim dtmToPO As Date
                        ' Runs only when DefaultCompanyCustomText1Label is empty. The value is
                        ' cleared before each call so that a name from an earlier row is not
                        ' reused if the call leaves it untouched; the dates are shown as dd/MM/yy,
                        ' or blanked when the lookup returns False.
                        strOutputFile = ""
                        blnRetVal = clsSMSOrdersDetails.GetAdditionalInfo(sqlConn, lngOrderID, row.Item("ProductID"), dtmFromPO, dtmToPO, strOutputFile)

                        If blnRetVal Then
                            row.Item("CompanyCustomText1") = Format(dtmFromPO, "dd/MM/yy")
                            row.Item("CompanyCustomText2") = Format(dtmToPO, "dd/MM/yy")
                        Else
                            row.Item("CompanyCustomText1") = ""
                            row.Item("CompanyCustomText2") = ""

                        End If
                        row.Item("CompanyCustomText3") = strOutputFile
                    End If

                    ' Runs after the credit note substitution, so a credit note placed in
                    ' OrderNote also goes through the carton and hook removal.
                    If UCase(strInvRemCtnCountOrderNote) = "TRUE" Then
                        row.Item("OrderNote") = clsSMSOrders.RemoveCartonHookFromOrderNote(row.Item("OrderNote").ToString)
                    End If

                    ' DD MM YY Standard
                    row.Item("CompanyCustomText5") = clsSMSProduct.GetSpecie(sqlConn, row.Item("ProductID"))

                    ' Delivery rows are fetched again for every order line, and when there are
                    ' several, the last row's values remain. A blank delivery company name falls
                    ' back to the first and last name.
                    getDelivery = clsSMSOrdersDelivery.GetDataSet(sqlConn, New SqlParameter() {New SqlParameter("@OrderID", row.Item("OrderID"))})
                    For Each delRow As DataRow In getDelivery.Tables(0).Rows

                        If String.IsNullOrEmpty(delRow.Item("OrderDeliveryCompanyName").ToString) Then
                            row.Item("CompanyName") = delRow.Item("OrderDeliveryFirstName") & " " & delRow.Item("OrderDeliveryLastName")
                        Else
                            row.Item("CompanyName") = delRow.Item("OrderDeliveryCompanyName")
                        End If


                        ' The two address lines are joined and then trimmed, so an empty second
                        ' line leaves no extra space before the city.
                        row.Item("CompanyPostalAddress") = Trim(delRow.Item("OrderDeliveryAddress1") & " " & delRow.Item("OrderDeliveryAddress2")) & " " & delRow.Item("OrderDeliveryCity") & " " & delRow.Item("OrderDeliveryState") & " " & delRow.Item("OrderDeliveryPostcode")

                        row.Item("CompanyAddress") = Trim(delRow.Item("OrderDeliveryAddress1") & " " & delRow.Item("OrderDeliveryAddress2"))


                        row.Item("SuburbName") = delRow.Item("OrderDeliveryCity")
                        row.Item("StateName") = delRow.Item("OrderDeliveryState")
                        row.Item("SuburbPostcode") = delRow.Item("OrderDeliveryPostcode")
                    Next
                Next

                ' Binding happens only after every row has been edited, so the report shows the
                ' computed values.
                rptDocument.SetDataSource(orderReportdt) ' Bind records to report

                ' Use the PDF printer when it is installed
                Dim strPrinterName As String = "Microsoft Print to PDF"

                ' When that printer is not installed, the page size is detached from the printer's
                ' paper size instead.
                If clsGeneralMethods.IsPrinterExisting(strPrinterName) Then
                    rptDocument.PrintOptions.PrinterName = strPrinterName
                Else
                    rptDocument.PrintOptions.DissociatePageSizeAndPrinterPaperSize = True
                End If

                'If invoice is a credit, update the "Invoice No" with prefix "S"
                Dim strCreditUseCreditInvNoOnInvoice As String = clsSMSConfig.GetValue(sqlConn, "CreditUseCreditInvNoOnInvoice", "False")


                If strCreditUseCreditInvNoOnInvoice Is Nothing Then strCreditUseCreditInvNoOnInvoice = ""
                ' Both conditions are needed: the order is a credit, and the
                ' CreditUseCreditInvNoOnInvoice setting equals TRUE, ignoring letter case and
                ' surrounding spaces.
                If intCreditState = True AndAlso UCase(strCreditUseCreditInvNoOnInvoice).Trim() = "TRUE" Then


                    If orderReportdt.Tables(0).Rows.Count > 0 Then
                        ' Appending an empty string turns a DBNull CreditInvoiceNum into "". For
                        ' credit number 123, the InvoiceNo formula becomes formula = "S123".
                        Dim CreditinvoiceNo = CStr(orderReportdt.Tables(0).Rows(0)("CreditInvoiceNum") & "")
                        SetReportFomularValue(rptDocument, "InvoiceNo", "formula = ""S" & CreditinvoiceNo & """")

                    End If
                    ' The Barcode formula wraps the account ID in asterisks, so an ID of 42 prints
                    ' as *42*.
                    SetReportFomularValue(rptDocument, "Barcode", "formula = ""*"" & {OrdersDetails.OrderAccountID} & ""*""")
                End If

                ' update invoice footer
                Dim strReportFooterFormal As String = clsSMSConfig.GetValue(sqlConn, "ReportFooterFormal")
                If strReportFooterFormal Is Nothing Then strReportFooterFormal = ""

                ' When ReportInvoiceFooter is not configured, the ReportFooterFormal value is used
                ' instead.
                Dim strReportFooter As String = clsSMSConfig.GetValue(sqlConn, "ReportInvoiceFooter", strReportFooterFormal)
                If strReportFooter Is Nothing Then strReportFooter = ""

                ' do the replace due to crystal report doesnt support normal CR & LF
                strReportFooter = Replace(strReportFooter, "[CR][LF]", "' + Chr(10) + Chr(13) + '")

                ' The inserted text closes the current single-quoted literal, adds Chr(10) and
                ' Chr(13), and opens a new literal. A footer containing [CR][LF] therefore forms a
                ' valid formula only when it is written as a quoted Crystal string.
                SetReportFomularValue(rptDocument, "txtFooter", strReportFooter)

                '-----------------------------
                Dim strInvoicePromo As String = clsGeneralMethods.TranslateStringToCRFormula(clsSMSConfig.GetValue(sqlConn, "DefaultInvoiceComments", ""))
                If strInvoicePromo Is Nothing Then strInvoicePromo = ""

                SetReportFomularValue(rptDocument, "InvoicePromo", strInvoicePromo)


                '-----------------------------
                Dim intHooksPkg As Integer = 0
                Dim intFrshPkg As Integer = 0
                Dim intFrznPkg As Integer = 0
                Dim intPalletsNum As Integer = 0
                Dim decWgt As Decimal = 0
                ' Returns the carton count. The other counts and the weight are passed in as
                ' variables set to 0 and displayed afterwards, so they stay 0 unless the call
                ' writes to them.
                Dim intCtnsPkg As Integer = clsSMSOrders.GetCartonCount(sqlConn, lngOrderID, intHooksPkg, intFrshPkg, intFrznPkg, intPalletsNum, decWgt)

                SetReportTextObject(rptDocument, "txtCartonCount", intCtnsPkg)
                SetReportTextObject(rptDocument, "txtHookCount", intHooksPkg)
                SetReportTextObject(rptDocument, "txtFreshCount", intFrshPkg)
                SetReportTextObject(rptDocument, "txtFrozenCount", intFrznPkg)
                SetReportTextObject(rptDocument, "txtPalletCount", intPalletsNum)

                ' The weight is shown with two decimals, for example 12.5 as 12.50.
                SetReportTextObject(rptDocument, "txtTotalWgt", FormatNumber(decWgt, 2))

                Dim strLicensedComapanyABN = clsSMSConfig.GetValue(sqlConn, "LicensedCompanyABN")

                SetReportTextObject(rptDocument, "txtABN", strLicensedComapanyABN)

                Dim strCourier = clsSMSOrders.GetCourier(sqlConn, lngOrderID)
                SetReportTextObject(rptDocument, "txtCourier", strCourier)

                Dim strOrderPrefix As String = clsSMSConfig.GetValue(sqlConn, "InvoiceNoPrefix")
                If strOrderPrefix Is Nothing Then strOrderPrefix = ""
                SetReportTextObject(rptDocument, "txtOrderPrefix", strOrderPrefix)

                ' -- Ageing 
                Try
                    ' Statement balances appear only when EnableAttacheStatementSync parses as
                    ' true. The company code selects the statement records, only the first row is
                    ' used, and values are formatted as currency in the current culture. Any error
                    ' here is swallowed, so the invoice still exports.
                    If bAttachStatementToInv Then
                        Dim ds As DataSet
                        Dim strVal1 As String

                        strVal1 = clsSMSCompany.GetCode(sqlConn, intCompanyID)

                        ds = clsSMSaStatements.GetRecords(sqlConn, strVal1)
                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim dr As DataRow = ds.Tables(0).Rows(0)

                            'Crystal report
                            SetReportTextObject(rptDocument, "txtCurrent", FormatCurrency(dr("CurrentBal")))
                            SetReportTextObject(rptDocument, "txt7Days", FormatCurrency(dr("Period1Bal")))
                            SetReportTextObject(rptDocument, "txt14Days", FormatCurrency(dr("Period2Bal")))
                            SetReportTextObject(rptDocument, "txt21Days", FormatCurrency(dr("Period3Bal")))
                            SetReportTextObject(rptDocument, "txtOutstandingBal", FormatCurrency(dr("OutstandingBal")))
                            SetReportTextObject(rptDocument, "txtUnallocated", FormatCurrency(dr("UnallocBal")))
                        End If 'ds.Tables(0).Rows.Count > 0
                    End If 'bAttachStatementToInv = TRUE
                Catch ex2 As Exception
                End Try

                ' -- Pallet No
                Dim dsCountryInfo As DataSet = Nothing
                Try
                    dsCountryInfo = clsSMSOrdersInformation.GetDataSet(sqlConn, New SqlParameter() {New SqlParameter("@OrderID", lngOrderID)})

                    If dsCountryInfo.Tables(0).Rows.Count > 0 Then

                        Dim palletNum As Integer
                        Dim noOfSpace As Integer

                        If dsCountryInfo.Tables(0).Rows(0)("PalletNo") IsNot DBNull.Value Then
                            ' The number of spaces is half the pallet count rounded up: 5 pallets
                            ' give 5 \ 2 = 2, plus 1 for the remainder, so 3; 4 pallets give 2.
                            palletNum = CType(dsCountryInfo.Tables(0).Rows(0)("PalletNo"), Integer)

                            'Calculate number of space needed for pallet no
                            noOfSpace = palletNum \ 2

                            Dim intDiv As Integer = palletNum Mod 2
                            If intDiv > 0 Then
                                noOfSpace += 1
                            End If
                        Else
                            'Default to 0 if there is no palletno entered
                            palletNum = 0
                            noOfSpace = 0
                        End If
                        SetReportTextObject(rptDocument, "txtPalletNo", palletNum)
                        SetReportTextObject(rptDocument, "txtNoOfSpace", noOfSpace)


                        ' Appending "" turns a DBNull value into an empty string before it is
                        ' displayed; the next two fields do the same.
                        Dim strBookingNo As String = CType(dsCountryInfo.Tables(0).Rows(0)("BookingNo") & "", String)
                        SetReportTextObject(rptDocument, "txtBookingNo", strBookingNo)


                        Dim strHalalNo As String = CType(dsCountryInfo.Tables(0).Rows(0)("InterimHalalNo") & "", String)
                        SetReportTextObject(rptDocument, "txtHalalNo", strHalalNo)

                        Dim strMTCNo As String = CType(dsCountryInfo.Tables(0).Rows(0)("MTCNo") & "", String)
                        SetReportTextObject(rptDocument, "txtMTCNo", strMTCNo)

                    End If
                Catch ex2 As Exception
                Finally
                    ' Disposed in Finally so the dataset is released even when a column lookup
                    ' fails; errors in this block are swallowed.
                    If dsCountryInfo IsNot Nothing Then
                        dsCountryInfo.Dispose()
                    End If
                End Try

                Try

                    ' Credit orders get the Adjustment Note heading; all other orders keep Tax
                    ' Invoice.
                    Dim invoiceHeader As String = "Tax Invoice"
                    If intCreditState = True Then
                        invoiceHeader = "Adjustment Note"
                    End If

                    SetReportTextObject(rptDocument, "txtAdjustmentNote", invoiceHeader)

                Catch ex As Exception
                End Try

                Try
                    ' Set the decimal places of the price field according to the settings in global setting
                    Dim objFldLineTotal As FieldObject = rptDocument.ReportDefinition.ReportObjects.Item("ItemTotalPrice1")
                    ' With the value 2, the Case Else branch applies and rounds to hundredths;
                    ' only 4 selects ten-thousandths. A template without ItemTotalPrice1 is
                    ' skipped by the empty Catch.
                    objFldLineTotal.FieldFormat.NumericFormat.DecimalPlaces = m_intLineTotalRoundingDecimalPlaces
                    Select Case m_intLineTotalRoundingDecimalPlaces
                        Case 4 : objFldLineTotal.FieldFormat.NumericFormat.RoundingFormat = RoundingFormat.RoundToTenThousandth
                        Case Else : objFldLineTotal.FieldFormat.NumericFormat.RoundingFormat = RoundingFormat.RoundToHundredth
                    End Select
                Catch ex As Exception
                End Try


                ' The CSng conversion runs before SetReportParamValue's Try. A missing or
                ' non-numeric DefaultSaleTax therefore raises an error here and aborts the export
                ' through the outer Catch.
                SetReportParamValue(rptDocument, "sngTaxValue", CSng(clsSMSConfig.GetValue(sqlConn, "DefaultSaleTax")))
                SetReportParamValue(rptDocument, "strPrefix", strOrderPrefix)
                SetReportParamValue(rptDocument, "decDiscount", decDiscount)

                clsGeneralMethods.DeleteFile(strInvoiceFilePath, 3)

                ' Sets a disk-file destination at strInvoiceFilePath and PDF format before calling
                ' Export, which needs these options already set.
                With rptDocument.ExportOptions
                    diskOpts = New DiskFileDestinationOptions
                    diskOpts.DiskFileName = strInvoiceFilePath
                    .DestinationOptions = diskOpts
                    .ExportDestinationType = CrystalDecisions.[Shared].ExportDestinationType.DiskFile
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                    rptDocument.Export()
                End With

            Catch ex As Exception
                Log.LogInfo("Exporting Invoice Error " & ex.Message)
                Throw ex
            Finally
                ' Runs on both success and failure, so the loaded report is always closed and
                ' disposed.
                If rptDocument IsNot Nothing Then
                    rptDocument.Close()
                    rptDocument.Dispose()
                End If
            End Try
        End Sub


    End Class

End Namespace
