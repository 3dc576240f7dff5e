Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [Product] table.
''' </summary>
Public Class DbPcsProduct : Implements ComponentModel.INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' CommandTimeout counts seconds, so 30000 lets a command run for about eight hours and twenty
    ''' minutes. Every SqlCommand this class builds is given this value: the selects, the insert and
    ''' update, the temp-table create and drop, and the merge.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' The same name is used for the last DataTable column, the last #Source column and the WHEN
    ''' MATCHED test. Because the bulk copy maps columns by name, all three must stay spelled alike.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Bracketed column names in the order used by the reader constructor, the SetParams methods and SetRowMerge.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[fldProductCode]", "[fldProductDescription]", "[fldProductEANBarcode]", "[fldProductCustCode]", "[fldProductAccountingCode]", "[fldProductActive]", "[fldProductGeneralStatement]", "[fldProductWeightBase]", "[fldProductRetailReadyDescription]", "[fldProductGrade]", "[fldSpecieCode]", "[fldProductPackage]", "[fldProductTypeID]", "[fldProductLocationID]", "[fldProductCustom1]", "[fldProductCustom2]", "[fldProductCustom3]", "[fldProductCustom4]", "[fldProductCustom5]", "[fldProductCustomText1]", "[fldProductCustomText2]", "[fldProductEnterPieces]", "[fldProductUseExpiry]", "[fldProductFrozen]", "[fldProductPrice]", "[fldProductTax]", "[fldProductLevel]", "[fldProductLevelWeight]", "[fldProductLastWarning]", "[fldProductLastPrint]", "[fldProductNutritionServes]", "[fldProductNutritionSize]", "[fldProductNutritionEnergy]", "[fldProductNutritionProtein]", "[fldProductNutritionFat]", "[fldProductNutritionFatTotal]", "[fldProductNutritionCarbTotal]", "[fldProductNutritionSugars]", "[fldProductNutritionSodium]", "[fldProductNutritionPotassium]", "[fldProductNutritionIngredients]", "[fldProductNutritionAllergens]", "[fldModifiedDate]", "[ProductExternalSyncSource]", "[ProductExternalSyncID]"}

#End Region

#Region " Class Member Declarations "

    ''' <summary>
    ''' The only field that CreateUpdate's WHERE and the merge's ON test look at; its setter does
    ''' not set m_blnIsDirty.
    ''' </summary>
    Private m_strfldProductCode As String
    Private m_strfldProductDescription As String
    ''' <summary>
    ''' Not nullable: a NULL EAN column reads as 0, and 0 is written back, since no write path turns
    ''' this field into DBNull.
    ''' </summary>
    Private m_lngfldProductEANBarcode As Long
    Private m_strfldProductCustCode As String
    Private m_strfldProductAccountingCode As String
    Private m_blnfldProductActive As Boolean
    Private m_strfldProductGeneralStatement As String
    Private m_blnfldProductWeightBase As Boolean
    Private m_strfldProductRetailReadyDescription As String
    Private m_strfldProductGrade As String
    ''' <summary>
    ''' Nullable, so a NULL SMALLINT survives a load and save round trip as NULL rather than 0.
    ''' </summary>
    Private m_shtfldSpecieCode As Short?
    Private m_strfldProductPackage As String
    Private m_intfldProductTypeID As Integer?
    Private m_lngfldProductLocationID As Long?
    Private m_strfldProductCustom1 As String
    Private m_strfldProductCustom2 As String
    Private m_strfldProductCustom3 As String
    Private m_strfldProductCustom4 As String
    Private m_strfldProductCustom5 As String
    Private m_strfldProductCustomText1 As String
    Private m_strfldProductCustomText2 As String
    Private m_blnfldProductEnterPieces As Boolean
    Private m_blnfldProductUseExpiry As Boolean
    ''' <summary>
    ''' Boolean? keeps three states, where the non-nullable Boolean fields above collapse NULL into
    ''' False.
    ''' </summary>
    Private m_blnfldProductFrozen As Boolean?
    Private m_decfldProductPrice As Decimal?
    Private m_blnfldProductTax As Boolean?
    Private m_decfldProductLevel As Decimal?
    Private m_decfldProductLevelWeight As Decimal?
    Private m_dfldProductLastWarning As Date?
    Private m_dfldProductLastPrint As Date?
    Private m_decfldProductNutritionServes As Decimal?
    Private m_decfldProductNutritionSize As Decimal?
    Private m_decfldProductNutritionEnergy As Decimal?
    Private m_decfldProductNutritionProtein As Decimal?
    Private m_decfldProductNutritionFat As Decimal?
    Private m_decfldProductNutritionFatTotal As Decimal?
    Private m_decfldProductNutritionCarbTotal As Decimal?
    Private m_decfldProductNutritionSugars As Decimal?
    Private m_decfldProductNutritionSodium As Decimal?
    Private m_decfldProductNutritionPotassium As Decimal?
    Private m_strfldProductNutritionIngredients As String
    Private m_strfldProductNutritionAllergens As String
    Private m_dfldModifiedDate As Date?
    Private m_strProductExternalSyncSource As String
    Private m_strProductExternalSyncID As String

    ''' <summary>
    ''' True only for records made with New(); set False after a successful write.
    ''' </summary>
    Private m_blnIsNew As Boolean

    ''' <summary>
    ''' Set by every setter except the key's; cleared after a successful write.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

