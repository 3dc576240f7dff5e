Imports System.Data.SqlClient
Imports System.IO
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2Attribute("Import Melrinia EDI XML Transfers",
  "Imports transfer data from Melrinia-formatted XML files.

Overrides:
  Any field in Transaction and TransactionAdditional can be overridden by specifying a dotted parameter (case sensitive). Eg:
  T.<field>=<value> - Overrides a field in the created PCS transaction.
  TA.<field>=<value> - Overrides a field in the created PCS transaction additional.", True)>
<ScheduledTask2ParamAttribute("Task Parameters", "PickUpPath", GetType(String), True, "The path to look in for XML files to import.")>
<ScheduledTask2ParamAttribute("Task Parameters", "PickUpPattern", GetType(String), True, "The file pattern to select files for import (E.g. ""Export*.xml""). Specify multiple patterns by separating with a pipe character (""|"").")>
<ScheduledTask2ParamAttribute("Task Parameters", "CompletedPath", GetType(String), True, "The path to move files to that have imported successfully.")>
<ScheduledTask2ParamAttribute("Task Parameters", "FailedPath", GetType(String), True, "The path to move files to that failed to import. Error will be saved in a .txt file next to the moved .xml file.")>
<ScheduledTask2ParamAttribute("Task Parameters", "DryRun", GetType(Boolean), False, "When True, the process will run but no changes will be saved and no files will be moved. Defaults to False.")>
<ScheduledTask2ParamAttribute("Transfer Parameters", "TransferLocationID", GetType(Integer), True, "The LocationID to use when importing a transfer. See parameter TransferLocationOverride. If not set, transfers are disabled.")>
<ScheduledTask2ParamAttribute("Transfer Parameters", "MarkUnsold", GetType(Boolean), True, "When true, cartons that are moved to the new location are also marked as unsold.")>
Public Class MelriniaTransferImport
  Implements IScheduledTask2

  Private m_plsLogger As IPluginLoggerService

  Public Async Function RunTaskAsync(ByVal dTriggerTimestamp As Date, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
    ' Retrieve available services
    m_plsLogger = pspServiceProvider.GetService(Of IPluginLoggerService)()

    ' Get parameters
    Dim strPickUpPath As String = GetParamString(dicParameters, "PickUpPath")
    Dim strPickUpPattern As String = GetParamString(dicParameters, "PickUpPattern")
    Dim strCompletedPath As String = GetParamString(dicParameters, "CompletedPath")
    Dim strFailedPath As String = GetParamString(dicParameters, "FailedPath")
    Dim blnDryRun As Boolean = GetParamBool(dicParameters, "DryRun", False)

    ' Find matching files
    Dim astrImportFiles() As String = GetFilesForPatterns(strPickUpPath, strPickUpPattern.Split("|"c))
    If astrImportFiles.Length > 0 Then
      Dim strPcsConnection As String = pspServiceProvider.GetService(Of IPluginDatabaseService)().PcsConnectionString
      Using scPcsConnection As New SqlConnection(strPcsConnection)
        Await scPcsConnection.OpenAsync()

        ' Get task data
        Dim tdTaskData As TaskData = TaskData.Load(dicParameters)

        For Each strInputFile As String In astrImportFiles
          Dim strImportFileShort As String = Path.GetFileName(strInputFile)
          ' Log the start of a file import process
          m_plsLogger?.LogDebug($"Importing Melrinia-format transfer XML file ""{strImportFileShort}""")

          Try
            ' Import the file
            Dim ssSale As MelriniaSale = MelriniaSale.Deserialize(ModelHandling.LoadXml(strInputFile))

            Using stPcsTransaction As SqlTransaction = scPcsConnection.BeginTransaction
              Dim lstErrors As List(Of String) = Await ProcessTransferAsync(strImportFileShort, ssSale, tdTaskData,
                                                                            scPcsConnection,
                                                                            stPcsTransaction)
              If blnDryRun Then
                stPcsTransaction.Rollback()
              Else
                stPcsTransaction.Commit()
                ' Move the input file to FailedPath if there are any errors, otherwise move it to CompletePath
                If lstErrors.Count > 0 Then
                  MoveFileToFailed(strInputFile, String.Join(vbNewLine, lstErrors), strFailedPath)
                Else
                  MoveFileToComplete(strInputFile, strCompletedPath)
                End If
              End If
            End Using
          Catch ex As Exception
            If Not blnDryRun Then
              MoveFileToFailed(strInputFile,
                               $"{ex.GetType.Name}: {ex.Message}{vbNewLine}{ex.StackTrace}",
                               strFailedPath)
            End If
            m_plsLogger?.LogError("Failed to import Melrinia transfer data", ex)
          End Try
        Next

        scPcsConnection.Close()
      End Using
    End If
  End Function

  Private Class TaskData
    Public ReadOnly Property TransferLocationID As Long?
    Public ReadOnly Property MarkUnsold As Boolean
    Public ReadOnly Property Params As Dictionary(Of String, String)

    Private Sub New(lngTransferLocationID As Long, blnMarkUnsold As Boolean, dicParams As Dictionary(Of String, String))
      TransferLocationID = lngTransferLocationID
      MarkUnsold = blnMarkUnsold
      Params = dicParams
    End Sub

    Public Shared Function Load(dicParameters As Dictionary(Of String, String)) As TaskData
      Dim lngTransferLocationID As Long = GetParamLong(dicParameters, "TransferLocationID")
      Dim blnMarkUnsold As Boolean = GetParamBool(dicParameters, "MarkUnsold")
      Return New TaskData(lngTransferLocationID, blnMarkUnsold, dicParameters)
    End Function
  End Class

  Private Class TransactionPair
    Public ReadOnly Property Transaction As DbPcsTransaction
    Public ReadOnly Property TransactionAdditional As DbPcsTransactionAdditional

    Public Sub New(tTransaction As DbPcsTransaction, taTransactionAdditonal As DbPcsTransactionAdditional)
      Transaction = tTransaction
      TransactionAdditional = taTransactionAdditonal
    End Sub
  End Class

  Private Async Function ProcessTransferAsync(strSourceFile As String, ssSale As MelriniaSale,
                                              tdTaskData As TaskData,
                                              scPcsConnection As SqlConnection,
                                              stPcsTransaction As SqlTransaction) As Task(Of List(Of String))
    Dim lstErrors As New List(Of String)
    Dim lstTransactions As New List(Of DbPcsTransaction)
    Dim lstTransactionAdditionals As New List(Of DbPcsTransactionAdditional)
    Dim intTransactionsChangedCount As Integer = 0
    Dim intTransactionsUnchangedCount As Integer = 0

    ' Get the list of pallet cartons from PCS which are moving
    Dim lstTransactionPairs As List(Of TransactionPair) =
            Await LoadTransactionsListAsync(strSourceFile, lstErrors, ssSale, scPcsConnection, stPcsTransaction)

    If lstTransactionPairs.Count > 0 Then
      For Each tpTransactionPair As TransactionPair In lstTransactionPairs
        Dim blnTransactionChanged As Boolean = False
        Dim blnTranAddChanged As Boolean = False

        ' If marking these cartons as unsold, and the Transaction is currently marked as sold;
        ' mark the Transaction as unsold
        If tdTaskData.MarkUnsold AndAlso tpTransactionPair.Transaction.fldTransactionSold = True Then
          tpTransactionPair.Transaction.fldTransactionSold = False
          If Not lstTransactions.Contains(tpTransactionPair.Transaction) Then
            lstTransactions.Add(tpTransactionPair.Transaction)
          End If
          blnTransactionChanged = True
        End If

        ' If the Transaction isn't currently in the correct location
        If tpTransactionPair.TransactionAdditional.fldPalletLocationID <> tdTaskData.TransferLocationID Then
          ' Update the Transaction
          tpTransactionPair.TransactionAdditional.fldPreviousLocationID = tpTransactionPair.TransactionAdditional.fldPalletLocationID
          tpTransactionPair.TransactionAdditional.fldPalletLocationID = tdTaskData.TransferLocationID
          tpTransactionPair.TransactionAdditional.ModifiedDateTime = DateTime.Now
          If Not lstTransactionAdditionals.Contains(tpTransactionPair.TransactionAdditional) Then
            lstTransactionAdditionals.Add(tpTransactionPair.TransactionAdditional)
          End If
          blnTranAddChanged = True
        End If

        ' Process overrides
        If ModelHandling.ApplyOverrides("T.", tpTransactionPair.Transaction, tdTaskData.Params) Then
          If Not blnTransactionChanged Then
            lstTransactions.Add(tpTransactionPair.Transaction)
          End If
          blnTransactionChanged = True
        End If
        If ModelHandling.ApplyOverrides("TA.", tpTransactionPair.TransactionAdditional, tdTaskData.Params) Then
          If Not lstTransactionAdditionals.Contains(tpTransactionPair.TransactionAdditional) Then
            lstTransactionAdditionals.Add(tpTransactionPair.TransactionAdditional)
          End If
          blnTranAddChanged = True
        End If

        If blnTransactionChanged OrElse blnTranAddChanged Then
          intTransactionsChangedCount += 1
        Else
          intTransactionsUnchangedCount += 1
        End If
      Next
    End If

    ' Save the data
    DbPcsTransaction.Save(lstTransactions, scPcsConnection, stPcsTransaction)
    DbPcsTransactionAdditional.Save(lstTransactionAdditionals, scPcsConnection, stPcsTransaction)

    If lstErrors.Count = 0 Then
      m_plsLogger?.LogInfo($"Successfully imported Melrinia transfer data: ""{strSourceFile}"". " &
                           $"{intTransactionsChangedCount} cartons updated, {intTransactionsUnchangedCount} cartons unchanged.")
    Else
      ' Log any missing cartons
      For Each strError As String In lstErrors
        m_plsLogger?.LogWarning(strError)
      Next

      m_plsLogger?.LogInfo($"Partially imported Melrinia transfer data: ""{strSourceFile}"". " &
                           $"{lstErrors.Count} cartons not found, {intTransactionsChangedCount} cartons updated, {intTransactionsUnchangedCount} cartons unchanged.")
    End If

    Return lstErrors
  End Function

  Private Shared Async Function LoadTransactionsListAsync(strSourceFile As String, lstErrorLog As List(Of String),
                                                          ssSale As MelriniaSale,
                                                          scPcsConnection As SqlConnection,
                                                          Optional stPcsTransaction As SqlTransaction = Nothing) As _
    Task(Of List(Of TransactionPair))
    Dim lstTransactionPairList As New List(Of TransactionPair)

    Dim strErrorMessage As String
    Dim intErrorCount As Integer = 0

    For Each ssspPallet As MelriniaSalePallet In ssSale.Pallets
      For Each strCartonIdentifier As String In ssspPallet.CartonSerials
        Dim tTransaction As DbPcsTransaction = Await _
                DbPcsTransaction.LoadByExternalSerialAsync(strCartonIdentifier, scPcsConnection, stPcsTransaction)
        If tTransaction Is Nothing Then
          strErrorMessage =
            $"File ""{strSourceFile}"", PalletNumber {ssspPallet.PalletNumber}, barcode ""{strCartonIdentifier}"" was not found in PCS transactions (missing carton data?)"
          lstErrorLog.Add(strErrorMessage)
          intErrorCount += 1
        Else
          Dim taTransactionAdditional As DbPcsTransactionAdditional = Await _
                  DbPcsTransactionAdditional.LoadByTransactionIDAsync(tTransaction.fldTransactionID, scPcsConnection,
                                                                      stPcsTransaction)
          If taTransactionAdditional Is Nothing Then
            strErrorMessage =
              $"File ""{strSourceFile}"", PalletNumber {ssspPallet.PalletNumber}, barcode ""{strCartonIdentifier}"" was found but is missing additional data (no TransactionAdditional record)"
            lstErrorLog.Add(strErrorMessage)
            intErrorCount += 1
          Else
            lstTransactionPairList.Add(New TransactionPair(tTransaction, taTransactionAdditional))
          End If
        End If
      Next
    Next

    Return lstTransactionPairList

  End Function

End Class
