' Imports cartons from the TeltaBex web API into the PCS database as carton transactions, run as a
' scheduled task whose parameters are declared by the attributes below. RunTaskAsync downloads the
' cartons produced since the stored last-carton day, or the last 30 days when none is stored, and
' sorts them by production date. When a template PLU is set it syncs new products into PCS and
' SMS, then loads one TaskData with the lookups and parsed parameters that every carton shares.
' Each carton goes through ImportCartonAsync in its own SQL transaction: the product is matched by
' GTIN, an existing transaction is found by product code and barcode, and CreateTransaction or
' UpdateTransaction writes the transaction and its additional row. The returned ImportResult
' values drive the counters, and the stored day moves forward only outside a dry run and only past
' cartons imported before the first failure.
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.TeltaBexLib

Imports System.Linq
Imports System
Imports System.Diagnostics

''' <summary>
''' The T., TDel., TA. and TADel. prefixes described here are read by the
''' ModelHandling.ApplyOverrides calls in CreateTransaction and UpdateTransaction, chosen by whether
''' the carton is being marked sold. PP., PPA. and SP. are not applied in this class; the whole
''' parameter dictionary is handed to the product sync object through its Parameters property.
''' </summary>
<ScheduledTask2Attribute("Import TeltaBex API Cartons", "Imports carton (""Bone Data"") data from TeltaBex." & vbCrLf & vbCrLf &
"Overrides:" & vbCrLf &
"  Any field in Lot or Kill can be overridden by specifying a dotted parameter (case sensitive). Eg:" & vbCrLf &
"  T.fldTransactionExport=True - Overrides the Transaction.fldTransactionExport value for any created cartons." & vbCrLf &
"  TA.fldPalletLocationID=1 - Overrides the TransactionAdditional.fldPalletLocationID value for any created cartons." & vbCrLf &
"  TDel.fldTransactionExport=True - Overrides the Transaction.fldTransactionExport value for any deleted (sold) cartons." & vbCrLf &
"  TADel.fldPalletLocationID=1 - Overrides the TransactionAdditional.fldPalletLocationID value for any deleted (sold) cartons." & vbCrLf &
"  PP.<field> - Overrides a field in Pcs.Product table for any created PCS product records." & vbCrLf &
"  PPA.<field> - Overrides a field in Pcs.ProductAdditional table for any created PCS product additional records." & vbCrLf &
"  SP.<field> - Overrides a field in Sms.Product table for any created SMS product records.", True)>
<ScheduledTask2Param("Task Parameters", "TeltaBexHost", GetType(String), True, "The host name or IP address to connect to.")>
<ScheduledTask2Param("Task Parameters", "TeltaBexPort", GetType(Integer), True, "The port number to connect to.")>
<ScheduledTask2Param("Task Parameters", "TeltaBexApiKey", GetType(String), True, "The API key used to access the API.")>
<ScheduledTask2Param("Task Parameters", "DryRun", GetType(Boolean), False, "When True, the process will run but no changes will be saved and no files will be moved. Defaults to False.")>
<ScheduledTask2Param("Task Parameters", "UseActions", GetType(Boolean), False, "When True, carton actions will be queried. Disable actions for initial sync to prevent timeout. Defaults to True.")>
<ScheduledTask2Param("Import Parameters", "GradeCode", GetType(String), True, "The GradeCode to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "OperatorCode", GetType(Short), True, "The OperatorCode to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "CreateStateID", GetType(Long), True, "The StateID to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "DeleteStateID", GetType(Long), True, "The StateID to use when marking transactions as sold.")>
<ScheduledTask2Param("Import Parameters", "PalletLocationID", GetType(Long), True, "The PalletLocationID to use when creating cartons.")>
<ScheduledTask2Param("Import Parameters", "TransactionNote", GetType(String), True, "The TransactionNote to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "TransactionSupplier", GetType(String), True, "The TransactionSupplier to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "SearchMethod", GetType(ProductSearchMethodEnum), False, "How to find the product in PCS. Must be a value of Code, CustCode, Barcode, AdditionalBarcodes, AllCodes, AllBarcodes or All. Defaults to All.")>
<ScheduledTask2Param("Import Parameters", "DefaultBBO", GetType(Integer), False, "The default BestBeforeOffset to use when a configured BBO value cannot be found for the product/package. Defaults to 60 days.")>
<ScheduledTask2Param("Import Parameters", "ProcessorCode", GetType(String), False, "The processor code to look up for setting the transaction ProcessorID value. Defaults to NULL.")>
<ScheduledTask2Param("Import Parameters", "TransactionPC", GetType(String), True, "The value to use for the TransactionPC field when importing transactions.")>
<ScheduledTask2Param("Import Parameters", "FixedTareWeightEnable", GetType(Boolean), False, "When True, the calculated tare value will be ignored and the FixedTareWeight value will be used instead. Defaults to False.")>
<ScheduledTask2Param("Import Parameters", "FixedTareWeight", GetType(Decimal), False, "When FixedTareWeightEnable is True, this value will be used as the imported tare value. Defaults to 0.")>
<ScheduledTask2Param("Import Parameters", "EnableCartonAvailableSold", GetType(Boolean), False, "When True, the imported/updated carton will be marked as sold and updated with the DeleteStateID/TDel.*/TADel.* values. Defaults to False.")>
<ScheduledTask2Param("Import Parameters", "ProductExternalSyncSource", GetType(String), False, "When set, specifies the external product sync source name to use for imported products as well as to find carton products. Defaults to ""TeltaBex"".")>
<ScheduledTask2Param("Import Parameters", "ProductSyncTemplatePLU", GetType(String), False, "Specifies the product PLU to use as a template for products added from TeltaBex product sync. If not set, or is an empty string, product sync is disabled.")>
<ScheduledTask2Param("Import Parameters", "ProductSyncEmail", GetType(String), False, "List of email addresses, separated by semicolons, to send a list of imported products to. Leave blank to disable email.")>
<ScheduledTask2Param("Import Parameters", "ProductSyncMatchMethod", GetType(ProductSyncMatchMethodEnum), False, "Determines how local products are matched to TeltaBex products, either by GTIN or by PCS.ProductExternalID/JD.ProductID. Defaults to GTIN.")>
<ScheduledTask2Param("Import Parameters", "UpdateExistingExternalProductIDs", GetType(Boolean), False, "When true, ProductExternalSyncID and ProductExternalSyncSource fields in PCS/SMS will be updated. Useful for initial sync, when setting ProductSyncMatchMethod to GTIN. Defaults to False.")>
Public Class TeltaBexCartonImport
    Implements IScheduledTask2

    ''' <summary>
    ''' Config key holding the last production day that was processed. It is written as yyyy/MM/dd
    ''' with no time part and read back with Date.TryParse.
    ''' </summary>
    Private Const TELTABEX_LAST_CARTON_DATE_CONFIG_KEY As String = "PcsServiceTeltaBexLastCartonDate"

    ' =======================================================================
    '   Plugin services
    ' =======================================================================

    Private _logger As IPluginLoggerService
    ''' <summary>
    ''' These services, together with _logger, are filled from the service provider at the start of
    ''' RunTaskAsync, so every other method depends on RunTaskAsync having run first. _logger is
    ''' always used through ?., so a missing logger service only silences output, while _database is
    ''' dereferenced directly.
    ''' </summary>
    Private _config As IPluginConfigService
    Private _emailService As IPluginEmailService
    Private _database As IPluginDatabaseService

    ' =======================================================================
    '   Incremental load date
    ' =======================================================================

    Private Function GetLastCartonDate(pcsConfig As IPluginConfigService) As Date?
        Dim dateInGwh As Date
        ' A missing or unparseable config value gives Nothing, and RunTaskAsync then starts 30
        ' days back from today.
        If Date.TryParse(pcsConfig.PcsConfigValue(TELTABEX_LAST_CARTON_DATE_CONFIG_KEY), dateInGwh) Then
            Return dateInGwh
        Else
            Return Nothing
        End If
    End Function

    Private Sub SetLastCartonDate(pcsConfig As IPluginConfigService, dDate As Date)
        ' Only the day is kept; any time of day on the carton's ProducedDate is dropped before
        ' storing.
        pcsConfig.PcsConfigValue(TELTABEX_LAST_CARTON_DATE_CONFIG_KEY) = dDate.Date.ToString("yyyy/MM/dd")
    End Sub

    ' =======================================================================
    '   Task result counters
    ' =======================================================================

    Private Class TaskResult
        Public Property TotalCartons As Integer
        Public Property AddedCartonCount As Integer
        Public Property UpdatedCartonCount As Integer
        Public Property ExistingSoldCartonCount As Integer
        Public Property NewSoldCartonCount As Integer
        Public Property FailedCartonCount As Integer
        Public ReadOnly Property Errors As New List(Of String)
    End Class

    ' =======================================================================
    '   Task level data
    ' =======================================================================

    Private Class TaskData
        ''' <summary>
        ''' Holds what every carton import shares: product lookups, a cache of TransactionPC rows
        ''' keyed by their code, the raw parameter dictionary used for overrides, and the parsed
        ''' parameter values. It is built only through LoadAsync. RunTaskAsync builds it again after
        ''' a carton throws, because by then the PC cache can hold rows whose inserts or activations
        ''' were rolled back.
        ''' </summary>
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
        ''' <summary>
        ''' The initializer value is always replaced by the constructor, which falls back to 60
        ''' itself when DefaultBBO is not given.
        ''' </summary>
        Public ReadOnly Property DefaultBestBeforeOffset As Integer = 60   ' Days
        Public ReadOnly Property ProcessorID As Long?
        Public ReadOnly Property TransactionPC As String

        Public ReadOnly Property FixedTareWeightEnable As Boolean
        Public ReadOnly Property FixedTareWeight As Decimal

        Public ReadOnly Property EnableCartonAvailableSold As Boolean

        ''' <summary>
        ''' Private, so callers go through LoadAsync, which does the database reads; this
        ''' constructor only parses parameters. Optional settings take their defaults here:
        ''' DefaultBBO 60 days, FixedTareWeightEnable False, FixedTareWeight 0 and
        ''' EnableCartonAvailableSold False.
        ''' </summary>
        Private Sub New(
            plProductLookups As ProductLookups,
            dicTransactionPCs As Dictionary(Of String, DbPcsTransactionPC),
            dicParameters As Dictionary(Of String, String),
            lngProcessorID As Long?
        )
            Me.ProductLookups = plProductLookups
            Me.TransactionPCs = dicTransactionPCs
            Me.Params = dicParameters

            Me.GradeCode = GetParamString(dicParameters, "GradeCode")
            Me.OperatorCode = GetParamShort(dicParameters, "OperatorCode")
            Me.CreateStateID = GetParamLong(dicParameters, "CreateStateID")
            Me.DeleteStateID = GetParamLong(dicParameters, "DeleteStateID")
            Me.PalletLocationID = GetParamLong(dicParameters, "PalletLocationID")
            Me.TransactionNote = GetParamString(dicParameters, "TransactionNote")
            Me.TransactionSupplier = GetParamString(dicParameters, "TransactionSupplier")
            Me.DefaultBestBeforeOffset = GetParamInt(dicParameters, "DefaultBBO", 60)
            Me.ProcessorID = lngProcessorID
            Me.TransactionPC = GetParamString(dicParameters, "TransactionPC")

            Me.FixedTareWeightEnable = GetParamBool(dicParameters, "FixedTareWeightEnable", False)
            Me.FixedTareWeight = GetParamDecimal(dicParameters, "FixedTareWeight", 0@)
            Me.EnableCartonAvailableSold = GetParamBool(dicParameters, "EnableCartonAvailableSold", False)
        End Sub

        ''' <summary>
        ''' Makes sure a TransactionPC row exists and is active before a transaction that references
        ''' the code is saved. The write goes through the caller's SQL transaction, so it is
        ''' committed or rolled back together with that carton.
        ''' </summary>
        Public Async Function EnsureTransactionPCAvailableAsync(
            strTransactionPC As String,
            plsLogger As IPluginLoggerService,
            blnDryRun As Boolean,
            scPcsConnection As SqlConnection,
            stPcsTransaction As SqlTransaction
        ) As Task
            Dim tpTransactionPC As DbPcsTransactionPC = Nothing
            ' The cached object is changed in place, so later cartons in the run see it as already
            ' active and do not save it again.
            If Me.TransactionPCs.TryGetValue(strTransactionPC, tpTransactionPC) Then
                If Not tpTransactionPC.fldTransactionPCActive Then
                    ' PC is disabled; activate it
                    plsLogger?.LogInfo($"TransactionPC record for ""{strTransactionPC}"" is not active; activating it...")
                    tpTransactionPC.fldTransactionPCActive = True
                    Await tpTransactionPC.SaveAsync(scPcsConnection, stPcsTransaction)
                End If
            Else
                ' PC doesn't exist; add it
                plsLogger?.LogInfo($"TransactionPC record for ""{strTransactionPC}"" does not exist; adding it...")
                ' A code that is missing from the cache gets a new row whose display name is the
                ' code itself, active, with order-picking adjustment off.
                tpTransactionPC = New DbPcsTransactionPC With {
                    .fldTransactionPC = strTransactionPC,
                    .fldTransactionPCName = strTransactionPC,
                    .fldTransactionPCActive = True,
                    .TransactionPCOrderPickingAdjustLevel = False
                }
                Await tpTransactionPC.SaveAsync(scPcsConnection, stPcsTransaction)
                ' In a dry run the new row is not cached, so each later carton using the same code
                ' inserts it again inside its own transaction, which is rolled back with that
                ' carton.
                If Not blnDryRun Then
                    Me.TransactionPCs.Add(strTransactionPC, tpTransactionPC)
                End If
            End If
        End Function

        ''' <summary>
        ''' Loads the product lookups, every TransactionPC row and the optional processor, then
        ''' parses the parameters. RunTaskAsync calls it without a transaction, after the product
        ''' sync has been committed, so newly synced products are already in the lookups.
        ''' </summary>
        Public Shared Async Function LoadAsync(
            dicParameters As Dictionary(Of String, String),
            productSyncExternalSource As String,
            scPcsConnection As SqlConnection,
            Optional stPcsTransaction As SqlTransaction = Nothing
        ) As Task(Of TaskData)
            ' SearchMethod defaults to All. The external sync source name is passed through so
            ' that carton products can be found by that source.
            Dim plProductLookups = Await ProductLookups.LoadAsync(GetParamEnum(Of ProductSearchMethodEnum)(dicParameters, "SearchMethod", ProductSearchMethodEnum.All), productSyncExternalSource, scPcsConnection, stPcsTransaction)
            Dim lsPCs = Await DbPcsTransactionPC.LoadAllAsync(scPcsConnection, stPcsTransaction)
            ' ToDictionary throws if two PC rows share the same fldTransactionPC, so the task data
            ' cannot load with duplicate codes in the table.
            Dim dicPCs As Dictionary(Of String, DbPcsTransactionPC) = lsPCs.ToDictionary(Function(tp) tp.fldTransactionPC)

            Dim strProcessorCode As String = GetParamString(dicParameters, "ProcessorCode", Nothing)
            Dim lngProcessorID As Long? = Nothing
            ' ProcessorCode is optional: when it is blank, ProcessorID stays Nothing, but a code
            ' that is given and not found stops the load with an ApplicationException instead of
            ' importing cartons without a processor.
            If Not String.IsNullOrEmpty(strProcessorCode) Then
                Dim prProcessor As DbPcsProcessor = Await DbPcsProcessor.LoadByCodeAsync(strProcessorCode, scPcsConnection, stPcsTransaction)
                lngProcessorID = prProcessor?.fldProcessorID
                If Not lngProcessorID.HasValue Then
                    Throw New ApplicationException($"Processor code ""{strProcessorCode}"" was not found in the PCS database (from task parameters)")
                End If
            End If

            Return New TaskData(plProductLookups, dicPCs, dicParameters, lngProcessorID)
        End Function

    End Class

    ' =======================================================================
    '   Carton import result
    ' =======================================================================

    Private Class ImportResult

        ''' <summary>
        ''' The factories below give these combinations: no action (success only), created, updated,
        ''' sold new (Sold without Updated), sold existing (Updated and Sold), and error (Success
        ''' False with a message). RunTaskAsync maps each combination to exactly one counter.
        ''' </summary>
        Public ReadOnly Property Success As Boolean

        Public ReadOnly Property Created As Boolean
        Public ReadOnly Property Updated As Boolean
        Public ReadOnly Property Sold As Boolean

        Public ReadOnly Property ErrorMessage As String

        Private Sub New(
        blnSuccess As Boolean,
        blnCreated As Boolean,
        blnUpdated As Boolean,
        blnSold As Boolean,
        strErrorMessage As String
    )
            Me.Success = blnSuccess
            Me.Created = blnCreated
            Me.Updated = blnUpdated
            Me.Sold = blnSold
            Me.ErrorMessage = strErrorMessage
        End Sub

        Public Shared Function MakeNoAction() As ImportResult
            Return New ImportResult(True, False, False, False, Nothing)
        End Function

        Public Shared Function MakeCreated() As ImportResult
            Return New ImportResult(True, True, False, False, Nothing)
        End Function

        Public Shared Function MakeUpdated() As ImportResult
            Return New ImportResult(True, False, True, False, Nothing)
        End Function

        Public Shared Function MakeSoldNew() As ImportResult
            Return New ImportResult(True, False, False, True, Nothing)
        End Function

        Public Shared Function MakeSoldExisting() As ImportResult
            Return New ImportResult(True, False, True, True, Nothing)
        End Function

        Public Shared Function MakeError(strErrorMessage As String) As ImportResult
            Return New ImportResult(False, False, False, False, strErrorMessage)
        End Function

    End Class

    ' =======================================================================
    '   Updating a carton from a JD carton
    ' =======================================================================

    Private Async Function UpdateTransaction(
        tTransaction As DbPcsTransaction,
        jcCarton As JDCarton,
        tdData As TaskData,
        blnDryRun As Boolean,
        scPcsConnection As SqlConnection,
        stPcsTransaction As SqlTransaction
    ) As Task(Of Boolean)
        ' Rewrites an existing transaction and its additional row from the carton and returns True
        ' when either had changes. The sold rule is the same as in CreateTransaction: sold only
        ' when EnableCartonAvailableSold is on and the carton is not available or is deleted. A
        ' Nothing IsAvailable counts as not available, so with the option on, a carton with no
        ' availability flag is marked sold.
        Dim blnIsDirty As Boolean = False

        ' Always ensure these carton fields / flags are set correctly

        Dim blnMarkSold As Boolean = (tdData.EnableCartonAvailableSold AndAlso
            (Not jcCarton.IsAvailable.GetValueOrDefault() OrElse jcCarton.IsDeleted.GetValueOrDefault()))

        ' ProducedDate.Value throws for a carton without a production date. The loop in
        ' RunTaskAsync catches that and counts the carton as failed, and such cartons sort last.
        tTransaction.fldTransactionDateTime = jcCarton.ProducedDate.Value.Date
        tTransaction.fldTransactionPieces = jcCarton.AusmeatPieces

        tTransaction.fldTransactionNetWeight = jcCarton.NominalWeight.GetValueOrDefault()
        ' Same sold rule as CreateTransaction, re-evaluated on every import. A carton can move
        ' back from sold to the create state when TeltaBex reports it available again.
        tTransaction.fldTransactionStateID = If(
            blnMarkSold, tdData.DeleteStateID, tdData.CreateStateID
        )
        tTransaction.fldTransactionSold = blnMarkSold

        tTransaction.fldTransactionPC = tdData.TransactionPC

        ' Calculate tare weight if needed and set other weight values
        tTransaction.fldTransactionTareWeight = If(
            tdData.FixedTareWeightEnable,
            tdData.FixedTareWeight,
            (If(jcCarton.GrossWeight, jcCarton.NominalWeight).GetValueOrDefault() - jcCarton.NominalWeight.GetValueOrDefault())
        )
        ' The barcode is the external serial that FindTransaction matched on, so writing it again
        ' leaves the match key unchanged.
        tTransaction.fldExternalSerial = jcCarton.Barcode
        tTransaction.fldTransactionActualWeight = jcCarton.NominalWeight.GetValueOrDefault()
        ' Overwrites any processor already on the transaction, including with Nothing when no
        ' ProcessorCode is configured.
        tTransaction.ProcessorID = tdData.ProcessorID

        ' Apply any per-import transaction overrides
        If blnMarkSold Then
            ' Apply any carton sold overrides
            ModelHandling.ApplyOverrides("TDel.", tTransaction, tdData.Params)
        Else
            ' Apply any carton created/updated overrides
            ModelHandling.ApplyOverrides("T.", tTransaction, tdData.Params)
        End If

        ' Ensure the transaction PC is available, if set
        If tTransaction.fldTransactionPC IsNot Nothing Then
            ' Checked after the overrides, so a T.fldTransactionPC or TDel.fldTransactionPC
            ' override decides which PC row is created or activated.
            Await tdData.EnsureTransactionPCAvailableAsync(tTransaction.fldTransactionPC, Me._logger, blnDryRun, scPcsConnection, stPcsTransaction)
        End If

        ' The transaction's IsDirty is read before SaveAsync, so the result reflects the field
        ' changes made above.
        blnIsDirty = blnIsDirty Or tTransaction.IsDirty
        Await tTransaction.SaveAsync(scPcsConnection, stPcsTransaction)

        ' Now load or create the carton TA for this transaction
        Dim taTA As DbPcsTransactionAdditional = Await DbPcsTransactionAdditional.LoadByTransactionIDAsync(tTransaction.fldTransactionID, scPcsConnection, stPcsTransaction)
        ' A transaction without an additional row gets one, with the same location and kill date
        ' as a newly created carton.
        If taTA Is Nothing Then
            ' No TA found; add one
            taTA = New DbPcsTransactionAdditional()
            taTA.fldTransactionID = tTransaction.fldTransactionID
            ' A Nothing SlaughterDate leaves the kill date empty; otherwise only its date part is
            ' kept.
            taTA.CreatedDateTime = DateTime.Now
            taTA.ModifiedDateTime = DateTime.Now
            taTA.TransactionKillDate = jcCarton.SlaughterDate?.Date
            taTA.fldPalletLocationID = tdData.PalletLocationID
        Else
            ' Existing carton; update it

            If Not Object.Equals(taTA.fldPalletLocationID, tdData.PalletLocationID) Then
                ' The previous location is recorded only when the location actually changes. For
                ' example, a carton at location 3 with PalletLocationID 1 ends with previous 3 and
                ' current 1, while a later run with the same setting leaves previous at 3.
                taTA.fldPreviousLocationID = taTA.fldPalletLocationID
                taTA.fldPalletLocationID = tdData.PalletLocationID
            End If

            ' The kill date is refreshed on every import, so a slaughter date that the API later
            ' corrects replaces the stored one.
            taTA.TransactionKillDate = jcCarton.SlaughterDate?.Date
        End If

        ' Apply any per-import TA overrides
        If blnMarkSold Then
            ' Apply any carton sold overrides
            ModelHandling.ApplyOverrides("TADel.", taTA, tdData.Params)
        Else
            ' Apply any carton created/updated overrides
            ModelHandling.ApplyOverrides("TA.", taTA, tdData.Params)
        End If

        ' ModifiedDateTime is stamped only when something changed, so an unchanged carton keeps
        ' its old timestamp and ImportCartonAsync reports it as no action.
        blnIsDirty = blnIsDirty Or taTA.IsDirty
        If blnIsDirty Then
            taTA.ModifiedDateTime = DateTime.Now
        End If
        Await taTA.SaveAsync(scPcsConnection, stPcsTransaction)

        ' True when either the transaction or the additional row had changes before saving;
        ' ImportCartonAsync uses it to choose between updated, sold existing and no action.
        Return blnIsDirty
    End Function

    ' =======================================================================
    '   Importing a carton from JD data
    ' =======================================================================

    Public Async Function RunTaskAsync(
        dTriggerTimestamp As Date,
        dicParameters As Dictionary(Of String, String),
        pspServiceProvider As IPluginServiceProvider
    ) As Task Implements IScheduledTask2.RunTaskAsync

        ' Record external services used by the import (typically some sort of logging)

        Me._logger = pspServiceProvider.GetService(Of IPluginLoggerService)()
        ' Services are resolved once per run and kept in fields for the helper methods.
        Me._config = pspServiceProvider.GetService(Of IPluginConfigService)()
        Me._emailService = pspServiceProvider.GetService(Of IPluginEmailService)()
        Me._database = pspServiceProvider.GetService(Of IPluginDatabaseService)()

        ' Defaults to "TeltaBex". The same name tags synced products and is used to find carton
        ' products.
        Dim productSyncExternalSource As String = GetParamString(dicParameters, "ProductExternalSyncSource", "TeltaBex")

        ' Get import parameters

        Dim strTeltaBexHost As String = GetParamString(dicParameters, "TeltaBexHost")
        ' Host, port and API key are required by the task parameters and go straight to the web
        ' service client.
        Dim intTeltaBexPort As Integer = GetParamInt(dicParameters, "TeltaBexPort")
        Dim strTeltaBexApiKey As String = GetParamString(dicParameters, "TeltaBexApiKey")

        ' A dry run still executes every write, but inside transactions that are rolled back, and
        ' the last-carton day is not stored.
        Dim blnDryRun As Boolean = GetParamBool(dicParameters, "DryRun", False)

        ' UseActions defaults to True here as well, and is passed through to the carton query.
        Dim blnUseActions As Boolean = GetParamBool(dicParameters, "UseActions", True)

        ' Product sync stuff
        ' If strProductSyncTemplatePLU is null/blank, disable product sync

        Dim strProductSyncTemplatePLU As String = GetParamString(dicParameters, "ProductSyncTemplatePLU", Nothing)
        ' ProductSyncEmail is only used when product sync runs; a blank value is passed through as
        ' Nothing.
        Dim strProductSyncEmail As String = GetParamString(dicParameters, "ProductSyncEmail", Nothing)
        ' The match method defaults to GTIN, matching the attribute description.
        Dim psmeProductSyncMatchMethod As ProductSyncMatchMethodEnum = GetParamEnum(Of ProductSyncMatchMethodEnum)(dicParameters, "ProductSyncMatchMethod", ProductSyncMatchMethodEnum.GTIN)
        Dim blnUpdateExistingExternalProductIDs As Boolean = GetParamBool(dicParameters, "UpdateExistingExternalProductIDs", False)

        ' Create the webservice client

        Dim jsWebSvc As New TeltaBexWebService(strTeltaBexHost, intTeltaBexPort, strTeltaBexApiKey)

        ' ' Record configuration values from the environment

        Dim strPcsConnectionString As String = Me._database.PcsConnectionString
        ' The SMS connection string is only used when product sync is enabled.
        Dim strSmsConnectionString As String = Me._database.SmsConnectionString

        ' Load only the cartons produced since the last import

        Dim dtLastCartonDate As Date? = Me.GetLastCartonDate(Me._config)
        ' With no stored day, the query starts 30 days before today.
        If Not dtLastCartonDate.HasValue Then
            dtLastCartonDate = Date.Now.Date.AddDays(-30)
        End If
        ' The candidate next start day begins at the query start, so a run where every carton
        ' fails or has no date stores the same day again.
        Dim dtCurrentDate As Date = dtLastCartonDate.Value

        Me._logger?.LogDebug("Downloading production data...")
        ' Cartons are requested from the start day through today, so cartons produced on the start
        ' day itself are included again.
        Dim ccCartons As List(Of JDCarton) = Await jsWebSvc.QueryCartonsAsync(dtLastCartonDate.Value, Date.Now.Date, blnUseActions, Nothing, Nothing)

        ' Sort JD cartons by ProducedDate
        ccCartons.Sort(
            Function(l, r)
                ' Cartons with a ProducedDate come first, in ascending date order, and cartons
                ' without one go to the end and compare equal to each other. For example, dates 5,
                ' none and 3 sort to 3, 5, none, so an undated carton fails after all dated ones
                ' and cannot stop the stored day from advancing.
                If Not l.ProducedDate.HasValue
                    If Not r.ProducedDate.HasValue
                        Return 0
                    End If
                End If
                If l.ProducedDate.HasValue
                    If Not r.ProducedDate.HasValue
                        Return -1
                    End If
                End If
                If Not l.ProducedDate.HasValue
                    If r.ProducedDate.HasValue
                        Return 1
                    End If
                End If
                Return l.ProducedDate.Value.CompareTo(r.ProducedDate.Value)
            End Function)


        ' Stop here if nothing to do
        If ccCartons.Count <= 0 Then Return

        ' Local counters start at zero and are reported together once the loop finishes.
        Dim intAddedCartonCount As Integer
        Dim intNewSoldCartonCount As Integer
        Dim intExistingSoldCartonCount As Integer
        Dim intUpdatedCartonCount As Integer
        Dim intUnchangedCartonCount As Integer
        Dim intFailedCartonCount As Integer

        ' One PCS connection is shared by the whole run, and every carton gets its own
        ' SqlTransaction on it, so a failure undoes only that carton.
        Using scPcsConnection As New SqlConnection(strPcsConnectionString)
            Await scPcsConnection.OpenAsync()

            ' Get the product specs

            Me._logger?.LogDebug("Downloading product specs...")
            ' Product specs are downloaded once per run. The lookup tolerates duplicate
            ' ProductIDs; ImportCartonAsync takes the first one.
            Dim pProductSpecs As List(Of JDProduct) = Await jsWebSvc.QueryProdSpecsAsync(Nothing, Nothing)
            Dim jdproducts As ILookup(Of String, JDProduct) = pProductSpecs.ToLookup(Function(x) x.ProductID)

            ' If ProductSyncTemplatePLU is set, sync any new products from TeltaBex
            If Not String.IsNullOrEmpty(strProductSyncTemplatePLU) Then
                ' Product sync runs before TaskData is loaded, so products it commits are visible
                ' to the carton lookups. In a dry run they are rolled back, and cartons for those
                ' products then fail to match.
                Me._logger?.LogInfo("Checking for any new products from TeltaBex...")

                Using scSmsConnection As New SqlConnection(strSmsConnectionString)
                    ' PCS and SMS get separate transactions that are committed or rolled back
                    ' together after the sync returns. An exception during the sync leaves both
                    ' uncommitted, and disposing them rolls them back.
                    Await scSmsConnection.OpenAsync()

                    ' Begin transactions on Pcs and Sms databases
                    Using stPcsTransaction As SqlTransaction = scPcsConnection.BeginTransaction(),
                    stSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction()

                        Dim pcsProductSync As New TeltaBexProductSync() With {
                            .IntegrationSystemProductSource = productSyncExternalSource,
                            .TemplatePlu = strProductSyncTemplatePLU,
                            .Parameters = dicParameters,
                            .EmailService = Me._emailService,
                            .LoggingService = Me._logger,
                            .NotificationEmails = strProductSyncEmail,
                            .LogBadProducts = False,
                            .ProductSyncMatchMethod = psmeProductSyncMatchMethod,
                            .UpdateExistingExternalProductIDs = blnUpdateExistingExternalProductIDs
                    }
                        Await pcsProductSync.SyncTeltaBexProductsAsync(pProductSpecs, scPcsConnection, scSmsConnection, stPcsTransaction, stSmsTransaction)

                        If blnDryRun Then
                            stPcsTransaction.Rollback()
                            stSmsTransaction.Rollback()
                        Else
                            stPcsTransaction.Commit()
                            stSmsTransaction.Commit()
                        End If
                    End Using

                    scSmsConnection.Close()
                End Using
            End If

            ' Load all product lookups
            Me._logger?.LogDebug("Loading lookups...")
            ' Loaded without a transaction because no transaction is open on the connection at
            ' this point.
            Dim tdTaskData As TaskData = Await TaskData.LoadAsync(dicParameters, productSyncExternalSource, scPcsConnection)

            ' ===========================================================
            '   For each JD carton
            ' ===========================================================

            Me._logger?.LogInfo($"Attempting to import {ccCartons.Count} cartons")
            ' Set by the Catch block so that the next carton starts from freshly loaded task data.
            Dim blnReloadTaskData As Boolean = False
            For Each cartonFile In ccCartons
                Try
                    ' A carton that threw was rolled back, so TransactionPC rows it added or
                    ' activated may not exist; the task data is loaded again, as at the start.
                    If blnReloadTaskData Then
                        ' Cleared before the reload, so if the reload itself throws, the Catch
                        ' sets it again and the next carton retries.
                        blnReloadTaskData = False
                        tdTaskData = Await TaskData.LoadAsync(dicParameters, productSyncExternalSource, scPcsConnection)
                    End If
                    Me._logger?.LogDebug($"Importing TeltaBex carton ID  {cartonFile.CartonID}")

                    ' (Re)start a transaction for the import
                    Using stPcsTransaction As SqlTransaction = scPcsConnection.BeginTransaction()

                        ' An error result from ImportCartonAsync is returned before anything is
                        ' written, so the task data does not need reloading for it; only
                        ' exceptions set the reload flag.
                        Dim jciResult As ImportResult = Await Me.ImportCartonAsync(
                            cartonFile, jdproducts, tdTaskData, blnDryRun, scPcsConnection, stPcsTransaction
                        )

                        ' Created wins first, then sold without Updated, then sold with Updated,
                        ' then plain Updated; anything else, for example no action, counts as
                        ' unchanged.
                        If jciResult.Success Then
                            If jciResult.Created Then
                                intAddedCartonCount += 1
                            ElseIf (Not jciResult.Updated) AndAlso jciResult.Sold Then
                                intNewSoldCartonCount += 1
                            ElseIf jciResult.Updated AndAlso jciResult.Sold Then
                                intExistingSoldCartonCount += 1
                            ElseIf jciResult.Updated Then
                                intUpdatedCartonCount += 1
                            Else
                                intUnchangedCartonCount += 1
                            End If
                            ' Record new last carton date
                            If cartonFile.ProducedDate IsNot Nothing Then
                                ' dtCurrentDate starts at the last saved date and only moves
                                ' forward, with cartons imported before any carton of this run
                                ' failed, so the stored date never passes a failed carton.
                                If intFailedCartonCount = 0 AndAlso cartonFile.ProducedDate.Value > dtCurrentDate Then
                                    ' For example, cartons produced on days 3, 4 and 5 where day 4
                                    ' fails: the day stays at 3, and the next run downloads from
                                    ' day 3 and finds day 3's cartons again as existing
                                    ' transactions.
                                    dtCurrentDate = cartonFile.ProducedDate.Value
                                End If
                            End If
                        Else
                            ' A failed result does not throw, so the task data is kept and the
                            ' loop continues with the next carton.
                            intFailedCartonCount += 1
                            Me._logger?.LogWarning($"Failed to import TeltaBex carton ID {cartonFile.CartonID}: {jciResult.ErrorMessage}")
                        End If

                        ' A successful import is committed only outside a dry run; a failed result
                        ' is rolled back, although its error paths have written nothing.
                        If blnDryRun OrElse (Not jciResult.Success) Then
                            stPcsTransaction.Rollback()
                        Else
                            stPcsTransaction.Commit()
                        End If
                    End Using

                Catch ex As Exception
                    ' An exception inside the Using disposes the uncommitted SqlTransaction, which
                    ' rolls back that carton's writes, including any PC rows it added or
                    ' activated.
                    intFailedCartonCount += 1
                    blnReloadTaskData = True
                    Me._logger?.LogError($"An error ocurred importing TeltaBex carton ID {cartonFile.CartonID}.", ex)
                End Try
            Next

            ' Closed explicitly before the counts are logged; the Using would close it as well.
            scPcsConnection.Close()
        End Using

        ' Show result counts
        If ccCartons.Count > 0 Then
            ' The unchanged count is included here so that the counts add up to the number of
            ' cartons downloaded.
            Me._logger?.LogInfo($"Imported TeltaBex cartons: {intAddedCartonCount} new, {intUpdatedCartonCount} updated, {intExistingSoldCartonCount} existing sold, {intNewSoldCartonCount} new sold, {intUnchangedCartonCount} unchanged, {intFailedCartonCount} failed")

            ' Only the day is stored, and the next run queries from that day, so cartons
            ' produced on it are downloaded again. FindTransaction finds them by product code
            ' and barcode, and they go through UpdateTransaction instead of CreateTransaction.
            ' A failed carton is downloaded again by the next run.
            If Not blnDryRun Then
                ' ' Update the last modified records dates
                Me.SetLastCartonDate(Me._config, dtCurrentDate)
            Else
                ' Neither the carton writes nor the last-carton day are kept in a dry run.
                Me._logger?.LogInfo("All imports discarded due to dry run settings")
            End If
        End If

    End Function

    ' =======================================================================
    '   Importing a JD carton to a PCS/SMS transaction
    ' =======================================================================

    Private Async Function ImportCartonAsync(
        jcCarton As JDCarton,
        lProducts As ILookup(Of String, JDProduct),
        tdData As TaskData,
        blnDryRun As Boolean,
        scPcsConnection As SqlConnection,
        stPcsTransaction As SqlTransaction
    ) As Task(Of ImportResult)

        ' Find the TeltaBex product by product ID
        Dim jpProduct As JDProduct = lProducts(jcCarton.ProductID).FirstOrDefault()
        If jpProduct Is Nothing Then
            ' Three checks guard the GTIN slicing below. A ProductID missing from the lookup gives
            ' an empty sequence, so FirstOrDefault returns Nothing. A GTIN that is null or empty,
            ' or shorter than 14 characters, is rejected. Each rule returns an error result before
            ' any database write.
            Return ImportResult.MakeError($"TeltaBex product ID ""{jcCarton.ProductID}"" was not found in the TeltaBex product download")
        ElseIf String.IsNullOrEmpty(jpProduct.GTIN) Then
            Return ImportResult.MakeError($"TeltaBex product ID ""{jcCarton.ProductID}"" has a null GTIN")
        ElseIf jpProduct.GTIN.Length < 14 Then
            Return ImportResult.MakeError($"TeltaBex product ID ""{jcCarton.ProductID}"" has a GTIN < 14 digits long")
        End If

        ' Get the PCS product from the JD product GTIN
        Dim pProduct As DbPcsProduct = tdData.ProductLookups.ProductByBarcode(CLng(jpProduct.GTIN.Substring(1, 12))).FirstOrDefault
        If pProduct Is Nothing Then
            ' The message carries the downloaded product details so the missing PCS product can be
            ' identified and set up.
            Return ImportResult.MakeError($"PCS product barcode ""{jpProduct.GTIN.Substring(1, 12)}"" was not found on this server. JDProductID={jpProduct.ProductID}, JDProductName=""{jpProduct.ProductName}"", JDFullDescription=""{jpProduct.FullDescription}"", JDGTIN=""{jpProduct.GTIN}"", JDHalalStatus=""{jpProduct.HalalStatus}"", JDExpiryMethod=""{jpProduct.ExpiryMethod}"", JDExpiryValue={jpProduct.ExpiryValue}")
        End If

        ' Find any existing transaction with the sent external serial & product ID
        Dim tTransaction As DbPcsTransaction = Await Me.FindTransaction(jcCarton, pProduct, scPcsConnection, stPcsTransaction)
        ' No match on product code plus barcode means a new transaction. The result depends on the
        ' sold flag as saved, after any overrides were applied.
        If tTransaction Is Nothing Then

            ' Transaction was not found; need to create it
            tTransaction = Await Me.CreateTransaction(jcCarton, pProduct, tdData, blnDryRun, scPcsConnection, stPcsTransaction)
            If tTransaction.fldTransactionSold Then
                Me._logger?.LogDebug($"Imported carton with TransactionID {tTransaction.fldTransactionID} as a sold carton")
                Return ImportResult.MakeSoldNew()
            Else
                Me._logger?.LogDebug($"Imported carton with TransactionID {tTransaction.fldTransactionID} as a new carton")
                Return ImportResult.MakeCreated()
            End If

        Else

            ' Transaction was found; update it
            Dim blnIsDirty As Boolean = Await Me.UpdateTransaction(tTransaction, jcCarton, tdData, blnDryRun, scPcsConnection, stPcsTransaction)
            ' The sold flag is read after UpdateTransaction has applied the sold rule and
            ' overrides, so a carton that became available again reports as updated.
            If blnIsDirty Then
                If Not tTransaction.fldTransactionSold.GetValueOrDefault() Then
                    Me._logger?.LogDebug($"Updated carton with TransactionID {tTransaction.fldTransactionID} (ProductID=""{jcCarton.ProductID}"", CartonID={jcCarton.CartonID})")
                    Return ImportResult.MakeUpdated()
                Else
                    Me._logger?.LogDebug($"Sold carton with TransactionID {tTransaction.fldTransactionID} (ProductID=""{jcCarton.ProductID}"", CartonID={jcCarton.CartonID})")
                    Return ImportResult.MakeSoldExisting()
                End If
            Else
                ' Nothing changed, but the saves still ran inside the transaction and are
                ' committed with it.
                Return ImportResult.MakeNoAction()
            End If

        End If

    End Function

    ' =======================================================================
    '   Look for existing transaction to update
    ' =======================================================================

    Private Async Function FindTransaction(
        jcCarton As JDCarton,
        pProduct As DbPcsProduct,
        scPcsConnection As SqlConnection,
        stPcsTransaction As SqlTransaction
    ) As Task(Of DbPcsTransaction)

        ' Query the transaction joined with the product barcode and external serial
        ' Including any cartons that have been marked as sold
        Dim tTransaction As DbPcsTransaction = Await DbPcsTransaction.LoadByProductCodeExternalSerialAsync(pProduct.fldProductCode, jcCarton.Barcode, scPcsConnection, stPcsTransaction)
        Return tTransaction

    End Function

    ' =======================================================================
    '   Create a new transaction
    ' =======================================================================

    Private Async Function CreateTransaction(
        jcCarton As JDCarton,
        pProduct As DbPcsProduct,
        tdData As TaskData,
        blnDryRun As Boolean,
        scPcsConnection As SqlConnection,
        stPcsTransaction As SqlTransaction
    ) As Task(Of DbPcsTransaction)
        ' Same sold rule as UpdateTransaction: with EnableCartonAvailableSold on, a carton that is
        ' not available, has no availability flag, or is deleted is created sold with
        ' DeleteStateID. The initializer below fixes package VAC, fresh, carton and no price. Tare
        ' is gross minus nominal unless a fixed tare is enabled; for example, gross 25.4 and
        ' nominal 25.0 give 0.4, and a missing gross weight falls back to nominal, giving 0.
        Dim blnMarkSold As Boolean = (tdData.EnableCartonAvailableSold AndAlso
            (Not jcCarton.IsAvailable.GetValueOrDefault() OrElse jcCarton.IsDeleted.GetValueOrDefault()))

        ' Load the transaction and additional row
        Dim tTransaction As New DbPcsTransaction With {
            .fldProductCode = pProduct.fldProductCode,
            .fldGradeCode = tdData.GradeCode,
            .fldTransactionFresh = True,
            .fldPackageCode = "VAC",
            .fldTransactionDateTime = jcCarton.ProducedDate.Value.Date,
            .fldTransactionExpiryOffset = 0,
            .fldTransactionPieces = jcCarton.AusmeatPieces,
            .fldTransactionNetWeight = jcCarton.NominalWeight.GetValueOrDefault(),
            .fldTransactionExport = False,
            .fldOperatorCode = tdData.OperatorCode,
            .fldTransactionCarton = True,
            .fldProductEAN = pProduct.fldProductEANBarcode,
            .fldTransactionStateID = If(blnMarkSold, tdData.DeleteStateID, tdData.CreateStateID),
            .fldTransactionSold = blnMarkSold,
            .fldTransactionPC = tdData.TransactionPC,
            .fldBatchID = 0,
            .fldTrasnactionMark = False,
            .fldTrasnactionNote = tdData.TransactionNote,
            .fldTransactionSupplier = tdData.TransactionSupplier,
            .fldTransactionTareWeight = If(tdData.FixedTareWeightEnable, tdData.FixedTareWeight, (If(jcCarton.GrossWeight, jcCarton.NominalWeight).GetValueOrDefault() - jcCarton.NominalWeight.GetValueOrDefault())),
            .fldTransactionCustomer = String.Empty,
            .fldTransactionPrice = 0@,
            .fldExternalSerial = jcCarton.Barcode,
            .fldIsProcessed = False,
            .fldTransactionActualWeight = jcCarton.NominalWeight.GetValueOrDefault(),
            .fldTransactionSubOp = False,
            .NonTraceableNote = Nothing,
            .StockQty = 0@,
            .StockConsumed = 0@,
            .fldTransactionOrderID = Nothing,
            .fldKillNumber = Nothing,
            .ProcessorID = tdData.ProcessorID
        }

        ' Overrides are applied before the best-before lookup, so overriding the product code,
        ' fresh flag or package code changes which offset is found.
        If blnMarkSold Then
            ' Apply any carton sold overrides
            ModelHandling.ApplyOverrides("TDel.", tTransaction, tdData.Params)
        Else
            ' Apply any carton created/updated overrides
            ModelHandling.ApplyOverrides("T.", tTransaction, tdData.Params)
        End If

        ' The offset is looked up by product code, fresh flag and package code.
        Dim intBBO As Integer? = tdData.ProductLookups.GetBestBeforeOffset(tTransaction.fldProductCode, tTransaction.fldTransactionFresh, tTransaction.fldPackageCode)
        ' Falls back to DefaultBBO, which is 60 days unless configured, when the lookup has no
        ' offset.
        intBBO = If(intBBO.HasValue, intBBO.Value, tdData.DefaultBestBeforeOffset)
        ' The expiry counts from the production day, not the time of day; for example, a carton
        ' produced on day D with an offset of 60 expires on day D plus 60.
        tTransaction.fldTransactionExpiryDate = tTransaction.fldTransactionDateTime.Date.AddDays(intBBO.Value)

        ' Ensure the transaction PC is available, if set
        If tTransaction.fldTransactionPC IsNot Nothing Then
            ' The PC check follows the overrides, so an overridden PC code is the one created or
            ' activated.
            Await tdData.EnsureTransactionPCAvailableAsync(tTransaction.fldTransactionPC, Me._logger, blnDryRun, scPcsConnection, stPcsTransaction)
        End If

        ' The additional row is built after this save and takes its fldTransactionID from the
        ' saved transaction.
        Await tTransaction.SaveAsync(scPcsConnection, stPcsTransaction)

        ' Create the transaction additional row

        Dim taTA As New DbPcsTransactionAdditional With {
            .fldTransactionID = tTransaction.fldTransactionID,
            .CreatedDateTime = DateTime.Now,
            .TransactionKillDate = jcCarton.SlaughterDate?.Date,
            .fldPalletLocationID = tdData.PalletLocationID
        }

        If blnMarkSold Then
            ' Apply any carton sold overrides
            ModelHandling.ApplyOverrides("TADel.", taTA, tdData.Params)
        Else
            ' Apply any carton created/updated overrides
            ModelHandling.ApplyOverrides("TA.", taTA, tdData.Params)
        End If

        ' Unlike the update path, no ModifiedDateTime is set on a newly created additional row.
        Await taTA.SaveAsync(scPcsConnection, stPcsTransaction)

        ' ImportCartonAsync reads fldTransactionSold from the returned object to report the carton
        ' as new or sold new.
        Return tTransaction

    End Function

End Class
