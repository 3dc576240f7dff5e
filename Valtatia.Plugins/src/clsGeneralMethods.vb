' Collects stateless Shared helpers used across the plugins: lenient parsers that fall back to
' defaults, file and folder utilities, CSV and Excel readers and a CSV writer, a barcode check
' digit routine, email sending through Chilkat, System.Net.Mail or EmailProcessor, and SQL Server
' bulk helpers. The bulk path runs in a fixed order on one open connection. CreateTable builds a
' session temp table named #Source, BulkCopy loads the DataTable into it, UpdateFrom or InsertFrom
' applies it to the target, and DropTable removes it in a Finally block. The email senders change
' process-wide ServicePointManager settings. Option Compare Text makes = and Select Case string
' comparisons in this file case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Chilkat
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Infragistics.Documents
Imports Infragistics.Documents.Excel
Imports System.Net.Mail
Imports System.Globalization
Imports Valtatia.Barcoding
Imports Valtatia.Logging

Public Class clsGeneralMethods

#Region "Conversion"

  ''' <summary>
  ''' The Object argument is implicitly converted to String before Integer.TryParse runs. Text that
  ''' does not parse, such as "12.5" or "abc", returns intDefaultValue, which is -1 unless the
  ''' caller passes another value. A conversion that throws also lands in the Catch, so the function
  ''' returns a number instead of raising an error.
  ''' </summary>
  Public Shared Function ParseInteger(strValue As Object, Optional intDefaultValue As Integer = -1) As Integer
    Dim intNumber As Integer = 0
    Try
      If Integer.TryParse(strValue, intNumber) = True Then
        Return intNumber
      Else
        Return intDefaultValue
      End If
    Catch ex As Exception
      Return intDefaultValue
    End Try
  End Function

  ''' <summary>
  ''' Follows the same pattern as ParseInteger, but the default is 0. A failed parse therefore
  ''' cannot be told apart from a real "0" unless the caller passes a different objDefaultValue.
  ''' </summary>
  Public Shared Function ParseLong(strValue As Object, Optional objDefaultValue As Long = 0) As Long
    Dim lngNumber As Long = 0
    Try
      If Long.TryParse(strValue, lngNumber) = True Then
        Return lngNumber
      Else
        Return objDefaultValue
      End If
    Catch ex As Exception
      Return objDefaultValue
    End Try
  End Function

  ''' <summary>
  ''' The default is substituted before rounding, so a requested precision also applies to the
  ''' fallback value. An intDecimalPlaces of -1 skips rounding. With AwayFromZero, "2.345" at 2
  ''' places gives 2.35, where the framework's default banker's rounding would give 2.34.
  ''' </summary>
  Public Shared Function ParseDecimal(strValue As Object, Optional intDecimalPlaces As Integer = -1, Optional objDefaultValue As Decimal = 0) As Decimal
    Dim decNumber As Decimal = 0
    Try
      If Not Decimal.TryParse(strValue, decNumber) Then
        decNumber = objDefaultValue
      End If
      If intDecimalPlaces <> -1 Then decNumber = Math.Round(decNumber, intDecimalPlaces, MidpointRounding.AwayFromZero)
      Return decNumber
    Catch ex As Exception
      Return objDefaultValue
    End Try
  End Function

  ''' <summary>
  ''' DBNull is checked first, so database nulls return the default. Boolean.TryParse accepts only
  ''' the words True and False, in any case and with surrounding spaces. Values like "1", "yes" or
  ''' "Y" therefore fall back to blnDefaultValue. SendEmail relies on this to read its StartTLS flag
  ''' from text such as "TRUE".
  ''' </summary>
  Public Shared Function ParseBoolean(objValue As Object, Optional blnDefaultValue As Boolean = False) As Boolean
    Dim blnResult As Boolean
    If objValue Is DBNull.Value Then
      Return blnDefaultValue
    End If
    If Boolean.TryParse(objValue, blnResult) = False Then
      blnResult = blnDefaultValue
    End If
    Return blnResult
  End Function

  ''' <summary>
  ''' A value that cannot be parsed returns the current date and time rather than a sentinel.
  ''' Callers cannot detect a failed parse from the result. Passing Nothing as the format throws at
  ''' Trim, and the Catch turns that into Date.Now as well.
  ''' </summary>
  Public Shared Function ParseDateTime(objValue As Object, Optional strDateFormat As String = "") As Date
    Dim dtmResult As Date
    Try
      If strDateFormat.Trim.Length > 0 Then
        ' Passing Nothing as the provider makes TryParseExact use the current culture for month
        ' and day names and separators.
        If Date.TryParseExact(objValue, strDateFormat, Nothing, System.Globalization.DateTimeStyles.None, dtmResult) = False Then
          dtmResult = Date.Now
        End If
      Else
        If Date.TryParse(objValue, dtmResult) = False Then
          dtmResult = Date.Now
        End If
      End If
    Catch ex As Exception
      Return Date.Now
    End Try
    Return dtmResult
  End Function

#End Region

