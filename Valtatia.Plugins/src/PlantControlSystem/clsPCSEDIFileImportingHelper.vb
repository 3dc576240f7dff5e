' Imports supplier purchase order text files from a monitoring folder into the PCS database, moves
' each file to a processed or error folder, and emails summaries of the run. The constructor takes
' the PCS and SMS connection strings and optional task parameters. ImportOrders reads the EDI name
' and an optional sub-root folder from those parameters and, for TENCIA, runs ImportTenciaCSV.
' That routine first calls LoadConfiguration, which fills Shared email and folder settings from
' PCS config keys. It then groups each file's rows into PurchaseOrder objects, creates missing
' suppliers and products through clsArrowTenciaHelpers, and hands each order to
' clsPCSPurchaseOrderImporting. Because the settings are Shared, all instances in one process
' share them, and the last sub-root folder set shapes the next folder and subject loading.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Valtatia.Logging
Imports Valtatia.Plugins.PlantControlSystem.Models

Namespace PlantControlSystem
Public Class clsPCSEDIFileImportingHelper
    ''' <summary>
    ''' Connection strings for the PCS and SMS databases. PCS is used here for config, lookups and
    ''' order updates, and both are passed on to the helper and importer objects.
    ''' </summary>
    Private m_strConnectionString_PCS As String = ""
    Private m_strConnectionString_SMS As String = ""

    ''' <summary>
    ''' Task parameters, looked up by the lowercase keys "ediname" and "subrootfolder". ImportOrders
    ''' tolerates Nothing here.
    ''' </summary>
    Private m_dicParameters As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Shared across all instances: once True, the SMTP and email settings below are never read
    ''' again in this process. Subjects are rebuilt on every LoadConfiguration call, and folders are
    ''' rebuilt on every call where an EDI name is set.
    ''' </summary>
    Private Shared m_blnLoadedConfiguration As Boolean = False
    Private Shared m_strDefaultCustomerCustomization As String = ""

    ''' <summary>
    ''' Resolved folder paths, rewritten by LoadConfiguration whenever an EDI name is set. The
    ''' sub-root folder is Shared too, so the value last set by ImportOrders applies to every
    ''' instance.
    ''' </summary>
    Private Shared m_strRootFolder As String = ""
    Private Shared m_strSubRootFolder As String = ""
    Private Shared m_strMonitoringFolder As String = ""
    Private Shared m_strProcessedFolder As String = ""
    Private Shared m_strErrorFolder As String = ""

    Private Shared m_strSMTPServer As String = ""
    Private Shared m_strSMTPPort As String = ""
    Private Shared m_blnUseSSL As Nullable(Of Boolean)
    Private Shared m_strSMTPUser As String = ""
    Private Shared m_strSMTPPass As String = ""

    Private Shared m_strEmailFrom As String = ""
    Private Shared m_strEmailMethod As String = ""
    Private Shared m_strChilkatCode As String = ""
    Private Shared m_strSMTPEnableStartTLS As String = ""
    Private Shared m_strEmailToImportFailed As String = ""
    Private Shared m_strEmailSubjectImportFailed As String = ""
    Private Shared m_strEmailBodyImportFailed As String = ""
    Private Shared m_blnIsHTMLBody As Nullable(Of Boolean)
    Private Shared m_strEmailToImportSuccess As String = ""
    Private Shared m_strEmailSubjectImportSuccess As String = ""
    Private Shared m_strEmailBodyImportSuccess As String = ""

    ''' <summary>
    ''' Names of the EDIName members other than NONE. ImportOrders builds this list for the help
    ''' text it logs when no valid name is given.
    ''' </summary>
    Private m_lstEDINames As List(Of String) = New List(Of String)

    ''' <summary>
    ''' NONE must stay first, because ImportOrders drops element zero of the name list to leave only
    ''' selectable names.
    ''' </summary>
    Public Enum EDIName
        NONE
        TENCIA
    End Enum

    ''' <summary>
    ''' Stays NONE unless the ediname parameter parses. With NONE, ImportOrders logs usage help and
    ''' imports nothing.
    ''' </summary>
    Private m_EDIName As EDIName = EDIName.NONE

    ''' <summary>
    ''' Created in the constructor and reused for every order in a run.
    ''' </summary>
    Private m_clsPCSPurchaseOrderImp As clsPCSPurchaseOrderImporting

    ''' <summary>
    ''' Opens a PCS connection and loads the once-only email settings. It then re-reads the subjects
    ''' and, when an EDI name is set, resolves and checks the three folders. It returns False with a
    ''' logged error when a folder is blank or missing, so ImportTenciaCSV touches no file. Other
    ''' exceptions are rethrown to the caller.
    ''' </summary>
    Private Function LoadConfiguration() As Boolean
        Try
            Using cnSQL As New SqlConnection(m_strConnectionString_PCS)
                cnSQL.Open()

                If Not m_blnLoadedConfiguration Then
                    m_strDefaultCustomerCustomization = clsPcsConfig.GetValue(cnSQL, "DefaultCustomerCustomization")

                    m_strSMTPServer = clsPcsConfig.GetValue(cnSQL, "SMTPServer")
                    m_strSMTPPort = clsPcsConfig.GetValue(cnSQL, "SMTPPort")
                    m_blnUseSSL = clsGeneralMethods.ParseBoolean(clsPcsConfig.GetValue(cnSQL, "SMTPEnableSSL"), False)
                    m_strSMTPUser = clsPcsConfig.GetValue(cnSQL, "SMTPUser")
                    Try
                        m_strSMTPPass = mdlGeneralCryptography.DESDecryptString(clsPcsConfig.GetValue(cnSQL, "SMTPPassword"))
                    Catch ex As Exception
                        'Do nothing
                        'This might happens if this already gets the decrypted password
                    End Try

                    m_blnIsHTMLBody = clsGeneralMethods.ParseBoolean(clsPcsConfig.GetValue(cnSQL, "DefaultEmailBodyFormatHTML"), False)

                    m_strEmailMethod = clsPcsConfig.GetValue(cnSQL, "EmailMethod", "Exchange", "")
                    m_strChilkatCode = clsPcsConfig.GetValue(cnSQL, "ChilkatCode", "", "")
                    m_strSMTPEnableStartTLS = clsPcsConfig.GetValue(cnSQL, "SMTPEnableStartTLS", "True", "")
                    m_strEmailFrom = clsPcsConfig.GetValue(cnSQL, "SMTPEmailFromEDI", "", "")

                    m_strEmailToImportSuccess = clsPcsConfig.GetValue(cnSQL, "SMTPEmailToEDIImportSuccess", "", "")
                    ' SendImportEmail later replaces the [SuccessMessage] token in this body, and
                    ' the [ErrorMessage] token in the failure body, with the run's summary.
                    m_strEmailBodyImportSuccess = clsPcsConfig.GetValue(cnSQL, "SMTPEmailBodyEDIImportSuccess", "Hi there,<br><br>These file(s) have been imported successfully<br><br>[SuccessMessage]<br>", "")

                    m_strEmailToImportFailed = clsPcsConfig.GetValue(cnSQL, "SMTPEmailToEDIImportFailed", "", "")
                    m_strEmailBodyImportFailed = clsPcsConfig.GetValue(cnSQL, "SMTPEmailBodyEDIImportFailed", "Hi there,<br><br>There are some errors in EDI Importing these file(s)<br><br>[ErrorMessage]<br><h3><b>Please correct file's data in the Error folder and move it back to the Processing folder to retry it.</b></h3>", "")

                    m_blnLoadedConfiguration = True
                End If

                ' The subjects sit outside the once-only block, so each call rebuilds them from
                ' config and appends the sub-root folder exactly once. For example, a sub-root of
                ' CROWN with the default subject gives "[Error] EDI Importing Log - CROWN".
                m_strEmailSubjectImportFailed = clsPcsConfig.GetValue(cnSQL, "SMTPEmailSubjectEDIImportFailed", "[Error] EDI Importing Log", "")
                If m_strSubRootFolder.Length > 0 Then
                    m_strEmailSubjectImportFailed = m_strEmailSubjectImportFailed & " - " & m_strSubRootFolder
                End If
                m_strEmailSubjectImportSuccess = clsPcsConfig.GetValue(cnSQL, "SMTPEmailSubjectEDIImportSuccess", "[Success] EDI Importing Log", "")
                If m_strSubRootFolder.Length > 0 Then
                    m_strEmailSubjectImportSuccess = m_strEmailSubjectImportSuccess & " - " & m_strSubRootFolder
                End If

                ' Folders are resolved only when an EDI name is set. With NONE, the call returns
                ' True having loaded just the email settings.
                Select Case m_EDIName
                    Case Is <> EDIName.NONE
                        m_strRootFolder = clsPcsConfig.GetValue(cnSQL, "EDIRootFolder", "", "")

                        m_strMonitoringFolder = clsPcsConfig.GetValue(cnSQL, "EDIMonitoringFolder", "", "")
                        ' Each configured folder may be absolute, or relative to the root and
                        ' sub-root; see GetCompleteFolderPath.
                        m_strMonitoringFolder = GetCompleteFolderPath(m_strRootFolder, m_strSubRootFolder, m_strMonitoringFolder)

                        m_strProcessedFolder = clsPcsConfig.GetValue(cnSQL, "EDIProcessedFolder", "", "")
                        m_strProcessedFolder = GetCompleteFolderPath(m_strRootFolder, m_strSubRootFolder, m_strProcessedFolder)

                        m_strErrorFolder = clsPcsConfig.GetValue(cnSQL, "EDIErrorFolder", "", "")
                        m_strErrorFolder = GetCompleteFolderPath(m_strRootFolder, m_strSubRootFolder, m_strErrorFolder)

                        ' The existence checks below run after CheckDirectory, so they judge each
                        ' folder as that call leaves it.
                        clsGeneralMethods.CheckDirectory(m_strMonitoringFolder, True)
                        clsGeneralMethods.CheckDirectory(m_strProcessedFolder, True)
                        clsGeneralMethods.CheckDirectory(m_strErrorFolder, True)

                        ' A blank or absent folder stops the import before any file is read, and
                        ' the log names the PCS config key to fix.
                        If m_strMonitoringFolder.Trim().Length = 0 OrElse Not System.IO.Directory.Exists(m_strMonitoringFolder) Then
                            Log.LogError("Invalid Mornitoring Folder " & m_strMonitoringFolder.Trim() & ". Please check PCS Config Key: EDIMonitoringFolder")
                            Return False
                        End If


                        If m_strProcessedFolder.Trim().Length = 0 OrElse Not System.IO.Directory.Exists(m_strProcessedFolder) Then
                            Log.LogError("Invalid Processed Folder " & m_strProcessedFolder.Trim() & ". Please check PCS Config Key: EDIProcessedFolder")
                            Return False
                        End If

                        If m_strErrorFolder.Trim.Length = 0 OrElse Not System.IO.Directory.Exists(m_strErrorFolder) Then
                            Log.LogError("Invalid Error Folder " & m_strErrorFolder.Trim() & ". Please check PCS Config Key: EDIErrorFolder")
                            Return False
                        End If

                End Select

                cnSQL.Close()
            End Using

        Catch ex As Exception
            Throw ex
        End Try

        Return True
    End Function

    ''' <summary>
    ''' A folder containing ":\" (a drive path) or starting with "\\" (a network share) is treated
    ''' as absolute and returned unchanged. Otherwise the root, the optional sub-root and the folder
    ''' are joined. For example, root D:\EDI, sub-root CROWN and folder Inbox give
    ''' D:\EDI\CROWN\Inbox; with no sub-root the result is D:\EDI\Inbox.
    ''' </summary>
    Private Function GetCompleteFolderPath(strRootFolderPath As String, strSubRootFolderPath As String, strSubFolderPath As String) As String
        Dim fullPath As String = ""

        If strSubFolderPath.Contains(":\") Or strSubFolderPath.StartsWith("\\") Then
            fullPath = strSubFolderPath
        Else
            If strSubRootFolderPath.Length > 0 Then
                fullPath = Path.Combine(strRootFolderPath, strSubRootFolderPath, strSubFolderPath)
            Else
                fullPath = Path.Combine(strRootFolderPath, strSubFolderPath)
            End If
        End If

        Return fullPath
    End Function

    ''' <summary>
    ''' Each top-level .txt file in the monitoring folder becomes a table, which is split into
    ''' orders, built line by line and imported. The file is then copied to the processed or error
    ''' folder and the original deleted. Errors are gathered per order and per file, and the run
    ''' ends with one failure email and one success email. Supplier and product checks are cached
    ''' for the whole run.
    ''' </summary>
    Private Sub ImportTenciaCSV()
        Try
            If LoadConfiguration() Then
                Dim strFailedOrderIDs As String = ""
                Dim strImportedOrderIDs As String = ""
                Dim strErrorDetails As String = ""
                Dim intCountErrors As Integer = 0

                Dim dtOrders As DataTable

                ' These act as sets across all files in this run, so each supplier and product is
                ' checked against PCS and imported at most once. A supplier is marked as seen even
                ' when its check or import fails.
                Dim dicSupplier As Hashtable = New Hashtable
                Dim arrProductIDs As List(Of String) = New List(Of String)

                Dim clsImporting As New clsArrowTenciaHelpers(m_strConnectionString_PCS, m_strConnectionString_SMS, Nothing)

                ' Only the monitoring folder itself is scanned; subfolders are ignored.
                Dim arrOrderFiles() As String = Directory.GetFiles(m_strMonitoringFolder, "*.txt", SearchOption.TopDirectoryOnly)
                For Each fileOrders As String In arrOrderFiles
                    Dim strErrorFileDetails As String = ""

                    Dim infoOrderFile As New FileInfo(fileOrders)

                    Try
                        ' Columns are renamed by position, so each file needs at least twenty
                        ' columns in this fixed order. A narrower file makes the renaming throw,
                        ' and the file-level catch then sends it to the error folder.
                        dtOrders = clsGeneralMethods.ReadTextFileToDataTable(fileOrders, "TenciaOrders", False)
                        ' A file that yields no rows skips the import and the copying, and is only
                        ' deleted below.
                        If Not dtOrders Is Nothing AndAlso dtOrders.Rows.Count > 0 Then
                            dtOrders.Columns(0).ColumnName = "COMPANY_CODE"
                            dtOrders.Columns(1).ColumnName = "TRANS_TYPE"
                            dtOrders.Columns(2).ColumnName = "REFERENCE_NBR"
                            dtOrders.Columns(3).ColumnName = "REFERENCE_DUPLICATE"
                            dtOrders.Columns(4).ColumnName = "CREDITOR_CODE"
                            dtOrders.Columns(5).ColumnName = "CREDITOR_NAME"
                            dtOrders.Columns(6).ColumnName = "ADDRESS_1"
                            dtOrders.Columns(7).ColumnName = "ADDRESS_2"
                            dtOrders.Columns(8).ColumnName = "ADDRESS_3"
                            dtOrders.Columns(9).ColumnName = "ADDRESS_4"
                            dtOrders.Columns(10).ColumnName = "POSTCODE"
                            dtOrders.Columns(11).ColumnName = "ORDER_DATE"
                            dtOrders.Columns(12).ColumnName = "DELIVERY_DATE"
                            dtOrders.Columns(13).ColumnName = "LINE_NBR"
                            dtOrders.Columns(14).ColumnName = "LINE_TYPE"
                            dtOrders.Columns(15).ColumnName = "STOCK_CODE"
                            dtOrders.Columns(16).ColumnName = "DESCRIPTION"
                            dtOrders.Columns(17).ColumnName = "ENTERED_QTY"
                            dtOrders.Columns(18).ColumnName = "STATUS_FLAG"
                            dtOrders.Columns(19).ColumnName = "UNIT_PRICE"

                            Using cnSQL As New SqlConnection(m_strConnectionString_PCS)
                                cnSQL.Open()

                                ' Distinct pairs of order number and creditor form the headers.
                                ' Each header's lines are then picked from the full table by order
                                ' number alone.
                                Dim dtOrderHeaders As DataTable = dtOrders.DefaultView.ToTable(True, "REFERENCE_NBR", "CREDITOR_CODE")

                                For Each drOrderHeader As DataRow In dtOrderHeaders.Rows
                                    Dim strOrderNumber As String = ""
                                    Dim strSupplierCode As String = ""
                                    Dim strErrorLineDetails As String = ""

                                    ' Errors inside this block stay with the current order: they
                                    ' are appended to the file's error text and the loop moves on
                                    ' to the next order.
                                    Try
                                        strOrderNumber = drOrderHeader("REFERENCE_NBR")
                                        strSupplierCode = drOrderHeader("CREDITOR_CODE")

                                        Dim clsPurchaseOrder As New PurchaseOrder
                                        clsPurchaseOrder.OrderNumber = strOrderNumber

                                        clsPurchaseOrder.SupplierCode = strSupplierCode

                                        ' Errors here are swallowed so the order still proceeds.
                                        ' The supplier is cached either way and is not retried in
                                        ' this run.
                                        If Not dicSupplier.Contains(strSupplierCode) Then
                                            Try
                                                If Not clsPcsSupplier.CheckSupplierCodeExisting(cnSQL, strSupplierCode) Then
                                                    clsImporting.ImportSuppliers(Nothing, strSupplierCode)
                                                End If
                                            Catch ex As Exception
                                                'Do nothing
                                            End Try

                                            dicSupplier.Add(strSupplierCode, strErrorLineDetails)
                                        End If

                                        Dim blnUpdatingOrder As Boolean = False
                                        ' The first line supplies the header dates and triggers
                                        ' the existing-order check; later lines only add order
                                        ' lines.
                                        Dim drOrderLines As DataRow() = dtOrders.Select("REFERENCE_NBR='" & clsPurchaseOrder.OrderNumber & "'")
                                        For indexOrder As Integer = 0 To drOrderLines.Count - 1
                                            Dim drOrder As DataRow = drOrderLines(indexOrder)
                                            Dim strProductID As String = drOrder("STOCK_CODE")

                                            If indexOrder = 0 Then
                                                ' Dates are parsed as eight-digit year, month, day
                                                ' values. The received date is simply set to the
                                                ' required date.
                                                clsPurchaseOrder.OrderDate = clsGeneralMethods.ParseDateTime(drOrder("ORDER_DATE"), "yyyyMMdd")
                                                clsPurchaseOrder.OrderRequiredDate = clsGeneralMethods.ParseDateTime(drOrder("DELIVERY_DATE"), "yyyyMMdd")
                                                clsPurchaseOrder.OrderReceivedDate = clsPurchaseOrder.OrderRequiredDate

                                                Dim blnIsExported As Boolean = False
                                                Dim blnHasSomeLinesReceived As Boolean = False
                                                Dim decQuantityReceived As Decimal = 0
                                                ' A non-empty Guid means an order with this number
                                                ' already exists. Its exported and received flags
                                                ' are read after this call.
                                                Dim objOrderID As Guid = clsPCSOrder.CheckByOrderNumber(cnSQL, clsPurchaseOrder.OrderNumber, blnIsExported, blnHasSomeLinesReceived, decQuantityReceived)
                                                If Not objOrderID = Guid.Empty Then
                                                    ' An existing order is overwritten only when it is
                                                    ' not exported and nothing has been received. In
                                                    ' that case its header dates are updated and all its
                                                    ' detail lines deleted, so the lines built below
                                                    ' replace them and the import runs as an update.
                                                    If Not blnIsExported AndAlso Not blnHasSomeLinesReceived AndAlso decQuantityReceived = 0 Then
                                                        clsPCSOrder.Update(cnSQL, objOrderID, New SqlParameter() _
                                                                                       {
                                                                                           New SqlParameter("@OrderDate", clsGeneralMethods.ParseDateTime(clsPurchaseOrder.OrderDate, "")),
                                                                                            New SqlParameter("@OrderRequiredDate", clsGeneralMethods.ParseDateTime(clsPurchaseOrder.OrderRequiredDate, "")),
                                                                                            New SqlParameter("@OrderReceivedDate", clsGeneralMethods.ParseDateTime(clsPurchaseOrder.OrderReceivedDate, ""))
                                                                                            })

                                                        clsPCSOrderDetail.DeleteOrderDetail(cnSQL, objOrderID)

                                                        blnUpdatingOrder = True

                                                        ' Only updated orders are listed in the success
                                                        ' email; newly created orders add nothing to it.
                                                        strImportedOrderIDs &= " -Tencia PO " & clsPurchaseOrder.OrderNumber & " has been updated in Valtatia successfully!" & vbCrLf
                                                    Else
                                                        ' An exported order gives " already exists and was
                                                        ' exported"; one with lines flagged received but a
                                                        ' zero quantity gives just " already exists". The
                                                        ' throw lands in the per-order catch, which sends
                                                        ' the file to the error folder.
                                                        Dim strMessage As String = " already exists"
                                                        If blnIsExported Then
                                                            strMessage = strMessage & " and was exported"
                                                        ElseIf decQuantityReceived > 0 Then
                                                            strMessage = strMessage & " and being received"
                                                        End If

                                                        strFailedOrderIDs &= " -Tencia PO " & clsPurchaseOrder.OrderNumber & strMessage & vbCrLf
                                                        Throw New Exception(strMessage)
                                                    End If
                                                End If

                                                ' The line list is created here, so OrderLines stays
                                                ' Nothing until the first line is read.
                                                clsPurchaseOrder.OrderLines = New List(Of PurchaseOrderLine)
                                            End If

                                            Dim objPurchaseOrderLine As New PurchaseOrderLine
                                            objPurchaseOrderLine.LineNo = clsGeneralMethods.ParseInteger(drOrder("LINE_NBR"), -1)
                                            objPurchaseOrderLine.ProductCode = strProductID
                                            objPurchaseOrderLine.ProductDescription = drOrder("DESCRIPTION")
                                            objPurchaseOrderLine.PriceExGST = clsGeneralMethods.ParseDecimal(drOrder("UNIT_PRICE"), -1, 0D)
                                            objPurchaseOrderLine.Quantity = clsGeneralMethods.ParseDecimal(drOrder("ENTERED_QTY"), -1, 0D)
                                            ' Every imported line gets the fixed unit of measure
                                            ' CARTON.
                                            objPurchaseOrderLine.UOM = "CARTON"
                                            ' Lines with a blank stock code are left out of the
                                            ' order, but the product check below still runs for
                                            ' them.
                                            If objPurchaseOrderLine.ProductCode.Trim().Length > 0 Then
                                                clsPurchaseOrder.OrderLines.Add(objPurchaseOrderLine)
                                            End If

                                            ' Unlike the supplier check, product errors are not
                                            ' swallowed; they fail this order through the
                                            ' per-order catch.
                                            If Not arrProductIDs.Contains(strProductID) Then
                                                If Not clsPCSProduct.CheckProductExisting(cnSQL, strProductID) Then
                                                    clsImporting.ImportProducts(Nothing, strProductID)
                                                End If

                                                arrProductIDs.Add(strProductID)
                                            End If
                                        Next

                                        ' blnUpdatingOrder is True only when the existing order
                                        ' was updated and cleared above.
                                        m_clsPCSPurchaseOrderImp.ImportPurchaseOrderEDI(clsPurchaseOrder, True, False, True, blnUpdatingOrder)

                                    Catch ex As Exception
                                        ' Order errors build up in the file's error text. Any text
                                        ' here sends the whole file to the error folder, even if
                                        ' other orders in it were imported.
                                        strErrorFileDetails = strErrorFileDetails & "Order ID " & strOrderNumber & ": " & ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbCrLf)
                                    End Try
                                Next

                                cnSQL.Close()
                            End Using

                            ' A file with any order error gets a numbered entry in the failure
                            ' email, such as "1. *****orders.txt': " followed by its order
                            ' messages, and is copied to the error folder. A clean file is copied
                            ' to the processed folder. Copying with overwrite and then deleting
                            ' acts as a move that replaces any same-named earlier file.
                            If strErrorFileDetails.Trim().Length > 0 Then
                                intCountErrors = intCountErrors + 1
                                Log.LogError("Error In importing file '" & fileOrders & "'. Error: " & strErrorFileDetails)
                                Dim strErrorMessage As String = vbCrLf & intCountErrors.ToString & ". *****" & infoOrderFile.Name & "': " & vbCrLf
                                strErrorMessage = strErrorMessage & strErrorFileDetails.Trim.TrimEnd(vbCrLf).TrimEnd(vbCrLf)

                                strErrorDetails &= strErrorMessage & vbCrLf

                                Dim strNewFile As String = Path.Combine(m_strErrorFolder, infoOrderFile.Name)
                                File.Copy(fileOrders, strNewFile, True)
                            Else
                                Dim strNewFile As String = Path.Combine(m_strProcessedFolder, infoOrderFile.Name)
                                File.Copy(fileOrders, strNewFile, True)
                            End If
                        End If

                        ' This runs for error, clean and empty files alike, so each file handled
                        ' in this block leaves the monitoring folder.
                        clsGeneralMethods.DeleteFile(fileOrders, 3)

                    Catch exSQL As SqlException
                        ' SqlException must be caught before the general Exception it derives
                        ' from. This path counts and reports the error but neither copies nor
                        ' deletes the file, so the file stays in the monitoring folder and is read
                        ' again on the next run.
                        intCountErrors = intCountErrors + 1
                        Log.LogError("Error In importing file '" & fileOrders & "'. Error: " & exSQL.Message)
                        strErrorFileDetails = vbCrLf & intCountErrors.ToString & ". *****" & infoOrderFile.Name & "': " & vbCrLf
                        strErrorFileDetails = strErrorFileDetails & exSQL.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbCrLf)

                        strErrorDetails &= strErrorFileDetails & vbCrLf


                    Catch ex As Exception
                        ' Any other failure, such as a file too narrow for the column renaming,
                        ' moves the whole file to the error folder.
                        intCountErrors = intCountErrors + 1
                        Log.LogError("Error In importing file '" & fileOrders & "'. Error: " & ex.Message)
                        strErrorFileDetails = vbCrLf & intCountErrors.ToString & ". *****" & infoOrderFile.Name & "': " & vbCrLf
                        strErrorFileDetails = strErrorFileDetails & ex.Message.Trim.TrimEnd(vbCrLf).TrimEnd(vbCrLf)

                        strErrorDetails &= strErrorFileDetails & vbCrLf

                        Dim strNewFile As String = Path.Combine(m_strErrorFolder, infoOrderFile.Name)
                        File.Copy(fileOrders, strNewFile, True)

                        clsGeneralMethods.DeleteFile(fileOrders, 3)
                    End Try
                Next

                ' Failures are marked with a red bar and successes with a green one. The success
                ' summary lists only updated orders.
                SendImportEmail(strErrorDetails, m_strEmailToImportFailed, m_strEmailSubjectImportFailed, m_strEmailBodyImportFailed, "[ErrorMessage]", "#ff0000")
                SendImportEmail(strImportedOrderIDs, m_strEmailToImportSuccess, m_strEmailSubjectImportSuccess, m_strEmailBodyImportSuccess, "[SuccessMessage]", "#008000")
            End If

        Catch ex As Exception
            ' Exceptions rethrown by LoadConfiguration end here and are only logged.
            Log.LogError("ImportTenciaCSV Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a run's summary as the SMS twin does: nothing when the summary or the recipient is
    ''' blank, the summary's lines in place of the body's token, and a failure only logged.
    ''' </summary>
    Private Sub SendImportEmail(strMessage As String, strTo As String, strSubject As String, strBody As String, strToken As String, strColour As String)
        Try
            If strMessage.Trim.Length > 0 AndAlso strTo.Trim.Length > 0 Then
                ' The body is the colour bar, then the configured text with the token replaced by
                ' the summary (its line breaks turned into <br>), with any literal [CR][LF]
                ' markers turned into real line breaks, and finally a day-first timestamp.
                Dim strBodyHTML As String = "<div style='background-color: " & strColour & "; width:200px; height: 30px'>&nbsp;</div><br><br>" &
                    strBody.Replace(strToken, strMessage.Replace(vbCrLf, "<br>")).Replace("[CR][LF]", vbCrLf) & "<br><br>" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
                clsGeneralMethods.SendEmail_V2(m_strConnectionString_PCS, m_strEmailFrom, strTo, strSubject, strBodyHTML, True, "", "", "", False)
            End If
        Catch ex As Exception
            Log.LogError("Error In Sending Email '" & strSubject & "'. Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The constructor only stores the connections and parameters and creates the order importer.
    ''' No configuration or folders are read until ImportOrders runs.
    ''' </summary>
    Public Sub New(strPCSConnection As String, strSMSConnection As String, Optional ByVal dicParameters As Dictionary(Of String, String) = Nothing)
        m_strConnectionString_PCS = strPCSConnection
        m_strConnectionString_SMS = strSMSConnection
        m_dicParameters = dicParameters

        m_clsPCSPurchaseOrderImp = New clsPCSPurchaseOrderImporting(m_strConnectionString_PCS, m_strConnectionString_SMS)
    End Sub

    Public Sub ImportOrders()
        ' Removing element zero drops NONE, the enum's first member, so the list holds only
        ' selectable names for the help text.
        m_lstEDINames.AddRange(System.Enum.GetNames(GetType(EDIName)))
        m_lstEDINames.RemoveAt(0)
        If Not m_dicParameters Is Nothing Then
            If m_dicParameters.ContainsKey("ediname") Then
                Try
                    ' The value is trimmed and uppercased, so ediname=tencia selects TENCIA. An
                    ' unknown name throws, the error is ignored, and the name stays NONE.
                    m_EDIName = System.Enum.Parse(GetType(EDIName), m_dicParameters("ediname").Trim.ToUpper)
                Catch ex As Exception
                End Try


            End If

            If m_dicParameters.ContainsKey("subrootfolder") Then
                ' This is written to a Shared field, so it also changes the next folder and
                ' subject loading for other instances.
                m_strSubRootFolder = m_dicParameters("subrootfolder").Trim
            End If

        End If

        ' With no valid name, usage help is logged and the Select below matches nothing, so no
        ' import runs.
        If m_EDIName = EDIName.NONE Then
            Log.LogError("EDIFileImporting error: Invalid EDI Name." & vbCrLf _
                         & "Need to set ediname=XXX in fldServiceTasksParameters field " & vbCrLf _
                         & "            ,subrootfolder=XXX" & vbCrLf _
                         & "            in the fldServiceTasksParameters field in the PCS Service Tasks table, separate parameters by a comma." & vbCrLf _
                         & "Where ediname is in lowercase and XXX=" & Join(m_lstEDINames.ToArray(), " or ") & vbCrLf _
                         & "i.e. ediname=" & m_lstEDINames.Item(0) & vbCrLf _
                         & "     subrootfolder is an optional. Use this to seperate import orders's folder path for each interface." & vbCrLf _
                         & "i.e. subrootfolder=CROWN or subrootfolder=NAV or subrootfolder=FRESHO etc")
        End If

        ' Each EDIName member other than NONE needs its own Case here to import anything.
        Select Case m_EDIName
            Case EDIName.TENCIA
                ImportTenciaCSV()

        End Select


    End Sub
End Class
End Namespace
