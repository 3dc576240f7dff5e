Imports System.Data.SqlClient
Imports System.IO
Imports PlantControlSystem.Service.DataContracts

''' <summary>Imports carton (box) data into PCS</summary>
<ScheduledTask2("Import Melrinia EDI XML Cartons", "Imports carton (""Bone Data"") data from Melrinia-formatted XML files.

Overrides:
  Any field in Lot or Kill can be overridden by specifying a dotted parameter (case sensitive). Eg:
  T.fldTransactionExport=True - Overrides the Transaction.fldTransactionExport value for any created cartons.
  TA.fldPalletLocationID=1 - Overrides the TransactionAdditional.fldPalletLocationID value for any created cartons.
  TDel.fldTransactionExport=True - Overrides the Transaction.fldTransactionExport value for any deleted (sold) cartons.
  TADel.fldPalletLocationID=1 - Overrides the TransactionAdditional.fldPalletLocationID value for any deleted (sold) cartons.", GroupVisibility:=True)>
<ScheduledTask2Param("Task Parameters", "PickUpPath", GetType(String), Mandatory:=True, Description:="The path to look in for XML files to import.")>
<ScheduledTask2Param("Task Parameters", "PickUpPattern", GetType(String), Mandatory:=True, Description:="The file pattern to select files for import (E.g. ""Export*.xml""). Specify multiple patterns by separating with a pipe character (""|"").")>
<ScheduledTask2Param("Task Parameters", "CompletedPath", GetType(String), Mandatory:=True, Description:="The path to move files to that have imported successfully.")>
<ScheduledTask2Param("Task Parameters", "FailedPath", GetType(String), Mandatory:=True, Description:="The path to move files to that failed to import. Error will be saved in a .txt file next to the moved .xml file.")>
<ScheduledTask2Param("Task Parameters", "DryRun", GetType(Boolean), Mandatory:=False, Description:="When True, the process will run but no changes will be saved and no files will be moved. Defaults to False.")>
<ScheduledTask2Param("Import Parameters", "GradeCode", GetType(String), Mandatory:=True, Description:="The GradeCode to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "OperatorCode", GetType(Short), Mandatory:=True, Description:="The OperatorCode to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "CreateStateID", GetType(Long), Mandatory:=True, Description:="The StateID to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "DeleteStateID", GetType(Long), Mandatory:=True, Description:="The StateID to use when marking transactions as sold.")>
<ScheduledTask2Param("Import Parameters", "PalletLocationID", GetType(Long), Mandatory:=True, Description:="The PalletLocationID to use when creating cartons.")>
<ScheduledTask2Param("Import Parameters", "TransactionNote", GetType(String), Mandatory:=True, Description:="The TransactionNote to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "TransactionSupplier", GetType(String), Mandatory:=True, Description:="The TransactionSupplier to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "SearchMethod", GetType(ProductSearchMethodEnum), Mandatory:=False, Description:="How to find the product in PCS. Must be a value of Code, CustCode, Barcode, AdditionalBarcodes, AllCodes, AllBarcodes or All. Defaults to All.")>
<ScheduledTask2Param("Import Parameters", "DefaultBBO", GetType(Integer), Mandatory:=False, Description:="The default BestBeforeOffset to use when a configured BBO value cannot be found for the product/package. Defaults to 60 days.")>
<ScheduledTask2Param("Import Parameters", "ProcessorCode", GetType(String), Mandatory:=False, Description:="The processor code to look up for setting the transaction ProcessorID value. Defaults to NULL.")>
<ScheduledTask2Param("Import Parameters", "DefaultTransactionPC", GetType(String), Mandatory:=True, Description:="If the ""CartonWeighStationName"" field is null, this value wll be used instead.")>
<ScheduledTask2Param("Import Parameters", "PackageCode", GetType(String), Mandatory:=False, Description:="The package code to use when importing cartons. Defaults to ""VAC"".")>
<ScheduledTask2Param("Import Parameters", "FixedTareWeightEnable", GetType(Boolean), Mandatory:=False, Description:="When True, the calculated tare value will be ignored and the FixedTareWeight value will be used instead. Defaults to False.")>
<ScheduledTask2Param("Import Parameters", "FixedTareWeight", GetType(Decimal), Mandatory:=False, Description:="When FixedTareWeightEnable is True, this value will be used as the imported tare value. Defaults to 0.")>
<ScheduledTask2Param("Report Parameters", "ResultReportEnable", GetType(Boolean), Mandatory:=False, Description:="When true, an import result report will be emailed to the configured recipient list. Defaults to false.")>
<ScheduledTask2Param("Report Parameters", "ResultReportSendTo", GetType(String), Mandatory:=False, Description:="The semicolon-separated receipient list to use when sending the import results report. Defaults to nothing.")>
<ScheduledTask2Param("Report Parameters", "ResultReportSubject", GetType(String), Mandatory:=False, Description:="The email subject to use when sending the import results report. Defaults to a predefined string.")>
Public Class MelriniaCartonImport
    Implements IScheduledTask2

#Region "Class fields and constructors"

    Private Class TaskData
        Public ReadOnly Property ProductLookups As ProductLookups
        Public ReadOnly Property TransactionPCs As Dictionary(Of String, DbPcsTransactionPC)
        Public ReadOnly Property Params As Dictionary(Of String, String)

        Public ReadOnly Property GradeCode As String
        Public ReadOnly Property OperatorCode As Short
        Public ReadOnly Property CreateStateID As Long
        Public ReadOnly Property DeleteStateID As Long
        Public ReadOnly Property PalletLocationID As Long
        Public ReadOnly Property TransactionNote As String
        Public ReadOnly Property TransactionSupplier As String
        Public ReadOnly Property DefaultBestBeforeOffset As Integer = 60
        Public ReadOnly Property ProcessorID As Long?
        Public ReadOnly Property DefaultTransactionPC As String
        Public ReadOnly Property PackageCode As String
        Public ReadOnly Property FixedTareWeightEnable As Boolean
        Public ReadOnly Property FixedTareWeight As Decimal
        Public ReadOnly Property ResultReportEnable As Boolean
        Public ReadOnly Property ResultReportSendTo As String
        Public ReadOnly Property ResultReportSubject As String

        Private Sub New(plProductLookups As ProductLookups,
                        dicTransactionPCs As Dictionary(Of String, DbPcsTransactionPC),
                        dicParameters As Dictionary(Of String, String),
                        lngProcessorID As Long?)
            ProductLookups = plProductLookups
            TransactionPCs = dicTransactionPCs
            Params = dicParameters

            GradeCode = GetParamString(dicParameters, "GradeCode")
            OperatorCode = GetParamShort(dicParameters, "OperatorCode")
            CreateStateID = GetParamLong(dicParameters, "CreateStateID")
            DeleteStateID = GetParamLong(dicParameters, "DeleteStateID")
            PalletLocationID = GetParamLong(dicParameters, "PalletLocationID")
            TransactionNote = GetParamString(dicParameters, "TransactionNote")
            TransactionSupplier = GetParamString(dicParameters, "TransactionSupplier")

            DefaultBestBeforeOffset = GetParamInt(dicParameters, "DefaultBBO", 60)
            ProcessorID = lngProcessorID
            DefaultTransactionPC = GetParamString(dicParameters, "DefaultTransactionPC")
            PackageCode = GetParamString(dicParameters, "PackageCode", "VAC")
            FixedTareWeightEnable = GetParamBool(dicParameters, "FixedTareWeightEnable", False)
            FixedTareWeight = GetParamDecimal(dicParameters, "FixedTareWeight", 0D)
            ResultReportEnable = GetParamBool(dicParameters, "ResultReportEnable", False)
            ResultReportSendTo = GetParamString(dicParameters, "ResultReportSendTo", Nothing)
            ResultReportSubject = GetParamString(dicParameters, "ResultReportSubject", Nothing)
        End Sub

        Public Async Function EnsureTransactionPCAvailableAsync(strTransactionPC As String, scOcsConnection As SqlConnection, stPcsTransaction As SqlTransaction) As Task
            If TransactionPCs.ContainsKey(strTransactionPC) Then
                With TransactionPCs(strTransactionPC)
                    If Not .fldTransactionPCActive Then
                        .fldTransactionPCActive = True
                        Await .SaveAsync(scOcsConnection, stPcsTransaction)
                    End If
                End With
            Else
                Dim tpTransactionPC = New DbPcsTransactionPC With {
                    .fldTransactionPC = strTransactionPC,
                    .fldTransactionPCName = strTransactionPC,
                    .fldTransactionPCActive = True,
                    .TransactionPCOrderPickingAdjustLevel = False
                }
                Await tpTransactionPC.SaveAsync(scOcsConnection, stPcsTransaction)

                TransactionPCs.Add(strTransactionPC, tpTransactionPC)
            End If
        End Function

        Public Shared Async Function LoadAsync(dicParameters As Dictionary(Of String, String), productExternalSyncSource As String, scPcsConnection As SqlConnection, Optional stPcsTransaction As SqlTransaction = Nothing) As Task(Of TaskData)
            Dim plProductLookups As ProductLookups = Await ProductLookups.LoadAsync(
                GetParamEnum(Of ProductSearchMethodEnum)(dicParameters, "SearchMethod", ProductSearchMethodEnum.All),
                productExternalSyncSource,
                scPcsConnection,
                stPcsTransaction
            )
            Dim lstTransactionPCs As List(Of DbPcsTransactionPC) = Await DbPcsTransactionPC.LoadAllAsync(scPcsConnection, stPcsTransaction)
            Dim dicTransactionPCs As Dictionary(Of String, DbPcsTransactionPC) = lstTransactionPCs.ToDictionary(Function(tp As DbPcsTransactionPC) tp.fldTransactionPC)

            Dim strProcessorCode As String = GetParamString(dicParameters, "ProcessorCode", Nothing)
            Dim lngProcessorID As Long?
            If Not String.IsNullOrEmpty(strProcessorCode) Then
                Dim pProcessor As DbPcsProcessor = Await DbPcsProcessor.LoadByCodeAsync(strProcessorCode, scPcsConnection, stPcsTransaction)
                lngProcessorID = pProcessor?.fldProcessorID
                If Not lngProcessorID.HasValue Then
                    Throw New ApplicationException($"Processor code ""{strProcessorCode}"" was not found in the PCS database (from task parameters)")
                End If
            End If

            Return New TaskData(plProductLookups, dicTransactionPCs, dicParameters, lngProcessorID)
        End Function
    End Class

#End Region

#Region "Member Variables"

    Private _logger As IPluginLoggerService
    Private _database As IPluginDatabaseService
    Private _activeReports As IPluginActiveReportsService
    Private _mailService As IPluginEmailService

#End Region

#Region "Constructors"

    Public Sub New(logger As IPluginLoggerService, database As IPluginDatabaseService, activeReports As IPluginActiveReportsService, mailService As IPluginEmailService)
        _logger = logger
        _database = database
        _activeReports = activeReports
        _mailService = mailService
    End Sub

#End Region

#Region "Private Methods"

    Private Shared Function GetTransactionLogDetails(tResult As (Changed As Boolean, Transaction As DbPcsTransaction, [Additional] As DbPcsTransactionAdditional)) As String
        Return $"Changed={tResult.Changed}, TransID={tResult.Transaction.fldTransactionID}, PLU={If(tResult.Transaction.fldProductCode, "Null")}, Grade={If(tResult.Transaction.fldGradeCode, "Null")}, Fresh={tResult.Transaction.fldTransactionFresh}, DateTime={tResult.Transaction.fldTransactionDateTime:yyyy/MM/dd HH:mm:ss}, Pieces={If(tResult.Transaction.fldTransactionPieces, "Null")}, NetWt={tResult.Transaction.fldTransactionNetWeight}, TransPC={If(tResult.Transaction.fldTransactionPC, "Null")}, Supplier={If(tResult.Transaction.fldTransactionSupplier, "Null")}, ProcessorID={If(tResult.Transaction.ProcessorID, "Null")}, Sold={If(tResult.Transaction.fldTransactionSold, "Null")}, KillDate={If(tResult.Additional?.TransactionKillDate, "Null"):yyyy/MM/dd}, PalletLocID={If(tResult.Additional?.fldPalletLocationID, "Null")}"
    End Function

    ' WARNING : When updating an existing record, don't allow the update of any of the non-member fields in the following "frmDatabit." object model. For all fields that are not member fields of the "MelriniaCarton" class below, keep the existing values as-is.

    Private Async Function UpdateTransaction(tTransaction As DbPcsTransaction, scCarton As MelriniaCarton, tdData As TaskData, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction) As Task(Of (Changed As Boolean, Transaction As DbPcsTransaction, [Additional] As DbPcsTransactionAdditional))
        Dim blnChanged As Boolean
        Dim tpTransactionPC As String = If(String.IsNullOrEmpty(scCarton.CartonWeighStationName), tdData.DefaultTransactionPC, scCarton.CartonWeighStationName)

        ' Make sure we have the required supporting records

        Dim taAlsoEdit As DbPcsTransactionAdditional = Await DbPcsTransactionAdditional.LoadByTransactionIDAsync(tTransaction.fldTransactionID, scPcsConnection, stPcsTransaction)
        If taAlsoEdit Is Nothing Then
            ' TransactionAdditional record didn't exist, create it.
            taAlsoEdit = New DbPcsTransactionAdditional With {
                .fldTransactionID = tTransaction.fldTransactionID,
                .CreatedDateTime = Date.Now
            }
            Await taAlsoEdit.SaveAsync(scPcsConnection, stPcsTransaction)
        End If

        ' Transaction object model

        With tTransaction
            .fldTransactionDateTime = scCarton.TransactionDateAndTime
            .fldTransactionPieces = scCarton.Pieces
            .fldTransactionNetWeight = scCarton.NetWeight
            .fldTransactionStateID = tdData.CreateStateID
            .fldTransactionTareWeight = If(tdData.FixedTareWeightEnable, tdData.FixedTareWeight, scCarton.GrossWeight - scCarton.NetWeight)
            .fldExternalSerial = scCarton.Barcode
            .fldTransactionActualWeight = scCarton.NetWeight
            .ProcessorID = tdData.ProcessorID

            ' Apply override values specified in task parameters
            ModelHandling.ApplyOverrides("T.", tTransaction, tdData.Params)

            If .IsDirty Then
                .fldTransactionPC = tpTransactionPC
                blnChanged = True
            End If

            If .fldTransactionPC IsNot Nothing Then
                Await tdData.EnsureTransactionPCAvailableAsync(.fldTransactionPC, scPcsConnection, stPcsTransaction)
            End If

            Await .SaveAsync(scPcsConnection, stPcsTransaction)
        End With

        ' TransactionAdditional object model

        With taAlsoEdit
            .TransactionKillDate = scCarton.SlaughterDate
            .fldPalletLocationID = tdData.PalletLocationID

            ' Apply override values specified in task parameters
            ModelHandling.ApplyOverrides("TA.", taAlsoEdit, tdData.Params)

            If .IsDirty Then
                .ModifiedDateTime = Date.Now
                blnChanged = True
            End If

            Await .SaveAsync(scPcsConnection, stPcsTransaction)
        End With

        ' Done
        Return (blnChanged, tTransaction, taAlsoEdit)
    End Function

    Private Async Function SellTransactionAsync(scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction, tTransaction As DbPcsTransaction, tdData As TaskData) As Task(Of (Changed As Boolean, Transaction As DbPcsTransaction, [Additional] As DbPcsTransactionAdditional))
        Dim blnChanged As Boolean

        ' Make sure we have the required supporting records

        Dim taAlsoEdit As DbPcsTransactionAdditional = Await DbPcsTransactionAdditional.LoadByTransactionIDAsync(tTransaction.fldTransactionID, scPcsConnection, stPcsTransaction)
        If taAlsoEdit Is Nothing Then
            ' TransactionAdditional record didn't exist, create it.
            taAlsoEdit = New DbPcsTransactionAdditional With {
                .fldTransactionID = tTransaction.fldTransactionID,
                .CreatedDateTime = Date.Now
            }
            Await taAlsoEdit.SaveAsync(scPcsConnection, stPcsTransaction)
        End If

        If Not tTransaction.fldTransactionSold Then

            ' Transaction object model

            With tTransaction
                .fldTransactionSold = True
                .fldTransactionStateID = tdData.DeleteStateID
                .fldTrasnactionNote = "Carton deleted"

                ' Apply override values specified in task parameters
                ModelHandling.ApplyOverrides("TDel.", tTransaction, tdData.Params)

                blnChanged = blnChanged OrElse tTransaction.IsNew OrElse .IsDirty
                Await .SaveAsync(scPcsConnection, stPcsTransaction)
            End With

            ' TransactionAdditional object model

            With taAlsoEdit
                ' Apply override values specified in task parameters
                ModelHandling.ApplyOverrides("TADel.", taAlsoEdit, tdData.Params)

                ' Created
                If taAlsoEdit.IsNew OrElse .IsDirty Then .ModifiedDateTime = Date.Now

                blnChanged = blnChanged OrElse taAlsoEdit.IsNew OrElse .IsDirty
                Await .SaveAsync(scPcsConnection, stPcsTransaction)
            End With
        End If

        ' Done
        Return (blnChanged, tTransaction, taAlsoEdit)
    End Function

#End Region

#Region "Overridden Methods"

    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), serviceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        ' Task data (must be obtained before we even try reading the source files)
        Dim tdData As TaskData = Nothing

        ' Read params
        Dim strPickUpPath As String = GetParamString(dicParameters, "PickUpPath")
        Dim strPickUpPattern As String = GetParamString(dicParameters, "PickUpPattern")
        Dim strCompletedPath As String = GetParamString(dicParameters, "CompletedPath")
        Dim strFailedPath As String = GetParamString(dicParameters, "FailedPath")
        Dim blnDryRun As Boolean = GetParamBool(dicParameters, "DryRun", False)

        Dim strTestFile As String = GetParamString(dicParameters, "TestFile", Nothing)

        ' Report
        Dim rReport As New MelriniaCartonImportReport(blnDryRun)

        ' Get file list
        Dim arrFiles As String()
        If String.IsNullOrEmpty(strTestFile) Then
            arrFiles = GetFilesForPatterns(strPickUpPath, strPickUpPattern.Split("|"c))
        Else
            arrFiles = {strTestFile}
        End If

        If arrFiles.Length > 0 Then

            ' Connection
            Using scPcsConnection As New SqlConnection(_database.PcsConnectionString)
                Await scPcsConnection.OpenAsync()

                ' Import each file
                For Each strSourceFile As String In arrFiles
                    Dim strFileName As String = Path.GetFileName(strSourceFile)

                    ' Log
                    _logger?.LogDebug($"Importing Melrinia-format carton XML file ""{strFileName}""")

                    Dim frFileResult As MelriniaCartonImportReport.FileResult = rReport.StartFileImport(strSourceFile)

                    Try
                        ' Task data
                        tdData = Await TaskData.LoadAsync(dicParameters, Nothing, scPcsConnection)

                        ' Load file
                        Dim scSource As MelriniaCartons = MelriniaCartons.Deserialize(ModelHandling.LoadXml(strSourceFile))

                        ' Apply Melrinia data to PCS
                        Using stPcsTransaction As SqlTransaction = scPcsConnection.BeginTransaction
                            Await ProcessCartons(strFileName, scSource, tdData, frFileResult, scPcsConnection, stPcsTransaction)

                            If blnDryRun Then
                                ' Dry run - discard
                                stPcsTransaction.Rollback()
                            Else
                                ' Operation successful - commit and move file
                                stPcsTransaction.Commit()
                                MoveFileToComplete(strSourceFile, strCompletedPath)
                            End If

                            ' Record success
                            frFileResult.RecordSuccess()
                        End Using

                        ' Success!!!
                        _logger?.LogInfo($"Successfully imported Melrinia carton data: ""{strFileName}""")
                    Catch ex As Exception
                        If Not blnDryRun Then MoveFileToFailed(strSourceFile, $"{ex.GetType.Name}: {ex.Message}{vbNewLine}{ex.StackTrace}", strFailedPath)
                        _logger?.LogError("Failed to import Melrinia carton data", ex)
                        frFileResult.RecordError($"Failed to import Melrinia carton data. {ex.GetType.Name}: {ex.Message}")
                    End Try
                Next strSourceFile

                scPcsConnection.Close()
            End Using
        End If

        ' Send result report
        If tdData IsNot Nothing AndAlso tdData.ResultReportEnable Then
            Dim strReportDefinition As String = GetAssemblyResourceAsString("MelriniaCartonImportReport.rpx")
            If strReportDefinition IsNot Nothing Then
                Dim arrPdfBytes As Byte() = _activeReports.ExecuteSectionReportPdf(strReportDefinition, rReport.GenerateReportData, Nothing)

                ' Prepare email
                Dim dImportTimestamp As Date = Date.Now
                Using mMessage As New Net.Mail.MailMessage
                    If Not String.IsNullOrEmpty(tdData.ResultReportSendTo) Then mMessage.To.Add(tdData.ResultReportSendTo.Replace(";"c, ","c))
                    mMessage.Subject = If(tdData.ResultReportSubject, $"Carton import report for {dImportTimestamp:yyyy-MM-dd HH-mm-ss}")
                    mMessage.Body = "See attached for carton import result."
                    mMessage.IsBodyHtml = False
                    mMessage.Attachments.Add(New System.Net.Mail.Attachment(New System.IO.MemoryStream(arrPdfBytes), $"Carton import report {dImportTimestamp:yyyy-MM-dd HH-mm-ss}.pdf", "application/pdf"))

                    Await _mailService.Send(mMessage)
                End Using
            Else
                _logger.LogWarning("Melrinia carton import report resource not found in Melrinia plugin DLL")
            End If
        End If
    End Function

    Private Async Function ProcessCartons(strSourceFile As String, scSource As MelriniaCartons, tdData As TaskData, importFileResult As MelriniaCartonImportReport.FileResult, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction) As Task
        ' Create transactions as required
        For Each scCarton As MelriniaCarton In scSource.Cartons
            Dim crCartonResult As MelriniaCartonImportReport.CartonResult = importFileResult.StartCartonImport(scCarton)

            ' We only deal with CARTON objects here, not DEBONE, HAND_DEBONE, STOCK, etc..

            ' Find the correct PCS product
            Dim pProduct As DbPcsProduct = tdData.ProductLookups.FindProduct(scCarton.ProductCode, scCarton.Barcode, Nothing)

            If pProduct IsNot Nothing Then
                crCartonResult.RecordPcsProduct(pProduct)

                Select Case scCarton.TransactionType

                    Case "Carton Add"
                        ' First see if we already have the record to update
                        Dim tTransaction As DbPcsTransaction = Await FindTransaction(scCarton, pProduct, scPcsConnection, stPcsTransaction)

                        Dim tResult As (Changed As Boolean, Transaction As DbPcsTransaction, [Additional] As DbPcsTransactionAdditional)
                        If tTransaction Is Nothing Then
                            ' Not found, so do a create.
                            tResult = Await CreateTransaction(scCarton, pProduct, tdData, scPcsConnection, stPcsTransaction)
                            crCartonResult.RecordCreatedFromAdd(tResult.Transaction, tResult.Additional)

                            _logger?.LogDebug($"Created (from Carton Add action) carton {{{GetTransactionLogDetails(tResult)}}}")
                        Else
                            ' Else, do an update.
                            tResult = Await UpdateTransaction(tTransaction, scCarton, tdData, scPcsConnection, stPcsTransaction)
                            crCartonResult.RecordUpdateFromAdd(tResult.Transaction, tResult.Additional)

                            _logger?.LogDebug($"Updated (from Carton Add action) carton {{{GetTransactionLogDetails(tResult)}}}")
                        End If

                    Case "Carton Delete"
                        ' First see if we have an existing record to delete
                        Dim tTransaction As DbPcsTransaction = Await FindTransaction(scCarton, pProduct, scPcsConnection, stPcsTransaction)
                        If tTransaction IsNot Nothing Then
                            ' Found, so delete
                            ' We don't delete cartons in PCS, we simply mark them as sold/gone
                            Dim tResult As (Changed As Boolean, Transaction As DbPcsTransaction, [Additional] As DbPcsTransactionAdditional) =
                                Await SellTransactionAsync(scPcsConnection, stPcsTransaction, tTransaction, tdData)
                            If tResult.Changed Then
                                crCartonResult.RecordUpdateFromDelete(tResult.Transaction, tResult.Additional)

                                _logger?.LogDebug($"Updated (from Carton Delete action) carton {{{GetTransactionLogDetails(tResult)}}}")
                            Else
                                crCartonResult.RecordUnchangedFromDelete(tResult.Transaction, tResult.Additional)

                                _logger?.LogDebug($"Unchanged (from Carton Delete action) carton {{{GetTransactionLogDetails(tResult)}}}")
                            End If
                        Else
                            ' Not found, ignore the delete
                            crCartonResult.RecordNotFoundFromDelete()
                            _logger?.LogWarning($"Transaction for product code ""{scCarton.ProductCode}"" with serial number ""{scCarton.SerialNumber}"" was not found when importing Melrinia carton file ""{strSourceFile}"" for operation ""{scCarton.TransactionType}"". This carton was ignored.")
                        End If

                    Case "Stock On Hand", "SOH"
                        ' First see if we already have the record to update
                        Dim tTransaction As DbPcsTransaction = Await FindTransaction(scCarton, pProduct, scPcsConnection, stPcsTransaction)

                        Dim tResult As (Changed As Boolean, Transaction As DbPcsTransaction, [Additional] As DbPcsTransactionAdditional)
                        If tTransaction IsNot Nothing Then
                            ' Found, so do an update.
                            tResult = Await UpdateTransaction(tTransaction, scCarton, tdData, scPcsConnection, stPcsTransaction)
                            If tResult.Changed Then
                                crCartonResult.RecordUpdateFromSoh(tResult.Transaction, tResult.Additional)

                                _logger?.LogDebug($"Updated (from Stock On Hand action) carton {{{GetTransactionLogDetails(tResult)}}}")
                            Else
                                crCartonResult.RecordUnchangedFromSoh(tResult.Transaction, tResult.Additional)

                                _logger?.LogDebug($"Unchanged (from Stock On Hand action) carton {{{GetTransactionLogDetails(tResult)}}}")
                            End If
                        Else
                            ' Not found, so do a create.
                            tResult = Await CreateTransaction(scCarton, pProduct, tdData, scPcsConnection, stPcsTransaction)
                            crCartonResult.RecordCreateFromSoh(tResult.Transaction, tResult.Additional)

                            _logger?.LogDebug($"Created (from Stock On Hand action) carton {{{GetTransactionLogDetails(tResult)}}}")
                        End If

                    Case Else
                        crCartonResult.RecordUnsupportedAction()
                        _logger?.LogWarning($"Unsupported TransactionType value ""{scCarton.TransactionType}"" for product code ""{scCarton.ProductCode}"" with serial number ""{scCarton.SerialNumber}""")

                End Select
            Else
                ' Product not found - ignore the carton
                crCartonResult.RecordProductNotFound()
                _logger?.LogWarning($"Product identifier ""{scCarton.ProductCode}"" not found when importing Melrinia-format carton file ""{strSourceFile}"" for operation ""{scCarton.TransactionType}"". This carton was ignored.")
            End If
        Next scCarton
    End Function

    Private Async Function FindTransaction(scCarton As MelriniaCarton, pProduct As DbPcsProduct, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction) As Task(Of DbPcsTransaction)
        Return Await DbPcsTransaction.LoadByProductCodeExternalSerialAsync(pProduct.fldProductCode, scCarton.Barcode, scPcsConnection, stPcsTransaction)
    End Function

    Private Async Function CreateTransaction(scCarton As MelriniaCarton, pProduct As DbPcsProduct, tdData As TaskData, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction) As Task(Of (Changed As Boolean, Transaction As DbPcsTransaction, [Additional] As DbPcsTransactionAdditional))
        Dim tpTransactionPC As String = If(String.IsNullOrEmpty(scCarton.CartonWeighStationName), tdData.DefaultTransactionPC, scCarton.CartonWeighStationName)

        Dim tTransaction As New DbPcsTransaction With {
            .fldProductCode = pProduct.fldProductCode,
            .fldGradeCode = tdData.GradeCode,
            .fldTransactionFresh = Not pProduct.fldProductFrozen.GetValueOrDefault(),
            .fldPackageCode = tdData.PackageCode,
            .fldTransactionDateTime = scCarton.TransactionDateAndTime,
            .fldTransactionExpiryOffset = 0,
            .fldTransactionPieces = scCarton.Pieces,
            .fldTransactionNetWeight = scCarton.NetWeight,
            .fldTransactionExport = False,
            .fldOperatorCode = tdData.OperatorCode,
            .fldTransactionCarton = True,
            .fldProductEAN = pProduct.fldProductEANBarcode,
            .fldTransactionStateID = tdData.CreateStateID,
            .fldTransactionSold = False,
            .fldTransactionPC = tpTransactionPC,
            .fldBatchID = 0,
            .fldTrasnactionMark = False,
            .fldTrasnactionNote = tdData.TransactionNote,
            .fldTransactionSupplier = tdData.TransactionSupplier,
            .fldTransactionTareWeight = If(tdData.FixedTareWeightEnable, tdData.FixedTareWeight, scCarton.GrossWeight - scCarton.NetWeight),
            .fldTransactionCustomer = String.Empty,
            .fldTransactionPrice = 0,
            .fldExternalSerial = scCarton.Barcode,
            .fldIsProcessed = False,
            .fldTransactionActualWeight = scCarton.NetWeight,
            .fldTransactionSubOp = False,
            .NonTraceableNote = Nothing,
            .StockQty = 0,
            .StockConsumed = 0,
            .fldTransactionOrderID = Nothing,
            .fldKillNumber = Nothing,
            .ProcessorID = tdData.ProcessorID
        }

        ' Apply override values specified in task parameters
        ModelHandling.ApplyOverrides("T.", tTransaction, tdData.Params)

        ' Expiry
        Dim intBestBeforeOffset As Integer? = tdData.ProductLookups.GetBestBeforeOffset(tTransaction.fldProductCode, tTransaction.fldTransactionFresh, tTransaction.fldPackageCode)
        intBestBeforeOffset = If(intBestBeforeOffset, tdData.DefaultBestBeforeOffset)
        tTransaction.fldTransactionExpiryDate = If(scCarton.SlaughterDate, tTransaction.fldTransactionDateTime).Date.AddDays(intBestBeforeOffset.Value)
        tTransaction.fldTransactionExpiryOffset = intBestBeforeOffset.Value

        ' Create PC if it's not available
        If tTransaction.fldTransactionPC IsNot Nothing Then
            Await tdData.EnsureTransactionPCAvailableAsync(tTransaction.fldTransactionPC, scPcsConnection, stPcsTransaction)
        End If

        ' Save
        Await tTransaction.SaveAsync(scPcsConnection, stPcsTransaction)

        ' Create TA
        Dim taAlsoEdit As New DbPcsTransactionAdditional With {
            .fldTransactionID = tTransaction.fldTransactionID,
            .CreatedDateTime = Date.Now,
            .TransactionKillDate = scCarton.SlaughterDate,
            .fldPalletLocationID = tdData.PalletLocationID
        }

        ' Apply override values specified in task parameters
        ModelHandling.ApplyOverrides("TA.", taAlsoEdit, tdData.Params)

        ' Save
        Await taAlsoEdit.SaveAsync(scPcsConnection, stPcsTransaction)

        Return (True, tTransaction, taAlsoEdit)
    End Function

#End Region

End Class