#Region "DirectoryAndFiles"

  ''' <summary>
  ''' Returns True only when the folder already existed. When the folder is missing and
  ''' blnCreateDirectory is True, it is created, but the result is still False. Callers that need to
  ''' know whether the path is usable afterwards must not treat False as failure.
  ''' </summary>
  Public Shared Function CheckDirectory(strDirectoryPath As String, Optional blnCreateDirectory As Boolean = True) As Boolean

    Dim blnCheckDirectory As Boolean = False
    Try
      If Directory.Exists(strDirectoryPath) Then
        blnCheckDirectory = True
      Else
        If blnCreateDirectory Then
          Directory.CreateDirectory(strDirectoryPath)
        End If
      End If

    Catch ex As Exception
      Throw ex
    End Try

    Return blnCheckDirectory
  End Function

  ''' <summary>
  ''' A missing file counts as success. On an exception the delete is retried after a one-second
  ''' sleep, up to intRetry further times. With the default of 3, that is four attempts and about
  ''' three seconds of waiting. If the last attempt fails, the sub exits without signalling the
  ''' failure.
  ''' </summary>
  Public Shared Sub DeleteFile(strFilePath As String, Optional intRetry As Integer = 3)

    Dim intLoop As Integer = 0

    Do
      Try
        If File.Exists(strFilePath) Then
          File.Delete(strFilePath)
        End If
        Exit Do
      Catch ex As Exception
        If intLoop < intRetry Then
          'increment loop and then wait for 1 second before retrying
          intLoop += 1
          Threading.Thread.Sleep(1000)
        Else
          'last issue, just exit
          Exit Do
        End If
      End Try
    Loop

  End Sub

#End Region

#Region "TextReadWrite"

  ''' <summary>
  ''' With blnAppend False any existing file is replaced. StreamWriter writes UTF-8 here. Any I/O
  ''' error returns False instead of throwing, so the caller must check the result.
  ''' </summary>
  Public Shared Function WriteFile(strFilePath As String, strContent As String, Optional blnAppend As Boolean = False) As Boolean

    Try
      Using swFile As New System.IO.StreamWriter(strFilePath, blnAppend)
        swFile.Write(strContent)
        swFile.Close()
      End Using
      Return True
    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' An unreadable or missing file returns an empty string. This is indistinguishable from reading
  ''' a genuinely empty file.
  ''' </summary>
  Public Shared Function ReadFile(strFilePath As String) As String

    Dim strData As String = ""
    Try
      Using sr As StreamReader = New StreamReader(strFilePath)
        strData = sr.ReadToEnd()
      End Using
    Catch ex As Exception
      Return strData
    End Try

    Return strData

  End Function

#End Region

#Region "ExportToCSV"

  ''' <summary>
  ''' The whole CSV is built as a single string and written in one call, so memory grows with the
  ''' table size. Encoding.Default writes in the system's default code page rather than UTF-8.
  ''' Header names are written as they are, with no quoting.
  ''' </summary>
  Public Shared Sub ExportTableToCSV(path As String, dtData As DataTable, Optional blnIncludeHeader As Boolean = True, Optional blnWithDoubleQuote As Boolean = True)
    Try
      Using sw As New StreamWriter(path, False, Encoding.Default)

        Dim strColumnHeader As String = ""
        Dim strData As String = ""
        Dim strCSVContent As String = ""

        'Add Columns
        If blnIncludeHeader = True Then
          For Each column As DataColumn In dtData.Columns
            strColumnHeader += column.ColumnName + ","
          Next
          'Remove last comma
          strColumnHeader = strColumnHeader.TrimEnd(",")
          strColumnHeader &= vbCrLf
        End If

        For i As Integer = 0 To dtData.Rows.Count - 1
          Dim dr As DataRow = dtData.Rows(i)
          If blnWithDoubleQuote Then
            ' Quoted mode wraps every String cell in double quotes and doubles any embedded quote.
            ' For example, He said "hi" becomes "He said ""hi""". Non-string values such as
            ' numbers and dates are written through ToString without quotes.
            strData &= String.Join(",", dr.ItemArray.Select(Function(rw) If(TypeOf rw Is String, String.Format("""{0}""", rw.ToString().Replace("""", """""")), (rw.ToString())))
              )
          Else
            ' Minimal mode quotes a String cell only when it contains a comma or a double quote.
            ' For example, a,b becomes "a,b" and plain text stays bare, which keeps the output
            ' readable while still parsing correctly.
            strData &= String.Join(",", dr.ItemArray.Select(Function(rw) If(TypeOf rw Is String AndAlso (rw.ToString().Contains(",") OrElse rw.ToString().Contains("""")), String.Format("""{0}""", rw.ToString().Replace("""", """""")), (rw.ToString())))
              )
          End If

          strData &= vbCrLf
        Next

        strCSVContent = strColumnHeader & strData
        sw.Write(strCSVContent)
        sw.Close()
        sw.Dispose()
      End Using
    Catch ex As Exception
      Throw ex
    End Try

  End Sub

#End Region

#Region "ReadFromText"

  ''' <summary>
  ''' Reads a comma-delimited file in which quoted fields may contain commas, and returns every
  ''' value as text. The first record either names the columns (trimmed, typed String) or is treated
  ''' as data under generated names Field_0, Field_1 and so on. Later records wider than the current
  ''' table grow it. For example, with header "A,B", a row "1,2,3" adds a column Field_2. Shorter
  ''' rows leave their missing columns null. Duplicate header names make Columns.Add throw.
  ''' </summary>
  Public Shared Function ReadTextFileToDataTable(strFilePath As String, strTableName As String, blnContainsHeader As Boolean) As DataTable

    Dim strTempColumn As String
    Dim dtData As New DataTable(strTableName)

    Using objTextFilePaser As New Microsoft.VisualBasic.FileIO.TextFieldParser(strFilePath)
      objTextFilePaser.TextFieldType = FileIO.FieldType.Delimited
      objTextFilePaser.SetDelimiters(",")
      objTextFilePaser.HasFieldsEnclosedInQuotes = True

      Dim intRowCount As Integer = 1
      Dim intColumnCount As Integer = 0
      Dim astrValues As String()
      Dim intArrayColumnCount As Integer

      While Not objTextFilePaser.EndOfData

        'get current line of text
        astrValues = objTextFilePaser.ReadFields
        ' intRowCount only decides whether the current record is the first. Once past one it just
        ' keeps counting.
        If intRowCount = 1 Then
          If blnContainsHeader Then
            intColumnCount = astrValues.Length
            For Each strColHeader As String In astrValues
              strTempColumn = strColHeader
              strTempColumn = strTempColumn.Trim
              dtData.Columns.Add(New DataColumn(strTempColumn, GetType(String)))
            Next
            intRowCount += 1
            ' The header record is consumed here, so it never becomes a data row.
            Continue While
          Else
            intColumnCount = astrValues.Length
            For n As Integer = 0 To intColumnCount - 1
              dtData.Columns.Add(New DataColumn("Field_" & n))
            Next
          End If
        End If

        intArrayColumnCount = astrValues.Length

        ' Extra columns are named by their position. This keeps Rows.Add from failing when a
        ' record has more values than the table has columns.
        If intArrayColumnCount > intColumnCount Then
          For c As Integer = intColumnCount To intArrayColumnCount - 1
            dtData.Columns.Add(New DataColumn("Field_" & c))
            intColumnCount += 1
          Next
        End If

        dtData.Rows.Add(astrValues)
        intRowCount += 1

      End While

    End Using


    Return dtData

  End Function

#End Region

#Region "ReadFromExcel"

  ''' <summary>
  ''' Reads only the first worksheet of the workbook through the Infragistics Excel API. The number
  ''' of columns comes from the last cell present in row 0, as its ColumnIndex + 1. Cells past that
  ''' width in later rows are ignored. Row 0 supplies the header text or generated names Column_0,
  ''' Column_1 and so on. Data starts at row 1 when there is a header and at row 0 otherwise. When
  ''' no table name is given, the worksheet's name is used.
  ''' </summary>
  Public Shared Function ReadExcelIntoDataTableInfragistic(strFilePath As String, blnHasHeaderRow As Boolean, Optional strTableName As String = "", Optional blnAllowSpaceInHeader As Boolean = True) As DataTable

    Dim dtData As New DataTable(strTableName)
    Dim intStartRowIndex As Integer = 0
    Dim intNumberOfColumns As Integer = 0

    Try
      Dim objWb = Workbook.Load(strFilePath, Nothing)
      If objWb IsNot Nothing Then
        Dim objWs As Worksheet = objWb.Worksheets(0)
        If objWs IsNot Nothing Then

          'Set Table name
          If strTableName.Trim.Length = 0 Then
            dtData.TableName = objWs.Name
          End If

          'Get the row count
          Dim objRow As WorksheetRow = objWs.Rows(0)
          If objRow IsNot Nothing Then
            intNumberOfColumns = objRow.Cells.Last.ColumnIndex + 1
          End If

          For i As Integer = 0 To intNumberOfColumns - 1
            Dim objCell As WorksheetCell = objRow.Cells(i)
            Dim strColName As String = ""
            If blnHasHeaderRow Then
              strColName = objCell.GetText
              ' With spaces disallowed, " Gross Wt - kg" is trimmed, spaces become underscores,
              ' then hyphens do, giving "Gross_Wt___kg".
              If blnAllowSpaceInHeader = False Then
                strColName = strColName.Trim.Replace(" ", "_")
                strColName = strColName.Trim.Replace("-", "_")
              End If
              intStartRowIndex = 1
            Else
              strColName = "Column_" & i.ToString
            End If
            ' Columns.Add with only a name creates String columns, so cell values are stored as
            ' text whatever their Excel type.
            dtData.Columns.Add(strColName)
          Next

          For i As Integer = intStartRowIndex To objWs.Rows.Count - 1

            Dim lstColumns = New List(Of Object)
            For j As Integer = 0 To intNumberOfColumns - 1
              Dim objCell As WorksheetCell = objWs.Rows(i).Cells(j)
              ' Value holds the raw cell content, so an empty cell contributes Nothing to the row
              ' array.
              lstColumns.Add(objCell.Value)
            Next
            dtData.Rows.Add(lstColumns.ToArray)

          Next

        End If

      End If

    Catch ex As Exception
      Throw ex
    End Try


    Return dtData
  End Function

  ''' <summary>
  ''' Reads the sheet through the Jet (.xls) or ACE (.xlsx) OLE DB provider, which must be installed
  ''' on the machine. Any other extension throws before a connection is made. HDR controls whether
  ''' the first row becomes the column names. The connection and adapter are released in the Finally
  ''' block on both success and failure.
  ''' </summary>
  Public Shared Function ReadExcelIntoDatasetOleDB(strFilePath As String, blnHasHeaderRow As Boolean) As DataTable

    Dim strSQL As String
    Dim dtRptData As DataTable
    Dim strConnection As String = ""
    Dim strOLECon As OleDb.OleDbConnection
    Dim strOLEDadp As OleDb.OleDbDataAdapter
    Dim strOLECmd As OleDb.OleDbCommand
    ' The extension is lower-cased, and comparisons here are case-insensitive anyway, so ".XLSX"
    ' is accepted.
    Dim strFileType As String = Path.GetExtension(strFilePath).ToString().ToLower()

    Try
      'check if file is excel, else throw an error
      If strFileType.Trim() = ".xls" Or strFileType.Trim() = ".xlsx" Then
        Dim strHeaderRow As String = "HDR=No"
        If blnHasHeaderRow Then
          strHeaderRow = "HDR=Yes"
        End If
        'create connectionstring and connect
        If strFileType.Trim() = ".xls" Then
          ' IMEX=1 tells the Jet driver to read columns that mix numbers and text as text.
          strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFilePath & ";Extended Properties=""Excel 8.0;" & strHeaderRow & ";IMEX=1"""
        ElseIf strFileType.Trim() = ".xlsx" Then
          strConnection = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFilePath & ";Extended Properties=""Excel 12.0;" & strHeaderRow & ";IMEX=2"""
        End If

        strOLECon = New OleDb.OleDbConnection(strConnection)
        If strOLECon.State = ConnectionState.Closed Then
          strOLECon.Open()
        End If
        'Create command and adapter
        Dim WorksheetObject As Object = strOLECon.GetSchema("Tables").Rows(0)("TABLE_NAME")
        strSQL = String.Format("SELECT * FROM [{0}]", WorksheetObject)

        strOLECmd = New OleDb.OleDbCommand(strSQL, strOLECon)
        strOLEDadp = New OleDb.OleDbDataAdapter(strOLECmd)
        dtRptData = New DataTable(CStr(WorksheetObject))
        strOLEDadp.Fill(dtRptData)
      Else
        dtRptData = Nothing
        Throw New Exception("Error wrong file type. Only excel files allowed")
      End If
    Catch ex As Exception
      Throw ex
    Finally
      If strOLEDadp IsNot Nothing Then
        strOLEDadp.Dispose()
      End If
      If strOLECon IsNot Nothing Then
        strOLECon.Close()
        strOLECon.Dispose()
      End If
    End Try
    Return dtRptData

  End Function

#End Region

#Region "CheckDigitCalculation"

  ''' <summary>
  ''' Returns a modulo-10 check digit for strBarcode, which is given without its check digit. The
  ''' branch is chosen by comparing strBarcode.Length + 1 with the EnumUCCGS1 members. A length that
  ''' matches none of them leaves the total at 0, so the function returns 0. Any non-digit character
  ''' makes CDbl throw.
  ''' </summary>
  Public Shared Function CheckDigitCalculation(strBarcode As String) As Integer

    Dim intTotal As Integer
    Dim intCheckDigit As Integer
    ' A VB array declared with an upper bound of Length has Length + 1 slots. The extra last slot
    ' receives "" from Mid and is skipped by the IsNullOrEmpty checks.
    Dim strTemp(strBarcode.Length) As String
    Dim i As Integer

    'populating the array with the barcode number
    For intCheckDigit = 0 To strBarcode.Length
      strTemp(intCheckDigit) = Mid(strBarcode, intCheckDigit + 1, 1)
    Next

    Select Case strBarcode.Length + 1

      ' Counting from the left starting at index 0, even positions are weighted 3 and odd
      ' positions 1. For "1234567" the sum is 3+2+9+4+15+6+21 = 60.
      Case EnumUCCGS1.EAN_8BAR
        For i = 0 To strTemp.Length - 1
          If Not String.IsNullOrEmpty(strTemp(i)) Then
            If i Mod 2 = 0 Then
              'if divisible by 2 it will give remainder zero
              intTotal = CDbl(strTemp(i)) * 3 + intTotal
            Else
              intTotal = CDbl(strTemp(i)) * 1 + intTotal
            End If
          End If
        Next

      Case EnumUCCGS1.EAN_12_UPC_A_BAR
        For i = 0 To strTemp.Length - 1
          If Not String.IsNullOrEmpty(strTemp(i)) Then
            If i Mod 2 = 0 Then
              intTotal = CDbl(strTemp(i)) * 3 + intTotal
            Else
              intTotal = CDbl(strTemp(i)) * 1 + intTotal
            End If
          End If
        Next

      ' This branch reverses the weights, using 1 on even positions and 3 on odd positions, unlike
      ' the other branches.
      Case EnumUCCGS1.UPC_E_BAR_CODE_SYMBOL
        For i = 0 To strTemp.Length - 1
          If Not String.IsNullOrEmpty(strTemp(i)) Then
            If i Mod 2 = 0 Then
              intTotal = CDbl(strTemp(i)) * 1 + intTotal
            Else
              intTotal = CDbl(strTemp(i)) * 3 + intTotal
            End If
          End If
        Next

      Case EnumUCCGS1.EAN_14_ITF_14_BAR
        For i = 0 To strTemp.Length - 1
          If Not String.IsNullOrEmpty(strTemp(i)) Then
            If i Mod 2 = 0 Then
              intTotal = CDbl(strTemp(i)) * 3 + intTotal
            Else
              intTotal = CDbl(strTemp(i)) * 1 + intTotal
            End If
          End If
        Next

      Case EnumUCCGS1.SSCC_18_BAR
        For i = 0 To strTemp.Length - 1
          If Not String.IsNullOrEmpty(strTemp(i)) Then
            If i Mod 2 = 0 Then
              intTotal = CDbl(strTemp(i)) * 3 + intTotal
            Else
              intTotal = CDbl(strTemp(i)) * 1 + intTotal
            End If
          End If
        Next

      Case Else
        'several symbology doesn't have checkdigits
    End Select

    ' Only the last decimal digit of the total matters. A total of 39 gives 9, so the check digit
    ' is 10 - 9 = 1. A total of 60 gives 0, which is kept as 0 instead of becoming 10.
    Dim CD_TEMP As Integer = CInt(intTotal.ToString.Substring(intTotal.ToString.Length - 1))
    intCheckDigit = CD_TEMP

    If intCheckDigit > 0 Then
      intCheckDigit = 10 - intCheckDigit
    End If

    'return checkdigit

    Return intCheckDigit

  End Function

#End Region

#Region "Email"

  ''' <summary>
  ''' Sends one message either through Chilkat, when strEmailMethod is "Chilkat" in any case, or
  ''' through System.Net.Mail for every other value, including the default "Exchange". strTo, strCCs
  ''' and strBCCs must not be Nothing, because Replace is called on them before anything else. The
  ''' process-wide security protocol is set to TLS 1.2 for all later connections as well.
  ''' </summary>
  Public Shared Sub SendEmail(strSMTPServer As String, intSMTPPort As Integer, blnSMTPUseSSL As Boolean,
                              strSMTPUser As String, strSMTPPassword As String, strFrom As String,
                              strTo As String, strSubject As String, strBody As String, Optional strEmailMethod As String = "Exchange",
                              Optional blnIsHTMLBody As Boolean = True, Optional lstAttachments As List(Of String) = Nothing,
                              Optional strCCs As String = "", Optional strBCCs As String = "", Optional strChilkatCode As String = "",
                               Optional strSMTPEnableStartTLS As String = "TRUE")

    strTo = strTo.Replace(";", ",")
    strCCs = strCCs.Replace(";", ",")
    strBCCs = strBCCs.Replace(";", ",")
    Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

    EnvironmentHelper.IsDebug()

    If UCase(strEmailMethod) = "CHILKAT" Then
      Dim objMailMan As New MailMan()
      Dim objEmail As New Email
      Dim strCode As String = strChilkatCode

      ' The unlock code comes from the caller through strChilkatCode.
      objMailMan.UnlockComponent(strCode)
      objMailMan.SmtpHost = strSMTPServer
      objMailMan.SmtpPort = intSMTPPort
      objMailMan.SmtpUsername = strSMTPUser
      objMailMan.SmtpPassword = strSMTPPassword
      objMailMan.SmtpAuthMethod = ""
      objMailMan.SmtpSsl = blnSMTPUseSSL
      objMailMan.StartTLS = ParseBoolean(strSMTPEnableStartTLS)

      ' CC and BCC are added only when the text contains an @, so empty strings or placeholder
      ' text are skipped instead of raising address errors.
      If InStr(strCCs, "@", CompareMethod.Text) > 0 Then
        objEmail.AddMultipleCC(strCCs)
      End If

      If InStr(strBCCs, "@", CompareMethod.Text) > 0 Then
        objEmail.AddMultipleBcc(strBCCs)
      End If

      objEmail.From = strFrom
      objEmail.AddMultipleTo(strTo)
      objEmail.Subject = strSubject
      ' On this path blnIsHTMLBody and strSMTPEnableStartTLS apart from StartTLS are not
      ' consulted; the body is assigned as given.
      objEmail.Body = strBody

      ' Attach a file to be sent with the email.
      If Not lstAttachments Is Nothing AndAlso lstAttachments.Count > 0 Then
        objEmail.AddFileAttachment(lstAttachments(0))
      End If

      ' Chilkat reports failure through a False return rather than an exception, so LastErrorText
      ' is raised as a plain Exception. Unlike the SMTP path, it is not wrapped.
      If Not objMailMan.SendEmail(objEmail) Then
        Throw New Exception(objMailMan.LastErrorText)
      End If

    Else
      Try
        Using objSmtpClient As New SmtpClient
          objSmtpClient.Host = strSMTPServer
          objSmtpClient.Port = intSMTPPort
          objSmtpClient.EnableSsl = blnSMTPUseSSL
          ' When either the user or the password is empty, an empty NetworkCredential is used
          ' instead of a partial login.
          If String.IsNullOrEmpty(strSMTPUser) Or String.IsNullOrEmpty(strSMTPPassword) Then
            objSmtpClient.Credentials = New Net.NetworkCredential
          Else
            objSmtpClient.Credentials = New Net.NetworkCredential(strSMTPUser, strSMTPPassword)
          End If

          Using msgMail As New MailMessage
            msgMail.From = New MailAddress(strFrom)
            If InStr(strCCs, "@", CompareMethod.Text) > 0 Then
              msgMail.CC.Add(strCCs)
            End If
            If InStr(strBCCs, "@", CompareMethod.Text) > 0 Then
              msgMail.Bcc.Add(strBCCs)
            End If

            ' MailAddressCollection.Add throws on an empty or malformed list. The outer Catch then
            ' wraps that error as "SendEmail error: ...".
            msgMail.[To].Add(strTo)
            msgMail.Subject = strSubject
            msgMail.Body = strBody
            msgMail.IsBodyHtml = blnIsHTMLBody

            If lstAttachments IsNot Nothing AndAlso lstAttachments.Count > 0 Then
              For Each strAttachmentPath As String In lstAttachments
                Dim msgAttachment As New Net.Mail.Attachment(strAttachmentPath)
                msgMail.Attachments.Add(msgAttachment)
              Next
            End If

            ' The callback is stored in a static ServicePointManager property, so it also governs
            ' every other TLS connection the process opens. It accepts a server certificate only
            ' when there are no SSL policy errors.
            System.Net.ServicePointManager.ServerCertificateValidationCallback =
                            New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

            ' A send failure is logged as fatal and wrapped, and then the outer Catch wraps it
            ' again. The caller sees a message such as "SendEmail error: SMTP CLient Send Email
            ' error: <cause>" with the original exception two levels down.
            Try
              objSmtpClient.Send(msgMail)
            Catch ex1 As Exception
              Log.LogFatal("SMTP CLient Send Email error: " & ex1.Message, ex1)
              Throw New System.ApplicationException("SMTP CLient Send Email error: " & ex1.Message, ex1)
            End Try
          End Using

        End Using

      Catch ex2 As Exception
        Throw New System.ApplicationException("SendEmail error: " & ex2.Message, ex2)
      End Try

    End If

  End Sub

  ''' <summary>
  ''' Builds a MailMessage and hands it to EmailProcessor with strConnectionString, either saved as
  ''' a draft or sent, depending on blnIsDraftEmail. Recipient lists accept semicolons or commas and
  ''' are trimmed. At most one attachment path is supported.
  ''' </summary>
  Public Shared Sub SendEmail_V2(strConnectionString As String, strFrom As String, strTo As String, strSubject As String, strBody As String, Optional blnIsHTMLBody As Boolean = True,
                                 Optional strAttachment As String = "", Optional strCCs As String = "", Optional strBCCs As String = "", Optional blnIsDraftEmail As Boolean = False)

    strTo = strTo.Replace(";", ",").Trim
    strCCs = strCCs.Replace(";", ",").Trim
    strBCCs = strBCCs.Replace(";", ",").Trim

    ' Only CR+LF pairs become <br> in HTML bodies. A lone LF stays in the text.
    If blnIsHTMLBody Then
      strBody = strBody.Replace(vbCrLf, "<br>")
      strBody = strBody.Replace(vbNewLine, "<br>")
    End If

    Try
      Using objMessage As New MailMessage()

        objMessage.From = New MailAddress(strFrom)

        'CC
        If InStr(strCCs, "@", CompareMethod.Text) > 0 Then
          objMessage.CC.Add(strCCs)
        End If

        'BCC
        If InStr(strBCCs, "@", CompareMethod.Text) > 0 Then
          objMessage.Bcc.Add(strBCCs)
        End If

        'TO
        objMessage.[To].Add(strTo)
        'Subject
        objMessage.Subject = strSubject

        objMessage.Body = strBody
        objMessage.IsBodyHtml = blnIsHTMLBody

        If Not String.IsNullOrEmpty(strAttachment) Then
          ' adding attachment
          Dim objAttachment As Attachment
          objAttachment = New System.Net.Mail.Attachment(strAttachment)
          objMessage.Attachments.Add(objAttachment)
        End If

        ' This sets the same process-wide certificate callback as SendEmail, accepting only
        ' certificates with no policy errors.
        System.Net.ServicePointManager.ServerCertificateValidationCallback =
                        New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

        ' A failure inside EmailProcessor is logged and wrapped here, then logged and wrapped
        ' again by the outer Catch. It therefore appears twice in the log, and the message prefix
        ' is repeated. Failures while building the message, such as a bad address, are logged
        ' once.
        Try
          If blnIsDraftEmail Then
            EmailProcessor.SendDraft(strConnectionString, objMessage, Nothing, Nothing, Nothing, Nothing)
          Else
            EmailProcessor.Send(strConnectionString, objMessage, Nothing, Nothing, Nothing, Nothing)
          End If
        Catch exEmail As Exception
          Log.LogError("clsEmail.SendEmail_V2 - EmailProcessor.Send Error", exEmail)
          Throw New System.ApplicationException("clsEmail.SendEmail_V2 - EmailProcessor.Send Error: " & exEmail.Message, exEmail)
        End Try


      End Using

    Catch ex As Exception
      Log.LogError("clsEmail.SendEmail_V2 - EmailProcessor.Send Error", ex)
      Throw New System.ApplicationException("clsEmail.SendEmail_V2 - EmailProcessor.Send Error: " & ex.Message, ex)
    End Try

  End Sub

  Private Shared Function SendDev(ByVal strSMTPUser As String, ByVal strSMTPPassword As String, ByVal strFrom As String,
                                  ByVal strTo As String, ByVal strSubject As String, ByVal strBody As String,
                                  Optional ByVal blnIsHTMLBody As Boolean = True, Optional ByVal lstAttachments As List(Of String) = Nothing,
                                  Optional strCCs As String = "", Optional strBCCs As String = "")

    Try
      Using objSmtpClient As New SmtpClient
        objSmtpClient.Host = My.Settings.DefaultSmtpHostDev
        objSmtpClient.Port = My.Settings.DefaultSmtpPortDev
        objSmtpClient.EnableSsl = False
        If String.IsNullOrEmpty(strSMTPUser) Or String.IsNullOrEmpty(strSMTPPassword) Then
          objSmtpClient.Credentials = New Net.NetworkCredential
        Else
          objSmtpClient.Credentials = New Net.NetworkCredential(strSMTPUser, strSMTPPassword)
        End If

        Using msgMail As New MailMessage
          msgMail.From = New MailAddress(strFrom)
          If InStr(strCCs, "@", CompareMethod.Text) > 0 Then
            msgMail.CC.Add(strCCs)
          End If
          If InStr(strBCCs, "@", CompareMethod.Text) > 0 Then
            msgMail.Bcc.Add(strBCCs)
          End If

          msgMail.[To].Add(strTo)
          msgMail.Subject = strSubject
          msgMail.Body = strBody
          msgMail.IsBodyHtml = blnIsHTMLBody

          If lstAttachments IsNot Nothing AndAlso lstAttachments.Count > 0 Then
            For Each strAttachmentPath As String In lstAttachments
              Dim msgAttachment As New Net.Mail.Attachment(strAttachmentPath)
              msgMail.Attachments.Add(msgAttachment)
            Next
          End If

          objSmtpClient.Send(msgMail)
        End Using

      End Using

    Catch ex As Exception
    End Try


  End Function

  ''' <summary>
  ''' Returns True only when SslPolicyErrors is None. A name mismatch, an untrusted chain or a
  ''' missing certificate rejects the connection.
  ''' </summary>
  Private Shared Function ValidateServerCertificate(ByVal sender As Object,
                                                    ByVal certificate As X509Certificate,
                                                    ByVal chain As X509Chain,
                                                    ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
    Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
  End Function

#End Region

#Region "BulkCopy"

  ''' <summary>
  ''' Doubles closing brackets so a name can sit inside [ ]. For example, a]b becomes a]]b, and
  ''' [a]]b] then names a]b. Nothing becomes an empty string. Callers must add the surrounding
  ''' brackets themselves.
  ''' </summary>
  Private Shared Function EscapeIdentifier(strName As String) As String
    Return If(strName, "").Replace("]", "]]")
  End Function

  ''' <summary>
  ''' Runs a statement built by SqlCommandFactory on an already open connection. Any exception is
  ''' swallowed, so callers get no signal that the statement failed.
  ''' </summary>
  Public Shared Sub ExecuteSQLQuery(sqlConn As SqlConnection, strSQL As String)

    Try
      Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
        sqlCmd.ExecuteNonQuery()
      End Using
    Catch ex As Exception
    End Try

  End Sub

  Public Shared Sub UpdateTableFieldDefault(sqlConn As SqlConnection, strTableName As String, strFieldName As String, objValue As Object)

    Try
      Using sqlCmd As SqlCommand = SqlCommandFactory.Create(String.Concat("UPDATE [", EscapeIdentifier(strTableName), "] SET [", EscapeIdentifier(strFieldName), "] = @FieldValue ",
                                                                                    "WHERE [", EscapeIdentifier(strFieldName), "] IS NULL"), sqlConn, Nothing)
        sqlCmd.Parameters.Add(New SqlParameter("@FieldValue", objValue))
        sqlCmd.ExecuteNonQuery()
      End Using
    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Generates and runs CREATE TABLE from a DataTable's schema. The table name is used unbracketed,
  ''' which lets "#Source" create a session temp table. A column of type Int32 named ID with
  ''' AutoIncrement seed 1 and step 1 that disallows nulls becomes "[ID]  int  IDENTITY(1,1)  NOT
  ''' NULL ,". With no columns the statement has no column list, and the server rejects it.
  ''' </summary>
  Public Shared Sub CreateTable(scConnection As SqlConnection, strTableName As String, dtTable As DataTable)
    Dim strCreateTable As String = String.Concat("CREATE TABLE ", strTableName, "(")

    For i As Integer = 0 To dtTable.Columns.Count - 1
      strCreateTable += vbLf & " [" & EscapeIdentifier(dtTable.Columns.Item(i).ColumnName) & "] "
      Select Case dtTable.Columns.Item(i).DataType.ToString
        Case "System.Int32"
          strCreateTable &= " int "
        Case "System.Int64"
          strCreateTable += " bigint "
        Case "System.Int16"
          strCreateTable += " smallint"
        Case "System.Byte"
          strCreateTable += " tinyint"
        Case "System.Decimal"
          strCreateTable += " decimal(28, 10) "
        Case "System.DateTime"
          strCreateTable += " datetime2(7) "
        Case "System.Boolean"
          strCreateTable += " bit "
        Case "System.Guid"
          strCreateTable += " uniqueidentifier "
        Case "System.String"
          ' String columns always become nvarchar(max), whatever their MaxLength.
          strCreateTable += " nvarchar(max) "
        Case Else
          ' Types not listed above, such as Char or Double, fall through to nvarchar. The column's
          ' MaxLength sets the size, and -1 maps to max.
          strCreateTable += String.Format(" nvarchar({0}) ", If(dtTable.Columns.Item(i).MaxLength = -1, "max", dtTable.Columns.Item(i).MaxLength.ToString))
      End Select

      If dtTable.Columns.Item(i).AutoIncrement Then
        strCreateTable += " IDENTITY(" & dtTable.Columns.Item(i).AutoIncrementSeed.ToString & "," &
        dtTable.Columns.Item(i).AutoIncrementStep.ToString & ") "
      End If

      If Not dtTable.Columns.Item(i).AllowDBNull Then
        strCreateTable &= " NOT NULL "
      End If

      strCreateTable &= ","
    Next

    ' Drops the trailing comma left by the loop before closing the column list.
    strCreateTable = strCreateTable.Substring(0, strCreateTable.Length - 1) & vbLf & ")"
    Using scCreate As SqlCommand = SqlCommandFactory.Create(strCreateTable, scConnection, Nothing)
      scCreate.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' The name is unescaped and unbracketed, matching the temp table name given to CreateTable.
  ''' </summary>
  Public Shared Sub DropTable(scConnection As SqlConnection, strTableName As String)
    Using scCreate As SqlCommand = SqlCommandFactory.Create(String.Concat("DROP TABLE ", strTableName, ";"), scConnection, Nothing)
      scCreate.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Copies the whole DataTable into strDestTable on the open connection. The 18000-second timeout
  ''' allows up to five hours. Columns are mapped by name, so column order need not match the
  ''' destination. Every DataTable column must exist in the destination table.
  ''' </summary>
  Public Shared Sub BulkCopy(scConnection As SqlConnection, strDestTable As String, dtInsert As DataTable)

    Using bcopy As New SqlBulkCopy(scConnection)
      bcopy.BulkCopyTimeout = 18000
      bcopy.DestinationTableName = "[" & EscapeIdentifier(strDestTable) & "]"
      For Each dcColumn As DataColumn In dtInsert.Columns
        bcopy.ColumnMappings.Add(dcColumn.ColumnName, dcColumn.ColumnName)
      Next
      bcopy.WriteToServer(dtInsert)
    End Using

  End Sub

  ''' <summary>
  ''' Runs a joined UPDATE and returns the number of rows affected. With table tblItem, ID ItemID
  ''' and fields Name and Qty, the text is UPDATE d SET d.[Name] = s.[Name], d.[Qty] = s.[Qty]FROM
  ''' [tblItem] d INNER JOIN [#Source] s ON d.[ItemID] = s.[ItemID]; Both arrays need at least one
  ''' entry, or indexing element 0 throws. Rows with no match in the source are left unchanged.
  ''' </summary>
  Public Shared Function UpdateFrom(scConnection As SqlConnection, strTable As String, arrIDs As String(), astrFields As String(), strSourceTable As String) As Integer

    Dim strIsAnyChange As Integer = 0

    strTable = EscapeIdentifier(strTable)
    strSourceTable = EscapeIdentifier(strSourceTable)
    arrIDs = arrIDs.Select(AddressOf EscapeIdentifier).ToArray
    astrFields = astrFields.Select(AddressOf EscapeIdentifier).ToArray

    'Updates data in the table from the given table with data from the source table
    'e.g ("SELECT [CertID], [CertNumber], [CertDate] INTO #Source FROM [tblCertificateOfOrigin]")
    Dim strUpdateFrom As String = "UPDATE d "
    strUpdateFrom &= String.Concat("SET d.[", astrFields(0), "] = s.[", astrFields(0), "]")
    For i As Integer = 1 To astrFields.Length - 1
      strUpdateFrom &= String.Concat(", d.[", astrFields(i), "] = s.[", astrFields(i), "]")
    Next
    strUpdateFrom &= "FROM [" & strTable & "] d INNER JOIN [" & strSourceTable & "] s ON d.[" & arrIDs(0) & "] = s.[" & arrIDs(0) & "]"
    For i As Integer = 1 To arrIDs.Length - 1
      strUpdateFrom &= " AND d.[" & arrIDs(i) & "] = s.[" & arrIDs(i) & "]"
    Next
    strUpdateFrom &= ";"

    Using scNewData As SqlCommand = SqlCommandFactory.Create(strUpdateFrom, scConnection, Nothing)
      strIsAnyChange = scNewData.ExecuteNonQuery()
    End Using

    Return strIsAnyChange

  End Function

  ''' <summary>
  ''' Inserts every source row and returns the ID columns produced for each inserted row, captured
  ''' through OUTPUT INSERTED and filled into a DataTable. For example, with IDs {ItemID} and fields
  ''' {Name, Qty} it runs INSERT INTO [tblItem] ([Name],[Qty])OUTPUT [INSERTED].[ItemID] SELECT
  ''' [Name],[Qty] FROM #Source; The source name is inserted as is, without escaping or brackets.
  ''' </summary>
  Public Shared Function InsertFrom(scConnection As SqlConnection, strTable As String, arrIDs As String(), astrFields As String(), strSourceTable As String) As DataTable

    Dim dtIDsInserted As New DataTable(strTable)

    strTable = EscapeIdentifier(strTable)
    arrIDs = arrIDs.Select(AddressOf EscapeIdentifier).ToArray
    astrFields = astrFields.Select(AddressOf EscapeIdentifier).ToArray

    'Inserts data to the table with data from the source table, returns the new IDs
    'e.g ("SELECT [CertID], [CertNumber], [CertDate] INTO #Source FROM [tblCertificateOfOrigin]")
    Using scNewData As SqlCommand = SqlCommandFactory.Create("INSERT INTO [" & strTable & "] ([" & String.Join("],[", astrFields) & "])" &
                                                             "OUTPUT [INSERTED].[" & String.Join("], [INSERTED].[", arrIDs) & "] " &
                                                             "SELECT [" & String.Join("],[", astrFields) & "] " &
                                                             "FROM " & strSourceTable & ";", scConnection, Nothing)
      Using sdaTemp As New SqlDataAdapter(scNewData)
        sdaTemp.Fill(dtIDsInserted)
      End Using
    End Using

    Return dtIDsInserted

  End Function

  ''' <summary>
  ''' Updates strTableName from dtTable in one set-based statement and returns the row count. The
  ''' temp table exists only in this connection's session, so scConnection must stay open across all
  ''' steps. Because the name #Source is fixed, two of these bulk calls cannot overlap on one
  ''' connection. arrIDs must match the column names exactly in case, since array Contains is
  ''' case-sensitive.
  ''' </summary>
  Public Shared Function BulkUpdate(scConnection As SqlConnection, strTableName As String, arrIDs As String(), dtTable As DataTable, Optional blnIncludeID As Boolean = False) As Integer

    Dim intIsAnyChange As Integer = 0

    Try
      'Create Temporary Source Table to save the existing data, it will automatically delete upon closing connection
      CreateTable(scConnection, "#Source", dtTable)
      BulkCopy(scConnection, "#Source", dtTable)

      Dim astrFields() As String = (From dcCol As DataColumn In dtTable.Columns Where Not arrIDs.Contains(dcCol.ColumnName)).Select(Function(dcCol) dcCol.ColumnName).ToArray
      ' With blnIncludeID the key columns are also assigned. They are set to the values they were
      ' joined on, so only the other columns actually change.
      If blnIncludeID Then astrFields = (From dcCol As DataColumn In dtTable.Columns).Select(Function(dcCol) dcCol.ColumnName).ToArray

      intIsAnyChange = UpdateFrom(scConnection, strTableName, arrIDs, astrFields, "#Source")

    Finally
      'Make sure temp table would be dropped
      DropTable(scConnection, "#Source")
    End Try

    Return intIsAnyChange

  End Function

  ''' <summary>
  ''' Works like BulkUpdate, but inserts every row of dtTable and returns the generated values of
  ''' the arrIDs columns, one row per inserted record. Without blnIncludeID the key columns are left
  ''' out of the INSERT, so the database must supply them, for example through identity columns.
  ''' </summary>
  Public Shared Function BulkInsert(scConnection As SqlConnection, strTableName As String, arrIDs As String(), dtTable As DataTable, Optional blnIncludeID As Boolean = False) As DataTable

    Dim dtIDsInserted As New DataTable(strTableName)

    Try
      'Create Temporary Source Table to save the existing data, it will automatically delete upon closing connection
      CreateTable(scConnection, "#Source", dtTable)
      BulkCopy(scConnection, "#Source", dtTable)

      Dim astrFields() As String = (From dcCol As DataColumn In dtTable.Columns Where Not arrIDs.Contains(dcCol.ColumnName)).Select(Function(dcCol) dcCol.ColumnName).ToArray
      If blnIncludeID Then astrFields = (From dcCol As DataColumn In dtTable.Columns).Select(Function(dcCol) dcCol.ColumnName).ToArray

      dtIDsInserted = InsertFrom(scConnection, strTableName, arrIDs, astrFields, "#Source")

    Finally
      'Make sure temp table would be dropped
      DropTable(scConnection, "#Source")
    End Try

    Return dtIDsInserted

  End Function

#End Region

#Region "Others"

  ''' <summary>
  ''' Assembles a SQL Server connection string, using Windows authentication when blnUseWindowAuth
  ''' is True and a SQL login otherwise. There is no declared return type, so the result is typed
  ''' Object while holding a String. Server SRV, database DB and timeout 30 with Windows
  ''' authentication give "Data Source=SRV; Initial Catalog=DB; Integrated Security=true;Connection
  ''' Timeout=30".
  ''' </summary>
  Public Shared Function BuildConnectionString(blnUseWindowAuth As Boolean,
                                               strServerName As String,
                                               strDBName As String,
                                               strConnectionTimeout As String,
                                               Optional strUsername As String = "",
                                               Optional strUserPass As String = "")
    Dim strConnection As String = ""
    If blnUseWindowAuth = True Then
      strConnection = "Data Source=" & strServerName & "; Initial Catalog=" & strDBName &
                      "; Integrated Security=true;Connection Timeout=" & strConnectionTimeout
    Else
      strConnection = "Data Source=" & strServerName & "; Initial Catalog=" &
                      strDBName & "; User ID=" & strUsername & "; Password=" & strUserPass & ";Connection Timeout=" & strConnectionTimeout
    End If
    Return strConnection

  End Function

  ''' <summary>
  ''' Maps DBNull to the Integer 0 and returns every other value unchanged, including Nothing, which
  ''' IsDBNull does not treat as a database null.
  ''' </summary>
  Public Shared Function ConvertNullToZero(objData As Object)
    Try
      If IsDBNull(objData) Then
        Return 0
      Else
        Return objData
      End If

    Catch ex As Exception
      Throw ex
    End Try

  End Function

  ''' <summary>
  ''' Strips a fixed set of punctuation, quotes and brackets from the text. Characters not listed,
  ''' such as periods, hyphens, underscores and spaces, are kept. For example, "O'Neil &amp; Co."
  ''' becomes "ONeil  Co." with the two spaces that surrounded the ampersand.
  ''' </summary>
  Public Shared Function RemoveInvChars(strData As String) As String

    Try
      strData = Replace(strData, "'", "")
      strData = Replace(strData, "&", "")
      strData = Replace(strData, "?", "")
      strData = Replace(strData, "~", "")
      strData = Replace(strData, "@", "")
      strData = Replace(strData, ",", "")
      strData = Replace(strData, "%", "")
      strData = Replace(strData, "#", "")
      strData = Replace(strData, "/", "")
      strData = Replace(strData, "\", "")
      strData = Replace(strData, "|", "")
      strData = Replace(strData, "*", "")
      strData = Replace(strData, "[", "")
      strData = Replace(strData, "]", "")
      strData = Replace(strData, ">", "")
      strData = Replace(strData, "<", "")
      strData = Replace(strData, "{", "")
      strData = Replace(strData, "}", "")
      strData = Replace(strData, "+", "")
      strData = Replace(strData, "=", "")
      strData = Replace(strData, ";", "")
      strData = Replace(strData, ":", "")
      strData = Replace(strData, Chr(34), "")   ''removing double (") quotations

      Return strData

    Catch ex As Exception
      Throw ex
    End Try

  End Function

  ''' <summary>
  ''' Splits on single spaces and takes the upper-cased first character of each non-empty word.
  ''' Repeated spaces produce empty parts, which are skipped, so "north  east line" gives "NEL".
  ''' </summary>
  Public Shared Function GetTextInitials(strText As String) As String

    Dim strInitials As String = ""
    Dim arrLetters() As String = strText.Split(" ")
    For Each strInit As String In arrLetters
      If strInit.Length > 0 Then
        strInitials &= strInit(0).ToString.ToUpper
      End If
    Next

    Return strInitials

  End Function

  ''' <summary>
  ''' Turns plain text into a Crystal Reports formula string literal in single quotes. Lines are
  ''' split on LF, stray CR or LF characters are trimmed from each piece, and the pieces are joined
  ''' with Chr(10) &amp; Chr(13). Apostrophes are emitted as Chr(39) so they cannot end the literal.
  ''' For example, "it's" CR LF "ok" becomes 'it' &amp; Chr(39) &amp; 's' &amp; Chr(10) &amp;
  ''' Chr(13) &amp; 'ok'.
  ''' </summary>
  Public Shared Function TranslateStringToCRFormula(ByVal strValue As String) As String

    Dim intCount As Integer
    Dim strResult As String = "'"

    Try

      intCount = 0
      For Each strPart As String In strValue.Split(vbLf)
        strPart = strPart.Trim(vbCrLf.ToCharArray)
        If intCount > 0 Then
          strResult &= "' & Chr(10) & Chr(13) & '"
        End If

        intCount += 1

        strPart = strPart.Replace("'", "' & Chr(39) & '")
        strResult &= strPart
      Next
      strResult &= "'"

      Return strResult

    Catch ex As Exception
      Throw ex
    End Try

  End Function

  ''' <summary>
  ''' Returns the given weekday in the following Monday-to-Sunday week, keeping the time of day.
  ''' Sunday is renumbered 7 so the week runs Monday 1 to Sunday 7. The offset therefore ranges from
  ''' 1 to 13 days. A Wednesday start asking for Monday gives 1 - 3 + 7 = 5 days. A Sunday start
  ''' asking for Monday gives 1 - 7 + 7 = 1 day.
  ''' </summary>
  Public Shared Function GetDateOfNextWeek(dtmStartDate As Date, day As DayOfWeek) As Date
    Dim dow As Integer = day
    Dim startDow As Integer = CInt(dtmStartDate.DayOfWeek)

    dow = If(dow = CInt(DayOfWeek.Sunday), 7, dow)
    startDow = If(startDow = CInt(DayOfWeek.Sunday), 7, startDow)

    Dim offset As Integer = CInt(dow - startDow + 7)
    Return dtmStartDate.AddDays(offset)
  End Function

  ''' <summary>
  ''' Extracts numeric pallet numbers from a note after the first "PALLET NO" label, matched
  ''' case-insensitively. For example, "Pallet Nos: 101, 102,103 - urgent" becomes " 101, 102,103 -
  ''' URGENT" once the label is removed. Digits and commas are then collected, spaces are skipped,
  ''' and the scan stops at "-", giving 101, 102 and 103. The label must end in a colon. Otherwise
  ''' its own letters stop the scan at once, and an empty list is returned. A note without the label
  ''' also returns an empty list.
  ''' </summary>
  Public Shared Function GetPalletIDsFromOrderDetailNote(strOrderDetailNote As String) As List(Of String)

    Dim lstPalletIDs As New List(Of String)
    Dim intStartPos As Integer
    Dim strPallet As String
    Dim arrStrings As String()

    'Check for PALLET NO: in remarks
    strOrderDetailNote = strOrderDetailNote.ToUpper
    intStartPos = InStr(strOrderDetailNote, "PALLET NO", CompareMethod.Text)
    If intStartPos > 0 Then
      'Remove slack length
      strOrderDetailNote = Mid(strOrderDetailNote, intStartPos)
      'Remove text portion
      strOrderDetailNote = Replace(strOrderDetailNote, "PALLET NO:", "", , , CompareMethod.Text)
      strOrderDetailNote = Replace(strOrderDetailNote, "PALLET NOS:", "", , , CompareMethod.Text)
      'Recreate string with pallet numbers only
      strPallet = strOrderDetailNote
      strOrderDetailNote = ""
      For i As Integer = 0 To strPallet.Length - 1
        If IsNumeric(strPallet(i)) = True Then         'Pallet
          strOrderDetailNote &= strPallet(i)
        ElseIf strPallet(i) = "," Then   'Separator
          strOrderDetailNote &= strPallet(i)
        ElseIf strPallet(i) = " " Then   'Space
          '      and continue
        Else
          'Exit here
          Exit For
        End If
      Next
      'Create array of the values
      arrStrings = Split(strOrderDetailNote, ",")
      For Each strString As String In arrStrings
        ' Empty entries from doubled or trailing commas are skipped, so "101,,102," yields only
        ' 101 and 102.
        If Not String.IsNullOrEmpty(strString) AndAlso IsNumeric(strString) Then
          lstPalletIDs.Add(strString)
        End If
      Next
    End If

    Return lstPalletIDs

  End Function

  ''' <summary>
  ''' Clears Crystal Reports leftovers from the folder in the TEMP environment variable. It returns
  ''' at once when that folder has no files. Every file whose full path contains "rpt" or ".tmp" in
  ''' any case is deleted. Each failure is ignored separately, so locked files do not stop the rest,
  ''' and any other error is swallowed.
  ''' </summary>
  Public Shared Sub DeleteCrystalTempFiles()

    Try
      'First we check whether the Temp folder actually contains any file
      'There are problems with report engine critically missing files in the Temp folder
      'Also if the temp folder was deleted then we should bug out due to missing path
      Dim dirDirectory As New DirectoryInfo(Environment.GetEnvironmentVariable("TEMP"))
      If Not dirDirectory.EnumerateFiles.Any Then Exit Sub

      Dim strFile As String

      'Delete crystal temp files *.rpt and *.tmp
      For Each strFile In Directory.GetFiles(Environment.GetEnvironmentVariable("TEMP"))
        Try
          If InStr(strFile, "rpt", CompareMethod.Text) > 0 Or InStr(strFile, ".tmp", CompareMethod.Text) > 0 Then File.Delete(strFile)
        Catch
        End Try
      Next

      'Delete left over empty directories
      For Each strFile In Directory.GetDirectories(Environment.GetEnvironmentVariable("TEMP"))
        Try
          ' Directory.Delete without the recursive flag removes only empty folders. Non-empty ones
          ' throw, are skipped, and remain.
          If InStr(strFile, "rpt", CompareMethod.Text) > 0 Then Directory.Delete(strFile)
        Catch
        End Try
      Next

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Compares the name with each installed printer after trimming and upper-casing both sides. "
  ''' office laser " therefore matches an installed printer named "Office Laser".
  ''' </summary>
  Public Shared Function IsPrinterExisting(strPrinterName As String) As Boolean

    Dim blnPrinterExisting As Boolean = False

    'Check if printer exist
    Dim objPrinter As String = (From objInstalledPrinters As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters Where objInstalledPrinters.Trim.ToUpper = strPrinterName.Trim.ToUpper).FirstOrDefault
    If objPrinter IsNot Nothing Then
      blnPrinterExisting = True
    End If

    Return blnPrinterExisting

  End Function

#End Region

End Class
