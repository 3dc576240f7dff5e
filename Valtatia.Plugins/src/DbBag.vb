Option Compare Text
Imports System.Data.SqlClient

''' <summary>
''' Each instance mirrors one row of [Bag], keyed by BagGuid. m_blnIsNew and m_blnIsDirty decide
''' what Save does: new records are inserted, dirty existing ones are updated, and clean ones
''' are skipped. The caller supplies the connection and, if one is pending on it, its
''' transaction.
''' </summary>
Public Class DbBag
	Implements System.ComponentModel.INotifyPropertyChanged
	'Implement INotifyPropertyChanged interface allows using Changed Data Binding feature.

#Region "Fields & Properties"

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' BagWeight and LocationID are never sent as NULL. When unset they keep their type's
	''' default and are written as that value.
	''' </summary>
	Private m_gBagGuid As System.Guid
	Private m_strBagID As String
	Private m_gSampleGuid As System.Guid?
	Private m_strProductCode As String
	Private m_decBagWeight As Decimal
	Private m_gLocationID As System.Guid
	Private m_gLoadingDetailID As System.Guid?
	Private m_gTruckID As System.Guid?
	Private m_gOrderDetailID As System.Guid?
	Private m_gStatusID As System.Guid?
	Private m_strBagNote As String
	Private m_gTrailerID As System.Guid?
	Private m_blnIsManuallyCreated As System.Boolean?
	Private m_decBagFC As Decimal?
	Private m_dBagLoadingDatetime As Date?
	Private m_gBagLoadingEmployeeID As System.Guid?
	Private m_dBagPickingDatetime As Date?
	Private m_gBagPickingEmployeeID As System.Guid?
	Private m_dBagProducedDate As Date?
	Private m_dBagPline8DateEntered As Date?
	Private m_strBaggingLine As String

	''' <summary>
	''' Both flags stay False for records built from a reader, since that constructor never sets
	''' them. Only the parameterless constructor sets m_blnIsNew.
	''' </summary>
	Private m_blnIsNew As Boolean
	Private m_blnIsDirty As Boolean

	Public Property BagGuid As System.Guid
		Get
			Return m_gBagGuid
		End Get
		Set(value As System.Guid)
			' Changing the key raises PropertyChanged but does not set m_blnIsDirty. On a
			' loaded, otherwise clean record, Save then writes nothing. If another property is
			' also changed, the UPDATE targets the new BagGuid.
			If (Not Object.Equals(m_gBagGuid, value)) Then
				m_gBagGuid = value
				RaisePropertyChanged("BagGuid")
			End If
		End Set
	End Property

	Public Property BagID As String
		Get
			Return m_strBagID
		End Get
		Set(value As String)
			' Object.Equals on strings is ordinal and case-sensitive regardless of Option
			' Compare Text, so changing "ab" to "AB" marks the record dirty.
			If (Not Object.Equals(m_strBagID, value)) Then
				m_strBagID = value
				m_blnIsDirty = True
				RaisePropertyChanged("BagID")
			End If
		End Set
	End Property

	Public Property SampleGuid As System.Guid?
		Get
			Return m_gSampleGuid
		End Get
		Set(value As System.Guid?)
			' Nothing compared with Nothing is equal, so clearing an already empty value
			' raises no event and leaves the flag alone.
			If (Not Object.Equals(m_gSampleGuid, value)) Then
				m_gSampleGuid = value
				m_blnIsDirty = True
				RaisePropertyChanged("SampleGuid")
			End If
		End Set
	End Property

	Public Property ProductCode As String
		Get
			Return m_strProductCode
		End Get
		Set(value As String)
			If (Not Object.Equals(m_strProductCode, value)) Then
				m_strProductCode = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCode")
			End If
		End Set
	End Property

	Public Property BagWeight As Decimal
		Get
			Return m_decBagWeight
		End Get
		Set(value As Decimal)
			' Object.Equals compares Decimal values, not their scale. Replacing 1.0 with 1.00
			' counts as equal, so no dirty flag is set and no event is raised.
			If (Not Object.Equals(m_decBagWeight, value)) Then
				m_decBagWeight = value
				m_blnIsDirty = True
				RaisePropertyChanged("BagWeight")
			End If
		End Set
	End Property

	Public Property LocationID As System.Guid
		Get
			Return m_gLocationID
		End Get
		Set(value As System.Guid)
			If (Not Object.Equals(m_gLocationID, value)) Then
				m_gLocationID = value
				m_blnIsDirty = True
				RaisePropertyChanged("LocationID")
			End If
		End Set
	End Property

	Public Property LoadingDetailID As System.Guid?
		Get
			Return m_gLoadingDetailID
		End Get
		Set(value As System.Guid?)
			If (Not Object.Equals(m_gLoadingDetailID, value)) Then
				m_gLoadingDetailID = value
				m_blnIsDirty = True
				RaisePropertyChanged("LoadingDetailID")
			End If
		End Set
	End Property

	Public Property TruckID As System.Guid?
		Get
			Return m_gTruckID
		End Get
		Set(value As System.Guid?)
			If (Not Object.Equals(m_gTruckID, value)) Then
				m_gTruckID = value
				m_blnIsDirty = True
				RaisePropertyChanged("TruckID")
			End If
		End Set
	End Property

	Public Property OrderDetailID As System.Guid?
		Get
			Return m_gOrderDetailID
		End Get
		Set(value As System.Guid?)
			If (Not Object.Equals(m_gOrderDetailID, value)) Then
				m_gOrderDetailID = value
				m_blnIsDirty = True
				RaisePropertyChanged("OrderDetailID")
			End If
		End Set
	End Property

	Public Property StatusID As System.Guid?
		Get
			Return m_gStatusID
		End Get
		Set(value As System.Guid?)
			If (Not Object.Equals(m_gStatusID, value)) Then
				m_gStatusID = value
				m_blnIsDirty = True
				RaisePropertyChanged("StatusID")
			End If
		End Set
	End Property

	Public Property BagNote As String
		Get
			Return m_strBagNote
		End Get
		Set(value As String)
			If (Not Object.Equals(m_strBagNote, value)) Then
				m_strBagNote = value
				m_blnIsDirty = True
				RaisePropertyChanged("BagNote")
			End If
		End Set
	End Property

	Public Property TrailerID As System.Guid?
		Get
			Return m_gTrailerID
		End Get
		Set(value As System.Guid?)
			If (Not Object.Equals(m_gTrailerID, value)) Then
				m_gTrailerID = value
				m_blnIsDirty = True
				RaisePropertyChanged("TrailerID")
			End If
		End Set
	End Property

	Public Property IsManuallyCreated As System.Boolean?
		Get
			Return m_blnIsManuallyCreated
		End Get
		Set(value As System.Boolean?)
			If (Not Object.Equals(m_blnIsManuallyCreated, value)) Then
				m_blnIsManuallyCreated = value
				m_blnIsDirty = True
				RaisePropertyChanged("IsManuallyCreated")
			End If
		End Set
	End Property

	Public Property BagFC As Decimal?
		Get
			Return m_decBagFC
		End Get
		Set(value As Decimal?)
			If (Not Object.Equals(m_decBagFC, value)) Then
				m_decBagFC = value
				m_blnIsDirty = True
				RaisePropertyChanged("BagFC")
			End If
		End Set
	End Property

	Public Property BagLoadingDatetime As Date?
		Get
			Return m_dBagLoadingDatetime
		End Get
		Set(value As Date?)
			If (Not Object.Equals(m_dBagLoadingDatetime, value)) Then
				m_dBagLoadingDatetime = value
				m_blnIsDirty = True
				RaisePropertyChanged("BagLoadingDatetime")
			End If
		End Set
	End Property

	Public Property BagLoadingEmployeeID As System.Guid?
		Get
			Return m_gBagLoadingEmployeeID
		End Get
		Set(value As System.Guid?)
			If (Not Object.Equals(m_gBagLoadingEmployeeID, value)) Then
				m_gBagLoadingEmployeeID = value
				m_blnIsDirty = True
				RaisePropertyChanged("BagLoadingEmployeeID")
			End If
		End Set
	End Property

	Public Property BagPickingDatetime As Date?
		Get
			Return m_dBagPickingDatetime
		End Get
		Set(value As Date?)
			If (Not Object.Equals(m_dBagPickingDatetime, value)) Then
				m_dBagPickingDatetime = value
				m_blnIsDirty = True
				RaisePropertyChanged("BagPickingDatetime")
			End If
		End Set
	End Property

	Public Property BagPickingEmployeeID As System.Guid?
		Get
			Return m_gBagPickingEmployeeID
		End Get
		Set(value As System.Guid?)
			If (Not Object.Equals(m_gBagPickingEmployeeID, value)) Then
				m_gBagPickingEmployeeID = value
				m_blnIsDirty = True
				RaisePropertyChanged("BagPickingEmployeeID")
			End If
		End Set
	End Property

	Public Property BagProducedDate As Date?
		Get
			Return m_dBagProducedDate
		End Get
		Set(value As Date?)
			If (Not Object.Equals(m_dBagProducedDate, value)) Then
				m_dBagProducedDate = value
				m_blnIsDirty = True
				RaisePropertyChanged("BagProducedDate")
			End If
		End Set
	End Property

	Public Property BagPline8DateEntered As Date?
		Get
			Return m_dBagPline8DateEntered
		End Get
		Set(value As Date?)
			If (Not Object.Equals(m_dBagPline8DateEntered, value)) Then
				m_dBagPline8DateEntered = value
				m_blnIsDirty = True
				RaisePropertyChanged("BagPline8DateEntered")
			End If
		End Set
	End Property

	Public Property BaggingLine As String
		Get
			Return m_strBaggingLine
		End Get
		Set(value As String)
			If (Not Object.Equals(m_strBaggingLine, value)) Then
				m_strBaggingLine = value
				m_blnIsDirty = True
				RaisePropertyChanged("BaggingLine")
			End If
		End Set
	End Property

