' Builds a fixed-width text export of one customer group's orders checked out over the previous
' seven days, appends it to a dated .prn file and emails that file as an attachment. RunTaskAsync
' reads the group ID and export folder from SMS configuration, selects the group's orders in that
' window and calls GetOrderIDEDIDataStringSMS once per order. That function emits an H header line
' followed by a D line for each item with a positive weight or quantity. The header's count, tax
' and ex-tax totals come from three helpers that re-run the same order query with the same
' positive-amount filter, so the header count matches the D lines. RoundCommon supplies
' half-away-from-zero rounding for those totals.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail

Imports PlantControlSystem.Service.DataContracts

Imports Valtatia.Logging

''' <summary>
''' The scheduler enters through RunTaskAsync, the IScheduledTask2 member; every other member here
''' is a helper reached from it.
''' </summary>
<ScheduledTask2("Email Export Group Sales EDI SMS")>
Public Class EmailExportGroupSalesEdiSms
    Implements IScheduledTask2

    ''' <summary>
    ''' Looks up the group's display name for the email subject; a missing row or a NULL name both
    ''' yield an empty string rather than an exception, so the subject is still built.
    ''' </summary>
    Private Function GetGroupNameSMS(ByVal psServices As PluginServices, ByVal lngGroupID As Long) As String

        Dim strSQL As String
        Dim objGroupName As Object

        strSQL = "SELECT GroupName FROM [Group] WHERE GroupID = @GroupID"
        objGroupName = ExecuteScalarSMS(psServices, strSQL, Param("@GroupID", SqlDbType.Int, lngGroupID))

        If objGroupName Is Nothing OrElse TypeOf objGroupName Is DBNull Then
            Return String.Empty
        Else
            Return CStr(objGroupName)
        End If

    End Function

    ''' <summary>
    ''' Returns the full text block for one order: one H line plus zero or more D lines, each ending
    ''' in vbNewLine. An order with no detail rows (or whose product, order or company row is
    ''' missing, since the joins are inner) returns an empty string, so the caller appends nothing
    ''' for it.
    ''' </summary>
    Public Function GetOrderIDEDIDataStringSMS(ByVal psServices As PluginServices, ByVal lngOrderID As Long) As String

        Dim drDataRow As DataRow
        Dim strOrderIDEDIDataString As String = ""

        Dim sqlQuery As String

        Dim strOrderItemEDIDataString As String
        Dim strOrdersDetailsEDIDataString As String = ""
        strOrderItemEDIDataString = ""

        Dim singOrderTaxValue As Single
        Dim singOrderExTaxValue As Single


        ' Selects one row per order item joined to its product, order and company; the header
        ' reads order-level columns from the first row, which repeat on every row because of the
        ' joins.
        sqlQuery = "SELECT OrdersDetails.OrderID, Company.CompanyName, Company.CompanyCustomText5, " _
                 & "OrdersDetails.OrderDetailsID, OrdersDetails.ProductID, Product.ProductPLUCode, " _
                 & "Product.ProductAccountingCode, Product.ProductEANBarcode, Product.ProductDescription, " _
                 & "OrdersDetails.OrderItemType, OrdersDetails.ItemUnitPrice, OrdersDetails.ItemQuantity, " _
                 & "Product.ProductTax, Product.SpecieCode, OrdersDetails.OrderItemWeightBased, " _
                 & "OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, Orders.OrderedDate, " _
                 & "Orders.OrderCheckoutDate, Orders.OrderHookCount, Orders.OrderCartonCount, " _
                 & "Orders.OrderAccountID " _
                 & "FROM OrdersDetails " _
                 & "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID " _
                 & "INNER JOIN Orders ON OrdersDetails.OrderID = Orders.OrderID " _
                 & "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID " _
                 & "WHERE (OrdersDetails.OrderID = @OrderID)"


        Using dtOrdersData = ExecuteDataTableSMS(psServices, sqlQuery, Param("@OrderID", SqlDbType.Int, lngOrderID))

            If dtOrdersData.Rows.Count = 0 Then
                Return strOrderIDEDIDataString
            End If

            ' Totals are computed up front by separate queries because the header line, written
            ' first, must carry them before any D line is built.
            singOrderTaxValue = GetOrderTaxAmountSMS(psServices, CDec(psServices.Config.DefaultSaleTax), lngOrderID)
            singOrderExTaxValue = GetOrderExTaxAmountSMS(psServices, lngOrderID)


            ' CStr throws on DBNull, so OrderID, CompanyCustomText5, CompanyName and
            ' OrderCheckoutDate must hold values. OrderID and CompanyCustomText5 are only padded,
            ' not cut, so a longer value pushes every later field right; CompanyName is padded
            ' then cut to exactly 30 characters. The last three fields are tax, ex-tax and their
            ' sum, each right-aligned in 14 characters with two decimals; for example tax 1.50 and
            ' ex-tax 15.00 give a total of 16.50.
            strOrderIDEDIDataString = "H" _
                                    & GetOrderItemCountSMS(psServices, lngOrderID).ToString.PadLeft(3, " "c) _
                                    & psServices.Config.InvoiceNoPrefix _
                                    & CStr(dtOrdersData.Rows(0)("OrderID")).PadRight(11, " "c) _
                                    & CStr(dtOrdersData.Rows(0)("CompanyCustomText5")).PadRight(7, " "c) _
                                    & Replace(CStr(dtOrdersData.Rows(0)("CompanyName")), " - ", " ").PadRight(30, " "c).Substring(0, 30) _
                                    & CDate(dtOrdersData.Rows(0)("OrderCheckoutDate")).ToString("dd/MM/yyyy").PadRight(10, " "c) _
                                    & Format(singOrderTaxValue, "0.00").PadLeft(14, " "c) _
                                    & Format(singOrderExTaxValue, "0.00").PadLeft(14, " "c) _
                                    & Format(singOrderTaxValue + singOrderExTaxValue, "0.00").PadLeft(14, " "c) _
                                    & vbNewLine


            ' Each row is filtered the same way as in GetOrderItemCountSMS: weight-based items
            ' need a positive weight, other items a positive quantity; a row failing its test
            ' leaves strOrderItemEDIDataString empty, so nothing is appended for it.
            For Each drDataRow In dtOrdersData.Rows

                ' Reset per row so a skipped item does not re-append the previous item's line.
                strOrderItemEDIDataString = ""

                If CBool(drDataRow("OrderItemWeightBased")) Then
                    If drDataRow("OrderItemWeight") > 0 Then

                        Dim singOrderItemValue As Single

                        If CBool(drDataRow("ProductTax")) Then
                            Dim OrderItemValue As Object

                            ' The line's tax is amount times DefaultSaleTax, e.g. weight 2 at unit
                            ' price 5.00 with a rate of 0.1 gives 1.00; unlike the header totals
                            ' it is not passed through RoundCommon, so only Format rounds the
                            ' printed figure.
                            OrderItemValue = drDataRow("OrderItemWeight") * drDataRow("ItemUnitPrice") * psServices.Config.DefaultSaleTax
                            singOrderItemValue = CSng(OrderItemValue)
                        Else
                            singOrderItemValue = 0
                        End If

                        ' D line layout: PLU code cut or padded to 8, weight in 8, unit price in
                        ' 10, tax in 10, tax-inclusive line value in 10, description cut or padded
                        ' to 30.
                        strOrderItemEDIDataString = "D" _
                                                  & CStr(drDataRow("ProductPLUCode")).PadRight(8, " "c).Substring(0, 8) _
                                                  & Format(drDataRow("OrderItemWeight"), "0.00").PadLeft(8, " "c) _
                                                  & Format(drDataRow("ItemUnitPrice"), "0.00").PadLeft(10, " "c) _
                                                  & Format(singOrderItemValue, "0.00").PadLeft(10, " "c) _
                                                  & Format(drDataRow("OrderItemWeight") * drDataRow("ItemUnitPrice") + singOrderItemValue, "0.00").PadLeft(10, " "c) _
                                                  & CStr(drDataRow("ProductDescription")).PadRight(30, " "c).Substring(0, 30) _
                                                  & vbNewLine
                    End If

                Else

                    ' Non-weight items use OrderItemQuantity in place of the weight; the layout is
                    ' otherwise identical to the weight-based branch.
                    If drDataRow("OrderItemQuantity") > 0 Then

                        Dim singOrderItemValue As Single

                        If CBool(drDataRow("ProductTax")) Then
                            Dim OrderItemValue As Object

                            OrderItemValue = drDataRow("OrderItemQuantity") * drDataRow("ItemUnitPrice") * psServices.Config.DefaultSaleTax
                            singOrderItemValue = CSng(OrderItemValue)

                        Else
                            singOrderItemValue = 0
                        End If

                        strOrderItemEDIDataString = "D" _
                                                  & CStr(drDataRow("ProductPLUCode")).PadRight(8, " "c).Substring(0, 8) _
                                                  & Format(drDataRow("OrderItemQuantity"), "0.00").PadLeft(8, " "c) _
                                                  & Format(drDataRow("ItemUnitPrice"), "0.00").PadLeft(10, " "c) _
                                                  & Format(singOrderItemValue, "0.00").PadLeft(10, " "c) _
                                                  & Format(drDataRow("OrderItemQuantity") * drDataRow("ItemUnitPrice") + singOrderItemValue, "0.00").PadLeft(10, " "c) _
                                                  & CStr(drDataRow("ProductDescription")).PadRight(30, " "c).Substring(0, 30) _
                                                  & vbNewLine

                    End If

                End If

                strOrdersDetailsEDIDataString = strOrdersDetailsEDIDataString & strOrderItemEDIDataString

            Next

            ' Header and details are concatenated only after the loop, so the H line always comes
            ' first.
            Return strOrderIDEDIDataString & strOrdersDetailsEDIDataString

        End Using

    End Function

    ''' <summary>
    ''' Sums the tax over the order's counted items, rounding each item's tax to two places before
    ''' adding; items whose product is not taxed add nothing. The rate arrives as a Decimal so the
    ''' product is evaluated before RoundCommon receives it.
    ''' </summary>
    Private Function GetOrderTaxAmountSMS(ByVal psServices As PluginServices, ByVal decDefaultSalesTax As Decimal, ByVal lngOrderID As Long) As Single

        Dim drDataRow As DataRow
        Dim singOrderTaxValue As Single
        Dim sqlQuery As String

        sqlQuery = "SELECT OrdersDetails.OrderID, Company.CompanyName, Company.CompanyCustomText5, " _
                 & "OrdersDetails.OrderDetailsID, OrdersDetails.ProductID, Product.ProductPLUCode, " _
                 & "Product.ProductAccountingCode, Product.ProductEANBarcode, Product.ProductDescription, " _
                 & "OrdersDetails.OrderItemType, OrdersDetails.ItemUnitPrice, OrdersDetails.ItemQuantity, " _
                 & "Product.ProductTax, Product.SpecieCode, OrdersDetails.OrderItemWeightBased, " _
                 & "OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, Orders.OrderedDate, " _
                 & "Orders.OrderCheckoutDate, Orders.OrderHookCount, Orders.OrderCartonCount, " _
                 & "Orders.OrderAccountID " _
                 & "FROM OrdersDetails " _
                 & "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID " _
                 & "INNER JOIN Orders ON OrdersDetails.OrderID = Orders.OrderID " _
                 & "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID " _
                 & "WHERE (OrdersDetails.OrderID = @OrderID)"


        Using dtOrdersData = ExecuteDataTableSMS(psServices, sqlQuery, Param("@OrderID", SqlDbType.Int, lngOrderID))

            For Each drDataRow In dtOrdersData.Rows
                If CBool(drDataRow("OrderItemWeightBased")) Then
                    If drDataRow("OrderItemWeight") > 0 Then
                        If CBool(drDataRow("ProductTax")) Then
                            ' Per-item rounding, e.g. 3.333 at rate 0.1 gives 0.3333, rounded to
                            ' 0.33 before summing; the running total is a Single, so it is
                            ' accumulated in binary floating point.
                            singOrderTaxValue = singOrderTaxValue + CSng(RoundCommon(drDataRow("ItemUnitPrice") * drDataRow("OrderItemWeight") * decDefaultSalesTax, 2))
                        End If
                    End If
                Else
                    If drDataRow("OrderItemQuantity") > 0 Then
                        If CBool(drDataRow("ProductTax")) Then
                            singOrderTaxValue = singOrderTaxValue + CSng(RoundCommon(drDataRow("ItemUnitPrice") * drDataRow("OrderItemQuantity") * decDefaultSalesTax, 2))
                        End If
                    End If
                End If
            Next

        End Using

        Return singOrderTaxValue

    End Function

    ''' <summary>
    ''' Sums unit price times weight or quantity over the same counted items, each term rounded to
    ''' two places, regardless of whether the product is taxed.
    ''' </summary>
    Private Function GetOrderExTaxAmountSMS(ByVal psServices As PluginServices, ByVal lngOrderID As Long) As Single

        Dim drDataRow As DataRow
        Dim singOrderExTaxAmount As Single
        Dim sqlQuery As String

        sqlQuery = "SELECT OrdersDetails.OrderID, Company.CompanyName, Company.CompanyCustomText5, " _
                 & "OrdersDetails.OrderDetailsID, OrdersDetails.ProductID, Product.ProductPLUCode, " _
                 & "Product.ProductAccountingCode, Product.ProductEANBarcode, Product.ProductDescription, " _
                 & "OrdersDetails.OrderItemType, OrdersDetails.ItemUnitPrice, OrdersDetails.ItemQuantity, " _
                 & "Product.ProductTax, Product.SpecieCode, OrdersDetails.OrderItemWeightBased, " _
                 & "OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, Orders.OrderedDate, " _
                 & "Orders.OrderCheckoutDate, Orders.OrderHookCount, Orders.OrderCartonCount, " _
                 & "Orders.OrderAccountID " _
                 & "FROM OrdersDetails " _
                 & "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID " _
                 & "INNER JOIN Orders ON OrdersDetails.OrderID = Orders.OrderID " _
                 & "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID " _
                 & "WHERE (OrdersDetails.OrderID = @OrderID)"

        Using dtOrdersData = ExecuteDataTableSMS(psServices, sqlQuery, Param("@OrderID", SqlDbType.Int, lngOrderID))

            For Each drDataRow In dtOrdersData.Rows
                If CBool(drDataRow("OrderItemWeightBased")) Then
                    If drDataRow("OrderItemWeight") > 0 Then
                        singOrderExTaxAmount = singOrderExTaxAmount + CSng(RoundCommon(drDataRow("ItemUnitPrice") * drDataRow("OrderItemWeight"), 2))
                    End If
                Else
                    If drDataRow("OrderItemQuantity") > 0 Then
                        singOrderExTaxAmount = singOrderExTaxAmount + CSng(RoundCommon(drDataRow("ItemUnitPrice") * drDataRow("OrderItemQuantity"), 2))
                    End If
                End If
            Next

        End Using

        Return singOrderExTaxAmount

    End Function

    ''' <summary>
    ''' Counts the items that will get a D line, using the identical weight-or-quantity positivity
    ''' test, so the header's three-character count equals the number of D lines that follow.
    ''' </summary>
    Private Function GetOrderItemCountSMS(ByVal psServices As PluginServices, ByVal lngOrderID As Long) As Integer

        Dim drDataRow As DataRow
        Dim intOrderItemCount As Integer
        Dim sqlQuery As String

        sqlQuery = "SELECT OrdersDetails.OrderID, Company.CompanyName, Company.CompanyCustomText5, " _
                 & "OrdersDetails.OrderDetailsID, OrdersDetails.ProductID, Product.ProductPLUCode, " _
                 & "Product.ProductAccountingCode, Product.ProductEANBarcode, Product.ProductDescription, " _
                 & "OrdersDetails.OrderItemType, OrdersDetails.ItemUnitPrice, OrdersDetails.ItemQuantity, " _
                 & "Product.ProductTax, Product.SpecieCode, OrdersDetails.OrderItemWeightBased, " _
                 & "OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemWeight, Orders.OrderedDate, " _
                 & "Orders.OrderCheckoutDate, Orders.OrderHookCount, Orders.OrderCartonCount, " _
                 & "Orders.OrderAccountID " _
                 & "FROM OrdersDetails " _
                 & "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID " _
                 & "INNER JOIN Orders ON OrdersDetails.OrderID = Orders.OrderID " _
                 & "INNER JOIN Company ON Orders.CompanyID = Company.CompanyID " _
                 & "WHERE (OrdersDetails.OrderID = @OrderID)"

        Using dtOrdersData = ExecuteDataTableSMS(psServices, sqlQuery, Param("@OrderID", SqlDbType.Int, lngOrderID))

            For Each drDataRow In dtOrdersData.Rows
                If CBool(drDataRow("OrderItemWeightBased")) Then
                    If drDataRow("OrderItemWeight") > 0 Then
                        intOrderItemCount = intOrderItemCount + 1
                    End If
                Else
                    If drDataRow("OrderItemQuantity") > 0 Then
                        intOrderItemCount = intOrderItemCount + 1
                    End If
                End If
            Next
        End Using

        Return intOrderItemCount

    End Function

    ''' <summary>
    ''' Rounds to the given number of decimals with halves moving away from zero, by rounding the
    ''' absolute value and restoring the sign. For 2.345 and 2 digits: 234.5 + 0.5 = 235, floor 235,
    ''' result 2.35; for -2.345 the sign is -1, the magnitude again becomes 235, result -2.35. Zero
    ''' gives a sign of 0 and so returns 0.
    ''' </summary>
    Private Function RoundCommon(ByVal val As Decimal, ByVal digits As Integer) As Decimal
        Dim Sign As Integer = Math.Sign(val)
        ' Math.Pow works in Double; CDec brings the factor back to Decimal so the remaining
        ' arithmetic stays in Decimal.
        Dim factor As Decimal = CDec(Math.Pow(10, digits))
        Dim tmp As Decimal = Math.Floor(Math.Abs(val) * factor + 0.5D)
        Return CDec(Sign * tmp / factor)
    End Function

    ''' <summary>
    ''' Appends rather than overwrites, so a second run on the same trigger day adds its data after
    ''' the first run's text in the same file; FileShare.Read lets other readers open the file while
    ''' it is being written.
    ''' </summary>
    Private Sub WriteToTextFilePath(ByVal strExportFileNamePath As String, ByVal strExportData As String)

        ' FileMode.Append creates the file when it does not exist, so an empty export still
        ' produces a file for the attachment.
        Using fsExportTextFile As New FileStream(strExportFileNamePath, FileMode.Append, FileAccess.Write, FileShare.Read)
            Using swExportTextFile As New StreamWriter(fsExportTextFile)

                swExportTextFile.Write(strExportData)
                swExportTextFile.Flush()

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Runs in order: gather data, write the file, then email it; the attachment at the end reads
    ''' the file written just before, so that order must be kept.
    ''' </summary>
    Public Async Function RunTaskAsync(ByVal dTriggerTimestamp As Date, ByVal dicParameters As Generic.Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As Threading.Tasks.Task Implements IScheduledTask2.RunTaskAsync

        Dim psServices As New PluginServices(pspServiceProvider)
        Dim strDataQuery As String
        Dim strOrderIDDataQueryString As String

        Dim drGroupSales As DataRow

        Dim strExportFileNamePath As String
        Dim strExportData As String

        Dim lngEDIGroupID As Long
        Dim msgEmail As MailMessage

        Dim dtmStartDate As Date
        Dim dtmEndDate As Date

        Log.LogDebug("Using date/time: " & dTriggerTimestamp.ToString("yyyy/MM/dd HH:mm:ss"))

        strExportData = ""

        ' CLng throws if the configured group ID is missing or not numeric, which stops the task
        ' before any file is written.
        lngEDIGroupID = CLng(psServices.ConfigService.SmsConfigValue("DefaultEDIExportSMSGroupID"))

        ' The window is the seven whole days ending yesterday: the query below drops the time
        ' parts and uses an exclusive end of midnight on the trigger day. A trigger at day D,
        ' 08:00 selects checkouts from day D-7, 00:00 up to but not including day D, 00:00.
        dtmStartDate = DateAdd(DateInterval.Day, -7, dTriggerTimestamp)
        dtmEndDate = DateAdd(DateInterval.Day, -1, dTriggerTimestamp)
        ' The configured path is joined directly to the file name, so it must already end with a
        ' directory separator; the name is DA plus the trigger date as ddMMyy plus .prn.
        strExportFileNamePath = psServices.ConfigService.SmsConfigValue("InvoiceExportPath") _
                              & "DA" _
                              & dTriggerTimestamp.ToString("ddMMyy") _
                              & ".prn"

        ' Returns one row per order of every company in the group within the window; only OrderID
        ' is read from it.
        strDataQuery = "SELECT dbo.Company.CompanyID, dbo.Company.CompanyName, Company.CompanyCustomText5, dbo.Orders.OrderID, dbo.Orders.OrderedDate, dbo.Orders.OrderCheckoutDate, dbo.[Group].GroupID " _
                     & "FROM dbo.Company INNER JOIN dbo.[Group] ON dbo.Company.GroupID = dbo.[Group].GroupID INNER JOIN dbo.Orders ON dbo.Company.CompanyID = dbo.Orders.CompanyID " _
                     & "WHERE (dbo.[Group].GroupID = @GroupID) AND (dbo.Orders.OrderCheckoutDate >= @StartDate AND dbo.Orders.OrderCheckoutDate < @EndDate)"

        Using dtGroupSales = ExecuteDataTableSMS(psServices, strDataQuery,
                                                  Param("@GroupID", SqlDbType.Int, lngEDIGroupID),
                                                  Param("@StartDate", SqlDbType.DateTime, dtmStartDate.Date),
                                                  Param("@EndDate", SqlDbType.DateTime, dtmEndDate.Date.AddDays(1)))

            For Each drGroupSales In dtGroupSales.Rows

                ' Orders with no qualifying detail rows contribute an empty string, so the export
                ' can end up empty while the file and email are still produced.
                strOrderIDDataQueryString = GetOrderIDEDIDataStringSMS(psServices, CLng(drGroupSales("OrderID")))
                strExportData = strExportData & strOrderIDDataQueryString

            Next

        End Using

        ' The file is written before the message is built so the attachment can be created from
        ' the path.
        WriteToTextFilePath(strExportFileNamePath, strExportData)


        msgEmail = New System.Net.Mail.MailMessage

        ' DefaultEmailEDITo is passed to MailAddressCollection.Add, which accepts a single address
        ' or a comma-separated list.
        msgEmail.To.Add(psServices.Config.DefaultEmailEDITo)
        ' The subject dates show only the day part of the window bounds, e.g. D-7 to D-1, matching
        ' the days actually selected.
        msgEmail.Subject = psServices.Config.LicensedCompany _
                         & " SMS E-Invoice Export for " _
                         & GetGroupNameSMS(psServices, lngEDIGroupID) _
                         & " " _
                         & dtmStartDate.ToString("dd-MM-yyyy") _
                         & " To " _
                         & dtmEndDate.ToString("dd-MM-yyyy")


        msgEmail.Body = "This is an Automated Email, Please do not reply for correspondence." & vbNewLine & vbNewLine _
                      & "Please see attached file for your reference." & vbNewLine & vbNewLine

        ' Attachment is constructed from the file path, so it sends the whole file on disk,
        ' including anything earlier runs on the same day appended.
        msgEmail.Attachments.Add(New Attachment(strExportFileNamePath))


        Await psServices.EmailService.Send(msgEmail)

    End Function

End Class
