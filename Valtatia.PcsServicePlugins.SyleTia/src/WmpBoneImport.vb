' Imports cartons from XML files in a pick-up folder into the PCS database as carton transactions,
' as a scheduled task configured by the attributes below. RunTaskAsync gathers the matching files,
' opens one connection and loads a TaskData snapshot of lookups and parameter values. For each
' file it passes the deserialized cartons to ProcessCartons inside one SQL transaction.
' ProcessCartons checks each barcode, finds the product, then either creates a transaction with
' its additional row or updates the existing one. TaskData's cached PC dictionary is shared across
' files and is reloaded after any file whose changes were rolled back.
Imports System.Data.SqlClient
Imports Valtatia.Barcoding.Parsing
Imports PlantControlSystem.Service.DataContracts

''' <summary>
''' ModelHandling.ApplyOverrides applies the "T." and "TA." prefixes described here after the task
''' has set its own values, in both the create and update paths, so a matching parameter replaces
''' whatever this task assigned.
''' </summary>
<ScheduledTask2(
  "Import WMP EDI XML Cartons",
  "Imports carton (""Bone Data"") data from WMP-formatted XML files." & vbCrLf &
  vbCrLf &
  "Overrides:" & vbCrLf &
  "  Any field in Lot or Kill can be overridden by specifying a dotted parameter (case sensitive). Eg:" & vbCrLf &
  "  T.fldTransactionExport=True - Overrides the Transaction.fldTransactionExport value for any created cartons." & vbCrLf &
  "  TA.fldPalletLocationID=1 - Overrides the TransactionAdditional.fldPalletLocationID value for any created cartons." & vbCrLf &
  "  TDel.fldTransactionExport=True - Overrides the Transaction.fldTransactionExport value for any deleted (sold) cartons." & vbCrLf &
  "  TADel.fldPalletLocationID=1 - Overrides the TransactionAdditional.fldPalletLocationID value for any deleted (sold) cartons.",
  True
)>
<ScheduledTask2Param(
  "Task Parameters",
  "PickUpPath",
  GetType(String),
  True,
  "The path to look in for XML files to import."
)>
<ScheduledTask2Param(
  "Task Parameters",
  "PickUpPattern",
  GetType(String),
  True,
  "The file pattern to select files for import (E.g. ""Carton_*.xml""). Specify multiple patterns by separating with a pipe character (""|"")."
)>
<ScheduledTask2Param(
  "Task Parameters",
  "CompletedPath",
  GetType(String),
  True,
  "The path to move files to that have imported successfully."
)>
<ScheduledTask2Param(
    "Task Parameters",
    "FailedPath",
    GetType(String),
    True,
    "The path to move files to that failed to import. Error will be saved in a .txt file next to the moved .xml file."
)>
<ScheduledTask2Param(
    "Task Parameters",
    "DryRun",
    GetType(Boolean),
    False,
    "When True, the process will run but no changes will be saved and no files will be moved. Defaults to False."
)>
<ScheduledTask2Param(
  "Import Parameters",
  "GradeCode",
  GetType(String),
  True,
  "The GradeCode to use when creating transactions."
)>
<ScheduledTask2Param(
  "Import Parameters",
  "OperatorCode",
  GetType(Short),
  True,
  "The OperatorCode to use when creating transactions."
)>
<ScheduledTask2Param(
  "Import Parameters",
  "StateID",
  GetType(Long),
  True,
  "The StateID to use when creating transactions."
)>
<ScheduledTask2Param(
  "Import Parameters",
  "PalletLocationID",
  GetType(Long),
  True,
  "The PalletLocationID to use when creating cartons."
)>
<ScheduledTask2Param(
  "Import Parameters",
  "TransactionNote",
  GetType(String),
  True,
  "The TransactionNote to use when creating transactions."
)>
<ScheduledTask2Param(
  "Import Parameters",
  "TransactionSupplier",
  GetType(String),
  True,
  "The TransactionSupplier to use when creating transactions."
)>
<ScheduledTask2Param(
  "Import Parameters",
  "SearchMethod",
  GetType(ProductSearchMethodEnum),
  False,
  "How to find the product in PCS. Must be a value of Code, CustCode, Barcode, AdditionalBarcodes, AllCodes, AllBarcodes or All. Defaults to All."
)>
<ScheduledTask2Param(
    "Import Parameters",
    "DefaultBBO",
    GetType(Integer),
    False,
    "The default BestBeforeOffset to use when a configured BBO value cannot be found for the product/package. Defaults to 60 days."
)>
<ScheduledTask2Param(
  "Import Parameters",
  "ProcessorCode",
  GetType(String),
  False,
  "The processor code to look up for setting the transaction ProcessorID value. Defaults to NULL."
)>
<ScheduledTask2Param(
    "Import Parameters",
    "TransactionPC",
    GetType(String),
    False,
    "The transaction PC name to use when importing cartons. Defaults to an empty string."
)>
<ScheduledTask2Param(
    "Import Parameters",
    "PackageCode",
    GetType(String),
    False,
    "The package code to use when importing cartons. Defaults to ""VAC""."
)>
<ScheduledTask2Param(
    "Import Parameters",
    "FixedTareWeightEnable",
    GetType(Boolean),
    False,
    "When True, the calculated tare value will be ignored and the FixedTareWeight value will be used instead. Defaults to False."
  )>
  <ScheduledTask2Param(
    "Import Parameters",
    "FixedTareWeight",
    GetType(Decimal),
    False,
    "When FixedTareWeightEnable is True, this value will be used as the imported tare value. Defaults to 0."
)>
Public Class WmpBoneImport
  Implements IScheduledTask2

  ''' <summary>
  ''' Its constructor is private, so instances come only from LoadAsync, which does the database
  ''' lookups before the parameter values are read.
  ''' </summary>
  Private Class TaskData
    ''' <summary>
    ''' Optional parameters get defaults here: DefaultBBO 60, TransactionPC an empty string,
    ''' PackageCode "VAC", FixedTareWeightEnable False and FixedTareWeight 0. The other values are
    ''' read with no default.
    ''' </summary>
    Private Sub New(
                  plProductLookups As ProductLookups,
                  dicTransactionPCs As Dictionary(Of String, DbPcsTransactionPC),
                  dicParameters As Dictionary(Of String, String),
                  lngProcessorID As Long?
        )
      _ProductLookups = plProductLookups
      _TransactionPCs = dicTransactionPCs
      _Params = dicParameters
      _GradeCode = GetParamString(dicParameters, "GradeCode")
      _OperatorCode = GetParamShort(dicParameters, "OperatorCode")
      _StateID = GetParamLong(dicParameters, "StateID")
      _PalletLocationID = GetParamLong(dicParameters, "PalletLocationID")
      _TransactionNote = GetParamString(dicParameters, "TransactionNote")
      _TransactionSupplier = GetParamString(dicParameters, "TransactionSupplier")
      ' This assignment overwrites the property initializer of 60, so the value comes from the
      ' DefaultBBO parameter when it is given.
      _DefaultBestBeforeOffset = GetParamInt(dicParameters, "DefaultBBO", 60)
      _ProcessorID = lngProcessorID
      ' The default is an empty string, not Nothing, so the IsNot Nothing checks in
      ' CreateTransaction pass. A PC keyed by the empty string is then ensured unless a
      ' T.fldTransactionPC override changes the value.
      _TransactionPC = GetParamString(dicParameters, "TransactionPC", String.Empty)
      _PackageCode = GetParamString(dicParameters, "PackageCode", "VAC")
      _FixedTareWeightEnable = GetParamBool(dicParameters, "FixedTareWeightEnable", False)
      _FixedTareWeight = GetParamDecimal(dicParameters, "FixedTareWeight", Decimal.Zero)
    End Sub

    ''' <summary>
    ''' Makes sure a PC row exists and is active before a carton references it. It writes through
    ''' the caller's SQL transaction, so any row it creates or reactivates is committed or rolled
    ''' back with the current file.
    ''' </summary>
    Public Async Function EnsureTransactionPCAvailableAsync(
              strTransactionPC As String,
              scPcsConnection As SqlConnection,
              stPcsTransaction As SqlTransaction
          ) As Task

      ' The dictionary persists across files until a file's changes are not kept. A PC created or
      ' reactivated for one carton is not saved again for later cartons or files.
      If TransactionPCs.ContainsKey(strTransactionPC) = True Then
        Dim tPC = TransactionPCs(strTransactionPC)
        ' An already active PC causes no write, so most cartons only need a dictionary lookup.
        If tPC.fldTransactionPCActive = False Then
          tPC.fldTransactionPCActive = True
          Await tPC.SaveAsync(scPcsConnection, stPcsTransaction)
        End If

      Else
        ' The new PC uses the key as both its code and its name.
        Dim tPC As New DbPcsTransactionPC
        tPC.fldTransactionPC = strTransactionPC
        tPC.fldTransactionPCName = strTransactionPC
        tPC.fldTransactionPCActive = True
        tPC.TransactionPCOrderPickingAdjustLevel = False

        Await tPC.SaveAsync(scPcsConnection, stPcsTransaction)

        ' The PC is added to the dictionary only after SaveAsync returns. If the save throws, the
        ' cache is left unchanged and the file fails.
        TransactionPCs.Add(strTransactionPC, tPC)
      End If
    End Function

    ''' <summary>
    ''' Builds a TaskData from product lookups (SearchMethod, default All), every transaction PC,
    ''' and the processor ID resolved from ProcessorCode. RunTaskAsync calls it without a
    ''' transaction, so these reads happen outside any file's transaction.
    ''' </summary>
    Public Shared Async Function LoadAsync(
        dicParameters As Dictionary(Of String, String),
              scPcsConnection As SqlConnection,
        Optional stPcsTransaction As SqlTransaction = Nothing
      ) As Task(Of TaskData)

      Dim pLookups = Await Valtatia.PcsServicePlugins.SyleTia.ProductLookups.LoadAsync(
        GetParamEnum(Of ProductSearchMethodEnum)(dicParameters, "SearchMethod", ProductSearchMethodEnum.All),
        Nothing, scPcsConnection, stPcsTransaction
        )

      ' ToDictionary uses the default ordinal, case-sensitive comparer, so PCs whose codes differ
      ' only by case are separate keys.
      Dim dicTPCs = (Await DbPcsTransactionPC.LoadAllAsync(scPcsConnection, stPcsTransaction)).ToDictionary(Function(tp) tp.fldTransactionPC)

      ' The typed Nothing default picks the String overload. An absent or empty code leaves
      ' lngProcessorID as Nothing, and that null is then written to every carton's ProcessorID.
      Dim strProcessorCode = GetParamString(dicParameters, "ProcessorCode", DirectCast(Nothing, String))
      Dim lngProcessorID As Long?
      If String.IsNullOrEmpty(strProcessorCode) = False Then
        Dim dbProcessor = Await DbPcsProcessor.LoadByCodeAsync(
          strProcessorCode, scPcsConnection, stPcsTransaction
        )
        ' If LoadByCodeAsync returns Nothing, the null-conditional leaves the ID as Nothing and
        ' the check below throws, stopping the load.
        lngProcessorID = dbProcessor?.fldProcessorID
        If lngProcessorID Is Nothing Then
          Throw New ApplicationException($"Processor code ""{strProcessorCode}"" was not found in the PCS database (from task parameters)")
        End If
      End If

      Return New TaskData(pLookups, dicTPCs, dicParameters, lngProcessorID)
    End Function

    Public ReadOnly Property ProductLookups As ProductLookups
    Public ReadOnly Property TransactionPCs As Dictionary(Of String, DbPcsTransactionPC)
    Public ReadOnly Property Params As Dictionary(Of String, String)
    Public ReadOnly Property GradeCode As String
    Public ReadOnly Property OperatorCode As Short
    Public ReadOnly Property StateID As Long
    Public ReadOnly Property PalletLocationID As Long
    Public ReadOnly Property TransactionNote As String
    Public ReadOnly Property TransactionSupplier As String
    ''' <summary>
    ''' The initializer is always overwritten by the constructor, which is the only place this
    ''' property is set.
    ''' </summary>
    Public ReadOnly Property DefaultBestBeforeOffset As Integer = 60
    Public ReadOnly Property ProcessorID As Long?
    Public ReadOnly Property TransactionPC As String
    Public ReadOnly Property PackageCode As String
    Public ReadOnly Property FixedTareWeightEnable As Boolean
    Public ReadOnly Property FixedTareWeight As Decimal
  End Class

  ''' <summary>
  ''' Builds a one-line summary of a saved carton for the debug log. Nullable fields show "Null"
  ''' when empty. CObj gives If a common Object type when it mixes a nullable value with a string,
  ''' so Pieces 12 prints "Pieces=12" and Nothing prints "Pieces=Null". A Null kill date prints
  ''' "Null" because the date format is ignored for a string.
  ''' </summary>
  Private Shared Function GetTransactionLogDetails(
      tResult As (Transaction As DbPcsTransaction, Additional As DbPcsTransactionAdditional)
    ) As String

    Return $"TransID={tResult.Transaction.fldTransactionID}, PLU={If(tResult.Transaction.fldProductCode, "Null")}, " &
      $"Grade={If(tResult.Transaction.fldGradeCode, "Null")}, Fresh={tResult.Transaction.fldTransactionFresh}, " &
      $"DateTime={tResult.Transaction.fldTransactionDateTime:yyyy/MM/dd HH:mm:ss}, Pieces={If(tResult.Transaction.fldTransactionPieces, CObj("Null"))}, " &
      $"NetWt={tResult.Transaction.fldTransactionNetWeight}, TransPC={If(tResult.Transaction.fldTransactionPC, "Null")}, " &
      $"Supplier={If(tResult.Transaction.fldTransactionSupplier, "Null")}, ProcessorID={If(tResult.Transaction.ProcessorID, CObj("Null"))}, Sold={If(tResult.Transaction.fldTransactionSold, CObj("Null"))}, " &
      $"KillDate={If(tResult.Additional?.TransactionKillDate, CObj("Null")):yyyy/MM/dd}, PalletLocID={If(tResult.Additional?.fldPalletLocationID, CObj("Null"))}"
  End Function


  ''' <summary>
  ''' Set at the start of each run. Every call uses ?., so a missing logger service silences logging
  ''' without stopping the import.
  ''' </summary>
  Private m_plsLogger As IPluginLoggerService

  Public Async Function RunTaskAsync(
        dTriggerTimestamp As Date,
        dicParameters As Dictionary(Of String, String),
        pspServiceProvider As IPluginServiceProvider
      ) As Task Implements IScheduledTask2.RunTaskAsync

    m_plsLogger = pspServiceProvider.GetService(Of IPluginLoggerService)()

    Dim strPickUpPath = GetParamString(dicParameters, "PickUpPath")
    Dim strPickUpPattern = GetParamString(dicParameters, "PickUpPattern")
    Dim strCompletedPath = GetParamString(dicParameters, "CompletedPath")
    Dim strFailedPath = GetParamString(dicParameters, "FailedPath")

    ' Several patterns can be given with a pipe, so "Carton_*.xml|Bone_*.xml" searches with two
    ' patterns.
    Dim aryFiles = GetFilesForPatterns(strPickUpPath, strPickUpPattern.Split("|"c))

    ' With no files the task returns before opening a database connection.
    If aryFiles.Length <= 0 Then Return

    Dim strPcsConnStr = pspServiceProvider.GetService(Of IPluginDatabaseService)().PcsConnectionString

    Using scPcsConnection As New SqlClient.SqlConnection(strPcsConnStr)

      Await scPcsConnection.OpenAsync()

      ' Loaded at the start of the run, outside any transaction, and loaded again after a file
      ' whose changes are not kept. A missing processor code or a duplicate PC key throws here,
      ' outside the per-file Try, so the whole run stops and no file is moved.
      Dim tdData = Await TaskData.LoadAsync(dicParameters, scPcsConnection)
      Dim aryToImport = aryFiles
      ' DryRun defaults to False, so files are committed and moved unless it is set.
      Dim blnDryRun = GetParamBool(dicParameters, "DryRun", False)
      ' Starts False because tdData was just loaded. It is set after every rollback, whether from
      ' a dry run or a failure.
      Dim blnReloadData = False
      For Each strFilePath In aryToImport
        Dim strFileName = IO.Path.GetFileName(strFilePath)

        m_plsLogger?.LogDebug($"Importing WMP-format carton XML file ""{strFileName}""")

        Try
          ' Cached lookups may hold rows from a file whose changes were not kept.
          If blnReloadData = True Then
            tdData = Await TaskData.LoadAsync(dicParameters, scPcsConnection)
            blnReloadData = False
          End If

          ' Loading and deserializing happen inside the Try, so a malformed file fails alone and
          ' the loop continues with the next file.
          Dim wcSource = WmpCartons.Deserialize(ModelHandling.LoadXml(strFilePath))

          ' There is one transaction per file, so all cartons in a file are saved or rolled back
          ' together. Cartons skipped with a warning do not fail the file. Any exception before
          ' the commit rolls back every carton already written from it.
          Using stPcsTransaction = scPcsConnection.BeginTransaction()

            Await ProcessCartons(
                strFileName, wcSource, tdData,
                scPcsConnection, stPcsTransaction
              )

            ' In a dry run every write for the file is rolled back, including PCs cached by
            ' EnsureTransactionPCAvailableAsync, so the cache is flagged for reload.
            If blnDryRun = True Then
              stPcsTransaction.Rollback()
              blnReloadData = True
            Else
              ' The commit runs before the file is moved. If the commit throws, the file is still
              ' in the pick-up folder and the catch below sends it to the failed folder. If the
              ' move throws after the commit, the data is kept and the file goes to the failed folder.
              stPcsTransaction.Commit()

              MoveFileToComplete(strFilePath, strCompletedPath)
            End If

          End Using

          ' This line also runs after a dry-run rollback, so a dry run logs success for each file
          ' that processed without error.
          m_plsLogger?.LogInfo($"Successfully imported WMP carton data: ""{strFileName}""")

        Catch ex As Exception
          ' Leaving the Using block without a commit disposes the transaction, which rolls back
          ' its work, so the cache must be rebuilt before the next file.
          blnReloadData = True

          If blnDryRun = False Then
            ' The error text holds the exception type, message and stack trace. In a dry run a
            ' failed file is not moved and stays in the pick-up folder.
            MoveFileToFailed(
              strFilePath,
              $"{ex.GetType().Name}: {ex.Message}{vbCrLf}{ex.StackTrace}",
              strFailedPath
            )
          End If

          m_plsLogger?.LogError("Failed to import WMP carton data", ex)
        End Try
      Next

      ' The Using block would also dispose the connection; this closes it once every file has been
      ' handled.
      scPcsConnection.Close()
    End Using
  End Function

  ''' <summary>
  ''' Works through the cartons in file order. A carton with no GTIN, no serial number or no
  ''' matching product is logged and skipped, and the rest of the file still imports. All writes go
  ''' through the single transaction the caller owns.
  ''' </summary>
  Private Async Function ProcessCartons(
        strSourceFile As String,
        wcSource As WmpCartons,
        tdData As TaskData,
        scPcsConnection As SqlConnection,
        stPcsTransaction As SqlTransaction
      ) As Task

    For Each wcCarton In wcSource.Cartons
      Dim barcode As New EAN128(wcCarton.Barcode, False)

      If barcode.HasGTIN = False Then
        m_plsLogger?.LogWarning($"Barcode ""{wcCarton.Barcode}"" in WMP carton file ""{strSourceFile}"" has no GTIN value. This carton was ignored.")
        Continue For
      End If

      If barcode.HasSerialNo = False Then
        m_plsLogger?.LogWarning($"Barcode ""{wcCarton.Barcode}"" in WMP carton file ""{strSourceFile}"" has no serial number. This carton was ignored.")
        Continue For
      End If

      ' The product is found from the full barcode string only; the other lookup arguments are
      ' passed as Nothing.
      Dim pProduct = tdData.ProductLookups.FindProduct(Nothing, wcCarton.Barcode, Nothing)
      If pProduct Is Nothing Then
        m_plsLogger?.LogWarning($"Product for barcode ""{wcCarton.Barcode}"" in WMP carton file ""{strSourceFile}"" was not found. This carton was ignored.")
        Continue For
      End If

      ' A transaction is matched by product code plus the full barcode stored as the external
      ' serial, so importing the same carton again updates it instead of adding a duplicate.
      Dim tTransaction = Await FindTransaction(
        scPcsConnection, stPcsTransaction,
        wcCarton, pProduct
        )

      If tTransaction Is Nothing Then
        Dim tResult = Await CreateTransaction(
          scPcsConnection, stPcsTransaction,
          wcCarton, pProduct, tdData
          )

        m_plsLogger?.LogDebug($"Imported carton {{{GetTransactionLogDetails(tResult)}}}")
      Else
        Dim tResult = Await UpdateTransaction(
          scPcsConnection, stPcsTransaction,
          tTransaction, wcCarton, tdData
          )

        m_plsLogger?.LogDebug($"Updated carton {{{GetTransactionLogDetails(tResult)}}}")
      End If
    Next
  End Function


  ''' <summary>
  ''' The lookup runs inside the open file transaction, so it sees cartons saved earlier in the same
  ''' file. A barcode repeated within one file updates the row created moments before.
  ''' </summary>
  Private Async Function FindTransaction(
        scPcsConnection As SqlConnection,
        stPcsTransaction As SqlTransaction,
        wcSource As WmpCarton,
        pProduct As DbPcsProduct
      ) As Task(Of DbPcsTransaction)

    Dim tTransaction = Await DbPcsTransaction.LoadByProductCodeExternalSerialAsync(
      pProduct.fldProductCode, wcSource.Barcode,
      scPcsConnection, stPcsTransaction
    )

    Return tTransaction
  End Function

  ''' <summary>
  ''' Builds a new carton transaction from the carton data and TaskData defaults, applies "T."
  ''' overrides, sets the expiry and ensures the PC exists. It then saves the transaction before its
  ''' additional row, because that row needs the new fldTransactionID.
  ''' </summary>
  Private Async Function CreateTransaction(
        scPcsConnection As SqlConnection,
        stPcsTransaction As SqlTransaction,
        wcCarton As WmpCarton,
        pProduct As DbPcsProduct,
        tdData As TaskData
      ) As Task(Of (Transaction As DbPcsTransaction, Additional As DbPcsTransactionAdditional))

    ' Tare is gross minus net unless the fixed tare is enabled. For example, gross 25.4 and net
    ' 24.0 give a tare of 1.4, while with FixedTareWeightEnable True it is FixedTareWeight
    ' whatever the weights.
    Dim tTransaction = New DbPcsTransaction() With {
        .fldProductCode = pProduct.fldProductCode,
        .fldGradeCode = tdData.GradeCode,
        .fldTransactionFresh = Not pProduct.fldProductFrozen.GetValueOrDefault(),
        .fldPackageCode = tdData.PackageCode,
        .fldTransactionDateTime = wcCarton.ProductionDate,
        .fldTransactionExpiryOffset = 0,
        .fldTransactionPieces = wcCarton.Pieces.GetValueOrDefault(),
        .fldTransactionNetWeight = wcCarton.NetWeight,
        .fldTransactionExport = False,
        .fldOperatorCode = tdData.OperatorCode,
        .fldTransactionCarton = True,
        .fldProductEAN = pProduct.fldProductEANBarcode,
        .fldTransactionStateID = tdData.StateID,
        .fldTransactionSold = False,
        .fldTransactionPC = tdData.TransactionPC,
        .fldBatchID = 0,
        .fldTrasnactionMark = False,
        .fldTrasnactionNote = tdData.TransactionNote,
        .fldTransactionSupplier = tdData.TransactionSupplier,
        .fldTransactionTareWeight = If(tdData.FixedTareWeightEnable, tdData.FixedTareWeight, wcCarton.GrossWeight - wcCarton.NetWeight),
        .fldTransactionCustomer = String.Empty,
        .fldTransactionPrice = Decimal.Zero,
        .fldExternalSerial = wcCarton.Barcode,
        .fldIsProcessed = False,
        .fldTransactionActualWeight = wcCarton.NetWeight,
        .fldTransactionSubOp = False,
        .NonTraceableNote = Nothing,
        .StockQty = Decimal.Zero,
        .StockConsumed = Decimal.Zero,
        .fldTransactionOrderID = Nothing,
        .fldKillNumber = Nothing,
        .ProcessorID = tdData.ProcessorID
      }

    ' Overrides are applied before the best-before lookup and the PC check, so an overridden
    ' product code, fresh flag, package code or PC changes both.
    Call ModelHandling.ApplyOverrides("T.", tTransaction, tdData.Params)

    ' The offset depends on product code, fresh flag and package code. A Nothing result means no
    ' configured value was found.
    Dim intBBO = tdData.ProductLookups.GetBestBeforeOffset(
      tTransaction.fldProductCode, tTransaction.fldTransactionFresh,
      tTransaction.fldPackageCode
      )

    intBBO = If(intBBO, tdData.DefaultBestBeforeOffset)

    ' The time of day is dropped before the offset is added. A carton produced at 14:30 with a BBO
    ' of 60 expires at midnight 60 days after its production day.
    tTransaction.fldTransactionExpiryDate = tTransaction.fldTransactionDateTime.Date.AddDays(intBBO.Value)

    If tTransaction.fldTransactionPC IsNot Nothing Then
      Await tdData.EnsureTransactionPCAvailableAsync(
        tTransaction.fldTransactionPC,
        scPcsConnection, stPcsTransaction
        )
    End If

    Await tTransaction.SaveAsync(scPcsConnection, stPcsTransaction)

    ' The additional row takes its kill date from the carton's slaughter date and its pallet
    ' location from the task parameter, before any "TA." override.
    Dim tAdditional = New DbPcsTransactionAdditional With {
      .fldTransactionID = tTransaction.fldTransactionID,
      .CreatedDateTime = Date.Now,
      .TransactionKillDate = wcCarton.SlaughterDate,
      .fldPalletLocationID = tdData.PalletLocationID
    }

    Call ModelHandling.ApplyOverrides("TA.", tAdditional, tdData.Params)

    Await tAdditional.SaveAsync(scPcsConnection, stPcsTransaction)

    Return (tTransaction, tAdditional)
  End Function

  ''' <summary>
  ''' Refreshes an existing carton from the file. It sets dates, weights, pieces, state, tare,
  ''' serial and processor, while product, grade, package and PC change only through overrides. It
  ''' then loads or creates the additional row and moves its pallet location.
  ''' </summary>
  Private Async Function UpdateTransaction(
        scPcsConnection As SqlConnection,
        stPcsTransaction As SqlTransaction,
        tTransaction As DbPcsTransaction,
        wcCarton As WmpCarton,
        tdData As TaskData
      ) As Task(Of (Transaction As DbPcsTransaction, Additional As DbPcsTransactionAdditional))

    tTransaction.fldTransactionDateTime = wcCarton.ProductionDate
    ' Unlike CreateTransaction, Pieces is assigned as is, so a carton with no pieces value stores
    ' Nothing here rather than 0.
    tTransaction.fldTransactionPieces = wcCarton.Pieces
    tTransaction.fldTransactionNetWeight = wcCarton.NetWeight
    tTransaction.fldTransactionStateID = tdData.StateID
    tTransaction.fldTransactionTareWeight = If(tdData.FixedTareWeightEnable, tdData.FixedTareWeight, wcCarton.GrossWeight - wcCarton.NetWeight)
    tTransaction.fldExternalSerial = wcCarton.Barcode
    tTransaction.fldTransactionActualWeight = wcCarton.NetWeight
    tTransaction.ProcessorID = tdData.ProcessorID

    Call ModelHandling.ApplyOverrides("T.", tTransaction, tdData.Params)

    If tTransaction.fldTransactionPC IsNot Nothing Then
      Await tdData.EnsureTransactionPCAvailableAsync(
        tTransaction.fldTransactionPC,
        scPcsConnection, stPcsTransaction
        )
    End If

    ' The dirty state is read after the overrides and PC check but before SaveAsync writes the
    ' row.
    Dim blnIsDirty = tTransaction.IsDirty

    Await tTransaction.SaveAsync(scPcsConnection, stPcsTransaction)

    ' If the transaction has no additional row yet, one is created with both timestamps set to the
    ' current time.
    Dim tAdditional = Await DbPcsTransactionAdditional.LoadByTransactionIDAsync(
        tTransaction.fldTransactionID, scPcsConnection, stPcsTransaction
      )

    If tAdditional Is Nothing Then
      tAdditional = New DbPcsTransactionAdditional With {
        .fldTransactionID = tTransaction.fldTransactionID,
        .CreatedDateTime = Date.Now,
        .ModifiedDateTime = Date.Now,
        .TransactionKillDate = wcCarton.SlaughterDate,
        .fldPalletLocationID = tdData.PalletLocationID
      }
    Else
      ' A location change is recorded. For example, a stored location 3 with PalletLocationID 5
      ' becomes previous 3 and current 5. When the two already match, fldPreviousLocationID keeps
      ' its old value.
      If tAdditional.fldPalletLocationID <> tdData.PalletLocationID Then
        tAdditional.fldPreviousLocationID = tAdditional.fldPalletLocationID
        tAdditional.fldPalletLocationID = tdData.PalletLocationID
      End If
    End If

    ' The kill date and modified time are set on every update, whether or not the carton's other
    ' values changed.
    tAdditional.TransactionKillDate = wcCarton.SlaughterDate
    tAdditional.ModifiedDateTime = Date.Now

    If blnIsDirty = False Then
      Dim blnDoNothing = tAdditional.IsDirty
    End If

    ' "TA." overrides run after the location comparison, so an overridden fldPalletLocationID
    ' replaces the current value without touching the fldPreviousLocationID just set.
    Call ModelHandling.ApplyOverrides("TA.", tAdditional, tdData.Params)

    Await tAdditional.SaveAsync(scPcsConnection, stPcsTransaction)

    Return (tTransaction, tAdditional)
  End Function
End Class