#Region " Class Properties "

    ''' <summary>
    ''' Changing only this property on a loaded record leaves it clean, so SaveAsync skips it. When
    ''' other fields change too, the UPDATE's WHERE uses the code the record holds now, so it
    ''' targets the row with the new code, not the one the record was loaded from.
    ''' </summary>
    Public Property fldProductCode As String
        Get
            Return m_strfldProductCode
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductCode, value)) Then
                m_strfldProductCode = value
                RaisePropertyChanged("fldProductCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Equality is ordinal and case-sensitive: going from "Ham" to "ham" marks the record dirty and
    ''' raises PropertyChanged, while reassigning "Ham" does neither. Nothing is written as SQL
    ''' NULL.
    ''' </summary>
    Public Property fldProductDescription As String
        Get
            Return m_strfldProductDescription
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductDescription, value)) Then
                m_strfldProductDescription = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductDescription")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Long, so a NULL barcode loads as 0. SetParamsInsert, SetParamsUpdate and SetRowMerge pass
    ''' it unwrapped, so the BigInt parameter or BIGINT column receives 0 rather than NULL.
    ''' </summary>
    Public Property fldProductEANBarcode As Long
        Get
            Return m_lngfldProductEANBarcode
        End Get
        Set(value As Long)
            If (Not Object.Equals(m_lngfldProductEANBarcode, value)) Then
                m_lngfldProductEANBarcode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductEANBarcode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing and "" are different values to Object.Equals, so setting "" on a field that holds
    ''' Nothing marks the record dirty, and the next save writes an empty string instead of NULL.
    ''' </summary>
    Public Property fldProductCustCode As String
        Get
            Return m_strfldProductCustCode
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductCustCode, value)) Then
                m_strfldProductCustCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCustCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sent as an NVarChar parameter with no declared size and uploaded into an NVARCHAR(MAX)
    ''' column of #Source, so no length is checked in this class; the [Product] column decides what
    ''' it accepts.
    ''' </summary>
    Public Property fldProductAccountingCode As String
        Get
            Return m_strfldProductAccountingCode
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductAccountingCode, value)) Then
                m_strfldProductAccountingCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductAccountingCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A record from New() already holds False, so setting False raises no event and leaves
    ''' m_blnIsDirty False. SaveAsync still inserts that record, because m_blnIsNew alone routes it
    ''' to the INSERT.
    ''' </summary>
    Public Property fldProductActive As Boolean
        Get
            Return m_blnfldProductActive
        End Get
        Set(value As Boolean)
            If (Not Object.Equals(m_blnfldProductActive, value)) Then
                m_blnfldProductActive = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductActive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like the other string properties, a NULL column loads as Nothing and Nothing is written back
    ''' as NULL, so a round trip keeps NULL and empty text apart.
    ''' </summary>
    Public Property fldProductGeneralStatement As String
        Get
            Return m_strfldProductGeneralStatement
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductGeneralStatement, value)) Then
                m_strfldProductGeneralStatement = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductGeneralStatement")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A non-nullable Boolean written as a bit. A NULL in the table loads as False, and any later
    ''' UPDATE or merge update of that record writes False over it.
    ''' </summary>
    Public Property fldProductWeightBase As Boolean
        Get
            Return m_blnfldProductWeightBase
        End Get
        Set(value As Boolean)
            If (Not Object.Equals(m_blnfldProductWeightBase, value)) Then
                m_blnfldProductWeightBase = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductWeightBase")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The comparison is on string content, so assigning a different string object with the same
    ''' text counts as no change and keeps the stored reference.
    ''' </summary>
    Public Property fldProductRetailReadyDescription As String
        Get
            Return m_strfldProductRetailReadyDescription
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductRetailReadyDescription, value)) Then
                m_strfldProductRetailReadyDescription = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductRetailReadyDescription")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting this to the value it already holds costs nothing: no field write, no dirty flag, no
    ''' event.
    ''' </summary>
    Public Property fldProductGrade As String
        Get
            Return m_strfldProductGrade
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductGrade, value)) Then
                m_strfldProductGrade = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductGrade")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Object.Equals on boxed Short? values treats Nothing and 0 as different, so moving from
    ''' Nothing to 0 marks the record dirty and the next save writes 0 where NULL was.
    ''' </summary>
    Public Property fldSpecieCode As Short?
        Get
            Return m_shtfldSpecieCode
        End Get
        Set(value As Short?)
            If (Not Object.Equals(m_shtfldSpecieCode, value)) Then
                m_shtfldSpecieCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldSpecieCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Inside the setter the field changes first, then the flag, then the event, so a handler that
    ''' reads this property gets the new value.
    ''' </summary>
    Public Property fldProductPackage As String
        Get
            Return m_strfldProductPackage
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductPackage, value)) Then
                m_strfldProductPackage = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductPackage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' An Integer? mapped to an INT parameter: Nothing goes to the database as NULL, and a NULL
    ''' column comes back as Nothing.
    ''' </summary>
    Public Property fldProductTypeID As Integer?
        Get
            Return m_intfldProductTypeID
        End Get
        Set(value As Integer?)
            If (Not Object.Equals(m_intfldProductTypeID, value)) Then
                m_intfldProductTypeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductTypeID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Long? mapped to BIGINT; unlike fldProductEANBarcode it can hold Nothing and write NULL.
    ''' </summary>
    Public Property fldProductLocationID As Long?
        Get
            Return m_lngfldProductLocationID
        End Get
        Set(value As Long?)
            If (Not Object.Equals(m_lngfldProductLocationID, value)) Then
                m_lngfldProductLocationID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductLocationID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The five Custom and two CustomText properties behave alike: NVarChar on write, NVARCHAR(MAX)
    ''' in #Source, Nothing for NULL, and a dirty flag on any change of content.
    ''' </summary>
    Public Property fldProductCustom1 As String
        Get
            Return m_strfldProductCustom1
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductCustom1, value)) Then
                m_strfldProductCustom1 = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCustom1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as fldProductCustom1; a value equal by content raises no event.
    ''' </summary>
    Public Property fldProductCustom2 As String
        Get
            Return m_strfldProductCustom2
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductCustom2, value)) Then
                m_strfldProductCustom2 = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCustom2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Ordinal comparison, so trailing spaces or a case change count as an edit.
    ''' </summary>
    Public Property fldProductCustom3 As String
        Get
            Return m_strfldProductCustom3
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductCustom3, value)) Then
                m_strfldProductCustom3 = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCustom3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing is sent as NULL through every save path: insert, update and merge.
    ''' </summary>
    Public Property fldProductCustom4 As String
        Get
            Return m_strfldProductCustom4
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductCustom4, value)) Then
                m_strfldProductCustom4 = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCustom4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Position 18 in the reader, the parameters and the merge row.
    ''' </summary>
    Public Property fldProductCustom5 As String
        Get
            Return m_strfldProductCustom5
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductCustom5, value)) Then
                m_strfldProductCustom5 = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCustom5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Position 19 in EscapedSelectFields; the reader constructor reads it by that position.
    ''' </summary>
    Public Property fldProductCustomText1 As String
        Get
            Return m_strfldProductCustomText1
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductCustomText1, value)) Then
                m_strfldProductCustomText1 = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCustomText1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Position 20, the last of the free-text custom columns.
    ''' </summary>
    Public Property fldProductCustomText2 As String
        Get
            Return m_strfldProductCustomText2
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductCustomText2, value)) Then
                m_strfldProductCustomText2 = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCustomText2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Boolean written unwrapped, so no save path here sends this column as NULL.
    ''' </summary>
    Public Property fldProductEnterPieces As Boolean
        Get
            Return m_blnfldProductEnterPieces
        End Get
        Set(value As Boolean)
            If (Not Object.Equals(m_blnfldProductEnterPieces, value)) Then
                m_blnfldProductEnterPieces = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductEnterPieces")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same as fldProductEnterPieces: a NULL column loads as False and is written as False by any
    ''' later UPDATE or merge update of that record.
    ''' </summary>
    Public Property fldProductUseExpiry As Boolean
        Get
            Return m_blnfldProductUseExpiry
        End Get
        Set(value As Boolean)
            If (Not Object.Equals(m_blnfldProductUseExpiry, value)) Then
                m_blnfldProductUseExpiry = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductUseExpiry")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Three states: Nothing, True or False. A NULL column stays Nothing here instead of becoming
    ''' False, and Nothing is written back as NULL.
    ''' </summary>
    Public Property fldProductFrozen As Boolean?
        Get
            Return m_blnfldProductFrozen
        End Get
        Set(value As Boolean?)
            If (Not Object.Equals(m_blnfldProductFrozen, value)) Then
                m_blnfldProductFrozen = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductFrozen")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Decimal? sent as Money. MONEY does not keep digits beyond the fourth decimal place, so a
    ''' more precise value is not stored exactly as typed.
    ''' </summary>
    Public Property fldProductPrice As Decimal?
        Get
            Return m_decfldProductPrice
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductPrice, value)) Then
                m_decfldProductPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductPrice")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Boolean? sent as Bit; Nothing becomes NULL rather than False.
    ''' </summary>
    Public Property fldProductTax As Boolean?
        Get
            Return m_blnfldProductTax
        End Get
        Set(value As Boolean?)
            If (Not Object.Equals(m_blnfldProductTax, value)) Then
                m_blnfldProductTax = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductTax")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Decimal? mapped to Money like the price, with the same four-decimal limit.
    ''' </summary>
    Public Property fldProductLevel As Decimal?
        Get
            Return m_decfldProductLevel
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductLevel, value)) Then
                m_decfldProductLevel = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductLevel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same Money mapping as fldProductLevel; Nothing and 0 are distinct, and changing one into the
    ''' other marks the record dirty.
    ''' </summary>
    Public Property fldProductLevelWeight As Decimal?
        Get
            Return m_decfldProductLevelWeight
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductLevelWeight, value)) Then
                m_decfldProductLevelWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductLevelWeight")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Date? sent as DateTime. SQL DATETIME has a narrower range and coarser precision than .NET
    ''' Date, so Date.MinValue cannot be written and sub-millisecond parts are lost.
    ''' </summary>
    Public Property fldProductLastWarning As Date?
        Get
            Return m_dfldProductLastWarning
        End Get
        Set(value As Date?)
            If (Not Object.Equals(m_dfldProductLastWarning, value)) Then
                m_dfldProductLastWarning = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductLastWarning")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same DateTime mapping as fldProductLastWarning. Nothing in this class assigns it, so it
    ''' changes only when a caller sets it.
    ''' </summary>
    Public Property fldProductLastPrint As Date?
        Get
            Return m_dfldProductLastPrint
        End Get
        Set(value As Date?)
            If (Not Object.Equals(m_dfldProductLastPrint, value)) Then
                m_dfldProductLastPrint = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductLastPrint")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The ten nutrition values from Serves to Potassium are Decimal? sent as Money, loaded with
    ''' CDec, and written as NULL when Nothing.
    ''' </summary>
    Public Property fldProductNutritionServes As Decimal?
        Get
            Return m_decfldProductNutritionServes
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductNutritionServes, value)) Then
                m_decfldProductNutritionServes = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionServes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Money mapping as for the other nutrition values.
    ''' </summary>
    Public Property fldProductNutritionSize As Decimal?
        Get
            Return m_decfldProductNutritionSize
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductNutritionSize, value)) Then
                m_decfldProductNutritionSize = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionSize")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Money mapping; a NULL column loads as Nothing, not 0.
    ''' </summary>
    Public Property fldProductNutritionEnergy As Decimal?
        Get
            Return m_decfldProductNutritionEnergy
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductNutritionEnergy, value)) Then
                m_decfldProductNutritionEnergy = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionEnergy")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Equality is checked on the boxed Decimal? values, so 1.0 and 1.00 compare equal and raise no
    ''' event.
    ''' </summary>
    Public Property fldProductNutritionProtein As Decimal?
        Get
            Return m_decfldProductNutritionProtein
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductNutritionProtein, value)) Then
                m_decfldProductNutritionProtein = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionProtein")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Money mapping, reader position 34.
    ''' </summary>
    Public Property fldProductNutritionFat As Decimal?
        Get
            Return m_decfldProductNutritionFat
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductNutritionFat, value)) Then
                m_decfldProductNutritionFat = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionFat")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Position 35 in the reader, the parameters and the merge row.
    ''' </summary>
    Public Property fldProductNutritionFatTotal As Decimal?
        Get
            Return m_decfldProductNutritionFatTotal
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductNutritionFatTotal, value)) Then
                m_decfldProductNutritionFatTotal = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionFatTotal")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Position 36; the same index is used by every write path.
    ''' </summary>
    Public Property fldProductNutritionCarbTotal As Decimal?
        Get
            Return m_decfldProductNutritionCarbTotal
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductNutritionCarbTotal, value)) Then
                m_decfldProductNutritionCarbTotal = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionCarbTotal")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Money mapping, position 37.
    ''' </summary>
    Public Property fldProductNutritionSugars As Decimal?
        Get
            Return m_decfldProductNutritionSugars
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductNutritionSugars, value)) Then
                m_decfldProductNutritionSugars = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionSugars")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Money mapping, position 38.
    ''' </summary>
    Public Property fldProductNutritionSodium As Decimal?
        Get
            Return m_decfldProductNutritionSodium
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductNutritionSodium, value)) Then
                m_decfldProductNutritionSodium = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionSodium")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Position 39, the last Money column.
    ''' </summary>
    Public Property fldProductNutritionPotassium As Decimal?
        Get
            Return m_decfldProductNutritionPotassium
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldProductNutritionPotassium, value)) Then
                m_decfldProductNutritionPotassium = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionPotassium")
            End If
        End Set
    End Property

    ''' <summary>
    ''' NVarChar on write and NVARCHAR(MAX) in #Source; no length is enforced here.
    ''' </summary>
    Public Property fldProductNutritionIngredients As String
        Get
            Return m_strfldProductNutritionIngredients
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductNutritionIngredients, value)) Then
                m_strfldProductNutritionIngredients = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionIngredients")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing and an empty string are distinct: moving from one to the other marks the record
    ''' dirty.
    ''' </summary>
    Public Property fldProductNutritionAllergens As String
        Get
            Return m_strfldProductNutritionAllergens
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductNutritionAllergens, value)) Then
                m_strfldProductNutritionAllergens = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductNutritionAllergens")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing here stamps this value on save. SaveAsync and the merge write whatever the property
    ''' holds, so a Nothing here clears the column to NULL.
    ''' </summary>
    Public Property fldModifiedDate As Date?
        Get
            Return m_dfldModifiedDate
        End Get
        Set(value As Date?)
            If (Not Object.Equals(m_dfldModifiedDate, value)) Then
                m_dfldModifiedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldModifiedDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A string stored and written as given; Nothing becomes NULL.
    ''' </summary>
    Public Property ProductExternalSyncSource As String
        Get
            Return m_strProductExternalSyncSource
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strProductExternalSyncSource, value)) Then
                m_strProductExternalSyncSource = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductExternalSyncSource")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reader position 44, the last entry of EscapedSelectFields and of the parameter lists.
    ''' </summary>
    Public Property ProductExternalSyncID As String
        Get
            Return m_strProductExternalSyncID
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strProductExternalSyncID, value)) Then
                m_strProductExternalSyncID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductExternalSyncID")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

    ''' <summary>
    ''' Raised by every setter after the field changes. The reader and Ordinals constructors assign
    ''' fields directly and raise nothing.
    ''' </summary>
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' A new record is always inserted by Save, whether or not any property was set.
    ''' </summary>
    Public Sub New()

        ' Everything else keeps its type default: strings and nullable values Nothing, the EAN 0,
        ' the non-nullable flags False. m_blnIsDirty stays False, which matters to the bulk merge:
        ' a new record whose code already exists is matched there and updated only if some setter
        ' marked it dirty.
        m_blnIsNew = True

    End Sub

    ''' <summary>
    ''' Reads columns by position in the order of EscapedSelectFields; a NULL column gives the
    ''' property type's default. Records built here keep IsNew and IsDirty False.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' Fields are assigned directly, so no PropertyChanged fires and both flags stay False; the
        ' record counts as clean until a setter changes it.
        m_strfldProductCode = CStr(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_strfldProductDescription = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        ' CLng(Nothing) is 0, so a NULL barcode becomes 0 here.
        m_lngfldProductEANBarcode = CLng(If(drReader.IsDBNull(2), Nothing, drReader(2)))
        m_strfldProductCustCode = CStr(If(drReader.IsDBNull(3), Nothing, drReader(3)))
        m_strfldProductAccountingCode = CStr(If(drReader.IsDBNull(4), Nothing, drReader(4)))
        ' CBool(Nothing) is False, so a NULL active column reads as inactive.
        m_blnfldProductActive = CBool(If(drReader.IsDBNull(5), Nothing, drReader(5)))
        m_strfldProductGeneralStatement = CStr(If(drReader.IsDBNull(6), Nothing, drReader(6)))
        m_blnfldProductWeightBase = CBool(If(drReader.IsDBNull(7), Nothing, drReader(7)))
        m_strfldProductRetailReadyDescription = CStr(If(drReader.IsDBNull(8), Nothing, drReader(8)))
        m_strfldProductGrade = CStr(If(drReader.IsDBNull(9), Nothing, drReader(9)))
        ' Without CType(Nothing, Short?) the If would take type Short, and a NULL would come back
        ' as 0. The typed Nothing keeps the result Short? and the value Nothing.
        m_shtfldSpecieCode = If(drReader.IsDBNull(10), CType(Nothing, Short?), CShort(drReader(10)))
        m_strfldProductPackage = CStr(If(drReader.IsDBNull(11), Nothing, drReader(11)))
        m_intfldProductTypeID = If(drReader.IsDBNull(12), CType(Nothing, Integer?), CInt(drReader(12)))
        m_lngfldProductLocationID = If(drReader.IsDBNull(13), CType(Nothing, Long?), CLng(drReader(13)))
        m_strfldProductCustom1 = CStr(If(drReader.IsDBNull(14), Nothing, drReader(14)))
        m_strfldProductCustom2 = CStr(If(drReader.IsDBNull(15), Nothing, drReader(15)))
        m_strfldProductCustom3 = CStr(If(drReader.IsDBNull(16), Nothing, drReader(16)))
        m_strfldProductCustom4 = CStr(If(drReader.IsDBNull(17), Nothing, drReader(17)))
        m_strfldProductCustom5 = CStr(If(drReader.IsDBNull(18), Nothing, drReader(18)))
        m_strfldProductCustomText1 = CStr(If(drReader.IsDBNull(19), Nothing, drReader(19)))
        m_strfldProductCustomText2 = CStr(If(drReader.IsDBNull(20), Nothing, drReader(20)))
        m_blnfldProductEnterPieces = CBool(If(drReader.IsDBNull(21), Nothing, drReader(21)))
        m_blnfldProductUseExpiry = CBool(If(drReader.IsDBNull(22), Nothing, drReader(22)))
        ' The same typed-Nothing pattern with Boolean?, so a NULL frozen column stays Nothing
        ' rather than False.
        m_blnfldProductFrozen = If(drReader.IsDBNull(23), CType(Nothing, Boolean?), CBool(drReader(23)))
        ' CDec converts the MONEY value to Decimal only when the column is not NULL.
        m_decfldProductPrice = If(drReader.IsDBNull(24), CType(Nothing, Decimal?), CDec(drReader(24)))
        m_blnfldProductTax = If(drReader.IsDBNull(25), CType(Nothing, Boolean?), CBool(drReader(25)))
        m_decfldProductLevel = If(drReader.IsDBNull(26), CType(Nothing, Decimal?), CDec(drReader(26)))
        m_decfldProductLevelWeight = If(drReader.IsDBNull(27), CType(Nothing, Decimal?), CDec(drReader(27)))
        ' CDate converts the DATETIME value; a NULL column leaves Nothing.
        m_dfldProductLastWarning = If(drReader.IsDBNull(28), CType(Nothing, Date?), CDate(drReader(28)))
        m_dfldProductLastPrint = If(drReader.IsDBNull(29), CType(Nothing, Date?), CDate(drReader(29)))
        m_decfldProductNutritionServes = If(drReader.IsDBNull(30), CType(Nothing, Decimal?), CDec(drReader(30)))
        m_decfldProductNutritionSize = If(drReader.IsDBNull(31), CType(Nothing, Decimal?), CDec(drReader(31)))
        m_decfldProductNutritionEnergy = If(drReader.IsDBNull(32), CType(Nothing, Decimal?), CDec(drReader(32)))
        m_decfldProductNutritionProtein = If(drReader.IsDBNull(33), CType(Nothing, Decimal?), CDec(drReader(33)))
        m_decfldProductNutritionFat = If(drReader.IsDBNull(34), CType(Nothing, Decimal?), CDec(drReader(34)))
        m_decfldProductNutritionFatTotal = If(drReader.IsDBNull(35), CType(Nothing, Decimal?), CDec(drReader(35)))
        m_decfldProductNutritionCarbTotal = If(drReader.IsDBNull(36), CType(Nothing, Decimal?), CDec(drReader(36)))
        m_decfldProductNutritionSugars = If(drReader.IsDBNull(37), CType(Nothing, Decimal?), CDec(drReader(37)))
        m_decfldProductNutritionSodium = If(drReader.IsDBNull(38), CType(Nothing, Decimal?), CDec(drReader(38)))
        m_decfldProductNutritionPotassium = If(drReader.IsDBNull(39), CType(Nothing, Decimal?), CDec(drReader(39)))
        m_strfldProductNutritionIngredients = CStr(If(drReader.IsDBNull(40), Nothing, drReader(40)))
        m_strfldProductNutritionAllergens = CStr(If(drReader.IsDBNull(41), Nothing, drReader(41)))
        m_dfldModifiedDate = If(drReader.IsDBNull(42), CType(Nothing, Date?), CDate(drReader(42)))
        m_strProductExternalSyncSource = CStr(If(drReader.IsDBNull(43), Nothing, drReader(43)))
        ' Index 44 is the last column CreateSelect lists, so the reader must hold at least 45
        ' columns in this order.
        m_strProductExternalSyncID = CStr(If(drReader.IsDBNull(44), Nothing, drReader(44)))
    End Sub

    ''' <summary>
    ''' Only columns found by Ordinals are read; a field whose ordinal is -1 keeps its default.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader,
         ByVal oOrdinals As Ordinals)
        ' This constructor is Public and leaves IsNew and IsDirty False. SaveAsync therefore does
        ' nothing for such a record until a setter runs, and after that it issues an UPDATE by
        ' code. Columns absent from the query keep their defaults, and an UPDATE would write those
        ' defaults.
        If (oOrdinals.FieldfldProductCode > -1) Then
            m_strfldProductCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCode), Nothing, drReader(oOrdinals.FieldfldProductCode)))
        End If
        If (oOrdinals.FieldfldProductDescription > -1) Then
            m_strfldProductDescription = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductDescription), Nothing, drReader(oOrdinals.FieldfldProductDescription)))
        End If
        If (oOrdinals.FieldfldProductEANBarcode > -1) Then
            m_lngfldProductEANBarcode = CLng(If(drReader.IsDBNull(oOrdinals.FieldfldProductEANBarcode), Nothing, drReader(oOrdinals.FieldfldProductEANBarcode)))
        End If
        If (oOrdinals.FieldfldProductCustCode > -1) Then
            m_strfldProductCustCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCustCode), Nothing, drReader(oOrdinals.FieldfldProductCustCode)))
        End If
        If (oOrdinals.FieldfldProductAccountingCode > -1) Then
            m_strfldProductAccountingCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductAccountingCode), Nothing, drReader(oOrdinals.FieldfldProductAccountingCode)))
        End If
        If (oOrdinals.FieldfldProductActive > -1) Then
            m_blnfldProductActive = CBool(If(drReader.IsDBNull(oOrdinals.FieldfldProductActive), Nothing, drReader(oOrdinals.FieldfldProductActive)))
        End If
        If (oOrdinals.FieldfldProductGeneralStatement > -1) Then
            m_strfldProductGeneralStatement = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductGeneralStatement), Nothing, drReader(oOrdinals.FieldfldProductGeneralStatement)))
        End If
        If (oOrdinals.FieldfldProductWeightBase > -1) Then
            m_blnfldProductWeightBase = CBool(If(drReader.IsDBNull(oOrdinals.FieldfldProductWeightBase), Nothing, drReader(oOrdinals.FieldfldProductWeightBase)))
        End If
        If (oOrdinals.FieldfldProductRetailReadyDescription > -1) Then
            m_strfldProductRetailReadyDescription = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductRetailReadyDescription), Nothing, drReader(oOrdinals.FieldfldProductRetailReadyDescription)))
        End If
        If (oOrdinals.FieldfldProductGrade > -1) Then
            m_strfldProductGrade = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductGrade), Nothing, drReader(oOrdinals.FieldfldProductGrade)))
        End If
        ' Same typed-Nothing pattern as the positional constructor, addressed through the
        ' looked-up ordinal.
        If (oOrdinals.FieldfldSpecieCode > -1) Then
            m_shtfldSpecieCode = If(drReader.IsDBNull(oOrdinals.FieldfldSpecieCode), CType(Nothing, Short?), CShort(drReader(oOrdinals.FieldfldSpecieCode)))
        End If
        If (oOrdinals.FieldfldProductPackage > -1) Then
            m_strfldProductPackage = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductPackage), Nothing, drReader(oOrdinals.FieldfldProductPackage)))
        End If
        If (oOrdinals.FieldfldProductTypeID > -1) Then
            m_intfldProductTypeID = If(drReader.IsDBNull(oOrdinals.FieldfldProductTypeID), CType(Nothing, Integer?), CInt(drReader(oOrdinals.FieldfldProductTypeID)))
        End If
        If (oOrdinals.FieldfldProductLocationID > -1) Then
            m_lngfldProductLocationID = If(drReader.IsDBNull(oOrdinals.FieldfldProductLocationID), CType(Nothing, Long?), CLng(drReader(oOrdinals.FieldfldProductLocationID)))
        End If
        If (oOrdinals.FieldfldProductCustom1 > -1) Then
            m_strfldProductCustom1 = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCustom1), Nothing, drReader(oOrdinals.FieldfldProductCustom1)))
        End If
        If (oOrdinals.FieldfldProductCustom2 > -1) Then
            m_strfldProductCustom2 = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCustom2), Nothing, drReader(oOrdinals.FieldfldProductCustom2)))
        End If
        If (oOrdinals.FieldfldProductCustom3 > -1) Then
            m_strfldProductCustom3 = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCustom3), Nothing, drReader(oOrdinals.FieldfldProductCustom3)))
        End If
        If (oOrdinals.FieldfldProductCustom4 > -1) Then
            m_strfldProductCustom4 = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCustom4), Nothing, drReader(oOrdinals.FieldfldProductCustom4)))
        End If
        If (oOrdinals.FieldfldProductCustom5 > -1) Then
            m_strfldProductCustom5 = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCustom5), Nothing, drReader(oOrdinals.FieldfldProductCustom5)))
        End If
        If (oOrdinals.FieldfldProductCustomText1 > -1) Then
            m_strfldProductCustomText1 = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCustomText1), Nothing, drReader(oOrdinals.FieldfldProductCustomText1)))
        End If
        If (oOrdinals.FieldfldProductCustomText2 > -1) Then
            m_strfldProductCustomText2 = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCustomText2), Nothing, drReader(oOrdinals.FieldfldProductCustomText2)))
        End If
        If (oOrdinals.FieldfldProductEnterPieces > -1) Then
            m_blnfldProductEnterPieces = CBool(If(drReader.IsDBNull(oOrdinals.FieldfldProductEnterPieces), Nothing, drReader(oOrdinals.FieldfldProductEnterPieces)))
        End If
        If (oOrdinals.FieldfldProductUseExpiry > -1) Then
            m_blnfldProductUseExpiry = CBool(If(drReader.IsDBNull(oOrdinals.FieldfldProductUseExpiry), Nothing, drReader(oOrdinals.FieldfldProductUseExpiry)))
        End If
        If (oOrdinals.FieldfldProductFrozen > -1) Then
            m_blnfldProductFrozen = If(drReader.IsDBNull(oOrdinals.FieldfldProductFrozen), CType(Nothing, Boolean?), CBool(drReader(oOrdinals.FieldfldProductFrozen)))
        End If
        If (oOrdinals.FieldfldProductPrice > -1) Then
            m_decfldProductPrice = If(drReader.IsDBNull(oOrdinals.FieldfldProductPrice), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductPrice)))
        End If
        If (oOrdinals.FieldfldProductTax > -1) Then
            m_blnfldProductTax = If(drReader.IsDBNull(oOrdinals.FieldfldProductTax), CType(Nothing, Boolean?), CBool(drReader(oOrdinals.FieldfldProductTax)))
        End If
        If (oOrdinals.FieldfldProductLevel > -1) Then
            m_decfldProductLevel = If(drReader.IsDBNull(oOrdinals.FieldfldProductLevel), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductLevel)))
        End If
        If (oOrdinals.FieldfldProductLevelWeight > -1) Then
            m_decfldProductLevelWeight = If(drReader.IsDBNull(oOrdinals.FieldfldProductLevelWeight), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductLevelWeight)))
        End If
        If (oOrdinals.FieldfldProductLastWarning > -1) Then
            m_dfldProductLastWarning = If(drReader.IsDBNull(oOrdinals.FieldfldProductLastWarning), CType(Nothing, Date?), CDate(drReader(oOrdinals.FieldfldProductLastWarning)))
        End If
        If (oOrdinals.FieldfldProductLastPrint > -1) Then
            m_dfldProductLastPrint = If(drReader.IsDBNull(oOrdinals.FieldfldProductLastPrint), CType(Nothing, Date?), CDate(drReader(oOrdinals.FieldfldProductLastPrint)))
        End If
        If (oOrdinals.FieldfldProductNutritionServes > -1) Then
            m_decfldProductNutritionServes = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionServes), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductNutritionServes)))
        End If
        If (oOrdinals.FieldfldProductNutritionSize > -1) Then
            m_decfldProductNutritionSize = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionSize), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductNutritionSize)))
        End If
        If (oOrdinals.FieldfldProductNutritionEnergy > -1) Then
            m_decfldProductNutritionEnergy = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionEnergy), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductNutritionEnergy)))
        End If
        If (oOrdinals.FieldfldProductNutritionProtein > -1) Then
            m_decfldProductNutritionProtein = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionProtein), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductNutritionProtein)))
        End If
        If (oOrdinals.FieldfldProductNutritionFat > -1) Then
            m_decfldProductNutritionFat = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionFat), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductNutritionFat)))
        End If
        If (oOrdinals.FieldfldProductNutritionFatTotal > -1) Then
            m_decfldProductNutritionFatTotal = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionFatTotal), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductNutritionFatTotal)))
        End If
        If (oOrdinals.FieldfldProductNutritionCarbTotal > -1) Then
            m_decfldProductNutritionCarbTotal = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionCarbTotal), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductNutritionCarbTotal)))
        End If
        If (oOrdinals.FieldfldProductNutritionSugars > -1) Then
            m_decfldProductNutritionSugars = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionSugars), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductNutritionSugars)))
        End If
        If (oOrdinals.FieldfldProductNutritionSodium > -1) Then
            m_decfldProductNutritionSodium = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionSodium), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductNutritionSodium)))
        End If
        If (oOrdinals.FieldfldProductNutritionPotassium > -1) Then
            m_decfldProductNutritionPotassium = If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionPotassium), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldProductNutritionPotassium)))
        End If
        If (oOrdinals.FieldfldProductNutritionIngredients > -1) Then
            m_strfldProductNutritionIngredients = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionIngredients), Nothing, drReader(oOrdinals.FieldfldProductNutritionIngredients)))
        End If
        If (oOrdinals.FieldfldProductNutritionAllergens > -1) Then
            m_strfldProductNutritionAllergens = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductNutritionAllergens), Nothing, drReader(oOrdinals.FieldfldProductNutritionAllergens)))
        End If
        ' ModifiedDate is read only when the query contains the column; otherwise it stays
        ' Nothing.
        If (oOrdinals.FieldfldModifiedDate > -1) Then
            m_dfldModifiedDate = If(drReader.IsDBNull(oOrdinals.FieldfldModifiedDate), CType(Nothing, Date?), CDate(drReader(oOrdinals.FieldfldModifiedDate)))
        End If
        If (oOrdinals.FieldProductExternalSyncSource > -1) Then
            m_strProductExternalSyncSource = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductExternalSyncSource), Nothing, drReader(oOrdinals.FieldProductExternalSyncSource)))
        End If
        If (oOrdinals.FieldProductExternalSyncID > -1) Then
            m_strProductExternalSyncID = CStr(If(drReader.IsDBNull(oOrdinals.FieldProductExternalSyncID), Nothing, drReader(oOrdinals.FieldProductExternalSyncID)))
        End If

    End Sub

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

    ''' <summary>
    ''' Parameter positions follow the Add order in CreateInsert.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        ' CObj lets If pick Object as its result type, which it needs to mix a String with DBNull.
        ' Example: "P100" goes in as "P100", and Nothing goes in as DBNull and so as SQL NULL.
        scCommand.Parameters(0).Value = If(CObj(m_strfldProductCode), DBNull.Value)
        scCommand.Parameters(1).Value = If(CObj(m_strfldProductDescription), DBNull.Value)
        ' Long and Boolean fields go in unwrapped, so parameters 2, 5, 7, 21 and 22 always carry a
        ' value.
        scCommand.Parameters(2).Value = m_lngfldProductEANBarcode
        scCommand.Parameters(3).Value = If(CObj(m_strfldProductCustCode), DBNull.Value)
        scCommand.Parameters(4).Value = If(CObj(m_strfldProductAccountingCode), DBNull.Value)
        scCommand.Parameters(5).Value = m_blnfldProductActive
        scCommand.Parameters(6).Value = If(CObj(m_strfldProductGeneralStatement), DBNull.Value)
        scCommand.Parameters(7).Value = m_blnfldProductWeightBase
        scCommand.Parameters(8).Value = If(CObj(m_strfldProductRetailReadyDescription), DBNull.Value)
        scCommand.Parameters(9).Value = If(CObj(m_strfldProductGrade), DBNull.Value)
        ' With a Nullable first operand, If returns the boxed underlying value when HasValue is
        ' True and DBNull otherwise; a Short? holding 3 goes in as 3.
        scCommand.Parameters(10).Value = If(m_shtfldSpecieCode, DBNull.Value)
        scCommand.Parameters(11).Value = If(CObj(m_strfldProductPackage), DBNull.Value)
        scCommand.Parameters(12).Value = If(m_intfldProductTypeID, DBNull.Value)
        scCommand.Parameters(13).Value = If(m_lngfldProductLocationID, DBNull.Value)
        scCommand.Parameters(14).Value = If(CObj(m_strfldProductCustom1), DBNull.Value)
        scCommand.Parameters(15).Value = If(CObj(m_strfldProductCustom2), DBNull.Value)
        scCommand.Parameters(16).Value = If(CObj(m_strfldProductCustom3), DBNull.Value)
        scCommand.Parameters(17).Value = If(CObj(m_strfldProductCustom4), DBNull.Value)
        scCommand.Parameters(18).Value = If(CObj(m_strfldProductCustom5), DBNull.Value)
        scCommand.Parameters(19).Value = If(CObj(m_strfldProductCustomText1), DBNull.Value)
        scCommand.Parameters(20).Value = If(CObj(m_strfldProductCustomText2), DBNull.Value)
        scCommand.Parameters(21).Value = m_blnfldProductEnterPieces
        scCommand.Parameters(22).Value = m_blnfldProductUseExpiry
        scCommand.Parameters(23).Value = If(m_blnfldProductFrozen, DBNull.Value)
        ' A Decimal? with a value goes in as that Decimal; the Money parameter type decides how
        ' the server stores it.
        scCommand.Parameters(24).Value = If(m_decfldProductPrice, DBNull.Value)
        scCommand.Parameters(25).Value = If(m_blnfldProductTax, DBNull.Value)
        scCommand.Parameters(26).Value = If(m_decfldProductLevel, DBNull.Value)
        scCommand.Parameters(27).Value = If(m_decfldProductLevelWeight, DBNull.Value)
        scCommand.Parameters(28).Value = If(m_dfldProductLastWarning, DBNull.Value)
        scCommand.Parameters(29).Value = If(m_dfldProductLastPrint, DBNull.Value)
        scCommand.Parameters(30).Value = If(m_decfldProductNutritionServes, DBNull.Value)
        scCommand.Parameters(31).Value = If(m_decfldProductNutritionSize, DBNull.Value)
        scCommand.Parameters(32).Value = If(m_decfldProductNutritionEnergy, DBNull.Value)
        scCommand.Parameters(33).Value = If(m_decfldProductNutritionProtein, DBNull.Value)
        scCommand.Parameters(34).Value = If(m_decfldProductNutritionFat, DBNull.Value)
        scCommand.Parameters(35).Value = If(m_decfldProductNutritionFatTotal, DBNull.Value)
        scCommand.Parameters(36).Value = If(m_decfldProductNutritionCarbTotal, DBNull.Value)
        scCommand.Parameters(37).Value = If(m_decfldProductNutritionSugars, DBNull.Value)
        scCommand.Parameters(38).Value = If(m_decfldProductNutritionSodium, DBNull.Value)
        scCommand.Parameters(39).Value = If(m_decfldProductNutritionPotassium, DBNull.Value)
        scCommand.Parameters(40).Value = If(CObj(m_strfldProductNutritionIngredients), DBNull.Value)
        scCommand.Parameters(41).Value = If(CObj(m_strfldProductNutritionAllergens), DBNull.Value)
        ' A Date? with no value is sent as DBNull, so the column becomes NULL on insert.
        scCommand.Parameters(42).Value = If(m_dfldModifiedDate, DBNull.Value)
        scCommand.Parameters(43).Value = If(CObj(m_strProductExternalSyncSource), DBNull.Value)
        ' Index 44 must be the last parameter CreateInsert adds.
        scCommand.Parameters(44).Value = If(CObj(m_strProductExternalSyncID), DBNull.Value)
    End Sub

    ''' <summary>
    ''' The key positions come first and are the WHERE of CreateUpdate; the others fill the SET list.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        ' Line for line the same as SetParamsInsert. That works because CreateUpdate adds its 45
        ' parameters in the same order as CreateInsert, so index 0 here is @fldProductCode, the
        ' WHERE value.
        scCommand.Parameters(0).Value = If(CObj(m_strfldProductCode), DBNull.Value)
        scCommand.Parameters(1).Value = If(CObj(m_strfldProductDescription), DBNull.Value)
        ' The barcode is sent unwrapped, so an UPDATE writes 0 rather than NULL for a record
        ' loaded from a NULL column.
        scCommand.Parameters(2).Value = m_lngfldProductEANBarcode
        scCommand.Parameters(3).Value = If(CObj(m_strfldProductCustCode), DBNull.Value)
        scCommand.Parameters(4).Value = If(CObj(m_strfldProductAccountingCode), DBNull.Value)
        scCommand.Parameters(5).Value = m_blnfldProductActive
        scCommand.Parameters(6).Value = If(CObj(m_strfldProductGeneralStatement), DBNull.Value)
        scCommand.Parameters(7).Value = m_blnfldProductWeightBase
        scCommand.Parameters(8).Value = If(CObj(m_strfldProductRetailReadyDescription), DBNull.Value)
        scCommand.Parameters(9).Value = If(CObj(m_strfldProductGrade), DBNull.Value)
        scCommand.Parameters(10).Value = If(m_shtfldSpecieCode, DBNull.Value)
        scCommand.Parameters(11).Value = If(CObj(m_strfldProductPackage), DBNull.Value)
        scCommand.Parameters(12).Value = If(m_intfldProductTypeID, DBNull.Value)
        scCommand.Parameters(13).Value = If(m_lngfldProductLocationID, DBNull.Value)
        scCommand.Parameters(14).Value = If(CObj(m_strfldProductCustom1), DBNull.Value)
        scCommand.Parameters(15).Value = If(CObj(m_strfldProductCustom2), DBNull.Value)
        scCommand.Parameters(16).Value = If(CObj(m_strfldProductCustom3), DBNull.Value)
        scCommand.Parameters(17).Value = If(CObj(m_strfldProductCustom4), DBNull.Value)
        scCommand.Parameters(18).Value = If(CObj(m_strfldProductCustom5), DBNull.Value)
        scCommand.Parameters(19).Value = If(CObj(m_strfldProductCustomText1), DBNull.Value)
        scCommand.Parameters(20).Value = If(CObj(m_strfldProductCustomText2), DBNull.Value)
        scCommand.Parameters(21).Value = m_blnfldProductEnterPieces
        scCommand.Parameters(22).Value = m_blnfldProductUseExpiry
        scCommand.Parameters(23).Value = If(m_blnfldProductFrozen, DBNull.Value)
        scCommand.Parameters(24).Value = If(m_decfldProductPrice, DBNull.Value)
        scCommand.Parameters(25).Value = If(m_blnfldProductTax, DBNull.Value)
        scCommand.Parameters(26).Value = If(m_decfldProductLevel, DBNull.Value)
        scCommand.Parameters(27).Value = If(m_decfldProductLevelWeight, DBNull.Value)
        scCommand.Parameters(28).Value = If(m_dfldProductLastWarning, DBNull.Value)
        scCommand.Parameters(29).Value = If(m_dfldProductLastPrint, DBNull.Value)
        scCommand.Parameters(30).Value = If(m_decfldProductNutritionServes, DBNull.Value)
        scCommand.Parameters(31).Value = If(m_decfldProductNutritionSize, DBNull.Value)
        scCommand.Parameters(32).Value = If(m_decfldProductNutritionEnergy, DBNull.Value)
        scCommand.Parameters(33).Value = If(m_decfldProductNutritionProtein, DBNull.Value)
        scCommand.Parameters(34).Value = If(m_decfldProductNutritionFat, DBNull.Value)
        scCommand.Parameters(35).Value = If(m_decfldProductNutritionFatTotal, DBNull.Value)
        scCommand.Parameters(36).Value = If(m_decfldProductNutritionCarbTotal, DBNull.Value)
        scCommand.Parameters(37).Value = If(m_decfldProductNutritionSugars, DBNull.Value)
        scCommand.Parameters(38).Value = If(m_decfldProductNutritionSodium, DBNull.Value)
        scCommand.Parameters(39).Value = If(m_decfldProductNutritionPotassium, DBNull.Value)
        scCommand.Parameters(40).Value = If(CObj(m_strfldProductNutritionIngredients), DBNull.Value)
        scCommand.Parameters(41).Value = If(CObj(m_strfldProductNutritionAllergens), DBNull.Value)
        ' Written as held; no timestamp is filled in on update.
        scCommand.Parameters(42).Value = If(m_dfldModifiedDate, DBNull.Value)
        scCommand.Parameters(43).Value = If(CObj(m_strProductExternalSyncSource), DBNull.Value)
        scCommand.Parameters(44).Value = If(CObj(m_strProductExternalSyncID), DBNull.Value)
    End Sub

    ''' <summary>
    ''' Indexes follow the column order of CreateBulkMergeTable. Position 45 is the __MODIFIED__
    ''' flag that decides whether a matched row is updated.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        ' DataRow columns are addressed by index, so each line must line up with the Columns.Add
        ' order in CreateBulkMergeTable. A mismatch would put a value in the wrong column or fail
        ' its type conversion.
        drRow(0) = If(CObj(m_strfldProductCode), DBNull.Value)
        drRow(1) = If(CObj(m_strfldProductDescription), DBNull.Value)
        ' Unwrapped Long, as in the parameter setters, so the merge row never holds NULL here.
        drRow(2) = m_lngfldProductEANBarcode
        drRow(3) = If(CObj(m_strfldProductCustCode), DBNull.Value)
        drRow(4) = If(CObj(m_strfldProductAccountingCode), DBNull.Value)
        drRow(5) = m_blnfldProductActive
        drRow(6) = If(CObj(m_strfldProductGeneralStatement), DBNull.Value)
        drRow(7) = m_blnfldProductWeightBase
        drRow(8) = If(CObj(m_strfldProductRetailReadyDescription), DBNull.Value)
        drRow(9) = If(CObj(m_strfldProductGrade), DBNull.Value)
        ' The nullable If yields a boxed Short or DBNull, which the Short-typed DataColumn
        ' accepts.
        drRow(10) = If(m_shtfldSpecieCode, DBNull.Value)
        drRow(11) = If(CObj(m_strfldProductPackage), DBNull.Value)
        drRow(12) = If(m_intfldProductTypeID, DBNull.Value)
        drRow(13) = If(m_lngfldProductLocationID, DBNull.Value)
        drRow(14) = If(CObj(m_strfldProductCustom1), DBNull.Value)
        drRow(15) = If(CObj(m_strfldProductCustom2), DBNull.Value)
        drRow(16) = If(CObj(m_strfldProductCustom3), DBNull.Value)
        drRow(17) = If(CObj(m_strfldProductCustom4), DBNull.Value)
        drRow(18) = If(CObj(m_strfldProductCustom5), DBNull.Value)
        drRow(19) = If(CObj(m_strfldProductCustomText1), DBNull.Value)
        drRow(20) = If(CObj(m_strfldProductCustomText2), DBNull.Value)
        drRow(21) = m_blnfldProductEnterPieces
        drRow(22) = m_blnfldProductUseExpiry
        drRow(23) = If(m_blnfldProductFrozen, DBNull.Value)
        drRow(24) = If(m_decfldProductPrice, DBNull.Value)
        drRow(25) = If(m_blnfldProductTax, DBNull.Value)
        drRow(26) = If(m_decfldProductLevel, DBNull.Value)
        drRow(27) = If(m_decfldProductLevelWeight, DBNull.Value)
        drRow(28) = If(m_dfldProductLastWarning, DBNull.Value)
        drRow(29) = If(m_dfldProductLastPrint, DBNull.Value)
        drRow(30) = If(m_decfldProductNutritionServes, DBNull.Value)
        drRow(31) = If(m_decfldProductNutritionSize, DBNull.Value)
        drRow(32) = If(m_decfldProductNutritionEnergy, DBNull.Value)
        drRow(33) = If(m_decfldProductNutritionProtein, DBNull.Value)
        drRow(34) = If(m_decfldProductNutritionFat, DBNull.Value)
        drRow(35) = If(m_decfldProductNutritionFatTotal, DBNull.Value)
        drRow(36) = If(m_decfldProductNutritionCarbTotal, DBNull.Value)
        drRow(37) = If(m_decfldProductNutritionSugars, DBNull.Value)
        drRow(38) = If(m_decfldProductNutritionSodium, DBNull.Value)
        drRow(39) = If(m_decfldProductNutritionPotassium, DBNull.Value)
        drRow(40) = If(CObj(m_strfldProductNutritionIngredients), DBNull.Value)
        drRow(41) = If(CObj(m_strfldProductNutritionAllergens), DBNull.Value)
        drRow(42) = If(m_dfldModifiedDate, DBNull.Value)
        drRow(43) = If(CObj(m_strProductExternalSyncSource), DBNull.Value)
        ' Index 44 is the last data column; index 45 follows as the flag.
        drRow(44) = If(CObj(m_strProductExternalSyncID), DBNull.Value)
        ' Taken straight from the flag. A record from New() with only its code set uploads False
        ' here.
        drRow(45) = m_blnIsDirty
    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' Synchronous twin of LoadAllAsync; the connection must be open, and an empty table gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsProduct)
        Using scCommand As SqlCommand = CreateSelect(Nothing,
                 Nothing,
                 Nothing,
                 scConnection,
                 stTransaction)
            ' Returning from inside the Using disposes the command after the list is complete.
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same SELECT as LoadAll, run with ExecuteReaderAsync and ReadAsync.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProduct))
        Using scCommand As SqlCommand = CreateSelect(Nothing,
                 Nothing,
                 Nothing,
                 scConnection,
                 stTransaction)
            ' Records come back clean, since the positional constructor leaves both flags False.
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Save "

    ''' <summary>
    ''' Inserts a new record, updates a dirty one by its key, and skips a clean one.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        ' IsNew is tested first, so a new record that was also edited is inserted rather than
        ' updated. A record with neither flag set sends nothing to the server.
        If Me.m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                ' Every one of the 45 values is sent, so the INSERT writes the whole row, defaults
                ' included.
                SetParamsInsert(scCommand)

                ' The affected-row count is discarded, so the flags below are cleared whatever
                ' that count was, zero included.
                Await scCommand.ExecuteNonQueryAsync

                ' Reached only when the await completes without an exception. A failed command
                ' leaves both flags as they were, so calling SaveAsync again repeats the same
                ' write.
                Me.m_blnIsNew = False

                Me.m_blnIsDirty = False
            End Using
        ElseIf Me.m_blnIsDirty Then
            ' The UPDATE sets all 44 non-code columns, not only the ones whose setters ran.
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)

                Await scCommand.ExecuteNonQueryAsync

                ' Already False on this branch; assigned again for symmetry with the insert path.
                Me.m_blnIsNew = False

                Me.m_blnIsDirty = False
            End Using
        End If
    End Function

