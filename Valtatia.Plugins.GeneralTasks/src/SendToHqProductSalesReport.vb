' For the calendar day of the trigger time, finds every sales shift opened that day and
' recalculates each shift's per-payment-type differences in SalesShiftPayments. It then renders
' one Crystal PDF per shift, attaches every PDF to a single email, sends it and deletes the files.
' RunTaskAsync drives the loop and calls UpdateShiftDifference for each shift before filling the
' payments subreport, because that subreport reads the differences the update has just written.
' GetShiftPaymentTypeTotal and GetShiftChange supply the sums used both by that update and by the
' report fields.
Imports PlantControlSystem.Service.DataContracts
Imports PlantControlSystem.Service
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO
Imports Valtatia.Logging
Imports System.Net.Mail
Imports System.Data


<ScheduledTask2Attribute("Send To HQ Product Sales Report")> Public Class SendToHqProductSalesReport
    Implements IScheduledTask2

    ''' <summary>
    ''' Sets each payment row's difference to recorded amount plus sales taken for that payment type
    ''' minus counted amount. Example: cash payments of 500 and change of 20 give 480; with a
    ''' recorded amount of 100 and a counted amount of 570, the stored difference is 100 + 480 - 570
    ''' = 10.
    ''' </summary>
    Private Sub UpdateShiftDifference(psServices As PluginServices, lngShiftID As Long)
        Using cnPCS = New SqlClient.SqlConnection(psServices.DatabaseService.PcsConnectionString)
            cnPCS.Open()

            ' Zeroing first means that if the loop throws partway, rows not yet reached hold 0
            ' rather than a value from an earlier run.
            Database.ExecuteNonQuery(cnPCS, "UPDATE SalesShiftPayments SET fldSalesShiftPaymentDiffrence = 0 WHERE fldSalesShiftID = @fldSalesShiftID", Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID))

            Dim strSQl As String = "SELECT * FROM SalesShiftPayments WHERE fldSalesShiftID = @fldSalesShiftID"

            Using dt As DataTable = Database.ExecuteDataTable(cnPCS, strSQl, Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID))

                For Each drPayments As DataRow In dt.Rows
                    Dim sngSalesShiftPaymentDiffrence As Single
                    ' Change is the shift-wide money received minus grand totals, so it is taken
                    ' off the cash sum to give the cash actually kept.
                    If drPayments("fldPaymentID") = 1 Then 'cash so change also
                        sngSalesShiftPaymentDiffrence = GetShiftPaymentTypeTotal(psServices, lngShiftID, drPayments("fldPaymentID")) - GetShiftChange(psServices, lngShiftID)
                    Else
                        sngSalesShiftPaymentDiffrence = GetShiftPaymentTypeTotal(psServices, lngShiftID, drPayments("fldPaymentID"))
                    End If

                    ' Both columns are converted to Single, so a DBNull in either throws here.
                    Dim sngSalesShiftPaymentAmount As Single = drPayments("fldSalesShiftPaymentAmount")
                    Dim sngSalesShiftCountedAmount As Single = drPayments("fldSalesShiftCountedAmount")

                    strSQl = "UPDATE SalesShiftPayments SET fldSalesShiftPaymentDiffrence = @fldSalesShiftPaymentDiffrence WHERE fldSalesShiftID = @fldSalesShiftID AND fldPaymentID = @fldPaymentID"
                    ' The computed Single is sent as a Decimal parameter, keyed by shift and
                    ' payment ID so only this payment type's row changes.
                    Database.ExecuteNonQuery(cnPCS, strSQl, Database.Param("@fldSalesShiftPaymentDiffrence", SqlDbType.Decimal, sngSalesShiftPaymentAmount + sngSalesShiftPaymentDiffrence - sngSalesShiftCountedAmount), Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID), Database.Param("@fldPaymentID", SqlDbType.Int, drPayments("fldPaymentID")))

                Next
            End Using
            cnPCS.Close()

        End Using
    End Sub

    ''' <summary>
    ''' A payment ID of 0 sums the grand totals of all sales in the shift. Any other ID sums only
    ''' that type's SalesPayments lines, joined to SALES to filter by shift. SUM over no rows yields
    ''' DBNull, which is returned as 0.
    ''' </summary>
    Function GetShiftPaymentTypeTotal(psServices As PluginServices, lngShiftID As Long, intPaymentID As Integer) As Single
        Dim strSQl As String
        Dim oRet As Object

        If intPaymentID = 0 Then 'all
            strSQl = "SELECT SUM(fldSaleGrandTotalEx) FROM SALES WHERE fldSalesShiftID = @fldSalesShiftID"
            oRet = Database.ExecuteScalarPCS(psServices, strSQl, Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID))
        Else
            strSQl = "SELECT SUM(sp.fldPaymentAmount) FROM SalesPayments sp INNER JOIN SALES s ON sp.fldSaleID = s.fldSaleID WHERE s.fldSalesShiftID = @fldSalesShiftID AND sp.fldPaymentID = @fldPaymentID"
            oRet = Database.ExecuteScalarPCS(psServices, strSQl, Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID), Database.Param("@fldPaymentID", SqlDbType.Int, intPaymentID))
        End If

        If oRet Is Nothing OrElse TypeOf oRet Is DBNull Then
            Return 0.0
        Else
            Return CSng(oRet)
        End If


    End Function

    ''' <summary>
    ''' Change is the sum of money received minus the sum of grand totals across the shift. For
    ''' example, 520 received against 500 of sales gives 20. A shift with no sales returns 0.
    ''' </summary>
    Function GetShiftChange(psServices As PluginServices, lngShiftID As Long) As Single
        Dim strSQl As String
        Dim oRet As Object
        strSQl = "SELECT SUM([fldSaleMoneyReceived]) - SUM([fldSaleGrandTotalEx]) FROM [SALES] WHERE [fldSalesShiftID] = @fldSalesShiftID"
        oRet = Database.ExecuteScalarPCS(psServices, strSQl, Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID))

        If oRet Is Nothing OrElse TypeOf oRet Is DBNull Then
            Return 0.0
        Else
            Return CSng(oRet)
        End If
    End Function

    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync

        Dim psServices As New PluginServices(pspServiceProvider)

        ' The day window runs from 00:00 of the trigger day. The query below uses the next
        ' midnight as its exclusive upper bound, so a trigger at 14:30 covers every shift opened
        ' at any time that day.
        Dim dtStartReport As New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 0, 0, 0)
        Dim dtEndReport As New Date(dTriggerTimestamp.Year, dTriggerTimestamp.Month, dTriggerTimestamp.Day, 23, 59, 59)
        Dim lstFileNames As New List(Of String)

        Log.LogDebug("Using date/time: " & dtStartReport.ToString("yyyy/MM/dd HH:mm:ss") & " to " & dtEndReport.ToString("yyyy/MM/dd HH:mm:ss"))

        If Not Directory.Exists("C:/Plant Control System Reports") Then
            Directory.CreateDirectory("C:/Plant Control System Reports")
        End If

        Dim strReportName As String = "Plant Control System Remote Site Sales Shifts"
        Dim strReportPath As String

        ' One message gathers the attachments from every shift. If no shift matches, it is still
        ' sent with no attachment.
        Dim mail As New System.Net.Mail.MailMessage

        ' MailAddressCollection.Add throws on an empty or malformed address before any report is
        ' built.
        mail.To.Add(psServices.Config.DefaulEmailShopSales)

        ' The subject and body use the generic report name because strReportName is overwritten
        ' per shift afterwards.
        mail.Subject = strReportName & " " & psServices.Config.SiteName
        mail.Body = strReportName & " - See Attached PDF File For Further Information"

        Dim strSQl As String = "SELECT * FROM SalesShift WHERE fldSalesShiftOpenDate >= @DateStart AND fldSalesShiftOpenDate < @DateEnd"
        Using dt As DataTable = Database.ExecuteDataTablePCS(psServices, strSQl, Database.Param("@DateStart", SqlDbType.DateTime, dtStartReport.Date), Database.Param("@DateEnd", SqlDbType.DateTime, dtEndReport.Date.AddDays(1)))

            For Each drShift As DataRow In dt.Rows
                Dim lngShiftID As Long = drShift("fldSalesShiftID")
                ' The shift ID makes each PDF path distinct, so the attachments do not overwrite
                ' each other.
                strReportName = "Plant Control System Remote Site Sales Shift  " & lngShiftID

                strReportPath = IO.Path.Combine("C:/Plant Control System Reports", strReportName)
                ' This must run before ds1 is filled below, which reads
                ' fldSalesShiftPaymentDiffrence. Reversing the order would print stale
                ' differences.
                UpdateShiftDifference(psServices, lngShiftID)

                Dim crDocument As New rptSalesShift
                crDocument.PrintOptions.PaperOrientation = PaperOrientation.Portrait
                ' The report object names must exist in the report layout, or the lookup and cast
                ' fail.
                CType(crDocument.ReportDefinition.ReportObjects("txtLicenseCompany"), TextObject).Text = psServices.Config.LicensedCompany
                Dim crDocumentSubreport1 = crDocument.OpenSubreport("rptSalesShiftSubreport1.rpt")
                Dim crDocumentSubreport2 = crDocument.OpenSubreport("rptSalesShiftSubreport2.rpt")
                ' Payment ID 0 puts the all-sales total on subreport 1, formatted as currency in
                ' the current culture.
                CType(crDocumentSubreport1.ReportDefinition.ReportObjects("txtShiftTotal"), TextObject).Text = GetShiftPaymentTypeTotal(psServices, lngShiftID, 0).ToString("C")

                Dim ds As New SalesSummaryShiftDataSet
                Dim ds1 As New SalesSummaryShiftDetailsDataSet

                ' Returns one row per payment line of each sale in the shift. The left join to
                ' Operator keeps sales whose operator code has no Operator row, leaving the name
                ' null.
                strSQl = "SELECT T1.[fldSaleID], T3.[fldSaleDateTime], T3.[fldOperatorCode], T5.[fldOperatorName], T3.[fldSaleMoneyReceived], T3.[fldSaleDiscount], T3.[fldSaleMarkDown], T3.[fldSaleComputerName], T3.[fldSaleGrandTotalEx], T2.[fldPaymentDescription], T1.[fldPaymentAmount], T3.[fldSalesShiftID], T4.[fldSalesShiftOpenDate], T4.[fldSalesShiftCloseDate], T4.[fldSalesShiftcomputerName], T4.[fldSalesShiftNote], T1.[fldPaymentID] FROM (((([SalesPayments] T1 INNER JOIN [Payments] T2 ON T2.[fldPaymentID] = T1.[fldPaymentID]) INNER JOIN [Sales] T3 ON T3.[fldSaleID] = T1.[fldSaleID]) LEFT JOIN [SalesShift] T4 ON T4.[fldSalesShiftID] = T3.[fldSalesShiftID]) LEFT JOIN [Operator] T5 ON T5.[fldOperatorCode] = T3.[fldOperatorCode]) WHERE T3.[fldSalesShiftID] = @lngShiftID"
                Using cn = New SqlClient.SqlConnection(psServices.DatabaseService.PcsConnectionString)
                    cn.Open()
                    Using cmdSales As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQl, cn)
                        cmdSales.Parameters.Add(New SqlParameter("@lngShiftID", SqlDbType.Int)).Value = lngShiftID
                        Using adpSales As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(cmdSales)
                            adpSales.Fill(ds)
                        End Using
                    End Using
                    crDocumentSubreport1.SetDataSource(ds)

                    ' The differences in this query are the ones UpdateShiftDifference has just
                    ' recomputed for this shift.
                    strSQl = "SELECT T1.[fldSalesShiftID], T2.[fldPaymentDescription], T1.[fldSalesShiftPaymentAmount], T1.[fldSalesShiftCountedAmount], T1.[fldSalesShiftPaymentDiffrence], T1.[fldPaymentID] FROM ([SalesShiftPayments] T1 INNER JOIN [Payments] T2 ON T2.[fldPaymentID] = T1.[fldPaymentID]) WHERE T1.[fldSalesShiftID] = @lngShiftID"
                    Using cmdPayments As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQl, cn)
                        cmdPayments.Parameters.Add(New SqlParameter("@lngShiftID", SqlDbType.Int)).Value = lngShiftID
                        Using adpPayments As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(cmdPayments)
                            adpPayments.Fill(ds1)
                        End Using
                    End Using
                    crDocumentSubreport2.SetDataSource(ds1)
                    cn.Close()
                End Using

                Dim crShiftChangeValues As ParameterValues = New ParameterValues
                Dim crShiftChangeDiscreteValue As New ParameterDiscreteValue

                ' Clearing CurrentValues before adding makes the shift change the parameter's only
                ' value.
                crShiftChangeDiscreteValue.Value = GetShiftChange(psServices, lngShiftID)

                With crDocument.DataDefinition.ParameterFields("sngTotalShiftChange")
                    crShiftChangeValues = .CurrentValues
                    crShiftChangeValues.Clear()
                    crShiftChangeValues.Add(crShiftChangeDiscreteValue)
                    .ApplyCurrentValues(crShiftChangeValues)
                End With

                ' Any PDF left from an earlier run with the same name is removed before export
                ' writes the new one.
                If File.Exists(strReportPath & ".pdf") Then File.Delete(strReportPath & ".pdf")

                Dim crDiskFileDestinationOptions As New DiskFileDestinationOptions
                With crDocument.ExportOptions
                    crDiskFileDestinationOptions.DiskFileName = strReportPath & ".pdf"
                    .DestinationOptions = crDiskFileDestinationOptions
                    .ExportDestinationType = ExportDestinationType.DiskFile
                    .ExportFormatType = ExportFormatType.PortableDocFormat
                End With
                'Export the Report
                crDocument.Export()
                ' The report is released before the file is attached. The attachment then holds
                ' the file open until the mail is disposed.
                crDocument.Close()
                crDocument.Dispose()
                ' Paths are recorded so they can be deleted after the send.
                lstFileNames.Add(strReportPath & ".pdf")

                mail.Attachments.Add(New Attachment(strReportPath & ".pdf"))

            Next
        End Using

        ' Sending happens once, after every shift has been exported and attached.
        Await psServices.EmailService.Send(mail)
        ' Disposing the message releases the attachment file handles, which lets the deletes below
        ' succeed.
        mail.Dispose()

        For Each strFilename As String In lstFileNames
            If IO.File.Exists(strFilename) Then IO.File.Delete(strFilename)
        Next

    End Function


End Class
