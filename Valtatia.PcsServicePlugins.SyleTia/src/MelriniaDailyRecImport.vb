' Declares the scheduled task with its parameters, plus the helper types that RunTaskAsync relies
' on. TaskData turns the parameter dictionary into typed import settings once per run, resolving
' the product lookups and processor ID from the database. ImportRecord is the row type read from
' each CSV and handed to the discrepancy processor by LoadStockReport. LogDiscrepancies turns a
' finished result into info-level log lines, and m_plsLogger, shared by these members, is set when
' RunTaskAsync starts.
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2("Import Melrinia EDI CSV Daily Rec", "Imports stocktake data from Melrinia-formatted CSV files.", True)>
<ScheduledTask2Param("Task Parameters", "PickUpPath", GetType(String), True, "The path to look in for XML files to import.")>
<ScheduledTask2Param("Task Parameters", "PickUpPattern", GetType(String), True, "The file pattern to select files for import (E.g. ""*.csv""). Specify multiple patterns by separating with a pipe character (""|"").")>
<ScheduledTask2Param("Task Parameters", "CompletedPath", GetType(String), True, "The path to move files to that have imported successfully.")>
<ScheduledTask2Param("Task Parameters", "FailedPath", GetType(String), True, "The path to move files to that failed to import. Error will be saved in a .txt file next to the moved .xml file.")>
<ScheduledTask2Param("Task Parameters", "DryRun", GetType(Boolean), False, "When True, the process will run but no changes will be saved and no files will be moved. Defaults to False.")>
<ScheduledTask2Param("Import Parameters", "GradeCode", GetType(String), True, "The GradeCode to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "OperatorCode", GetType(Short), True, "The OperatorCode to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "StateID", GetType(Long), True, "The StateID to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "TransactionPC", GetType(String), True, "The TransactionPC to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "PalletLocationID", GetType(Long), True, "The PalletLocationID to use when creating cartons.")>
<ScheduledTask2Param("Import Parameters", "TransactionNote", GetType(String), True, "The TransactionNote to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "TransactionSupplier", GetType(String), True, "The TransactionSupplier to use when creating new transactions.")>
<ScheduledTask2Param("Import Parameters", "DefaultBBO", GetType(Integer), False, "The default BestBeforeOffset to use when a configured BBO value cannot be found for the product/package. Defaults to 60 days.")>
<ScheduledTask2Param("Import Parameters", "SearchMethod", GetType(ProductSearchMethodEnum), False, "How to find the product in PCS. Must be a value of Code, CustCode, Barcode, AdditionalBarcodes, AllCodes, AllBarcodes or All. Defaults to All.")>
<ScheduledTask2Param("Import Parameters", "ProcessorCode", GetType(String), True, "The processor code to look up for setting the transaction ProcessorID value.")>
<ScheduledTask2Param("Import Parameters", "FixedTareWeightEnable", GetType(Boolean), False, "When True, the calculated tare value will be ignored and the FixedTareWeight value will be used instead. Defaults to False.")>
<ScheduledTask2Param("Import Parameters", "FixedTareWeight", GetType(Decimal), False, "When FixedTareWeightEnable is True, this value will be used as the imported tare value. Defaults to 0.")>
Partial Public Class MelriniaDailyRecImport
	Implements IScheduledTask2

	''' <summary>
	''' Read-only settings for one run; the constructor is private, so instances come only from
	''' LoadAsync after the processor code has been resolved.
	''' </summary>
	Private Class TaskData
		Public ReadOnly Property ProductLookups As ProductLookups
		Public ReadOnly Property Params As Dictionary(Of String, String)
		Public ReadOnly Property GradeCode As String
		Public ReadOnly Property OperatorCode As Short
		Public ReadOnly Property StateID As Long
		Public ReadOnly Property TransactionPC As String
		Public ReadOnly Property PalletLocationID As Long
		Public ReadOnly Property TransactionNote As String
		Public ReadOnly Property TransactionSupplier As String
		''' <summary>
		''' The 60 initializer is overwritten by the constructor, which itself defaults DefaultBBO
		''' to 60 when the parameter is absent.
		''' </summary>
		Public ReadOnly Property DefaultBestBeforeOffset As Integer = 60
		Public ReadOnly Property ProcessorID As Long
		Public ReadOnly Property FixedTareWeightEnable As Boolean
		Public ReadOnly Property FixedTareWeight As Decimal

		Private Sub New(plProductLookups As ProductLookups, dicParameters As Dictionary(Of String, String), lngProcessorID As Long)
			_ProductLookups = plProductLookups
			' The full dictionary is kept so CreateTransactionAsync can apply the prefixed
			' overrides from it.
			_Params = dicParameters
			_GradeCode = GetParamString(dicParameters, "GradeCode")
			_OperatorCode = GetParamShort(dicParameters, "OperatorCode")
			_StateID = GetParamLong(dicParameters, "StateID")
			_PalletLocationID = GetParamLong(dicParameters, "PalletLocationID")
			_TransactionPC = GetParamString(dicParameters, "TransactionPC")
			_TransactionNote = GetParamString(dicParameters, "TransactionNote")
			_TransactionSupplier = GetParamString(dicParameters, "TransactionSupplier")
			_DefaultBestBeforeOffset = GetParamInt(dicParameters, "DefaultBBO", 60)
			_ProcessorID = lngProcessorID
			_FixedTareWeightEnable = GetParamBool(dicParameters, "FixedTareWeightEnable", False)
			_FixedTareWeight = GetParamDecimal(dicParameters, "FixedTareWeight", 0)
		End Sub

		Public Shared Async Function LoadAsync(dicParameters As Dictionary(Of String, String), scPcsConnection As SqlClient.SqlConnection, Optional stPcsTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of TaskData)
			' SearchMethod defaults to All; the lookups are loaded once here and reused for every
			' record in every file.
			Dim plProductLookups As ProductLookups = Await ProductLookups.LoadAsync(GetParamEnum(Of ProductSearchMethodEnum)(dicParameters, "SearchMethod", ProductSearchMethodEnum.All), Nothing, scPcsConnection, stPcsTransaction)
			Dim strProcessorCode As String = GetParamString(dicParameters, "ProcessorCode")
			Dim prProcessor As DbPcsProcessor = Await DbPcsProcessor.LoadByCodeAsync(strProcessorCode, scPcsConnection, stPcsTransaction)
			' The ?. turns an unknown processor code into Nothing, which triggers the exception
			' below.
			Dim lngProcessorID = prProcessor?.fldProcessorID
			If lngProcessorID Is Nothing Then
				Throw New ApplicationException($"Processor code ""{strProcessorCode}"" was not found in the PCS database (from task parameters)")
			End If
			Return New TaskData(plProductLookups, dicParameters, lngProcessorID)
		End Function
	End Class

	''' <summary>
	''' One CSV row: Barcode keys it in the discrepancy processor and NetWeight is the weight
	''' compared, while ProdDate, GrossWeight and NetWeight feed any transaction created from it.
	''' </summary>
	Private Class ImportRecord

		Private _FreshFrozen As String
		<Xml.Serialization.XmlElement("Field1")>
		Public Property FreshFrozen As String
			Get
				Return _FreshFrozen
			End Get
			Set(value As String)
				_FreshFrozen = value
			End Set
		End Property
		Private _ProdDate As DateTime
		<Xml.Serialization.XmlElement("Field2")>
		Public Property ProdDate As DateTime
			Get
				Return _ProdDate
			End Get
			Set(value As DateTime)
				_ProdDate = value
			End Set
		End Property
		Private _Code As String
		<Xml.Serialization.XmlElement("Field3")>
		Public Property Code As String
			Get
				Return _Code
			End Get
			Set(value As String)
				_Code = value
			End Set
		End Property
		Private _GrossWeight As Decimal
		<Xml.Serialization.XmlElement("Field4")>
		Public Property GrossWeight As Decimal
			Get
				Return _GrossWeight
			End Get
			Set(value As Decimal)
				_GrossWeight = value
			End Set
		End Property
		Private _NetWeight As Decimal
		<Xml.Serialization.XmlElement("Field5")>
		Public Property NetWeight As Decimal
			Get
				Return _NetWeight
			End Get
			Set(value As Decimal)
				_NetWeight = value
			End Set
		End Property
		Private _Barcode As String
		<Xml.Serialization.XmlElement("Field6")>
		Public Property Barcode As String
			Get
				Return _Barcode
			End Get
			Set(value As String)
				_Barcode = value
			End Set
		End Property
	End Class

	''' <summary>
	''' Set at the start of each RunTaskAsync call; every use goes through ?. so a missing logger
	''' silences output rather than failing.
	''' </summary>
	Private m_plsLogger As IPluginLoggerService

	''' <summary>
	''' Builds one line per non-empty result list and logs them under a header, or a single line
	''' when all four lists are empty; WeightErrorRecords and SoldErrorRecords are only reported
	''' here, with no matching writes in RunTaskAsync.
	''' </summary>
	Private Sub LogDiscrepancies(rResult As StockDiscrepancyProcessor(Of ImportRecord).Result)
		Dim lstDiscrepancies As New List(Of String)
		If rResult.MissingRemoteTransactions.Count > 0 Then
			lstDiscrepancies.Add($"{rResult.MissingRemoteTransactions.Count} records unsold in local, but not found in remote (sold state mismatch, fixed, local records marked sold)")
		End If
		If rResult.MissingLocalRecords.Count > 0 Then
			lstDiscrepancies.Add($"{rResult.MissingLocalRecords.Count} records in remote, but not found in local (missing imports, fixed, created missing records)")
		End If
		If rResult.WeightErrorRecords.Count > 0 Then
			lstDiscrepancies.Add($"{rResult.WeightErrorRecords.Count} records unsold in local, found in remote, but with differing weights (weight mismatch, not fixed)")
		End If
		If rResult.SoldErrorRecords.Count > 0 Then
			lstDiscrepancies.Add($"{rResult.SoldErrorRecords.Count} records unsold in local, but not found in remote (sold state mismatch, not fixed)")
		End If
		If lstDiscrepancies.Count > 0 Then
			m_plsLogger?.LogInfo("Discrepancies:")
			For Each strDiscrepancy In lstDiscrepancies
				m_plsLogger?.LogInfo($"    {strDiscrepancy}")
			Next
		Else
			m_plsLogger?.LogInfo("No discrepancies found!")
		End If
	End Sub

	''' <summary>
	''' Reads the whole CSV into a list and registers each row that has a barcode as remote stock;
	''' rows with an empty or missing barcode are dropped without logging.
	''' </summary>
	Private Sub LoadStockReport(strSourceFullPath As String, sdpProcessor As StockDiscrepancyProcessor(Of ImportRecord))
		Dim lstRecords As List(Of ImportRecord) = Csv.Load(Of ImportRecord)(strSourceFullPath, False)
		For Each irRecord In lstRecords
			If String.IsNullOrEmpty(irRecord.Barcode) = False Then
				' Net weight is rounded to three decimals before matching, e.g. 12.34567 becomes
				' 12.346; Math.Round on a Decimal rounds midpoints to even, so 2.0005 becomes
				' 2.000.
				sdpProcessor.AddRemoteStock(irRecord.Barcode, Math.Round(irRecord.NetWeight, 3), irRecord)
			End If
		Next
	End Sub

End Class