#End Region

#Region " Static Save Functions "

    ''' <summary>
    ''' Counts of target rows the merge reported for each action.
    ''' </summary>
    Public Structure Changes

        ''' <summary>
        ''' Fields declared with Dim in a Structure are public, so callers can read and overwrite
        ''' all four.
        ''' </summary>
        Dim Total As Integer

        Dim Inserted As Integer

        Dim Updated As Integer

        Dim Deleted As Integer

        ''' <summary>
        ''' Example: New Changes(3, 2, 0) gives Total 5. Total is computed here once, so assigning
        ''' Inserted afterwards does not change it. A default Changes holds four zeros.
        ''' </summary>
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub

    End Structure

    ''' <summary>
    ''' Merges the new and dirty records into [Product] by [fldProductCode]: new keys are inserted, dirty
    ''' matches updated; rows not in the list stay.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbPcsProduct),
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        ' Records are collected in list order; the array handed on keeps that order.
        Dim lstModified As New LinkedList(Of DbPcsProduct)
        For Each oRecord As DbPcsProduct In lstRecords
            ' A record with both flags False is not uploaded, so it is neither inserted, updated
            ' nor counted.
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstModified.AddLast(oRecord)
            End If
        Next

        ' The Boolean arguments are insert, update and delete, in that order. An empty list still
        ' creates #Source, uploads no rows, runs a merge that touches nothing and returns all-zero
        ' counts.
        Return Await BulkMergeAsync(lstModified.ToArray, True, True, False, scConnection, stTransaction)
    End Function

