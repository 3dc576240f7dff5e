' Provides shared data access and reporting for samples and their submission journal entries, plus
' the job that mails unsent submissions. EmailSampleSubmission drives the flow: it reads settings
' from the main database, opens the database named by the SQLConnectionSMS setting, loads unsent
' SampleSubmission journal rows and splits them by GroupingID. For each group it writes a PDF
' through a Crystal Reports template and an Excel sheet, attaches both to one message for the
' email queue service, and marks the group as sent only after the send returns. Generated files
' are deleted at the end whatever the outcome.
Imports System.Data
Imports System.Data.SqlClient
Imports PlantControlSystem.Service.DataContracts
Imports System.Net.Mail
Imports System.Linq
Imports System.IO
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports Infragistics.Documents.Excel
Imports System.Web.UI.WebControls.WebControl

Namespace WarehouseManagementSystem
#Region "Database"

    ''' <summary>
    ''' Database interface class for table: Sample.
    ''' </summary>
    Public Class clsSamples

#Region "Public Methods"

        ''' <summary>
        ''' Retrieves data from table "Sample" and returns it in a DataSet.
        ''' </summary>
        ''' <param name="SqlConnection"></param>
        ''' <returns>DataSet</returns>
        Friend Shared Function GetDataset(ByVal SqlConnection As SqlConnection) As DataSet
            Try
                ' Returns every sample with its state description except those whose state is
                ' 'sold'. The inner join also drops samples whose state ID has no SampleState row.
                ' Results go into a table named tTransactions.
                Using objCommand As SqlCommand = SqlCommandFactory.Create("SELECT Sample.SampleGuid, " &
                    "Sample.SampleCode, " &
                    "SampleState.SampleStateDescription " &
                    "FROM Sample " &
                    "INNER JOIN SampleState ON Sample.SampleStateID = SampleState.SampleStateID " &
                    "WHERE (SampleState.SampleStateDescription <> N'sold')", SqlConnection, Nothing)
                    Dim dsAdapter As New SqlDataAdapter(objCommand)
                    Dim ds As New DataSet
                    dsAdapter.Fill(ds, "tTransactions")
                    Return ds
                End Using
            Catch ex As Exception
                ' Errors are only logged, so on failure the function falls through and returns
                ' Nothing, and callers need to check for that.
                Logging.Log.LogError(ex.ToString())
            End Try
        End Function

        ''' <summary>
        ''' Retrieves id of a specific record based on the record's unique fields.
        ''' </summary>
        ''' <param name="SqlConnection"></param>
        ''' <param name="strSampleCode">String with max. 20 characters.</param>
        ''' <returns>Guid</returns>
        Friend Shared Function GetID(ByVal SqlConnection As SqlConnection, strSampleCode As String) As Guid
            Try
                Using objCommand As SqlCommand = SqlCommandFactory.Create("SELECT SampleGuid FROM Sample WHERE (SampleCode = @SampleCode)", SqlConnection, Nothing)
                    objCommand.Parameters.AddWithValue("@SampleCode", strSampleCode)
                    ' If several rows match, the last non-null value read wins. With no match, or
                    ' after a logged error, the function returns its default value, Guid.Empty.
                    Using drReader As SqlDataReader = objCommand.ExecuteReader
                        While drReader.Read
                            If drReader.Item(0) IsNot DBNull.Value Then GetID = CType(drReader.Item(0), Guid)
                        End While
                        drReader.Close()
                    End Using
                End Using
            Catch ex As Exception
                Logging.Log.LogError(ex.ToString())
            End Try
        End Function

        ''' <summary>
        ''' Inserts a new record into table "Sample".
        ''' </summary>
        ''' <param name="scConnection"></param>
        ''' <param name="strSampleCode">String with max. 20 characters.</param>
        ''' <param name="dtSampleDate">DateTime value.</param>
        ''' <param name="strSampleDescription">String with max. 50 characters.</param>
        ''' <param name="guidSampleStateID">Guid value.</param>
        ''' <param name="dtSampleCreated">DateTime value.</param>
        ''' <returns>Guid</returns>
        Friend Shared Function Insert(ByVal scConnection As SqlConnection, strSampleCode As String, dtSampleDate As DateTime, strSampleDescription As String, guidSampleStateID As Guid, dtSampleCreated As DateTime) As Guid
            Try
                Dim strSQL As String = "INSERT INTO [Sample] " &
                    "([SampleGuid], [SampleCode], [SampleDate], [SampleDescription], [SampleStateID], [SampleCreated]) " &
                    "VALUES (@SampleGuid, @SampleCode, @SampleDate, @SampleDescription, @SampleStateID, @SampleCreated)"
                ' The new key is generated on the client and returned to the caller only after the
                ' insert has run without error.
                Dim guidSampleGuid As Guid = Guid.NewGuid
                Using objCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    objCommand.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = guidSampleGuid
                    objCommand.Parameters.Add("@SampleCode", SqlDbType.NVarChar).Value = strSampleCode
                    objCommand.Parameters.Add("@SampleDate", SqlDbType.DateTime).Value = dtSampleDate
                    objCommand.Parameters.Add("@SampleDescription", SqlDbType.NVarChar).Value = strSampleDescription
                    objCommand.Parameters.Add("@SampleStateID", SqlDbType.UniqueIdentifier).Value = guidSampleStateID
                    objCommand.Parameters.Add("@SampleCreated", SqlDbType.DateTime).Value = dtSampleCreated
                    objCommand.ExecuteNonQuery()
                    Return guidSampleGuid
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsDBSample.Insert: Error inserting record to table ""Sample"": " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Updates a record in table "Sample".
        ''' </summary>
        ''' <param name="scConnection"></param>
        ''' <param name="guidSampleGuid">Guid value.</param>
        ''' <param name="strSampleCode">String with max. 20 characters.</param>
        ''' <param name="dtSampleDate">DateTime value.</param>
        ''' <param name="strSampleDescription">String with max. 50 characters.</param>
        ''' <param name="guidSampleStateID">Guid value.</param>
        ''' <param name="dtSampleCreated">DateTime value.</param>
        Friend Shared Sub Update(ByVal scConnection As SqlConnection, guidSampleGuid As Guid, strSampleCode As String, dtSampleDate As DateTime, strSampleDescription As String, guidSampleStateID As Guid, dtSampleCreated As DateTime)
            Try
                ' Every column except the key is overwritten, so callers must pass the current
                ' values of fields they do not mean to change. A key that matches no row updates
                ' nothing and raises no error.
                Dim strSQL As String = "UPDATE [Sample] SET " &
                    "[SampleCode] = @SampleCode, " &
                    "[SampleDate] = @SampleDate, " &
                    "[SampleDescription] = @SampleDescription, " &
                    "[SampleStateID] = @SampleStateID, " &
                    "[SampleCreated] = @SampleCreated " &
                    "WHERE [SampleGuid] = @SampleGuid"
                Using objCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    objCommand.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = guidSampleGuid
                    objCommand.Parameters.Add("@SampleCode", SqlDbType.NVarChar).Value = strSampleCode
                    objCommand.Parameters.Add("@SampleDate", SqlDbType.DateTime).Value = dtSampleDate
                    objCommand.Parameters.Add("@SampleDescription", SqlDbType.NVarChar).Value = strSampleDescription
                    objCommand.Parameters.Add("@SampleStateID", SqlDbType.UniqueIdentifier).Value = guidSampleStateID
                    objCommand.Parameters.Add("@SampleCreated", SqlDbType.DateTime).Value = dtSampleCreated
                    objCommand.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsDBSample.Update: Error updating record in table ""Sample"": " & ex.Message, ex)
            End Try
        End Sub

        Public Shared Function GetSampleSubmissions(ByVal scConnection As SqlConnection, intMax As Integer)
            Dim dsSamples As New DataSet

            Try
                ' Returns up to intMax of the oldest unsent SampleSubmission journal entries,
                ' oldest first, and a NULL SampleSubmissionSent counts as unsent. intMax is an
                ' Integer turned into text, so for example 50 yields TOP(50).
                Using objCommand As SqlCommand = SqlCommandFactory.Create("SELECT TOP(" + intMax.ToString + ") j.[JournalID], j.[RecordID] AS [SampleCode], j.[JournalDate] AS [SampleSubmissionDate] FROM [Journal] j
                            WHERE j.[JournalType] = 'SampleSubmission' AND ISNULL(j.[SampleSubmissionSent], 0) = 0 
                            ORDER BY j.[JournalDate] ASC;", scConnection, Nothing)
                    Dim dsAdapter As New SqlDataAdapter(objCommand)
                    dsSamples = New DataSet
                    dsAdapter.Fill(dsSamples, "tTransactions")
                End Using
            Catch ex As Exception
                Logging.Log.LogError(ex.ToString())
            End Try

            ' On error the DataSet created at the start is returned with no tables, so callers
            ' test Tables.Count before reading Tables(0).
            Return dsSamples
        End Function

        Public Shared Function GetSampleSubmissions(ByVal scConnection As SqlConnection)
            Dim dsSamples As New DataSet

            Try
                ' Builds one row per unsent submission entry, with the submitter's name and the
                ' earliest production date of the bags linked to the sample. The LEFT JOINs keep
                ' entries that have no employee, sample or bag match, and in those cases
                ' SubmittedBy or DateProduced come back NULL, which the report code checks for.
                ' Grouping by the journal columns collapses several bags into one row, and the
                ' entry's date and time are split into separate columns.
                Using objCommand As SqlCommand = SqlCommandFactory.Create("SELECT j.[JournalID], j.[RecordID] AS [SampleCode], j.[JournalDate] AS [SampleSubmissionDate], j.[GroupingID], CONVERT(DATE, MIN(b.[BagProducedDate])) AS [DateProduced], 
                            CONVERT(DATE, j.[JournalDate]) AS [SubmissionDate], CONVERT(TIME, j.[JournalDate]) AS [SubmissionTime], (e.[EmployeeFirstName] + ' ' + e.[EmployeeLastName]) As [SubmittedBy]
                            FROM [Journal] j
                            LEFT JOIN [Employee] e ON e.[EmployeeUserCode] = j.[JournalOperatorCode]
                            LEFT JOIN [Sample] s ON s.[SampleCode] = j.[RecordID]
                            LEFT JOIN [Bag] b ON b.[SampleGuid] = s.[SampleGuid]
                            WHERE j.[JournalType] = 'SampleSubmission' AND ISNULL(j.[SampleSubmissionSent], 0) = 0 
                            GROUP BY j.[JournalID], j.[RecordID], j.[JournalDate], j.[GroupingID], e.[EmployeeFirstName], e.[EmployeeLastName]
                            ORDER BY j.[JournalDate] ASC;", scConnection, Nothing)
                    Dim dsAdapter As New SqlDataAdapter(objCommand)
                    dsSamples = New DataSet
                    dsAdapter.Fill(dsSamples, "tTransactions")
                End Using
            Catch ex As Exception
                Logging.Log.LogError(ex.ToString())
            End Try

            Return dsSamples
        End Function

        ''' <summary>
        ''' Lays the given submission rows out three sample codes per report row and feeds that
        ''' table to the rptSampleSubmission.rpt template in the Reports folder under the
        ''' application directory. It then exports a PDF there under strFileName. Returns the full
        ''' path, or Nothing if the template is missing or loading or export fails.
        ''' </summary>
        Public Shared Function CreateSampleSubmissionPDFReport(dsSamples As DataRow(), strFileName As String) As String
            Dim crReportDocument As New ReportDocument()
            Dim strReportPath As String

            Dim strFilePath As String = Application.StartupPath
            Dim dsReport As New DataSet

            Dim dtSamples As New DataTable

            ' Column1 to Column3 each hold one sample code, so one report row shows up to three
            ' samples.
            Dim dcColumn1 As DataColumn = New DataColumn("Column1", GetType(String))
            Dim dcColumn2 As DataColumn = New DataColumn("Column2", GetType(String))
            Dim dcColumn3 As DataColumn = New DataColumn("Column3", GetType(String))
            Dim dcDateProduced As DataColumn = New DataColumn("DateProduced", GetType(Date))
            Dim dcSubmissionDate As DataColumn = New DataColumn("SubmissionDate", GetType(String))
            Dim dcSubmissionTime As DataColumn = New DataColumn("SubmissionTime", GetType(String))
            Dim dcSubmittedBy As DataColumn = New DataColumn("SubmittedBy", GetType(String))
            dtSamples.Columns.Add(dcColumn1)
            dtSamples.Columns.Add(dcColumn2)
            dtSamples.Columns.Add(dcColumn3)
            dtSamples.Columns.Add(dcDateProduced)
            dtSamples.Columns.Add(dcSubmissionDate)
            dtSamples.Columns.Add(dcSubmissionTime)
            dtSamples.Columns.Add(dcSubmittedBy)

            Dim intSampleCount As Integer = dsSamples.Count

            Dim sR As DataRow
            Dim intColumn As Integer = 0
            ' intColumn cycles through 1, 2 and 3: the first sample of each triple starts a new
            ' row, and the third adds that row to the table and resets the counter. With five
            ' samples, the first row gets codes 1 to 3 and is added on the third pass, and the
            ' second row gets codes 4 and 5 and is added after the loop.
            For Each R As DataRow In dsSamples
                intColumn += 1

                Select Case intColumn
                    Case 1
                        sR = dtSamples.NewRow()
                        ' The literal QC is removed from anywhere in the code, so QC1042 becomes
                        ' 1042.
                        sR("Column1") = R("SampleCode").ToString().Replace("QC", "")
                    Case 2
                        sR("Column2") = R("SampleCode").ToString().Replace("QC", "")
                    Case 3
                        sR("Column3") = R("SampleCode").ToString().Replace("QC", "")
                        dtSamples.Rows.Add(sR)
                        intColumn = 0
                End Select

                ' These run on every pass, including after the row has already been added, because
                ' sR still refers to the same row. Each report row therefore keeps the date, time
                ' and submitter of the last of its samples that had a value for them.
                If R("DateProduced") IsNot DBNull.Value Then sR("DateProduced") = R("DateProduced")
                If R("SubmissionDate") IsNot DBNull.Value Then sR("SubmissionDate") = R("SubmissionDate")
                If R("SubmissionTime") IsNot DBNull.Value Then sR("SubmissionTime") = R("SubmissionTime")
                If R("SubmittedBy") IsNot DBNull.Value Then sR("SubmittedBy") = R("SubmittedBy")

            Next

            ' A partly filled last row is added only here. When the count is a multiple of three,
            ' the counter is already 0 and nothing extra is added. With no input rows intColumn
            ' stays 0 and the table is empty.
            If intColumn > 0 And intColumn < 3 Then
                dtSamples.Rows.Add(sR)
            End If

            dsReport.Tables.Add(dtSamples)

            Try
                strReportPath = IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "Reports", "rptSampleSubmission.rpt")
                If Not File.Exists(strReportPath) Then
                    Logging.Log.LogError("Report file " & strReportPath & " does not exists.")
                    Return Nothing
                End If

                crReportDocument.Load(strReportPath)
                crReportDocument.SetDataSource(dsReport.Tables(0))

                strFilePath = IO.Path.Combine(strFilePath, strFileName)
                ' Collapses doubled backslashes in the combined path.
                strFilePath = strFilePath.Replace("\\", "\")

                crReportDocument.ExportToDisk(ExportFormatType.PortableDocFormat, strFilePath)

            Catch ex As Exception
                Logging.Log.LogError(ex.Message)
                Return Nothing
            Finally
                ' This runs on every exit, including the early return for a missing template, so
                ' the report document is always closed and disposed.
                crReportDocument.Close()
                crReportDocument.Dispose()
            End Try

            Return strFilePath
        End Function

        ''' <summary>
        ''' Writes one worksheet row per submission row under a header row of Prefix, SampleNumber
        ''' and Suffix. Prefix and Suffix are always empty, and SampleNumber is the sample code
        ''' without QC. Returns the saved path under the application directory, or Nothing if
        ''' building or saving the workbook fails.
        ''' </summary>
        Public Shared Function CreateSampleSubmissionExcelReport(dsSamples As DataRow(), strFileName As String) As String
            Dim dsReport As New DataSet

            Dim strFilePath As String = Application.StartupPath

            Dim dtSamples As New DataTable
            Dim sR As DataRow

            Dim dcPrefix As DataColumn = New DataColumn("Prefix", GetType(String))
            Dim dcSampleNumber As DataColumn = New DataColumn("SampleNumber", GetType(String))
            Dim dcSuffix As DataColumn = New DataColumn("Suffix", GetType(String))
            dtSamples.Columns.Add(dcPrefix)
            dtSamples.Columns.Add(dcSampleNumber)
            dtSamples.Columns.Add(dcSuffix)

            For Each R As DataRow In dsSamples
                sR = dtSamples.NewRow()
                sR("Prefix") = ""
                sR("SampleNumber") = R("SampleCode").ToString().Replace("QC", "")
                sR("Suffix") = ""
                dtSamples.Rows.Add(sR)
            Next

            dsReport.Tables.Add(dtSamples)

            strFilePath = IO.Path.Combine(strFilePath, strFileName)
            strFilePath = strFilePath.Replace("\\", "\")

            Try
                Dim xlWorkbook As Workbook = New Workbook(CType(6, WorkbookFormat))

                Dim xlWorksheet As Worksheet = xlWorkbook.Worksheets.Add("Sample Submission")
                xlWorksheet.Rows(0).Cells(0).Value = "Prefix"
                xlWorksheet.Rows(0).Cells(1).Value = "SampleNumber"
                xlWorksheet.Rows(0).Cells(2).Value = "Suffix"

                ' Row 0 holds the headers, so data starts at row 1, and with three samples the
                ' rows used are 1 to 3.
                Dim intRowIndex As Integer = 1
                For Each Row As DataRow In dsReport.Tables(0).Rows
                    Dim RowCells As WorksheetCellCollection = xlWorksheet.Rows(intRowIndex).Cells
                    RowCells(0).Value = Row("Prefix")
                    RowCells(1).Value = Row("SampleNumber")
                    RowCells(2).Value = Row("Suffix")
                    intRowIndex += 1
                Next

                'finally, save the workbook to the file
                xlWorkbook.Save(strFilePath)
            Catch ex As Exception
                Logging.Log.LogError(ex.Message)
                Return Nothing
            End Try

            Return strFilePath
        End Function

        ''' <summary>
        ''' Marks the listed journal entries as sent by writing their GUIDs into an IN list. For two
        ''' IDs the clause reads IN ('id1','id2'), with each GUID in its default text form.
        ''' </summary>
        Public Shared Sub SetAsSent(ByVal scConnection As SqlConnection, lstJournalID As List(Of Guid))
            Try
                Using objCommand As SqlCommand = SqlCommandFactory.Create("UPDATE [Journal] SET [SampleSubmissionSent] = 1 WHERE [JournalID] IN ('" & String.Join("','", lstJournalID) & "');", scConnection, Nothing)
                    objCommand.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsDBSample.Update: Error updating record in table ""Sample"": " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Marks every journal row that shares the GroupingID as sent, which is the unit
        ''' EmailSampleSubmission mails. Once set, those rows drop out of both GetSampleSubmissions
        ''' queries.
        ''' </summary>
        Public Shared Sub SetAsSent(ByVal scConnection As SqlConnection, gGroupingID As Guid)
            Try
                Using objCommand As SqlCommand = SqlCommandFactory.Create("UPDATE [Journal] SET [SampleSubmissionSent] = 1 WHERE [GroupingID] = @GroupingID;", scConnection, Nothing)
                    objCommand.Parameters.Add("@GroupingID", SqlDbType.UniqueIdentifier).Value = gGroupingID
                    objCommand.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsDBSample.Update: Error updating record in table ""Sample"": " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Email Sample Submission
        ''' </summary>
        ''' <param name="strConnectionString">String value.</param>
        Public Shared Function EmailSampleSubmission(strConnectionString As String, emailService As IPluginEmailQueueService) As Boolean
            Dim lstBIMAssemblyGuid As New List(Of Guid)

            Dim strLastSyncDateC As String
            Dim intLastSyncPeriod As Integer

            Dim strSMSDBConnectionString As String

            Dim dsSamples As DataSet

            Dim templatePDFPath As String
            Dim templateExcelPath As String

            Dim strSMTPFrom As String
            Dim strSMTPTo As String

            Dim lstFiles As New List(Of String)

            Dim strSMTPEnableSSL As String

            ' Returns True when the run completes, even if some groups failed to send, because
            ' per-group send errors are caught inside the loop. It returns False only when an
            ' error reaches the outer handler, such as a bad connection string or a setting that
            ' cannot be converted.
            Try
                Using scConnection As New SqlConnection(strConnectionString)
                    scConnection.Open()

                    Dim strBIMConnectionString As String = clsConfig.GetValue(scConnection, "BIMConnectionString")

                    ' LastSyncPeriod is read as a number of months and made negative, with 6
                    ' months back as the default. For example, a setting of 3 gives -3: with no
                    ' valid LastSyncDate the date becomes three months before now, and otherwise
                    ' three months before the stored date.
                    intLastSyncPeriod = -6

                    Dim strLastSyncPeriod As String = clsConfig.GetValue(scConnection, "LastSyncPeriod")

                    If (Not String.IsNullOrEmpty(strLastSyncPeriod)) AndAlso (IsNumeric(strLastSyncPeriod)) Then
                        intLastSyncPeriod = CInt(strLastSyncPeriod) * (-1)
                    End If

                    Dim dtLastSyncDate As Date = Now.AddMonths(intLastSyncPeriod)

                    strLastSyncDateC = clsConfig.GetValue(scConnection, "LastSyncDate")

                    If (Not String.IsNullOrEmpty(strLastSyncDateC)) AndAlso (IsDate(strLastSyncDateC)) Then
                        dtLastSyncDate = CDate(strLastSyncDateC).AddMonths(intLastSyncPeriod)
                    End If

                    strSMSDBConnectionString = clsConfig.GetValue(scConnection, "SQLConnectionSMS")


                    '*****************************Email Properties*********************************
                    Logging.Log.LogInfo("Getting SMTP Details")

                    Dim SMTPServer = clsConfig.GetValue(scConnection, "SMTPServer")
                    Logging.Log.LogInfo("SMTP Server:" & SMTPServer)

                    Dim SMTPUser = clsConfig.GetValue(scConnection, "SMTPUser")
                    Logging.Log.LogInfo("SMTP User:" & SMTPUser)

                    Dim SMTPPassword = clsConfig.GetValue(scConnection, "SMTPPassword")
                    ' Only a mask is logged when the password is set, never the password itself.
                    Logging.Log.LogInfo("SMTP Password:" & If(String.IsNullOrEmpty(SMTPPassword), "", "********"))

                    strSMTPFrom = clsConfig.GetValue(scConnection, "SMTPEmailFrom")
                    Logging.Log.LogInfo("SMTP From:" & strSMTPFrom)

                    Dim strSMTPPort = clsConfig.GetValue(scConnection, "SMTPPort")
                    Dim iSMTPPort As Integer
                    ' A missing or non-numeric port leaves iSMTPPort at 0.
                    If (Not String.IsNullOrEmpty(strSMTPPort)) AndAlso (IsNumeric(strSMTPPort)) Then
                        iSMTPPort = CInt(strSMTPPort)
                    End If
                    Logging.Log.LogInfo("SMTP Port:" & strSMTPPort)

                    strSMTPEnableSSL = clsConfig.GetValue(scConnection, "SMTPEnableSSL")
                    Dim bSMTPEnableSSL As Boolean
                    ' CBool accepts text such as True, False or a number. Any other non-empty text
                    ' throws and ends the run through the outer handler, which returns False.
                    If (Not String.IsNullOrEmpty(strSMTPEnableSSL)) Then
                        bSMTPEnableSSL = CBool(strSMTPEnableSSL)
                    End If
                    Logging.Log.LogInfo("SMTP Enable SSL:" & strSMTPEnableSSL)

                    '******************************************************************************

                    scConnection.Close()
                End Using

                ' The recipient list and the submissions come from the database named by
                ' SQLConnectionSMS, read above from the main configuration, so that setting must
                ' be present.
                Using smsdbConnection As New SqlConnection(strSMSDBConnectionString)
                    smsdbConnection.Open()

                    strSMTPTo = clsConfig.GetConfigValue(smsdbConnection, "SMTPEmailTo")
                    Logging.Log.LogInfo("SMTP To:" & strSMTPTo)

                    dsSamples = clsSamples.GetSampleSubmissions(smsdbConnection)

                    If dsSamples.Tables.Count > 0 Then
                        Logging.Log.LogInfo("Sample Submission Count (" & CStr(dsSamples.Tables(0).Rows.Count) & ")")

                        If dsSamples.Tables(0).Rows.Count > 0 Then

                            ' Rows are sorted by submission date before Distinct, so the groups
                            ' are taken in the order of their submissions and each GroupingID
                            ' appears once.
                            Dim GroupID = (From row As DataRow In dsSamples.Tables(0).Rows
                                           Order By row.Field(Of Date)("SampleSubmissionDate")
                                           Select row.Field(Of Guid)("GroupingID")).Distinct().ToList()

                            For Each uID As Guid In GroupID

                                ' DataTable.Select picks this group's rows by comparing GroupingID
                                ' to the GUID text.
                                Dim dsSubmissionForm As DataRow() = dsSamples.Tables(0).Select("GroupingID = '" & uID.ToString + "'")
                                ' The name uses day, month, two-digit year, hour, minute and second.
                                Dim strSampleSubmissionPDFReport As String = "sample_submission_form_" & Now.ToString("ddMMyyHHmmss") & ".pdf"
                                ' Uses the same time stamp pattern as the PDF name, with an .xlsx
                                ' extension.
                                Dim strSampleSubmissionExcelReport As String = "sample_submission_form_" & Now.ToString("ddMMyyHHmmss") & ".xlsx"

                                templatePDFPath = clsSamples.CreateSampleSubmissionPDFReport(dsSubmissionForm, strSampleSubmissionPDFReport)
                                templateExcelPath = clsSamples.CreateSampleSubmissionExcelReport(dsSubmissionForm, strSampleSubmissionExcelReport)

                                ' If either report could not be made, no email is sent and the
                                ' group is not marked, so its rows are picked up again on the next
                                ' run.
                                If Not String.IsNullOrWhiteSpace(templatePDFPath) And Not String.IsNullOrWhiteSpace(templateExcelPath) Then
                                    Logging.Log.LogInfo("Sending Email")
                                    Dim email As MailMessage = New MailMessage()
                                    email.Subject = "Sample Submission Form " & Now.ToString("yyyy-MM-dd HH:mm:ss")
                                    email.Body = ""
                                    email.From = New MailAddress("a@a.com")
                                    email.Attachments.Add(New System.Net.Mail.Attachment(templatePDFPath, "application/pdf"))
                                    ' Each attached file is recorded so that the Finally at the
                                    ' end of the method deletes it.
                                    lstFiles.Add(templatePDFPath)

                                    email.Attachments.Add(New System.Net.Mail.Attachment(templateExcelPath, "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"))
                                    lstFiles.Add(templateExcelPath)

                                    Try
                                        ' strSMTPTo is passed to To.Add as given, so it may be one
                                        ' address or a comma-separated list.
                                        email.To.Add(strSMTPTo)
                                        emailService.Send(email)
                                        Logging.Log.LogInfo("Sample Submission Email sent... ([" & uID.ToString + "])")

                                        ' The group is marked sent only after Send returns. A send
                                        ' failure, or a failure here, is logged and the loop moves
                                        ' on to the next group.
                                        clsSamples.SetAsSent(smsdbConnection, uID)
                                        Logging.Log.LogInfo("Sample Submission Group set as sent... ([" & uID.ToString + "])")
                                    Catch ex As Exception
                                        Logging.Log.LogInfo(String.Format("Failed to send Email - {0}", ex.Message))
                                    Finally
                                        ' Disposing the message here releases the attachment file
                                        ' handles before DisposeFiles tries to delete the files.
                                        DisposeMail(email)
                                    End Try
                                End If
                            Next
                        End If
                    End If

                    smsdbConnection.Close()
                End Using

                Return True

            Catch ex As Exception
                Logging.Log.LogError(ex.ToString())
                EmailSampleSubmission = False
            Finally
                ' Runs on success and failure alike, deleting every report file that was attached
                ' to a message.
                DisposeFiles(lstFiles)
            End Try
        End Function

        ''' <summary>
        ''' Disposes each attachment and then the message, releasing the file streams the
        ''' attachments opened.
        ''' </summary>
        Private Shared Sub DisposeMail(mmMessage As MailMessage)
            For Each item In mmMessage.Attachments
                item.Dispose()
            Next

            mmMessage.Dispose()
            Logging.Log.LogInfo("Disposed Mail Message.")
        End Sub

        ''' <summary>
        ''' Deletes each listed file that still exists, and skips paths that are already gone
        ''' without raising an error.
        ''' </summary>
        Private Shared Sub DisposeFiles(lstFiles As List(Of String))
            For Each sFileName In lstFiles
                If System.IO.File.Exists(sFileName) Then
                    System.IO.File.Delete(sFileName)
                    Logging.Log.LogInfo(String.Format("Disposed File ({0})", sFileName))
                End If
            Next
        End Sub
#End Region

    End Class

#End Region

End Namespace
