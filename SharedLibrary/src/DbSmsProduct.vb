Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One SMS Product row with change tracking: new records are inserted on save and take their new ID,
''' loaded ones are updated only when changed. The list save stages the records in the session's #Source table.
''' </summary>
Public Class DbSmsProduct
	Implements INotifyPropertyChanged

#Region " Constants "

	''' <summary>
	''' Command timeout in seconds, shared by every command built in this class: 30000 s is 500
	''' minutes, or 8 h 20 min, before ADO.NET gives up on a query, merge, bulk create or drop.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000
	''' <summary>
	''' The same name has to appear in three places: the DataTable column built by
	''' CreateBulkMergeTable, the MATCHED condition built by CreateBulkMerge, and the literal CREATE
	''' TABLE text for #Source. If you rename the constant without also changing that literal, the
	''' name-based bulk-copy mapping no longer matches.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

#End Region

#Region " Class Member Declarations "

	''' <summary>
	''' Used only by CreateSelect to build the column list, in bracketed form so that the names are
	''' quoted in the SQL. It holds 65 names, ProductID first. The reader constructor finds columns
	''' by name through Ordinals, not by position, so the order here does not have to match any
	''' other list.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = {"[ProductID]", "[ProductPLUCode]", "[ProductAccountingCode]", "[ProductDescription]", "[ProductWebDescription]", "[ProductInactive]", "[ProductWeightBased]", "[ProductTax]", "[ProductTypeOrder]", "[CyhperType]", "[ProductCost]", "[ProductPrice]", "[PriceLvl1]", "[PriceLvl2]", "[PriceLvl3]", "[PriceLvl4]", "[PriceLvl5]", "[PriceLvl6]", "[PriceLvl7]", "[PriceLvl8]", "[PriceLvl9]", "[PriceLvl10]", "[PriceLvl11]", "[PriceLvl12]", "[PriceLvl13]", "[PriceLvl14]", "[PriceLvl15]", "[PriceLvl16]", "[PriceLvl17]", "[PriceLvl18]", "[PriceLvl19]", "[PriceLvl20]", "[PriceLvl21]", "[PriceLvl22]", "[PriceLvl23]", "[PriceLvl24]", "[PriceLvl25]", "[PriceLvl26]", "[PriceLvl27]", "[PriceLvl28]", "[PriceLvl29]", "[PriceLvl30]", "[SpecieCode]", "[ProductTypeID]", "[ProductLocationID]", "[ProductCategoryID]", "[ProductGroupID]", "[ProductAreaID]", "[ProductPackagingID]", "[ProductCustomText1]", "[ProductCustomText2]", "[ProductCustomText3]", "[ProductCustomText4]", "[ProductCustomText5]", "[ProductCustomerCode]", "[ProductEANBarcode]", "[ProductCurrentQTY]", "[ProductCurrentWeight]", "[ProductReplacementCode1]", "[ProductReplacementCode2]", "[ProductLastSyncBL]", "[ProductLastSyncBN]", "[ProductLastSyncFS]", "[IntegrationSystemProductSource]", "[IntegrationSystemProductID]"}
	''' <summary>
	''' Key of the row. It stays 0 on a record built with New() until a save writes back the value
	''' the database generated. CreateBulkMerge relies on that 0 to send the row down the NOT
	''' MATCHED branch.
	''' </summary>
	Private m_intProductID As Integer
	Private m_strProductPLUCode As String
	Private m_strProductAccountingCode As String
	Private m_strProductDescription As String
	Private m_strProductWebDescription As String
	''' <summary>
	''' The two flags declared as plain Boolean cannot hold NULL. The reader constructor turns a
	''' NULL column into False, and the save paths always send True or False, never DBNull.
	''' </summary>
	Private m_blnProductInactive As Boolean
	Private m_blnProductWeightBased As Boolean
	''' <summary>
	''' The only nullable flag. It round-trips a NULL column as Nothing, and SetParamsInsert,
	''' SetParamsUpdate and SetRowMerge turn Nothing back into DBNull.
	''' </summary>
	Private m_blnProductTax As Boolean?
	Private m_strProductTypeOrder As String
	Private m_strCyhperType As String
	''' <summary>
	''' Every money, price-level, quantity and weight field is a nullable Decimal, so an absent
	''' value is kept apart from zero. #Source stores them as DECIMAL(29,9).
	''' </summary>
	Private m_decProductCost As Decimal?
	Private m_decProductPrice As Decimal?
	Private m_decPriceLvl1 As Decimal?
	Private m_decPriceLvl2 As Decimal?
	Private m_decPriceLvl3 As Decimal?
	Private m_decPriceLvl4 As Decimal?
	Private m_decPriceLvl5 As Decimal?
	Private m_decPriceLvl6 As Decimal?
	Private m_decPriceLvl7 As Decimal?
	Private m_decPriceLvl8 As Decimal?
	Private m_decPriceLvl9 As Decimal?
	Private m_decPriceLvl10 As Decimal?
	Private m_decPriceLvl11 As Decimal?
	Private m_decPriceLvl12 As Decimal?
	Private m_decPriceLvl13 As Decimal?
	Private m_decPriceLvl14 As Decimal?
	Private m_decPriceLvl15 As Decimal?
	Private m_decPriceLvl16 As Decimal?
	Private m_decPriceLvl17 As Decimal?
	Private m_decPriceLvl18 As Decimal?
	Private m_decPriceLvl19 As Decimal?
	Private m_decPriceLvl20 As Decimal?
	Private m_decPriceLvl21 As Decimal?
	Private m_decPriceLvl22 As Decimal?
	Private m_decPriceLvl23 As Decimal?
	Private m_decPriceLvl24 As Decimal?
	Private m_decPriceLvl25 As Decimal?
	Private m_decPriceLvl26 As Decimal?
	Private m_decPriceLvl27 As Decimal?
	Private m_decPriceLvl28 As Decimal?
	Private m_decPriceLvl29 As Decimal?
	Private m_decPriceLvl30 As Decimal?
	''' <summary>
	''' Read with CShort and sent as SMALLINT, so the column must fit in -32768 to 32767.
	''' </summary>
	Private m_shtSpecieCode As Short?
	Private m_intProductTypeID As Integer?
	Private m_intProductLocationID As Integer?
	''' <summary>
	''' Read with DirectCast rather than a conversion, so the column has to arrive as a
	''' uniqueidentifier and not as text.
	''' </summary>
	Private m_gProductCategoryID As Guid?
	Private m_intProductGroupID As Integer?
	Private m_intProductAreaID As Integer?
	Private m_intProductPackagingID As Integer?
	Private m_strProductCustomText1 As String
	Private m_strProductCustomText2 As String
	Private m_strProductCustomText3 As String
	Private m_strProductCustomText4 As String
	Private m_strProductCustomText5 As String
	Private m_strProductCustomerCode As String
	''' <summary>
	''' Held as a 64-bit integer and sent as BIGINT. Leading zeros in a code do not survive a
	''' numeric type: 0012345 is stored as 12345.
	''' </summary>
	Private m_lngProductEANBarcode As Long?
	Private m_decProductCurrentQTY As Decimal?
	Private m_decProductCurrentWeight As Decimal?
	Private m_strProductReplacementCode1 As String
	Private m_strProductReplacementCode2 As String
	''' <summary>
	''' The three sync stamps travel as DATETIME, both in the insert and update parameters and in
	''' #Source. SQL Server keeps that type only to steps of about 3 ms and only from the year 1753
	''' on.
	''' </summary>
	Private m_dProductLastSyncBL As Date?
	Private m_dProductLastSyncBN As Date?
	Private m_dProductLastSyncFS As Date?
	Private m_strIntegrationSystemProductSource As String
	Private m_strIntegrationSystemProductID As String
	''' <summary>
	''' True only for objects made by the parameterless constructor. The reader constructor leaves
	''' it False. SaveAsync and BulkMergeAsync clear it once a save succeeds, so a later save
	''' becomes an update.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set by every property setter except ProductID, and cleared after a successful save. The list
	''' SaveAsync uses it, together with m_blnIsNew, to pick which records to send. SetRowMerge
	''' writes it into the modified-flag column that the MATCHED branch tests.
	''' </summary>
	Private m_blnIsDirty As Boolean

#End Region

#Region " Class Properties "

	''' <summary>
	''' The save paths write database-generated keys back through this property, so bound views
	''' receive PropertyChanged for the new ID. Because m_blnIsDirty is not touched here, assigning
	''' an ID alone never queues an update.
	''' </summary>
	Public Property ProductID As Integer
		Get
			Return m_intProductID
		End Get
		Set(value As Integer)
			' Object.Equals boxes both Integers and compares their values. Re-assigning the same
			' ID, as ProcessMergeAsync does for updated rows whose key has not changed, therefore
			' raises no event.
			If Not Object.Equals(m_intProductID, value) Then
				m_intProductID = value
				RaisePropertyChanged("ProductID")
			End If
		End Set
	End Property
	''' <summary>
	''' This setter is the pattern for every editable property below: compare, store, mark dirty,
	''' then notify. Only a real change does any of these, so binding round-trips that write back an
	''' unchanged value leave the record clean.
	''' </summary>
	Public Property ProductPLUCode As String
		Get
			Return m_strProductPLUCode
		End Get
		Set(value As String)
			' For strings this is an ordinal, case-sensitive comparison that treats Nothing as
			' distinct from "". Changing "abc" to "ABC", or Nothing to "", counts as a change and
			' marks the record dirty.
			If Not Object.Equals(m_strProductPLUCode, value) Then
				m_strProductPLUCode = value
				' This flag is what makes SaveAsync run CreateUpdate and makes SetRowMerge set the
				' modified column. If a setter skipped it, an edit to a loaded record would never
				' reach the database.
				m_blnIsDirty = True
				' Raised after the field and the dirty flag are set, so a handler that reads the
				' property or saves the record sees the new value.
				RaisePropertyChanged("ProductPLUCode")
			End If
		End Set
	End Property
	Public Property ProductAccountingCode As String
		Get
			Return m_strProductAccountingCode
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductAccountingCode, value) Then
				m_strProductAccountingCode = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductAccountingCode")
			End If
		End Set
	End Property
	Public Property ProductDescription As String
		Get
			Return m_strProductDescription
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductDescription, value) Then
				m_strProductDescription = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductDescription")
			End If
		End Set
	End Property
	Public Property ProductWebDescription As String
		Get
			Return m_strProductWebDescription
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductWebDescription, value) Then
				m_strProductWebDescription = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductWebDescription")
			End If
		End Set
	End Property
	''' <summary>
	''' Plain Boolean, so the check compares two boxed Booleans. Setting False on a default new
	''' record changes nothing and raises no event.
	''' </summary>
	Public Property ProductInactive As Boolean
		Get
			Return m_blnProductInactive
		End Get
		Set(value As Boolean)
			If Not Object.Equals(m_blnProductInactive, value) Then
				m_blnProductInactive = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductInactive")
			End If
		End Set
	End Property
	Public Property ProductWeightBased As Boolean
		Get
			Return m_blnProductWeightBased
		End Get
		Set(value As Boolean)
			If Not Object.Equals(m_blnProductWeightBased, value) Then
				m_blnProductWeightBased = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductWeightBased")
			End If
		End Set
	End Property
	''' <summary>
	''' Nullable comparison: Nothing equals only Nothing, so moving from Nothing to False counts as
	''' a change even though False is the Boolean default.
	''' </summary>
	Public Property ProductTax As Boolean?
		Get
			Return m_blnProductTax
		End Get
		Set(value As Boolean?)
			If Not Object.Equals(m_blnProductTax, value) Then
				m_blnProductTax = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductTax")
			End If
		End Set
	End Property
	Public Property ProductTypeOrder As String
		Get
			Return m_strProductTypeOrder
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductTypeOrder, value) Then
				m_strProductTypeOrder = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductTypeOrder")
			End If
		End Set
	End Property
	Public Property CyhperType As String
		Get
			Return m_strCyhperType
		End Get
		Set(value As String)
			If Not Object.Equals(m_strCyhperType, value) Then
				m_strCyhperType = value
				m_blnIsDirty = True
				RaisePropertyChanged("CyhperType")
			End If
		End Set
	End Property
	''' <summary>
	''' Decimal equality compares numeric value, not scale. Setting 1.00 over a stored 1.0 is
	''' treated as no change, raises no event and leaves the record clean, even though the scale
	''' differs.
	''' </summary>
	Public Property ProductCost As Decimal?
		Get
			Return m_decProductCost
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decProductCost, value) Then
				m_decProductCost = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCost")
			End If
		End Set
	End Property
	Public Property ProductPrice As Decimal?
		Get
			Return m_decProductPrice
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decProductPrice, value) Then
				m_decProductPrice = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductPrice")
			End If
		End Set
	End Property
	''' <summary>
	''' The thirty price levels, 1 to 30, repeat this pattern exactly. Each one maps to its own
	''' column in every parameter list, the merge row and #Source, at positions that move up by one
	''' with each level.
	''' </summary>
	Public Property PriceLvl1 As Decimal?
		Get
			Return m_decPriceLvl1
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl1, value) Then
				m_decPriceLvl1 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl1")
			End If
		End Set
	End Property
	Public Property PriceLvl2 As Decimal?
		Get
			Return m_decPriceLvl2
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl2, value) Then
				m_decPriceLvl2 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl2")
			End If
		End Set
	End Property
	Public Property PriceLvl3 As Decimal?
		Get
			Return m_decPriceLvl3
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl3, value) Then
				m_decPriceLvl3 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl3")
			End If
		End Set
	End Property
	Public Property PriceLvl4 As Decimal?
		Get
			Return m_decPriceLvl4
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl4, value) Then
				m_decPriceLvl4 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl4")
			End If
		End Set
	End Property
	Public Property PriceLvl5 As Decimal?
		Get
			Return m_decPriceLvl5
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl5, value) Then
				m_decPriceLvl5 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl5")
			End If
		End Set
	End Property
	Public Property PriceLvl6 As Decimal?
		Get
			Return m_decPriceLvl6
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl6, value) Then
				m_decPriceLvl6 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl6")
			End If
		End Set
	End Property
	Public Property PriceLvl7 As Decimal?
		Get
			Return m_decPriceLvl7
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl7, value) Then
				m_decPriceLvl7 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl7")
			End If
		End Set
	End Property
	Public Property PriceLvl8 As Decimal?
		Get
			Return m_decPriceLvl8
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl8, value) Then
				m_decPriceLvl8 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl8")
			End If
		End Set
	End Property
	Public Property PriceLvl9 As Decimal?
		Get
			Return m_decPriceLvl9
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl9, value) Then
				m_decPriceLvl9 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl9")
			End If
		End Set
	End Property
	Public Property PriceLvl10 As Decimal?
		Get
			Return m_decPriceLvl10
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl10, value) Then
				m_decPriceLvl10 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl10")
			End If
		End Set
	End Property
	Public Property PriceLvl11 As Decimal?
		Get
			Return m_decPriceLvl11
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl11, value) Then
				m_decPriceLvl11 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl11")
			End If
		End Set
	End Property
	Public Property PriceLvl12 As Decimal?
		Get
			Return m_decPriceLvl12
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl12, value) Then
				m_decPriceLvl12 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl12")
			End If
		End Set
	End Property
	Public Property PriceLvl13 As Decimal?
		Get
			Return m_decPriceLvl13
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl13, value) Then
				m_decPriceLvl13 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl13")
			End If
		End Set
	End Property
	Public Property PriceLvl14 As Decimal?
		Get
			Return m_decPriceLvl14
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl14, value) Then
				m_decPriceLvl14 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl14")
			End If
		End Set
	End Property
	Public Property PriceLvl15 As Decimal?
		Get
			Return m_decPriceLvl15
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl15, value) Then
				m_decPriceLvl15 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl15")
			End If
		End Set
	End Property
	Public Property PriceLvl16 As Decimal?
		Get
			Return m_decPriceLvl16
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl16, value) Then
				m_decPriceLvl16 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl16")
			End If
		End Set
	End Property
	Public Property PriceLvl17 As Decimal?
		Get
			Return m_decPriceLvl17
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl17, value) Then
				m_decPriceLvl17 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl17")
			End If
		End Set
	End Property
	Public Property PriceLvl18 As Decimal?
		Get
			Return m_decPriceLvl18
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl18, value) Then
				m_decPriceLvl18 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl18")
			End If
		End Set
	End Property
	Public Property PriceLvl19 As Decimal?
		Get
			Return m_decPriceLvl19
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl19, value) Then
				m_decPriceLvl19 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl19")
			End If
		End Set
	End Property
	Public Property PriceLvl20 As Decimal?
		Get
			Return m_decPriceLvl20
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl20, value) Then
				m_decPriceLvl20 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl20")
			End If
		End Set
	End Property
	Public Property PriceLvl21 As Decimal?
		Get
			Return m_decPriceLvl21
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl21, value) Then
				m_decPriceLvl21 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl21")
			End If
		End Set
	End Property
	Public Property PriceLvl22 As Decimal?
		Get
			Return m_decPriceLvl22
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl22, value) Then
				m_decPriceLvl22 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl22")
			End If
		End Set
	End Property
	Public Property PriceLvl23 As Decimal?
		Get
			Return m_decPriceLvl23
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl23, value) Then
				m_decPriceLvl23 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl23")
			End If
		End Set
	End Property
	Public Property PriceLvl24 As Decimal?
		Get
			Return m_decPriceLvl24
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl24, value) Then
				m_decPriceLvl24 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl24")
			End If
		End Set
	End Property
	Public Property PriceLvl25 As Decimal?
		Get
			Return m_decPriceLvl25
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl25, value) Then
				m_decPriceLvl25 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl25")
			End If
		End Set
	End Property
	Public Property PriceLvl26 As Decimal?
		Get
			Return m_decPriceLvl26
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl26, value) Then
				m_decPriceLvl26 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl26")
			End If
		End Set
	End Property
	Public Property PriceLvl27 As Decimal?
		Get
			Return m_decPriceLvl27
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl27, value) Then
				m_decPriceLvl27 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl27")
			End If
		End Set
	End Property
	Public Property PriceLvl28 As Decimal?
		Get
			Return m_decPriceLvl28
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl28, value) Then
				m_decPriceLvl28 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl28")
			End If
		End Set
	End Property
	Public Property PriceLvl29 As Decimal?
		Get
			Return m_decPriceLvl29
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl29, value) Then
				m_decPriceLvl29 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl29")
			End If
		End Set
	End Property
	Public Property PriceLvl30 As Decimal?
		Get
			Return m_decPriceLvl30
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decPriceLvl30, value) Then
				m_decPriceLvl30 = value
				m_blnIsDirty = True
				RaisePropertyChanged("PriceLvl30")
			End If
		End Set
	End Property
	''' <summary>
	''' Same compare, store, mark and notify pattern. A Short? equals another only when both are
	''' Nothing or both hold the same number.
	''' </summary>
	Public Property SpecieCode As Short?
		Get
			Return m_shtSpecieCode
		End Get
		Set(value As Short?)
			If Not Object.Equals(m_shtSpecieCode, value) Then
				m_shtSpecieCode = value
				m_blnIsDirty = True
				RaisePropertyChanged("SpecieCode")
			End If
		End Set
	End Property
	Public Property ProductTypeID As Integer?
		Get
			Return m_intProductTypeID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(m_intProductTypeID, value) Then
				m_intProductTypeID = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductTypeID")
			End If
		End Set
	End Property
	Public Property ProductLocationID As Integer?
		Get
			Return m_intProductLocationID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(m_intProductLocationID, value) Then
				m_intProductLocationID = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductLocationID")
			End If
		End Set
	End Property
	''' <summary>
	''' Guid? values compare by their 16 bytes, so two Guids that are parsed separately but are
	''' equal count as no change.
	''' </summary>
	Public Property ProductCategoryID As Guid?
		Get
			Return m_gProductCategoryID
		End Get
		Set(value As Guid?)
			If Not Object.Equals(m_gProductCategoryID, value) Then
				m_gProductCategoryID = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCategoryID")
			End If
		End Set
	End Property
	Public Property ProductGroupID As Integer?
		Get
			Return m_intProductGroupID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(m_intProductGroupID, value) Then
				m_intProductGroupID = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductGroupID")
			End If
		End Set
	End Property
	Public Property ProductAreaID As Integer?
		Get
			Return m_intProductAreaID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(m_intProductAreaID, value) Then
				m_intProductAreaID = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductAreaID")
			End If
		End Set
	End Property
	Public Property ProductPackagingID As Integer?
		Get
			Return m_intProductPackagingID
		End Get
		Set(value As Integer?)
			If Not Object.Equals(m_intProductPackagingID, value) Then
				m_intProductPackagingID = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductPackagingID")
			End If
		End Set
	End Property
	Public Property ProductCustomText1 As String
		Get
			Return m_strProductCustomText1
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductCustomText1, value) Then
				m_strProductCustomText1 = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCustomText1")
			End If
		End Set
	End Property
	Public Property ProductCustomText2 As String
		Get
			Return m_strProductCustomText2
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductCustomText2, value) Then
				m_strProductCustomText2 = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCustomText2")
			End If
		End Set
	End Property
	Public Property ProductCustomText3 As String
		Get
			Return m_strProductCustomText3
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductCustomText3, value) Then
				m_strProductCustomText3 = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCustomText3")
			End If
		End Set
	End Property
	Public Property ProductCustomText4 As String
		Get
			Return m_strProductCustomText4
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductCustomText4, value) Then
				m_strProductCustomText4 = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCustomText4")
			End If
		End Set
	End Property
	Public Property ProductCustomText5 As String
		Get
			Return m_strProductCustomText5
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductCustomText5, value) Then
				m_strProductCustomText5 = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCustomText5")
			End If
		End Set
	End Property
	Public Property ProductCustomerCode As String
		Get
			Return m_strProductCustomerCode
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductCustomerCode, value) Then
				m_strProductCustomerCode = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCustomerCode")
			End If
		End Set
	End Property
	''' <summary>
	''' Same pattern over Long?. The EAN is held as a number, so 0 and Nothing are distinct states
	''' here and in the database.
	''' </summary>
	Public Property ProductEANBarcode As Long?
		Get
			Return m_lngProductEANBarcode
		End Get
		Set(value As Long?)
			If Not Object.Equals(m_lngProductEANBarcode, value) Then
				m_lngProductEANBarcode = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductEANBarcode")
			End If
		End Set
	End Property
	Public Property ProductCurrentQTY As Decimal?
		Get
			Return m_decProductCurrentQTY
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decProductCurrentQTY, value) Then
				m_decProductCurrentQTY = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCurrentQTY")
			End If
		End Set
	End Property
	Public Property ProductCurrentWeight As Decimal?
		Get
			Return m_decProductCurrentWeight
		End Get
		Set(value As Decimal?)
			If Not Object.Equals(m_decProductCurrentWeight, value) Then
				m_decProductCurrentWeight = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductCurrentWeight")
			End If
		End Set
	End Property
	Public Property ProductReplacementCode1 As String
		Get
			Return m_strProductReplacementCode1
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductReplacementCode1, value) Then
				m_strProductReplacementCode1 = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductReplacementCode1")
			End If
		End Set
	End Property
	Public Property ProductReplacementCode2 As String
		Get
			Return m_strProductReplacementCode2
		End Get
		Set(value As String)
			If Not Object.Equals(m_strProductReplacementCode2, value) Then
				m_strProductReplacementCode2 = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductReplacementCode2")
			End If
		End Set
	End Property
	''' <summary>
	''' Date equality compares ticks only and ignores DateTimeKind. A Utc and a Local value with the
	''' same ticks count as equal and do not mark the record dirty.
	''' </summary>
	Public Property ProductLastSyncBL As Date?
		Get
			Return m_dProductLastSyncBL
		End Get
		Set(value As Date?)
			If Not Object.Equals(m_dProductLastSyncBL, value) Then
				m_dProductLastSyncBL = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductLastSyncBL")
			End If
		End Set
	End Property
	Public Property ProductLastSyncBN As Date?
		Get
			Return m_dProductLastSyncBN
		End Get
		Set(value As Date?)
			If Not Object.Equals(m_dProductLastSyncBN, value) Then
				m_dProductLastSyncBN = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductLastSyncBN")
			End If
		End Set
	End Property
	Public Property ProductLastSyncFS As Date?
		Get
			Return m_dProductLastSyncFS
		End Get
		Set(value As Date?)
			If Not Object.Equals(m_dProductLastSyncFS, value) Then
				m_dProductLastSyncFS = value
				m_blnIsDirty = True
				RaisePropertyChanged("ProductLastSyncFS")
			End If
		End Set
	End Property
	''' <summary>
	''' The last two properties hold free text on the same pattern. Nothing is sent as NULL, and ""
	''' is sent as an empty string.
	''' </summary>
	Public Property IntegrationSystemProductSource As String
		Get
			Return m_strIntegrationSystemProductSource
		End Get
		Set(value As String)
			If Not Object.Equals(m_strIntegrationSystemProductSource, value) Then
				m_strIntegrationSystemProductSource = value
				m_blnIsDirty = True
				RaisePropertyChanged("IntegrationSystemProductSource")
			End If
		End Set
	End Property
	Public Property IntegrationSystemProductID As String
		Get
			Return m_strIntegrationSystemProductID
		End Get
		Set(value As String)
			If Not Object.Equals(m_strIntegrationSystemProductID, value) Then
				m_strIntegrationSystemProductID = value
				m_blnIsDirty = True
				RaisePropertyChanged("IntegrationSystemProductID")
			End If
		End Set
	End Property

#End Region

#Region " Class Methods "

	''' <summary>
	''' Raised only through RaisePropertyChanged, on whatever thread runs the setter. After an Await
	''' in a save method, that is the thread the method resumed on.
	''' </summary>
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Marks the record as not yet in the database, so the single SaveAsync inserts it and the list
	''' SaveAsync sends it through the merge's NOT MATCHED branch. Every other field keeps its type
	''' default, including ProductID = 0.
	''' </summary>
	Public Sub New()
		m_blnIsNew = True
	End Sub

	''' <summary>
	''' Reads the columns that Ordinals found in the reader; a column it did not find (-1) keeps its default.
	''' </summary>
	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
		' Fields are assigned directly, not through the properties. Loading therefore raises no
		' PropertyChanged and leaves m_blnIsDirty False, and with m_blnIsNew also False the loaded
		' record counts as clean. For a non-nullable Integer, Nothing means 0, so a NULL key reads
		' as 0.
		If oOrdinals.FieldProductID > -1 Then m_intProductID = If(drReader.IsDBNull(oOrdinals.FieldProductID), Nothing, CInt(drReader(oOrdinals.FieldProductID)))
		If oOrdinals.FieldProductPLUCode > -1 Then m_strProductPLUCode = If(drReader.IsDBNull(oOrdinals.FieldProductPLUCode), Nothing, CStr(drReader(oOrdinals.FieldProductPLUCode)))
		If oOrdinals.FieldProductAccountingCode > -1 Then m_strProductAccountingCode = If(drReader.IsDBNull(oOrdinals.FieldProductAccountingCode), Nothing, CStr(drReader(oOrdinals.FieldProductAccountingCode)))
		If oOrdinals.FieldProductDescription > -1 Then m_strProductDescription = If(drReader.IsDBNull(oOrdinals.FieldProductDescription), Nothing, CStr(drReader(oOrdinals.FieldProductDescription)))
		If oOrdinals.FieldProductWebDescription > -1 Then m_strProductWebDescription = If(drReader.IsDBNull(oOrdinals.FieldProductWebDescription), Nothing, CStr(drReader(oOrdinals.FieldProductWebDescription)))
		' If(..., Nothing, CBool(...)) takes the type Boolean, so Nothing here becomes False. A
		' NULL ProductInactive column therefore loads as an active product.
		If oOrdinals.FieldProductInactive > -1 Then m_blnProductInactive = If(drReader.IsDBNull(oOrdinals.FieldProductInactive), Nothing, CBool(drReader(oOrdinals.FieldProductInactive)))
		If oOrdinals.FieldProductWeightBased > -1 Then m_blnProductWeightBased = If(drReader.IsDBNull(oOrdinals.FieldProductWeightBased), Nothing, CBool(drReader(oOrdinals.FieldProductWeightBased)))
		' The CType(Nothing, Boolean?) gives the If expression the type Boolean?. Without it, the
		' operator would take the type Boolean and a NULL would load as False instead of Nothing.
		' Every nullable field below uses the same cast for this reason.
		If oOrdinals.FieldProductTax > -1 Then m_blnProductTax = If(drReader.IsDBNull(oOrdinals.FieldProductTax), CType(Nothing, Boolean?), CBool(drReader(oOrdinals.FieldProductTax)))
		If oOrdinals.FieldProductTypeOrder > -1 Then m_strProductTypeOrder = If(drReader.IsDBNull(oOrdinals.FieldProductTypeOrder), Nothing, CStr(drReader(oOrdinals.FieldProductTypeOrder)))
		If oOrdinals.FieldCyhperType > -1 Then m_strCyhperType = If(drReader.IsDBNull(oOrdinals.FieldCyhperType), Nothing, CStr(drReader(oOrdinals.FieldCyhperType)))
		' CDec accepts any numeric column type that converts to Decimal. A value outside Decimal's
		' range would make this conversion throw.
		If oOrdinals.FieldProductCost > -1 Then m_decProductCost = If(drReader.IsDBNull(oOrdinals.FieldProductCost), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldProductCost)))
		If oOrdinals.FieldProductPrice > -1 Then m_decProductPrice = If(drReader.IsDBNull(oOrdinals.FieldProductPrice), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldProductPrice)))
		If oOrdinals.FieldPriceLvl1 > -1 Then m_decPriceLvl1 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl1), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl1)))
		If oOrdinals.FieldPriceLvl2 > -1 Then m_decPriceLvl2 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl2), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl2)))
		If oOrdinals.FieldPriceLvl3 > -1 Then m_decPriceLvl3 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl3), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl3)))
		If oOrdinals.FieldPriceLvl4 > -1 Then m_decPriceLvl4 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl4), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl4)))
		If oOrdinals.FieldPriceLvl5 > -1 Then m_decPriceLvl5 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl5), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl5)))
		If oOrdinals.FieldPriceLvl6 > -1 Then m_decPriceLvl6 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl6), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl6)))
		If oOrdinals.FieldPriceLvl7 > -1 Then m_decPriceLvl7 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl7), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl7)))
		If oOrdinals.FieldPriceLvl8 > -1 Then m_decPriceLvl8 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl8), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl8)))
		If oOrdinals.FieldPriceLvl9 > -1 Then m_decPriceLvl9 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl9), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl9)))
		If oOrdinals.FieldPriceLvl10 > -1 Then m_decPriceLvl10 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl10), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl10)))
		If oOrdinals.FieldPriceLvl11 > -1 Then m_decPriceLvl11 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl11), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl11)))
		If oOrdinals.FieldPriceLvl12 > -1 Then m_decPriceLvl12 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl12), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl12)))
		If oOrdinals.FieldPriceLvl13 > -1 Then m_decPriceLvl13 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl13), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl13)))
		If oOrdinals.FieldPriceLvl14 > -1 Then m_decPriceLvl14 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl14), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl14)))
		If oOrdinals.FieldPriceLvl15 > -1 Then m_decPriceLvl15 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl15), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl15)))
		If oOrdinals.FieldPriceLvl16 > -1 Then m_decPriceLvl16 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl16), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl16)))
		If oOrdinals.FieldPriceLvl17 > -1 Then m_decPriceLvl17 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl17), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl17)))
		If oOrdinals.FieldPriceLvl18 > -1 Then m_decPriceLvl18 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl18), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl18)))
		If oOrdinals.FieldPriceLvl19 > -1 Then m_decPriceLvl19 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl19), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl19)))
		If oOrdinals.FieldPriceLvl20 > -1 Then m_decPriceLvl20 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl20), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl20)))
		If oOrdinals.FieldPriceLvl21 > -1 Then m_decPriceLvl21 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl21), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl21)))
		If oOrdinals.FieldPriceLvl22 > -1 Then m_decPriceLvl22 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl22), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl22)))
		If oOrdinals.FieldPriceLvl23 > -1 Then m_decPriceLvl23 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl23), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl23)))
		If oOrdinals.FieldPriceLvl24 > -1 Then m_decPriceLvl24 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl24), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl24)))
		If oOrdinals.FieldPriceLvl25 > -1 Then m_decPriceLvl25 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl25), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl25)))
		If oOrdinals.FieldPriceLvl26 > -1 Then m_decPriceLvl26 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl26), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl26)))
		If oOrdinals.FieldPriceLvl27 > -1 Then m_decPriceLvl27 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl27), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl27)))
		If oOrdinals.FieldPriceLvl28 > -1 Then m_decPriceLvl28 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl28), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl28)))
		If oOrdinals.FieldPriceLvl29 > -1 Then m_decPriceLvl29 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl29), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl29)))
		If oOrdinals.FieldPriceLvl30 > -1 Then m_decPriceLvl30 = If(drReader.IsDBNull(oOrdinals.FieldPriceLvl30), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldPriceLvl30)))
		' CShort converts and range-checks the value. A column holding 40000 would throw an
		' overflow exception here instead of wrapping.
		If oOrdinals.FieldSpecieCode > -1 Then m_shtSpecieCode = If(drReader.IsDBNull(oOrdinals.FieldSpecieCode), CType(Nothing, Short?), CShort(drReader(oOrdinals.FieldSpecieCode)))
		If oOrdinals.FieldProductTypeID > -1 Then m_intProductTypeID = If(drReader.IsDBNull(oOrdinals.FieldProductTypeID), CType(Nothing, Integer?), CInt(drReader(oOrdinals.FieldProductTypeID)))
		If oOrdinals.FieldProductLocationID > -1 Then m_intProductLocationID = If(drReader.IsDBNull(oOrdinals.FieldProductLocationID), CType(Nothing, Integer?), CInt(drReader(oOrdinals.FieldProductLocationID)))
		' DirectCast unboxes the reader's Guid directly and does no conversion.
		If oOrdinals.FieldProductCategoryID > -1 Then m_gProductCategoryID = If(drReader.IsDBNull(oOrdinals.FieldProductCategoryID), CType(Nothing, Guid?), DirectCast(drReader(oOrdinals.FieldProductCategoryID), Guid))
		If oOrdinals.FieldProductGroupID > -1 Then m_intProductGroupID = If(drReader.IsDBNull(oOrdinals.FieldProductGroupID), CType(Nothing, Integer?), CInt(drReader(oOrdinals.FieldProductGroupID)))
		If oOrdinals.FieldProductAreaID > -1 Then m_intProductAreaID = If(drReader.IsDBNull(oOrdinals.FieldProductAreaID), CType(Nothing, Integer?), CInt(drReader(oOrdinals.FieldProductAreaID)))
		If oOrdinals.FieldProductPackagingID > -1 Then m_intProductPackagingID = If(drReader.IsDBNull(oOrdinals.FieldProductPackagingID), CType(Nothing, Integer?), CInt(drReader(oOrdinals.FieldProductPackagingID)))
		If oOrdinals.FieldProductCustomText1 > -1 Then m_strProductCustomText1 = If(drReader.IsDBNull(oOrdinals.FieldProductCustomText1), Nothing, CStr(drReader(oOrdinals.FieldProductCustomText1)))
		If oOrdinals.FieldProductCustomText2 > -1 Then m_strProductCustomText2 = If(drReader.IsDBNull(oOrdinals.FieldProductCustomText2), Nothing, CStr(drReader(oOrdinals.FieldProductCustomText2)))
		If oOrdinals.FieldProductCustomText3 > -1 Then m_strProductCustomText3 = If(drReader.IsDBNull(oOrdinals.FieldProductCustomText3), Nothing, CStr(drReader(oOrdinals.FieldProductCustomText3)))
		If oOrdinals.FieldProductCustomText4 > -1 Then m_strProductCustomText4 = If(drReader.IsDBNull(oOrdinals.FieldProductCustomText4), Nothing, CStr(drReader(oOrdinals.FieldProductCustomText4)))
		If oOrdinals.FieldProductCustomText5 > -1 Then m_strProductCustomText5 = If(drReader.IsDBNull(oOrdinals.FieldProductCustomText5), Nothing, CStr(drReader(oOrdinals.FieldProductCustomText5)))
		If oOrdinals.FieldProductCustomerCode > -1 Then m_strProductCustomerCode = If(drReader.IsDBNull(oOrdinals.FieldProductCustomerCode), Nothing, CStr(drReader(oOrdinals.FieldProductCustomerCode)))
		' CLng lets the column be any integer type that fits in 64 bits, as well as a numeric
		' value.
		If oOrdinals.FieldProductEANBarcode > -1 Then m_lngProductEANBarcode = If(drReader.IsDBNull(oOrdinals.FieldProductEANBarcode), CType(Nothing, Long?), CLng(drReader(oOrdinals.FieldProductEANBarcode)))
		If oOrdinals.FieldProductCurrentQTY > -1 Then m_decProductCurrentQTY = If(drReader.IsDBNull(oOrdinals.FieldProductCurrentQTY), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldProductCurrentQTY)))
		If oOrdinals.FieldProductCurrentWeight > -1 Then m_decProductCurrentWeight = If(drReader.IsDBNull(oOrdinals.FieldProductCurrentWeight), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldProductCurrentWeight)))
		If oOrdinals.FieldProductReplacementCode1 > -1 Then m_strProductReplacementCode1 = If(drReader.IsDBNull(oOrdinals.FieldProductReplacementCode1), Nothing, CStr(drReader(oOrdinals.FieldProductReplacementCode1)))
		If oOrdinals.FieldProductReplacementCode2 > -1 Then m_strProductReplacementCode2 = If(drReader.IsDBNull(oOrdinals.FieldProductReplacementCode2), Nothing, CStr(drReader(oOrdinals.FieldProductReplacementCode2)))
		' CDate takes the reader's DateTime. The DATETIME sub-second steps remain in the value
		' that is loaded.
		If oOrdinals.FieldProductLastSyncBL > -1 Then m_dProductLastSyncBL = If(drReader.IsDBNull(oOrdinals.FieldProductLastSyncBL), CType(Nothing, Date?), CDate(drReader(oOrdinals.FieldProductLastSyncBL)))
		If oOrdinals.FieldProductLastSyncBN > -1 Then m_dProductLastSyncBN = If(drReader.IsDBNull(oOrdinals.FieldProductLastSyncBN), CType(Nothing, Date?), CDate(drReader(oOrdinals.FieldProductLastSyncBN)))
		If oOrdinals.FieldProductLastSyncFS > -1 Then m_dProductLastSyncFS = If(drReader.IsDBNull(oOrdinals.FieldProductLastSyncFS), CType(Nothing, Date?), CDate(drReader(oOrdinals.FieldProductLastSyncFS)))
		If oOrdinals.FieldIntegrationSystemProductSource > -1 Then m_strIntegrationSystemProductSource = If(drReader.IsDBNull(oOrdinals.FieldIntegrationSystemProductSource), Nothing, CStr(drReader(oOrdinals.FieldIntegrationSystemProductSource)))
		' A column with no matching ordinal (-1) is skipped, so a query that selects only some
		' columns still builds a record, with the rest left at their defaults.
		If oOrdinals.FieldIntegrationSystemProductID > -1 Then m_strIntegrationSystemProductID = If(drReader.IsDBNull(oOrdinals.FieldIntegrationSystemProductID), Nothing, CStr(drReader(oOrdinals.FieldIntegrationSystemProductID)))
	End Sub

	''' <summary>
	''' Column positions resolved once per result set, by name. Building them before the read loop
	''' lets LoadFromCommandListAsync read every row by index instead of looking names up for each
	''' row.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldProductID As Integer
		Public FieldProductPLUCode As Integer
		Public FieldProductAccountingCode As Integer
		Public FieldProductDescription As Integer
		Public FieldProductWebDescription As Integer
		Public FieldProductInactive As Integer
		Public FieldProductWeightBased As Integer
		Public FieldProductTax As Integer
		Public FieldProductTypeOrder As Integer
		Public FieldCyhperType As Integer
		Public FieldProductCost As Integer
		Public FieldProductPrice As Integer
		Public FieldPriceLvl1 As Integer
		Public FieldPriceLvl2 As Integer
		Public FieldPriceLvl3 As Integer
		Public FieldPriceLvl4 As Integer
		Public FieldPriceLvl5 As Integer
		Public FieldPriceLvl6 As Integer
		Public FieldPriceLvl7 As Integer
		Public FieldPriceLvl8 As Integer
		Public FieldPriceLvl9 As Integer
		Public FieldPriceLvl10 As Integer
		Public FieldPriceLvl11 As Integer
		Public FieldPriceLvl12 As Integer
		Public FieldPriceLvl13 As Integer
		Public FieldPriceLvl14 As Integer
		Public FieldPriceLvl15 As Integer
		Public FieldPriceLvl16 As Integer
		Public FieldPriceLvl17 As Integer
		Public FieldPriceLvl18 As Integer
		Public FieldPriceLvl19 As Integer
		Public FieldPriceLvl20 As Integer
		Public FieldPriceLvl21 As Integer
		Public FieldPriceLvl22 As Integer
		Public FieldPriceLvl23 As Integer
		Public FieldPriceLvl24 As Integer
		Public FieldPriceLvl25 As Integer
		Public FieldPriceLvl26 As Integer
		Public FieldPriceLvl27 As Integer
		Public FieldPriceLvl28 As Integer
		Public FieldPriceLvl29 As Integer
		Public FieldPriceLvl30 As Integer
		Public FieldSpecieCode As Integer
		Public FieldProductTypeID As Integer
		Public FieldProductLocationID As Integer
		Public FieldProductCategoryID As Integer
		Public FieldProductGroupID As Integer
		Public FieldProductAreaID As Integer
		Public FieldProductPackagingID As Integer
		Public FieldProductCustomText1 As Integer
		Public FieldProductCustomText2 As Integer
		Public FieldProductCustomText3 As Integer
		Public FieldProductCustomText4 As Integer
		Public FieldProductCustomText5 As Integer
		Public FieldProductCustomerCode As Integer
		Public FieldProductEANBarcode As Integer
		Public FieldProductCurrentQTY As Integer
		Public FieldProductCurrentWeight As Integer
		Public FieldProductReplacementCode1 As Integer
		Public FieldProductReplacementCode2 As Integer
		Public FieldProductLastSyncBL As Integer
		Public FieldProductLastSyncBN As Integer
		Public FieldProductLastSyncFS As Integer
		Public FieldIntegrationSystemProductSource As Integer
		Public FieldIntegrationSystemProductID As Integer
		''' <summary>
		''' strFieldPrefix is added to each lower-case column name as given and is not lowered
		''' itself. Prefix "p_" finds a column named "P_ProductID", but prefix "P_" finds nothing,
		''' and every ordinal becomes -1.
		''' </summary>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstFields As New List(Of String)
			' The names are stored lower-cased, so the match ignores case. If two columns share a
			' name, IndexOf returns the first one.
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				lstFields.Add(drReader.GetName(intIndex).ToLower())
			Next
			' A name that is absent gives -1, the value the reader constructor tests for to skip
			' the field. Without a prefix, the If(...) adds an empty string, so plain names match.
			FieldProductID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productid")
			FieldProductPLUCode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productplucode")
			FieldProductAccountingCode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productaccountingcode")
			FieldProductDescription = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productdescription")
			FieldProductWebDescription = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productwebdescription")
			FieldProductInactive = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productinactive")
			FieldProductWeightBased = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productweightbased")
			FieldProductTax = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "producttax")
			FieldProductTypeOrder = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "producttypeorder")
			FieldCyhperType = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "cyhpertype")
			FieldProductCost = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productcost")
			FieldProductPrice = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productprice")
			FieldPriceLvl1 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl1")
			FieldPriceLvl2 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl2")
			FieldPriceLvl3 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl3")
			FieldPriceLvl4 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl4")
			FieldPriceLvl5 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl5")
			FieldPriceLvl6 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl6")
			FieldPriceLvl7 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl7")
			FieldPriceLvl8 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl8")
			FieldPriceLvl9 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl9")
			FieldPriceLvl10 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl10")
			FieldPriceLvl11 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl11")
			FieldPriceLvl12 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl12")
			FieldPriceLvl13 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl13")
			FieldPriceLvl14 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl14")
			FieldPriceLvl15 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl15")
			FieldPriceLvl16 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl16")
			FieldPriceLvl17 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl17")
			FieldPriceLvl18 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl18")
			FieldPriceLvl19 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl19")
			FieldPriceLvl20 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl20")
			FieldPriceLvl21 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl21")
			FieldPriceLvl22 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl22")
			FieldPriceLvl23 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl23")
			FieldPriceLvl24 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl24")
			FieldPriceLvl25 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl25")
			FieldPriceLvl26 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl26")
			FieldPriceLvl27 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl27")
			FieldPriceLvl28 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl28")
			FieldPriceLvl29 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl29")
			FieldPriceLvl30 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "pricelvl30")
			FieldSpecieCode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "speciecode")
			FieldProductTypeID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "producttypeid")
			FieldProductLocationID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productlocationid")
			FieldProductCategoryID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productcategoryid")
			FieldProductGroupID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productgroupid")
			FieldProductAreaID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productareaid")
			FieldProductPackagingID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productpackagingid")
			FieldProductCustomText1 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productcustomtext1")
			FieldProductCustomText2 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productcustomtext2")
			FieldProductCustomText3 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productcustomtext3")
			FieldProductCustomText4 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productcustomtext4")
			FieldProductCustomText5 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productcustomtext5")
			FieldProductCustomerCode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productcustomercode")
			FieldProductEANBarcode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "producteanbarcode")
			FieldProductCurrentQTY = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productcurrentqty")
			FieldProductCurrentWeight = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productcurrentweight")
			FieldProductReplacementCode1 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productreplacementcode1")
			FieldProductReplacementCode2 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productreplacementcode2")
			FieldProductLastSyncBL = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productlastsyncbl")
			FieldProductLastSyncBN = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productlastsyncbn")
			FieldProductLastSyncFS = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productlastsyncfs")
			FieldIntegrationSystemProductSource = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "integrationsystemproductsource")
			' One lookup per field, each a linear scan of the name list. The cost grows with
			' columns times fields, but it is paid once per reader, not once per row.
			FieldIntegrationSystemProductID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "integrationsystemproductid")
		End Sub
	End Class

	''' <summary>
	''' Single place that builds the event arguments. It gets the property name as a literal string,
	''' so a property rename must also change its string.
	''' </summary>
	Protected Sub RaisePropertyChanged(strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

	''' <summary>
	''' Fills the 64 parameters of CreateInsert by position, 0 to 63, in the same order as its Add
	''' calls and its VALUES list. ProductID is absent because the database supplies it. Reordering
	''' either list without the other writes values into the wrong columns.
	''' </summary>
	Protected Sub SetParamsInsert(scCommand As SqlCommand)
		' CObj boxes the field. A Nothing string or an empty nullable boxes to Nothing, and
		' If(...) then falls back to DBNull.Value, which the provider sends as SQL NULL.
		scCommand.Parameters(0).Value = If(CObj(m_strProductPLUCode), DBNull.Value)
		scCommand.Parameters(1).Value = If(CObj(m_strProductAccountingCode), DBNull.Value)
		scCommand.Parameters(2).Value = If(CObj(m_strProductDescription), DBNull.Value)
		scCommand.Parameters(3).Value = If(CObj(m_strProductWebDescription), DBNull.Value)
		' The two plain Booleans are assigned directly because they can never be Nothing.
		scCommand.Parameters(4).Value = m_blnProductInactive
		scCommand.Parameters(5).Value = m_blnProductWeightBased
		' A Boolean? holding a value boxes to a plain Boolean. One holding Nothing boxes to
		' Nothing, so the fallback to DBNull applies.
		scCommand.Parameters(6).Value = If(CObj(m_blnProductTax), DBNull.Value)
		scCommand.Parameters(7).Value = If(CObj(m_strProductTypeOrder), DBNull.Value)
		scCommand.Parameters(8).Value = If(CObj(m_strCyhperType), DBNull.Value)
		scCommand.Parameters(9).Value = If(CObj(m_decProductCost), DBNull.Value)
		scCommand.Parameters(10).Value = If(CObj(m_decProductPrice), DBNull.Value)
		scCommand.Parameters(11).Value = If(CObj(m_decPriceLvl1), DBNull.Value)
		scCommand.Parameters(12).Value = If(CObj(m_decPriceLvl2), DBNull.Value)
		scCommand.Parameters(13).Value = If(CObj(m_decPriceLvl3), DBNull.Value)
		scCommand.Parameters(14).Value = If(CObj(m_decPriceLvl4), DBNull.Value)
		scCommand.Parameters(15).Value = If(CObj(m_decPriceLvl5), DBNull.Value)
		scCommand.Parameters(16).Value = If(CObj(m_decPriceLvl6), DBNull.Value)
		scCommand.Parameters(17).Value = If(CObj(m_decPriceLvl7), DBNull.Value)
		scCommand.Parameters(18).Value = If(CObj(m_decPriceLvl8), DBNull.Value)
		scCommand.Parameters(19).Value = If(CObj(m_decPriceLvl9), DBNull.Value)
		scCommand.Parameters(20).Value = If(CObj(m_decPriceLvl10), DBNull.Value)
		scCommand.Parameters(21).Value = If(CObj(m_decPriceLvl11), DBNull.Value)
		scCommand.Parameters(22).Value = If(CObj(m_decPriceLvl12), DBNull.Value)
		scCommand.Parameters(23).Value = If(CObj(m_decPriceLvl13), DBNull.Value)
		scCommand.Parameters(24).Value = If(CObj(m_decPriceLvl14), DBNull.Value)
		scCommand.Parameters(25).Value = If(CObj(m_decPriceLvl15), DBNull.Value)
		scCommand.Parameters(26).Value = If(CObj(m_decPriceLvl16), DBNull.Value)
		scCommand.Parameters(27).Value = If(CObj(m_decPriceLvl17), DBNull.Value)
		scCommand.Parameters(28).Value = If(CObj(m_decPriceLvl18), DBNull.Value)
		scCommand.Parameters(29).Value = If(CObj(m_decPriceLvl19), DBNull.Value)
		scCommand.Parameters(30).Value = If(CObj(m_decPriceLvl20), DBNull.Value)
		scCommand.Parameters(31).Value = If(CObj(m_decPriceLvl21), DBNull.Value)
		scCommand.Parameters(32).Value = If(CObj(m_decPriceLvl22), DBNull.Value)
		scCommand.Parameters(33).Value = If(CObj(m_decPriceLvl23), DBNull.Value)
		scCommand.Parameters(34).Value = If(CObj(m_decPriceLvl24), DBNull.Value)
		scCommand.Parameters(35).Value = If(CObj(m_decPriceLvl25), DBNull.Value)
		scCommand.Parameters(36).Value = If(CObj(m_decPriceLvl26), DBNull.Value)
		scCommand.Parameters(37).Value = If(CObj(m_decPriceLvl27), DBNull.Value)
		scCommand.Parameters(38).Value = If(CObj(m_decPriceLvl28), DBNull.Value)
		scCommand.Parameters(39).Value = If(CObj(m_decPriceLvl29), DBNull.Value)
		scCommand.Parameters(40).Value = If(CObj(m_decPriceLvl30), DBNull.Value)
		scCommand.Parameters(41).Value = If(CObj(m_shtSpecieCode), DBNull.Value)
		scCommand.Parameters(42).Value = If(CObj(m_intProductTypeID), DBNull.Value)
		scCommand.Parameters(43).Value = If(CObj(m_intProductLocationID), DBNull.Value)
		' A set Guid? boxes to a Guid, which matches the UniqueIdentifier type of its parameter.
		scCommand.Parameters(44).Value = If(CObj(m_gProductCategoryID), DBNull.Value)
		scCommand.Parameters(45).Value = If(CObj(m_intProductGroupID), DBNull.Value)
		scCommand.Parameters(46).Value = If(CObj(m_intProductAreaID), DBNull.Value)
		scCommand.Parameters(47).Value = If(CObj(m_intProductPackagingID), DBNull.Value)
		scCommand.Parameters(48).Value = If(CObj(m_strProductCustomText1), DBNull.Value)
		scCommand.Parameters(49).Value = If(CObj(m_strProductCustomText2), DBNull.Value)
		scCommand.Parameters(50).Value = If(CObj(m_strProductCustomText3), DBNull.Value)
		scCommand.Parameters(51).Value = If(CObj(m_strProductCustomText4), DBNull.Value)
		scCommand.Parameters(52).Value = If(CObj(m_strProductCustomText5), DBNull.Value)
		scCommand.Parameters(53).Value = If(CObj(m_strProductCustomerCode), DBNull.Value)
		scCommand.Parameters(54).Value = If(CObj(m_lngProductEANBarcode), DBNull.Value)
		scCommand.Parameters(55).Value = If(CObj(m_decProductCurrentQTY), DBNull.Value)
		scCommand.Parameters(56).Value = If(CObj(m_decProductCurrentWeight), DBNull.Value)
		scCommand.Parameters(57).Value = If(CObj(m_strProductReplacementCode1), DBNull.Value)
		scCommand.Parameters(58).Value = If(CObj(m_strProductReplacementCode2), DBNull.Value)
		scCommand.Parameters(59).Value = If(CObj(m_dProductLastSyncBL), DBNull.Value)
		scCommand.Parameters(60).Value = If(CObj(m_dProductLastSyncBN), DBNull.Value)
		scCommand.Parameters(61).Value = If(CObj(m_dProductLastSyncFS), DBNull.Value)
		scCommand.Parameters(62).Value = If(CObj(m_strIntegrationSystemProductSource), DBNull.Value)
		' The last index must stay one less than the parameter count, 63 for 64 parameters. An
		' index past the end throws when the command is filled.
		scCommand.Parameters(63).Value = If(CObj(m_strIntegrationSystemProductID), DBNull.Value)
	End Sub

	Protected Sub SetParamsUpdate(scCommand As SqlCommand)
		' Feeds the WHERE clause. A record whose ID matches no row updates nothing, and no error
		' is raised.
		scCommand.Parameters(0).Value = m_intProductID
		scCommand.Parameters(1).Value = If(CObj(m_strProductPLUCode), DBNull.Value)
		scCommand.Parameters(2).Value = If(CObj(m_strProductAccountingCode), DBNull.Value)
		scCommand.Parameters(3).Value = If(CObj(m_strProductDescription), DBNull.Value)
		scCommand.Parameters(4).Value = If(CObj(m_strProductWebDescription), DBNull.Value)
		scCommand.Parameters(5).Value = m_blnProductInactive
		scCommand.Parameters(6).Value = m_blnProductWeightBased
		scCommand.Parameters(7).Value = If(CObj(m_blnProductTax), DBNull.Value)
		scCommand.Parameters(8).Value = If(CObj(m_strProductTypeOrder), DBNull.Value)
		scCommand.Parameters(9).Value = If(CObj(m_strCyhperType), DBNull.Value)
		scCommand.Parameters(10).Value = If(CObj(m_decProductCost), DBNull.Value)
		scCommand.Parameters(11).Value = If(CObj(m_decProductPrice), DBNull.Value)
		scCommand.Parameters(12).Value = If(CObj(m_decPriceLvl1), DBNull.Value)
		scCommand.Parameters(13).Value = If(CObj(m_decPriceLvl2), DBNull.Value)
		scCommand.Parameters(14).Value = If(CObj(m_decPriceLvl3), DBNull.Value)
		scCommand.Parameters(15).Value = If(CObj(m_decPriceLvl4), DBNull.Value)
		scCommand.Parameters(16).Value = If(CObj(m_decPriceLvl5), DBNull.Value)
		scCommand.Parameters(17).Value = If(CObj(m_decPriceLvl6), DBNull.Value)
		scCommand.Parameters(18).Value = If(CObj(m_decPriceLvl7), DBNull.Value)
		scCommand.Parameters(19).Value = If(CObj(m_decPriceLvl8), DBNull.Value)
		scCommand.Parameters(20).Value = If(CObj(m_decPriceLvl9), DBNull.Value)
		scCommand.Parameters(21).Value = If(CObj(m_decPriceLvl10), DBNull.Value)
		scCommand.Parameters(22).Value = If(CObj(m_decPriceLvl11), DBNull.Value)
		scCommand.Parameters(23).Value = If(CObj(m_decPriceLvl12), DBNull.Value)
		scCommand.Parameters(24).Value = If(CObj(m_decPriceLvl13), DBNull.Value)
		scCommand.Parameters(25).Value = If(CObj(m_decPriceLvl14), DBNull.Value)
		scCommand.Parameters(26).Value = If(CObj(m_decPriceLvl15), DBNull.Value)
		scCommand.Parameters(27).Value = If(CObj(m_decPriceLvl16), DBNull.Value)
		scCommand.Parameters(28).Value = If(CObj(m_decPriceLvl17), DBNull.Value)
		scCommand.Parameters(29).Value = If(CObj(m_decPriceLvl18), DBNull.Value)
		scCommand.Parameters(30).Value = If(CObj(m_decPriceLvl19), DBNull.Value)
		scCommand.Parameters(31).Value = If(CObj(m_decPriceLvl20), DBNull.Value)
		scCommand.Parameters(32).Value = If(CObj(m_decPriceLvl21), DBNull.Value)
		scCommand.Parameters(33).Value = If(CObj(m_decPriceLvl22), DBNull.Value)
		scCommand.Parameters(34).Value = If(CObj(m_decPriceLvl23), DBNull.Value)
		scCommand.Parameters(35).Value = If(CObj(m_decPriceLvl24), DBNull.Value)
		scCommand.Parameters(36).Value = If(CObj(m_decPriceLvl25), DBNull.Value)
		scCommand.Parameters(37).Value = If(CObj(m_decPriceLvl26), DBNull.Value)
		scCommand.Parameters(38).Value = If(CObj(m_decPriceLvl27), DBNull.Value)
		scCommand.Parameters(39).Value = If(CObj(m_decPriceLvl28), DBNull.Value)
		scCommand.Parameters(40).Value = If(CObj(m_decPriceLvl29), DBNull.Value)
		scCommand.Parameters(41).Value = If(CObj(m_decPriceLvl30), DBNull.Value)
		scCommand.Parameters(42).Value = If(CObj(m_shtSpecieCode), DBNull.Value)
		scCommand.Parameters(43).Value = If(CObj(m_intProductTypeID), DBNull.Value)
		scCommand.Parameters(44).Value = If(CObj(m_intProductLocationID), DBNull.Value)
		scCommand.Parameters(45).Value = If(CObj(m_gProductCategoryID), DBNull.Value)
		scCommand.Parameters(46).Value = If(CObj(m_intProductGroupID), DBNull.Value)
		scCommand.Parameters(47).Value = If(CObj(m_intProductAreaID), DBNull.Value)
		scCommand.Parameters(48).Value = If(CObj(m_intProductPackagingID), DBNull.Value)
		scCommand.Parameters(49).Value = If(CObj(m_strProductCustomText1), DBNull.Value)
		scCommand.Parameters(50).Value = If(CObj(m_strProductCustomText2), DBNull.Value)
		scCommand.Parameters(51).Value = If(CObj(m_strProductCustomText3), DBNull.Value)
		scCommand.Parameters(52).Value = If(CObj(m_strProductCustomText4), DBNull.Value)
		scCommand.Parameters(53).Value = If(CObj(m_strProductCustomText5), DBNull.Value)
		scCommand.Parameters(54).Value = If(CObj(m_strProductCustomerCode), DBNull.Value)
		scCommand.Parameters(55).Value = If(CObj(m_lngProductEANBarcode), DBNull.Value)
		scCommand.Parameters(56).Value = If(CObj(m_decProductCurrentQTY), DBNull.Value)
		scCommand.Parameters(57).Value = If(CObj(m_decProductCurrentWeight), DBNull.Value)
		scCommand.Parameters(58).Value = If(CObj(m_strProductReplacementCode1), DBNull.Value)
		scCommand.Parameters(59).Value = If(CObj(m_strProductReplacementCode2), DBNull.Value)
		scCommand.Parameters(60).Value = If(CObj(m_dProductLastSyncBL), DBNull.Value)
		scCommand.Parameters(61).Value = If(CObj(m_dProductLastSyncBN), DBNull.Value)
		scCommand.Parameters(62).Value = If(CObj(m_dProductLastSyncFS), DBNull.Value)
		scCommand.Parameters(63).Value = If(CObj(m_strIntegrationSystemProductSource), DBNull.Value)
		' Index 64 closes the 65 parameters of the update command.
		scCommand.Parameters(64).Value = If(CObj(m_strIntegrationSystemProductID), DBNull.Value)
	End Sub

	''' <summary>
	''' Cell positions follow CreateBulkMergeTable; the last cell is the modified flag.
	''' </summary>
	Protected Sub SetRowMerge(drRow As DataRow)
		' The ID goes into the row as-is. A new record carries 0 here, so its #Source row falls to
		' the merge's NOT MATCHED branch.
		drRow(0) = m_intProductID
		drRow(1) = If(CObj(m_strProductPLUCode), DBNull.Value)
		drRow(2) = If(CObj(m_strProductAccountingCode), DBNull.Value)
		drRow(3) = If(CObj(m_strProductDescription), DBNull.Value)
		drRow(4) = If(CObj(m_strProductWebDescription), DBNull.Value)
		' Written as plain Booleans. Both BIT columns of #Source therefore always receive 0 or 1
		' from this path.
		drRow(5) = m_blnProductInactive
		drRow(6) = m_blnProductWeightBased
		drRow(7) = If(CObj(m_blnProductTax), DBNull.Value)
		drRow(8) = If(CObj(m_strProductTypeOrder), DBNull.Value)
		drRow(9) = If(CObj(m_strCyhperType), DBNull.Value)
		drRow(10) = If(CObj(m_decProductCost), DBNull.Value)
		drRow(11) = If(CObj(m_decProductPrice), DBNull.Value)
		drRow(12) = If(CObj(m_decPriceLvl1), DBNull.Value)
		drRow(13) = If(CObj(m_decPriceLvl2), DBNull.Value)
		drRow(14) = If(CObj(m_decPriceLvl3), DBNull.Value)
		drRow(15) = If(CObj(m_decPriceLvl4), DBNull.Value)
		drRow(16) = If(CObj(m_decPriceLvl5), DBNull.Value)
		drRow(17) = If(CObj(m_decPriceLvl6), DBNull.Value)
		drRow(18) = If(CObj(m_decPriceLvl7), DBNull.Value)
		drRow(19) = If(CObj(m_decPriceLvl8), DBNull.Value)
		drRow(20) = If(CObj(m_decPriceLvl9), DBNull.Value)
		drRow(21) = If(CObj(m_decPriceLvl10), DBNull.Value)
		drRow(22) = If(CObj(m_decPriceLvl11), DBNull.Value)
		drRow(23) = If(CObj(m_decPriceLvl12), DBNull.Value)
		drRow(24) = If(CObj(m_decPriceLvl13), DBNull.Value)
		drRow(25) = If(CObj(m_decPriceLvl14), DBNull.Value)
		drRow(26) = If(CObj(m_decPriceLvl15), DBNull.Value)
		drRow(27) = If(CObj(m_decPriceLvl16), DBNull.Value)
		drRow(28) = If(CObj(m_decPriceLvl17), DBNull.Value)
		drRow(29) = If(CObj(m_decPriceLvl18), DBNull.Value)
		drRow(30) = If(CObj(m_decPriceLvl19), DBNull.Value)
		drRow(31) = If(CObj(m_decPriceLvl20), DBNull.Value)
		drRow(32) = If(CObj(m_decPriceLvl21), DBNull.Value)
		drRow(33) = If(CObj(m_decPriceLvl22), DBNull.Value)
		drRow(34) = If(CObj(m_decPriceLvl23), DBNull.Value)
		drRow(35) = If(CObj(m_decPriceLvl24), DBNull.Value)
		drRow(36) = If(CObj(m_decPriceLvl25), DBNull.Value)
		drRow(37) = If(CObj(m_decPriceLvl26), DBNull.Value)
		drRow(38) = If(CObj(m_decPriceLvl27), DBNull.Value)
		drRow(39) = If(CObj(m_decPriceLvl28), DBNull.Value)
		drRow(40) = If(CObj(m_decPriceLvl29), DBNull.Value)
		drRow(41) = If(CObj(m_decPriceLvl30), DBNull.Value)
		drRow(42) = If(CObj(m_shtSpecieCode), DBNull.Value)
		drRow(43) = If(CObj(m_intProductTypeID), DBNull.Value)
		drRow(44) = If(CObj(m_intProductLocationID), DBNull.Value)
		drRow(45) = If(CObj(m_gProductCategoryID), DBNull.Value)
		drRow(46) = If(CObj(m_intProductGroupID), DBNull.Value)
		drRow(47) = If(CObj(m_intProductAreaID), DBNull.Value)
		drRow(48) = If(CObj(m_intProductPackagingID), DBNull.Value)
		drRow(49) = If(CObj(m_strProductCustomText1), DBNull.Value)
		drRow(50) = If(CObj(m_strProductCustomText2), DBNull.Value)
		drRow(51) = If(CObj(m_strProductCustomText3), DBNull.Value)
		drRow(52) = If(CObj(m_strProductCustomText4), DBNull.Value)
		drRow(53) = If(CObj(m_strProductCustomText5), DBNull.Value)
		drRow(54) = If(CObj(m_strProductCustomerCode), DBNull.Value)
		drRow(55) = If(CObj(m_lngProductEANBarcode), DBNull.Value)
		drRow(56) = If(CObj(m_decProductCurrentQTY), DBNull.Value)
		drRow(57) = If(CObj(m_decProductCurrentWeight), DBNull.Value)
		drRow(58) = If(CObj(m_strProductReplacementCode1), DBNull.Value)
		drRow(59) = If(CObj(m_strProductReplacementCode2), DBNull.Value)
		drRow(60) = If(CObj(m_dProductLastSyncBL), DBNull.Value)
		drRow(61) = If(CObj(m_dProductLastSyncBN), DBNull.Value)
		drRow(62) = If(CObj(m_dProductLastSyncFS), DBNull.Value)
		drRow(63) = If(CObj(m_strIntegrationSystemProductSource), DBNull.Value)
		drRow(64) = If(CObj(m_strIntegrationSystemProductID), DBNull.Value)
		' Index 65 is the column named by BULK_MERGE_MODIFIED_FLAG_FIELD. A new record may carry
		' False here; that does not matter, because the insert branch does not test the flag.
		drRow(65) = m_blnIsDirty
	End Sub

#End Region

#Region " Static Loader Functions "

	''' <summary>
	''' With no filter, sort or parameters, this reads the whole table in whatever order the server
	''' returns it. Every record comes back clean and not new.
	''' </summary>
	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProduct))
		' The Using disposes the command once the list is built. LoadFromCommandListAsync has
		' already closed its reader by then.
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

	''' <summary>
	''' Overload with no flag. Passing True selects only rows whose ProductInactive is 0.
	''' </summary>
	Public Shared Function LoadAllActiveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProduct))
		Return LoadAllActiveAsync(True, scConnection, stTransaction)
	End Function

	''' <summary>
	''' The filter uses =, so products whose ProductInactive is NULL are returned for neither True nor False.
	''' </summary>
	Public Shared Async Function LoadAllActiveAsync(blnActive As Boolean, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProduct))
		' The flag is inverted before binding: blnActive = True gives @ProductInactive = 0, and
		' False gives 1. The condition goes in as a fragment with a parameter, so no value is
		' concatenated into the SQL.
		Using scCommand As SqlCommand = CreateSelect({"[ProductInactive] = @ProductInactive"}, {CreateParam("@ProductInactive", SqlDbType.Bit, Not blnActive)}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

#End Region

#Region " Save "

	''' <summary>
	''' A new record is inserted and takes its new ID; a loaded one is updated only when a property other than the ID changed.
	''' </summary>
	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		' The new branch is tested first. A new record is inserted even when no setter marked it
		' dirty, so a default-constructed product can be saved as-is.
		If m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				' The insert text ends with SELECT * FROM @Output, so the new key comes back as a
				' result set. That is why the command is read with ExecuteReaderAsync and not
				' ExecuteNonQueryAsync.
				Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
					' @Output has one INT column, so ordinal 0 is the generated key. Assigning it
					' through the property raises PropertyChanged, and the late-bound value is
					' converted to Integer.
					If Await drReader.ReadAsync() Then ProductID = drReader(0)
				End Using
			End Using
		ElseIf m_blnIsDirty Then
			' Reached only for a loaded record with a changed property. A clean loaded record
			' skips both branches and sends nothing.
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
			End Using
		End If
		' Both flags are cleared after every successful pass, including one that sent nothing. If
		' a command throws, these lines are not reached and the record keeps its flags for a
		' retry.
		m_blnIsNew = False
		m_blnIsDirty = False
	End Function

	''' <summary>
	''' Sends the new and changed records in one merge: new ones are inserted and take their new IDs, changed ones are updated.
	''' </summary>
	Public Shared Async Function SaveAsync(lstRecords As List(Of DbSmsProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		' Only new or dirty records enter the merge. Because the array keeps the list order,
		' ProcessMergeAsync can map each output index back to one of these records. An empty
		' selection still runs the merge and returns Changes(0, 0). Both clauses are always turned
		' on here.
		Return Await BulkMergeAsync(lstRecords.Where(Function(oRecord) oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty).ToArray(), True, True, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Counts read from the merge's output rows. For three inserts and two updates, Changes(3, 2)
	''' gives Total 5.
	''' </summary>
	Public Structure Changes
		Public Total As Integer
		Public Inserted As Integer
		Public Updated As Integer
		Public Sub New(intInserted As Integer, intUpdated As Integer)
			' Total is derived only in this constructor. A default Changes() has all three at 0.
			Total = intInserted + intUpdated
			Inserted = intInserted
			Updated = intUpdated
		End Sub
	End Structure

#End Region

#Region " Bulk Internals "

	''' <summary>
	''' Order matters: create #Source, fill it, run the merge, then drop the table.
	''' ProcessMergeAsync writes the generated IDs back into atRecords while it reads. Only once
	''' everything has succeeded are the flags of every passed record cleared.
	''' </summary>
	Protected Shared Async Function BulkMergeAsync(atRecords As DbSmsProduct(), blnInsert As Boolean, blnUpdate As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim oChanges As Changes
		Dim oError As Exception = Nothing
		' Runs outside the Try. If the CREATE fails, there is no table to drop and the exception
		' goes straight to the caller. #Source must not already exist on this connection, or the
		' CREATE fails.
		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Try
			' The upload and the merge share the connection and transaction that created #Source.
			' A session temp table is visible only to that same session.
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, scConnection, stTransaction)
				oChanges = Await ProcessMergeAsync(atRecords, scMerge)
			End Using
		Catch oException As Exception
			' The exception is kept rather than thrown here, so that the Finally can see whether a
			' failure happened. It is thrown again only after the cleanup decision.
			oError = oException
		Finally
			' A failed transaction is left for the caller to roll back, which drops #Source with it.
			If oError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
		End Try
		' Thrown before the flag loop, so a failed merge leaves every record new or dirty as
		' before and a retry sends them again.
		If oError IsNot Nothing Then Throw oError
		' Clears flags on every record passed in, including matched records whose flag was off and
		' which therefore produced no output row.
		For Each oRecord As DbSmsProduct In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next
		Return oChanges
	End Function

	''' <summary>
	''' Each output row carries the affected row's ID, the action and the record's #Source index.
	''' Rows the merge skipped produce no output. The sum of the two counters therefore equals the
	''' rows actually inserted or updated.
	''' </summary>
	Protected Shared Async Function ProcessMergeAsync(atRecords As DbSmsProduct(), scMerge As SqlCommand) As Task(Of Changes)
		Dim intInserted, intUpdated As Integer
		Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
			Do While Await drReader.ReadAsync()
				' Column 2 is the IDENTITY value from #Source, numbered from 0 in upload order, so
				' it indexes straight into atRecords. Column 0 is the ID after the action: the new
				' key for an insert, the unchanged key for an update.
				atRecords(CInt(drReader(2))).ProductID = drReader(0)
				' $action comes back as INSERT or UPDATE. The comparison is lower-cased, and any
				' value other than insert is counted as updated.
				If CStr(drReader(1)).ToLower() = "insert" Then intInserted += 1 Else intUpdated += 1
			Loop
		End Using
		' Counts are returned rather than stored. The IDs have already been written into the
		' records while reading.
		Return New Changes(intInserted, intUpdated)
	End Function

	''' <summary>
	''' Builds one in-memory row per record, in array order, and bulk-copies them into #Source. The
	''' upload order is what the identity column numbers, so it must match the order of atRecords.
	''' </summary>
	Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbSmsProduct(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		' A fresh table per call, with the column names and types that the name-based mapping
		' below needs.
		Using dtBulk As DataTable = CreateBulkMergeTable()
			For Each oRecord As DbSmsProduct In atRecords
				Dim drRow As DataRow = dtBulk.NewRow()
				' SetRowMerge fills the cells by position, so its indexes must follow the column
				' order of CreateBulkMergeTable.
				oRecord.SetRowMerge(drRow)
				dtBulk.Rows.Add(drRow)
			Next
			' The bulk copy is given the same transaction as the CREATE and the MERGE, so inside a
			' transaction the staged rows are part of it.
			Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scBulkCopy.DestinationTableName = "#Source"
				' Mapping by name leaves #Source's identity column [__RecordIndex__] to number the rows from 0.
				For Each oColumn As DataColumn In dtBulk.Columns
					scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
				Next
				' One server round trip for all rows. #Source has no key, so duplicate IDs are
				' copied as they are.
				Await scBulkCopy.WriteToServerAsync(dtBulk)
			End Using
		End Using
	End Function

	''' <summary>
	''' Creates the session temp table the merge reads from. Its column names must match
	''' CreateBulkMergeTable, its modified-flag column must match BULK_MERGE_MODIFIED_FLAG_FIELD,
	''' and its extra identity column numbers the uploaded rows.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		' Types are deliberately wide: every text column is NVARCHAR(MAX), and decimals are
		' DECIMAL(29,9), allowing 20 integer digits and 9 after the point. The final conversion to
		' the real column types happens in the MERGE. __MODIFIED__ is NOT NULL, so every uploaded
		' row must carry True or False.
		Const strSQL As String = "CREATE TABLE [#Source] ([ProductID] INT, [ProductPLUCode] NVARCHAR(MAX), [ProductAccountingCode] NVARCHAR(MAX), [ProductDescription] NVARCHAR(MAX), [ProductWebDescription] NVARCHAR(MAX), [ProductInactive] BIT, [ProductWeightBased] BIT, [ProductTax] BIT, [ProductTypeOrder] NVARCHAR(MAX), [CyhperType] NVARCHAR(MAX), [ProductCost] DECIMAL(29,9), [ProductPrice] DECIMAL(29,9), [PriceLvl1] DECIMAL(29,9), [PriceLvl2] DECIMAL(29,9), [PriceLvl3] DECIMAL(29,9), [PriceLvl4] DECIMAL(29,9), [PriceLvl5] DECIMAL(29,9), [PriceLvl6] DECIMAL(29,9), [PriceLvl7] DECIMAL(29,9), [PriceLvl8] DECIMAL(29,9), [PriceLvl9] DECIMAL(29,9), [PriceLvl10] DECIMAL(29,9), [PriceLvl11] DECIMAL(29,9), [PriceLvl12] DECIMAL(29,9), [PriceLvl13] DECIMAL(29,9), [PriceLvl14] DECIMAL(29,9), [PriceLvl15] DECIMAL(29,9), [PriceLvl16] DECIMAL(29,9), [PriceLvl17] DECIMAL(29,9), [PriceLvl18] DECIMAL(29,9), [PriceLvl19] DECIMAL(29,9), [PriceLvl20] DECIMAL(29,9), [PriceLvl21] DECIMAL(29,9), [PriceLvl22] DECIMAL(29,9), [PriceLvl23] DECIMAL(29,9), [PriceLvl24] DECIMAL(29,9), [PriceLvl25] DECIMAL(29,9), [PriceLvl26] DECIMAL(29,9), [PriceLvl27] DECIMAL(29,9), [PriceLvl28] DECIMAL(29,9), [PriceLvl29] DECIMAL(29,9), [PriceLvl30] DECIMAL(29,9), [SpecieCode] SMALLINT, [ProductTypeID] INT, [ProductLocationID] INT, [ProductCategoryID] UNIQUEIDENTIFIER, [ProductGroupID] INT, [ProductAreaID] INT, [ProductPackagingID] INT, [ProductCustomText1] NVARCHAR(MAX), [ProductCustomText2] NVARCHAR(MAX), [ProductCustomText3] NVARCHAR(MAX), [ProductCustomText4] NVARCHAR(MAX), [ProductCustomText5] NVARCHAR(MAX), [ProductCustomerCode] NVARCHAR(MAX), [ProductEANBarcode] BIGINT, [ProductCurrentQTY] DECIMAL(29,9), [ProductCurrentWeight] DECIMAL(29,9), [ProductReplacementCode1] NVARCHAR(MAX), [ProductReplacementCode2] NVARCHAR(MAX), [ProductLastSyncBL] DATETIME, [ProductLastSyncBN] DATETIME, [ProductLastSyncFS] DATETIME, [IntegrationSystemProductSource] NVARCHAR(MAX), [IntegrationSystemProductID] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			Await scCreate.ExecuteNonQueryAsync()
		End Using
	End Function

	''' <summary>
	''' Runs synchronously because it is called from a Finally block, where Visual Basic does not
	''' allow Await. An exception here replaces any pending one from the Finally.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Using scDrop As New SqlCommand("DROP TABLE [#Source]", scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
			scDrop.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Mirrors #Source minus __RecordIndex__, which the server fills in. Nullable fields are
	''' declared with their base types because DataTable columns hold DBNull rather than nullable
	''' values.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable
		' The table name is only a label. SqlBulkCopy writes to #Source through
		' DestinationTableName, whatever this name is.
		Dim dtBulk As New DataTable("Product")
		With dtBulk.Columns
			' An Integer column for the key. New records put 0 here, matching the expectation of
			' the MERGE ON clause.
			.Add("ProductID", GetType(Integer))
			.Add("ProductPLUCode", GetType(String))
			.Add("ProductAccountingCode", GetType(String))
			.Add("ProductDescription", GetType(String))
			.Add("ProductWebDescription", GetType(String))
			.Add("ProductInactive", GetType(Boolean))
			.Add("ProductWeightBased", GetType(Boolean))
			.Add("ProductTax", GetType(Boolean))
			.Add("ProductTypeOrder", GetType(String))
			.Add("CyhperType", GetType(String))
			.Add("ProductCost", GetType(Decimal))
			.Add("ProductPrice", GetType(Decimal))
			.Add("PriceLvl1", GetType(Decimal))
			.Add("PriceLvl2", GetType(Decimal))
			.Add("PriceLvl3", GetType(Decimal))
			.Add("PriceLvl4", GetType(Decimal))
			.Add("PriceLvl5", GetType(Decimal))
			.Add("PriceLvl6", GetType(Decimal))
			.Add("PriceLvl7", GetType(Decimal))
			.Add("PriceLvl8", GetType(Decimal))
			.Add("PriceLvl9", GetType(Decimal))
			.Add("PriceLvl10", GetType(Decimal))
			.Add("PriceLvl11", GetType(Decimal))
			.Add("PriceLvl12", GetType(Decimal))
			.Add("PriceLvl13", GetType(Decimal))
			.Add("PriceLvl14", GetType(Decimal))
			.Add("PriceLvl15", GetType(Decimal))
			.Add("PriceLvl16", GetType(Decimal))
			.Add("PriceLvl17", GetType(Decimal))
			.Add("PriceLvl18", GetType(Decimal))
			.Add("PriceLvl19", GetType(Decimal))
			.Add("PriceLvl20", GetType(Decimal))
			.Add("PriceLvl21", GetType(Decimal))
			.Add("PriceLvl22", GetType(Decimal))
			.Add("PriceLvl23", GetType(Decimal))
			.Add("PriceLvl24", GetType(Decimal))
			.Add("PriceLvl25", GetType(Decimal))
			.Add("PriceLvl26", GetType(Decimal))
			.Add("PriceLvl27", GetType(Decimal))
			.Add("PriceLvl28", GetType(Decimal))
			.Add("PriceLvl29", GetType(Decimal))
			.Add("PriceLvl30", GetType(Decimal))
			.Add("SpecieCode", GetType(Short))
			.Add("ProductTypeID", GetType(Integer))
			.Add("ProductLocationID", GetType(Integer))
			.Add("ProductCategoryID", GetType(Guid))
			.Add("ProductGroupID", GetType(Integer))
			.Add("ProductAreaID", GetType(Integer))
			.Add("ProductPackagingID", GetType(Integer))
			.Add("ProductCustomText1", GetType(String))
			.Add("ProductCustomText2", GetType(String))
			.Add("ProductCustomText3", GetType(String))
			.Add("ProductCustomText4", GetType(String))
			.Add("ProductCustomText5", GetType(String))
			.Add("ProductCustomerCode", GetType(String))
			.Add("ProductEANBarcode", GetType(Long))
			.Add("ProductCurrentQTY", GetType(Decimal))
			.Add("ProductCurrentWeight", GetType(Decimal))
			.Add("ProductReplacementCode1", GetType(String))
			.Add("ProductReplacementCode2", GetType(String))
			.Add("ProductLastSyncBL", GetType(Date))
			.Add("ProductLastSyncBN", GetType(Date))
			.Add("ProductLastSyncFS", GetType(Date))
			.Add("IntegrationSystemProductSource", GetType(String))
			.Add("IntegrationSystemProductID", GetType(String))
			' The last column takes its name from the constant, so it maps onto #Source's NOT NULL
			' BIT column of that name.
			.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		End With
		Return dtBulk
	End Function

#End Region

#Region " SQL Commands "

	''' <summary>
	''' Reads every row of the first result set into new records. Each record comes back clean and
	''' not new, so saving it unchanged sends nothing. An empty result gives an empty list, not
	''' Nothing.
	''' </summary>
	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsProduct))
		Dim lstRecords As New List(Of DbSmsProduct)
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			' Built from the reader's schema before the first ReadAsync. The field names are
			' available once the command has executed, even when no rows follow.
			Dim oOrdinals As New Ordinals(drReader)
			Do While Await drReader.ReadAsync()
				' The same Ordinals instance serves every row, so the name scan happens once per
				' call.
				lstRecords.Add(New DbSmsProduct(drReader, oOrdinals))
			Loop
		End Using
		Return lstRecords
	End Function

	''' <summary>
	''' Typed explicitly so the provider does not have to infer the SQL type from the value.
	''' LoadAllActiveAsync uses it to bind Bit.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Each where clause is parenthesised and joined with AND; values go in aspParams.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' Always selects the 65 escaped columns from [Product]. Where and sort fragments are
		' pasted in verbatim, so they must be trusted SQL text with values bound through
		' aspParams.
		Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [Product]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			' {"A = @a", "B > 1"} gives WHERE (A = @a) and, on the next line, AND (B > 1). The
			' parentheses keep an OR inside one fragment from leaking into the others.
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' Sort fragments are joined by commas in array order, so {"[ProductDescription]",
			' "[ProductID] DESC"} sorts by description first, then by ID descending.
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If
		' The caller owns the returned command and must dispose it, as the loaders do with Using.
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		' The parameters are added to this command's collection. An SqlParameter can belong to
		' only one collection, so an array cannot be reused for a second command while the first
		' still holds it.
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand
	End Function

	''' <summary>
	''' A fresh command per save with 64 typed parameters and no values. SetParamsInsert fills them
	''' by position before execution.
	''' </summary>
	Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' Capturing the key with OUTPUT INTO a table variable and then selecting it, rather than a
		' bare OUTPUT to the client, keeps the statement valid on a table with enabled triggers.
		' ProductID is not in the column list, so the database supplies it.
		Dim strSQL As String = "DECLARE @Output TABLE([ProductID] INT);" & vbCrLf & "INSERT INTO [Product] ([ProductPLUCode], [ProductAccountingCode], [ProductDescription], [ProductWebDescription], [ProductInactive], [ProductWeightBased], [ProductTax], [ProductTypeOrder], [CyhperType], [ProductCost], [ProductPrice], [PriceLvl1], [PriceLvl2], [PriceLvl3], [PriceLvl4], [PriceLvl5], [PriceLvl6], [PriceLvl7], [PriceLvl8], [PriceLvl9], [PriceLvl10], [PriceLvl11], [PriceLvl12], [PriceLvl13], [PriceLvl14], [PriceLvl15], [PriceLvl16], [PriceLvl17], [PriceLvl18], [PriceLvl19], [PriceLvl20], [PriceLvl21], [PriceLvl22], [PriceLvl23], [PriceLvl24], [PriceLvl25], [PriceLvl26], [PriceLvl27], [PriceLvl28], [PriceLvl29], [PriceLvl30], [SpecieCode], [ProductTypeID], [ProductLocationID], [ProductCategoryID], [ProductGroupID], [ProductAreaID], [ProductPackagingID], [ProductCustomText1], [ProductCustomText2], [ProductCustomText3], [ProductCustomText4], [ProductCustomText5], [ProductCustomerCode], [ProductEANBarcode], [ProductCurrentQTY], [ProductCurrentWeight], [ProductReplacementCode1], [ProductReplacementCode2], [ProductLastSyncBL], [ProductLastSyncBN], [ProductLastSyncFS], [IntegrationSystemProductSource], [IntegrationSystemProductID])" & vbCrLf & "OUTPUT INSERTED.[ProductID] INTO @Output" & vbCrLf &
			"VALUES (@ProductPLUCode, @ProductAccountingCode, @ProductDescription, @ProductWebDescription, @ProductInactive, @ProductWeightBased, @ProductTax, @ProductTypeOrder, @CyhperType, @ProductCost, @ProductPrice, @PriceLvl1, @PriceLvl2, @PriceLvl3, @PriceLvl4, @PriceLvl5, @PriceLvl6, @PriceLvl7, @PriceLvl8, @PriceLvl9, @PriceLvl10, @PriceLvl11, @PriceLvl12, @PriceLvl13, @PriceLvl14, @PriceLvl15, @PriceLvl16, @PriceLvl17, @PriceLvl18, @PriceLvl19, @PriceLvl20, @PriceLvl21, @PriceLvl22, @PriceLvl23, @PriceLvl24, @PriceLvl25, @PriceLvl26, @PriceLvl27, @PriceLvl28, @PriceLvl29, @PriceLvl30, @SpecieCode, @ProductTypeID, @ProductLocationID, @ProductCategoryID, @ProductGroupID, @ProductAreaID, @ProductPackagingID, @ProductCustomText1, @ProductCustomText2, @ProductCustomText3, @ProductCustomText4, @ProductCustomText5, @ProductCustomerCode, @ProductEANBarcode, @ProductCurrentQTY, @ProductCurrentWeight, @ProductReplacementCode1, @ProductReplacementCode2, @ProductLastSyncBL, @ProductLastSyncBN, @ProductLastSyncFS, @IntegrationSystemProductSource, @IntegrationSystemProductID);" & vbCrLf & "SELECT * FROM @Output"
		' Shares the caller's connection and transaction. The connection must already be open when
		' SaveAsync executes the command.
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		With scCommand.Parameters
			' The Add order is the contract with SetParamsInsert: the first Add is index 0.
			' Inserting a new column means adding it at the same position in the column list, the
			' VALUES list, this block and the setter.
			.Add("@ProductPLUCode", SqlDbType.NVarChar)
			.Add("@ProductAccountingCode", SqlDbType.NVarChar)
			.Add("@ProductDescription", SqlDbType.NVarChar)
			.Add("@ProductWebDescription", SqlDbType.NVarChar)
			.Add("@ProductInactive", SqlDbType.Bit)
			.Add("@ProductWeightBased", SqlDbType.Bit)
			.Add("@ProductTax", SqlDbType.Bit)
			.Add("@ProductTypeOrder", SqlDbType.NVarChar)
			.Add("@CyhperType", SqlDbType.NVarChar)
			.Add("@ProductCost", SqlDbType.Decimal)
			.Add("@ProductPrice", SqlDbType.Decimal)
			.Add("@PriceLvl1", SqlDbType.Decimal)
			.Add("@PriceLvl2", SqlDbType.Decimal)
			.Add("@PriceLvl3", SqlDbType.Decimal)
			.Add("@PriceLvl4", SqlDbType.Decimal)
			.Add("@PriceLvl5", SqlDbType.Decimal)
			.Add("@PriceLvl6", SqlDbType.Decimal)
			.Add("@PriceLvl7", SqlDbType.Decimal)
			.Add("@PriceLvl8", SqlDbType.Decimal)
			.Add("@PriceLvl9", SqlDbType.Decimal)
			.Add("@PriceLvl10", SqlDbType.Decimal)
			.Add("@PriceLvl11", SqlDbType.Decimal)
			.Add("@PriceLvl12", SqlDbType.Decimal)
			.Add("@PriceLvl13", SqlDbType.Decimal)
			.Add("@PriceLvl14", SqlDbType.Decimal)
			.Add("@PriceLvl15", SqlDbType.Decimal)
			.Add("@PriceLvl16", SqlDbType.Decimal)
			.Add("@PriceLvl17", SqlDbType.Decimal)
			.Add("@PriceLvl18", SqlDbType.Decimal)
			.Add("@PriceLvl19", SqlDbType.Decimal)
			.Add("@PriceLvl20", SqlDbType.Decimal)
			.Add("@PriceLvl21", SqlDbType.Decimal)
			.Add("@PriceLvl22", SqlDbType.Decimal)
			.Add("@PriceLvl23", SqlDbType.Decimal)
			.Add("@PriceLvl24", SqlDbType.Decimal)
			.Add("@PriceLvl25", SqlDbType.Decimal)
			.Add("@PriceLvl26", SqlDbType.Decimal)
			.Add("@PriceLvl27", SqlDbType.Decimal)
			.Add("@PriceLvl28", SqlDbType.Decimal)
			.Add("@PriceLvl29", SqlDbType.Decimal)
			.Add("@PriceLvl30", SqlDbType.Decimal)
			.Add("@SpecieCode", SqlDbType.SmallInt)
			.Add("@ProductTypeID", SqlDbType.Int)
			.Add("@ProductLocationID", SqlDbType.Int)
			.Add("@ProductCategoryID", SqlDbType.UniqueIdentifier)
			.Add("@ProductGroupID", SqlDbType.Int)
			.Add("@ProductAreaID", SqlDbType.Int)
			.Add("@ProductPackagingID", SqlDbType.Int)
			.Add("@ProductCustomText1", SqlDbType.NVarChar)
			.Add("@ProductCustomText2", SqlDbType.NVarChar)
			.Add("@ProductCustomText3", SqlDbType.NVarChar)
			.Add("@ProductCustomText4", SqlDbType.NVarChar)
			.Add("@ProductCustomText5", SqlDbType.NVarChar)
			.Add("@ProductCustomerCode", SqlDbType.NVarChar)
			.Add("@ProductEANBarcode", SqlDbType.BigInt)
			.Add("@ProductCurrentQTY", SqlDbType.Decimal)
			.Add("@ProductCurrentWeight", SqlDbType.Decimal)
			.Add("@ProductReplacementCode1", SqlDbType.NVarChar)
			.Add("@ProductReplacementCode2", SqlDbType.NVarChar)
			.Add("@ProductLastSyncBL", SqlDbType.DateTime)
			.Add("@ProductLastSyncBN", SqlDbType.DateTime)
			.Add("@ProductLastSyncFS", SqlDbType.DateTime)
			.Add("@IntegrationSystemProductSource", SqlDbType.NVarChar)
			.Add("@IntegrationSystemProductID", SqlDbType.NVarChar)
		End With
		Return scCommand
	End Function

	''' <summary>
	''' Rewrites all 64 data columns of one row, not just the changed ones, so any concurrent edit
	''' to other columns of that row is overwritten by this record's values.
	''' </summary>
	Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' Every column is SET from its parameter, and the WHERE binds @ProductID, which is index 0
		' in the parameter order.
		Dim strSQL As String = "UPDATE [Product]" & vbCrLf &
			"SET [ProductPLUCode] = @ProductPLUCode, [ProductAccountingCode] = @ProductAccountingCode, [ProductDescription] = @ProductDescription, [ProductWebDescription] = @ProductWebDescription, [ProductInactive] = @ProductInactive, [ProductWeightBased] = @ProductWeightBased, [ProductTax] = @ProductTax, [ProductTypeOrder] = @ProductTypeOrder, [CyhperType] = @CyhperType, [ProductCost] = @ProductCost, [ProductPrice] = @ProductPrice, [PriceLvl1] = @PriceLvl1, [PriceLvl2] = @PriceLvl2, [PriceLvl3] = @PriceLvl3, [PriceLvl4] = @PriceLvl4, [PriceLvl5] = @PriceLvl5, [PriceLvl6] = @PriceLvl6, [PriceLvl7] = @PriceLvl7, [PriceLvl8] = @PriceLvl8, [PriceLvl9] = @PriceLvl9, [PriceLvl10] = @PriceLvl10, [PriceLvl11] = @PriceLvl11, [PriceLvl12] = @PriceLvl12, [PriceLvl13] = @PriceLvl13, [PriceLvl14] = @PriceLvl14, [PriceLvl15] = @PriceLvl15, [PriceLvl16] = @PriceLvl16, [PriceLvl17] = @PriceLvl17, [PriceLvl18] = @PriceLvl18, [PriceLvl19] = @PriceLvl19, [PriceLvl20] = @PriceLvl20, [PriceLvl21] = @PriceLvl21, [PriceLvl22] = @PriceLvl22, [PriceLvl23] = @PriceLvl23, [PriceLvl24] = @PriceLvl24, [PriceLvl25] = @PriceLvl25, [PriceLvl26] = @PriceLvl26, [PriceLvl27] = @PriceLvl27, [PriceLvl28] = @PriceLvl28, [PriceLvl29] = @PriceLvl29, [PriceLvl30] = @PriceLvl30, [SpecieCode] = @SpecieCode, [ProductTypeID] = @ProductTypeID, [ProductLocationID] = @ProductLocationID, [ProductCategoryID] = @ProductCategoryID, [ProductGroupID] = @ProductGroupID, [ProductAreaID] = @ProductAreaID, [ProductPackagingID] = @ProductPackagingID, [ProductCustomText1] = @ProductCustomText1, [ProductCustomText2] = @ProductCustomText2, [ProductCustomText3] = @ProductCustomText3, [ProductCustomText4] = @ProductCustomText4, [ProductCustomText5] = @ProductCustomText5, [ProductCustomerCode] = @ProductCustomerCode, [ProductEANBarcode] = @ProductEANBarcode, [ProductCurrentQTY] = @ProductCurrentQTY, [ProductCurrentWeight] = @ProductCurrentWeight, [ProductReplacementCode1] = @ProductReplacementCode1, [ProductReplacementCode2] = @ProductReplacementCode2, [ProductLastSyncBL] = @ProductLastSyncBL, [ProductLastSyncBN] = @ProductLastSyncBN, [ProductLastSyncFS] = @ProductLastSyncFS, [IntegrationSystemProductSource] = @IntegrationSystemProductSource, [IntegrationSystemProductID] = @IntegrationSystemProductID" & vbCrLf &
			"WHERE ([ProductID] = @ProductID)"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		With scCommand.Parameters
			' @ProductID is added first so that SetParamsUpdate can put the key at index 0 and
			' shift every data field up by one.
			.Add("@ProductID", SqlDbType.Int)
			.Add("@ProductPLUCode", SqlDbType.NVarChar)
			.Add("@ProductAccountingCode", SqlDbType.NVarChar)
			.Add("@ProductDescription", SqlDbType.NVarChar)
			.Add("@ProductWebDescription", SqlDbType.NVarChar)
			.Add("@ProductInactive", SqlDbType.Bit)
			.Add("@ProductWeightBased", SqlDbType.Bit)
			.Add("@ProductTax", SqlDbType.Bit)
			.Add("@ProductTypeOrder", SqlDbType.NVarChar)
			.Add("@CyhperType", SqlDbType.NVarChar)
			.Add("@ProductCost", SqlDbType.Decimal)
			.Add("@ProductPrice", SqlDbType.Decimal)
			.Add("@PriceLvl1", SqlDbType.Decimal)
			.Add("@PriceLvl2", SqlDbType.Decimal)
			.Add("@PriceLvl3", SqlDbType.Decimal)
			.Add("@PriceLvl4", SqlDbType.Decimal)
			.Add("@PriceLvl5", SqlDbType.Decimal)
			.Add("@PriceLvl6", SqlDbType.Decimal)
			.Add("@PriceLvl7", SqlDbType.Decimal)
			.Add("@PriceLvl8", SqlDbType.Decimal)
			.Add("@PriceLvl9", SqlDbType.Decimal)
			.Add("@PriceLvl10", SqlDbType.Decimal)
			.Add("@PriceLvl11", SqlDbType.Decimal)
			.Add("@PriceLvl12", SqlDbType.Decimal)
			.Add("@PriceLvl13", SqlDbType.Decimal)
			.Add("@PriceLvl14", SqlDbType.Decimal)
			.Add("@PriceLvl15", SqlDbType.Decimal)
			.Add("@PriceLvl16", SqlDbType.Decimal)
			.Add("@PriceLvl17", SqlDbType.Decimal)
			.Add("@PriceLvl18", SqlDbType.Decimal)
			.Add("@PriceLvl19", SqlDbType.Decimal)
			.Add("@PriceLvl20", SqlDbType.Decimal)
			.Add("@PriceLvl21", SqlDbType.Decimal)
			.Add("@PriceLvl22", SqlDbType.Decimal)
			.Add("@PriceLvl23", SqlDbType.Decimal)
			.Add("@PriceLvl24", SqlDbType.Decimal)
			.Add("@PriceLvl25", SqlDbType.Decimal)
			.Add("@PriceLvl26", SqlDbType.Decimal)
			.Add("@PriceLvl27", SqlDbType.Decimal)
			.Add("@PriceLvl28", SqlDbType.Decimal)
			.Add("@PriceLvl29", SqlDbType.Decimal)
			.Add("@PriceLvl30", SqlDbType.Decimal)
			.Add("@SpecieCode", SqlDbType.SmallInt)
			.Add("@ProductTypeID", SqlDbType.Int)
			.Add("@ProductLocationID", SqlDbType.Int)
			.Add("@ProductCategoryID", SqlDbType.UniqueIdentifier)
			.Add("@ProductGroupID", SqlDbType.Int)
			.Add("@ProductAreaID", SqlDbType.Int)
			.Add("@ProductPackagingID", SqlDbType.Int)
			.Add("@ProductCustomText1", SqlDbType.NVarChar)
			.Add("@ProductCustomText2", SqlDbType.NVarChar)
			.Add("@ProductCustomText3", SqlDbType.NVarChar)
			.Add("@ProductCustomText4", SqlDbType.NVarChar)
			.Add("@ProductCustomText5", SqlDbType.NVarChar)
			.Add("@ProductCustomerCode", SqlDbType.NVarChar)
			.Add("@ProductEANBarcode", SqlDbType.BigInt)
			.Add("@ProductCurrentQTY", SqlDbType.Decimal)
			.Add("@ProductCurrentWeight", SqlDbType.Decimal)
			.Add("@ProductReplacementCode1", SqlDbType.NVarChar)
			.Add("@ProductReplacementCode2", SqlDbType.NVarChar)
			.Add("@ProductLastSyncBL", SqlDbType.DateTime)
			.Add("@ProductLastSyncBN", SqlDbType.DateTime)
			.Add("@ProductLastSyncFS", SqlDbType.DateTime)
			.Add("@IntegrationSystemProductSource", SqlDbType.NVarChar)
			.Add("@IntegrationSystemProductID", SqlDbType.NVarChar)
		End With
		Return scCommand
	End Function

	''' <summary>
	''' Rows match on their ID: a new record (ID 0) is inserted; a matched one is updated only when its modified flag is set.
	''' Each OUTPUT row gives the row's ID, the action and the record's index in the uploaded array.
	''' </summary>
	Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' MERGE matches #Source to [Product] on the key. Its output goes INTO @Output and is
		' returned by the closing SELECT, the same trigger-safe form the insert uses. blnInsert
		' and blnUpdate choose which WHEN clauses are included.
		Dim strSQL As String = "DECLARE @Output TABLE([ProductID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & "MERGE INTO [Product] AS d" & vbCrLf & "USING [#Source] AS s" & vbCrLf & "ON (d.[ProductID] = s.[ProductID])" & vbCrLf
		If blnInsert Then
			' Unmatched source rows, including every row with ID 0, are inserted without their ID,
			' so the database supplies the key and OUTPUT reports it.
			strSQL &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
			strSQL &= "    THEN INSERT ([ProductPLUCode], [ProductAccountingCode], [ProductDescription], [ProductWebDescription], [ProductInactive], [ProductWeightBased], [ProductTax], [ProductTypeOrder], [CyhperType], [ProductCost], [ProductPrice], [PriceLvl1], [PriceLvl2], [PriceLvl3], [PriceLvl4], [PriceLvl5], [PriceLvl6], [PriceLvl7], [PriceLvl8], [PriceLvl9], [PriceLvl10], [PriceLvl11], [PriceLvl12], [PriceLvl13], [PriceLvl14], [PriceLvl15], [PriceLvl16], [PriceLvl17], [PriceLvl18], [PriceLvl19], [PriceLvl20], [PriceLvl21], [PriceLvl22], [PriceLvl23], [PriceLvl24], [PriceLvl25], [PriceLvl26], [PriceLvl27], [PriceLvl28], [PriceLvl29], [PriceLvl30], [SpecieCode], [ProductTypeID], [ProductLocationID], [ProductCategoryID], [ProductGroupID], [ProductAreaID], [ProductPackagingID], [ProductCustomText1], [ProductCustomText2], [ProductCustomText3], [ProductCustomText4], [ProductCustomText5], [ProductCustomerCode], [ProductEANBarcode], [ProductCurrentQTY], [ProductCurrentWeight], [ProductReplacementCode1], [ProductReplacementCode2], [ProductLastSyncBL], [ProductLastSyncBN], [ProductLastSyncFS], [IntegrationSystemProductSource], [IntegrationSystemProductID])" & vbCrLf
			strSQL &= "    VALUES (s.[ProductPLUCode], s.[ProductAccountingCode], s.[ProductDescription], s.[ProductWebDescription], s.[ProductInactive], s.[ProductWeightBased], s.[ProductTax], s.[ProductTypeOrder], s.[CyhperType], s.[ProductCost], s.[ProductPrice], s.[PriceLvl1], s.[PriceLvl2], s.[PriceLvl3], s.[PriceLvl4], s.[PriceLvl5], s.[PriceLvl6], s.[PriceLvl7], s.[PriceLvl8], s.[PriceLvl9], s.[PriceLvl10], s.[PriceLvl11], s.[PriceLvl12], s.[PriceLvl13], s.[PriceLvl14], s.[PriceLvl15], s.[PriceLvl16], s.[PriceLvl17], s.[PriceLvl18], s.[PriceLvl19], s.[PriceLvl20], s.[PriceLvl21], s.[PriceLvl22], s.[PriceLvl23], s.[PriceLvl24], s.[PriceLvl25], s.[PriceLvl26], s.[PriceLvl27], s.[PriceLvl28], s.[PriceLvl29], s.[PriceLvl30], s.[SpecieCode], s.[ProductTypeID], s.[ProductLocationID], s.[ProductCategoryID], s.[ProductGroupID], s.[ProductAreaID], s.[ProductPackagingID], s.[ProductCustomText1], s.[ProductCustomText2], s.[ProductCustomText3], s.[ProductCustomText4], s.[ProductCustomText5], s.[ProductCustomerCode], s.[ProductEANBarcode], s.[ProductCurrentQTY], s.[ProductCurrentWeight], s.[ProductReplacementCode1], s.[ProductReplacementCode2], s.[ProductLastSyncBL], s.[ProductLastSyncBN], s.[ProductLastSyncFS], s.[IntegrationSystemProductSource], s.[IntegrationSystemProductID])" & vbCrLf
		End If
		If blnUpdate Then
			' Matched rows whose modified flag is 0 are skipped, change nothing and produce no
			' output row. The bracketed name is built from the constant so that it follows the
			' #Source column.
			strSQL &= "WHEN MATCHED AND [" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] = 1" & vbCrLf
			strSQL &= "    THEN UPDATE SET d.[ProductPLUCode] = s.[ProductPLUCode], d.[ProductAccountingCode] = s.[ProductAccountingCode], d.[ProductDescription] = s.[ProductDescription], d.[ProductWebDescription] = s.[ProductWebDescription], d.[ProductInactive] = s.[ProductInactive], d.[ProductWeightBased] = s.[ProductWeightBased], d.[ProductTax] = s.[ProductTax], d.[ProductTypeOrder] = s.[ProductTypeOrder], d.[CyhperType] = s.[CyhperType], d.[ProductCost] = s.[ProductCost], d.[ProductPrice] = s.[ProductPrice], d.[PriceLvl1] = s.[PriceLvl1], d.[PriceLvl2] = s.[PriceLvl2], d.[PriceLvl3] = s.[PriceLvl3], d.[PriceLvl4] = s.[PriceLvl4], d.[PriceLvl5] = s.[PriceLvl5], d.[PriceLvl6] = s.[PriceLvl6], d.[PriceLvl7] = s.[PriceLvl7], d.[PriceLvl8] = s.[PriceLvl8], d.[PriceLvl9] = s.[PriceLvl9], d.[PriceLvl10] = s.[PriceLvl10], d.[PriceLvl11] = s.[PriceLvl11], d.[PriceLvl12] = s.[PriceLvl12], d.[PriceLvl13] = s.[PriceLvl13], d.[PriceLvl14] = s.[PriceLvl14], d.[PriceLvl15] = s.[PriceLvl15], d.[PriceLvl16] = s.[PriceLvl16], d.[PriceLvl17] = s.[PriceLvl17], d.[PriceLvl18] = s.[PriceLvl18], d.[PriceLvl19] = s.[PriceLvl19], d.[PriceLvl20] = s.[PriceLvl20], d.[PriceLvl21] = s.[PriceLvl21], d.[PriceLvl22] = s.[PriceLvl22], d.[PriceLvl23] = s.[PriceLvl23], d.[PriceLvl24] = s.[PriceLvl24], d.[PriceLvl25] = s.[PriceLvl25], d.[PriceLvl26] = s.[PriceLvl26], d.[PriceLvl27] = s.[PriceLvl27], d.[PriceLvl28] = s.[PriceLvl28], d.[PriceLvl29] = s.[PriceLvl29], d.[PriceLvl30] = s.[PriceLvl30], d.[SpecieCode] = s.[SpecieCode], d.[ProductTypeID] = s.[ProductTypeID], d.[ProductLocationID] = s.[ProductLocationID], d.[ProductCategoryID] = s.[ProductCategoryID], d.[ProductGroupID] = s.[ProductGroupID], d.[ProductAreaID] = s.[ProductAreaID], d.[ProductPackagingID] = s.[ProductPackagingID], d.[ProductCustomText1] = s.[ProductCustomText1], d.[ProductCustomText2] = s.[ProductCustomText2], d.[ProductCustomText3] = s.[ProductCustomText3], d.[ProductCustomText4] = s.[ProductCustomText4], d.[ProductCustomText5] = s.[ProductCustomText5], d.[ProductCustomerCode] = s.[ProductCustomerCode], d.[ProductEANBarcode] = s.[ProductEANBarcode], d.[ProductCurrentQTY] = s.[ProductCurrentQTY], d.[ProductCurrentWeight] = s.[ProductCurrentWeight], d.[ProductReplacementCode1] = s.[ProductReplacementCode1], d.[ProductReplacementCode2] = s.[ProductReplacementCode2], d.[ProductLastSyncBL] = s.[ProductLastSyncBL], d.[ProductLastSyncBN] = s.[ProductLastSyncBN], d.[ProductLastSyncFS] = s.[ProductLastSyncFS], d.[IntegrationSystemProductSource] = s.[IntegrationSystemProductSource], d.[IntegrationSystemProductID] = s.[IntegrationSystemProductID]" & vbCrLf
		End If
		' INSERTED gives the row after the action, so both inserts and updates report their
		' current ID. The semicolon after INTO @Output ends the MERGE, which SQL Server requires
		' before the SELECT.
		strSQL &= "OUTPUT INSERTED.[ProductID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf & "SELECT * FROM @Output"
		' Returned without parameters. Everything the merge needs is already in #Source, so
		' ProcessMergeAsync can execute it directly.
		Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function

#End Region

End Class