#End Region

#Region " Bulk Internals "

    ''' <summary>
    ''' Uploads the records to #Source, merges them into [Product] and clears their flags once the
    ''' merge succeeded. With a transaction, #Source is dropped only when no error occurred,
    ''' since a rollback could undo its creation.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(ByVal atRecords() As DbPcsProduct,
         ByVal blnInsert As Boolean,
         ByVal blnUpdate As Boolean,
         ByVal blnDelete As Boolean,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        ' Assigned only on the success path; on error the method throws before returning it.
        Dim oChanges As Changes
        Dim oException As Exception = Nothing
        'The temp table must be created outside of TRY-FINALLY to avoid it being dropped
        'if it already exists.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try

            ' The upload and the merge use the same connection and transaction as the CREATE,
            ' since a # table is visible only to the session that created it.
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert,
                     blnUpdate,
                     blnDelete,
                     scConnection,
                     stTransaction)

                ' Counts come from the OUTPUT rows, so they cover only rows the merge acted on.
                oChanges = Await ProcessMergeAsync(scMerge)

            End Using

        Catch ex As Exception
            ' Catching here, instead of letting the exception propagate, lets Finally see whether
            ' an error happened before it decides about the drop.
            oException = ex
        Finally
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If Not (oException Is Nothing) Then
            ' Rethrown after the drop decision, so the flag reset below is skipped and every
            ' record keeps its state for a retry.
            Throw oException
        End If

        ' Cleared for every uploaded record, including ones whose code matched with __MODIFIED__ 0
        ' and so produced no action.
        For Each oRecord As DbPcsProduct In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oChanges
    End Function

    Protected Shared Async Function ProcessMergeAsync(ByVal scMerge As SqlCommand) As Task(Of Changes)
        Dim intInserted As Integer

        Dim intUpdated As Integer

        Dim intDeleted As Integer

        ' The command's visible result set is the SELECT * FROM @Output at its end; the MERGE
        ' itself returns no rows because its OUTPUT goes INTO the table variable.
        Using drMerge As SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try

                While Await drMerge.ReadAsync
                    ' Column 0 is [__Action__]. $action yields INSERT, UPDATE or DELETE; lowering
                    ' lets the Case labels match, and any other text would fall through uncounted.
                    ' Example: rows INSERT, UPDATE, INSERT give 2 inserted and 1 updated.
                    Select Case CStr(drMerge(0)).ToLower

                        Case "insert"
                            intInserted += 1

                        Case "update"
                            intUpdated += 1

                        Case "delete"
                            intDeleted += 1

                    End Select
                End While

            Finally
                ' Closing frees the connection before BulkMergeAsync runs the drop on it.
                drMerge.Close()
            End Try
        End Using

        ' Example: with one INSERT row and no others, Changes(1, 0, 0) gives Total 1.
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbPcsProduct,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task
        ' One DataTable row per record, built in array order and disposed when the upload ends.
        Using dtMerge As DataTable = CreateBulkMergeTable()

            Dim drRow As DataRow
            For Each oRecord As DbPcsProduct In atRecords
                ' NewRow gives a row shaped by this table's columns, so SetRowMerge's indexes 0 to
                ' 45 refer to the columns added in CreateBulkMergeTable.
                drRow = dtMerge.NewRow
                oRecord.SetRowMerge(drRow)
                dtMerge.Rows.Add(drRow)
            Next

            ' The bulk copy joins the caller's transaction, so a rollback also discards the
            ' uploaded rows.
            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                scBulkCopy.DestinationTableName = "#Source"

                ' Columns are mapped by name. #Source's [__RecordIndex__] has no DataTable column
                ' and is filled on the server by its IDENTITY(0, 1) definition, starting at 0.
                For Each oColumn As DataColumn In dtMerge.Columns
                    scBulkCopy.ColumnMappings.Add(
                    New SqlBulkCopyColumnMapping(oColumn.ColumnName,
                    oColumn.ColumnName))
                Next

                ' Sends every row in one call; an empty table sends none and the merge then finds
                ' no source rows.
                Await scBulkCopy.WriteToServerAsync(dtMerge)

            End Using

        End Using
    End Function

    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task
        ' Column types mirror CreateInsert's parameter types, with strings widened to
        ' NVARCHAR(MAX). Every column is nullable except the flag, which is BIT NOT NULL, so
        ' SetRowMerge must fill index 45; it does, from a non-nullable Boolean.
        Dim strSql As String = "CREATE TABLE [#Source] (" &
                                    "[fldProductCode] NVARCHAR(MAX), " &
                                    "[fldProductDescription] NVARCHAR(MAX), " &
                                    "[fldProductEANBarcode] BIGINT, " &
                                    "[fldProductCustCode] NVARCHAR(MAX), " &
                                    "[fldProductAccountingCode] NVARCHAR(MAX), " &
                                    "[fldProductActive] BIT, " &
                                    "[fldProductGeneralStatement] NVARCHAR(MAX), " &
                                    "[fldProductWeightBase] BIT, " &
                                    "[fldProductRetailReadyDescription] NVARCHAR(MAX), " &
                                    "[fldProductGrade] NVARCHAR(MAX), " &
                                    "[fldSpecieCode] SMALLINT, " &
                                    "[fldProductPackage] NVARCHAR(MAX), " &
                                    "[fldProductTypeID] INT, " &
                                    "[fldProductLocationID] BIGINT, " &
                                    "[fldProductCustom1] NVARCHAR(MAX), " &
                                    "[fldProductCustom2] NVARCHAR(MAX), " &
                                    "[fldProductCustom3] NVARCHAR(MAX), " &
                                    "[fldProductCustom4] NVARCHAR(MAX), " &
                                    "[fldProductCustom5] NVARCHAR(MAX), " &
                                    "[fldProductCustomText1] NVARCHAR(MAX), " &
                                    "[fldProductCustomText2] NVARCHAR(MAX), " &
                                    "[fldProductEnterPieces] BIT, " &
                                    "[fldProductUseExpiry] BIT, " &
                                    "[fldProductFrozen] BIT, " &
                                    "[fldProductPrice] MONEY, " &
                                    "[fldProductTax] BIT, " &
                                    "[fldProductLevel] MONEY, " &
                                    "[fldProductLevelWeight] MONEY, " &
                                    "[fldProductLastWarning] DATETIME, " &
                                    "[fldProductLastPrint] DATETIME, " &
                                    "[fldProductNutritionServes] MONEY, " &
                                    "[fldProductNutritionSize] MONEY, " &
                                    "[fldProductNutritionEnergy] MONEY, " &
                                    "[fldProductNutritionProtein] MONEY, " &
                                    "[fldProductNutritionFat] MONEY, " &
                                    "[fldProductNutritionFatTotal] MONEY, " &
                                    "[fldProductNutritionCarbTotal] MONEY, " &
                                    "[fldProductNutritionSugars] MONEY, " &
                                    "[fldProductNutritionSodium] MONEY, " &
                                    "[fldProductNutritionPotassium] MONEY, " &
                                    "[fldProductNutritionIngredients] NVARCHAR(MAX), " &
                                    "[fldProductNutritionAllergens] NVARCHAR(MAX), " &
                                    "[fldModifiedDate] DATETIME, " &
                                    "[ProductExternalSyncSource] NVARCHAR(MAX), " &
                                    "[ProductExternalSyncID] NVARCHAR(MAX), " &
                                    "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
                                    "[" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            ' Fails if a #Source already exists on this session, for instance one left behind by
            ' an earlier failed merge inside a transaction.
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function

    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction)
        ' Called from BulkMergeAsync's Finally; DROP TABLE fails if #Source does not exist on this
        ' connection.
        Dim strSql As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Function CreateBulkMergeTable() As DataTable
        ' Column names match #Source and the column order matches SetRowMerge. The table name is
        ' not used by the bulk copy, which sets DestinationTableName itself.
        Dim dtTable As New DataTable("Product")
        dtTable.Columns.Add("fldProductCode", GetType(String))
        dtTable.Columns.Add("fldProductDescription", GetType(String))
        ' Typed Long; nullable properties share their base type here because DBNull fills the
        ' gaps.
        dtTable.Columns.Add("fldProductEANBarcode", GetType(Long))
        dtTable.Columns.Add("fldProductCustCode", GetType(String))
        dtTable.Columns.Add("fldProductAccountingCode", GetType(String))
        dtTable.Columns.Add("fldProductActive", GetType(Boolean))
        dtTable.Columns.Add("fldProductGeneralStatement", GetType(String))
        dtTable.Columns.Add("fldProductWeightBase", GetType(Boolean))
        dtTable.Columns.Add("fldProductRetailReadyDescription", GetType(String))
        dtTable.Columns.Add("fldProductGrade", GetType(String))
        dtTable.Columns.Add("fldSpecieCode", GetType(Short))
        dtTable.Columns.Add("fldProductPackage", GetType(String))
        dtTable.Columns.Add("fldProductTypeID", GetType(Integer))
        dtTable.Columns.Add("fldProductLocationID", GetType(Long))
        dtTable.Columns.Add("fldProductCustom1", GetType(String))
        dtTable.Columns.Add("fldProductCustom2", GetType(String))
        dtTable.Columns.Add("fldProductCustom3", GetType(String))
        dtTable.Columns.Add("fldProductCustom4", GetType(String))
        dtTable.Columns.Add("fldProductCustom5", GetType(String))
        dtTable.Columns.Add("fldProductCustomText1", GetType(String))
        dtTable.Columns.Add("fldProductCustomText2", GetType(String))
        dtTable.Columns.Add("fldProductEnterPieces", GetType(Boolean))
        dtTable.Columns.Add("fldProductUseExpiry", GetType(Boolean))
        dtTable.Columns.Add("fldProductFrozen", GetType(Boolean))
        dtTable.Columns.Add("fldProductPrice", GetType(Decimal))
        dtTable.Columns.Add("fldProductTax", GetType(Boolean))
        dtTable.Columns.Add("fldProductLevel", GetType(Decimal))
        dtTable.Columns.Add("fldProductLevelWeight", GetType(Decimal))
        dtTable.Columns.Add("fldProductLastWarning", GetType(DateTime))
        dtTable.Columns.Add("fldProductLastPrint", GetType(DateTime))
        dtTable.Columns.Add("fldProductNutritionServes", GetType(Decimal))
        dtTable.Columns.Add("fldProductNutritionSize", GetType(Decimal))
        dtTable.Columns.Add("fldProductNutritionEnergy", GetType(Decimal))
        dtTable.Columns.Add("fldProductNutritionProtein", GetType(Decimal))
        dtTable.Columns.Add("fldProductNutritionFat", GetType(Decimal))
        dtTable.Columns.Add("fldProductNutritionFatTotal", GetType(Decimal))
        dtTable.Columns.Add("fldProductNutritionCarbTotal", GetType(Decimal))
        dtTable.Columns.Add("fldProductNutritionSugars", GetType(Decimal))
        dtTable.Columns.Add("fldProductNutritionSodium", GetType(Decimal))
        dtTable.Columns.Add("fldProductNutritionPotassium", GetType(Decimal))
        dtTable.Columns.Add("fldProductNutritionIngredients", GetType(String))
        dtTable.Columns.Add("fldProductNutritionAllergens", GetType(String))
        dtTable.Columns.Add("fldModifiedDate", GetType(DateTime))
        dtTable.Columns.Add("ProductExternalSyncSource", GetType(String))
        dtTable.Columns.Add("ProductExternalSyncID", GetType(String))
        ' Added last so it sits at index 45, where SetRowMerge writes m_blnIsDirty.
        dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dtTable
    End Function