#End Region

#Region "Constructors"

	''' <summary>
	''' Creates a new record with a new primary key.
	''' </summary>
	Public Sub New()

		' The key is generated client-side, so it is known before the INSERT runs.
		m_gBagGuid = System.Guid.NewGuid()
		' Until the first save, Save inserts and Delete does nothing.
		m_blnIsNew = True

	End Sub

	''' <summary>
	''' Protected constructor used by public Load functions to create objects.
	''' </summary> 
	Protected Sub New(drReader As SqlDataReader)

		' Reads by position, so any SELECT passed in must list exactly these columns in
		' Ordinals order. BagGuid, BagID, ProductCode, BagWeight and LocationID are read
		' without a NULL check, so a NULL in any of them throws InvalidCastException. Fields
		' are set directly, which means loading raises no PropertyChanged and leaves both
		' flags False.
		m_gBagGuid = CType(drReader.Item(Ordinals.BagGuid), System.Guid)
		m_strBagID = CStr(drReader.Item(Ordinals.BagID))
		m_gSampleGuid = If(drReader.IsDBNull(Ordinals.SampleGuid), CType(Nothing, System.Guid?), CType(drReader.Item(Ordinals.SampleGuid), System.Guid))
		m_strProductCode = CStr(drReader.Item(Ordinals.ProductCode))
		m_decBagWeight = CDec(drReader.Item(Ordinals.BagWeight))
		m_gLocationID = CType(drReader.Item(Ordinals.LocationID), System.Guid)
		m_gLoadingDetailID = If(drReader.IsDBNull(Ordinals.LoadingDetailID), CType(Nothing, System.Guid?), CType(drReader.Item(Ordinals.LoadingDetailID), System.Guid))
		m_gTruckID = If(drReader.IsDBNull(Ordinals.TruckID), CType(Nothing, System.Guid?), CType(drReader.Item(Ordinals.TruckID), System.Guid))
		m_gOrderDetailID = If(drReader.IsDBNull(Ordinals.OrderDetailID), CType(Nothing, System.Guid?), CType(drReader.Item(Ordinals.OrderDetailID), System.Guid))
		m_gStatusID = If(drReader.IsDBNull(Ordinals.StatusID), CType(Nothing, System.Guid?), CType(drReader.Item(Ordinals.StatusID), System.Guid))
		' CStr(Nothing) gives Nothing, so a NULL note loads as Nothing rather than an empty
		' string.
		m_strBagNote = CStr(If(drReader.IsDBNull(Ordinals.BagNote), Nothing, drReader.Item(Ordinals.BagNote)))
		m_gTrailerID = If(drReader.IsDBNull(Ordinals.TrailerID), CType(Nothing, System.Guid?), CType(drReader.Item(Ordinals.TrailerID), System.Guid))
		m_blnIsManuallyCreated = If(drReader.IsDBNull(Ordinals.IsManuallyCreated), CType(Nothing, System.Boolean?), CBool(drReader.Item(Ordinals.IsManuallyCreated)))
		m_decBagFC = If(drReader.IsDBNull(Ordinals.BagFC), CType(Nothing, Decimal?), CDec(drReader.Item(Ordinals.BagFC)))
		m_dBagLoadingDatetime = If(drReader.IsDBNull(Ordinals.BagLoadingDatetime), CType(Nothing, Date?), CDate(drReader.Item(Ordinals.BagLoadingDatetime)))
		m_gBagLoadingEmployeeID = If(drReader.IsDBNull(Ordinals.BagLoadingEmployeeID), CType(Nothing, System.Guid?), CType(drReader.Item(Ordinals.BagLoadingEmployeeID), System.Guid))
		m_dBagPickingDatetime = If(drReader.IsDBNull(Ordinals.BagPickingDatetime), CType(Nothing, Date?), CDate(drReader.Item(Ordinals.BagPickingDatetime)))
		m_gBagPickingEmployeeID = If(drReader.IsDBNull(Ordinals.BagPickingEmployeeID), CType(Nothing, System.Guid?), CType(drReader.Item(Ordinals.BagPickingEmployeeID), System.Guid))
		m_dBagProducedDate = If(drReader.IsDBNull(Ordinals.BagProducedDate), CType(Nothing, Date?), CDate(drReader.Item(Ordinals.BagProducedDate)))
		m_dBagPline8DateEntered = If(drReader.IsDBNull(Ordinals.BagPline8DateEntered), CType(Nothing, Date?), CDate(drReader.Item(Ordinals.BagPline8DateEntered)))
		m_strBaggingLine = CStr(If(drReader.IsDBNull(Ordinals.BaggingLine), Nothing, drReader.Item(Ordinals.BaggingLine)))

	End Sub

	''' <summary>
	''' Raised after the field is stored, so handlers that read the property see the new value.
	''' </summary>
	Protected Sub RaisePropertyChanged(strPropertyName As String)

		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))

	End Sub

#End Region

#Region "Instance Methods"

	Protected Sub SetParamsInsert(scCommand As SqlClient.SqlCommand)

		' Parameters are addressed by position, so this works only while CreateInsert adds
		' them in Ordinals order.
		scCommand.Parameters(Ordinals.BagGuid).Value = BagGuid
		' BagID and ProductCode have no DBNull fallback. If either is Nothing, ADO.NET treats
		' the parameter as not supplied and the command fails, so both must be set before
		' saving.
		scCommand.Parameters(Ordinals.BagID).Value = BagID
		scCommand.Parameters(Ordinals.SampleGuid).Value = If(SampleGuid, DBNull.Value)
		scCommand.Parameters(Ordinals.ProductCode).Value = ProductCode
		scCommand.Parameters(Ordinals.BagWeight).Value = BagWeight
		scCommand.Parameters(Ordinals.LocationID).Value = LocationID
		scCommand.Parameters(Ordinals.LoadingDetailID).Value = If(LoadingDetailID, DBNull.Value)
		scCommand.Parameters(Ordinals.TruckID).Value = If(TruckID, DBNull.Value)
		scCommand.Parameters(Ordinals.OrderDetailID).Value = If(OrderDetailID, DBNull.Value)
		scCommand.Parameters(Ordinals.StatusID).Value = If(StatusID, DBNull.Value)
		' Nothing becomes SQL NULL here, while an empty string is stored as an empty string.
		scCommand.Parameters(Ordinals.BagNote).Value = If(BagNote, DBNull.Value)
		scCommand.Parameters(Ordinals.TrailerID).Value = If(TrailerID, DBNull.Value)
		scCommand.Parameters(Ordinals.IsManuallyCreated).Value = If(IsManuallyCreated, DBNull.Value)
		scCommand.Parameters(Ordinals.BagFC).Value = If(BagFC, DBNull.Value)
		scCommand.Parameters(Ordinals.BagLoadingDatetime).Value = If(BagLoadingDatetime, DBNull.Value)
		scCommand.Parameters(Ordinals.BagLoadingEmployeeID).Value = If(BagLoadingEmployeeID, DBNull.Value)
		scCommand.Parameters(Ordinals.BagPickingDatetime).Value = If(BagPickingDatetime, DBNull.Value)
		scCommand.Parameters(Ordinals.BagPickingEmployeeID).Value = If(BagPickingEmployeeID, DBNull.Value)
		scCommand.Parameters(Ordinals.BagProducedDate).Value = If(BagProducedDate, DBNull.Value)
		scCommand.Parameters(Ordinals.BagPline8DateEntered).Value = If(BagPline8DateEntered, DBNull.Value)
		scCommand.Parameters(Ordinals.BaggingLine).Value = If(BaggingLine, DBNull.Value)

	End Sub

	Protected Sub SetParamsUpdate(scCommand As SqlClient.SqlCommand)

		' @BagGuid sits at position 0 in CreateUpdate although it comes last in the SQL text.
		' The names bind the text; the positions bind this method.
		scCommand.Parameters(Ordinals.BagGuid).Value = BagGuid
		scCommand.Parameters(Ordinals.BagID).Value = BagID
		scCommand.Parameters(Ordinals.SampleGuid).Value = If(SampleGuid, DBNull.Value)
		scCommand.Parameters(Ordinals.ProductCode).Value = ProductCode
		scCommand.Parameters(Ordinals.BagWeight).Value = BagWeight
		scCommand.Parameters(Ordinals.LocationID).Value = LocationID
		scCommand.Parameters(Ordinals.LoadingDetailID).Value = If(LoadingDetailID, DBNull.Value)
		scCommand.Parameters(Ordinals.TruckID).Value = If(TruckID, DBNull.Value)
		scCommand.Parameters(Ordinals.OrderDetailID).Value = If(OrderDetailID, DBNull.Value)
		scCommand.Parameters(Ordinals.StatusID).Value = If(StatusID, DBNull.Value)
		scCommand.Parameters(Ordinals.BagNote).Value = If(BagNote, DBNull.Value)
		scCommand.Parameters(Ordinals.TrailerID).Value = If(TrailerID, DBNull.Value)
		scCommand.Parameters(Ordinals.IsManuallyCreated).Value = If(IsManuallyCreated, DBNull.Value)
		scCommand.Parameters(Ordinals.BagFC).Value = If(BagFC, DBNull.Value)
		scCommand.Parameters(Ordinals.BagLoadingDatetime).Value = If(BagLoadingDatetime, DBNull.Value)
		scCommand.Parameters(Ordinals.BagLoadingEmployeeID).Value = If(BagLoadingEmployeeID, DBNull.Value)
		scCommand.Parameters(Ordinals.BagPickingDatetime).Value = If(BagPickingDatetime, DBNull.Value)
		scCommand.Parameters(Ordinals.BagPickingEmployeeID).Value = If(BagPickingEmployeeID, DBNull.Value)
		scCommand.Parameters(Ordinals.BagProducedDate).Value = If(BagProducedDate, DBNull.Value)
		scCommand.Parameters(Ordinals.BagPline8DateEntered).Value = If(BagPline8DateEntered, DBNull.Value)
		scCommand.Parameters(Ordinals.BaggingLine).Value = If(BaggingLine, DBNull.Value)

	End Sub

	Protected Sub SetParamsDelete(scCommand As SqlClient.SqlCommand)

		' Position 0 is also the only parameter CreateDelete adds. This depends on
		' Ordinals.BagGuid being 0.
		scCommand.Parameters(Ordinals.BagGuid).Value = BagGuid

	End Sub

	Protected Sub SetRowMerge(drRow As DataRow)

		' Column positions in CreateBulkMergeTable follow Ordinals. The nullable columns
		' accept DBNull because AllowDBNull is True by default.
		drRow(Ordinals.BagGuid) = BagGuid
		drRow(Ordinals.BagID) = BagID
		drRow(Ordinals.SampleGuid) = If(SampleGuid, DBNull.Value)
		drRow(Ordinals.ProductCode) = ProductCode
		drRow(Ordinals.BagWeight) = BagWeight
		drRow(Ordinals.LocationID) = LocationID
		drRow(Ordinals.LoadingDetailID) = If(LoadingDetailID, DBNull.Value)
		drRow(Ordinals.TruckID) = If(TruckID, DBNull.Value)
		drRow(Ordinals.OrderDetailID) = If(OrderDetailID, DBNull.Value)
		drRow(Ordinals.StatusID) = If(StatusID, DBNull.Value)
		drRow(Ordinals.BagNote) = If(BagNote, DBNull.Value)
		drRow(Ordinals.TrailerID) = If(TrailerID, DBNull.Value)
		drRow(Ordinals.IsManuallyCreated) = If(IsManuallyCreated, DBNull.Value)
		drRow(Ordinals.BagFC) = If(BagFC, DBNull.Value)
		drRow(Ordinals.BagLoadingDatetime) = If(BagLoadingDatetime, DBNull.Value)
		drRow(Ordinals.BagLoadingEmployeeID) = If(BagLoadingEmployeeID, DBNull.Value)
		drRow(Ordinals.BagPickingDatetime) = If(BagPickingDatetime, DBNull.Value)
		drRow(Ordinals.BagPickingEmployeeID) = If(BagPickingEmployeeID, DBNull.Value)
		drRow(Ordinals.BagProducedDate) = If(BagProducedDate, DBNull.Value)
		drRow(Ordinals.BagPline8DateEntered) = If(BagPline8DateEntered, DBNull.Value)
		drRow(Ordinals.BaggingLine) = If(BaggingLine, DBNull.Value)

	End Sub

	Protected Sub SetRowDelete(drRow As DataRow)

		' The delete table has BagGuid as its only column, at position 0.
		drRow(Ordinals.BagGuid) = BagGuid

	End Sub

#End Region

#Region "Public Methods"

	''' <summary>
	''' Loads a collection of Bag records.
	''' </summary>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	''' <returns>Collection of all existing records.</returns>
	Public Shared Function LoadAll(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As List(Of DbBag)

		Using cmdSelect As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

			Return LoadFromCommandList(cmdSelect)

		End Using

	End Function

	''' <summary>
	''' Loads existing record based on its Primary Key.
	''' </summary>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	''' <returns>Reference to the object or a null reference if the object was not found.</returns>
	Public Shared Function LoadByID(gBagGuid As System.Guid, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As DbBag

		Using cmdSelect As SqlClient.SqlCommand = CreateSelect( _
			New String() {"[BagGuid] = @BagGuid"}, _
			New SqlClient.SqlParameter() {CreateParam("@BagGuid", SqlDbType.UniqueIdentifier, gBagGuid)}, _
			Nothing, scConnection, stTransaction)
			Return LoadFromCommand(cmdSelect)
		End Using

	End Function

	''' <summary>
	''' Saves Bag record to the database; either inserts or updates a record.
	''' </summary>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	Public Sub Save(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing)

		'Call appropriate method based on whether the record is new or existing.
		If (m_blnIsNew) Then
			Using cmdInsert As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(cmdInsert)
				' If the insert throws, the lines below are not reached, so the record stays
				' new and a retry inserts it again.
				cmdInsert.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf (m_blnIsDirty) Then
			Using cmdUpdate As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(cmdUpdate)
				' The affected row count is not checked. An update that matches no row still
				' clears both flags.
				cmdUpdate.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If

	End Sub

	''' <summary>
	''' Deletes a record from the database.
	''' </summary>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	Public Sub Delete(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing)

		'Only existing records can be deleted.
		If (Not m_blnIsNew) Then

			Using cmdDelete As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(cmdDelete)
				' Deleting does not change m_blnIsNew, so saving the same object again runs an
				' UPDATE, not an INSERT.
				cmdDelete.ExecuteNonQuery()
			End Using

		End If

	End Sub

	''' <summary>
	''' Inserts new records and updates existing records in the database.
	''' </summary>
	''' <param name="lstRecords">The collection of records to be saved.</param>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	''' <returns>The structure containing total number of records affected by the operation and specifically how many records were Inserted, Updated, and Deleted.</returns>
	''' <remarks>Only new or modified (dirty) objects will be saved. All other objects will be ignored.</remarks>
	Public Shared Function Save(lstRecords As List(Of DbBag), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Changes

		'Create a collection of objects that have been modified.
		Dim lnkDirtyRecords As New LinkedList(Of DbBag)()

		' Only modified records to lnkDirtyRecords list
		For Each currRecord As DbBag In lstRecords

			' Clean records are left out, so they are neither written nor counted.
			' __RecordIndex__ then numbers only this subset: for [clean A, dirty B, new C], B
			' is uploaded as 0 and C as 1.
			If (currRecord.m_blnIsNew OrElse currRecord.m_blnIsDirty) Then

				lnkDirtyRecords.AddLast(currRecord)

			End If

		Next

		' Deletes are off, so rows missing from lstRecords stay in the table. An empty dirty
		' set still creates and drops #Source and returns Changes with all counts at 0.
		Return BulkMerge(lnkDirtyRecords.ToArray, True, True, False, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Synchronizes the table in the database with the supplied collection.
	''' </summary>
	''' <param name="lstRecords">The collection of records to be synchronized.</param>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	''' <returns>The structure containing total number of records affected by the operation and specifically how many records were Inserted, Updated, and Deleted.</returns>
	''' <remarks>
	''' Using Sync function will insert new records, update modified records and delete any records 
	''' that were not included in the collection. As a result, the table in the database will contain 
	''' exactly the same records as represented by the supplied collection.
	''' </remarks>
	Public Shared Function Sync(lstRecords As List(Of DbBag), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Changes

		' Every [Bag] row whose BagGuid is absent from lstRecords is deleted, so an empty list
		' deletes all rows. All records are uploaded, clean ones included, and the merge skips
		' those equal to the table.
		Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Deletes one or more records from the database.
	''' </summary>
	''' <param name="lstRecords">The collection of records to be deleted.</param>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	''' <returns>The number of deleted records.</returns>
	Public Shared Function Delete(lstRecords As List(Of DbBag), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Integer

		' Matches on BagGuid only; the other fields of the records play no part. The records'
		' flags are not changed. lstRecords must not be Nothing.
		Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)

	End Function

