' Picks up order files that another system drops into a monitoring folder, turns each into a
' Models.Order and hands it to clsSMSOrderImporting, then copies the file to a processed or error
' folder, deletes it and emails a summary. The constructor stores connection strings, the EDI name
' and folder defaults; ImportOrders parses the EDI name and dispatches to one importer per file
' format. Every importer first calls LoadConfiguration, which reads the email settings only on the
' first call in the process and rereads folders and subjects on every call. Configuration sits in
' Shared fields, so all instances in the process read and write one set of values. Option Compare
' Text makes every = comparison of strings here ignore case.
Option Compare Text
Option Explicit On
Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

Namespace SMSWinForm
Public Class clsEDIFileImportingHelper
    Public Const intLOGTypeOrder As Integer = 600
    Public Const intLOGTypeOrderInsert As Integer = 601
    Public Const intLOGTypeOrderUpdate As Integer = 602
    Public Const intLOGTypeOrderDelete As Integer = 603

    ''' <summary>
    ''' Fixed by the constructor. The PCS string is only passed on to the order importer and the
    ''' Tencia helper. The SMS string also opens the connections that read configuration and, for
    ''' Tencia, look up customers, products and existing orders.
    ''' </summary>
    Private m_strConnectionString_PCS As String = ""
    Private m_strConnectionString_SMS As String = ""
    Private m_dicParameters As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Filled by ImportOrders with every EDIName except NONE, and read only to list the accepted
    ''' values in the invalid-name log message.
    ''' </summary>
    Private m_lstEDINames As New List(Of String)
    ''' <summary>
    ''' Stays NONE until ImportOrders parses m_strEDIName. LoadConfiguration tests it to choose the
    ''' FRESHO folder keys, so it must be parsed before any importer runs; ImportOrders does this
    ''' ahead of its Select Case.
    ''' </summary>
    Private m_enEDIName As EDIName = EDIName.NONE
    Private m_strEDIName As String = ""

    ''' <summary>
    ''' Nullable flags that stay Nothing until LoadConfiguration's run-once block fills them.
    ''' m_blnEDIAutoApproveOrder is the one passed on to the order importer by most importers.
    ''' </summary>
    Private Shared m_blnEDIAutoApproveOrder As Boolean?
    Private Shared m_blnUseSSL As Boolean?
    Private Shared m_blnIsHTMLBody As Boolean?
    
    Public Enum EDIName
        NONE
        STANDARD
        AVC
        CROWNJSON
        OBNOLIO
        FRESHO
        IHG
        NAV
        TENCIA
        LORVEREL
        BUYFORCEGROUP
        ELVILIXEMAILSMS
        REGENCY
        WILDGROCERS
    End Enum

    ''' <summary>
    ''' Guards the email block of LoadConfiguration so that block runs once per process. The email
    ''' fields below are filled under it, while folders, subjects and the customization value are
    ''' reread on every call.
    ''' </summary>
    Private Shared m_blnLoadedConfiguration As Boolean = False
    ''' <summary>
    ''' These four defaults and m_strSubRootFolder are Shared yet assigned by the constructor. The
    ''' last helper constructed in the process therefore decides them for every instance, including
    ''' one built earlier.
    ''' </summary>
    Private Shared m_strDefaultCompanyCode As String = ""
    Private Shared m_blnDefaultUseCompanyID As Boolean = False
    ''' <summary>
    ''' Only ImportStandardExcel passes this order type to ImportOrderEDI; the other importers pass
    ''' 1.
    ''' </summary>
    Private Shared m_intDefaultOrderTypeID As Integer = 1
    Private Shared m_strRootFolder As String = ""
    Private Shared m_strSubRootFolder As String = ""
    ''' <summary>
    ''' Absolute paths of the three working folders, resolved on each LoadConfiguration call. Files
    ''' are read from the monitoring folder and copied to the processed or error folder before they
    ''' are deleted.
    ''' </summary>
    Private Shared m_strMonitoringFolder As String = ""

    Private Shared m_strProcessedFolder As String = ""

    Private Shared m_strErrorFolder As String = ""

    ''' <summary>
    ''' Filled once by LoadConfiguration. The two Send methods read the sender, the recipients, the
    ''' subjects and the body templates.
    ''' </summary>
    Private Shared m_strSMTPServer As String = ""
    Private Shared m_strSMTPPort As String = ""
    Private Shared m_strSMTPUser As String = ""
    Private Shared m_strSMTPPass As String = ""
    Private Shared m_strEmailFrom As String = ""
    Private Shared m_strEmailMethod As String = ""
    Private Shared m_strChilkatCode As String = ""
    Private Shared m_strSMTPEnableStartTLS As String = ""
    ''' <summary>
    ''' An empty recipient turns the matching email off, because both Send methods check it before
    ''' building a body. Subjects are rebuilt on every LoadConfiguration call with the sub-root
    ''' appended. Bodies are templates with an [ErrorMessage] or [SuccessMessage] placeholder and
    ''' optional [CR][LF] tokens.
    ''' </summary>
    Private Shared m_strEmailToImportFailed As String = ""
    Private Shared m_strEmailSubjectImportFailed As String = ""
    Private Shared m_strEmailBodyImportFailed As String = ""
    Private Shared m_strEmailToImportSuccess As String = ""
    Private Shared m_strEmailSubjectImportSuccess As String = ""
    Private Shared m_strEmailBodyImportSuccess As String = ""

    ''' <summary>
    ''' Wraps an importer's accumulated error text in an HTML body and sends it to the failure
    ''' recipient. Nothing is sent when the text is blank or no recipient is configured, so
    ''' importers call it after every run, even one without errors. A non-empty strEmailSubject
    ''' replaces the configured subject together with its sub-root suffix. Any exception from
    ''' building or sending is logged and swallowed, so a mail problem never stops the calling
    ''' importer.
    ''' </summary>
    Private Sub SendImportErrorEmail(strErrorMessage As String, Optional strEmailSubject As String = "")
        Try
            If strErrorMessage.Trim.Length > 0 AndAlso m_strEmailToImportFailed.Trim.Length > 0 Then
                ' Line breaks become <br> because the body is HTML. For example, a file line "1.
                ' *****a.xml': " followed by a CRLF and "Bad date" ends up as "1. *****a.xml':
                ' <br>Bad date".
                strErrorMessage = strErrorMessage.Replace(vbNewLine, "<br>").Replace(vbCrLf, "<br>")
                Dim strBodyHTML As String = ""
                ' The body is assembled in this order: a red bar, the configured template with
                ' [ErrorMessage] replaced by the text and each [CR][LF] token replaced by a real
                ' CRLF, and finally the local time as dd/MM/yyyy HH:mm:ss.
                strBodyHTML &= "<div style='background-color: #ff0000; width:200px; height: 30px'>&nbsp;</div>"
                strBodyHTML &= "<br><br>"
                strBodyHTML &= m_strEmailBodyImportFailed
                strBodyHTML = strBodyHTML.Replace("[ErrorMessage]", strErrorMessage)
                strBodyHTML = strBodyHTML.Replace("[CR][LF]", vbCrLf)
                If strBodyHTML.Trim.Length = 0 Then strBodyHTML = strErrorMessage
                strBodyHTML &= "<br><br>"
                strBodyHTML &= DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
                ' An empty override, which is the default, keeps m_strEmailSubjectImportFailed.
                ' ImportFreshoXML is the only caller that passes its own subject.
                clsGeneralMethods.SendEmail_V2(m_strConnectionString_SMS, m_strEmailFrom, m_strEmailToImportFailed,
                                               If(strEmailSubject = "", m_strEmailSubjectImportFailed, strEmailSubject),
                                               strBodyHTML, True, "", "", "", False)
            End If
        Catch ex As Exception
            Logging.Log.LogError("Error In Sending Error Email '" & m_strEmailSubjectImportFailed & "'. Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors SendImportErrorEmail but uses a green bar, the [SuccessMessage] placeholder and the
    ''' success recipient. It takes no subject override, so the configured success subject with its
    ''' sub-root suffix is always used.
    ''' </summary>
    Private Sub SendImportSuccessEmail(strSuccessMessage As String)
        Try
            If strSuccessMessage.Trim.Length > 0 AndAlso m_strEmailToImportSuccess.Trim.Length > 0 Then
                strSuccessMessage = strSuccessMessage.Replace(vbNewLine, "<br>").Replace(vbCrLf, "<br>")
                Dim strBodyHTML As String = ""
                strBodyHTML &= "<div style='background-color: #008000; width:200px; height: 30px'>&nbsp;</div>"
                strBodyHTML &= "<br><br>"
                strBodyHTML &= m_strEmailBodyImportSuccess
                strBodyHTML = strBodyHTML.Replace("[SuccessMessage]", strSuccessMessage)
                strBodyHTML = strBodyHTML.Replace("[CR][LF]", vbCrLf)
                If strBodyHTML.Trim.Length = 0 Then strBodyHTML = strSuccessMessage
                strBodyHTML &= "<br><br>"
                strBodyHTML &= DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
                clsGeneralMethods.SendEmail_V2(m_strConnectionString_SMS, m_strEmailFrom, m_strEmailToImportSuccess,
                                                   m_strEmailSubjectImportSuccess,
                                                   strBodyHTML, True, "", "", "", False)
            End If
        Catch ex As Exception
            Logging.Log.LogError("Error In Sending Success Email '" & m_strEmailSubjectImportSuccess & "'. Error: " & ex.Message)
        End Try
    End Sub

    
    ''' <summary>
    ''' One order importer per helper, built in the constructor with both connection strings. Every
    ''' importer below hands its finished Models.Order to it.
    ''' </summary>
    Private m_clsSMSOrderImp As clsSMSOrderImporting

    ''' <summary>
    ''' Reread on every LoadConfiguration call. The value FLT, in any letter case, selects the
    ''' FRESHO-only folder keys in LoadConfiguration and the pick-date shift in ImportFreshoXML.
    ''' </summary>
    Private Shared m_strDefaultCustomerCustomization As String = ""

    

    ''' <summary>
    ''' Stores settings only; no database or folder is touched until ImportOrders runs. A Nothing
    ''' sub-root or company code becomes "", so later Length checks and fallbacks never see Nothing.
    ''' strDefaultOrderTypeID is parsed with 1 as the second argument, which matches the field's
    ''' starting value. strEDIName is kept raw and parsed later by ImportOrders.
    ''' </summary>
    Public Sub New(strPCSConnection As String, strSMSConnection As String, strEDIName As String, strSubRootFolder As String,
                   strDefaultCompanyCode As String, Optional blnDefaultUseCompanyID As Boolean = False, Optional strDefaultOrderTypeID As String = "1")
        m_strConnectionString_PCS = strPCSConnection
        m_strConnectionString_SMS = strSMSConnection
        m_strEDIName = strEDIName
        m_strSubRootFolder = If(strSubRootFolder, "")
        m_strDefaultCompanyCode = If(strDefaultCompanyCode, "")
        m_blnDefaultUseCompanyID = blnDefaultUseCompanyID
        m_intDefaultOrderTypeID = clsGeneralMethods.ParseInteger(strDefaultOrderTypeID, 1)
        m_clsSMSOrderImp = New clsSMSOrderImporting(m_strConnectionString_PCS, m_strConnectionString_SMS)
    End Sub

    ''' <summary>
    ''' Reads configuration from the SMS database and resolves the three working folders. When any
    ''' folder is blank or missing, it logs which key to check and returns False, and the importer
    ''' then exits without touching files. Exceptions, such as a failed connection, are rethrown and
    ''' logged by the importer's outer Try. It relies on m_enEDIName already being parsed, because
    ''' the FRESHO branch below tests it.
    ''' </summary>
    Private Function LoadConfiguration() As Boolean
        Try
            ' The connection is opened before the run-once check, so every call needs a reachable
            ' SMS database even when only folders and subjects are reread.
            Using conSMS As New SqlConnection(m_strConnectionString_SMS)
                conSMS.Open()

                ' Only the first call in the process reads these keys. Later calls keep the first
                ' values until the process restarts.
                If Not m_blnLoadedConfiguration Then
                    m_strSMTPServer = clsSMSConfig.GetValue(conSMS, "SMTPServer")
                    m_strSMTPPort = clsSMSConfig.GetValue(conSMS, "SMTPPort")
                    m_blnUseSSL = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(conSMS, "SMTPEnableSSL"), False)
                    m_strSMTPUser = clsSMSConfig.GetValue(conSMS, "SMTPUser")
                    ' A failure to read or decrypt the stored password is ignored. m_strSMTPPass
                    ' then keeps its previous value, which is "" on the first load.
                    Try
                        m_strSMTPPass = mdlGeneralCryptography.DESDecryptString(clsSMSConfig.GetValue(conSMS, "SMTPPassword"))
                    Catch ex As Exception

                    End Try
                    m_blnIsHTMLBody = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(conSMS, "DefaultEmailBodyFormatHTML"), False)
                    m_strEmailMethod = clsSMSConfig.GetValue(conSMS, "EmailMethod", "Exchange")
                    m_strChilkatCode = clsSMSConfig.GetValue(conSMS, "ChilkatCode", "")
                    m_strSMTPEnableStartTLS = clsSMSConfig.GetValue(conSMS, "SMTPEnableStartTLS", "True")
                    m_strEmailFrom = clsSMSConfig.GetValue(conSMS, "SMTPEmailFromEDI", "")
                    m_strEmailToImportSuccess = clsSMSConfig.GetValue(conSMS, "SMTPEmailToEDIImportSuccess", "")
                    ' The default body holds the [SuccessMessage] placeholder that
                    ' SendImportSuccessEmail replaces. A custom value without that placeholder
                    ' produces an email with only the bar and the timestamp.
                    m_strEmailBodyImportSuccess = clsSMSConfig.GetValue(conSMS, "SMTPEmailBodyEDIImportSuccess", "Hi there,<br><br>These file(s) have been imported successfully<br><br>[SuccessMessage]<br>")
                    m_strEmailToImportFailed = clsSMSConfig.GetValue(conSMS, "SMTPEmailToEDIImportFailed", "")
                    ' The failure default likewise holds [ErrorMessage]. It tells the reader to
                    ' move corrected files from the error folder back to the monitoring folder,
                    ' which is the only way a failed file is retried.
                    m_strEmailBodyImportFailed = clsSMSConfig.GetValue(conSMS, "SMTPEmailBodyEDIImportFailed", "Hi there,<br><br>There are some errors in EDI Importing these file(s)<br><br>[ErrorMessage]<br><h3><b>Please correct file's data in the Error folder and move it back to the Processing folder to retry it.</b></h3>")
                    ' Read once like the keys above, so a change to EDIAutoApproveOrder in the
                    ' database takes effect only after a restart.
                    m_blnEDIAutoApproveOrder = clsGeneralMethods.ParseBoolean(clsSMSConfig.GetValue(conSMS, "EDIAutoApproveOrder", "False"), False)
                    m_blnLoadedConfiguration = True
                End If

                ' Everything from here on is reread on each call, so subjects, customization and
                ' folders follow the current database values and the current sub-root.
                m_strDefaultCustomerCustomization = clsSMSConfig.GetValue(conSMS, "DefaultCustomerCustomization")
                ' Example: with the default subject and sub-root "NAV", the failure subject
                ' becomes "[Error] EDI Importing Log - NAV". With no sub-root it stays unsuffixed.
                m_strEmailSubjectImportFailed = clsSMSConfig.GetValue(conSMS, "SMTPEmailSubjectEDIImportFailed", "[Error] EDI Importing Log")
                If m_strSubRootFolder.Length > 0 Then
                    m_strEmailSubjectImportFailed = m_strEmailSubjectImportFailed & " - " & m_strSubRootFolder
                End If
                m_strEmailSubjectImportSuccess = clsSMSConfig.GetValue(conSMS, "SMTPEmailSubjectEDIImportSuccess", "[Success] EDI Importing Log")
                If m_strSubRootFolder.Length > 0 Then
                    m_strEmailSubjectImportSuccess = m_strEmailSubjectImportSuccess & " - " & m_strSubRootFolder
                End If

                ' The = comparison ignores case under Option Compare Text, so "flt" also matches.
                ' In this branch the Fresho keys are used exactly as stored: they are not joined
                ' to the root and not passed to CheckDirectory, so these folders must already
                ' exist.
                If m_strDefaultCustomerCustomization = "FLT" And m_enEDIName = EDIName.FRESHO Then
                    m_strRootFolder = clsSMSConfig.GetValue(conSMS, "EDIRootFolder", "")
                    ' These three keys are taken as complete paths. A relative value is resolved
                    ' by Directory.Exists against the process's current directory.
                    m_strMonitoringFolder = clsSMSConfig.GetValue(conSMS, "EDIFreshoMonitoringFolder", "")
                    m_strProcessedFolder = clsSMSConfig.GetValue(conSMS, "EDIFreshoProcessedFolder", "")
                    m_strErrorFolder = clsSMSConfig.GetValue(conSMS, "EDIFreshoErrorFolder", "")

                    If m_strMonitoringFolder.Trim.Length = 0 OrElse Not Directory.Exists(m_strMonitoringFolder) Then
                        Logging.Log.LogError("Invalid Mornitoring Folder " & m_strMonitoringFolder.Trim & ". Please check SMS Config Key: EDIFreshoMonitoringFolder")
                        Return False
                    End If
                    If m_strProcessedFolder.Trim.Length = 0 OrElse Not Directory.Exists(m_strProcessedFolder) Then
                        Logging.Log.LogError("Invalid Processed Folder " & m_strProcessedFolder.Trim & ". Please check SMS Config Key: EDIFreshoProcessedFolder")
                        Return False
                    End If
                    If m_strErrorFolder.Trim.Length = 0 OrElse Not Directory.Exists(m_strErrorFolder) Then
                        Logging.Log.LogError("Invalid Error Folder " & m_strErrorFolder.Trim & ". Please check SMS Config Key: EDIFreshoErrorFolder")
                        Return False
                    End If
                Else
                    ' Any other combination reads the generic keys and resolves each through
                    ' GetCompleteFolderPath, so relative values land under the root and the
                    ' sub-root. Different sub-roots therefore give each EDI interface its own
                    ' folders while sharing one set of keys.
                    m_strRootFolder = clsSMSConfig.GetValue(conSMS, "EDIRootFolder", "")
                    m_strMonitoringFolder = clsSMSConfig.GetValue(conSMS, "EDIMonitoringFolder", "")
                    m_strMonitoringFolder = GetCompleteFolderPath(m_strRootFolder, m_strSubRootFolder, m_strMonitoringFolder)
                    m_strProcessedFolder = clsSMSConfig.GetValue(conSMS, "EDIProcessedFolder", "")
                    m_strProcessedFolder = GetCompleteFolderPath(m_strRootFolder, m_strSubRootFolder, m_strProcessedFolder)
                    m_strErrorFolder = clsSMSConfig.GetValue(conSMS, "EDIErrorFolder", "")
                    m_strErrorFolder = GetCompleteFolderPath(m_strRootFolder, m_strSubRootFolder, m_strErrorFolder)

                    ' These calls come before the existence checks, and the checks below still
                    ' return False if a folder is absent afterwards.
                    clsGeneralMethods.CheckDirectory(m_strMonitoringFolder, True)
                    clsGeneralMethods.CheckDirectory(m_strProcessedFolder, True)
                    clsGeneralMethods.CheckDirectory(m_strErrorFolder, True)

                    ' Worked case: with EDIRootFolder, the sub-root and EDIMonitoringFolder all
                    ' blank, Path.Combine yields "". The trimmed length is then 0, so the error is
                    ' logged and the importer exits.
                    If m_strMonitoringFolder.Trim.Length = 0 OrElse Not Directory.Exists(m_strMonitoringFolder) Then
                        Logging.Log.LogError("Invalid Mornitoring Folder " & m_strMonitoringFolder.Trim & ". Please check SMS Config Key: EDIMonitoringFolder")
                        Return False
                    End If
                    If m_strProcessedFolder.Trim.Length = 0 OrElse Not Directory.Exists(m_strProcessedFolder) Then
                        Logging.Log.LogError("Invalid Processed Folder " & m_strProcessedFolder.Trim & ". Please check SMS Config Key: EDIProcessedFolder")
                        Return False
                    End If
                    If m_strErrorFolder.Trim.Length = 0 OrElse Not Directory.Exists(m_strErrorFolder) Then
                        Logging.Log.LogError("Invalid Error Folder " & m_strErrorFolder.Trim & ". Please check SMS Config Key: EDIErrorFolder")
                        Return False
                    End If
                End If

                conSMS.Close()
            End Using
        Catch ex As Exception
            ' Passes the error to the importer's outer catch, which logs it. No file has been read
            ' or moved at this point.
            Throw ex
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Entry point. It turns the stored EDI name into an EDIName and runs the one importer for that
    ''' format, which makes a single pass over the monitoring folder. An unknown name is logged with
    ''' the list of accepted values and then falls to Case Else, so nothing is imported.
    ''' </summary>
    Public Sub ImportOrders()
        ' The accepted-name list comes from the enum itself, so a new member shows up in the log
        ' text automatically. That member still needs its own Case below before it imports
        ' anything.
        m_lstEDINames.AddRange([Enum].GetNames(GetType(EDIName)))
        m_lstEDINames.Remove(EDIName.NONE.ToString())

        Try
            ' Upper-casing makes the parameter case-insensitive, so "fresho" parses to FRESHO. A
            ' Nothing name, or text matching no member, throws and is swallowed, leaving NONE.
            ' Enum.Parse also accepts digits: "3" gives CROWNJSON, and a number outside the enum
            ' gives a value no Case matches, so the method ends without logging.
            m_enEDIName = CType([Enum].Parse(GetType(EDIName), m_strEDIName.ToUpper()), EDIName)
        Catch ex As Exception

        End Try
        If m_enEDIName = EDIName.NONE Then
            ' m_lstEDINames(0) is STANDARD, the member with the lowest value after NONE, so the
            ' sample printed is ediname=STANDARD. Case is irrelevant despite the text, because the
            ' name is upper-cased before parsing.
            Logging.Log.LogError("EDIFileImporting error: Invalid EDI Name." & vbCrLf &
                                 "Need to set ediname=XXX in fldServiceTasksParameters field " & vbCrLf &
                                 "            ,subrootfolder=XXX" & vbCrLf &
                                 "            in the fldServiceTasksParameters field in the PCS Service Tasks table, separate parameters by a comma." & vbCrLf &
                                 "Where ediname is in lowercase and XXX=" & Join(m_lstEDINames.ToArray, " or ") & vbCrLf &
                                 "i.e. ediname=" & m_lstEDINames(0) & vbCrLf &
                                 "     subrootfolder is an optional. Use this to seperate import orders's folder path for each interface." & vbCrLf &
                                 "i.e. subrootfolder=CROWN or subrootfolder=NAV or subrootfolder=FRESHO etc")
        End If
        ' Every member except NONE has a Case here. Each importer loads its own configuration, so
        ' no other setup is needed between parsing and dispatch.
        Select Case m_enEDIName
            Case EDIName.OBNOLIO
                ImportObnoLioXML()
            Case EDIName.BUYFORCEGROUP
                ImportBuyForceGroupXML()
            Case EDIName.ELVILIXEMAILSMS
                ImportElvilixEmailSMSXML()
            Case EDIName.FRESHO
                ImportFreshoXML()
            Case EDIName.NAV
                ImportNAVCSV()
            Case EDIName.CROWNJSON
                ImportCrownJson()
            Case EDIName.AVC
                ImportAVC()
            Case EDIName.IHG
                ImportIHG()
            Case EDIName.TENCIA
                ImportTenciaCSV()
            Case EDIName.LORVEREL
                ImportLorverelExcel()
            Case EDIName.REGENCY
                ImportRegency()
            Case EDIName.WILDGROCERS
                ImportWildGrocers()
            Case EDIName.STANDARD
                ImportStandardExcel()
            Case Else

        End Select

    End Sub
    ''' <summary>
    ''' Builds a folder path from the configured root, the optional sub-root and a configured
    ''' sub-folder. A value containing ":\" or starting with "\\" is treated as absolute and
    ''' returned unchanged. Example: root "D:\EDI", sub-root "NAV" and sub-folder "Processed" give
    ''' "D:\EDI\NAV\Processed", while "E:\Orders\In" is returned as is. Path.Combine drops earlier
    ''' parts when a later one is rooted, so "\In" loses the root. An empty sub-folder resolves to
    ''' the root plus the sub-root.
    ''' </summary>
    Private Function GetCompleteFolderPath(strRootFolderPath As String, strSubRootFolderPath As String, strSubFolderPath As String) As String
        Dim strCompleteFolderPath As String = ""

        If strSubFolderPath.Contains(":\") Or strSubFolderPath.StartsWith("\\") Then
            strCompleteFolderPath = strSubFolderPath
        Else
            If strSubRootFolderPath.Length > 0 Then
                strCompleteFolderPath = System.IO.Path.Combine(strRootFolderPath, strSubRootFolderPath, strSubFolderPath)
            Else
                strCompleteFolderPath = System.IO.Path.Combine(strRootFolderPath, strSubFolderPath)
            End If
        End If

        Return strCompleteFolderPath
    End Function
    ''' <summary>
    ''' The importer flow that the methods below repeat. It loads configuration, then takes each
    ''' matching file at the top of the monitoring folder: it parses the file, copies the template
    ''' into a Models.Order, passes that to ImportOrderEDI and copies the file to the processed
    ''' folder. On any exception it copies the file to the error folder instead. The file is then
    ''' deleted from the monitoring folder, and one error email and one success email summarise the
    ''' run.
    ''' </summary>
    Private Sub ImportObnoLioCSV()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            ' Only the top level is scanned, so subfolders of the monitoring folder are ignored.
            ' The *.csv pattern also matches longer extensions that begin with csv, which is
            ' documented behaviour of three-letter search patterns in Directory.GetFiles.
            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.csv", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                Try
                    Dim EDIOrderTemplate = clsEDIParser.ParseEDIObnoLioCSV(fileName)

                    If EDIOrderTemplate IsNot Nothing Then

                        Dim newOrder As New Models.Order
                        newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                        newOrder.CompanyCode = EDIOrderTemplate.CompanyCode

                        newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                        newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                        newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                        newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                        newOrder.OrderLines = New List(Of Models.OrderLine)
                        ' Each detail becomes one OrderLine in the parser's order. An empty detail
                        ' list still gives an order with no lines, and that order is passed on
                        ' unchanged.
                        For Each EDIDetail In EDIOrderTemplate.OrderDetails
                            Dim itemDetail As New Models.OrderLine

                            itemDetail.ItemCode = EDIDetail.ItemCode
                            itemDetail.ItemDescription = EDIDetail.ItemDescription
                            itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                            itemDetail.Quantity = EDIDetail.Quantity
                            itemDetail.UOM = EDIDetail.UOM

                            newOrder.OrderLines.Add(itemDetail)
                        Next

                        ' Any exception thrown by this call sends the file to the error folder
                        ' below with the message included in the email. No success line is added,
                        ' because the counter increment comes after the call.
                        Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, True, m_blnEDIAutoApproveOrder, False, False, 1, False, Nothing, 1, False)

                        intSuccessCount += 1

                        ' Success lines are numbered per run. For example, the second imported
                        ' file adds a CRLF, then "2. *****b.csv': ", another CRLF, and the company
                        ' and order number.
                        Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                        SuccessItem &= "Company: " & newOrder.CompanyName & " -  Order Number: " & newOrder.OrderNumber

                        strSuccessMessage &= SuccessItem & vbCrLf

                        Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                        ' Overwrite is True, so a same-named file from an earlier run is replaced
                        ' in the processed folder.
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End If
                Catch ex As Exception
                    ' Errors are numbered separately from successes, so one run can list a "1." in
                    ' both emails.
                    intErrorCount += 1
                    Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                    Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                    strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                    strErrorMessage &= strErrorItem & vbCrLf
                    Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                    System.IO.File.Copy(fileName, strFilePath, True)
                End Try

                ' This runs after both branches, so the file leaves the monitoring folder whether
                ' or not its import succeeded.
                clsGeneralMethods.DeleteFile(fileName, 3)
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            ' Both emails are attempted after every run. Each Send method returns without mailing
            ' when its text is blank, so a run that finds no files sends nothing.
            SendImportErrorEmail(strErrorMessage)

            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)
            SendImportSuccessEmail(strSuccessMessage)

        Catch ex As Exception
            ' Only failures outside the per-file Try reach here, for example LoadConfiguration
            ' throwing or the folder listing failing. The remaining files and both emails are then
            ' skipped.
            Logging.Log.LogError("ImportObnoLio Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the CSV version, and it also sets the delivery date and line notes. Argument
    ''' seven is False here where most importers pass m_blnEDIAutoApproveOrder, so the
    ''' EDIAutoApproveOrder key has no effect on this call. The same holds for BuyForceGroup,
    ''' Elvilix and Fresho.
    ''' </summary>
    Private Sub ImportObnoLioXML()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            ' OBNOLIO, BUYFORCEGROUP, ELVILIXEMAILSMS and FRESHO all take every *.xml, so
            ' each needs its own monitoring folder, normally through a distinct sub-root.
            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.xml", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                Try
                    Dim EDIOrderTemplate = clsEDIParser.ParseEDIObnoLioXMl(fileName)

                    If EDIOrderTemplate IsNot Nothing Then

                        Dim newOrder As New Models.Order
                        newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                        newOrder.CompanyCode = EDIOrderTemplate.CompanyCode

                        newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                        newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                        newOrder.OrderDeliveryDate = CType(EDIOrderTemplate.DeliveryDate, String)
                        newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                        newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                        newOrder.OrderLines = New List(Of Models.OrderLine)
                        For Each EDIDetail In EDIOrderTemplate.OrderDetails
                            Dim itemDetail As New Models.OrderLine

                            itemDetail.ItemCode = EDIDetail.ItemCode
                            itemDetail.ItemDescription = EDIDetail.ItemDescription
                            itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                            itemDetail.Quantity = EDIDetail.Quantity
                            itemDetail.UOM = EDIDetail.UOM
                            itemDetail.Notes = EDIDetail.Notes

                            newOrder.OrderLines.Add(itemDetail)
                        Next

                        ' Apart from the seventh argument, this call matches the CSV importer's,
                        ' so both formats otherwise import orders the same way.
                        Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, True, False, False, False, 1, False, Nothing, 1, False)

                        intSuccessCount += 1

                        Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                        ' Success lines here put the quoted order number first and the company
                        ' second, the reverse of the CSV importer's wording.
                        SuccessItem &= "Order Number: '" & newOrder.OrderNumber & "' - Company: " & newOrder.CompanyName

                        strSuccessMessage &= SuccessItem & vbCrLf

                        Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End If
                Catch ex As Exception
                    intErrorCount += 1
                    Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                    Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                    strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                    strErrorMessage &= strErrorItem & vbCrLf
                    Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                    System.IO.File.Copy(fileName, strFilePath, True)
                End Try

                clsGeneralMethods.DeleteFile(fileName, 3)
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            SendImportErrorEmail(strErrorMessage)

            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)
            SendImportSuccessEmail(strSuccessMessage)
        Catch ex As Exception
            Logging.Log.LogError("ImportObnoLio Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ImportObnoLioXML with its own parser and the same header and line fields. The
    ''' one difference in the ImportOrderEDI call is the third argument.
    ''' </summary>
    Private Sub ImportBuyForceGroupXML()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.xml", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                Try
                    Dim EDIOrderTemplate = clsEDIParser.ParseEDIBuyForceGroupXMl(fileName)

                    If EDIOrderTemplate IsNot Nothing Then

                        Dim newOrder As New Models.Order
                        newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                        
                        newOrder.CompanyCode = EDIOrderTemplate.CompanyCode

                        newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                        newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                        newOrder.OrderDeliveryDate = CType(EDIOrderTemplate.DeliveryDate, String)
                        newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                        newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                        newOrder.OrderLines = New List(Of Models.OrderLine)
                        For Each EDIDetail In EDIOrderTemplate.OrderDetails
                            Dim itemDetail As New Models.OrderLine

                            itemDetail.ItemCode = EDIDetail.ItemCode
                            itemDetail.ItemDescription = EDIDetail.ItemDescription
                            itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                            
                            itemDetail.Quantity = EDIDetail.Quantity
                            itemDetail.UOM = EDIDetail.UOM
                            itemDetail.Notes = EDIDetail.Notes

                            newOrder.OrderLines.Add(itemDetail)
                        Next

                        ' This is the only importer that forwards m_blnDefaultUseCompanyID.
                        ' Because that field is Shared, its value comes from whichever helper was
                        ' constructed last.
                        Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", m_blnDefaultUseCompanyID, True, True, True, False, False, False, 1, False, Nothing, 1, False)

                        intSuccessCount += 1

                        Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                        SuccessItem &= "Order Number: '" & newOrder.OrderNumber & "' - Company: " & newOrder.CompanyName

                        strSuccessMessage &= SuccessItem & vbCrLf

                        Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End If
                Catch ex As Exception
                    intErrorCount += 1
                    Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                    Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                    strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                    strErrorMessage &= strErrorItem & vbCrLf
                    Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                    System.IO.File.Copy(fileName, strFilePath, True)
                End Try

                clsGeneralMethods.DeleteFile(fileName, 3)
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            SendImportErrorEmail(strErrorMessage)

            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)
            SendImportSuccessEmail(strSuccessMessage)
        Catch ex As Exception
            Logging.Log.LogError("ImportByForceGroup Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow for *.xml, but the dates come from different places: the order date is the import
    ''' time rather than a value from the file, the checkout date is the template's ProcessingDate,
    ''' and the delivery date is its DeliveryDate. Each line also carries a price and a price-change
    ''' reason.
    ''' </summary>
    Private Sub ImportElvilixEmailSMSXML()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.xml", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                Try
                    Dim EDIOrderTemplate = clsEDIParser.ParseFreshlineEmailSMSXMl(fileName)

                    If EDIOrderTemplate IsNot Nothing Then

                        Dim newOrder As New Models.Order
                        ' ExternalOrderID is copied only by this importer.
                        newOrder.ExternalOrderID = EDIOrderTemplate.ExternalOrderID
                        newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                        newOrder.CompanyCode = EDIOrderTemplate.CompanyCode

                        ' CType on DateTime.Now uses the current culture's date and time format,
                        ' so the stored text depends on the regional settings of the process.
                        newOrder.OrderDate = CType(DateTime.Now, String)

                        newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.ProcessingDate, String)
                        newOrder.OrderDeliveryDate = CType(EDIOrderTemplate.DeliveryDate, String)
                        newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                        newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                        newOrder.OrderLines = New List(Of Models.OrderLine)
                        For Each EDIDetail In EDIOrderTemplate.OrderDetails
                            Dim itemDetail As New Models.OrderLine

                            itemDetail.ItemCode = EDIDetail.ItemCode
                            itemDetail.ItemDescription = EDIDetail.ItemDescription
                            itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                            itemDetail.Quantity = EDIDetail.Quantity
                            itemDetail.UOM = EDIDetail.UOM
                            ' A line price is carried here, by the two Excel importers and by
                            ' Tencia. PriceChangeReason is set only here.
                            itemDetail.PriceExGST = EDIDetail.PriceExGST
                            itemDetail.PriceChangeReason = EDIDetail.PriceChangeReason
                            itemDetail.Notes = EDIDetail.Notes

                            newOrder.OrderLines.Add(itemDetail)
                        Next

                        ' Arguments 11 and 14 are True here. This is the only importer that sets
                        ' the last argument, so a change to how ImportOrderEDI treats it affects
                        ' this format alone.
                        Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, True, False, False, False, 1, True, Nothing, 1, True)

                        intSuccessCount += 1

                        Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                        SuccessItem &= "Order Number: '" & newOrder.OrderNumber & "' - Company: " & newOrder.CompanyName

                        strSuccessMessage &= SuccessItem & vbCrLf

                        Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End If
                Catch ex As Exception
                    intErrorCount += 1
                    Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                    Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                    strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                    strErrorMessage &= strErrorItem & vbCrLf
                    Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                    System.IO.File.Copy(fileName, strFilePath, True)
                End Try

                clsGeneralMethods.DeleteFile(fileName, 3)
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            SendImportErrorEmail(strErrorMessage)

            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)
            SendImportSuccessEmail(strSuccessMessage)
        Catch ex As Exception
            Logging.Log.LogError("ImportByForceGroup Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow for *.xml with two additions. Under the FLT customization, the checkout date
    ''' becomes a pick date before delivery and the order is not flagged urgent. Errors are emailed
    ''' under a fixed subject.
    ''' </summary>
    Private Sub ImportFreshoXML()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.xml", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                Try
                    Dim EDIOrderTemplate = clsEDIParser.ParseEDIFreshoXMl(fileName)

                    If EDIOrderTemplate IsNot Nothing Then
                        ' isUrgent is passed as ImportOrderEDI's sixth argument, where the other
                        ' importers pass True. It turns False only in the FLT branch.
                        Dim isUrgent As Boolean = True
                        Dim newOrder As New Models.Order
                        newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                        newOrder.CompanyCode = EDIOrderTemplate.CompanyCode

                        newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)

                        Dim orderPickDate As DateTime = EDIOrderTemplate.DeliveryDate

                        ' decrease delivery date to 1 day to be final order pick date
                        If m_strDefaultCustomerCustomization.ToUpper() = "FLT" Then

                            isUrgent = False

                            ' Weekday with FirstDayOfWeek.Sunday numbers Sunday as 1 through
                            ' Saturday as 7. Traced: a Monday delivery (2) moves back three days
                            ' to Friday, a Sunday (1) moves back two days, a Saturday (7) moves
                            ' back one day, and a Wednesday (4) falls to Case Else and picks
                            ' Tuesday.
                            Dim dayOfWeek As Integer = Microsoft.VisualBasic.Weekday(EDIOrderTemplate.DeliveryDate, FirstDayOfWeek.Sunday)
                            Select Case dayOfWeek
                                Case 1
                                    ' if order pick date is Sunday then move back to Friday
                                    orderPickDate = orderPickDate.AddDays(-2)
                                Case 2
                                    ' if order pick date is Monday then move back to Friday
                                    orderPickDate = orderPickDate.AddDays(-3)
                                Case 7
                                    ' if order pick date is Saturday then move back to Friday
                                    orderPickDate = orderPickDate.AddDays(-1)
                                Case Else
                                    ' Deliveries from Tuesday to Friday pick on the previous day,
                                    ' so a Tuesday delivery picks on Monday. AddDays keeps the
                                    ' time of day.
                                    orderPickDate = orderPickDate.AddDays(-1)

                            End Select
                        End If

                        ' CType to String formats the DateTime with the current culture. A value
                        ' at exactly midnight yields only the date part.
                        newOrder.OrderCheckoutDate = CType(orderPickDate, String)
                        newOrder.OrderDeliveryDate = CType(EDIOrderTemplate.DeliveryDate, String)
                        newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                        newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                        newOrder.OrderLines = New List(Of Models.OrderLine)
                        For Each EDIDetail In EDIOrderTemplate.OrderDetails
                            Dim itemDetail As New Models.OrderLine

                            itemDetail.ItemCode = EDIDetail.ItemCode
                            itemDetail.ItemDescription = EDIDetail.ItemDescription
                            itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                            itemDetail.Quantity = EDIDetail.Quantity
                            itemDetail.UOM = EDIDetail.UOM
                            itemDetail.Notes = EDIDetail.Notes

                            newOrder.OrderLines.Add(itemDetail)
                        Next

                        Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, isUrgent, False, False, False, 1, False, Nothing, 1, False)

                        intSuccessCount += 1

                        Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                        SuccessItem &= "Order Number: '" & newOrder.OrderNumber & "' - Company: " & newOrder.CompanyName

                        strSuccessMessage &= SuccessItem & vbCrLf

                        Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End If
                Catch ex As Exception
                    intErrorCount += 1
                    Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                    Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                    strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                    strErrorMessage &= strErrorItem & vbCrLf
                    Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                    System.IO.File.Copy(fileName, strFilePath, True)
                End Try

                clsGeneralMethods.DeleteFile(fileName, 3)
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            ' The fixed subject replaces the configured one and also drops the sub-root suffix
            ' that LoadConfiguration adds.
            SendImportErrorEmail(strErrorMessage, "[Error] Elvilix Tasmania - EDI Fresho Importing Error Log")

        Catch ex As Exception
            Logging.Log.LogError("ImportFresho Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow, but the folder is listed with *.* and filtered by lower-cased name, accepting
    ''' .csv and .bak files. Anything else stays in the folder untouched, because the delete sits
    ''' inside the filter.
    ''' </summary>
    Private Sub ImportNAVCSV()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.*", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                Dim strFileName As String = f1.Name.Trim.ToLower
                ' The name is lower-cased first, so ORDERS.BAK or ORDERS.CSV is taken too. Both
                ' extensions go through the same CSV parser.
                If strFileName.EndsWith(".csv") Or strFileName.EndsWith(".bak") Then
                    Try
                        Dim EDIOrderTemplate = clsEDIParser.ParseEDINAV_CSV(fileName)

                        If EDIOrderTemplate IsNot Nothing Then

                            Dim newOrder As New Models.Order
                            newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                            newOrder.CompanyCode = EDIOrderTemplate.CompanyCode

                            newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                            newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                            newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                            newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                            newOrder.OrderLines = New List(Of Models.OrderLine)
                            For Each EDIDetail In EDIOrderTemplate.OrderDetails
                                Dim itemDetail As New Models.OrderLine

                                itemDetail.ItemCode = EDIDetail.ItemCode
                                itemDetail.ItemDescription = EDIDetail.ItemDescription
                                itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                                itemDetail.Quantity = EDIDetail.Quantity
                                itemDetail.UOM = EDIDetail.UOM
                                ' Every line gets the fixed note "Imported" rather than a value
                                ' from the file.
                                itemDetail.Notes = "Imported"
                                newOrder.OrderLines.Add(itemDetail)
                            Next

                            Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, True, m_blnEDIAutoApproveOrder, False, False, 1, False, Nothing, 1, False)

                            intSuccessCount += 1

                            Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                            SuccessItem &= "Company: " & newOrder.CompanyName & " -  Order Number: " & newOrder.OrderNumber

                            strSuccessMessage &= SuccessItem & vbCrLf

                            Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                            System.IO.File.Copy(fileName, strFilePath, True)
                        End If
                    Catch ex As Exception
                        intErrorCount += 1
                        Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                        Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                        strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                        strErrorMessage &= strErrorItem & vbCrLf
                        Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End Try

                    clsGeneralMethods.DeleteFile(fileName, 3)
                End If
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            SendImportErrorEmail(strErrorMessage)

            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)
            SendImportSuccessEmail(strSuccessMessage)

        Catch ex As Exception
            Logging.Log.LogError("ImportNAVOrders Error: " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow for .json files found by the *.* listing; other files stay untouched. Line notes
    ''' are not copied.
    ''' </summary>
    Private Sub ImportCrownJson()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.*", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                ' EndsWith ignores Option Compare Text, so the name is lower-cased first;
                ' ORDER.JSON is therefore picked up.
                If f1.Name.Trim.ToLower.EndsWith(".json") Then
                    Try
                        Dim EDIOrderTemplate = clsEDIParser.ParseEDICROWN_JSON(fileName)

                        If EDIOrderTemplate IsNot Nothing Then

                            Dim newOrder As New Models.Order
                            newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                            newOrder.CompanyCode = EDIOrderTemplate.CompanyCode
                            ' Vendor number and name are copied only by the CROWNJSON, AVC, IHG,
                            ' REGENCY and WILDGROCERS importers.
                            newOrder.VendorNo = EDIOrderTemplate.VendorNo
                            newOrder.VendorName = EDIOrderTemplate.VendorName

                            newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                            newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                            newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                            newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                            newOrder.OrderLines = New List(Of Models.OrderLine)
                            For Each EDIDetail In EDIOrderTemplate.OrderDetails
                                Dim itemDetail As New Models.OrderLine

                                itemDetail.ItemCode = EDIDetail.ItemCode
                                itemDetail.ItemDescription = EDIDetail.ItemDescription
                                itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                                itemDetail.Quantity = EDIDetail.Quantity
                                itemDetail.UOM = EDIDetail.UOM
                                newOrder.OrderLines.Add(itemDetail)
                            Next

                            Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, True, m_blnEDIAutoApproveOrder, False, False, 1, False, Nothing, 1, False)

                            intSuccessCount += 1

                            Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                            SuccessItem &= "Company: " & newOrder.CompanyName & " -  Order Number: " & newOrder.OrderNumber

                            strSuccessMessage &= SuccessItem & vbCrLf

                            Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                            System.IO.File.Copy(fileName, strFilePath, True)
                        End If
                    Catch ex As Exception
                        intErrorCount += 1
                        Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                        Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                        strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                        strErrorMessage &= strErrorItem & vbCrLf
                        Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End Try

                    clsGeneralMethods.DeleteFile(fileName, 3)
                End If
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            SendImportErrorEmail(strErrorMessage)

            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)
            SendImportSuccessEmail(strSuccessMessage)
        Catch ex As Exception
            Logging.Log.LogError("ImportCrownJson Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same as ImportCrownJson except that it takes .csv files and uses the AVC CSV parser. Vendor
    ''' fields are copied and line notes are not.
    ''' </summary>
    Private Sub ImportAVC()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.*", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                If f1.Name.Trim.ToLower.EndsWith(".csv") Then
                    Try
                        Dim EDIOrderTemplate = clsEDIParser.ParseEDIAVC_CSV(fileName)

                        If EDIOrderTemplate IsNot Nothing Then

                            Dim newOrder As New Models.Order
                            newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                            newOrder.CompanyCode = EDIOrderTemplate.CompanyCode
                            newOrder.VendorNo = EDIOrderTemplate.VendorNo
                            newOrder.VendorName = EDIOrderTemplate.VendorName

                            newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                            newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                            newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                            newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                            newOrder.OrderLines = New List(Of Models.OrderLine)
                            For Each EDIDetail In EDIOrderTemplate.OrderDetails
                                Dim itemDetail As New Models.OrderLine

                                itemDetail.ItemCode = EDIDetail.ItemCode
                                itemDetail.ItemDescription = EDIDetail.ItemDescription
                                itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                                itemDetail.Quantity = EDIDetail.Quantity
                                itemDetail.UOM = EDIDetail.UOM
                                newOrder.OrderLines.Add(itemDetail)
                            Next

                            Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, True, m_blnEDIAutoApproveOrder, False, False, 1, False, Nothing, 1, False)

                            intSuccessCount += 1

                            Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                            SuccessItem &= "Company: " & newOrder.CompanyName & " -  Order Number: " & newOrder.OrderNumber

                            strSuccessMessage &= SuccessItem & vbCrLf

                            Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                            System.IO.File.Copy(fileName, strFilePath, True)
                        End If
                    Catch ex As Exception
                        intErrorCount += 1
                        Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                        Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                        strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                        strErrorMessage &= strErrorItem & vbCrLf
                        Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End Try

                    clsGeneralMethods.DeleteFile(fileName, 3)
                End If
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            SendImportErrorEmail(strErrorMessage)

            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)
            SendImportSuccessEmail(strSuccessMessage)
        Catch ex As Exception
            Logging.Log.LogError("ImportCrownJson Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow for HTML order files, with vendor fields and line notes copied.
    ''' </summary>
    Private Sub ImportIHG()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            ' The *.html pattern and the EndsWith check together keep only names ending in .html
            ' in any case, so a .htm file is not picked up.
            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.html", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                If f1.Name.Trim.ToLower.EndsWith(".html") Then
                    Try
                        Dim EDIOrderTemplate = clsEDIParser.ParseEDIIHG_HTML(fileName)

                        If EDIOrderTemplate IsNot Nothing Then

                            Dim newOrder As New Models.Order
                            newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                            newOrder.CompanyCode = EDIOrderTemplate.CompanyCode
                            newOrder.VendorNo = EDIOrderTemplate.VendorNo
                            newOrder.VendorName = EDIOrderTemplate.VendorName

                            newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                            newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                            newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                            newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                            newOrder.OrderLines = New List(Of Models.OrderLine)
                            For Each EDIDetail In EDIOrderTemplate.OrderDetails
                                Dim itemDetail As New Models.OrderLine

                                itemDetail.ItemCode = EDIDetail.ItemCode
                                itemDetail.ItemDescription = EDIDetail.ItemDescription
                                itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                                itemDetail.Quantity = EDIDetail.Quantity
                                itemDetail.UOM = EDIDetail.UOM
                                itemDetail.Notes = EDIDetail.Notes
                                newOrder.OrderLines.Add(itemDetail)
                            Next

                            Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, True, m_blnEDIAutoApproveOrder, False, False, 1, False, Nothing, 1, False)

                            intSuccessCount += 1

                            Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                            SuccessItem &= "Company: " & newOrder.CompanyName & " -  Order Number: " & newOrder.OrderNumber

                            strSuccessMessage &= SuccessItem & vbCrLf

                            Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                            System.IO.File.Copy(fileName, strFilePath, True)
                        End If
                    Catch ex As Exception
                        intErrorCount += 1
                        Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                        Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                        strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                        strErrorMessage &= strErrorItem & vbCrLf
                        Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End Try

                    clsGeneralMethods.DeleteFile(fileName, 3)
                End If
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            SendImportErrorEmail(strErrorMessage)

            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)
            SendImportSuccessEmail(strSuccessMessage)
        Catch ex As Exception
            Logging.Log.LogError("ImportCrownJson Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Imports text files that can each hold several orders, grouped by reference number. For each
    ''' order it makes sure the customer and products exist through the clsArrowTencia helper,
    ''' updates or rejects an order already stored in the SMS database, and then imports the lines.
    ''' A file goes to the error folder if any of its orders failed, otherwise to the processed
    ''' folder. One SMS connection is opened per file, and customers and checked products are cached
    ''' for the whole run.
    ''' </summary>
    Private Sub ImportTenciaCSV()
        Try
            If LoadConfiguration() = False Then Exit Sub

            ' avl holds the stock code "INVDISC", compared upper-cased. A line with this code
            ' changes the customer import, the line pricing and the order's discount below.
            Dim avl As String = "INVDISC"
            ' These two strings collect the per-order update and already-exists lines for the
            ' emails sent at the end.
            Dim strErrorMessageImportCustomer As String = ""
            Dim strSuccessMessageImportCustomer As String = ""
            Dim strErrorMessage As String = ""

            Dim intErrorCount As Integer = 0

            ' Run-wide caches: dicCustomers maps a customer code to its company DataRow, and
            ' lstItemCodeImported holds stock codes already checked, across all files of the run.
            ' Hashtable keys and List.Contains are case-sensitive, unlike the = comparisons in
            ' this file.
            Dim dicCustomers As New Hashtable
            Dim lstItemCodeImported As New List(Of String)

            Dim clsArrowTencia As New clsArrowTenciaHelpers(m_strConnectionString_PCS, m_strConnectionString_SMS, Nothing)

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.txt", SearchOption.TopDirectoryOnly)

                Dim strErrorFileMessage As String = ""
                Dim f1 As New FileInfo(fileName)

                Try
                    Dim dtOrderDetails As DataTable = clsGeneralMethods.ReadTextFileToDataTable(fileName, "TenciaOrders", False)
                    If dtOrderDetails IsNot Nothing AndAlso dtOrderDetails.Rows.Count > 0 Then

                        ' Columns are renamed by position, so each file must supply at least 14
                        ' columns in this fixed order. A missing column throws here, and the
                        ' general catch below sends the file to the error folder.
                        dtOrderDetails.Columns(0).ColumnName = "COMPANY_CODE"
                        dtOrderDetails.Columns(1).ColumnName = "TRANS_TYPE"
                        dtOrderDetails.Columns(2).ColumnName = "REFERENCE_NBR"
                        dtOrderDetails.Columns(3).ColumnName = "REFERENCE_DUPLICATE"
                        dtOrderDetails.Columns(4).ColumnName = "CUSTOMER_CODE"
                        dtOrderDetails.Columns(5).ColumnName = "ORDER_DATE"
                        dtOrderDetails.Columns(6).ColumnName = "DELIVERY_DATE"
                        dtOrderDetails.Columns(7).ColumnName = "CUSTOMER_ORDER"
                        dtOrderDetails.Columns(8).ColumnName = "LINE_NBR"
                        dtOrderDetails.Columns(9).ColumnName = "LINE_TYPE"
                        dtOrderDetails.Columns(10).ColumnName = "STOCK_CODE"
                        dtOrderDetails.Columns(11).ColumnName = "DESCRIPTION"
                        dtOrderDetails.Columns(12).ColumnName = "PACK_SLIP_QTY"
                        dtOrderDetails.Columns(13).ColumnName = "UNIT_PRICE"


                        ' One connection per file serves every customer, product and order lookup
                        ' and update for that file's orders.
                        Using conSMS As New SqlConnection(m_strConnectionString_SMS)
                            conSMS.Open()

                            ' ToTable(True, ...) keeps one row per distinct reference and customer
                            ' pair. For example, three rows for reference 5001 with customer C1
                            ' give one pair, so order 5001 is built once from all three rows.
                            Dim dtOrderIDs As DataTable = dtOrderDetails.DefaultView.ToTable(True, "REFERENCE_NBR", "CUSTOMER_CODE")
                            For Each rowOrderID As DataRow In dtOrderIDs.Rows
                                Dim strOrderID As String = ""

                                Dim strCustomerCode As String = ""
                                Dim strCompanyNote As String = ""
                                Dim strCompanyDiscount As Decimal = 0


                                Try
                                    Dim order As New Models.Order
                                    order.OrderID = CType(rowOrderID("REFERENCE_NBR"), String)
                                    strCustomerCode = CType(rowOrderID("CUSTOMER_CODE"), String)

                                    strOrderID = order.OrderID

                                    ' The reference is quoted into a DataTable filter expression.
                                    Dim dr2() As DataRow = dtOrderDetails.Select("REFERENCE_NBR='" & order.OrderID.Replace("'", "''") & "'")
                                    ' drCustomer is the first row of this order whose trimmed
                                    ' stock code equals INVDISC ignoring case. If it exists, the
                                    ' customer is imported below even when the customer is already
                                    ' in the database.
                                    Dim drCustomer As DataRow = (From x In dr2 Where x("STOCK_CODE").ToString.Trim.ToUpper = avl.ToUpper).FirstOrDefault

                                    ' Only uncached customers are looked up. Once a customer is
                                    ' cached, an INVDISC line in a later order of the same run no
                                    ' longer triggers ImportCustomers.
                                    If Not dicCustomers.Contains(strCustomerCode) Then
                                        Try
                                            Dim dtCustomers As DataTable = clsSMSCompany.GetCompanyDataTableByCode(conSMS, strCustomerCode)
                                            ' The customer is imported through the helper when
                                            ' missing or when this order has an INVDISC line, and
                                            ' is then read again. If it is still missing, the code
                                            ' is not cached and is looked up again for its next
                                            ' order; errors in this block are swallowed.
                                            If dtCustomers.Rows.Count = 0 Or drCustomer IsNot Nothing Then
                                                clsArrowTencia.ImportCustomers(Nothing, strCustomerCode)
                                                dtCustomers = clsSMSCompany.GetCompanyDataTableByCode(conSMS, strCustomerCode)
                                            End If
                                            If dtCustomers.Rows.Count > 0 Then
                                                dicCustomers.Add(strCustomerCode, dtCustomers.Rows.Item(0))
                                            End If

                                        Catch ex As Exception

                                        End Try
                                    End If
                                    ' Hashtable returns Nothing for a missing key. A customer that
                                    ' failed to load therefore leaves the note empty and the
                                    ' discount at 0 instead of stopping the order.
                                    Dim dt As DataRow = dicCustomers.Item(strCustomerCode)
                                    If dt IsNot Nothing Then
                                        ' Concatenating "" turns a DBNull note into an empty
                                        ' string. The note becomes the order instructions, and the
                                        ' discount is applied only through an INVDISC line.
                                        strCompanyNote = CStr(dt("CompanyNote") & "")
                                        strCompanyDiscount = clsGeneralMethods.ParseDecimal(dt("CompanyDiscount"), -1, 0D)
                                    End If

                                    ' Passed as ImportOrderEDI's ninth argument. It turns True
                                    ' only after an existing, unpicked order has been updated and
                                    ' its details deleted.
                                    Dim blnIsShipmentExportedToArrow As Boolean = False

                                    For i As Integer = 0 To dr2.Count - 1
                                        Dim dr As DataRow = dr2(i)
                                        Dim strOrderLineCode As String = CStr(dr("STOCK_CODE"))
                                        strOrderLineCode = strOrderLineCode.Trim

                                        'Use the first row for OrderHeader
                                        If i = 0 Then
                                            ' Header columns of the group's later rows are never
                                            ' read, so differing values there have no effect.
                                            order.OrderNumber = CStr(dr("CUSTOMER_ORDER") & "")
                                            order.CompanyCode = CStr(dr("CUSTOMER_CODE"))
                                            ' Dates arrive as eight-digit yyyyMMdd text and are
                                            ' stored as strings of the parsed value; the update
                                            ' below parses them back.
                                            order.OrderDate = CStr(clsGeneralMethods.ParseDateTime(dr("ORDER_DATE"), "yyyyMMdd"))
                                            order.OrderCheckoutDate = CStr(clsGeneralMethods.ParseDateTime(dr("DELIVERY_DATE"), "yyyyMMdd"))
                                            order.InvoiceNo = order.OrderID ' Set InvoiceNo (Order Ref:) to OrderID (Invoice Nbr)
                                            order.OrderNotes = ""

                                            ' Instructions come from the customer's CompanyNote,
                                            ' not from the file.
                                            order.OrderInstructions = strCompanyNote

                                            Dim blnIsBeingPicked As Boolean = False
                                            Dim decPickedPercentage As Decimal = 0D
                                            ' A positive result is taken as the ID of an order
                                            ' already stored under this reference. The two picking
                                            ' values are read after the call. The ID is narrowed
                                            ' to Integer for the update and delete, so a value
                                            ' above Integer.MaxValue throws OverflowException and
                                            ' fails this order.
                                            Dim blnOrderExportedToArrow As Long = clsSMSOrders.CheckByOrderAccountID(conSMS, order.OrderID.ToString, blnIsBeingPicked, decPickedPercentage)
                                            'Check if Tencia's order exists, if yes then update the order and delete its details before importing it
                                            If blnOrderExportedToArrow > 0 Then
                                                ' An existing order is replaced only when it is not
                                                ' being picked and its picked percentage is exactly
                                                ' 0. Otherwise the Throw fails this order, and later
                                                ' the whole file goes to the error folder.
                                                If Not blnIsBeingPicked AndAlso decPickedPercentage = 0D Then
                                                    ' Only the ordered date, checkout date, instructions
                                                    ' and order number are updated. All detail lines are
                                                    ' then deleted, so the lines from this file replace
                                                    ' them.
                                                    clsSMSOrders.Update(conSMS, CType(blnOrderExportedToArrow, Integer), New SqlParameter() {
                                                                    New SqlParameter("@OrderedDate", clsGeneralMethods.ParseDateTime(order.OrderDate, "")),
                                                                    New SqlParameter("@OrderCheckoutDate", clsGeneralMethods.ParseDateTime(order.OrderCheckoutDate, "")),
                                                                    New SqlParameter("@OrderInstructions", order.OrderInstructions),
                                                                    New SqlParameter("@OrderNo", order.OrderNumber)
                                                                    })

                                                    clsSMSOrdersDetails.DeleteOrderDetail(conSMS, CType(blnOrderExportedToArrow, Integer))
                                                    blnIsShipmentExportedToArrow = True
                                                    ' This line is the only text from a Tencia run that
                                                    ' reaches the success email.
                                                    strSuccessMessageImportCustomer &= " -Tencia Order " & order.InvoiceNo & " has been updated in Valtatia successfully!" & vbCrLf
                                                Else
                                                    Dim strMessage As String = " already exists"
                                                    If blnIsBeingPicked Then
                                                        strMessage &= " and shipment was exported to Tencia."
                                                    ElseIf decPickedPercentage > 0D Then
                                                        strMessage &= " and being picked"
                                                    End If
                                                    strErrorMessageImportCustomer &= " -Tencia Order " & order.InvoiceNo & strMessage & vbCrLf

                                                    Throw New Exception(strMessage)
                                                End If
                                            End If
                                            order.OrderLines = New List(Of Models.OrderLine)

                                        End If

                                        Dim orderLine As New Models.OrderLine
                                        orderLine.Line = clsGeneralMethods.ParseInteger(dr("LINE_NBR"), -1)
                                        orderLine.ItemCode = strOrderLineCode
                                        orderLine.ItemDescription = CStr(dr("DESCRIPTION"))
                                        orderLine.CustomerCodeCode = ""
                                        orderLine.UOM = ""

                                        ' The INVDISC line keeps a zero price and quantity 1, is
                                        ' marked picked, and copies the customer's discount onto
                                        ' the order. Every other line takes its price from
                                        ' UNIT_PRICE and its quantity from PACK_SLIP_QTY.
                                        If strOrderLineCode.ToUpper = avl.ToUpper Then
                                            'orderLine or <avl> for charge
                                            'It isn't included in the invoice and has $0 value
                                            orderLine.PriceExGST = 0
                                            orderLine.Quantity = 1
                                            orderLine.IsPicked = True

                                            order.CompanyDiscountPercentage = strCompanyDiscount
                                        Else
                                            orderLine.PriceExGST = clsGeneralMethods.ParseDecimal(dr("UNIT_PRICE"), -1, 0D)
                                            ' CType from the cell to Decimal converts text with
                                            ' the current culture. A blank or non-numeric quantity
                                            ' throws InvalidCastException and fails the whole
                                            ' order.
                                            orderLine.Quantity = CType(dr("PACK_SLIP_QTY"), Decimal)
                                        End If

                                        If orderLine.ItemCode.Trim.Length > 0 Then
                                            order.OrderLines.Add(orderLine)
                                        End If

                                        ' Each stock code is checked once per run. A code without
                                        ' a product ID above 0 is imported through the helper, and
                                        ' the code is remembered afterwards, so later orders in
                                        ' the run skip both the lookup and the import.
                                        If Not lstItemCodeImported.Contains(strOrderLineCode) Then
                                            If clsSMSProduct.GetIDByPLU(conSMS, strOrderLineCode) <= 0 Then
                                                clsArrowTencia.ImportProducts(Nothing, strOrderLineCode)
                                            End If
                                            lstItemCodeImported.Add(strOrderLineCode)
                                        End If

                                    Next

                                    ' Export to Arrow
                                    Me.m_clsSMSOrderImp.ImportOrderEDI(order, "", False, False, False, True, True, True, blnIsShipmentExportedToArrow, 1, True, Nothing, 1, False)

                                Catch ex As Exception
                                    ' Per-order errors are gathered and the loop moves on, so the
                                    ' other orders in the same file are still imported. For
                                    ' example, a failure of order 5002 adds "Order ID 5002: "
                                    ' followed by its message.
                                    strErrorFileMessage &= "Order ID " & strOrderID & ": " & ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)

                                End Try
                            Next

                            conSMS.Close()
                        End Using

                        ' A file with any failed order goes wholly to the error folder, even
                        ' though its other orders are already imported. If the file is moved back
                        ' and retried, those orders reach the existing-order branch and are either
                        ' updated if still unpicked or rejected as already existing.
                        If strErrorFileMessage.Trim.Length > 0 Then
                            intErrorCount += 1
                            Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & strErrorFileMessage)
                            Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                            strErrorItem &= strErrorFileMessage.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                            strErrorMessage &= strErrorItem & vbCrLf

                            Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                            System.IO.File.Copy(fileName, strFilePath, True)
                        Else
                            Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                            System.IO.File.Copy(fileName, strFilePath, True)
                        End If
                    End If


                    clsGeneralMethods.DeleteFile(fileName, 3)

                Catch ex As System.Data.SqlClient.SqlException
                    ' A SqlException reaching here, for example when the connection cannot be
                    ' opened, is logged, but the file is neither copied nor deleted. It stays in
                    ' the monitoring folder and is read again on the next run.
                    intErrorCount += 1
                    Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                    Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                    strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                    strErrorMessage &= strErrorItem & vbCrLf

                Catch ex As Exception
                    ' Any other failure of the file as a whole, such as a read or column-rename
                    ' error, copies the file to the error folder and deletes it.
                    intErrorCount += 1
                    Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                    Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                    strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                    strErrorMessage &= strErrorItem & vbCrLf

                    Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                    System.IO.File.Copy(fileName, strFilePath, True)

                    clsGeneralMethods.DeleteFile(fileName, 3)
                End Try
            Next

            ' The emails carry the update and already-exists lines collected per order. A blank
            ' string sends nothing.
            SendImportErrorEmail(strErrorMessageImportCustomer)
            SendImportSuccessEmail(strSuccessMessageImportCustomer)

        Catch ex As Exception
            Logging.Log.LogError("ImportTenciaCSV Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Uses ImportOrderEDI_Lorverel instead of ImportOrderEDI and carries price and weight on each
    ''' line. The *.xls pattern also picks up .xlsx files.
    ''' </summary>
    Private Sub ImportLorverelExcel()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.xls", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                Dim strFileName As String = f1.Name.Trim.ToLower
                Try
                    Dim EDIOrderTemplate = clsEDIParser.ParseEDIPARDOO_EXCEL(fileName)

                    If EDIOrderTemplate IsNot Nothing Then

                        Dim newOrder As New Models.Order
                        newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                        ' Unlike most importers, the company name is taken from the template, so
                        ' the success line can print it.
                        newOrder.CompanyName = EDIOrderTemplate.CompanyName
                        newOrder.CompanyCode = EDIOrderTemplate.CompanyCode

                        newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                        newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                        newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                        newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                        newOrder.OrderLines = New List(Of Models.OrderLine)
                        For Each EDIDetail In EDIOrderTemplate.OrderDetails
                            Dim itemDetail As New Models.OrderLine

                            itemDetail.ItemCode = EDIDetail.ItemCode
                            itemDetail.ItemDescription = EDIDetail.ItemDescription
                            itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                            itemDetail.PriceExGST = EDIDetail.PriceExGST
                            itemDetail.Quantity = EDIDetail.Quantity
                            itemDetail.Weight = EDIDetail.Weight
                            itemDetail.UOM = EDIDetail.UOM
                            itemDetail.Notes = EDIDetail.Notes

                            newOrder.OrderLines.Add(itemDetail)
                        Next

                        ' This call receives only the order and the number 1. No approval or
                        ' default flags are passed, so m_blnEDIAutoApproveOrder has no effect on
                        ' this format.
                        Me.m_clsSMSOrderImp.ImportOrderEDI_Lorverel(newOrder, 1)

                        intSuccessCount += 1

                        Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                        SuccessItem &= "Company: " & newOrder.CompanyName & " -  Order Number: " & newOrder.OrderNumber

                        strSuccessMessage &= SuccessItem & vbCrLf

                        Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End If
                Catch ex As Exception
                    intErrorCount += 1
                    Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                    Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                    strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                    strErrorMessage &= strErrorItem & vbCrLf
                    Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                    System.IO.File.Copy(fileName, strFilePath, True)
                End Try

                clsGeneralMethods.DeleteFile(fileName, 3)
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)

            SendImportErrorEmail(strErrorMessage)
            SendImportSuccessEmail(strSuccessMessage)
        Catch ex As Exception
            Logging.Log.LogError("ImportNAVOrders Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow for .pdf files from the *.* listing; other files stay untouched. A blank company
    ''' code from the parser falls back to m_strDefaultCompanyCode, which is Shared and so comes
    ''' from the last helper constructed.
    ''' </summary>
    Private Sub ImportRegency()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.*", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                If f1.Name.Trim.ToLower.EndsWith(".pdf") Then
                    Try
                        Dim EDIOrderTemplate = clsEDIParser.ParseEDIRegency_PDF(fileName)

                        If EDIOrderTemplate IsNot Nothing Then

                            Dim newOrder As New Models.Order
                            newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                            newOrder.CompanyCode = EDIOrderTemplate.CompanyCode
                            If newOrder.CompanyCode.Trim.Length = 0 Then
                                newOrder.CompanyCode = m_strDefaultCompanyCode
                            End If
                            newOrder.VendorNo = EDIOrderTemplate.VendorNo
                            newOrder.VendorName = EDIOrderTemplate.VendorName

                            newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                            newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                            newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                            newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                            newOrder.OrderLines = New List(Of Models.OrderLine)
                            For Each EDIDetail In EDIOrderTemplate.OrderDetails
                                Dim itemDetail As New Models.OrderLine

                                itemDetail.ItemCode = EDIDetail.ItemCode
                                itemDetail.ItemDescription = EDIDetail.ItemDescription
                                itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                                itemDetail.Quantity = EDIDetail.Quantity
                                itemDetail.UOM = EDIDetail.UOM
                                newOrder.OrderLines.Add(itemDetail)
                            Next

                            Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, True, m_blnEDIAutoApproveOrder, False, False, 1, False, Nothing, 1, False)

                            intSuccessCount += 1

                            Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                            SuccessItem &= "Company: " & newOrder.CompanyName & " -  Order Number: " & newOrder.OrderNumber

                            strSuccessMessage &= SuccessItem & vbCrLf

                            Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                            System.IO.File.Copy(fileName, strFilePath, True)
                        End If
                    Catch ex As Exception
                        intErrorCount += 1
                        Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                        Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                        strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                        strErrorMessage &= strErrorItem & vbCrLf
                        Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End Try

                    clsGeneralMethods.DeleteFile(fileName, 3)
                End If
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            SendImportErrorEmail(strErrorMessage)

            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)
            SendImportSuccessEmail(strSuccessMessage)
        Catch ex As Exception
            Logging.Log.LogError("ImportCrownJson Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ImportRegency, but for .csv files and with its own parser.
    ''' </summary>
    Private Sub ImportWildGrocers()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.*", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                If f1.Name.Trim.ToLower.EndsWith(".csv") Then
                    Try
                        Dim EDIOrderTemplate = clsEDIParser.ParseEDIWildGrocers_CSV(fileName)

                        If EDIOrderTemplate IsNot Nothing Then

                            Dim newOrder As New Models.Order
                            newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                            newOrder.CompanyCode = EDIOrderTemplate.CompanyCode
                            newOrder.VendorNo = EDIOrderTemplate.VendorNo
                            newOrder.VendorName = EDIOrderTemplate.VendorName

                            newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                            newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                            newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                            newOrder.OrderNotes = EDIOrderTemplate.OrderNotes


                            ' The default-company fallback is applied after the header fields
                            ' rather than before the vendor fields, with the same result as in
                            ' ImportRegency.
                            If newOrder.CompanyCode.Trim.Length = 0 Then
                                newOrder.CompanyCode = m_strDefaultCompanyCode
                            End If
                            newOrder.OrderLines = New List(Of Models.OrderLine)
                            For Each EDIDetail In EDIOrderTemplate.OrderDetails
                                Dim itemDetail As New Models.OrderLine

                                itemDetail.ItemCode = EDIDetail.ItemCode
                                itemDetail.ItemDescription = EDIDetail.ItemDescription
                                itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                                itemDetail.Quantity = EDIDetail.Quantity
                                itemDetail.UOM = EDIDetail.UOM
                                newOrder.OrderLines.Add(itemDetail)
                            Next

                            Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, True, m_blnEDIAutoApproveOrder, False, False, 1, False, Nothing, 1, False)

                            intSuccessCount += 1

                            Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                            SuccessItem &= "Company: " & newOrder.CompanyName & " -  Order Number: " & newOrder.OrderNumber

                            strSuccessMessage &= SuccessItem & vbCrLf

                            Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                            System.IO.File.Copy(fileName, strFilePath, True)
                        End If
                    Catch ex As Exception
                        intErrorCount += 1
                        Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                        Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                        strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                        strErrorMessage &= strErrorItem & vbCrLf
                        Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End Try

                    clsGeneralMethods.DeleteFile(fileName, 3)
                End If
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)

            SendImportErrorEmail(strErrorMessage)

            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)
            SendImportSuccessEmail(strSuccessMessage)
        Catch ex As Exception
            Logging.Log.LogError("ImportCrownJson Error: " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Same flow for Excel files; the *.xls pattern also lists .xlsx. It is the only importer that
    ''' copies the company account name and each line's picked quantity and weight, and the only one
    ''' that passes the configured default order type to ImportOrderEDI.
    ''' </summary>
    Private Sub ImportStandardExcel()
        Try
            If LoadConfiguration() = False Then Exit Sub

            Dim strErrorMessage As String = ""
            Dim strSuccessMessage As String = ""
            Dim intErrorCount As Integer = 0
            Dim intSuccessCount As Integer = 0

            For Each fileName As String In Directory.GetFiles(m_strMonitoringFolder, "*.xls", SearchOption.TopDirectoryOnly)
                Dim f1 As New FileInfo(fileName)
                Dim strFileName As String = f1.Name.Trim.ToLower

                Try
                    Dim EDIOrderTemplate = clsEDIParser.ParseEDISTANDARD_EXCEL(fileName)

                    If EDIOrderTemplate IsNot Nothing Then

                        Dim newOrder As New Models.Order
                        newOrder.OrderNumber = EDIOrderTemplate.OrderNumber
                        newOrder.CompanyCode = EDIOrderTemplate.CompanyCode

                        newOrder.CompanyName = EDIOrderTemplate.CompanyName
                        newOrder.CompanyAccountName = EDIOrderTemplate.CompanyAccountName

                        newOrder.OrderDate = CType(EDIOrderTemplate.OrderDate, String)
                        newOrder.OrderCheckoutDate = CType(EDIOrderTemplate.DeliveryDate, String)
                        newOrder.OrderInstructions = EDIOrderTemplate.DeliveryInstructions

                        newOrder.OrderNotes = EDIOrderTemplate.OrderNotes

                        newOrder.OrderLines = New List(Of Models.OrderLine)
                        For Each EDIDetail In EDIOrderTemplate.OrderDetails
                            Dim itemDetail As New Models.OrderLine

                            itemDetail.ItemCode = EDIDetail.ItemCode
                            itemDetail.ItemDescription = EDIDetail.ItemDescription
                            itemDetail.CustomerCodeCode = EDIDetail.CustomerCodeCode
                            itemDetail.PriceExGST = EDIDetail.PriceExGST
                            itemDetail.Quantity = EDIDetail.Quantity
                            itemDetail.PickedQuantity = EDIDetail.PickedQuantity
                            itemDetail.PickedWeight = EDIDetail.PickedWeight
                            itemDetail.UOM = EDIDetail.UOM
                            itemDetail.Notes = EDIDetail.Notes
                            newOrder.OrderLines.Add(itemDetail)
                        Next

                        ' Argument 11 is True here, and argument 12 is the text "TRUE" where the
                        ' other importers pass Nothing. Argument 13 is m_intDefaultOrderTypeID,
                        ' which is 1 unless the constructor received another value.
                        Me.m_clsSMSOrderImp.ImportOrderEDI(newOrder, "", False, True, True, True, m_blnEDIAutoApproveOrder, False, False, 1, True, "TRUE", m_intDefaultOrderTypeID, False)

                        intSuccessCount += 1

                        Dim SuccessItem As String = vbCrLf & CStr(intSuccessCount) & ". *****" & f1.Name & "': " & vbCrLf
                        SuccessItem &= "Company: " & newOrder.CompanyName & " -  Order Number: " & newOrder.OrderNumber

                        strSuccessMessage &= SuccessItem & vbCrLf

                        Dim strFilePath As String = System.IO.Path.Combine(m_strProcessedFolder, f1.Name)
                        System.IO.File.Copy(fileName, strFilePath, True)
                    End If
                Catch ex As Exception
                    intErrorCount += 1
                    Logging.Log.LogError("Error In importing file '" & fileName & "'. Error: " & ex.Message)
                    Dim strErrorItem As String = vbCrLf & CStr(intErrorCount) & ". *****" & f1.Name & "': " & vbCrLf
                    strErrorItem &= ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbNewLine)
                    strErrorMessage &= strErrorItem & vbCrLf
                    Dim strFilePath As String = System.IO.Path.Combine(m_strErrorFolder, f1.Name)
                    System.IO.File.Copy(fileName, strFilePath, True)
                End Try

                clsGeneralMethods.DeleteFile(fileName, 3)
            Next
            strErrorMessage = strErrorMessage.TrimEnd(vbCrLf)
            strSuccessMessage = strSuccessMessage.TrimEnd(vbCrLf)

            SendImportErrorEmail(strErrorMessage)
            SendImportSuccessEmail(strSuccessMessage)
        Catch ex As Exception
            Logging.Log.LogError("Import Standard Excel Orders Error: " & ex.ToString)
        End Try
    End Sub

End Class

End Namespace