#End Region

#Region " Command Builders "

    ''' <summary>
    ''' Uses the positional constructor, so the command must select the EscapedSelectFields columns
    ''' in order; CreateSelect does.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbPcsProduct)
        Dim lstRecords As New List(Of DbPcsProduct)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try

                While drReader.Read
                    lstRecords.Add(New DbPcsProduct(drReader))
                End While

            Finally
                ' Released in Finally so a conversion error mid-read does not leave the reader
                ' open on the connection.
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    ''' <summary>
    ''' Async twin of LoadFromCommandList, with the same positional requirement.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsProduct))
        Dim lstRecords As New List(Of DbPcsProduct)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try

                While Await drReader.ReadAsync
                    lstRecords.Add(New DbPcsProduct(drReader))
                End While

            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    ''' <summary>
    ''' Each where fragment is wrapped in parentheses and joined with AND; values belong in
    ''' aspParams.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String,
         ByVal aspParams() As SqlParameter,
         ByVal astrSort() As String,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "SELECT " & String.Join(", ", EscapedSelectFields) &
                               vbCrLf & "FROM [Product]"

        If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            ' Example: {"[fldProductActive] = 1"} gives WHERE ([fldProductActive] = 1). Fragments
            ' are inserted verbatim, so values belong in parameters.
            strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If Not (astrSort Is Nothing) AndAlso astrSort.Length > 0 Then
            ' Sort entries are joined by commas as written, e.g. {"[fldProductCode]"} gives ORDER
            ' BY [fldProductCode].
            strSql += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        ' The command joins the caller's transaction when one is given; with Nothing it runs
        ' outside any.
        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function

    Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The column list, the VALUES markers and the Parameters.Add order below must all follow
        ' EscapedSelectFields, because SetParamsInsert fills the parameters by index.
        Dim strSql As String = "INSERT INTO [Product] ([fldProductCode], [fldProductDescription], [fldProductEANBarcode], [fldProductCustCode], [fldProductAccountingCode], [fldProductActive], [fldProductGeneralStatement], [fldProductWeightBase], [fldProductRetailReadyDescription], [fldProductGrade], [fldSpecieCode], [fldProductPackage], [fldProductTypeID], [fldProductLocationID], [fldProductCustom1], [fldProductCustom2], [fldProductCustom3], [fldProductCustom4], [fldProductCustom5], [fldProductCustomText1], [fldProductCustomText2], [fldProductEnterPieces], [fldProductUseExpiry], [fldProductFrozen], [fldProductPrice], [fldProductTax], [fldProductLevel], [fldProductLevelWeight], [fldProductLastWarning], [fldProductLastPrint], [fldProductNutritionServes], [fldProductNutritionSize], [fldProductNutritionEnergy], [fldProductNutritionProtein], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionCarbTotal], [fldProductNutritionSugars], [fldProductNutritionSodium], [fldProductNutritionPotassium], [fldProductNutritionIngredients], [fldProductNutritionAllergens], [fldModifiedDate], [ProductExternalSyncSource], [ProductExternalSyncID])" &
                                    vbCrLf & "VALUES (@fldProductCode, @fldProductDescription, @fldProductEANBarcode, @fldProductCustCode, @fldProductAccountingCode, @fldProductActive, @fldProductGeneralStatement, @fldProductWeightBase, @fldProductRetailReadyDescription, @fldProductGrade, @fldSpecieCode, @fldProductPackage, @fldProductTypeID, @fldProductLocationID, @fldProductCustom1, @fldProductCustom2, @fldProductCustom3, @fldProductCustom4, @fldProductCustom5, @fldProductCustomText1, @fldProductCustomText2, @fldProductEnterPieces, @fldProductUseExpiry, @fldProductFrozen, @fldProductPrice, @fldProductTax, @fldProductLevel, @fldProductLevelWeight, @fldProductLastWarning, @fldProductLastPrint, @fldProductNutritionServes, @fldProductNutritionSize, @fldProductNutritionEnergy, @fldProductNutritionProtein, @fldProductNutritionFat, @fldProductNutritionFatTotal, @fldProductNutritionCarbTotal, @fldProductNutritionSugars, @fldProductNutritionSodium, @fldProductNutritionPotassium, @fldProductNutritionIngredients, @fldProductNutritionAllergens, @fldModifiedDate, @ProductExternalSyncSource, @ProductExternalSyncID)"

        ' Parameters are created without values; SetParamsInsert must run before execution.
        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Index 0; SetParamsInsert writes the code here.
        scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductEANBarcode", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldProductCustCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductAccountingCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductActive", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductGeneralStatement", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductWeightBase", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductRetailReadyDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductGrade", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldSpecieCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldProductPackage", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductTypeID", SqlDbType.Int)
        scCommand.Parameters.Add("@fldProductLocationID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldProductCustom1", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustom2", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustom3", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustom4", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustom5", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustomText1", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustomText2", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductEnterPieces", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductUseExpiry", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductFrozen", SqlDbType.Bit)
        ' Money type; SetParamsInsert index 24 supplies a Decimal or DBNull.
        scCommand.Parameters.Add("@fldProductPrice", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductTax", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductLevel", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductLevelWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductLastWarning", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldProductLastPrint", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldProductNutritionServes", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionSize", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionEnergy", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionProtein", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionFat", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionFatTotal", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionCarbTotal", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionSugars", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionSodium", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionPotassium", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionIngredients", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductNutritionAllergens", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldModifiedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@ProductExternalSyncSource", SqlDbType.NVarChar)
        ' The 45th parameter, index 44.
        scCommand.Parameters.Add("@ProductExternalSyncID", SqlDbType.NVarChar)
        Return scCommand
    End Function

    Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        ' fldProductCode is absent from the SET list, so the UPDATE cannot change a row's code; it
        ' appears only in the WHERE.
        Dim strSql As String = "UPDATE [Product]" &
                                    vbCrLf & "SET [fldProductDescription] = @fldProductDescription, [fldProductEANBarcode] = @fldProductEANBarcode, [fldProductCustCode] = @fldProductCustCode, [fldProductAccountingCode] = @fldProductAccountingCode, [fldProductActive] = @fldProductActive, [fldProductGeneralStatement] = @fldProductGeneralStatement, [fldProductWeightBase] = @fldProductWeightBase, [fldProductRetailReadyDescription] = @fldProductRetailReadyDescription, [fldProductGrade] = @fldProductGrade, [fldSpecieCode] = @fldSpecieCode, [fldProductPackage] = @fldProductPackage, [fldProductTypeID] = @fldProductTypeID, [fldProductLocationID] = @fldProductLocationID, [fldProductCustom1] = @fldProductCustom1, [fldProductCustom2] = @fldProductCustom2, [fldProductCustom3] = @fldProductCustom3, [fldProductCustom4] = @fldProductCustom4, [fldProductCustom5] = @fldProductCustom5, [fldProductCustomText1] = @fldProductCustomText1, [fldProductCustomText2] = @fldProductCustomText2, [fldProductEnterPieces] = @fldProductEnterPieces, [fldProductUseExpiry] = @fldProductUseExpiry, [fldProductFrozen] = @fldProductFrozen, [fldProductPrice] = @fldProductPrice, [fldProductTax] = @fldProductTax, [fldProductLevel] = @fldProductLevel, [fldProductLevelWeight] = @fldProductLevelWeight, [fldProductLastWarning] = @fldProductLastWarning, [fldProductLastPrint] = @fldProductLastPrint, [fldProductNutritionServes] = @fldProductNutritionServes, [fldProductNutritionSize] = @fldProductNutritionSize, [fldProductNutritionEnergy] = @fldProductNutritionEnergy, [fldProductNutritionProtein] = @fldProductNutritionProtein, [fldProductNutritionFat] = @fldProductNutritionFat, [fldProductNutritionFatTotal] = @fldProductNutritionFatTotal, [fldProductNutritionCarbTotal] = @fldProductNutritionCarbTotal, [fldProductNutritionSugars] = @fldProductNutritionSugars, [fldProductNutritionSodium] = @fldProductNutritionSodium, [fldProductNutritionPotassium] = @fldProductNutritionPotassium, [fldProductNutritionIngredients] = @fldProductNutritionIngredients, [fldProductNutritionAllergens] = @fldProductNutritionAllergens, [fldModifiedDate] = @fldModifiedDate, [ProductExternalSyncSource] = @ProductExternalSyncSource, [ProductExternalSyncID] = @ProductExternalSyncID" &
                                    vbCrLf & "WHERE ([fldProductCode] = @fldProductCode)"

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Added first although it is referenced last in the SQL. Parameters bind by name, so only
        ' this index order matters, and it lets SetParamsUpdate reuse SetParamsInsert's indexes.
        scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductEANBarcode", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldProductCustCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductAccountingCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductActive", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductGeneralStatement", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductWeightBase", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductRetailReadyDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductGrade", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldSpecieCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldProductPackage", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductTypeID", SqlDbType.Int)
        scCommand.Parameters.Add("@fldProductLocationID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldProductCustom1", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustom2", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustom3", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustom4", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustom5", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustomText1", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductCustomText2", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductEnterPieces", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductUseExpiry", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductFrozen", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductPrice", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductTax", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductLevel", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductLevelWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductLastWarning", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldProductLastPrint", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldProductNutritionServes", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionSize", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionEnergy", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionProtein", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionFat", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionFatTotal", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionCarbTotal", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionSugars", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionSodium", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionPotassium", SqlDbType.Money)
        scCommand.Parameters.Add("@fldProductNutritionIngredients", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProductNutritionAllergens", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldModifiedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@ProductExternalSyncSource", SqlDbType.NVarChar)
        ' The 45th parameter, matching index 44 in SetParamsUpdate.
        scCommand.Parameters.Add("@ProductExternalSyncID", SqlDbType.NVarChar)
        Return scCommand
    End Function

    ''' <summary>
    ''' The merge writes each action with its source row's __RecordIndex__ into a table variable
    ''' and then selects it. The ON test counts two NULL keys as a match.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean,
         ByVal blnUpdate As Boolean,
         ByVal blnDelete As Boolean,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        ' [__Action__] NVARCHAR(10) is wide enough for the action words $action produces.
        Dim strSql As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" &
                               vbCrLf & "MERGE INTO [Product] AS d" &
                               vbCrLf & "USING [#Source] AS s" &
                               vbCrLf & "ON (((d.[fldProductCode] IS NOT NULL AND s.[fldProductCode] IS NOT NULL AND d.[fldProductCode] COLLATE DATABASE_DEFAULT = s.[fldProductCode] COLLATE DATABASE_DEFAULT) OR (d.[fldProductCode] IS NULL AND s.[fldProductCode] IS NULL)))" &
                               vbCrLf

        ' Example: a #Source row with code "P100" and no [Product] row of that code is inserted
        ' with all 45 columns, and its __MODIFIED__ value is not consulted.
        If blnInsert Then
            strSql += "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSql += "    THEN INSERT ([fldProductCode], [fldProductDescription], [fldProductEANBarcode], [fldProductCustCode], [fldProductAccountingCode], [fldProductActive], [fldProductGeneralStatement], [fldProductWeightBase], [fldProductRetailReadyDescription], [fldProductGrade], [fldSpecieCode], [fldProductPackage], [fldProductTypeID], [fldProductLocationID], [fldProductCustom1], [fldProductCustom2], [fldProductCustom3], [fldProductCustom4], [fldProductCustom5], [fldProductCustomText1], [fldProductCustomText2], [fldProductEnterPieces], [fldProductUseExpiry], [fldProductFrozen], [fldProductPrice], [fldProductTax], [fldProductLevel], [fldProductLevelWeight], [fldProductLastWarning], [fldProductLastPrint], [fldProductNutritionServes], [fldProductNutritionSize], [fldProductNutritionEnergy], [fldProductNutritionProtein], [fldProductNutritionFat], [fldProductNutritionFatTotal], [fldProductNutritionCarbTotal], [fldProductNutritionSugars], [fldProductNutritionSodium], [fldProductNutritionPotassium], [fldProductNutritionIngredients], [fldProductNutritionAllergens], [fldModifiedDate], [ProductExternalSyncSource], [ProductExternalSyncID])" & vbCrLf
            strSql += "    VALUES (s.[fldProductCode], s.[fldProductDescription], s.[fldProductEANBarcode], s.[fldProductCustCode], s.[fldProductAccountingCode], s.[fldProductActive], s.[fldProductGeneralStatement], s.[fldProductWeightBase], s.[fldProductRetailReadyDescription], s.[fldProductGrade], s.[fldSpecieCode], s.[fldProductPackage], s.[fldProductTypeID], s.[fldProductLocationID], s.[fldProductCustom1], s.[fldProductCustom2], s.[fldProductCustom3], s.[fldProductCustom4], s.[fldProductCustom5], s.[fldProductCustomText1], s.[fldProductCustomText2], s.[fldProductEnterPieces], s.[fldProductUseExpiry], s.[fldProductFrozen], s.[fldProductPrice], s.[fldProductTax], s.[fldProductLevel], s.[fldProductLevelWeight], s.[fldProductLastWarning], s.[fldProductLastPrint], s.[fldProductNutritionServes], s.[fldProductNutritionSize], s.[fldProductNutritionEnergy], s.[fldProductNutritionProtein], s.[fldProductNutritionFat], s.[fldProductNutritionFatTotal], s.[fldProductNutritionCarbTotal], s.[fldProductNutritionSugars], s.[fldProductNutritionSodium], s.[fldProductNutritionPotassium], s.[fldProductNutritionIngredients], s.[fldProductNutritionAllergens], s.[fldModifiedDate], s.[ProductExternalSyncSource], s.[ProductExternalSyncID])" & vbCrLf
        End If

        ' With no extra condition this clause removes every [Product] row that has no matching
        ' #Source row; SaveAsync passes False, so it never adds it.
        If blnDelete Then
            strSql += "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            strSql += "    THEN DELETE" & vbCrLf
        End If

        ' A matched row is updated only when its flag is 1; a flag of 0 produces neither an update
        ' nor an OUTPUT row. The code column is left out of the SET list.
        If blnUpdate Then
            strSql += "WHEN MATCHED AND [" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] = 1" & vbCrLf
            strSql += "    THEN UPDATE SET d.[fldProductDescription] = s.[fldProductDescription], d.[fldProductEANBarcode] = s.[fldProductEANBarcode], d.[fldProductCustCode] = s.[fldProductCustCode], d.[fldProductAccountingCode] = s.[fldProductAccountingCode], d.[fldProductActive] = s.[fldProductActive], d.[fldProductGeneralStatement] = s.[fldProductGeneralStatement], d.[fldProductWeightBase] = s.[fldProductWeightBase], d.[fldProductRetailReadyDescription] = s.[fldProductRetailReadyDescription], d.[fldProductGrade] = s.[fldProductGrade], d.[fldSpecieCode] = s.[fldSpecieCode], d.[fldProductPackage] = s.[fldProductPackage], d.[fldProductTypeID] = s.[fldProductTypeID], d.[fldProductLocationID] = s.[fldProductLocationID], d.[fldProductCustom1] = s.[fldProductCustom1], d.[fldProductCustom2] = s.[fldProductCustom2], d.[fldProductCustom3] = s.[fldProductCustom3], d.[fldProductCustom4] = s.[fldProductCustom4], d.[fldProductCustom5] = s.[fldProductCustom5], d.[fldProductCustomText1] = s.[fldProductCustomText1], d.[fldProductCustomText2] = s.[fldProductCustomText2], d.[fldProductEnterPieces] = s.[fldProductEnterPieces], d.[fldProductUseExpiry] = s.[fldProductUseExpiry], d.[fldProductFrozen] = s.[fldProductFrozen], d.[fldProductPrice] = s.[fldProductPrice], d.[fldProductTax] = s.[fldProductTax], d.[fldProductLevel] = s.[fldProductLevel], d.[fldProductLevelWeight] = s.[fldProductLevelWeight], d.[fldProductLastWarning] = s.[fldProductLastWarning], d.[fldProductLastPrint] = s.[fldProductLastPrint], d.[fldProductNutritionServes] = s.[fldProductNutritionServes], d.[fldProductNutritionSize] = s.[fldProductNutritionSize], d.[fldProductNutritionEnergy] = s.[fldProductNutritionEnergy], d.[fldProductNutritionProtein] = s.[fldProductNutritionProtein], d.[fldProductNutritionFat] = s.[fldProductNutritionFat], d.[fldProductNutritionFatTotal] = s.[fldProductNutritionFatTotal], d.[fldProductNutritionCarbTotal] = s.[fldProductNutritionCarbTotal], d.[fldProductNutritionSugars] = s.[fldProductNutritionSugars], d.[fldProductNutritionSodium] = s.[fldProductNutritionSodium], d.[fldProductNutritionPotassium] = s.[fldProductNutritionPotassium], d.[fldProductNutritionIngredients] = s.[fldProductNutritionIngredients], d.[fldProductNutritionAllergens] = s.[fldProductNutritionAllergens], d.[fldModifiedDate] = s.[fldModifiedDate], d.[ProductExternalSyncSource] = s.[ProductExternalSyncSource], d.[ProductExternalSyncID] = s.[ProductExternalSyncID]" & vbCrLf
        End If

        ' OUTPUT records one row per action taken, pairing $action with the source row's
        ' __RecordIndex__.
        strSql += "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSql += "SELECT * FROM @Output"

        ' The caller owns the command and must run it on the connection that holds #Source.
        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

#End Region

    ''' <summary>
    ''' Maps each column to its position in a reader whose column list is unknown in advance, for
    ''' use with the public reader constructor.
    ''' </summary>
    Public NotInheritable Class Ordinals

        ''' <summary>
        ''' Each field holds a column position, or -1 when the reader has no such column.
        ''' </summary>
        Public FieldfldProductCode As Integer
        Public FieldfldProductDescription As Integer
        Public FieldfldProductEANBarcode As Integer
        Public FieldfldProductCustCode As Integer
        Public FieldfldProductAccountingCode As Integer
        Public FieldfldProductActive As Integer
        Public FieldfldProductGeneralStatement As Integer
        Public FieldfldProductWeightBase As Integer
        Public FieldfldProductRetailReadyDescription As Integer
        Public FieldfldProductGrade As Integer
        Public FieldfldSpecieCode As Integer
        Public FieldfldProductPackage As Integer
        Public FieldfldProductTypeID As Integer
        Public FieldfldProductLocationID As Integer
        Public FieldfldProductCustom1 As Integer
        Public FieldfldProductCustom2 As Integer
        Public FieldfldProductCustom3 As Integer
        Public FieldfldProductCustom4 As Integer
        Public FieldfldProductCustom5 As Integer
        Public FieldfldProductCustomText1 As Integer
        Public FieldfldProductCustomText2 As Integer
        Public FieldfldProductEnterPieces As Integer
        Public FieldfldProductUseExpiry As Integer
        Public FieldfldProductFrozen As Integer
        Public FieldfldProductPrice As Integer
        Public FieldfldProductTax As Integer
        Public FieldfldProductLevel As Integer
        Public FieldfldProductLevelWeight As Integer
        Public FieldfldProductLastWarning As Integer
        Public FieldfldProductLastPrint As Integer
        Public FieldfldProductNutritionServes As Integer
        Public FieldfldProductNutritionSize As Integer
        Public FieldfldProductNutritionEnergy As Integer
        Public FieldfldProductNutritionProtein As Integer
        Public FieldfldProductNutritionFat As Integer
        Public FieldfldProductNutritionFatTotal As Integer
        Public FieldfldProductNutritionCarbTotal As Integer
        Public FieldfldProductNutritionSugars As Integer
        Public FieldfldProductNutritionSodium As Integer
        Public FieldfldProductNutritionPotassium As Integer
        Public FieldfldProductNutritionIngredients As Integer
        Public FieldfldProductNutritionAllergens As Integer
        Public FieldfldModifiedDate As Integer
        Public FieldProductExternalSyncSource As Integer
        Public FieldProductExternalSyncID As Integer
        Public Sub New(ByVal drReader As SqlDataReader,
             Optional ByVal strFieldPrefix As String = Nothing)
            ' Column names are lowered once so each lookup below is one case-insensitive IndexOf.
            Dim strFieldNames As List(Of String) = New List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                strFieldNames.Add(drReader.GetName(intField).ToLower)
            Next

            ' Example: with prefix "p." and a column named "P.fldProductCode" at position 3, the
            ' lowered name "p.fldproductcode" matches, so this field becomes 3. The prefix is not
            ' lowered, so a prefix with capitals finds nothing.
            Me.FieldfldProductCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcode"))
            Me.FieldfldProductDescription = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductdescription"))
            Me.FieldfldProductEANBarcode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproducteanbarcode"))
            Me.FieldfldProductCustCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcustcode"))
            Me.FieldfldProductAccountingCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductaccountingcode"))
            Me.FieldfldProductActive = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductactive"))
            Me.FieldfldProductGeneralStatement = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductgeneralstatement"))
            Me.FieldfldProductWeightBase = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductweightbase"))
            Me.FieldfldProductRetailReadyDescription = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductretailreadydescription"))
            Me.FieldfldProductGrade = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductgrade"))
            Me.FieldfldSpecieCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldspeciecode"))
            Me.FieldfldProductPackage = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductpackage"))
            Me.FieldfldProductTypeID = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproducttypeid"))
            Me.FieldfldProductLocationID = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductlocationid"))
            Me.FieldfldProductCustom1 = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcustom1"))
            Me.FieldfldProductCustom2 = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcustom2"))
            Me.FieldfldProductCustom3 = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcustom3"))
            Me.FieldfldProductCustom4 = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcustom4"))
            Me.FieldfldProductCustom5 = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcustom5"))
            Me.FieldfldProductCustomText1 = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcustomtext1"))
            Me.FieldfldProductCustomText2 = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcustomtext2"))
            Me.FieldfldProductEnterPieces = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductenterpieces"))
            Me.FieldfldProductUseExpiry = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductuseexpiry"))
            Me.FieldfldProductFrozen = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductfrozen"))
            Me.FieldfldProductPrice = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductprice"))
            Me.FieldfldProductTax = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproducttax"))
            Me.FieldfldProductLevel = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductlevel"))
            Me.FieldfldProductLevelWeight = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductlevelweight"))
            Me.FieldfldProductLastWarning = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductlastwarning"))
            Me.FieldfldProductLastPrint = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductlastprint"))
            Me.FieldfldProductNutritionServes = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritionserves"))
            Me.FieldfldProductNutritionSize = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritionsize"))
            Me.FieldfldProductNutritionEnergy = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritionenergy"))
            Me.FieldfldProductNutritionProtein = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritionprotein"))
            Me.FieldfldProductNutritionFat = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritionfat"))
            Me.FieldfldProductNutritionFatTotal = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritionfattotal"))
            Me.FieldfldProductNutritionCarbTotal = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritioncarbtotal"))
            Me.FieldfldProductNutritionSugars = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritionsugars"))
            Me.FieldfldProductNutritionSodium = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritionsodium"))
            Me.FieldfldProductNutritionPotassium = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritionpotassium"))
            Me.FieldfldProductNutritionIngredients = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritioningredients"))
            Me.FieldfldProductNutritionAllergens = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductnutritionallergens"))
            ' Lookup names come from the column names, not the property names: this one has no
            ' "product" in it.
            Me.FieldfldModifiedDate = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmodifieddate"))
            ' The last two columns have no "fld" prefix, so the lookup text starts with
            ' "productexternalsync".
            Me.FieldProductExternalSyncSource = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "productexternalsyncsource"))
            Me.FieldProductExternalSyncID = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "productexternalsyncid"))
        End Sub

    End Class

End Class