#End Region

#Region "Bulk Load Methods"

	''' <summary>
	''' Inserts new records and updates existing records in the database. Deletes are optional.
	''' </summary>
	''' <param name="atRecords">The array containing one or more records to be synchronized with the database.</param>
	''' <param name="blnInsert">If set to True, the records that do not exist in the database will be inserted.</param>
	''' <param name="blnUpdate">If set to True, the existing records will be updated in the database.</param>
	''' <param name="blnDelete">If set to True, the database records that were not found in the array will be deleted.</param>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	''' <returns>The structure containing total number of records affected by the operation and specifically how many records were Inserted, Updated, and Deleted.</returns>
	Private Shared Function BulkMerge(atRecords() As DbBag, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes

		Dim stcChanged As Changes

		' The table is created before the Try so that the Finally only drops a table that
		' exists. #Source lives in the connection's session, so creating it fails if an
		' earlier call on the same session left it behind.
		CreateMergeSourceTempTable(scConnection, stTransaction)

		Try
			'Upload values into #Source
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			' Subs : BulkMerge -> UploadMergeRecordsToTemp

			'Create merge statement
			Using scMerge As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				'Execute Merge and process results
				stcChanged = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)

			End Using

		Finally
			' Runs on both success and failure, so the next bulk call on this session can
			' create #Source again.
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		'Update all uploaded records as not dirty.
		For Each currRecord As DbBag In atRecords
			' Reached only when the merge succeeded. After an exception the records keep their
			' flags, and a retry sends them again. Records the merge found unchanged are
			' cleared as well.
			currRecord.m_blnIsNew = False
			currRecord.m_blnIsDirty = False
		Next

		Return stcChanged

	End Function

	''' <summary>
	''' Given an array of records deletes records from the database.
	''' </summary>
	Private Shared Function BulkDelete(atRecords() As DbBag, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Integer

		' An empty list still creates and drops #Source and returns 0.
		CreateDeleteSourceTempTable(scConnection, stTransaction)

		Try

			'Create local table and upload deleted records.
			Using dtDeleted As DataTable = CreateBulkDeleteTable()

				For Each objRecord As DbBag In atRecords
					Dim drRow As DataRow = dtDeleted.NewRow()
					objRecord.SetRowDelete(drRow)
					dtDeleted.Rows.Add(drRow)
				Next

				' Must use the same connection and transaction as the CREATE TABLE, because
				' #Source is visible only in that session. Passing no transaction while one is
				' pending on the connection makes the copy fail.
				Using bcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
					bcCopy.DestinationTableName = "#Source"

					For Each dcColumn As DataColumn In dtDeleted.Columns
						' Mapping by name leaves the __RecordIndex__ identity column of
						' #Source unmapped, so the server fills it. DataTable column names
						' must match the #Source column names exactly.
						bcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next

					bcCopy.WriteToServer(dtDeleted)
				End Using

			End Using

			'Create delete command.
			Using cmdDelete As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				'Delete matching records and return the number of deleted records.
				Return cmdDelete.ExecuteNonQuery()
			End Using

		Finally
			' Drops the single-column #Source so that a later bulk merge or delete can
			' recreate #Source with its own shape.
			DropSourceTempTable(scConnection, stTransaction)
		End Try

	End Function

	''' <summary>
	''' Reads merge command results and returns statistics about changed records.
	''' </summary>
	''' <param name="atRecords">The array of records being merged in the database.</param>
	''' <param name="scMerge">Command used for the merge operation.</param>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	''' <returns>The structure containing total number of records affected by the operation and specifically how many records were Inserted, Updated, and Deleted.</returns>
	Private Shared Function ProcessMerge(atRecords() As DbBag, scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes

		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer

		' The counts come from OUTPUT rows, not from the records passed in. A matched record
		' whose values all equal the table row produces no row and is counted nowhere. For
		' example, 5 uploaded records with 2 new, 1 changed and 2 identical give Inserted 2,
		' Updated 1, Total 3.
		Using drReader As SqlClient.SqlDataReader = scMerge.ExecuteReader()

			Try

				Do While drReader.Read()
					' $action yields INSERT, UPDATE or DELETE in upper case. ToLower together
					' with Option Compare Text makes the match case-insensitive. Column 0 is
					' __Action__.
					Select Case CStr(drReader(0)).ToLower()
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				Loop

			Finally
				drReader.Close()

			End Try

		End Using

		'Return merge statistics.
		Return New Changes(intInserted, intUpdated, intDeleted)

	End Function

	''' <summary>
	''' Uploads collection of records into #Source temporary table.
	''' </summary>
	Private Shared Sub UploadMergeRecordsToTemp(atRecords() As DbBag, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

		'Create and fill table with values.
		Using dtRecords As DataTable = CreateBulkMergeTable()

			For Each objRecord As DbBag In atRecords
				Dim drRow As DataRow = dtRecords.NewRow()
				objRecord.SetRowMerge(drRow)
				dtRecords.Rows.Add(drRow)
			Next

			Using bcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
				bcCopy.DestinationTableName = "#Source"

				For Each dcColumn As DataColumn In dtRecords.Columns
					bcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next

				bcCopy.WriteToServer(dtRecords)
			End Using

		End Using

	End Sub

	''' <summary>
	''' Creates, but does not populate, temporary table used during Bulk Merge.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

		' __RecordIndex__ is an IDENTITY starting at 0 with a step of 1, filled by the server
		' as rows arrive. DECIMAL(29,9) holds up to 20 digits before the point and 9 after it.
		' DATETIME cannot hold Date.MinValue, and a Date outside its range fails the upload.
		Using cmdCreate As SqlClient.SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([BagGuid] UNIQUEIDENTIFIER, [BagID] VARCHAR(MAX), [SampleGuid] UNIQUEIDENTIFIER, [ProductCode] NVARCHAR(MAX), [BagWeight] DECIMAL(29,9), [LocationID] UNIQUEIDENTIFIER, [LoadingDetailID] UNIQUEIDENTIFIER, [TruckID] UNIQUEIDENTIFIER, [OrderDetailID] UNIQUEIDENTIFIER, [StatusID] UNIQUEIDENTIFIER, [BagNote] NVARCHAR(MAX), [TrailerID] UNIQUEIDENTIFIER, [IsManuallyCreated] BIT, [BagFC] DECIMAL(29,9), [BagLoadingDatetime] DATETIME, [BagLoadingEmployeeID] UNIQUEIDENTIFIER, [BagPickingDatetime] DATETIME, [BagPickingEmployeeID] UNIQUEIDENTIFIER, [BagProducedDate] DATETIME, [BagPline8DateEntered] DATETIME, [BaggingLine] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)
			cmdCreate.ExecuteNonQuery()
		End Using

	End Sub

	''' <summary>
	''' Creates, but does not populate, temporary table used during Bulk Delete.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

		' Uses the same table name as the merge table but has a single column. Only one of the
		' two can exist at a time on a session.
		Using cmdCreate As SqlClient.SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([BagGuid] UNIQUEIDENTIFIER)", scConnection, stTransaction)
			cmdCreate.ExecuteNonQuery()
		End Using

	End Sub

	''' <summary>
	''' Drops the temporary table creatd by CreateTempSourceTable
	''' </summary>
	''' <remarks>The reason this function does not use DROP IF EXISTS is there is a possibility that 
	''' #Source temp table exists but in a different scope/session. So this would fail. If #Source
	''' existed before Bulk Save call it would be automatically dropped by SQL server when its session
	''' ended or would be re-used by the bulk command. However, If a previous bulk save failed to drop 
	''' the table, any subsequent Bulk Save calls on the same session will fail as long as the failed bulk copy fails.
	''' </remarks>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

		Using cmdDrop As SqlClient.SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)
			cmdDrop.ExecuteNonQuery()
		End Using

	End Sub

	''' <summary>
	''' Creates a table schema for Bulk Merge operations.
	''' </summary>
	Private Shared Function CreateBulkMergeTable() As DataTable

		' Column order must follow Ordinals, because SetRowMerge writes by index. Column names
		' must match #Source for the by-name bulk copy mappings.
		Dim dtRecords As New DataTable("Bag")

		With dtRecords.Columns
			.Add("BagGuid", GetType(System.Guid))
			.Add("BagID", GetType(String))
			.Add("SampleGuid", GetType(System.Guid))
			.Add("ProductCode", GetType(String))
			.Add("BagWeight", GetType(Decimal))
			.Add("LocationID", GetType(System.Guid))
			.Add("LoadingDetailID", GetType(System.Guid))
			.Add("TruckID", GetType(System.Guid))
			.Add("OrderDetailID", GetType(System.Guid))
			.Add("StatusID", GetType(System.Guid))
			.Add("BagNote", GetType(String))
			.Add("TrailerID", GetType(System.Guid))
			.Add("IsManuallyCreated", GetType(Boolean))
			.Add("BagFC", GetType(Decimal))
			.Add("BagLoadingDatetime", GetType(Date))
			.Add("BagLoadingEmployeeID", GetType(System.Guid))
			.Add("BagPickingDatetime", GetType(Date))
			.Add("BagPickingEmployeeID", GetType(System.Guid))
			.Add("BagProducedDate", GetType(Date))
			.Add("BagPline8DateEntered", GetType(Date))
			.Add("BaggingLine", GetType(String))
		End With

		Return dtRecords

	End Function

	''' <summary>
	''' Creates a table schema for Bulk Delete operations.
	''' </summary>
	Private Shared Function CreateBulkDeleteTable() As DataTable

		Dim dtRecords As New DataTable("Bag")

		With dtRecords.Columns
			.Add("BagGuid", GetType(System.Guid))
		End With

		Return dtRecords

	End Function

	''' <summary>
	''' Loads an object from the database based on the SELECT SQL statement contained in scCommand object.
	''' </summary>
	''' <param name="scCommand">SqlCommand with SELECT SQL statement used to retrieve a record.</param>
	''' <returns>Reference to the object or a null reference if the object was not found.</returns>
	Protected Shared Function LoadFromCommand(scCommand As SqlClient.SqlCommand) As DbBag

		Dim objRecord As DbBag = Nothing

		Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()

			Try

				' Only the first row is read, and any further rows are ignored. Nothing is
				' returned when there are no rows.
				If (drReader.Read()) Then objRecord = New DbBag(drReader)

			Finally
				drReader.Close()
			End Try

		End Using

		Return objRecord

	End Function

	''' <summary>
	''' Loads a collection of objects based on the SELECT SQL statement contained in scCommand object.
	''' </summary>
	''' <param name="scCommand">SqlCommand with SELECT SQL statement used to retrieve a record.</param>
	''' <returns>Collection of retrieved objects.</returns>
	Protected Shared Function LoadFromCommandList(scCommand As SqlClient.SqlCommand) As List(Of DbBag)

		Dim lstResults As New List(Of DbBag)

		Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()

			Try

				Do While drReader.Read()
					lstResults.Add(New DbBag(drReader))
				Loop

			Finally
				drReader.Close()
			End Try

		End Using

		Return lstResults

	End Function

	''' <summary>
	''' Convenience function for creating parameters.
	''' </summary>
	''' <param name="strName">Name of the parameter to be created.</param>
	''' <param name="sdtType">Type of the parameter to be created.</param>
	''' <param name="objValue">Value for the parameter.</param>
	''' <returns>The SqlParameter object.</returns>
	''' <remarks>Calling CreateParam("@Value", SqlDbType.Int, intID) is much easier than creating a separate parameter object, assigning type and value</remarks>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlClient.SqlParameter

		Dim spParam As New SqlClient.SqlParameter(strName, sdtType)
		spParam.Value = objValue

		Return spParam

	End Function

	''' <summary>
	''' Creates SqlCommand object initialized with SELECT SQL statement for Bag ordered and filtered according to provided parameters.
	''' </summary>
	''' <param name="astrWhere">Array of WHERE statements to be used to filter records.</param>
	''' <param name="aspParams">Array of parameters used in the WHERE statements.</param>
	''' <param name="astrSort">Array containing names of fields to be used for ordering returned records or a null reference if records are to be ordered by primary key.</param>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <returns>The SqlCommand with SQL/parameters added.</returns>
	Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlClient.SqlParameter, astrSort() As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		'Initialize SQL statement
		Dim strSelect As String = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC], [BagLoadingDatetime], [BagLoadingEmployeeID], [BagPickingDatetime], [BagPickingEmployeeID], [BagProducedDate], [BagPline8DateEntered], [BaggingLine]" & vbCrLf & _
			"FROM [Bag]"

		'Add WHERE clause if present
		If (Not (astrWhere) Is Nothing AndAlso astrWhere.Length > 0) Then
			' Each condition is wrapped in parentheses so that an OR inside one cannot leak
			' out. For example, {"A = 1", "B = 2 OR C = 3"} gives WHERE (A = 1) AND (B = 2 OR
			' C = 3). Conditions are SQL text, and values must go through aspParams.
			strSelect &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If

		'Add ORDER clause if present
		If (Not (astrSort) Is Nothing AndAlso astrSort.Length > 0) Then
			' Sort entries are SQL text as well. With none, there is no ORDER BY, and the row
			' order is whatever the server returns.
			strSelect &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If

		Dim cmdSelect As SqlClient.SqlCommand = SqlCommandFactory.Create(strSelect, scConnection, stTransaction)

		If (Not (aspParams) Is Nothing AndAlso aspParams.Length > 0) Then
			' The caller's parameter objects are attached as they are. A SqlParameter can
			' belong to only one parameter collection at a time, so the array cannot be reused
			' on another live command.
			cmdSelect.Parameters.AddRange(aspParams)
		End If

		Return cmdSelect

	End Function

	''' <summary>
	''' Creates SqlCommand object initialized with INSERT SQL statement for Bag.
	''' </summary>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	''' <returns>The SqlCommand object.</returns>
	Private Shared Function CreateInsert(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		Dim strInsert As String = "INSERT INTO [Bag] ([BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC], [BagLoadingDatetime], [BagLoadingEmployeeID], [BagPickingDatetime], [BagPickingEmployeeID], [BagProducedDate], [BagPline8DateEntered], [BaggingLine])" & vbCrLf & _
			"VALUES (@BagGuid, @BagID, @SampleGuid, @ProductCode, @BagWeight, @LocationID, @LoadingDetailID, @TruckID, @OrderDetailID, @StatusID, @BagNote, @TrailerID, @IsManuallyCreated, @BagFC, @BagLoadingDatetime, @BagLoadingEmployeeID, @BagPickingDatetime, @BagPickingEmployeeID, @BagProducedDate, @BagPline8DateEntered, @BaggingLine)"

		Dim cmdInsert As SqlClient.SqlCommand = SqlCommandFactory.Create(strInsert, scConnection, stTransaction)

		' Added in Ordinals order because SetParamsInsert sets values by position.
		cmdInsert.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier)
		cmdInsert.Parameters.Add("@BagID", SqlDbType.NVarChar)
		cmdInsert.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier)
		cmdInsert.Parameters.Add("@ProductCode", SqlDbType.NVarChar)
		cmdInsert.Parameters.Add("@BagWeight", SqlDbType.Decimal)
		cmdInsert.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier)
		cmdInsert.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier)
		cmdInsert.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier)
		cmdInsert.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier)
		cmdInsert.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier)
		cmdInsert.Parameters.Add("@BagNote", SqlDbType.NVarChar)
		cmdInsert.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier)
		cmdInsert.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit)
		cmdInsert.Parameters.Add("@BagFC", SqlDbType.Decimal)
		cmdInsert.Parameters.Add("@BagLoadingDatetime", SqlDbType.DateTime)
		cmdInsert.Parameters.Add("@BagLoadingEmployeeID", SqlDbType.UniqueIdentifier)
		cmdInsert.Parameters.Add("@BagPickingDatetime", SqlDbType.DateTime)
		cmdInsert.Parameters.Add("@BagPickingEmployeeID", SqlDbType.UniqueIdentifier)
		cmdInsert.Parameters.Add("@BagProducedDate", SqlDbType.DateTime)
		cmdInsert.Parameters.Add("@BagPline8DateEntered", SqlDbType.DateTime)
		cmdInsert.Parameters.Add("@BaggingLine", SqlDbType.NVarChar)

		Return cmdInsert

	End Function

	''' <summary>
	''' Creates SqlCommand object initialized with UPDATE SQL statement for Bag.
	''' </summary>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	''' <returns>The SqlCommand object.</returns>
	Private Shared Function CreateUpdate(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		Dim strUpdate As String = "UPDATE [Bag]" & vbCrLf & _
			"SET [BagID] = @BagID, [SampleGuid] = @SampleGuid, [ProductCode] = @ProductCode, [BagWeight] = @BagWeight, [LocationID] = @LocationID, [LoadingDetailID] = @LoadingDetailID, [TruckID] = @TruckID, [OrderDetailID] = @OrderDetailID, [StatusID] = @StatusID, [BagNote] = @BagNote, [TrailerID] = @TrailerID, [IsManuallyCreated] = @IsManuallyCreated, [BagFC] = @BagFC, [BagLoadingDatetime] = @BagLoadingDatetime, [BagLoadingEmployeeID] = @BagLoadingEmployeeID, [BagPickingDatetime] = @BagPickingDatetime, [BagPickingEmployeeID] = @BagPickingEmployeeID, [BagProducedDate] = @BagProducedDate, [BagPline8DateEntered] = @BagPline8DateEntered, [BaggingLine] = @BaggingLine" & vbCrLf & _
			"WHERE ([BagGuid] = @BagGuid)"

		Dim cmdUpdate As SqlClient.SqlCommand = SqlCommandFactory.Create(strUpdate, scConnection, stTransaction)

		' Same order as CreateInsert, so that SetParamsUpdate can use the Ordinals positions.
		cmdUpdate.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier)
		cmdUpdate.Parameters.Add("@BagID", SqlDbType.NVarChar)
		cmdUpdate.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier)
		cmdUpdate.Parameters.Add("@ProductCode", SqlDbType.NVarChar)
		cmdUpdate.Parameters.Add("@BagWeight", SqlDbType.Decimal)
		cmdUpdate.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier)
		cmdUpdate.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier)
		cmdUpdate.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier)
		cmdUpdate.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier)
		cmdUpdate.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier)
		cmdUpdate.Parameters.Add("@BagNote", SqlDbType.NVarChar)
		cmdUpdate.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier)
		cmdUpdate.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit)
		cmdUpdate.Parameters.Add("@BagFC", SqlDbType.Decimal)
		cmdUpdate.Parameters.Add("@BagLoadingDatetime", SqlDbType.DateTime)
		cmdUpdate.Parameters.Add("@BagLoadingEmployeeID", SqlDbType.UniqueIdentifier)
		cmdUpdate.Parameters.Add("@BagPickingDatetime", SqlDbType.DateTime)
		cmdUpdate.Parameters.Add("@BagPickingEmployeeID", SqlDbType.UniqueIdentifier)
		cmdUpdate.Parameters.Add("@BagProducedDate", SqlDbType.DateTime)
		cmdUpdate.Parameters.Add("@BagPline8DateEntered", SqlDbType.DateTime)
		cmdUpdate.Parameters.Add("@BaggingLine", SqlDbType.NVarChar)

		Return cmdUpdate

	End Function

	''' <summary>
	''' Creates SqlCommand object initialized with DELETE SQL statement for Bag.
	''' </summary>
	''' <param name="scConnection">The SqlConnection object to be used by the function. The connection must be open and valid.</param>
	''' <param name="stTransaction">The SqlTransaction object to be used by the function or a null reference if the function is not to be executed within the scope of an existing transaction.</param>
	''' <returns>The SqlCommand object.</returns>
	Private Shared Function CreateDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		Dim strDelete As String = "DELETE FROM [Bag]" & vbCrLf & _
			"WHERE [BagGuid] = @BagGuid"

		Dim cmdDelete As SqlClient.SqlCommand = SqlCommandFactory.Create(strDelete, scConnection, stTransaction)

		cmdDelete.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier)

		Return cmdDelete

	End Function

	''' <summary>
	''' Builds one batch: a MERGE from #Source into [Bag] matched on BagGuid, with its OUTPUT
	''' returned as a result set. With all three flags False the statement has no WHEN clause,
	''' and the server rejects it. The list must not hold two records with the same BagGuid,
	''' because MERGE rejects a target row matched more than once.
	''' </summary>
	Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		' OUTPUT is captured into a table variable and then selected, rather than returned
		' directly. OUTPUT without INTO is not allowed when the target table has enabled
		' triggers.
		Dim strMerge As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
			"MERGE INTO [Bag] AS d" & vbCrLf & _
			"USING [#Source] AS s" & vbCrLf & _
			"ON (d.[BagGuid] = s.[BagGuid])" & vbCrLf

		If (Not (astrPartitionFields) Is Nothing AndAlso astrPartitionFields.Length > 0) Then
			' Extra match conditions narrow the ON clause. For example, {"LocationID"} appends
			' AND (d.[LocationID] = s.[LocationID]). The names are placed in the SQL text, so
			' they must be plain column names of [Bag].
			strMerge &= "AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d.[" & strField & "] = s.[" & strField & "]").ToArray) & ")" & vbCrLf
		End If

		If (blnInsert) Then
			strMerge &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
			strMerge &= "    THEN INSERT ([BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC], [BagLoadingDatetime], [BagLoadingEmployeeID], [BagPickingDatetime], [BagPickingEmployeeID], [BagProducedDate], [BagPline8DateEntered], [BaggingLine])" & vbCrLf
			strMerge &= "    VALUES (s.[BagGuid], s.[BagID], s.[SampleGuid], s.[ProductCode], s.[BagWeight], s.[LocationID], s.[LoadingDetailID], s.[TruckID], s.[OrderDetailID], s.[StatusID], s.[BagNote], s.[TrailerID], s.[IsManuallyCreated], s.[BagFC], s.[BagLoadingDatetime], s.[BagLoadingEmployeeID], s.[BagPickingDatetime], s.[BagPickingEmployeeID], s.[BagProducedDate], s.[BagPline8DateEntered], s.[BaggingLine])" & vbCrLf
		End If

		If (blnDelete) Then

			If (Not (astrPartitionFields) Is Nothing AndAlso astrPartitionFields.Length > 0) Then
				' With partition fields, only target rows whose fields equal the @<field>
				' parameters are deleted, e.g. d.[LocationID] = @LocationID. This method adds
				' no such parameters, so the caller must add them to the returned command
				' before executing it.
				strMerge &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d.[" & strField & "] = @" & strField).ToArray) & ")" & vbCrLf
			Else
				' Without partition fields, every [Bag] row whose BagGuid is absent from
				' #Source is deleted.
				strMerge &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
			End If

			strMerge &= "    THEN DELETE" & vbCrLf

		End If

		If (blnUpdate) Then
			' Only rows where some column differs are updated. Each test treats NULL against
			' NULL as equal and NULL against a value as different; a plain <> would miss that
			' second case, because any comparison with NULL is unknown. COLLATE
			' DATABASE_DEFAULT puts both sides of the string tests on one collation. #Source
			' columns take the tempdb default, and comparing two differing collations raises a
			' conflict error. Under a case-insensitive database collation, a change in letter
			' case alone counts as no change and is not written.
			strMerge &= "WHEN MATCHED AND ((NOT ((d.[BagID] IS NOT NULL AND s.[BagID] IS NOT NULL AND d.[BagID] COLLATE DATABASE_DEFAULT = s.[BagID] COLLATE DATABASE_DEFAULT) OR (d.[BagID] IS NULL AND s.[BagID] IS NULL))) OR (NOT ((d.[SampleGuid] IS NOT NULL AND s.[SampleGuid] IS NOT NULL AND d.[SampleGuid] = s.[SampleGuid]) OR (d.[SampleGuid] IS NULL AND s.[SampleGuid] IS NULL))) OR (NOT ((d.[ProductCode] IS NOT NULL AND s.[ProductCode] IS NOT NULL AND d.[ProductCode] COLLATE DATABASE_DEFAULT = s.[ProductCode] COLLATE DATABASE_DEFAULT) OR (d.[ProductCode] IS NULL AND s.[ProductCode] IS NULL))) OR (NOT ((d.[BagWeight] IS NOT NULL AND s.[BagWeight] IS NOT NULL AND d.[BagWeight] = s.[BagWeight]) OR (d.[BagWeight] IS NULL AND s.[BagWeight] IS NULL))) OR (NOT ((d.[LocationID] IS NOT NULL AND s.[LocationID] IS NOT NULL AND d.[LocationID] = s.[LocationID]) OR (d.[LocationID] IS NULL AND s.[LocationID] IS NULL))) OR (NOT ((d.[LoadingDetailID] IS NOT NULL AND s.[LoadingDetailID] IS NOT NULL AND d.[LoadingDetailID] = s.[LoadingDetailID]) OR (d.[LoadingDetailID] IS NULL AND s.[LoadingDetailID] IS NULL))) OR (NOT ((d.[TruckID] IS NOT NULL AND s.[TruckID] IS NOT NULL AND d.[TruckID] = s.[TruckID]) OR (d.[TruckID] IS NULL AND s.[TruckID] IS NULL))) OR (NOT ((d.[OrderDetailID] IS NOT NULL AND s.[OrderDetailID] IS NOT NULL AND d.[OrderDetailID] = s.[OrderDetailID]) OR (d.[OrderDetailID] IS NULL AND s.[OrderDetailID] IS NULL))) OR (NOT ((d.[StatusID] IS NOT NULL AND s.[StatusID] IS NOT NULL AND d.[StatusID] = s.[StatusID]) OR (d.[StatusID] IS NULL AND s.[StatusID] IS NULL))) OR (NOT ((d.[BagNote] IS NOT NULL AND s.[BagNote] IS NOT NULL AND d.[BagNote] COLLATE DATABASE_DEFAULT = s.[BagNote] COLLATE DATABASE_DEFAULT) OR (d.[BagNote] IS NULL AND s.[BagNote] IS NULL))) OR (NOT ((d.[TrailerID] IS NOT NULL AND s.[TrailerID] IS NOT NULL AND d.[TrailerID] = s.[TrailerID]) OR (d.[TrailerID] IS NULL AND s.[TrailerID] IS NULL))) OR (NOT ((d.[IsManuallyCreated] IS NOT NULL AND s.[IsManuallyCreated] IS NOT NULL AND d.[IsManuallyCreated] = s.[IsManuallyCreated]) OR (d.[IsManuallyCreated] IS NULL AND s.[IsManuallyCreated] IS NULL))) OR (NOT ((d.[BagFC] IS NOT NULL AND s.[BagFC] IS NOT NULL AND d.[BagFC] = s.[BagFC]) OR (d.[BagFC] IS NULL AND s.[BagFC] IS NULL))) OR (NOT ((d.[BagLoadingDatetime] IS NOT NULL AND s.[BagLoadingDatetime] IS NOT NULL AND d.[BagLoadingDatetime] = s.[BagLoadingDatetime]) OR (d.[BagLoadingDatetime] IS NULL AND s.[BagLoadingDatetime] IS NULL))) OR (NOT ((d.[BagLoadingEmployeeID] IS NOT NULL AND s.[BagLoadingEmployeeID] IS NOT NULL AND d.[BagLoadingEmployeeID] = s.[BagLoadingEmployeeID]) OR (d.[BagLoadingEmployeeID] IS NULL AND s.[BagLoadingEmployeeID] IS NULL))) OR (NOT ((d.[BagPickingDatetime] IS NOT NULL AND s.[BagPickingDatetime] IS NOT NULL AND d.[BagPickingDatetime] = s.[BagPickingDatetime]) OR (d.[BagPickingDatetime] IS NULL AND s.[BagPickingDatetime] IS NULL))) OR (NOT ((d.[BagPickingEmployeeID] IS NOT NULL AND s.[BagPickingEmployeeID] IS NOT NULL AND d.[BagPickingEmployeeID] = s.[BagPickingEmployeeID]) OR (d.[BagPickingEmployeeID] IS NULL AND s.[BagPickingEmployeeID] IS NULL))) OR (NOT ((d.[BagProducedDate] IS NOT NULL AND s.[BagProducedDate] IS NOT NULL AND d.[BagProducedDate] = s.[BagProducedDate]) OR (d.[BagProducedDate] IS NULL AND s.[BagProducedDate] IS NULL))) OR (NOT ((d.[BagPline8DateEntered] IS NOT NULL AND s.[BagPline8DateEntered] IS NOT NULL AND d.[BagPline8DateEntered] = s.[BagPline8DateEntered]) OR (d.[BagPline8DateEntered] IS NULL AND s.[BagPline8DateEntered] IS NULL))) OR (NOT ((d.[BaggingLine] IS NOT NULL AND s.[BaggingLine] IS NOT NULL AND d.[BaggingLine] COLLATE DATABASE_DEFAULT = s.[BaggingLine] COLLATE DATABASE_DEFAULT) OR (d.[BaggingLine] IS NULL AND s.[BaggingLine] IS NULL))))" & vbCrLf
			' BagGuid is not assigned here because it is the match key.
			strMerge &= "    THEN UPDATE SET d.[BagID] = s.[BagID], d.[SampleGuid] = s.[SampleGuid], d.[ProductCode] = s.[ProductCode], d.[BagWeight] = s.[BagWeight], d.[LocationID] = s.[LocationID], d.[LoadingDetailID] = s.[LoadingDetailID], d.[TruckID] = s.[TruckID], d.[OrderDetailID] = s.[OrderDetailID], d.[StatusID] = s.[StatusID], d.[BagNote] = s.[BagNote], d.[TrailerID] = s.[TrailerID], d.[IsManuallyCreated] = s.[IsManuallyCreated], d.[BagFC] = s.[BagFC], d.[BagLoadingDatetime] = s.[BagLoadingDatetime], d.[BagLoadingEmployeeID] = s.[BagLoadingEmployeeID], d.[BagPickingDatetime] = s.[BagPickingDatetime], d.[BagPickingEmployeeID] = s.[BagPickingEmployeeID], d.[BagProducedDate] = s.[BagProducedDate], d.[BagPline8DateEntered] = s.[BagPline8DateEntered], d.[BaggingLine] = s.[BaggingLine]" & vbCrLf
		End If

		' One row is captured for each affected target row. For a delete by source there is no
		' source row, so its __RecordIndex__ comes back NULL.
		strMerge &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
		strMerge &= "SELECT * FROM @Output"

		Return SqlCommandFactory.Create(strMerge, scConnection, stTransaction)

	End Function

	Private Shared Function CreateBulkDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

		' A BagGuid that appears twice in #Source still removes its row once. The returned
		' count is the number of rows actually removed, so records with no row in the table
		' add 0.
		Dim strDelete As String = "DELETE d" & vbCrLf & _
			"FROM [Bag] d" & vbCrLf & _
			"INNER JOIN [#Source] s ON d.[BagGuid] = s.[BagGuid]"

		Return SqlCommandFactory.Create(strDelete, scConnection, stTransaction)

	End Function

#End Region

#Region "Ordinals"

	''' <summary>
	''' Defines the order of columns returned by selects in this object.
	''' </summary>
	Protected NotInheritable Class Ordinals
		''' <summary>
		''' These positions index three things at once: the reader columns of the SELECT built
		''' by CreateSelect, the parameter positions in CreateInsert and CreateUpdate, and the
		''' DataRow columns in CreateBulkMergeTable. Adding or moving a column means changing
		''' all of them in the same order. BagGuid must stay 0 because the delete command and
		''' the delete table each hold only that one parameter or column, at position 0.
		''' </summary>
		Public Const BagGuid As Integer = 0
		Public Const BagID As Integer = 1
		Public Const SampleGuid As Integer = 2
		Public Const ProductCode As Integer = 3
		Public Const BagWeight As Integer = 4
		Public Const LocationID As Integer = 5
		Public Const LoadingDetailID As Integer = 6
		Public Const TruckID As Integer = 7
		Public Const OrderDetailID As Integer = 8
		Public Const StatusID As Integer = 9
		Public Const BagNote As Integer = 10
		Public Const TrailerID As Integer = 11
		Public Const IsManuallyCreated As Integer = 12
		Public Const BagFC As Integer = 13
		Public Const BagLoadingDatetime As Integer = 14
		Public Const BagLoadingEmployeeID As Integer = 15
		Public Const BagPickingDatetime As Integer = 16
		Public Const BagPickingEmployeeID As Integer = 17
		Public Const BagProducedDate As Integer = 18
		Public Const BagPline8DateEntered As Integer = 19
		Public Const BaggingLine As Integer = 20

		Private Sub New()
		End Sub
	End Class

#End Region

#Region "Changes"

	''' <summary>
	''' Statistics of records affected by a bulk operation.
	''' </summary>
	Public Structure Changes
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Deleted As Integer

		Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
			' Total is the sum of the three counts. For example, 3 inserted, 2 updated and 1
			' deleted give a Total of 6. A default Changes has all four fields at 0.
			Total = intInserted + intUpdated + intDeleted
			Inserted = intInserted
			Updated = intUpdated
			Deleted = intDeleted
		End Sub
	End Structure

#End Region

#Region "Async Methods"

	Public Shared Async Function LoadByIDAsync(gBagGuid As System.Guid, scConnection As SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbBag)

		Using cmdSelect As SqlCommand = CreateSelect(
			New String() {"[BagGuid] = @BagGuid"},
			New SqlParameter() {CreateParam("@BagGuid", SqlDbType.UniqueIdentifier, gBagGuid)},
			Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(cmdSelect)
		End Using

	End Function

	''' <summary>
	''' Same flag rules as Save. The flags are cleared only after the awaited command completes
	''' without an exception.
	''' </summary>
	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task

		'Call appropriate method based on whether the record is new or existing.
		If (m_blnIsNew) Then
			Using cmdInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(cmdInsert)
				Await cmdInsert.ExecuteNonQueryAsync()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf (m_blnIsDirty) Then
			Using cmdUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(cmdUpdate)
				Await cmdUpdate.ExecuteNonQueryAsync()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If

	End Function

	Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task

		'Only existing records can be deleted.
		If (Not m_blnIsNew) Then

			Using cmdDelete As SqlCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(cmdDelete)
				Await cmdDelete.ExecuteNonQueryAsync()
			End Using

		End If

	End Function

	Public Shared Async Function SaveAsync(lstRecords As List(Of DbBag), scConnection As SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)

		'Create a collection of objects that have been modified.
		Dim lnkDirtyRecords As New LinkedList(Of DbBag)()

		' Only modified records to lnkDirtyRecords list
		For Each currRecord As DbBag In lstRecords

			If (currRecord.m_blnIsNew OrElse currRecord.m_blnIsDirty) Then

				lnkDirtyRecords.AddLast(currRecord)

			End If

		Next

		Return Await BulkMergeAsync(lnkDirtyRecords.ToArray, True, True, False, scConnection, stTransaction)

	End Function

	Public Shared Async Function SyncAsync(lstRecords As List(Of DbBag), scConnection As SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)

		Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)

	End Function

	Public Shared Async Function DeleteAsync(lstRecords As List(Of DbBag), scConnection As SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)

		Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Mirrors BulkMerge: the upload and the final drop run synchronously, and the other steps
	''' are awaited. Records are flagged clean only after the awaited merge completes.
	''' </summary>
	Private Shared Async Function BulkMergeAsync(atRecords() As DbBag, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)

		Dim stcChanged As Changes

		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

		Try
			'Upload values into #Source
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			' Subs : BulkMerge -> UploadMergeRecordsToTemp

			'Create merge statement
			Using scMerge As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				'Execute Merge and process results
				stcChanged = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)

			End Using

		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try

		'Update all uploaded records as not dirty.
		For Each currRecord As DbBag In atRecords
			currRecord.m_blnIsNew = False
			currRecord.m_blnIsDirty = False
		Next

		Return stcChanged

	End Function

	''' <summary>
	''' Given an array of records deletes records from the database.
	''' </summary>
	Private Shared Async Function BulkDeleteAsync(atRecords() As DbBag, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Integer)

		' Same create-before-Try order as BulkDelete, so the Finally drops only a table that
		' was created.
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

		Try

			'Create local table and upload deleted records.
			Using dtDeleted As DataTable = CreateBulkDeleteTable()

				For Each objRecord As DbBag In atRecords
					Dim drRow As DataRow = dtDeleted.NewRow()
					objRecord.SetRowDelete(drRow)
					dtDeleted.Rows.Add(drRow)
				Next

				Using bcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
					bcCopy.DestinationTableName = "#Source"

					For Each dcColumn As DataColumn In dtDeleted.Columns
						bcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next

					bcCopy.WriteToServer(dtDeleted)
				End Using

			End Using

			'Create delete command.
			Using cmdDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				'Delete matching records and return the number of deleted records.
				Return Await cmdDelete.ExecuteNonQueryAsync()
			End Using

		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try

	End Function

	''' <summary>
	''' Reads merge command results and returns statistics about changed records.
	''' </summary>
	''' <param name="atRecords">Array of merged records.</param>
	''' <param name="scMerge">Command used for the merge operation.</param>
	''' <returns>The structure containing total number of records affected by the operation and specifically how many records were Inserted, Updated, and Deleted.</returns>
	Private Shared Async Function ProcessMergeAsync(atRecords() As DbBag, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)

		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer

		Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()

			Try

				Do While Await drReader.ReadAsync()
					Select Case CStr(drReader(0)).ToLower()
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				Loop

			Finally
				drReader.Close()
			End Try

		End Using

		'Return merge statistics.
		Return New Changes(intInserted, intUpdated, intDeleted)

	End Function

	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task

		Using cmdCreate As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([BagGuid] UNIQUEIDENTIFIER, [BagID] VARCHAR(MAX), [SampleGuid] UNIQUEIDENTIFIER, [ProductCode] NVARCHAR(MAX), [BagWeight] DECIMAL(29,9), [LocationID] UNIQUEIDENTIFIER, [LoadingDetailID] UNIQUEIDENTIFIER, [TruckID] UNIQUEIDENTIFIER, [OrderDetailID] UNIQUEIDENTIFIER, [StatusID] UNIQUEIDENTIFIER, [BagNote] NVARCHAR(MAX), [TrailerID] UNIQUEIDENTIFIER, [IsManuallyCreated] BIT, [BagFC] DECIMAL(29,9), [BagLoadingDatetime] DATETIME, [BagLoadingEmployeeID] UNIQUEIDENTIFIER, [BagPickingDatetime] DATETIME, [BagPickingEmployeeID] UNIQUEIDENTIFIER, [BagProducedDate] DATETIME, [BagPline8DateEntered] DATETIME, [BaggingLine] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)
			Await cmdCreate.ExecuteNonQueryAsync()
		End Using

	End Function

	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task

		Using cmdCreate As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([BagGuid] UNIQUEIDENTIFIER)", scConnection, stTransaction)
			Await cmdCreate.ExecuteNonQueryAsync()
		End Using

	End Function

	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task

		Using cmdDrop As SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)
			Await cmdDrop.ExecuteNonQueryAsync()
		End Using

	End Function

	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbBag)

		Dim objRecord As DbBag = Nothing

		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

			Try

				If (Await drReader.ReadAsync()) Then objRecord = New DbBag(drReader)

			Finally
				drReader.Close()
			End Try

		End Using

		Return objRecord

	End Function

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbBag))

		Dim lstResults As New List(Of DbBag)

		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

			Try

				Do While Await drReader.ReadAsync()
					lstResults.Add(New DbBag(drReader))
				Loop

			Finally
				drReader.Close()
			End Try

		End Using

		Return lstResults

	End Function

	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of DbBag))

		Using cmdSelect As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

			Return Await LoadFromCommandListAsync(cmdSelect)

		End Using

	End Function

#End Region

End Class
