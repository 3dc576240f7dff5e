' Collects the outcome of importing carton records from files and flattens it into report rows. An
' importer calls StartFileImport for each file and StartCartonImport on the returned FileResult
' for each carton record. It then calls one of the CartonResult Record methods for each carton,
' and RecordSuccess or RecordError on the file. GenerateReportData walks the collected files and
' produces one ReportData row per carton, or one carton-less row for a file with no cartons. Each
' row copies the file totals, the source carton fields and whatever PCS product and transaction
' records were attached. Generating the report also rewrites file status text, so it belongs after
' all results have been recorded.
Imports PlantControlSystem.PcsTypes
Imports PlantControlSystem.Service.DataContracts

''' <summary>
''' Holds the state shared by all files of one import run: the dry-run flag, which is copied onto
''' every report row, and the file results in the order they were started.
''' </summary>
Public Class MelriniaCartonImportReport
    ''' <summary>
    ''' Stores the 'dry run' status.
    ''' </summary>
    Public ReadOnly Property DryRun As Boolean

    ''' <summary>
    ''' The list reference cannot be replaced, but StartFileImport appends entries to it, and
    ''' GenerateReportData reads them in that order.
    ''' </summary>
    Public ReadOnly Property Files As New List(Of FileResult)
    ''' <summary>
    ''' The dry-run flag can only be set here, so it stays fixed for the whole run and is the same
    ''' on every report row.
    ''' </summary>
    Public Sub New(isDryRun As Boolean)
        Me.DryRun = isDryRun
    End Sub

    ''' <summary>
    ''' Builds the flat report from Files. File and carton GUIDs are not stored anywhere, so each
    ''' call produces new ones. The call also updates Success and ResultText on the FileResults it
    ''' visits, so a second call gives different IDs and sees the texts set by the first.
    ''' </summary>
    Public Function GenerateReportData() As List(Of ReportData)
        Dim thisReport As New List(Of ReportData)
        For Each thisFile In Me.Files
            ' One new ID for each file
            Dim thisFileID As Guid = Guid.NewGuid

            ' FileResults with no carton imports
            If thisFile.Cartons.Count = 0 Then
                ' Only a file that reported success is downgraded here; a file already marked
                ' failed keeps its own error text. A file that never reached RecordSuccess or
                ' RecordError has Success False by default and keeps its "did not complete" text.
                If thisFile.Success = True Then
                    thisFile.Success = False
                    thisFile.ResultText = "No cartons in file"
                End If
                ' The counts are zero and both the carton ID and the carton are Nothing, so every
                ' carton, product and transaction column of this single row comes out Nothing.
                Dim newReportData As New ReportData(Me.DryRun, thisFileID, thisFile, 0, 0, 0, Nothing, Nothing)
                thisReport.Add(newReportData)

                Continue For
            End If

            ' Else, Build report data for added/updated records in file
            Dim cartonCount As Integer = thisFile.Cartons.Count
            ' Success is a plain Boolean, so the two counts always add up to cartonCount. Example:
            ' cartons with Success True, False, True give count 3, success 2 and fail 1, and these
            ' same three numbers are copied onto each of the file's three rows.
            Dim cartonSuccessCount As Integer = thisFile.Cartons.Where(Function(x) x.Success).Count
            Dim cartonFailCount As Integer = thisFile.Cartons.Where(Function(x) x.Success = False).Count
            ' For a file that recorded success, the text is replaced when any carton failed. Exit
            ' For stops at the first failed carton because one is enough. The file's Success flag
            ' is not touched here.
            If thisFile.Success = True Then
                For Each thisCarton In thisFile.Cartons
                    If thisCarton.Success = False Then
                        thisFile.ResultText = "One or more carton imports failed"
                        Exit For
                    End If
                Next
            End If

            For Each thisCarton In thisFile.Cartons
                ' Every row of the file shares thisFileID, while each carton gets its own new
                ' GUID, so rows can be grouped by file and told apart within it.
                Dim newReportData As New ReportData(Me.DryRun, thisFileID, thisFile, cartonCount, cartonSuccessCount, cartonFailCount, Guid.NewGuid, thisCarton)
                thisReport.Add(newReportData)
            Next
        Next
        Return thisReport
    End Function

    ''' <summary>
    ''' Registers a file before its cartons are processed and returns the FileResult the importer
    ''' fills in. Only the name part of the path is kept, e.g. "in\batch.xlsx" is stored as
    ''' "batch.xlsx". The same name can be added twice, and each call adds a separate entry.
    ''' </summary>
    Public Function StartFileImport(fileName As String) As FileResult
        Dim newFileRes As New FileResult(IO.Path.GetFileName(fileName))
        Me.Files.Add(newFileRes)
        Return newFileRes
    End Function

    ''' <summary>
    ''' Values are fixed explicitly, so adding or reordering members leaves existing numbers
    ''' unchanged. PendingExecution remains until one of the CartonResult Record methods runs;
    ''' RecordPcsProduct alone does not change it.
    ''' </summary>
    Public Enum ExecutionResult 'The outcome of the pcs insert/update attempt
        PendingExecution = 0
        CreatedFromAdd = 1
        UpdatedFromAdd = 2
        UpdatedFromDelete = 3
        UnchangedFromDelete = 4
        NotFoundFromDelete = 5
        CreatedFromSOH = 6
        UpdatedFromSOH = 7
        UnchangedFromSOH = 8
        UnsupportedAction = 9
        ProductNotFound = 10
    End Enum

    ''' <summary>
    ''' Status of one file. Success starts False and the text says the import did not complete, so a
    ''' file abandoned before RecordSuccess or RecordError reports as failed.
    ''' </summary>
    Class FileResult
        Public Property Success As Boolean
        Public Property ResultText As String
        Public Property FileName As String ' Name of the excel file that contains this carton
        Public ReadOnly Property Cartons As New List(Of CartonResult)

        Public Sub New(fileNameValue As String)
            Me.FileName = fileNameValue
            Me.ResultText = "File found but import did not complete"
        End Sub

        ''' <summary>
        ''' Wraps one carton record in a CartonResult, appends it to Cartons in processing order and
        ''' returns it so the caller can record the outcome on it.
        ''' </summary>
        Public Function StartCartonImport(carton As MelriniaCarton) As CartonResult
            Dim thisCartonResult As New CartonResult(carton)
            Me.Cartons.Add(thisCartonResult)
            Return thisCartonResult
        End Function

        ''' <summary>
        ''' RecordSuccess and RecordError each overwrite both the flag and the text, so whichever is
        ''' called last decides the file's status.
        ''' </summary>
        Public Sub RecordSuccess()
            Me.Success = True
            Me.ResultText = "Import completed"
        End Sub

        Public Sub RecordError(errText As String)
            Me.Success = False
            Me.ResultText = errText
        End Sub

    End Class

    ''' <summary>
    ''' Outcome of one carton. Success starts False, so a carton whose import never reached a Record
    ''' method counts as failed in the report totals.
    ''' </summary>
    Class CartonResult
        Public Property Success As Boolean
        Public Property ResultText As String
        Public Property ExecutionResult As ExecutionResult = ExecutionResult.PendingExecution
        Public Property Carton As MelriniaCarton 'Melrinia carton record, before attempting to save
        Public Property Product As DbPcsProduct
        Public Property Transaction As DbPcsTransaction   'PCS records after attempting to save
        Public Property TransactionAdditional As DbPcsTransactionAdditional

        Public Sub New(cartonValue As MelriniaCarton)
            Me.Carton = cartonValue
            Me.ResultText = "Carton record loaded but did not import"
        End Sub

        ''' <summary>
        ''' Only attaches the matched product. It leaves Success, ExecutionResult and ResultText as
        ''' they were, so a Record method must still follow.
        ''' </summary>
        Public Sub RecordPcsProduct(pcsProduct As DbPcsProduct)
            Me.Product = pcsProduct
        End Sub

        ''' <summary>
        ''' Each success recorder sets the flag, the outcome code, the saved transaction with its
        ''' additional record, and a fixed message in one step. A later Record call therefore
        ''' replaces all of them together.
        ''' </summary>
        Public Sub RecordCreatedFromAdd(pcsTransaction As DbPcsTransaction, pcsTransactionAdditional As DbPcsTransactionAdditional)
            Me.Success = True
            Me.ExecutionResult = ExecutionResult.CreatedFromAdd
            Me.Transaction = pcsTransaction
            Me.TransactionAdditional = pcsTransactionAdditional
            Me.ResultText = "Carton add requested; carton created"
        End Sub

        Public Sub RecordUpdateFromAdd(pcsTransaction As DbPcsTransaction, pcsTransactionAdditional As DbPcsTransactionAdditional)
            Me.Success = True
            Me.ExecutionResult = ExecutionResult.UpdatedFromAdd
            Me.Transaction = pcsTransaction
            Me.TransactionAdditional = pcsTransactionAdditional
            Me.ResultText = "Carton add requested but already exists; carton updated"
        End Sub

        Public Sub RecordUpdateFromDelete(pcsTransaction As DbPcsTransaction, pcsTransactionAdditional As DbPcsTransactionAdditional)
            Me.Success = True
            Me.ExecutionResult = ExecutionResult.UpdatedFromDelete
            Me.Transaction = pcsTransaction
            Me.TransactionAdditional = pcsTransactionAdditional
            Me.ResultText = "Carton delete requested; carton changed to sold"
        End Sub

        Public Sub RecordUnchangedFromDelete(pcsTransaction As DbPcsTransaction, pcsTransactionAdditional As DbPcsTransactionAdditional)
            Me.Success = True
            Me.ExecutionResult = ExecutionResult.UnchangedFromDelete
            Me.Transaction = pcsTransaction
            Me.TransactionAdditional = pcsTransactionAdditional
            Me.ResultText = "Carton delete requested but carton already sold/deleted; request ignored"
        End Sub

        ''' <summary>
        ''' Counted as a success although nothing was saved. Transaction and TransactionAdditional
        ''' are not set here, so they stay as earlier code left them, and the report's transaction
        ''' columns are then Nothing unless something was assigned before.
        ''' </summary>
        Public Sub RecordNotFoundFromDelete()
            Me.Success = True
            Me.ExecutionResult = ExecutionResult.NotFoundFromDelete
            Me.ResultText = "Carton delete requested but carton not found; request ignored"
        End Sub

        Public Sub RecordUpdateFromSoh(pcsTransaction As DbPcsTransaction, pcsTransactionAdditional As DbPcsTransactionAdditional)
            Me.Success = True
            Me.ExecutionResult = ExecutionResult.UpdatedFromSOH
            Me.Transaction = pcsTransaction
            Me.TransactionAdditional = pcsTransactionAdditional
            Me.ResultText = "Stock-On-Hand requested; carton updated"
        End Sub

        Public Sub RecordUnchangedFromSoh(pcsTransaction As DbPcsTransaction, pcsTransactionAdditional As DbPcsTransactionAdditional)
            Me.Success = True
            Me.ExecutionResult = ExecutionResult.UnchangedFromSOH
            Me.Transaction = pcsTransaction
            Me.TransactionAdditional = pcsTransactionAdditional
            Me.ResultText = "Stock-On-Hand requested; carton unchanged"
        End Sub

        Public Sub RecordCreateFromSoh(pcsTransaction As DbPcsTransaction, pcsTransactionAdditional As DbPcsTransactionAdditional)
            Me.Success = True
            Me.ExecutionResult = ExecutionResult.CreatedFromSOH
            Me.Transaction = pcsTransaction
            Me.TransactionAdditional = pcsTransactionAdditional
            Me.ResultText = "Stock-On-Hand requested; carton created"
        End Sub

        ''' <summary>
        ''' One of only two recorders that mark a carton failed. The message quotes the carton's
        ''' TransactionType as received; e.g. a type X gives: Carton action "X" was not understood;
        ''' record ignored.
        ''' </summary>
        Public Sub RecordUnsupportedAction()
            Me.Success = False
            Me.ExecutionResult = ExecutionResult.UnsupportedAction
            Me.ResultText = $"Carton action ""{Me.Carton.TransactionType}"" was not understood; record ignored"
        End Sub

        ''' <summary>
        ''' The message names whichever identifiers the carton had. With ProductCode "P1" and a
        ''' barcode, it reads ProductCode "P1", Barcode "&lt;barcode&gt;" not found in PCS database,
        ''' where the barcode is first passed through ProductLookups.ExtractBarcode. With neither
        ''' identifier, a fixed text says both were missing.
        ''' </summary>
        Public Sub RecordProductNotFound()
            Dim failLegends As New List(Of String)
            Me.Success = False
            Me.ExecutionResult = ExecutionResult.ProductNotFound
            If Not String.IsNullOrEmpty(Me.Carton.ProductCode) Then
                failLegends.Add($"ProductCode ""{Me.Carton.ProductCode}""")
            End If
            If Not String.IsNullOrEmpty(Me.Carton.Barcode) Then
                Dim onlyBarcode As String = ProductLookups.ExtractBarcode(Me.Carton.Barcode)
                failLegends.Add($"Barcode ""{onlyBarcode}""")
            End If

            If failLegends.Count = 0 Then
                Me.ResultText = "Neither ProductCode nor Barcode were found in the carton record; import failed"
            Else
                Me.ResultText = $"{String.Join(", ", failLegends)} not found in PCS database"
            End If
        End Sub

    End Class

    ''' <summary>
    ''' One flat row of the report: file-level columns repeated on every carton row, followed by the
    ''' source carton fields and the PCS product, transaction and additional-record fields. Nullable
    ''' types let a missing record leave its columns as Nothing instead of zero or False.
    ''' </summary>
    Class ReportData
        Public Property GenerateDateTime As Date
        Public Property DryRun As Boolean
        Public Property FileID As Guid
        Public Property FileName As String
        Public Property FileSuccess As Boolean
        Public Property FileResultText As String
        Public Property CartonCount As Integer
        Public Property CartonSuccessCount As Integer
        Public Property CartonFailedCount As Integer
        Public Property CartonID As Guid?
        Public Property CartonSuccess As Boolean?
        Public Property CartonResultText As String
        Public Property MelriniaTransactionType As String
        Public Property MelriniaProductCode As String
        Public Property MelriniaTransactionDateAndTime As Date?
        Public Property MelriniaProductionDate As Date?
        Public Property MelriniaSlaughterDate As Date?
        Public Property MelriniaNetWeight As Decimal?
        Public Property MelriniaGrossWeight As Decimal?
        Public Property MelriniaPieces As Integer?
        Public Property MelriniaBarcode As String
        Public Property MelriniaSerialNumber As String
        Public Property PCSProductCode As String
        Public Property PCSProductEANBarcode As String
        Public Property PCSProductGeneralStatement As String
        Public Property PCSProductDescription As String
        Public Property PCSProductActive As Boolean?
        Public Property PCSProductPrice As Decimal?
        Public Property PCSProductTax As Boolean?
        Public Property PCSProductCustomText1 As String
        Public Property PCSProductCustomText2 As String
        Public Property PcsTransTransactionID As Int64?
        Public Property PcsTransGradeCode As String
        Public Property PcsTransTransactionFresh As Boolean?
        Public Property PcsTransTransactionDateTime As Date?
        Public Property PcsTransTransactionExpiryDate As Date?
        Public Property PcsTransTransactionExpiryOffset As Integer?
        Public Property PcsTransTransactionPieces As Integer?
        Public Property PcsTransTransactionNetWeight As Decimal?
        Public Property PcsTransTransactionSold As Boolean?
        Public Property PcsTransTransactionNote As String
        Public Property PcsTransTransactionSupplier As String
        Public Property PcsTransTransactionTareWeight As Decimal?
        Public Property PcsTransExternalSerial As String
        Public Property PcsTransTransactionActualWeight As Decimal?
        Public Property PcsTransProcessorID As Long?
        Public Property PcsAdditionalCreatedDateTime As Date?
        Public Property PcsAdditionalModifiedDateTime As Date?
        Public Property PcsAdditionalTransactionKillDate As Date?
        Public Property PcsAdditionalPalletLocationID As Int64?

        Public Sub New(dryRunValue As Boolean, currFileId As Guid,
                       file As FileResult, count As Integer, successCount As Integer, failCount As Integer,
                       currCartonID As Guid?, carton As CartonResult)
            ' Taken per row as it is built, so rows from one GenerateReportData call can carry
            ' slightly different times.
            Me.GenerateDateTime = Date.Now
            Me.DryRun = dryRunValue
            Me.FileID = currFileId
            Me.FileName = file.FileName
            Me.FileSuccess = file.Success
            Me.FileResultText = file.ResultText
            Me.CartonCount = count
            Me.CartonSuccessCount = successCount
            Me.CartonFailedCount = failCount
            Me.CartonID = currCartonID
            ' Each chain uses ?., so a Nothing carton, or a carton without a product, transaction
            ' or additional record, yields Nothing for those columns rather than an exception. The
            ' file argument has no such guard and must not be Nothing.
            Me.CartonSuccess = carton?.Success
            Me.CartonResultText = carton?.ResultText
            Me.MelriniaTransactionType = carton?.Carton?.TransactionType
            Me.MelriniaProductCode = carton?.Carton?.ProductCode
            Me.MelriniaTransactionDateAndTime = carton?.Carton?.TransactionDateAndTime
            Me.MelriniaProductionDate = carton?.Carton?.ProductionDate
            Me.MelriniaSlaughterDate = carton?.Carton?.SlaughterDate
            Me.MelriniaNetWeight = carton?.Carton?.NetWeight
            Me.MelriniaGrossWeight = carton?.Carton?.GrossWeight
            Me.MelriniaPieces = carton?.Carton?.Pieces
            Me.MelriniaBarcode = carton?.Carton?.Barcode
            Me.MelriniaSerialNumber = carton?.Carton?.SerialNumber
            Me.PCSProductCode = carton?.Product?.fldProductCode
            ' Converted to text; Nothing when the product is missing.
            Me.PCSProductEANBarcode = carton?.Product?.fldProductEANBarcode.ToString
            Me.PCSProductGeneralStatement = carton?.Product?.fldProductGeneralStatement
            Me.PCSProductDescription = carton?.Product?.fldProductDescription
            Me.PCSProductActive = carton?.Product?.fldProductActive
            Me.PCSProductPrice = carton?.Product?.fldProductPrice
            Me.PCSProductTax = carton?.Product?.fldProductTax
            Me.PCSProductCustomText1 = carton?.Product?.fldProductCustomText1
            Me.PCSProductCustomText2 = carton?.Product?.fldProductCustomText2
            Me.PcsTransTransactionID = carton?.Transaction?.fldTransactionID
            Me.PcsTransGradeCode = carton?.Transaction?.fldGradeCode
            Me.PcsTransTransactionFresh = carton?.Transaction?.fldTransactionFresh
            Me.PcsTransTransactionDateTime = carton?.Transaction?.fldTransactionDateTime
            Me.PcsTransTransactionExpiryOffset = carton?.Transaction?.fldTransactionExpiryOffset
            Me.PcsTransTransactionExpiryDate = carton?.Transaction?.fldTransactionExpiryDate
            Me.PcsTransTransactionPieces = carton?.Transaction?.fldTransactionPieces
            Me.PcsTransTransactionNetWeight = carton?.Transaction?.fldTransactionNetWeight
            Me.PcsTransTransactionSold = carton?.Transaction?.fldTransactionSold
            Me.PcsTransTransactionNote = carton?.Transaction?.fldTrasnactionNote
            Me.PcsTransTransactionSupplier = carton?.Transaction?.fldTransactionSupplier
            Me.PcsTransTransactionTareWeight = carton?.Transaction?.fldTransactionTareWeight
            Me.PcsTransExternalSerial = carton?.Transaction?.fldExternalSerial
            Me.PcsTransTransactionActualWeight = carton?.Transaction?.fldTransactionActualWeight
            Me.PcsTransProcessorID = carton?.Transaction?.ProcessorID
            Me.PcsAdditionalCreatedDateTime = carton?.TransactionAdditional?.CreatedDateTime
            Me.PcsAdditionalModifiedDateTime = carton?.TransactionAdditional?.ModifiedDateTime
            Me.PcsAdditionalTransactionKillDate = carton?.TransactionAdditional?.TransactionKillDate
            Me.PcsAdditionalPalletLocationID = carton?.TransactionAdditional?.fldPalletLocationID
        End Sub
    End Class

End Class
