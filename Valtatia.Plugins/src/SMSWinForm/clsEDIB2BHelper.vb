Option Compare Text

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Net.Http
Imports Valtatia.Logging
Imports System.Net


Namespace SMSWinForm
  ''' <summary>
  ''' Drives one EDI cycle per call: DownloadFiles fills the local download folder that ImportPO
  ''' reads. CreatePOA, CreateASN, CreateInvoice and SendPOFAControl write files into the local
  ''' upload folder that UploadFiles sends. The export steps chain through order flags. CreateASN
  ''' (outside the MVB mode) needs OrderPOAUploaded = 1, and CreateInvoice needs a non-blank
  ''' OrderASNNumber, which only CreateASN writes. Running them out of order leaves orders waiting
  ''' until a later run.
  ''' </summary>
  Public Class clsEDIB2BHelper

    ''' <summary>
    ''' The e-mail settings are Shared, so every instance sees one copy. Each constructor call
    ''' reloads them through LoadConfiguration, replacing the values an earlier instance loaded.
    ''' </summary>
    Private Shared m_strSMTPServer As String = ""
    Private Shared m_strSMTPPort As String = ""
    ''' <summary>
    ''' Nullable so that "not loaded yet" is distinct from False. The e-mail senders call .Value,
    ''' which relies on LoadConfiguration having run at least once.
    ''' </summary>
    Private Shared m_blnUseSSL As Boolean?
    Private Shared m_strSMTPUser As String = ""
    Private Shared m_strSMTPPass As String = ""
    Private Shared m_strEmailFrom As String = ""
    Private Shared m_blnIsHTMLBody As Boolean?
    Private Shared m_strEmailMethod As String = ""
    Private Shared m_strChilkatCode As String = ""
    Private Shared m_strSMTPEnableStartTLS As String = ""
    Private Shared m_strEmailToImportFailed As String = ""
    Private Shared m_strEmailSubjectImportFailed As String = ""
    Private Shared m_strEmailBodyImportFailed As String = ""
    Private Shared m_strEmailToImportSuccess As String = ""
    Private Shared m_strEmailSubjectImportSuccess As String = ""
    Private Shared m_strEmailBodyImportSuccess As String = ""


    Private Sub CallRenvariaCostcoScript()
      Try
        ' ServicePointManager settings are process-wide, so these two assignments also apply to
        ' every later request made anywhere in the process. The Or adds TLS 1.2 to the protocols
        ' already enabled instead of replacing them.
        ServicePointManager.CertificatePolicy = New clsMyCertPolicy()
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

        ' The target URL comes from SMS config and is read with the instance connection string.
        ' The call therefore uses whichever database this instance was built with.
        Dim requestUri As String = clsSMSConfig.GetValue(m_strConnectionString_SMS, "CostcoOrderReminderURL")
        Dim userName As String = "odata"
        Dim password As String = "PASSWORD_PLACEHOLDER"

        ' Basic authentication encodes "user:password" as ASCII bytes and then as Base64. For
        ' example, "a:b" becomes the header value "Basic YTpi".
        Dim byteArray As Byte() = Encoding.ASCII.GetBytes(userName & ":" & password)

        Using request As New HttpRequestMessage(HttpMethod.Post, requestUri)
          request.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(byteArray))

          Using client As New HttpClient()
            ' GetAwaiter().GetResult() blocks until the POST completes and rethrows the original
            ' exception, not an AggregateException, so the HttpRequestException handler can match
            ' it. The response is disposed unread. SendAsync does not throw on an error status
            ' code, so only transport-level failures are logged.
            Using response As HttpResponseMessage = client.SendAsync(request).GetAwaiter().GetResult()
            End Using
          End Using
        End Using

      Catch hEx As HttpRequestException
        Log.LogError("CallRenvariaCostcoScript HttpRequestException Error:" + hEx.InnerException.Message)
      Catch ex As Exception
        Log.LogError("CallRenvariaCostcoScript HttpRequestException Error:" + ex.Message)
      End Try

    End Sub


    ''' <summary>
    ''' Builds an HTML failure report and sends it with the failed files attached. Unlike the
    ''' success mail, there is no Try here, so a send failure propagates to ImportPO's outer
    ''' handler. An empty or whitespace message sends nothing, which is how ImportPO skips the mail
    ''' when every file imported cleanly.
    ''' </summary>
    Private Sub SendImportErrorEmail(strErrorMessage As String, lstErrorEDIFilesPath As List(Of String))
      If strErrorMessage.Trim.Length > 0 Then
        ' Line breaks become <br> tags because the mail is sent with the HTML flag set to True.
        strErrorMessage = strErrorMessage.Replace(vbCrLf, "<br>").Replace(vbCrLf, "<br>")

        Dim strBody As String = ""
        ' A red bar heads the body so failures stand out from the green-barred success mail.
        strBody &= "<div style='background-color: #ff0000; width:200px; height: 30px'>&nbsp;</div>"
        strBody &= "<br><br>"
        strBody &= m_strEmailBodyImportFailed

        ' The configured template carries an [ErrorMessage] token where the collected errors go. A
        ' literal [CR][LF] token in the stored template becomes a real line break.
        strBody = strBody.Replace("[ErrorMessage]", strErrorMessage)
        strBody = strBody.Replace("[CR][LF]", vbCrLf)
        If strBody.Trim.Length = 0 Then strBody = strErrorMessage

        strBody &= "<br><br>"
        ' A send timestamp in day/month/year 24-hour form is appended after the template.
        strBody &= DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")

        clsGeneralMethods.SendEmail(m_strSMTPServer, m_strSMTPPort, m_blnUseSSL.Value,
                                    m_strSMTPUser, m_strSMTPPass, m_strEmailFrom, m_strEmailToImportFailed,
                                    m_strEmailSubjectImportFailed, strBody, m_strEmailMethod, True, lstErrorEDIFilesPath,
                                     "", "", m_strChilkatCode, m_strSMTPEnableStartTLS)
      End If

    End Sub


    ''' <summary>
    ''' Mirrors SendImportErrorEmail but needs both a message and a configured recipient, and
    ''' attaches nothing. Every exception is swallowed, so a mail problem never interrupts the
    ''' caller.
    ''' </summary>
    Private Sub SendImportSuccessEmail(strSuccessMessage As String)
      Try
        ' An empty SMTPEmailToEDIImportSuccess setting turns success mails off entirely.
        If strSuccessMessage.Trim.Length > 0 AndAlso m_strEmailToImportSuccess.Trim.Length > 0 Then
          strSuccessMessage = strSuccessMessage.Replace(vbCrLf, "<br>").Replace(vbCrLf, "<br>")

          Dim strBody As String = ""
          strBody &= "<div style='background-color: #008000; width:200px; height: 30px'>&nbsp;</div>"
          strBody &= "<br><br>"
          strBody &= m_strEmailBodyImportSuccess

          strBody = strBody.Replace("[SuccessMessage]", strSuccessMessage)
          strBody = strBody.Replace("[CR][LF]", vbCrLf)
          If strBody.Trim.Length = 0 Then strBody = strSuccessMessage

          strBody &= "<br><br>"
          strBody &= DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")

          clsGeneralMethods.SendEmail(m_strSMTPServer, m_strSMTPPort, m_blnUseSSL.Value,
                                      m_strSMTPUser, m_strSMTPPass, m_strEmailFrom, m_strEmailToImportSuccess,
                                      m_strEmailSubjectImportSuccess, strBody, m_strEmailMethod, True, Nothing,
                                       "", "", m_strChilkatCode, m_strSMTPEnableStartTLS)
        End If
      Catch ex As Exception
        'Don't throw exception if sending success email fails
      End Try


    End Sub


    ''' <summary>
    ''' Reads every SMTP and template setting into the Shared fields over one SMS connection.
    ''' Missing keys fall back to the defaults given here, and keys without a default take whatever
    ''' GetValue returns. Any failure is rethrown, so a bad connection string or decryption error
    ''' makes the constructor throw. The True return value is only reached on success.
    ''' </summary>
    Private Function LoadConfiguration() As Boolean
      Try

        Using connSMS As New SqlConnection(m_strConnectionString_SMS)
          connSMS.Open()

          m_strSMTPServer = clsSMSConfig.GetValue(connSMS, "SMTPServer")
          m_strSMTPPort = clsSMSConfig.GetValue(connSMS, "SMTPPort")
          m_blnUseSSL = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(connSMS, "SMTPEnableSSL"), False)
          m_strSMTPUser = clsSMSConfig.GetValue(connSMS, "SMTPUser")
          ' The stored SMTP password is encrypted. It is decrypted once here and kept in memory
          ' for every later send.
          m_strSMTPPass = mdlGeneralCryptography.DESDecryptString(clsSMSConfig.GetValue(connSMS, "SMTPPassword"))
          m_blnIsHTMLBody = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(connSMS, "DefaultEmailBodyFormatHTML"), False)
          m_strEmailMethod = clsSMSConfig.GetValue(connSMS, "EmailMethod", "Exchange")
          m_strChilkatCode = clsSMSConfig.GetValue(connSMS, "ChilkatCode", "")
          m_strSMTPEnableStartTLS = clsSMSConfig.GetValue(connSMS, "SMTPEnableStartTLS", "True")

          m_strEmailFrom = clsSMSConfig.GetValue(connSMS, "SMTPEmailFromEDI", "")

          m_strEmailSubjectImportSuccess = clsSMSConfig.GetValue(connSMS, "SMTPEmailSubjectEDIImportSuccess", "[Success] EDI Importing Log")
          ' The default success template contains the [SuccessMessage] token that
          ' SendImportSuccessEmail replaces.
          m_strEmailBodyImportSuccess = clsSMSConfig.GetValue(connSMS, "SMTPEmailBodyEDIImportSuccess", "Hi there,<br><br>These file(s) have been imported successfully<br><br>[SuccessMessage]<br>")
          m_strEmailToImportSuccess = clsSMSConfig.GetValue(connSMS, "SMTPEmailToEDIImportSuccess", "")

          m_strEmailSubjectImportFailed = clsSMSConfig.GetValue(connSMS, "SMTPEmailSubjectEDIImportFailed", "[Failed] EDI Importing Log")
          ' The default failure template contains the [ErrorMessage] token that
          ' SendImportErrorEmail replaces, and tells the reader to move corrected files from Error
          ' back for retry.
          m_strEmailBodyImportFailed = clsSMSConfig.GetValue(connSMS, "SMTPEmailBodyEDIImportFailed", "Hi there,<br><br>There are some errors in EDI Importing these file(s)<br><br>[ErrorMessage]<br><h3><b>Please correct file's data in the Error folder and move it back to the Processing folder to retry it.</b></h3>")

          m_strEmailToImportFailed = clsSMSConfig.GetValue(connSMS, "SMTPEmailToEDIImportFailed", "")

          connSMS.Close()
        End Using
      Catch ex As Exception
        Throw ex
      End Try
      Return True
    End Function


    ''' <summary>
    ''' The two connection strings are per instance, while the mail settings above are Shared. PCS
    ''' is opened by several methods, but the queries and updates shown here all run on the SMS
    ''' connection.
    ''' </summary>
    Private m_strConnectionString_PCS As String = ""
    Private m_strConnectionString_SMS As String = ""
    ''' <summary>
    ''' Kept exactly as passed and may be Nothing when the caller omits it.
    ''' </summary>
    Private m_dicParameters As Dictionary(Of String, String) = Nothing
    Public Sub New(ByVal strPCSConnection As String, ByVal strSMSConnection As String, Optional ByVal dicParameters As Dictionary(Of String, String) = Nothing)
      m_strConnectionString_PCS = strPCSConnection
      m_strConnectionString_SMS = strSMSConnection
      m_dicParameters = dicParameters

      ' Loading configuration in the constructor means a misconfigured mail setup fails at
      ' construction rather than later inside an import.
      LoadConfiguration()
    End Sub


#Region "Download/Upload file from/to EDI server"

    ''' <summary>
    ''' Pulls every file from the remote root folder and from each active group's EDI subfolder into
    ''' one flat local folder for ImportPO. A remote file is deleted only after a successful
    ''' download. Every error is logged, never thrown.
    ''' </summary>
    Public Sub DownloadFiles()

      Using connSMS As New SqlConnection(m_strConnectionString_SMS)
        Try
          connSMS.Open()

          Dim strFTPHost As String = clsSMSConfig.GetValue(connSMS, "FTPHost", "")
          Dim strFTPPort As String = clsSMSConfig.GetValue(connSMS, "FTPPort", "22")
          Dim strFTPUser As String = clsSMSConfig.GetValue(connSMS, "FTPUsername", "")
          Dim strFTPPass As String = clsSMSConfig.GetValue(connSMS, "FTPPassword", "")
          Dim strRemoteDownloadFolder As String = clsSMSConfig.GetValue(connSMS, "FTPRemoteDownloadFolder", "")

          Dim strLocalDownloadFolder As String = clsSMSConfig.GetValue(connSMS, "FTPLocalDownloadFolder", "")
          Dim strChilkatCode As String = clsSMSConfig.GetValue(connSMS, "ChilkatSFTPCode", "CHILKAT_SFTP_UNLOCK_CODE")

          ' A blank or missing local folder makes the method return silently without connecting.
          ' The folder must already exist for downloads to happen.
          If strLocalDownloadFolder.Trim.Length = 0 OrElse Not Directory.Exists(strLocalDownloadFolder) Then
            Exit Sub
          End If

          clsGeneralMethods.CheckDirectory(strLocalDownloadFolder, True)

          Dim objFolderList As New List(Of String)
          objFolderList.Add(strRemoteDownloadFolder)

          Dim objDT As DataTable
          ' Only active groups that have both an EDI address and a subfolder contribute extra
          ' remote folders.
          Using cmd As SqlCommand = SqlCommandFactory.Create(" SELECT GroupEDIFTPSubFolder FROM [Group] WHERE GroupActive=1 AND Len(GroupEDIAddress) > 0 " & _
                                                              " AND Len(GroupEDIFTPSubFolder) > 0", connSMS)
            Dim objDA As New SqlDataAdapter(cmd)
            objDT = New DataTable("Data")
            objDA.Fill(objDT)
          End Using
          For Each objRow As DataRow In objDT.Rows
            Dim strFolder As String = Path.Combine(strRemoteDownloadFolder, objRow("GroupEDIFTPSubFolder"))
            ' Duplicate subfolder paths are skipped, so each remote folder is listed once even if
            ' several groups share it. List.Contains compares case-sensitively.
            If Not objFolderList.Contains(strFolder) Then
              objFolderList.Add(strFolder)
            End If
          Next

          '############################### PROCESS

          Dim objSFTP As New clsSFTP(strFTPHost, strFTPPort, strFTPUser, strFTPPass)
          ' The SFTP wrapper reports failure through a returned error string rather than an
          ' exception. An empty string means success, and the same convention holds for
          ' DownloadFile, DeleteFile and UploadFile.
          Dim strError As String = objSFTP.Connect

          If strError.Trim.Length = 0 Then
            For Each strRemoteDownloadSubFolder As String In objFolderList
              Dim objFiles As String()
              Try
                ' A folder that cannot be listed is logged and skipped, and the remaining folders
                ' are still processed.
                objFiles = objSFTP.GetFiles(strRemoteDownloadSubFolder)
              Catch ex As IOException
                Log.LogError("List Folder Error!" & vbCrLf & ex.Message)
                Continue For
              End Try
              For Each strFileName As String In objFiles
                Dim strRemoteFilePath As String = Path.Combine(strRemoteDownloadSubFolder, strFileName)
                ' Files from all remote folders land side by side in the same local folder under
                ' their original names.
                Dim strLocalFilePath As String = Path.Combine(strLocalDownloadFolder, strFileName)

                strError = objSFTP.DownloadFile(strRemoteFilePath, strLocalFilePath)
                If strError.Trim.Length = 0 Then
                  strError = objSFTP.DeleteFile(strRemoteFilePath)
                  If strError.Trim.Length > 0 Then
                    Log.LogError("Delete File Error!" & vbCrLf & strError)
                    ' When the remote delete fails, the local copy is removed. The file then
                    ' exists only on the server and is downloaded again next run, rather than
                    ' being imported now and a second time later.
                    File.Delete(strLocalFilePath)
                  End If
                Else
                  Log.LogError("Download File Error!" & vbCrLf & strError)
                End If
              Next
            Next
          Else
            Log.LogError("Unable to connect to SFTP server!" & vbCrLf & strError)
          End If
          connSMS.Close()
        Catch ex As Exception
          Log.LogError(ex.ToString)
        End Try

      End Using

    End Sub


    ''' <summary>
    ''' Sends every file directly in the local upload folder, then moves each into Processed on
    ''' success or Error on failure. Each file leaves the upload folder after one attempt, so failed
    ''' files are not retried automatically.
    ''' </summary>
    Public Sub UploadFiles()
      Using connSMS As New SqlConnection(m_strConnectionString_SMS)
        Try
          connSMS.Open()

          Dim strFTPHost As String = clsSMSConfig.GetValue(connSMS, "FTPHost", "")
          Dim strFTPPort As String = clsSMSConfig.GetValue(connSMS, "FTPPort", "22")
          Dim strFTPUser As String = clsSMSConfig.GetValue(connSMS, "FTPUsername", "")
          Dim strFTPPass As String = clsSMSConfig.GetValue(connSMS, "FTPPassword", "")
          Dim strRemoteUploadFolder As String = clsSMSConfig.GetValue(connSMS, "FTPRemoteUploadFolder", "")

          Dim strLocalUploadFolder As String = clsSMSConfig.GetValue(connSMS, "FTPLocalUploadFolder", "")
          Dim strChilkatCode As String = clsSMSConfig.GetValue(connSMS, "ChilkatSFTPCode", "CHILKAT_SFTP_UNLOCK_CODE")


          ' Processed and Error are subfolders of the upload folder. Directory.GetFiles lists only
          ' the top level, so their contents are never uploaded again.
          Dim strLocalUploadProcessedFolder As String = Path.Combine(strLocalUploadFolder, "Processed")
          Dim strLocalUloadErrorFolder As String = Path.Combine(strLocalUploadFolder, "Error")

          clsGeneralMethods.CheckDirectory(strLocalUploadFolder, True)
          clsGeneralMethods.CheckDirectory(strLocalUploadProcessedFolder, True)
          clsGeneralMethods.CheckDirectory(strLocalUloadErrorFolder, True)

          '############################### PROCESS

          Dim objSFTP As New clsSFTP(strFTPHost, strFTPPort, strFTPUser, strFTPPass)
          Dim strError As String = objSFTP.Connect

          If strError.Trim.Length = 0 Then
            For Each strUploadFilePath As String In Directory.GetFiles(strLocalUploadFolder)
              Dim objFileInfo As New FileInfo(strUploadFilePath)
              Dim strRemoteFilePath As String = Path.Combine(strRemoteUploadFolder, objFileInfo.Name)
              ' Rebuilds the same path that strUploadFilePath already holds, from the folder and
              ' file name.
              Dim strLocalFilePath As String = Path.Combine(strLocalUploadFolder, objFileInfo.Name)

              strError = objSFTP.UploadFile(strRemoteFilePath, strLocalFilePath)
              If strError.Trim.Length = 0 Then
                Dim strDestinationFilePath As String = Path.Combine(strLocalUploadProcessedFolder, objFileInfo.Name)
                File.Copy(strUploadFilePath, strDestinationFilePath, True)
              Else
                ' On failure, a timestamped error line and the SFTP error text are appended to the
                ' file itself before it is copied to Error. Whoever inspects the file can then see
                ' why it failed.
                Using objSW As New StreamWriter(strUploadFilePath, True)
                  objSW.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & ": SMS Import Upload File Error")
                  objSW.WriteLine(strError)
                  objSW.Close()
                End Using
                Dim strDestinationFilePath As String = Path.Combine(strLocalUloadErrorFolder, objFileInfo.Name)
                File.Copy(strUploadFilePath, strDestinationFilePath, True)
              End If
              'Delete orginal file path
              clsGeneralMethods.DeleteFile(strUploadFilePath, 3)
            Next
          Else
            Log.LogError("Unable to connect to SFTP server!" & vbCrLf & strError)
          End If
          connSMS.Close()
        Catch ex As Exception
          Log.LogError(ex.ToString)
        End Try

      End Using
    End Sub

#End Region


#Region "MXREOR-IMPORT"

    ''' <summary>
    ''' Writes a functional-acknowledgement file for one order into the local upload folder, for
    ''' UploadFiles to send. The generator is called with a fixed customization name. Errors are
    ''' logged and not rethrown.
    ''' </summary>
    Public Sub SendPOFAControl(intOrderID As Integer, strInterchangeControlRefFrom As String, strReceiverEDIAddress As String)
      Using connSMS As New SqlConnection(m_strConnectionString_SMS)
        Using connPCS As New SqlConnection(m_strConnectionString_PCS)
          Try
            connSMS.Open()
            connPCS.Open()

            Dim strOrderFileCreated As String = ""
            Dim strLocalUploadFolder As String = clsSMSConfig.GetValue(connSMS, "FTPLocalUploadFolder", "")
            ' strOrderFileCreated is passed in empty. Whatever the generator leaves in it becomes
            ' the file-name prefix.
            Dim strFAControlData As String = clsEDIB2B.GenerateFAControl(connSMS, "Woolworth", intOrderID, strInterchangeControlRefFrom, strReceiverEDIAddress, strOrderFileCreated)
            ' The file name is "F" + prefix + "_" + 14-digit timestamp + "_FA_" + order ID +
            ' ".txt". For example, order 42 with prefix X gives "FX_<yyyyMMddHHmmss>_FA_42.txt".
            ' The timestamp only has one-second resolution, so names stay unique only across
            ' seconds.
            clsGeneralMethods.WriteFile(Path.Combine(strLocalUploadFolder, "F" & strOrderFileCreated & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_FA_" & intOrderID.ToString & ".txt"), strFAControlData, False)

            connSMS.Close()
          Catch ex As Exception
            Log.LogError("Import PO Error:" & ex.ToString)
          End Try
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Imports every downloaded EDI file, then routes each to Processed or Error and deletes the
    ''' original. Failures are collected into one e-mail with the Error copies attached. The
    ''' external script is called when any file reported a created-file value.
    ''' </summary>
    Public Sub ImportPO()
      Using connSMS As New SqlConnection(m_strConnectionString_SMS)
        Using connPCS As New SqlConnection(m_strConnectionString_PCS)
          Try
            connSMS.Open()
            connPCS.Open()

            Dim lstFailedImportFiles As New List(Of String)
            Dim strFailedEDICodes As String = ""
            Dim strFailedEDIFiles As String = ""
            Dim lngErrorCount As Integer = 0
            Dim lngFailedFilesCount As Integer = 0

            Dim strEDIFolder As String = clsSMSConfig.GetValue(connSMS, "FTPLocalDownloadFolder", "")

            ' As in DownloadFiles, a blank or missing download folder ends the import silently.
            If strEDIFolder.Trim.Length = 0 OrElse Not Directory.Exists(strEDIFolder) Then
              Exit Sub
            End If

            Dim strProcessedEDIFolder As String = Path.Combine(strEDIFolder, "Processed")
            Dim strErrorEDIFolder As String = Path.Combine(strEDIFolder, "Error")

            clsGeneralMethods.CheckDirectory(strEDIFolder, True)
            clsGeneralMethods.CheckDirectory(strProcessedEDIFolder, True)
            clsGeneralMethods.CheckDirectory(strErrorEDIFolder, True)

            For Each strEDIFilePath As String In Directory.GetFiles(strEDIFolder)
              Dim objEDIFileInfo As New FileInfo(strEDIFilePath)
              Dim strOrderErrorCode As String = ""
              Dim strOrderFileCreated As String = ""

              Try

                Using objStream As New StreamReader(strEDIFilePath)
                  Dim lstMessages As List(Of EDIB2BMessage) = clsEDIB2B.ParseEDIMessages(objStream.ReadToEnd)
                  ' Only the first ORDERS message in a file is imported with blnFirstOrder = True.
                  ' The flag resets for each new file.
                  Dim blnFirstOrder As Boolean = True
                  For Each objMessage In lstMessages
                    If Not objMessage Is Nothing Then
                      Select Case objMessage.EDIMessageType
                        Case EDIB2BMessageType.ORDERS
                          ' strOrderErrorCode is overwritten by each ORDERS message, so the value
                          ' from the last order in the file decides whether the whole file goes to
                          ' Processed or Error.
                          strOrderErrorCode = clsEDIB2B.ImportOrder(connSMS, objMessage, blnFirstOrder, objEDIFileInfo.Name, strOrderFileCreated)
                          blnFirstOrder = False

                        Case EDIB2BMessageType.CONTRL
                          ' Incoming CONTRL messages are stored as Response-type control records
                          ' keyed by both interchange references and both EDI addresses. Message
                          ' types other than ORDERS and CONTRL are ignored.
                          clsSMSEDIControlMessages.InsertEDIControlMessages(connSMS, objMessage.InterchangeControlRefFrom, objMessage.InterchangeControlRefTo, objMessage.EDIAddressSender, objMessage.EDIAddressReceiver, MessageControlType.Response.ToString, objMessage.EDIMessageNo, objMessage.EDIControlActionCode, objEDIFileInfo.Name, DateTime.Now)

                      End Select
                    End If
                  Next
                  objStream.Close()
                End Using

                ' Any non-empty strOrderFileCreated adds a numbered entry to strFailedEDIFiles.
                ' That string is only used after the loop to decide whether
                ' CallRenvariaCostcoScript runs.
                If strOrderFileCreated.Trim.Length > 0 Then
                  lngFailedFilesCount = lngFailedFilesCount + 1
                  Dim strCount As String = vbCrLf & lngFailedFilesCount.ToString & ". " & "*****" & objEDIFileInfo.Name & "': "
                  strCount &= strOrderFileCreated
                  strFailedEDIFiles &= strCount & vbCrLf
                End If

                ' An empty error code means success, and the file is copied to Processed with
                ' overwrite, so a re-imported file of the same name replaces the earlier copy.
                If strOrderErrorCode.Trim.Length = 0 Then
                  Dim strDestinationFilePath As String = Path.Combine(strProcessedEDIFolder, objEDIFileInfo.Name)
                  File.Copy(strEDIFilePath, strDestinationFilePath, True)
                Else
                  lngErrorCount = lngErrorCount + 1

                  Log.LogError("Error In importing file '" & strEDIFilePath & "'. Error: " & strOrderErrorCode)
                  ' Builds a numbered entry for the mail. For example, a second failing file
                  ' "b.txt" with error "E" adds a line break, "2. *****b.txt': ", another line
                  ' break, "E", and a final line break. Trailing line-break characters are trimmed
                  ' off the error first.
                  Dim strCount As String = vbCrLf & lngErrorCount.ToString & ". " & "*****" & objEDIFileInfo.Name & "': " & vbCrLf
                  strCount &= strOrderErrorCode.Trim.TrimEnd(vbCrLf).TrimEnd(vbCr)
                  strFailedEDICodes &= strCount & vbCrLf
                  ' The error is appended to the EDI file itself, so the copy in Error shows why
                  ' it failed when someone corrects and re-queues it.
                  Using objSW As New StreamWriter(strEDIFilePath, True)
                    objSW.WriteLine()
                    objSW.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & ": SMS Import File Error")
                    objSW.WriteLine(strOrderErrorCode)
                    objSW.Close()
                  End Using

                  Dim strDestinationFilePath As String = Path.Combine(strErrorEDIFolder, objEDIFileInfo.Name)
                  File.Copy(strEDIFilePath, strDestinationFilePath, True)
                  ' The Error copy, not the original, is attached, because the original is deleted
                  ' below.
                  lstFailedImportFiles.Add(strDestinationFilePath)
                End If
              Catch ex As Exception
                ' An exception while reading or parsing is handled like an import error code. It
                ' is counted, logged, appended to the file and copied to Error, so one bad file
                ' does not stop the loop.
                lngErrorCount = lngErrorCount + 1
                Log.LogError("Error In importing file '" & strEDIFilePath & "'. Error: " & ex.Message)
                Dim strCount As String = vbCrLf & lngErrorCount.ToString & ". " & "*****" & objEDIFileInfo.Name & "': " & vbCrLf
                strCount &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbCr)
                strFailedEDICodes &= strCount & vbCrLf
                Using objSW As New StreamWriter(strEDIFilePath, True)
                  objSW.WriteLine()
                  objSW.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & ": SMS Import File Error")
                  objSW.WriteLine(ex.Message)
                  objSW.Close()
                End Using

                Dim strDestinationFilePath As String = Path.Combine(strErrorEDIFolder, objEDIFileInfo.Name)
                File.Copy(strEDIFilePath, strDestinationFilePath, True)
                lstFailedImportFiles.Add(strDestinationFilePath)
              End Try

              'Delete orginal file path
              clsGeneralMethods.DeleteFile(strEDIFilePath, 3)
            Next

            connSMS.Close()

            strFailedEDIFiles = strFailedEDIFiles.TrimEnd(vbCrLf)
            If strFailedEDIFiles.Trim.Length > 0 Then
              ' The script runs once per import, and only when at least one file produced a
              ' created-file entry.
              CallRenvariaCostcoScript()
            End If

            ' Always called, but nothing is sent when strFailedEDICodes is empty.
            SendImportErrorEmail(strFailedEDICodes, lstFailedImportFiles)
          Catch ex As Exception
            Log.LogError("Import PO Error:" & ex.ToString)
          End Try
        End Using
      End Using
    End Sub


#End Region

#Region "MXREOR-EXPORT"

    ''' <summary>
    ''' Creates a purchase-order acknowledgement file for each approved, confirmed EDI order not yet
    ''' acknowledged. The order is then flagged so the next run skips it. The flag is what later
    ''' makes the order eligible for CreateASN.
    ''' </summary>
    Public Sub CreatePOA()

      Try
        Using connSMS As New SqlConnection(m_strConnectionString_SMS)
          connSMS.Open()

          Dim strLocalUploadFolder As String = clsSMSConfig.GetValue(connSMS, "FTPLocalUploadFolder", "")
          clsGeneralMethods.CheckDirectory(strLocalUploadFolder, True)

          Dim dtbOrder As DataTable
          ' The LIKE pattern requires "Approve" somewhere after the "EDIB2B Order" prefix. A NULL
          ' OrderPOAUploaded counts as not yet uploaded.
          Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT Orders.OrderID FROM Orders " & _
                                                             " WHERE Orders.OrderSource LIKE 'EDIB2B Order%Approve%'" & _
                                                             " AND Orders.OrderPOReceiveConfirmed=1" & _
                                                             " AND (Orders.OrderPOAUploaded = 0 OR Orders.OrderPOAUploaded IS NULL)", connSMS)
            Dim objDA As New SqlDataAdapter(cmd)
            dtbOrder = New DataTable("Orders")
            objDA.Fill(dtbOrder)
          End Using

          For Each drwOrder As DataRow In dtbOrder.Rows
            Try
              Dim intOrderID As Long = drwOrder("OrderID")
              Dim strSellerCustomization As String = ""
              Dim strPOAData As String = clsEDIB2B.GeneratePOA(connSMS, intOrderID, strSellerCustomization)
              ' The file name is "F" + seller customization from the generator + "_" + timestamp +
              ' "_POA_" + order ID + ".txt".
              Dim strOrderFileName As String = Path.Combine(strLocalUploadFolder, "F" & strSellerCustomization & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_POA_" & intOrderID.ToString & ".txt")
              If strPOAData.Trim.Length > 0 Then
                clsGeneralMethods.WriteFile(strOrderFileName, strPOAData, False)
              Else
                Log.LogInfo("CreatePOA: Order ID " & intOrderID.ToString & " has no POA data. This company might be not a Distribution Centre")
              End If

              ' The flag is set even when no POA data was produced, so such orders are not
              ' retried. If generation or writing throws, the update is skipped and the order
              ' comes back next run.
              clsSMSOrders.Update(connSMS, intOrderID, New SqlParameter("@OrderPOAUploaded", True))
            Catch ex As Exception
              Log.LogError("CreatePOA Error: " & ex.ToString)
            End Try
          Next

          connSMS.Close()
        End Using

      Catch ex As Exception
        Log.LogError(ex.ToString)
      End Try

    End Sub


    ''' <summary>
    ''' Creates an advance shipping notice for each finished EDI order, in one of three selection
    ''' modes. It records the generator's comment as the order's ASN number, which CreateInvoice
    ''' later requires. Per-order errors are logged, and the remaining orders continue.
    ''' </summary>
    Public Sub CreateASN()

      Try
        Using connSMS As New SqlConnection(m_strConnectionString_SMS)
          Using connPCS As New SqlConnection(m_strConnectionString_PCS)
            connSMS.Open()
            connPCS.Open()
            Dim strDefaultCustomerCustomization As String = clsSMSConfig.GetValue(connSMS, "DefaultCustomerCustomization", "Unknown")

            Dim strLocalUploadFolder As String = clsSMSConfig.GetValue(connSMS, "FTPLocalUploadFolder", "")
            Dim blnSendASNOnExport As Boolean = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(connSMS, "EDISendASNOnExport", "FALSE"), False)
            clsGeneralMethods.CheckDirectory(strLocalUploadFolder, True)
            Dim strOrderSelect As String = ""
            ' The MVB customization, matched case-insensitively after trimming, takes precedence.
            ' It selects orders for companies whose names begin with the fixed prefix in the query
            ' and that have a vendor number, with no POA requirement.
            If strDefaultCustomerCustomization.Trim.ToUpper = "MVB" Then
              strOrderSelect = "SELECT DISTINCT Orders.OrderID FROM Orders " &
                                     " INNER JOIN Company ON Orders.CompanyID=Company.CompanyID" &
                                     " WHERE Company.CompanyName LIKE 'ALDI %'" &
                                     " AND Company.VendorNo <> ''" &
                                     " AND Orders.OrderInactive=1" &
                                     " AND (Orders.OrderASNUploaded = 0 OR Orders.OrderASNUploaded IS NULL)"
            ElseIf blnSendASNOnExport Then
              ' With EDISendASNOnExport on, an order also has to be exported and have its POA
              ' uploaded.
              strOrderSelect = "SELECT Orders.OrderID FROM Orders " &
                                   " WHERE Orders.OrderSource LIKE 'EDIB2B Order%'" &
                                   " AND Orders.OrderInactive=1" &
                                   " AND Orders.OrderExported=1" &
                                   " AND Orders.OrderPOAUploaded = 1" &
                                   " AND (Orders.OrderASNUploaded = 0 OR Orders.OrderASNUploaded IS NULL)"
            Else
              ' The default mode requires at least one DeliveryDetails row. DISTINCT collapses the
              ' duplicate order rows the join produces when an order has several deliveries.
              strOrderSelect = "SELECT DISTINCT Orders.OrderID FROM Orders " &
                                     " INNER JOIN DeliveryDetails ON Orders.OrderID=DeliveryDetails.OrderID" &
                                     " WHERE Orders.OrderSource LIKE 'EDIB2B Order%'" &
                                     " AND Orders.OrderInactive=1" &
                                     " AND Orders.OrderPOAUploaded = 1" &
                                     " AND (Orders.OrderASNUploaded = 0 OR Orders.OrderASNUploaded IS NULL)"
            End If
            Dim dtbOrder As DataTable
            Using cmd As SqlCommand = SqlCommandFactory.Create(strOrderSelect, connSMS)
              Dim objDA As New SqlDataAdapter(cmd)
              dtbOrder = New DataTable("Orders")
              objDA.Fill(dtbOrder)
            End Using

            For Each drwOrder As DataRow In dtbOrder.Rows
              Dim intOrderID As Long = drwOrder("OrderID")
              Try
                Dim strSellerCustomization As String = ""
                Dim strComment As String = ""
                Dim strOrderNumber As String = ""
                Dim strASNData As String = ""
                If strDefaultCustomerCustomization.Trim.ToUpper = "MVB" Then
                  strASNData = clsEDIB2B.GenerateASN_ALDI(connSMS, connPCS, intOrderID, blnSendASNOnExport, strSellerCustomization, strComment)
                  ' The MVB mode writes a CSV named "ASN_" + seller + "_" + comment + "_" +
                  ' timestamp + ".csv". The other modes use the same "F…_ASN_<orderID>.txt"
                  ' pattern as the POA files.
                  strOrderNumber = Path.Combine(strLocalUploadFolder, "ASN_" & strSellerCustomization & "_" & strComment & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".csv")
                Else
                  strASNData = clsEDIB2B.GenerateASN(connSMS, connPCS, intOrderID, blnSendASNOnExport, strSellerCustomization, strComment)
                  strOrderNumber = Path.Combine(strLocalUploadFolder, "F" & strSellerCustomization & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_ASN_" & intOrderID.ToString & ".txt")
                End If

                If strASNData.Trim.Length > 0 Then
                  clsGeneralMethods.WriteFile(strOrderNumber, strASNData, False)
                Else
                  Log.LogInfo("CreateASN - Order ID (" & intOrderID.ToString & ") has no ASN data. This company might be not a Distribution Centre Or No Order Lines")
                End If

                ' The comment returned by the generator is stored as OrderASNNumber. If it comes
                ' back blank, the order is flagged as uploaded but CreateInvoice will never select
                ' it.
                clsSMSOrders.Update(connSMS, intOrderID, New SqlParameter("@OrderASNUploaded", True), New SqlParameter("@OrderASNNumber", strComment))

              Catch ex As Exception
                Log.LogError("CreateASN - Order ID (" & intOrderID.ToString & ") Error: " & ex.ToString)
              End Try
            Next

            connSMS.Close()
          End Using
        End Using

      Catch ex As Exception
        Log.LogError(ex.ToString)
      End Try

    End Sub

    ''' <summary>
    ''' Creates an invoice file for each exported, inactive EDI order that has an ASN number and has
    ''' not been invoiced, then sets OrderUploaded. As with POA and ASN, per-order failures skip the
    ''' flag update so the order is tried again next run.
    ''' </summary>
    Public Sub CreateInvoice()

      Try
        Using connSMS As New SqlConnection(m_strConnectionString_SMS)
          Using connPCS As New SqlConnection(m_strConnectionString_PCS)
            connSMS.Open()
            connPCS.Open()

            Dim strLocalUploadFolder As String = clsSMSConfig.GetValue(connSMS, "FTPLocalUploadFolder", "")
            clsGeneralMethods.CheckDirectory(strLocalUploadFolder, True)

            Dim dtbOrder As DataTable
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT Orders.OrderID" & _
                                       " FROM Orders " & _
                                       " WHERE Orders.OrderInactive=1" & _
                                       " AND Orders.OrderExported=1" & _
                                       " AND Orders.OrderSource LIKE 'EDIB2B Order%'" & _
                                       " AND (Orders.OrderUploaded = 0 OR Orders.OrderUploaded IS NULL)" & _
                                       " AND Len(RTrim(Orders.OrderASNNumber)) > 0", connSMS)
              Dim objDA As New SqlDataAdapter(cmd)
              dtbOrder = New DataTable("Orders")
              objDA.Fill(dtbOrder)
            End Using

            For Each drwOrder As DataRow In dtbOrder.Rows
              Dim intOrderID As Long = drwOrder("OrderID")
              Try
                Dim strOrderNo As String = ""
                Dim strInvoiceData As String = clsEDIB2B.GenerateInvoice(connSMS, connPCS, intOrderID, strOrderNo)
                ' strOrderNo is filled by GenerateInvoice and forms the file-name prefix. An
                ' example name is "F<orderNo>_<timestamp>_Invoice_<orderID>.txt".
                Dim strOrderFileName As String = Path.Combine(strLocalUploadFolder, "F" & strOrderNo & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_Invoice_" & intOrderID.ToString & ".txt")
                If strInvoiceData.Trim.Length > 0 Then
                  clsGeneralMethods.WriteFile(strOrderFileName, strInvoiceData, False)
                Else
                  Log.LogInfo("CreateInvoice - Order ID (" & intOrderID.ToString & ") has no Invoice data. This order might have No Order Lines")
                End If

                ' Set even when no invoice data was produced, so orders without lines are not
                ' retried.
                clsSMSOrders.Update(connSMS, intOrderID, New SqlParameter("@OrderUploaded", True))
              Catch ex As Exception
                Log.LogError("CreateInvoice - Order ID (" & intOrderID.ToString & ") Error: " & ex.ToString)
              End Try
            Next

            connPCS.Close()
            connSMS.Close()
          End Using
        End Using

      Catch ex As Exception
        Log.LogError(ex.ToString)
      End Try

    End Sub


#End Region


  End Class

End Namespace
