' Builds and sends three scheduled operations emails from warehouse data held in SQL Server. Each
' Email method follows the same path: it reads config from the connection passed in, including a
' second connection string, then opens that second connection for SMTP settings and data. It
' builds an HTML body or an Excel attachment and hands it to clsEmail. GetShiftFilter produces the
' SQL time-window text embedded by the daily-figures and bags-not-scanned queries, and
' GetDataTable and Update run raw SQL on the second connection. Option Compare Text makes string
' equality case-insensitive, so GetShiftFilter also accepts "day" or "NIGHT".
Option Compare Text

Imports System.IO
Imports Valtatia.Logging
Imports Infragistics.Documents.Excel
Imports System.Data.SqlClient

''' <summary>
''' Has only Shared members and no fields, so no state carries between calls; each method opens and
''' closes its own connections or works only on its arguments.
''' </summary>
Public Class clsEmails

    ''' <summary>
    ''' Returns the daily-figures email as one HTML string: a heading with dtDate as day/month/year,
    ''' a bordered table with one header row, one row per DataRow of dtData, and a sign-off. dtData
    ''' must have columns named Item, Day Shift and Night Shift; an empty table yields the header
    ''' row only.
    ''' </summary>
    Public Shared Function DailyFiguresHtmlBody(ByVal dtDate As Date, ByVal dtData As DataTable) As String

        ' Chr(34) supplies the double quotes around the border value, because a bare quote would
        ' end this VB string literal.
        Dim strBody As String = "<html>
                    <body>
                    <h2>NORTHWIND OPERATIONS</h2>
                    <h2>Daily Figures</h2>
                    <h3>Here are the numbers from " + dtDate.ToString("dd/MM/yyyy") + "</h3>

                    <table border=" + Chr(34) + "1" + Chr(34) + ">
                      <tr>
                        <th>Item</th>
                        <th>Day Shift</th>
                        <th>Night Shift</th>
                      </tr>"

        ' Values go in through ToString, so a DBNull cell prints empty; a column name missing from
        ' the table throws ArgumentException from the DataRow indexer.
        For Each dr As DataRow In dtData.Rows
            strBody = strBody + "<tr>
                            <td>" + dr("Item").ToString() + "</td>
                            <td>" + dr("Day Shift").ToString() + "</td>
                            <td>" + dr("Night Shift").ToString() + "</td>
                        </tr>"
        Next

        strBody = strBody + "</table>

                    <p>Thanks,</p>
                    <p>NORTHWIND OPERATIONS</p>

                    </body>
                    </html>"


        Return strBody

    End Function
    ''' <summary>
    ''' Gathers per-shift bag and truck counts for the day before the run and mails them as an HTML
    ''' table. Returns False only when an exception escapes; a failed send is logged and still
    ''' returns True.
    ''' </summary>
    Public Shared Function EmailDailyFigures(strConnectionString As String) As Boolean

        Dim strLastSyncDate As String

        ' Date drops the time of day, leaving midnight today as the base from which dtYesterday is
        ' taken.
        Dim dtDate As Date = DateTime.Now.Date

        Try

            Log.LogInfo("Daily Figures: ([" & DateTime.Now.ToString & "])")

            Dim intSQLMonthlyPeriod As Integer
            Dim strLastSyncPeriod As String
            Dim strSQLConnection As String
            Dim strSQLConnectionSMS As String


            ' This connection is used only to read config, and it is closed before the second one
            ' opens, so the two are never open together.
            Using scConn As New SqlConnection(strConnectionString)
                scConn.Open()

                strSQLConnection = WarehouseManagementSystem.clsConfig.GetValue(scConn, "BIMConnectionString")

                ' Six months back is the default; LastSyncPeriod "3" gives -3, while a negative
                ' setting such as "-2" gives +2, since the value is always multiplied by -1.
                intSQLMonthlyPeriod = -6
                strLastSyncPeriod = WarehouseManagementSystem.clsConfig.GetValue(scConn, "LastSyncPeriod")
                'add minus sign if value is positive
                If Not String.IsNullOrEmpty(strLastSyncPeriod) AndAlso IsNumeric(strLastSyncPeriod) Then
                    intSQLMonthlyPeriod = CInt(strLastSyncPeriod) * -1
                End If
                Dim dtSyncLimitDate As Date = Now.AddMonths(intSQLMonthlyPeriod)

                strLastSyncDate = WarehouseManagementSystem.clsConfig.GetValue(scConn, "LastSyncDate")

                Dim dtLastSyncDate As Date

                If Not String.IsNullOrEmpty(strLastSyncDate) AndAlso IsDate(strLastSyncDate) Then
                    ' A parseable LastSyncDate is moved by the same month offset, so with the
                    ' default -6 a date one year back lands eighteen months back; a blank or
                    ' unparseable value leaves Nothing, which for a Date is its minimum value.
                    dtLastSyncDate = CDate(strLastSyncDate).AddMonths(intSQLMonthlyPeriod)
                Else
                    dtLastSyncDate = Nothing
                End If

                ' This value becomes the connection string for everything below; if it is blank,
                ' Open on the new connection throws and the method returns False.
                strSQLConnectionSMS = WarehouseManagementSystem.clsConfig.GetValue(scConn, "SQLConnectionSMS")

                scConn.Close()
            End Using

            Dim dtShiftFigures As DataTable
            Dim strBodyHTML As String
            'get smpt email details
            Using scConnSMS As New SqlConnection(strSQLConnectionSMS)
                scConnSMS.Open()
                'get smtp details
                Log.LogInfo("Getting SMTP Details")
                Dim smtpServer As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPServer")
                Log.LogInfo("SMTP Server:" & smtpServer)
                Dim smtpUser As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPUser")
                Log.LogInfo("SMTP User:" & smtpUser)
                Dim smtpPassword As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPPassword")
                ' The password itself never reaches the log: asterisks when one is set, nothing
                ' when it is empty.
                Log.LogInfo("SMTP Password:" & If(String.IsNullOrEmpty(smtpPassword), "", "********"))
                Dim smtpEmailFrom As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPEmailFrom")
                Log.LogInfo("SMTP From:" & smtpEmailFrom)
                Dim smtpEmailTo As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPEmailTo_DailyFigures")
                Log.LogInfo("SMTP To:" & smtpEmailTo)
                Dim smtpPort As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPPort")
                Dim intSMTPPort As Integer
                ' A blank or non-numeric SMTPPort leaves intSMTPPort at 0, which is passed to
                ' clsEmail as is.
                If Not String.IsNullOrEmpty(smtpPort) AndAlso IsNumeric(smtpPort) Then
                    intSMTPPort = CInt(smtpPort)
                End If
                Log.LogInfo("SMTP Port:" & smtpPort)

                Dim smtpEnableSSL As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPEnableSSL")
                Dim boolSMTPEnableSSL As Boolean
                ' CBool accepts "True" or "False" in any case and numeric text (non-zero is True);
                ' any other text throws InvalidCastException, which the outer Catch turns into a
                ' False return. A blank value leaves SSL off.
                If Not String.IsNullOrEmpty(smtpEnableSSL) Then
                    boolSMTPEnableSSL = CBool(smtpEnableSSL)
                End If
                Log.LogInfo("SMTP Enable SSL:" & smtpEnableSSL)

                ' Columns added by name alone are String columns, so the counts from
                ' clsDailyFigures are stored as text and the Dispatched Bags row can hold empty
                ' strings.
                dtShiftFigures = New DataTable
                dtShiftFigures.Columns.Add("Item")
                dtShiftFigures.Columns.Add("Day Shift")
                dtShiftFigures.Columns.Add("Night Shift")

                ' The figures and the heading are for the day before dtDate.
                ' Yesterday's night window closes at 06:00 on dtDate, so a run before then
                ' sees a partly open night shift.
                Dim dtYesterday As Date = dtDate.AddDays(-1)

                ' Each row costs two queries, one per shift window, and each call builds its own
                ' filter; BagMovements gets a filter on j.[JournalDate], while BagsLoaded and
                ' TrucksLoaded get one on b.[BagLoadingDatetime].
                Dim dr As DataRow
                dr = dtShiftFigures.NewRow
                dr.Item("Item") = "BWIP to BFG"
                dr.Item("Day Shift") = clsDailyFigures.BagMovements(scConnSMS, "BWIP", "BFG", GetShiftFilter(dtYesterday, "Day", "j.[JournalDate]"))
                dr.Item("Night Shift") = clsDailyFigures.BagMovements(scConnSMS, "BWIP", "BFG", GetShiftFilter(dtYesterday, "Night", "j.[JournalDate]"))
                dtShiftFigures.Rows.Add(dr)
                dr = dtShiftFigures.NewRow
                dr.Item("Item") = "BFG to BWIP"
                dr.Item("Day Shift") = clsDailyFigures.BagMovements(scConnSMS, "BFG", "BWIP", GetShiftFilter(dtYesterday, "Day", "j.[JournalDate]"))
                dr.Item("Night Shift") = clsDailyFigures.BagMovements(scConnSMS, "BFG", "BWIP", GetShiftFilter(dtYesterday, "Night", "j.[JournalDate]"))
                dtShiftFigures.Rows.Add(dr)
                dr = dtShiftFigures.NewRow
                dr.Item("Item") = "BWIP to Overflow"
                dr.Item("Day Shift") = clsDailyFigures.BagMovements(scConnSMS, "BWIP", "Overflow", GetShiftFilter(dtYesterday, "Day", "j.[JournalDate]"))
                dr.Item("Night Shift") = clsDailyFigures.BagMovements(scConnSMS, "BWIP", "Overflow", GetShiftFilter(dtYesterday, "Night", "j.[JournalDate]"))
                dtShiftFigures.Rows.Add(dr)
                dr = dtShiftFigures.NewRow
                dr.Item("Item") = "Bags Loaded From BWIP"
                dr.Item("Day Shift") = clsDailyFigures.BagsLoaded(scConnSMS, "BWIP", GetShiftFilter(dtYesterday, "Day", "b.[BagLoadingDatetime]"))
                dr.Item("Night Shift") = clsDailyFigures.BagsLoaded(scConnSMS, "BWIP", GetShiftFilter(dtYesterday, "Night", "b.[BagLoadingDatetime]"))
                dtShiftFigures.Rows.Add(dr)
                dr = dtShiftFigures.NewRow
                dr.Item("Item") = "Bags Loaded From BFG"
                dr.Item("Day Shift") = clsDailyFigures.BagsLoaded(scConnSMS, "BFG", GetShiftFilter(dtYesterday, "Day", "b.[BagLoadingDatetime]"))
                dr.Item("Night Shift") = clsDailyFigures.BagsLoaded(scConnSMS, "BFG", GetShiftFilter(dtYesterday, "Night", "b.[BagLoadingDatetime]"))
                dtShiftFigures.Rows.Add(dr)
                dr = dtShiftFigures.NewRow
                dr.Item("Item") = "Trucks Loaded"
                dr.Item("Day Shift") = clsDailyFigures.TrucksLoaded(scConnSMS, GetShiftFilter(dtYesterday, "Day", "b.[BagLoadingDatetime]"))
                dr.Item("Night Shift") = clsDailyFigures.TrucksLoaded(scConnSMS, GetShiftFilter(dtYesterday, "Night", "b.[BagLoadingDatetime]"))
                dtShiftFigures.Rows.Add(dr)
                dr = dtShiftFigures.NewRow
                ' Both shift cells are empty strings, so the email lists this item with blank
                ' cells.
                dr.Item("Item") = "Dispatched Bags"
                dr.Item("Day Shift") = ""
                dr.Item("Night Shift") = ""
                dtShiftFigures.Rows.Add(dr)

                ' Seven rows are added above in every case, so this test always passes and a send
                ' is always attempted.
                If dtShiftFigures.Rows.Count > 0 Then
                    Log.LogInfo("Daily Figures Count (" & dtShiftFigures.Rows.Count & ")")
                    ' The heading shows dtYesterday, the day the windows cover, while the success
                    ' log below records the run date dtDate.
                    strBodyHTML = DailyFiguresHtmlBody(dtYesterday, dtShiftFigures)
                    Log.LogInfo("Sending Email")
                    ' A failed send is only logged; control still reaches Return True.
                    If clsEmail.SendEmailHtml(smtpServer, smtpUser, smtpPassword, intSMTPPort, boolSMTPEnableSSL, smtpEmailFrom, smtpEmailTo, "Daily Figures Mail", strBodyHTML) Then
                        Log.LogInfo("Daily Figures Email sent... ([" & dtDate.ToString() & "])")
                    Else
                        Log.LogInfo("Failed to send Email")
                    End If
                End If
                scConnSMS.Close()
            End Using
            Return True
        Catch ex As Exception
            Log.LogError(ex.ToString())
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the rows to a new .xlsx file in the application's startup folder and returns its full
    ''' path, or Nothing if building or saving the workbook throws. The table must have the five
    ''' column names read below, which EmailMisclassifiedBags' query supplies as aliases.
    ''' </summary>
    Public Shared Function CreateMisclassifiedBagsExcelReport(ByVal dtMisclassifiedBags As DataTable, ByVal strFileName As String) As String

        Dim strDirectory As String = System.Windows.Forms.Application.StartupPath

        strDirectory = IO.Path.Combine(strDirectory, strFileName)
        strDirectory = strDirectory.Replace("\\", "\")

        Try

            Dim wkbk As Workbook = New Workbook(WorkbookFormat.Excel2007)
            Dim wksht As Worksheet = wkbk.Worksheets.Add("Worksheet")

            ' Row 0 holds the headers, so data starts at row 1 and icount tracks the next free
            ' row; a table with no rows still saves a file with headers only.
            wksht.Rows(0).Cells(0).Value = "Bag ID"
            wksht.Rows(0).Cells(1).Value = "Product"
            wksht.Rows(0).Cells(2).Value = "Bagging Line"
            wksht.Rows(0).Cells(3).Value = "Date Produced"
            wksht.Rows(0).Cells(4).Value = "Time Produced"

            Dim icount As Integer
            icount = 1

            For Each dr As DataRow In dtMisclassifiedBags.Rows
                Dim cols As WorksheetCellCollection = wksht.Rows(icount).Cells

                cols(0).Value = dr.Item("Bag ID")
                cols(1).Value = dr.Item("Product")
                cols(2).Value = dr.Item("Bagging Line")
                cols(3).Value = dr.Item("Date Produced")
                cols(4).Value = dr.Item("Time Produced")

                icount = icount + 1
            Next

            wkbk.Save(strDirectory)

        Catch ex As Exception
            ' Only the message is logged, not the stack trace; the Nothing return is what callers
            ' test with IsNullOrWhiteSpace before sending.
            Log.LogError(ex.Message)
            Return Nothing
        End Try

        Return strDirectory

    End Function

    ''' <summary>
    ''' Same layout as the misclassified report, but with the columns of EmailBagsNotScanned's
    ''' query, where Date Created always arrives as an empty string.
    ''' </summary>
    Public Shared Function CreateBagsNotScannedExcelReport(ByVal dtBagsNotScanned As DataTable, ByVal strFileName As String) As String

        Dim strDirectory As String = System.Windows.Forms.Application.StartupPath

        strDirectory = IO.Path.Combine(strDirectory, strFileName)
        strDirectory = strDirectory.Replace("\\", "\")

        Try

            Dim wkbk As Workbook = New Workbook(WorkbookFormat.Excel2007)
            Dim wksht As Worksheet = wkbk.Worksheets.Add("Worksheet")

            wksht.Rows(0).Cells(0).Value = "Bag ID"
            wksht.Rows(0).Cells(1).Value = "Product"
            wksht.Rows(0).Cells(2).Value = "Date Produced"
            wksht.Rows(0).Cells(3).Value = "Date Created"
            wksht.Rows(0).Cells(4).Value = "Line"

            Dim icount As Integer
            icount = 1

            For Each dr As DataRow In dtBagsNotScanned.Rows
                Dim cols As WorksheetCellCollection = wksht.Rows(icount).Cells

                cols(0).Value = dr.Item("Bag ID")
                cols(1).Value = dr.Item("Product")
                cols(2).Value = dr.Item("Date Produced")
                cols(3).Value = dr.Item("Date Created")
                cols(4).Value = dr.Item("Line")

                icount = icount + 1
            Next

            wkbk.Save(strDirectory)

        Catch ex As Exception
            Log.LogError(ex.Message)
            Return Nothing
        End Try

        Return strDirectory

    End Function

    ''' <summary>
    ''' Runs a query and returns the filled table. Errors are logged and not rethrown, so callers
    ''' always get a table back instead of an exception, and a query that fails before reading any
    ''' row looks like an empty result.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlClient.SqlConnection, ByVal strqry As String) As DataTable

        Dim dtTable As New DataTable
        Dim daAdapter As SqlClient.SqlDataAdapter

        Try

            ' The Using disposes the command once Fill returns; the connection is neither opened
            ' nor closed here, so its lifetime stays with the caller.
            Using cmdCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strqry, scConnection, Nothing)

                daAdapter = New SqlClient.SqlDataAdapter(cmdCommand)
                dtTable = New DataTable
                daAdapter.Fill(dtTable)

            End Using

        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return dtTable

    End Function

    ''' <summary>
    ''' Returns the affected-row count from ExecuteNonQuery; on any error it logs and returns 0, the
    ''' same value as a statement that matched nothing.
    ''' </summary>
    Friend Shared Function Update(ByVal scConnection As SqlClient.SqlConnection, ByVal strqry As String) As Integer

        Dim iRowcount As Integer = 0

        Try

            Using cmdCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strqry, scConnection, Nothing)

                iRowcount = cmdCommand.ExecuteNonQuery()

            End Using

        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return iRowcount

    End Function

    ''' <summary>
    ''' Finds bags whose product does not fit their bagging line, mails them as an Excel attachment,
    ''' then flags them so later runs skip them. The flag is set only after a successful send, so
    ''' after a failed send the same bags are reported again on the next run.
    ''' </summary>
    Public Shared Function EmailMisclassifiedBags(strConnectionString As String) As Boolean

        Dim strLastSyncDate As String

        Try

            Dim intSQLMonthlyPeriod As Integer
            Dim strLastSyncPeriod As String
            Dim strSQLConnectionSMS As String


            Using scConn As New SqlConnection(strConnectionString)

                scConn.Open()

                intSQLMonthlyPeriod = -6
                strLastSyncPeriod = WarehouseManagementSystem.clsConfig.GetValue(scConn, "LastSyncPeriod")
                'add minus sign if value is positive
                If Not String.IsNullOrEmpty(strLastSyncPeriod) AndAlso IsNumeric(strLastSyncPeriod) Then
                    intSQLMonthlyPeriod = CInt(strLastSyncPeriod) * -1
                End If
                Dim dtSyncLimitDate As Date = Now.AddMonths(intSQLMonthlyPeriod)

                strLastSyncDate = WarehouseManagementSystem.clsConfig.GetValue(scConn, "LastSyncDate")

                Dim dtLastSyncDate As Date

                If Not String.IsNullOrEmpty(strLastSyncDate) AndAlso IsDate(strLastSyncDate) Then
                    dtLastSyncDate = CDate(strLastSyncDate).AddMonths(intSQLMonthlyPeriod)
                Else
                    dtLastSyncDate = Nothing
                End If

                strSQLConnectionSMS = WarehouseManagementSystem.clsConfig.GetValue(scConn, "SQLConnectionSMS")

                scConn.Close()

            End Using

            Dim dtMisClassifiedBags As DataTable
            Dim strAttachmentFile As String
            'get smpt email details
            Using scConnSMS As New SqlConnection(strSQLConnectionSMS)

                scConnSMS.Open()

                'get smtp details
                Log.LogInfo("Getting SMTP Details")
                Dim smtpServer As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPServer")
                Log.LogInfo("SMTP Server:" & smtpServer)
                Dim smtpUser As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPUser")
                Log.LogInfo("SMTP User:" & smtpUser)
                Dim smtpPassword As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPPassword")
                Log.LogInfo("SMTP Password:" & If(String.IsNullOrEmpty(smtpPassword), "", "********"))
                Dim smtpEmailFrom As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPEmailFrom")
                Log.LogInfo("SMTP From:" & smtpEmailFrom)
                ' Recipients come from a key of their own, so each of the three emails can go to a
                ' different list while the server settings are shared.
                Dim smtpEmailTo As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPEmailTo_MisclassifiedBags")
                Log.LogInfo("SMTP To:" & smtpEmailTo)
                Dim smtpPort As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPPort")
                Dim intSMTPPort As Integer
                If Not String.IsNullOrEmpty(smtpPort) AndAlso IsNumeric(smtpPort) Then
                    intSMTPPort = CInt(smtpPort)
                End If
                Log.LogInfo("SMTP Port:" & smtpPort)

                Dim smtpEnableSSL As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPEnableSSL")
                Dim boolSMTPEnableSSL As Boolean
                If Not String.IsNullOrEmpty(smtpEnableSSL) Then
                    boolSMTPEnableSSL = CBool(smtpEnableSSL)
                End If
                Log.LogInfo("SMTP Enable SSL:" & smtpEnableSSL)

                ' Picks bags with no BaggingLines entry for their line whose product code appears
                ' anywhere in the bag's product code (LEFT JOIN then IS NULL). It skips bags
                ' already flagged, sold bags, bags with no line, one line excluded by name, and
                ' bags produced before a fixed cutoff. REPLACE strips the 'Bag Line ' prefix, and
                ' the aliases become the names CreateMisclassifiedBagsExcelReport reads.
                Dim strSQLMisClassifiedBags As String = "SELECT b.BagID AS [Bag ID], b.ProductCode AS [Product], REPLACE(b.BaggingLine, 'Bag Line ', '') AS [Bagging Line], 
                                CONVERT(DATE, b.BagProducedDate) AS [Date Produced], CONVERT(TIME, b.BagProducedDate) AS [Time Produced] 
                                FROM [Bag] b
                                INNER JOIN [Status] s ON s.StatusID = b.StatusID
                                LEFT JOIN BaggingLines bl ON bl.BaggingLine = b.BaggingLine AND b.ProductCode LIKE '%' + bl.ProductCode + '%'
                                WHERE 
                                bl.BaggingLine IS NULL 
                                AND ISNULL(b.IsMisclassified, 0) = 0 
                                AND (s.StatusDescription <> 'Sold' AND b.BaggingLine IS NOT NULL AND b.BaggingLine <> 'Bag Line 8')
                                AND b.BagProducedDate > '01/02/2023'
                                ORDER BY b.BagProducedDate DESC;"

                ' Repeats the select's joins and WHERE conditions and sets IsMisclassified to 1;
                ' the two must stay in step, or mailed bags go unflagged, or flagged bags are
                ' never mailed.
                Dim strSQLMisClassifiedUpdate As String = "UPDATE b SET b.IsMisclassified = 1 FROM [Bag] b
                                    INNER JOIN [Status] s ON s.StatusID = b.StatusID
                                    LEFT JOIN BaggingLines bl ON bl.BaggingLine = b.BaggingLine AND b.ProductCode LIKE '%' + bl.ProductCode + '%'
                                    WHERE 
                                    bl.BaggingLine IS NULL 
                                    AND ISNULL(b.IsMisclassified, 0) = 0 
                                    AND (s.StatusDescription <> 'Sold' AND b.BaggingLine IS NOT NULL AND b.BaggingLine <> 'Bag Line 8')
                                    AND b.BagProducedDate > '01/02/2023';"

                dtMisClassifiedBags = GetDataTable(scConnSMS, strSQLMisClassifiedBags)

                Log.LogInfo("Misclassified Bags Count (" & dtMisClassifiedBags.Rows.Count & ")")

                If dtMisClassifiedBags.Rows.Count > 0 Then
                    ' The to-the-second timestamp keeps file names from successive runs apart; the
                    ' file is written beside the executable.
                    Dim misclassifiedBagsFileName As String = "misclassified_bags_form" & Now.ToString("yyyy-MM-ddHHmmss") & ".xlsx"
                    strAttachmentFile = CreateMisclassifiedBagsExcelReport(dtMisClassifiedBags, misclassifiedBagsFileName)
                    Log.LogInfo(strAttachmentFile)
                    If Not String.IsNullOrWhiteSpace(strAttachmentFile) Then
                        Log.LogInfo("Sending Email")
                        ' Sent with an empty body and the workbook as the only attachment, with
                        ' the send time in the subject.
                        If clsEmail.SendEmailMail(smtpServer, smtpUser, smtpPassword, intSMTPPort, boolSMTPEnableSSL, smtpEmailFrom, smtpEmailTo, "Misclassified Bags " & Now.ToString("yyyy-MM-dd HH:mm:ss"), "", New String() {strAttachmentFile}) Then
                            Log.LogInfo("Misclassified Bags Email sent...")
                            ' Deleting the file and flagging the bags happen only on a successful
                            ' send; on failure the file stays in the startup folder and no bag is
                            ' flagged.
                            File.Delete(strAttachmentFile)

                            ' Runs on the same open connection; if the update fails, Update logs
                            ' it and returns 0, and this method still returns True.
                            Dim rowsUpdated As Integer = Update(scConnSMS, strSQLMisClassifiedUpdate)

                            Log.LogInfo("Misclassified Bags udpated (" & rowsUpdated & ")")
                        Else
                            Log.LogInfo("Failed to send Email")
                        End If
                    End If
                End If

                scConnSMS.Close()

            End Using

            Return True

        Catch ex As Exception
            Log.LogError(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns SQL text that limits strDateColumnName to a shift on dtDate's calendar day; the
    ''' yyyy-MM-dd format drops any time of day. For day D, "Day" covers D 06:00 up to D 18:00,
    ''' "Night" covers D 18:00 up to D+1 06:00, and any other value covers D 06:00 up to D+1 06:00.
    ''' Starts are inclusive and ends exclusive, so Day and Night meet without overlap and together
    ''' equal the full-day window.
    ''' </summary>
    Public Shared Function GetShiftFilter(ByVal dtDate As Date, ByVal strShift As String, ByVal strDateColumnName As String) As String

        Dim strShiftFilter As String

        Dim strDateStart As String = dtDate.ToString("yyyy-MM-dd")
        Dim strDateEnd As String = dtDate.AddDays(1).ToString("yyyy-MM-dd")

        ' Any text that matches neither shift, such as the "Total" used by EmailBagsNotScanned,
        ' falls through to the full-day branch.
        If strShift = "Day" Then
            strShiftFilter = "(" & strDateColumnName & " >= '" + strDateStart + " 06:00:00') AND (" & strDateColumnName & " < '" + strDateStart + " 18:00:00')"
        ElseIf strShift = "Night" Then
            strShiftFilter = "(" & strDateColumnName & " >= '" + strDateStart + " 18:00:00') AND (" & strDateColumnName & " < '" + strDateEnd + " 06:00:00')"
        Else
            strShiftFilter = "(" & strDateColumnName & " >= '" + strDateStart + " 06:00:00') AND (" & strDateColumnName & " < '" + strDateEnd + " 06:00:00')"
        End If

        Return strShiftFilter

    End Function

    ''' <summary>
    ''' Mails the bags still at the BWIP aisle '0', row 0 location that were produced in the current
    ''' production day and whose status is neither Sold nor Loaded, with an HTML summary and an
    ''' Excel attachment. Nothing is flagged afterwards, so bags that stay there appear again on the
    ''' next run.
    ''' </summary>
    Public Shared Function EmailBagsNotScanned(strConnectionString As String) As Boolean

        Dim strLastSyncDate As String

        Dim strBodyHTML As String = ""

        ' The time of day picks the production day, which starts at 06:00; GetShiftFilter and
        ' the body then use only the date part.
        Dim dtDate As Date = DateAndTime.Now

        Try

            Dim intSQLMonthlyPeriod As Integer
            Dim strLastSyncPeriod As String
            Dim strSQLConnectionSMS As String


            Using scConn As New SqlConnection(strConnectionString)
                scConn.Open()

                intSQLMonthlyPeriod = -6
                strLastSyncPeriod = WarehouseManagementSystem.clsConfig.GetValue(scConn, "LastSyncPeriod")
                'add minus sign if value is positive
                If Not String.IsNullOrEmpty(strLastSyncPeriod) AndAlso IsNumeric(strLastSyncPeriod) Then
                    intSQLMonthlyPeriod = CInt(strLastSyncPeriod) * -1
                End If
                Dim dtSyncLimitDate As Date = Now.AddMonths(intSQLMonthlyPeriod)

                strLastSyncDate = WarehouseManagementSystem.clsConfig.GetValue(scConn, "LastSyncDate")

                Dim dtLastSyncDate As Date

                If Not String.IsNullOrEmpty(strLastSyncDate) AndAlso IsDate(strLastSyncDate) Then
                    dtLastSyncDate = CDate(strLastSyncDate).AddMonths(intSQLMonthlyPeriod)
                Else
                    dtLastSyncDate = Nothing
                End If

                strSQLConnectionSMS = WarehouseManagementSystem.clsConfig.GetValue(scConn, "SQLConnectionSMS")

                scConn.Close()
            End Using

            Dim dtBagsNotScanned As DataTable
            Dim strAttachmentFile As String
            'get smpt email details
            Using scConnSMS As New SqlConnection(strSQLConnectionSMS)

                scConnSMS.Open()

                'get smtp details
                Log.LogInfo("Getting SMTP Details")
                Dim smtpServer As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPServer")
                Log.LogInfo("SMTP Server:" & smtpServer)
                Dim smtpUser As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPUser")
                Log.LogInfo("SMTP User:" & smtpUser)
                Dim smtpPassword As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPPassword")
                Log.LogInfo("SMTP Password:" & If(String.IsNullOrEmpty(smtpPassword), "", "********"))
                Dim smtpEmailFrom As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPEmailFrom")
                Log.LogInfo("SMTP From:" & smtpEmailFrom)
                Dim smtpEmailTo As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPEmailTo_BagsNotScanned")
                Log.LogInfo("SMTP To:" & smtpEmailTo)
                Dim smtpPort As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPPort")
                Dim intSMTPPort As Integer
                If Not String.IsNullOrEmpty(smtpPort) AndAlso IsNumeric(smtpPort) Then
                    intSMTPPort = CInt(smtpPort)
                End If
                Log.LogInfo("SMTP Port:" & smtpPort)

                Dim smtpEnableSSL As String = WarehouseManagementSystem.clsConfig.GetConfigValue(scConnSMS, "SMTPEnableSSL")
                Dim boolSMTPEnableSSL As Boolean
                If Not String.IsNullOrEmpty(smtpEnableSSL) Then
                    boolSMTPEnableSSL = CBool(smtpEnableSSL)
                End If
                Log.LogInfo("SMTP Enable SSL:" & smtpEnableSSL)

                ' Moving dtDate back six hours picks the production day. At 05:30 the shifted time
                ' falls on the previous day, giving the window from that day's 06:00 up to today's
                ' 06:00. At 07:00 it stays on today, giving today's 06:00 up to tomorrow's 06:00.
                ' The empty Date Created column keeps the report's five columns in line.
                Dim strSQLBagsNotScanned As String = "SELECT b.[BagID] AS [Bag ID], b.[ProductCode] AS [Product], b.[BagProducedDate] AS [Date Produced], '' AS [Date Created], REPLACE(b.[BaggingLine], 'Bag Line', '') AS [Line] 
                                FROM [Bag] b
                                INNER JOIN [Location] l ON l.[LocationID] = b.[LocationID]
                                INNER JOIN [Warehouse] w ON w.[WarehouseID] = l.[WarehouseID]
                                INNER JOIN [Status] s ON s.[StatusID] = b.[StatusID]
                                WHERE " & GetShiftFilter(dtDate.AddHours(-6), "Total", "b.[BagProducedDate]") & " AND
                                (s.[StatusDescription] <> 'Sold' AND s.[StatusDescription] <> 'Loaded') AND 
                                (l.[AisleNumber] = '0' AND l.[RowNumber] = 0 AND w.[WarehouseName] = 'BWIP')
                                ORDER BY b.[BagProducedDate] DESC;"

                dtBagsNotScanned = GetDataTable(scConnSMS, strSQLBagsNotScanned)

                Log.LogInfo("Bags Not Scanned Count (" & dtBagsNotScanned.Rows.Count & ")")

                ' With no rows, neither a file nor an email is produced and the method still
                ' returns True.
                If dtBagsNotScanned.Rows.Count > 0 Then
                    ' Date Sent shows the run date from dtDate, which can be a day after the
                    ' production day that was queried when the run is before 06:00.
                    strBodyHTML = "<html>
                                <body>
                                <h1>NORTHWIND OPERATIONS</h1>
                                <h2>List of Bags not Scanned</h2>

                                <p>Dear,</p>
                                <p>Please, find attached the list of non-scanned bags of the current month</p>
                                <p>Bags not Scanned: " & dtBagsNotScanned.Rows.Count & "</p>

                                <p>Date Sent: " & dtDate.ToString("yyyy-MM-dd") & "</p>

                                <br>Thanks,</br>
                                <br>NORTHWIND OPERATIONS</br>
                                </body>
                                </html>"

                    ' The file name and the subject both use dtDate, the unshifted run time, so
                    ' the attachment's timestamp matches the subject line.
                    Dim bagsNotScannedFileName As String = "bags_not_scanned_form" & dtDate.ToString("yyyy-MM-ddHHmmss") & ".xlsx"
                    strAttachmentFile = CreateBagsNotScannedExcelReport(dtBagsNotScanned, bagsNotScannedFileName)
                    Log.LogInfo(strAttachmentFile)
                    If Not String.IsNullOrWhiteSpace(strAttachmentFile) Then
                        Log.LogInfo("Sending Email")
                        ' This call passes True and an attachment array after the body; the file
                        ' is deleted only when the send succeeds, and a failed send is only
                        ' logged.
                        If clsEmail.SendEmailHtml(smtpServer, smtpUser, smtpPassword, intSMTPPort, boolSMTPEnableSSL, smtpEmailFrom, smtpEmailTo, "Bags Not Scanned " & dtDate.ToString("yyyy-MM-dd HH:mm:ss"), strBodyHTML, True, New String() {strAttachmentFile}) Then
                            Log.LogInfo("Bags Not Scanned Email sent...")
                            File.Delete(strAttachmentFile)
                        Else
                            Log.LogInfo("Failed to send Email")
                        End If
                    End If
                End If

                scConnSMS.Close()

            End Using

            Return True
        Catch ex As Exception
            Log.LogError(ex.ToString())
            Return False
        End Try

    End Function

End Class
