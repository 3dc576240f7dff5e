Imports System.Data.SqlClient
Imports System.IO
Imports Valtatia.Barcoding.Parsing
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2("Import WMP EDI Excel Offal", "Imports offal data from WMP-formatted Excel files.

Overrides:
  Any field in Lot or Kill can be overridden by specifying a dotted parameter (case sensitive). Eg:
  T.fldTransactionExport=True - Overrides the Transaction.fldTransactionExport value for any created cartons.
  TA.fldPalletLocationID=1 - Overrides the TransactionAdditional.fldPalletLocationID value for any created cartons.
  TDel.fldTransactionExport=True - Overrides the Transaction.fldTransactionExport value for any deleted (sold) cartons.
  TADel.fldPalletLocationID=1 - Overrides the TransactionAdditional.fldPalletLocationID value for any deleted (sold) cartons.", True)>
<ScheduledTask2Param("Task Parameters", "PickUpPath", GetType(String), True, "The path to look in for Excel files to import.")>
<ScheduledTask2Param("Task Parameters", "PickUpPattern", GetType(String), True, "The file pattern to select files for import (E.g. ""*.xlsx|*.csv""). Specify multiple patterns by separating with a pipe character (""|"").")>
<ScheduledTask2Param("Task Parameters", "CompletedPath", GetType(String), True, "The path to move files to that have imported successfully.")>
<ScheduledTask2Param("Task Parameters", "FailedPath", GetType(String), True, "The path to move files to that failed to import. Error will be saved in a .txt file next to the moved Excel file.")>
<ScheduledTask2Param("Task Parameters", "DryRun", GetType(Boolean), False, "When True, the process will run but no changes will be saved and no files will be moved. Defaults to False.")>
<ScheduledTask2Param("Import Parameters", "GradeCode", GetType(String), True, "The GradeCode to use when creating transactions.")>
<ScheduledTask2Param("Import Parameters", "OperatorCode", GetType(Short), True, "The OperatorCode to use when creating transactions.")>
<ScheduledTask2Param("Import Parameters", "StateID", GetType(Long), True, "The StateID to use when creating transactions.")>
<ScheduledTask2Param("Import Parameters", "PalletLocationID", GetType(Long), True, "The PalletLocationID to use when creating cartons.")>
<ScheduledTask2Param("Import Parameters", "TransactionNote", GetType(String), True, "The TransactionNote to use when creating transactions.")>
<ScheduledTask2Param("Import Parameters", "TransactionSupplier", GetType(String), True, "The TransactionSupplier to use when creating transactions.")>
<ScheduledTask2Param("Import Parameters", "SearchMethod", GetType(ProductSearchMethodEnum), False, "How to find the product in PCS. Must be a value of Code, CustCode, Barcode, AdditionalBarcodes, AllCodes, AllBarcodes or All. Defaults to All.")>
<ScheduledTask2Param("Import Parameters", "DefaultBBO", GetType(Integer), False, "The default BestBeforeOffset to use when a configured BBO value cannot be found for the product/package. Defaults to 60 days.")>
<ScheduledTask2Param("Import Parameters", "ProcessorCode", GetType(String), False, "The processor code to look up for setting the transaction ProcessorID value. Defaults to NULL.")>
<ScheduledTask2Param("Import Parameters", "FixedTareWeightEnable", GetType(Boolean), False, "When True, the calculated tare value will be ignored and the FixedTareWeight value will be used instead. Defaults to False.")>
<ScheduledTask2Param("Import Parameters", "FixedTareWeight", GetType(Decimal), False, "When FixedTareWeightEnable is True, this value will be used as the imported tare value. Defaults to 0.")>
Public Class WmpOffalImport
  Implements IScheduledTask2

  Dim m_plsLogger As IPluginLoggerService

  Private Class TaskData
    Public ReadOnly Property ProductLookups As ProductLookups
    Public ReadOnly Property TransactionPCs As Dictionary(Of String, DbPcsTransactionPC)
    Public ReadOnly Property Params As Dictionary(Of String, String)
    Public ReadOnly Property GradeCode As String
    Public ReadOnly Property OperatorCode As Short
    Public ReadOnly Property StateID As Long
    Public ReadOnly Property PalletLocationID As Long
    Public ReadOnly Property TransactionNote As String
    Public ReadOnly Property TransactionSupplier As String
    Public ReadOnly Property DefaultBestBeforeOffset As Integer = 60
    Public ReadOnly Property ProcessorID As Long?
    Public ReadOnly Property FixedTareWeightEnable As Boolean
    Public ReadOnly Property FixedTareWeight As Decimal

    Private Sub New(plProductLookups As ProductLookups,
                    dicTransactionPCs As Dictionary(Of String, DbPcsTransactionPC),
                    dicParameters As Dictionary(Of String, String),
                    lngProcessorID As Long?)
      ProductLookups = plProductLookups
      TransactionPCs = dicTransactionPCs
      Params = dicParameters

      Me.GradeCode = GetParamString(dicParameters, "GradeCode")
      Me.OperatorCode = GetParamShort(dicParameters, "OperatorCode")
      Me.StateID = GetParamLong(dicParameters, "StateID")
      Me.PalletLocationID = GetParamLong(dicParameters, "PalletLocationID")
      Me.TransactionNote = GetParamString(dicParameters, "TransactionNote")
      Me.TransactionSupplier = GetParamString(dicParameters, "TransactionSupplier")
      Me.DefaultBestBeforeOffset = GetParamInt(dicParameters, "DefaultBBO", 60)
      Me.ProcessorID = lngProcessorID
      Me.FixedTareWeightEnable = GetParamBool(dicParameters, "FixedTareWeightEnable", False)
      Me.FixedTareWeight = GetParamDecimal(dicParameters, "FixedTareWeight", 0)
    End Sub

    Public Async Function EnsureTransactionPCAvailableAsync(strTransactionPC As String,
                                                            scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction) As Task
      Dim tpData As DbPcsTransactionPC
      If TransactionPCs.ContainsKey(strTransactionPC) Then
        tpData = TransactionPCs(strTransactionPC)
        If Not tpData.fldTransactionPCActive Then
          tpData.fldTransactionPCActive = True
          Await tpData.SaveAsync(scPcsConnection, stPcsTransaction)
        End If
      Else
        tpData = New DbPcsTransactionPC With {
          .fldTransactionPC = strTransactionPC,
          .fldTransactionPCName = strTransactionPC,
          .fldTransactionPCActive = True,
          .TransactionPCOrderPickingAdjustLevel = False}
        Await tpData.SaveAsync(scPcsConnection, stPcsTransaction)
        TransactionPCs.Add(strTransactionPC, tpData)
      End If
    End Function

    Public Shared Async Function LoadAsync(dicParameters As Dictionary(Of String, String),
                                           scPcsConnection As SqlConnection, Optional stPcsTransaction As SqlTransaction = Nothing) _
        As Task(Of TaskData)
      Dim sProcessorCode As String
      Dim lngProcessorID As Long?
      Dim plProductLookups As ProductLookups
      Dim dicTransactionPCs As Dictionary(Of String, DbPcsTransactionPC)

      plProductLookups = Await ProductLookups.LoadAsync(
          GetParamEnum(Of ProductSearchMethodEnum)(dicParameters, "SearchMethod", ProductSearchMethodEnum.All),
          Nothing, scPcsConnection, stPcsTransaction)

      dicTransactionPCs = (Await DbPcsTransactionPC.LoadAllAsync(scPcsConnection, stPcsTransaction)).
                           ToDictionary(Function(tp) tp.fldTransactionPC)

      sProcessorCode = GetParamString(dicParameters, "ProcessorCode", Nothing)
      If Not String.IsNullOrEmpty(sProcessorCode) Then
        Dim plProcessor As DbPcsProcessor =
            Await DbPcsProcessor.LoadByCodeAsync(sProcessorCode, scPcsConnection, stPcsTransaction)
        lngProcessorID = plProcessor?.fldProcessorID
        If Not lngProcessorID.HasValue() Then
          Throw New ApplicationException(
              $"Processor code ""{sProcessorCode}"" was not found in the PCS database (from task parameters)")
        End If
      End If

      Return New TaskData(plProductLookups, dicTransactionPCs, dicParameters, lngProcessorID)
    End Function
  End Class

  Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String),
                                     pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
    Dim tdData As TaskData
    Dim strFilesForImport As String()
    Dim strFilesToProcess As String()
    Dim bDryRun As Boolean
    Dim strSourceFile As String
    Dim strSourceFileName As String
    Dim strCompletedPath As String
    Dim strFailedPath As String
    Dim bReloadData As Boolean

    m_plsLogger = pspServiceProvider.GetService(Of IPluginLoggerService)
    Dim strPickUpPath As String = GetParamString(dicParameters, "PickUpPath")
    Dim strPickUpPattern As String = GetParamString(dicParameters, "PickUpPattern")
    strCompletedPath = GetParamString(dicParameters, "CompletedPath")
    strFailedPath = GetParamString(dicParameters, "FailedPath")
    bDryRun = GetParamBool(dicParameters, "DryRun", False)
    strFilesForImport = GetFilesForPatterns(strPickUpPath, strPickUpPattern.Split("|"c))
    If strFilesForImport.Length > 0 Then
      Dim strPcsConnectionString As String
      Dim lsData As List(Of WmpOffal)

      strPcsConnectionString = pspServiceProvider.GetService(Of IPluginDatabaseService).PcsConnectionString
      Using scPcsConnection = New SqlConnection(strPcsConnectionString)
        Await scPcsConnection.OpenAsync
        tdData = Await TaskData.LoadAsync(dicParameters, scPcsConnection)
        strFilesToProcess = strFilesForImport
        For Each strSourceFile In strFilesToProcess
          strSourceFileName = Path.GetFileName(strSourceFile)
          m_plsLogger?.LogDebug($"Importing WMP-format carton Excel file ""{strSourceFileName}""")
          Try
            If bReloadData Then
              tdData = Await TaskData.LoadAsync(dicParameters, scPcsConnection)
              bReloadData = False
            End If
            If Path.GetExtension(strSourceFile).Equals(".csv", StringComparison.OrdinalIgnoreCase) Then
              lsData = Csv.ParseModel(Of WmpOffal)(strSourceFile)
            ElseIf Path.GetExtension(strSourceFile).Equals(".xlsx", StringComparison.OrdinalIgnoreCase) Then
              lsData = LoadDataModelFromExcel(Of WmpOffal)(strSourceFile, 0)
            Else
              m_plsLogger?.LogWarning($"File ""{strSourceFileName}"" is not a supported format, ignoring...")
              Continue For
            End If
            Using stPcsTransaction = scPcsConnection.BeginTransaction
              Await ProcessCartons(strSourceFileName, lsData, tdData, scPcsConnection, stPcsTransaction)
              If bDryRun Then
                bReloadData = True
                stPcsTransaction.Rollback()
              Else
                stPcsTransaction.Commit()
                MoveFileToComplete(strSourceFile, strCompletedPath)
              End If
            End Using
            m_plsLogger?.LogInfo($"Successfully imported WMP carton data: ""{strSourceFileName}""")
          Catch ex As Exception
            bReloadData = True
            If Not bDryRun Then
              MoveFileToFailed(
                  strSourceFile, $"{ex.GetType.Name}: {ex.Message}{vbCrLf}{ex.StackTrace}", strFailedPath)
            End If
            m_plsLogger?.LogError("Failed to import WMP carton data", ex)
          End Try
        Next
        scPcsConnection.Close()
      End Using
    End If
  End Function

  Private Async Function ProcessCartons(strSourceFile As String, lstOffal As List(Of WmpOffal), tdData As TaskData, scPcsConnection As SqlConnection,
                                    stPcsTransaction As SqlTransaction) As Task
    For Each woOffal In lstOffal
      Dim eanData = New EAN128(woOffal.Barcode, False)
      If Not eanData.HasGTIN Then
        Me.m_plsLogger?.LogWarning($"Barcode ""{woOffal.Barcode}"" in WMP carton file ""{strSourceFile}"" has no GTIN value. This carton was ignored.")

        Continue For
      End If

      If Not eanData.HasSerialNo Then
        Me.m_plsLogger?.LogWarning($"Barcode ""{woOffal.Barcode}"" in WMP carton file ""{strSourceFile}"" has no serial number. This carton was ignored.")
        Continue For
      End If

      Dim pdProduct As DbPcsProduct = tdData.ProductLookups.FindProduct(Nothing, woOffal.Barcode, Nothing)
      If pdProduct Is Nothing Then
        Me.m_plsLogger?.LogWarning($"Product for barcode ""{woOffal.Barcode}"" in WMP carton file ""{strSourceFile}"" was not found. This carton was ignored.")
        Continue For
      End If

      Dim tCarton As DbPcsTransaction = Await FindTransaction(scPcsConnection, stPcsTransaction, woOffal, pdProduct)
      If tCarton Is Nothing Then
        tCarton = Await CreateTransaction(scPcsConnection, stPcsTransaction, woOffal, pdProduct, tdData)
        Me.m_plsLogger?.LogDebug(
            $"Imported carton with TransactionID {tCarton.fldTransactionID}, product code ""{pdProduct.fldProductCode}"", serial number ""{eanData.SerialNo}""")
      Else
        Await UpdateTransaction(scPcsConnection, stPcsTransaction, tCarton, woOffal, tdData)
        Me.m_plsLogger?.LogDebug(
            $"Updated carton with TransactionID {tCarton.fldTransactionID}, product code ""{pdProduct.fldProductCode}"", serial number ""{eanData.SerialNo}""")
      End If
    Next
  End Function

  Private Async Function FindTransaction(scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction, woOffal As WmpOffal, pProduct As DbPcsProduct) As Task(Of DbPcsTransaction)
    Return Await DbPcsTransaction.LoadByProductCodeExternalSerialAsync(pProduct.fldProductCode, woOffal.Barcode, scPcsConnection, stPcsTransaction)
  End Function

  Private Async Function CreateTransaction(scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction,
                                           woOffal As WmpOffal, pProduct As DbPcsProduct, tdData As TaskData) As Task(Of DbPcsTransaction)
    Dim baData As DbPcsTransaction
    Dim dtlData As DbPcsTransactionAdditional

    baData = New DbPcsTransaction With
             {
               .fldProductCode = pProduct.fldProductCode,
               .fldGradeCode = tdData.GradeCode,
               .fldTransactionFresh = True,
               .fldPackageCode = "VAC",
               .fldTransactionDateTime = woOffal.ProductionDate,
               .fldTransactionExpiryOffset = 0,
               .fldTransactionPieces = woOffal.Pieces,
               .fldTransactionNetWeight = woOffal.NetWeight,
               .fldTransactionExport = False,
               .fldOperatorCode = tdData.OperatorCode,
               .fldTransactionCarton = True,
               .fldProductEAN = pProduct.fldProductEANBarcode,
               .fldTransactionStateID = tdData.StateID,
               .fldTransactionSold = False,
               .fldTransactionPC = String.Empty,
               .fldBatchID = 0,
               .fldTrasnactionMark = False,
               .fldTrasnactionNote = tdData.TransactionNote,
               .fldTransactionSupplier = tdData.TransactionSupplier
             }
    baData.fldTransactionTareWeight = If(tdData.FixedTareWeightEnable,
                                         tdData.FixedTareWeight, woOffal.GrossWeight - woOffal.NetWeight)
    baData.fldTransactionCustomer = String.Empty
    baData.fldTransactionPrice = 0
    baData.fldExternalSerial = woOffal.Barcode
    baData.fldIsProcessed = False
    baData.fldTransactionActualWeight = woOffal.NetWeight
    baData.fldTransactionSubOp = False
    baData.NonTraceableNote = Nothing
    baData.StockQty = 0
    baData.StockConsumed = 0
    baData.fldTransactionOrderID = Nothing
    baData.fldKillNumber = Nothing
    baData.ProcessorID = tdData.ProcessorID
    ModelHandling.ApplyOverrides("T.", baData, tdData.Params)

    Dim bbo As Integer? =
        tdData.ProductLookups.GetBestBeforeOffset(baData.fldProductCode, baData.fldTransactionFresh,
                                                  baData.fldPackageCode)
    If Not bbo.HasValue Then bbo = tdData.DefaultBestBeforeOffset
    baData.fldTransactionExpiryDate = baData.fldTransactionDateTime.Date.AddDays(bbo.Value)

    If baData.fldTransactionPC IsNot Nothing Then
      Await tdData.EnsureTransactionPCAvailableAsync(baData.fldTransactionPC, scPcsConnection, stPcsTransaction)
    End If
    Await baData.SaveAsync(scPcsConnection, stPcsTransaction)

    dtlData = New DbPcsTransactionAdditional With
              {
                .fldTransactionID = baData.fldTransactionID,
                .CreatedDateTime = Date.Now,
                .TransactionKillDate = woOffal.SlaughterDate,
                .fldPalletLocationID = tdData.PalletLocationID
              }
    ModelHandling.ApplyOverrides("TA.", dtlData, tdData.Params)
    Await dtlData.SaveAsync(scPcsConnection, stPcsTransaction)

    Return baData
  End Function

  Private Async Function UpdateTransaction(scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction, tTransaction As DbPcsTransaction,
                                           woOffal As WmpOffal, tdData As TaskData) As Task
    Dim dtlData As DbPcsTransactionAdditional

    tTransaction.fldTransactionDateTime = woOffal.ProductionDate.Date
    tTransaction.fldTransactionPieces = woOffal.Pieces
    tTransaction.fldTransactionNetWeight = woOffal.NetWeight
    tTransaction.fldTransactionStateID = tdData.StateID
    tTransaction.fldTransactionTareWeight = If(
        tdData.FixedTareWeightEnable, tdData.FixedTareWeight, woOffal.GrossWeight - woOffal.NetWeight)
    tTransaction.fldExternalSerial = woOffal.Barcode
    tTransaction.fldTransactionActualWeight = woOffal.NetWeight
    tTransaction.ProcessorID = tdData.ProcessorID
    ModelHandling.ApplyOverrides("T.", tTransaction, tdData.Params)

    If tTransaction.fldTransactionPC IsNot Nothing Then
      Await tdData.EnsureTransactionPCAvailableAsync(tTransaction.fldTransactionPC, scPcsConnection, stPcsTransaction)
    End If
    Await tTransaction.SaveAsync(scPcsConnection, stPcsTransaction)

    dtlData = Await DbPcsTransactionAdditional.LoadByTransactionIDAsync(
                  tTransaction.fldTransactionID, scPcsConnection, stPcsTransaction)
    If dtlData Is Nothing Then
      dtlData = New DbPcsTransactionAdditional With
                {
                  .fldTransactionID = tTransaction.fldTransactionID,
                  .ModifiedDateTime = Date.Now,
                  .TransactionKillDate = woOffal.SlaughterDate,
                  .fldPalletLocationID = tdData.PalletLocationID
                }
    Else
      If dtlData.fldPalletLocationID <> tdData.PalletLocationID Then
        dtlData.fldPreviousLocationID = dtlData.fldPalletLocationID
        dtlData.fldPalletLocationID = tdData.PalletLocationID
      End If
    End If
    dtlData.TransactionKillDate = woOffal.SlaughterDate
    dtlData.ModifiedDateTime = Date.Now
    ModelHandling.ApplyOverrides("TA.", dtlData, tdData.Params)
    Await dtlData.SaveAsync(scPcsConnection, stPcsTransaction)
  End Function
End Class
