' Imports kill data from a remote web service into the local SQL Server database as a scheduled
' task. RunTaskAsync reads the task parameters and fetches lots with their bodies from a stored
' cutoff date up to today, then orders them oldest first. For each lot it finds or creates a lot
' row, then updates or creates one kill row per body, all inside one transaction per lot.
' QueryParams builds the WHERE fragments and SQL parameters that the find methods pass to the
' model loaders. The latest kill date among the processed lots is saved as the next cutoff, unless
' the run is a dry run.
Imports System.Runtime.CompilerServices
Imports Valtatia.TeltaBexLib
Imports Newtonsoft.Json
Imports PlantControlSystem.Service.DataContracts

Imports Infragistics.Documents.Excel

''' <summary>
''' These attributes register the task and declare its parameters. Parameters named with a "Lot." or
''' "Kill." prefix are not declared here; the create and update methods apply them through
''' ModelHandling.ApplyOverrides after the defaults are set.
''' </summary>
<ScheduledTask2Attribute(
  "Import TeltaBex API Kills",
  "Imports kill (""Kill Data"") data from TeltaBex." & vbCrLf & vbCrLf &
  "Overrides:" & vbCrLf &
  "  Any field in Lot or Kill can be overridden by specifying a dotted parameter (case sensitive). Eg:" & vbCrLf &
  "  Lot.fldGradeFedCode=""GF"" - Overrides the fldGradeFedCode value for the created lot." & vbCrLf &
  "  Kill.fldPriceAdjust=0.25 - Overrides the fldPriceAdjust value for all created kills.",
  True
)>
<ScheduledTask2ParamAttribute("Task Parameters", "TeltaBexHost", GetType(String), True, "The host name or IP address to connect to.")>
<ScheduledTask2ParamAttribute("Task Parameters", "TeltaBexPort", GetType(Integer), True, "The port number to connect to.")>
<ScheduledTask2ParamAttribute("Task Parameters", "TeltaBexApiKey", GetType(String), True, "The API key used to access the API.")>
<ScheduledTask2ParamAttribute("Task Parameters", "DryRun", GetType(Boolean), False, "When True, the process will run but no changes will be saved. Defaults to False.")>
<ScheduledTask2ParamAttribute("Import Parameters", "ProducerID", GetType(Integer), True, "The ProducerID to use when creating lots.")>
<ScheduledTask2ParamAttribute("Import Parameters", "SpecieCode", GetType(Integer), True, "The SpecieCode to use when creating lots.")>
<ScheduledTask2ParamAttribute("Import Parameters", "ProcessorID", GetType(Integer), True, "The ProcessorID to use when creating lots.")>
<ScheduledTask2ParamAttribute("Import Parameters", "VendorID", GetType(Integer), True, "The VendorID to use when creating lots.")>
<ScheduledTask2ParamAttribute("Import Parameters", "OperatorCode", GetType(Integer), True, "The OperatorCode to use when crating lots and kills.")>
<ScheduledTask2ParamAttribute("Import Parameters", "KillNote", GetType(String), True, "The KillNote to use when creating kills.")>
<ScheduledTask2ParamAttribute("Import Parameters", "FatValueMethod", GetType(FatValueMethodEnum), False, "What fat value to store. FatScore, FatDepth. Default is FatScore.")>
Public Class TeltaBexKillImport
  Implements IScheduledTask2

  ''' <summary>
  ''' Configuration key that holds the kill date of the newest processed lot. It is written as date
  ''' only and becomes the start of the next run's query window.
  ''' </summary>
  Private Const TELTABEX_LAST_LOT_DATE_CONFIG_KEY As String = "PcsServiceTeltaBexLastLotDate"

  ''' <summary>
  ''' Assigned at the start of each run. Every call uses ?. so that a missing logger service
  ''' silently skips logging instead of failing the import.
  ''' </summary>
  Private m_plsLogger As IPluginLoggerService

  ''' <summary>
  ''' Strips one pair of surrounding asterisks from a grade. For example, "*A*" becomes "A" and "**"
  ''' becomes an empty string, while a lone "*" has length 1 and is returned unchanged.
  ''' </summary>
  Private Shared Function ParseGrade(strGrade As String) As String
    If strGrade.Length >= 2 AndAlso strGrade.StartsWith("*") AndAlso strGrade.EndsWith("*") Then
      Return strGrade.Substring(1, strGrade.Length - 2)
    Else
      Return strGrade
    End If
  End Function

  ''' <summary>
  ''' Normalises the sex code. "m", "Male" and "MALE" all map to "M", and the female forms map to
  ''' "F" in the same way. Any other value keeps only its first character as given, without
  ''' upper-casing, so "steer" yields "s".
  ''' </summary>
  Private Shared Function ParseSex(strSex As String) As String
    Select Case strSex.ToUpper()
      Case "M", "MALE" : Return "M"
      Case "F", "FEMALE" : Return "F"
      Case Else : Return strSex.Substring(0, 1)
    End Select
  End Function

  ''' <summary>
  ''' Returns Nothing when the key is missing or cannot be parsed as a date. RunTaskAsync then falls
  ''' back to a window that starts 30 days before today.
  ''' </summary>
  Private Function GetLastLotDate(pcsConfig As IPluginConfigService) As Date?
    Dim dDate As Date
    If Date.TryParse(pcsConfig.SmsConfigValue(TELTABEX_LAST_LOT_DATE_CONFIG_KEY), dDate) Then
      Return dDate
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Only the date part is stored, so the next run queries from the start of that day. Lots from
  ''' that day are fetched again, but they match existing rows and are updated rather than
  ''' duplicated.
  ''' </summary>
  Private Sub SetLastLotDate(pcsConfig As IPluginConfigService, dDate As Date)
    pcsConfig.SmsConfigValue(TELTABEX_LAST_LOT_DATE_CONFIG_KEY) = dDate.Date.ToString("yyyy/MM/dd")
  End Sub

  ''' <summary>
  ''' Builds matching lists of SQL WHERE conditions and parameters for the model loaders. A null
  ''' value adds an IS NULL condition and no parameter, so the two lists can differ in length.
  ''' </summary>
  Private Class QueryParams
    Public ReadOnly Property Where As New List(Of String)
    Public ReadOnly Property Params As New List(Of SqlClient.SqlParameter)

    Public Sub AddParam(strFieldName As String, sdtType As SqlDbType, objValue As Object)
      If objValue Is Nothing Then
        Where.Add($"[{strFieldName}] IS NULL")
      Else
        Where.Add($"[{strFieldName}] = @{strFieldName}")
        Params.Add(New SqlClient.SqlParameter($"@{strFieldName}", sdtType) With {.Value = If(objValue, DBNull.Value)})
      End If
    End Sub

  End Class

  ''' <summary>
  ''' Entry point of the scheduled task. The web query, the per-lot transactions and the cutoff
  ''' update run in that order, and the cutoff is saved only after every lot has been attempted.
  ''' </summary>
  Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
    m_plsLogger = pspServiceProvider.GetService(Of IPluginLoggerService)()
    Dim pcsConfig As IPluginConfigService = pspServiceProvider.GetService(Of IPluginConfigService)()

    Dim strHost = GetParamString(dicParameters, "TeltaBexHost")
    Dim intPort = GetParamInt(dicParameters, "TeltaBexPort")
    Dim strApiKey = GetParamString(dicParameters, "TeltaBexApiKey")

    Dim fDryRun = GetParamBool(dicParameters, "DryRun", False)

    Dim intProducerID = GetParamInt(dicParameters, "ProducerID")
    Dim intSpecieCode = GetParamInt(dicParameters, "SpecieCode")
    Dim intProcessorID = GetParamInt(dicParameters, "ProcessorID")
    Dim intVendorID = GetParamInt(dicParameters, "VendorID")
    Dim intOperatorCode = GetParamInt(dicParameters, "OperatorCode")
    Dim strKillNote = GetParamString(dicParameters, "KillNote")

    ' Selects how CreateKillAsync and UpdateKillAsync fill fldKillFatScore. FatScore is the
    ' default when the parameter is absent.
    Dim intFatValueMethod = GetParamEnum(Of FatValueMethodEnum)(dicParameters, "FatValueMethod", FatValueMethodEnum.FatScore)

    ' API 
    Dim wsTeltaBex As New TeltaBexWebService(strHost, intPort, strApiKey)

    ' One connection is opened for the whole run and shared by every lot's transaction and every
    ' model load and save.
    Dim strPcsConnString As String = pspServiceProvider.GetService(Of IPluginDatabaseService).PcsConnectionString

    ' Get cutoff lot date
    Dim tmCutoff As Date? = GetLastLotDate(pcsConfig)
    ' With no stored cutoff, the first run imports lots from the last 30 days.
    If Not (tmCutoff.HasValue) Then
      tmCutoff = Date.Now.Date.AddDays(-30)
    End If
    ' Today's date is the inclusive end of the query window passed to the web service.
    Dim tmNow As Date = Date.Now.Date

    Dim lotList As List(Of JDLot) = Await wsTeltaBex.QueryLotBodiesAsync(tmCutoff.Value, tmNow)

    ' Sort list from oldest to newest
    lotList.Reverse()
    ' Sorts ascending by kill date and puts lots without a kill date last. For example, kill days
    ' 3, none and 1 end up in the order 1, 3, none. Oldest-first order lets the cutoff advance in
    ' step with the lots that were processed.
    lotList.Sort(Function(l, r) If(l.LotKillDate Is Nothing, If(r.LotKillDate Is Nothing, 0, 1), If(r.LotKillDate Is Nothing, -1, l.LotKillDate.Value.CompareTo(r.LotKillDate.Value))))

    ' With no lots returned, the database is not opened and the stored cutoff is left unchanged.
    If lotList.Count > 0 Then

      Using scPcsConnection As New SqlClient.SqlConnection(strPcsConnString)
        Await scPcsConnection.OpenAsync()

        For Each lot In lotList

          Try
            m_plsLogger?.LogDebug($"Importing TeltaBex kill lot ""{lot.LotName}""")
            ' Each lot has its own transaction. An exception inside the Using block disposes the
            ' transaction uncommitted, which rolls back that lot only, and the catch below logs
            ' the failure and moves on to the next lot.
            Using trnPcsTransaction As SqlClient.SqlTransaction = scPcsConnection.BeginTransaction()

              Dim fCreatedNewLot = False

              ' Find matching lot by lot name + producer
              Dim lotPcs = Await FindLotAsync(lot, intProducerID, intProcessorID, scPcsConnection, trnPcsTransaction)

              ' If no lot found, create a new one
              If lotPcs Is Nothing Then
                ' Remembered only to choose between the "imported" and "updated" wording of the
                ' summary log.
                fCreatedNewLot = True
                lotPcs = Await CreateLotAsync(lot, dicParameters, intProducerID, intSpecieCode, intProcessorID, intVendorID, intOperatorCode, scPcsConnection, trnPcsTransaction)
              End If

              ' These counters are per lot and feed only the summary log. On a dry run they still
              ' count kills that are then rolled back.
              Dim intNewKills As Integer = 0
              Dim intUpdatedKills As Integer = 0

              ' Create or update kills
              For Each lb In lot.Bodies

                ' Find kill, using BodyNumber and LotID
                Dim killPcs = Await FindKillAsync(lb, lotPcs.fldLotID, scPcsConnection, trnPcsTransaction)

                ' If not found, create it
                If killPcs Is Nothing Then
                  ' A new kill is always counted, because CreateKillAsync always saves and returns
                  ' the kill.
                  killPcs = Await CreateKillAsync(lb, dicParameters, lotPcs.fldLotID, intOperatorCode, strKillNote, intFatValueMethod, scPcsConnection, trnPcsTransaction)
                  intNewKills += 1
                  m_plsLogger?.LogDebug($"Imported kill with KillNumber {killPcs.fldKillNumber} (LotID {killPcs.fldLotID})")

                ' If found, update it
                Else
                  ' UpdateKillAsync returns Nothing when the kill had no changes and was not
                  ' saved, so unchanged kills are neither counted nor logged.
                  killPcs = Await UpdateKillAsync(killPcs, lb, dicParameters, lotPcs.fldLotID, intOperatorCode, intFatValueMethod, scPcsConnection, trnPcsTransaction)
                  If killPcs IsNot Nothing Then
                    intUpdatedKills += 1
                    m_plsLogger?.LogDebug($"Updated kill with KillNumber {killPcs.fldKillNumber} (LotID {killPcs.fldLotID})")
                  End If
                End If
              Next

              ' A dry run performs every insert and update inside the transaction and then
              ' discards them, which still exercises the SQL against the real schema.
              If fDryRun Then
                trnPcsTransaction.Rollback()
              Else
                trnPcsTransaction.Commit()
              End If

              ' Update the last date we've successfully imported
              If lot.LotKillDate IsNot Nothing Then
                ' The cutoff moves only forward, to the latest kill date among lots that finished
                ' without an exception. For example, a stored cutoff of day 10 and committed lots
                ' from days 11 and 13 leave the cutoff at day 13.
                If Not (tmCutoff.HasValue) OrElse tmCutoff.Value < lot.LotKillDate.Value Then
                  tmCutoff = lot.LotKillDate.Value
                End If
              End If

              If intNewKills > 0 OrElse intUpdatedKills > 0 Then
                If fCreatedNewLot Then
                  m_plsLogger?.LogInfo($"Successfully imported Jobn Dee kill data for lot name ""{lot.LotName}"". {intNewKills} new kill(s), {intUpdatedKills} updated kill(s).")
                Else
                  m_plsLogger?.LogInfo($"Successfully updated Jobn Dee kill data for lot name ""{lot.LotName}"". {intNewKills} new kill(s), {intUpdatedKills} updated kill(s).")
                End If
              End If

            End Using

          Catch ex As Exception
            ' The lot's transaction has already been rolled back by the Using block. The loop
            ' continues with the next lot, and this lot's date does not advance the cutoff.
            m_plsLogger?.LogError($"Failed to import TeltaBex kill data for lot name ""{lot.LotName}"".", ex)
          End Try
        Next

        scPcsConnection.Close()
      End Using

      ' The cutoff is persisted only when the run is not a dry run, so a dry run can be repeated
      ' over the same window.
      If tmCutoff.HasValue Then
        If Not (fDryRun) Then
          SetLastLotDate(pcsConfig, tmCutoff.Value)
        Else
          m_plsLogger?.LogInfo("All imports discarded due to dry run settings")
        End If
      End If

    End If

  End Function

  ''' <summary>
  ''' Matches an existing lot by its external lot name together with the producer and processor
  ''' parameters. The caller treats a Nothing result as no match and creates a new lot.
  ''' </summary>
  Private Async Function FindLotAsync(jlLot As JDLot, intProducerID As Integer, intProcessorID As Integer, scPcsConnection As SqlClient.SqlConnection, Optional stPcsTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbPcsLot)
    Dim qpParams As New QueryParams
    qpParams.AddParam("ExternalID", SqlDbType.NVarChar, jlLot.LotName)
    qpParams.AddParam("fldProducerID", SqlDbType.BigInt, intProducerID)
    qpParams.AddParam("fldProcessorID", SqlDbType.BigInt, intProcessorID)

    Return Await DbPcsLot.LoadByFieldsAsync(qpParams.Where, qpParams.Params, scPcsConnection, stPcsTransaction)
  End Function

  ''' <summary>
  ''' Builds a new lot from fixed defaults plus the lot's kill date, head count, tailtag and name.
  ''' It then applies the "Lot." overrides and saves within the caller's transaction.
  ''' </summary>
  Private Async Function CreateLotAsync(
    jlLot As JDLot,
    dicParams As Dictionary(Of String, String),
    intProducerID As Integer, intSpecieCode As Integer, intProcessorID As Integer, intVendorID As Integer, intOperatorCode As Integer,
    scPcsConnection As SqlClient.SqlConnection,
    Optional stPcsTransaction As SqlClient.SqlTransaction = Nothing
  ) As Task(Of DbPcsLot)

    ' A lot without a kill date or head count throws on the .Value reads below. That lot is then
    ' logged as failed and skipped.
    Dim lotPcs As New DbPcsLot

    ' Required fields for Create

    lotPcs.fldDate = jlLot.LotKillDate.Value                                  ' LotKillDate
    lotPcs.fldLotNumber = 1                                                   ' 1
    lotPcs.fldDeliveryDate = jlLot.LotKillDate                                ' LotKillDate
    lotPcs.fldPen = 1                                                         ' 1
    lotPcs.fldProducerID = intProducerID                                      ' ProducerID param
    lotPcs.fldAgentID = Nothing                                               ' Null
    lotPcs.fldNLISMode = True                                                 ' True
    lotPcs.fldSpecieCode = intSpecieCode
    lotPcs.fldGradeFedCode = "GF"                                             ' GF
    lotPcs.fldHeadCount = jlLot.CurrentHead.Value                             ' Current Head
    lotPcs.fldHeadCondemned = 0                                               ' 0
    lotPcs.fldHeadDOA = 0                                                     ' 0
    lotPcs.fldTailtag = jlLot.TailtagOrPIC                                    ' TailtagOrPic
    lotPcs.fldTrim = 0                                                        ' 0
    lotPcs.fldNote = String.Empty                                             ' Empty
    lotPcs.fldDefaultPriceKG = 3.5                                            ' 3.5
    lotPcs.fldGSTExempt = False                                               ' 0
    lotPcs.fldLevyPerHead = 0.0                                               ' 0
    lotPcs.fldWeighBillNo = 0                                                 ' 0
    lotPcs.fldMSANo = 0                                                       ' 0
    lotPcs.fldMSABreedPerc = 0                                                ' 0
    lotPcs.fldMSAHGPStatus = False                                            ' 0
    lotPcs.fldMSARinseFlush = False                                           ' 0
    lotPcs.fldMSAMilkFedVealer = False                                        ' 0
    lotPcs.fldMSAHungMethod = "AT"                                            ' AT
    lotPcs.fldLotProcessed = False                                            ' 0
    lotPcs.fldLevyPecentage = 0.0                                             ' 0
    lotPcs.fldMSRequired = False                                              ' 0
    lotPcs.fldLevyPerKilo = 0.0                                               ' 0
    lotPcs.fldTest = "0"                                                      ' 0
    lotPcs.fldComment = String.Empty                                          ' Empty
    lotPcs.fldLevyPHD = 0.0                                                   ' 0
    lotPcs.fldHideCompanyID = 0                                               ' 0
    lotPcs.fldMSASaleyard = False                                             ' 0
    lotPcs.fldProcessorID = intProcessorID                                    ' Processor Param
    lotPcs.fldPrivateKill = False                                             ' 0
    lotPcs.fldFemalePricePenalty = 0.0                                        ' 0
    lotPcs.fldLotOrganicRegistrtionNo = String.Empty                          ' Empty
    lotPcs.fldLotServiceKill = True                                           ' 1
    lotPcs.fldLotAdjustmentPrice = 0.0                                        ' 0
    lotPcs.fldLotOrderNo = String.Empty                                       ' Empty
    lotPcs.fldLotAdjustmentGST = False                                        ' 0
    lotPcs.fldPricingCode = String.Empty                                      ' Empty
    lotPcs.fldLotFileNVD = String.Empty                                       ' Empty
    lotPcs.fldLotFileMSA = String.Empty                                       ' Empty
    lotPcs.fldLotFileOrganic = String.Empty                                   ' Empty
    lotPcs.fldLotBrand = String.Empty                                         ' Empty
    lotPcs.fldLotVendorBread = True                                           ' 1
    lotPcs.fldLotTimeOwned = String.Empty                                     ' Empty
    lotPcs.fldLotNLISUploaded = False                                         ' 0
    lotPcs.fldLotLevyBIO = 0.0                                                ' 0
    lotPcs.fldLotExport = False                                               ' 0
    lotPcs.fldMSANVDSNPrefix = String.Empty                                   ' Empty
    lotPcs.fldMSAVendorDecSerial = Nothing                                    ' Null
    lotPcs.fldMSAVendorDecCount = Nothing                                     ' Null
    lotPcs.fldMSANoDaysOnFeed = 0                                             ' 0
    lotPcs.fldMSAFeedType = String.Empty                                      ' Empty
    lotPcs.fldLotLineNo = 1                                                   ' 1
    lotPcs.fldEnableHideCredit = False                                        ' 0
    lotPcs.VendorID = intVendorID                                             ' Vendor param
    lotPcs.VendorMSA = String.Empty                                           ' Empty
    lotPcs.VendorLPANo = String.Empty                                         ' Empty
    lotPcs.OwnerLPANo = String.Empty                                          ' Empty
    lotPcs.fldLotScheduleID = Nothing                                         ' Null
    lotPcs.LotImportedDate = Date.Now                                         ' Now
    lotPcs.fldOperatorCode = intOperatorCode                                  ' OperatorCode param
    ' ExternalID stores the lot name, which FindLotAsync matches on in later runs so that the same
    ' lot is not created twice.
    lotPcs.ExternalID = jlLot.LotName

    ' Apply param overrides
    ModelHandling.ApplyOverrides("Lot.", lotPcs, dicParams)

    ' Save
    Await lotPcs.SaveAsync(scPcsConnection, stPcsTransaction)

    ' The returned model's fldLotID is used as the parent key for every kill in this lot.
    Return lotPcs
  End Function

  ''' <summary>
  ''' Matches a kill by parent lot ID and body number, so the same body ID under a different lot is
  ''' treated as a new kill.
  ''' </summary>
  Private Async Function FindKillAsync(jlbBody As JDLotBody, lngLotID As Long, scPcsConnection As SqlClient.SqlConnection, Optional stPcsTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbPcsKill)
    Dim qpParams As New QueryParams
    qpParams.AddParam("fldLotID", SqlDbType.BigInt, lngLotID)
    qpParams.AddParam("fldBodyNo", SqlDbType.Int, jlbBody.BodyID)

    Return Await DbPcsKill.LoadByFieldsAsync(qpParams.Where, qpParams.Params, scPcsConnection, stPcsTransaction)
  End Function

  ''' <summary>
  ''' Creates a kill row for one body. Values the body lacks fall back to defaults: zero weight,
  ''' zero fat score, empty bruise text and a fixed fallback kill date.
  ''' </summary>
  Private Async Function CreateKillAsync(
    jlbBody As JDLotBody,
    dicParams As Dictionary(Of String, String),
    lngLotID As Long,
    intOperatorCode As Integer,
    strKillNote As String,
    intFatValueMethod As FatValueMethodEnum,
    scPcsConnection As SqlClient.SqlConnection,
    Optional stPcsTransaction As SqlClient.SqlTransaction = Nothing
  ) As Task(Of DbPcsKill)
    Dim kKill As New DbPcsKill

    ' Actual Fat Value (fdlKillFatScore)
    Dim decFatValue As Decimal?

    ' For FatScore, a combined fat depth is computed from both sides' P8 fat and cold weights and
    ' then converted to a score. For FatDepth, that combined depth itself is stored. Any other
    ' enum value throws, which fails the whole lot.
    Select Case intFatValueMethod
      Case FatValueMethodEnum.FatScore
        Dim decLeftCombFatDepth = BeefScoring.CalculateCombinedFatDepthFromSides(
          jlbBody.LeftP8Fat,
          jlbBody.LeftColdWeight,
          jlbBody.RightP8Fat,
          jlbBody.RightColdWeight
        )
        decFatValue = BeefScoring.GetFatScoreFromFatDepth(decLeftCombFatDepth)

      Case FatValueMethodEnum.FatDepth
        decFatValue = BeefScoring.CalculateCombinedFatDepthFromSides(
          jlbBody.LeftP8Fat,
          jlbBody.LeftColdWeight,
          jlbBody.RightP8Fat,
          jlbBody.RightColdWeight
        )

      Case Else
        Throw New ArgumentException("Invalid FatValueMethod parameter")
    End Select

    kKill.fldKillNLISNo = String.Empty
    kKill.fldKillDate = If(jlbBody.KillDate, New Date(1980, 1, 1))
    ' Uses whichever weight Coalesce yields from the hot, cold and bleed weights, rounded to 3
    ' decimals. When it yields Nothing, the weight is 0.
    kKill.fldKillWeight = Math.Round(Coalesce(jlbBody.BodyHotWeight, jlbBody.BodyColdWeight, jlbBody.BleedWeight).GetValueOrDefault(), 3)
    ' Math.Round on a Decimal rounds halves to even, so a combined depth of 12.5 is stored as 12
    ' and 13.5 as 14. A missing fat value is stored as 0.
    kKill.fldKillFatScore = Convert.ToInt16(Math.Round(decFatValue.GetValueOrDefault()))
    kKill.fldOperatorCode = intOperatorCode
    kKill.fldKillNLISExported = False
    kKill.fldRFID = jlbBody.RFID
    kKill.fldGradeCode = ParseGrade(jlbBody.Grade)
    kKill.fldBruiseRight = If(jlbBody.RightBruise?.ToString, String.Empty)
    kKill.fldBruiseLeft = If(jlbBody.LeftBruise?.ToString, String.Empty)
    kKill.fldBodyNo = jlbBody.BodyID
    kKill.fldMSAOSS = jlbBody.Ossification
    kKill.fldMSAFatDist = False
    kKill.fldMSAHumpHeight = Nothing
    kKill.fldMSADNABarcode = Nothing
    kKill.fldMSAMeatColour = jlbBody.MeatColour
    kKill.fldMSAPHU = Nothing
    Dim decMarbling As Decimal
    ' Marbling arrives as text. For example, "3" is stored as 3, while null or non-numeric text
    ' such as "N/A" stores Nothing.
    kKill.fldMSAMB = If(jlbBody.Marbling Is Nothing OrElse Not Decimal.TryParse(jlbBody.Marbling, decMarbling), CType(Nothing, Decimal?), decMarbling)
    kKill.fldMSAAUSMB = Nothing
    kKill.fldKillTrim = 0
    kKill.fldKillDentition = jlbBody.Dentition
    kKill.fldKillNote = strKillNote
    kKill.fldPriceAdjust = 0.0
    kKill.fldMuscleScore = String.Empty
    kKill.fldLotID = lngLotID
    kKill.fldKillRightSideWeight = If(jlbBody.RightColdWeight IsNot Nothing, Math.Round(jlbBody.RightColdWeight.Value, 3), CType(Nothing, Decimal?))
    kKill.fldKillLeftSideWeight = If(jlbBody.LeftColdWeight IsNot Nothing, Math.Round(jlbBody.LeftColdWeight.Value, 3), CType(Nothing, Decimal?))
    kKill.fldMSABoningGroup = "0"
    kKill.fldEarTag = String.Empty
    kKill.fldKillNLISUploadNo = Nothing
    kKill.fldKillLeftCondemedReason = String.Empty
    kKill.fldKillLeftCondemed = String.Empty
    kKill.fldKillRightCondemedReason = String.Empty
    kKill.fldKillRightCondemed = String.Empty
    kKill.fldKillTailtag = String.Empty
    kKill.fldKillTareWeight = 0.0
    kKill.fldKillDataModified = False
    Dim shtGradeCode As Short
    ' Parses the raw grade, not the output of ParseGrade. So "3" gives 3, while "*3*" fails to
    ' parse and stores Nothing, even though fldGradeCode above holds "3".
    kKill.fldMSAGradeCode = If(Short.TryParse(jlbBody.Grade, shtGradeCode), shtGradeCode, CType(Nothing, Short?))
    kKill.fldMSARib = 0
    kKill.fldMSARibFat = Nothing
    kKill.fldMSAEMA = Nothing  ' Test values seem to be large
    kKill.fldMSAFatColour = Nothing
    kKill.fldMSALoinTemp = Nothing
    kKill.fldMSAGrader = String.Empty
    kKill.fldKillSex = ParseSex(jlbBody.Sex)
    kKill.fldMSAChainNo = 0
    kKill.fldMSAHidePullerDamage = 0
    kKill.fldMSAFailMisc = 0
    kKill.fldMSAButtShape = Nothing
    kKill.fldMSAWeightClass = 0
    kKill.fldMSAIndex = 0
    kKill.fldMSAFatClass = "0"
    kKill.fldKillDamageNote = String.Empty
    kKill.fldKillDestinationID = 0
    kKill.fldKillStampHalal = False
    kKill.fldKillStampAA = False
    kKill.fldKillGroupCode = String.Empty
    kKill.KillRFIDRight = String.Empty
    kKill.KillRFIDLeft = String.Empty

    ' Apply param overrides
    ModelHandling.ApplyOverrides("Kill.", kKill, dicParams)

    Await kKill.SaveAsync(scPcsConnection, stPcsTransaction)

    Return kKill
  End Function

  ''' <summary>
  ''' Refreshes an existing kill from the body data. Nullable source values overwrite a field only
  ''' when present, so missing data never clears what is stored. RFID, grade, ossification, meat
  ''' colour, dentition, sex, body number and lot ID are always overwritten.
  ''' </summary>
  Private Async Function UpdateKillAsync(kKill As DbPcsKill, jlbBody As JDLotBody, dicParams As Dictionary(Of String, String), lngLotID As Long, intOperatorCode As Integer, intFatValueMethod As FatValueMethodEnum, scPcsConnection As SqlClient.SqlConnection, Optional stPcsTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbPcsKill)

    ' CALCULATE FAT VALUE
    Dim decFatValue As Decimal?

    ' Same fat-value choice as CreateKillAsync. Here a null result leaves the stored fat score
    ' untouched instead of writing 0.
    Select Case intFatValueMethod
      Case FatValueMethodEnum.FatScore
        Dim decLeftCombFatDepth = BeefScoring.CalculateCombinedFatDepthFromSides(
          jlbBody.LeftP8Fat,
          jlbBody.LeftColdWeight,
          jlbBody.RightP8Fat,
          jlbBody.RightColdWeight
        )
        decFatValue = BeefScoring.GetFatScoreFromFatDepth(decLeftCombFatDepth)

      Case FatValueMethodEnum.FatDepth
        decFatValue = BeefScoring.CalculateCombinedFatDepthFromSides(
          jlbBody.LeftP8Fat,
          jlbBody.LeftColdWeight,
          jlbBody.RightP8Fat,
          jlbBody.RightColdWeight
        )

      Case Else
        Throw New ArgumentException("Invalid FatValueMethod parameter")
    End Select

    If jlbBody.KillDate IsNot Nothing Then
      kKill.fldKillDate = jlbBody.KillDate.Value
    End If
    If Coalesce(jlbBody.BodyHotWeight, jlbBody.BodyColdWeight, jlbBody.BleedWeight) IsNot Nothing Then
      kKill.fldKillWeight = Math.Round(Coalesce(jlbBody.BodyHotWeight, jlbBody.BodyColdWeight, jlbBody.BleedWeight).Value, 3)
    End If
    If decFatValue IsNot Nothing Then
      kKill.fldKillFatScore = Convert.ToInt16(Math.Round(decFatValue.Value))
    End If
    kKill.fldRFID = jlbBody.RFID
    kKill.fldGradeCode = ParseGrade(jlbBody.Grade)
    If jlbBody.RightBruise IsNot Nothing Then
      kKill.fldBruiseRight = jlbBody.RightBruise.ToString
    End If
    If jlbBody.LeftBruise IsNot Nothing Then
      kKill.fldBruiseLeft = jlbBody.LeftBruise.ToString
    End If
    kKill.fldBodyNo = jlbBody.BodyID
    kKill.fldMSAOSS = jlbBody.Ossification
    kKill.fldMSAMeatColour = jlbBody.MeatColour
    Dim decMarbling As Decimal
    If jlbBody.Marbling IsNot Nothing AndAlso Decimal.TryParse(jlbBody.Marbling, decMarbling) Then
      ' CInt also rounds halves to even, so marbling text "2.5" is stored as 2 and "3.5" as 4.
      kKill.fldMSAMB = CInt(decMarbling)
    End If
    kKill.fldKillDentition = jlbBody.Dentition
    kKill.fldLotID = lngLotID
    If jlbBody.RightColdWeight IsNot Nothing Then
      kKill.fldKillRightSideWeight = Math.Round(jlbBody.RightColdWeight.Value, 3)
    End If
    If jlbBody.LeftColdWeight IsNot Nothing Then
      kKill.fldKillLeftSideWeight = Math.Round(jlbBody.LeftColdWeight.Value, 3)
    End If

    Dim iGradeCode As Short
    ' A grade that does not parse as a Short leaves the stored MSA grade code unchanged, whereas
    ' CreateKillAsync stores Nothing in that case.
    If Short.TryParse(jlbBody.Grade, iGradeCode) Then
      kKill.fldMSAGradeCode = iGradeCode
    End If

    kKill.fldKillSex = ParseSex(jlbBody.Sex)

    ' Apply param overrides
    ModelHandling.ApplyOverrides("Kill.", kKill, dicParams)

    ' IsDirty decides both whether a save happens and whether the caller counts an update.
    ' Returning Nothing signals that nothing was written.
    If kKill.IsDirty Then
      Await kKill.SaveAsync(scPcsConnection, stPcsTransaction)
      Return kKill
    Else
      Return Nothing
    End If

  End Function

End Class
