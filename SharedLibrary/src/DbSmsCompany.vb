Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Company] table, in the form of the generated record classes, with the
''' members that the plug-ins call.
''' </summary>
Public Class DbSmsCompany
    Implements INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' Used as the CommandTimeout of every command that CreateSelect, CreateInsert and CreateUpdate
    ''' build. SqlClient counts CommandTimeout in seconds, so 30000 lets a single command run for
    ''' 30000 seconds, a little over eight hours, before it is abandoned with a timeout error. A
    ''' value of 0 would remove the limit altogether. Changing this constant changes the limit for
    ''' loads and saves alike, because no command here sets its own timeout.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

    ''' <summary>
    ''' Key of the row. It is filled by the reader constructor or, after an insert, by Save through
    ''' the CompanyID property. SetParamsInsert never sends it, because the INSERT lets the database
    ''' produce the key and reads it back. SetParamsUpdate sends it only as the value matched in the
    ''' WHERE clause, never as a column to change.
    ''' </summary>
    Private m_intCompanyID As Integer
    Private m_strCompanyCode As String
    Private m_strCompanyName As String
    Private m_strCompanyAddress As String
    Private m_strCompanyPostalAddress As String
    Private m_strCompanyPostcode As String
    ''' <summary>
    ''' Nullable backing fields like this one keep a database NULL as Nothing in both directions.
    ''' The reader constructor turns DBNull into an empty Integer?, and SetParamsInsert and
    ''' SetParamsUpdate turn an empty value back into DBNull.Value. A row therefore keeps its NULLs
    ''' through a load followed by a save, unless a property is set to a real value in between.
    ''' </summary>
    Private m_intSuburbID As Integer?
    Private m_intStateID As Integer?
    Private m_gCountryID As Guid?
    ''' <summary>
    ''' Besides the key, this field and m_shtCompanyPricingLevel are the two value-type fields that
    ''' are not nullable. A NULL in the column is read as False here. The field is always sent as a
    ''' real bit, never as DBNull, so after a loaded row is updated the column holds 0 where it held
    ''' NULL before.
    ''' </summary>
    Private m_blnCompanyInactive As Boolean
    ''' <summary>
    ''' Short matches the SqlDbType.SmallInt parameter that both commands declare for this column,
    ''' so its range is -32768 to 32767. A NULL in the column is read as 0S, and 0 is then what a
    ''' later save writes back.
    ''' </summary>
    Private m_shtCompanyPricingLevel As Short
    Private m_strCompanyWebsite As String
    Private m_intCompanyTruckRunNo As Integer?
    Private m_intCompanyDeliveryPriority As Integer?
    Private m_intCompanyTerminalNo As Integer?
    Private m_intCompanyTypeID As Integer?
    Private m_intCompanyStatus As Integer?
    Private m_dCompanyEditDate As Date?
    Private m_decCompanyRebate As Decimal?
    Private m_intGroupID As Integer?
    Private m_strCompanyCreditDays As String
    Private m_blnCompanyRequiresOrderNo As Boolean?
    Private m_strCompanyEmailAddress As String
    Private m_strCompanyFax As String
    Private m_strCompanyTel As String
    Private m_strCompanyCustomText1 As String
    Private m_strCompanyCustomText2 As String
    Private m_strCompanyCustomText3 As String
    Private m_strCompanyCustomText4 As String
    Private m_strCompanyCustomText5 As String
    Private m_dCompanyStandingOrderNoDate As Date?
    Private m_strCompanyStandingOrderNo As String
    Private m_strCompanyNote As String
    Private m_intHooksOnLoan As Integer?
    Private m_strCompanyReferenceCode As String
    Private m_decCompanyDiscount As Decimal?
    Private m_strCompanyOrderNote As String
    Private m_strCompanySalesNote As String
    Private m_strCompanyEntity As String
    Private m_strCompanyContact As String
    Private m_blnCompanyIsSynch As Boolean?
    Private m_blnCompanyIsEnableCarton As Boolean?
    Private m_blnExcludeExport As Boolean?
    Private m_blnCompanyNotifyBackOrder As Boolean?
    Private m_blnCompanyReqCtnPacking As Boolean?
    Private m_dCompanyModified As Date?
    Private m_blnCompanyEmailOnExport As Boolean?
    Private m_decCompanyMargin As Decimal?
    Private m_strCompanyExoAccNo As String
    Private m_strCompanyConsumerKey As String
    Private m_strCompanyConsumerSecret As String
    Private m_strCompanyABN As String
    Private m_blnCompanyEnableBatchLot As Boolean?
    Private m_intFreightCompanyID As Integer?
    Private m_intSiteID As Integer?
    Private m_strVendorNo As String
    Private m_strVendorName As String
    Private m_strSalesForceAccountSFID As String
    Private m_strSaleManager As String
    Private m_blnExcludeEmailInvoice As Boolean?
    Private m_strCompanyCurrencyCode As String
    Private m_blnIsDistributionCentre As Boolean?
    Private m_intPaymentTermID As Integer?
    Private m_intIncotermID As Integer?
    Private m_intMinDeliveryDays As Integer?
    Private m_blnCompanyExcludeReport As Boolean?
    Private m_strCompanyDeliveryNote As String
    Private m_strCompanyShopKey As String
    Private m_strCompanyOpeningTime As String
    Private m_strIntegrationSystemCompanyID As String
    Private m_strIntegrationSystemCompanySource As String

    ''' <summary>
    ''' Chooses between INSERT and UPDATE in Save. The parameterless constructor sets it to True.
    ''' Records built from a reader leave it at its default of False, so Save updates them. Save
    ''' clears it after it runs, which means that calling Save a second time on the same object
    ''' updates the row the first call inserted, instead of inserting a duplicate.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every property setter except CompanyID's, and only when the new value differs from
    ''' the old one. The reader constructor writes the fields directly, so a freshly loaded record
    ''' starts clean. Save clears the flag in every branch. While the record is not new, this flag
    ''' alone decides whether Save sends an UPDATE.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' CreateSelect joins these bracketed names into the SELECT list, so every loader in the class
    ''' returns exactly these columns. The reader constructor finds columns by name through
    ''' Ordinals, not by position, so this order does not have to follow the field order. A column
    ''' left out here simply leaves its field at the default. ReadOnly fixes only the array
    ''' reference, and its elements can still be assigned, which would change every later SELECT.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[CompanyID]", "[CompanyCode]", "[CompanyName]", "[CompanyAddress]", "[CompanyPostalAddress]", "[CompanyPostcode]", "[SuburbID]", "[StateID]", "[CountryID]", "[CompanyInactive]", "[CompanyPricingLevel]", "[CompanyWebsite]", "[CompanyTruckRunNo]", "[CompanyDeliveryPriority]", "[CompanyTerminalNo]", "[CompanyTypeID]", "[CompanyStatus]", "[CompanyEditDate]", "[CompanyRebate]", "[GroupID]", "[CompanyCreditDays]", "[CompanyRequiresOrderNo]", "[CompanyEmailAddress]", "[CompanyFax]", "[CompanyTel]", "[CompanyCustomText1]", "[CompanyCustomText2]", "[CompanyCustomText3]", "[CompanyCustomText4]", "[CompanyCustomText5]", "[CompanyStandingOrderNoDate]", "[CompanyStandingOrderNo]", "[CompanyNote]", "[HooksOnLoan]", "[CompanyReferenceCode]", "[CompanyDiscount]", "[CompanyOrderNote]", "[CompanySalesNote]", "[CompanyEntity]", "[CompanyContact]", "[CompanyIsSynch]", "[CompanyIsEnableCarton]", "[ExcludeExport]", "[CompanyNotifyBackOrder]", "[CompanyReqCtnPacking]", "[CompanyModified]", "[CompanyEmailOnExport]", "[CompanyMargin]", "[CompanyExoAccNo]", "[CompanyConsumerKey]", "[CompanyConsumerSecret]", "[CompanyABN]", "[CompanyEnableBatchLot]", "[FreightCompanyID]", "[SiteID]", "[VendorNo]", "[VendorName]", "[SalesForceAccountSFID]", "[SaleManager]", "[ExcludeEmailInvoice]", "[CompanyCurrencyCode]", "[IsDistributionCentre]", "[PaymentTermID]", "[IncotermID]", "[MinDeliveryDays]", "[CompanyExcludeReport]", "[CompanyDeliveryNote]", "[CompanyShopKey]", "[CompanyOpeningTime]", "[IntegrationSystemCompanyID]", "[IntegrationSystemCompanySource]"}

#End Region

#Region " Class Properties "

    ''' <summary>
    ''' Unlike every other setter, this one does not set m_blnIsDirty. Changing only the key of a
    ''' loaded record and then calling Save sends nothing. If another property has also changed, the
    ''' UPDATE's WHERE uses the new key, so it writes to that other row. Save assigns through this
    ''' property after an insert, so listeners get a CompanyID notification at that point.
    ''' </summary>
    Public Property CompanyID As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(value As Integer)
            ' Object.Equals boxes both Integers and compares their values. Assigning the ID the
            ' record already holds is therefore a no-op, and no notification is raised.
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Strings are compared by Object.Equals, which is ordinal and case-sensitive. Changing "abc"
    ''' to "ABC" counts as a change, marks the record dirty and raises the event. Nothing and "" are
    ''' also different values, so assigning "" to a field that holds Nothing makes the record dirty,
    ''' and later sends an empty string instead of DBNull.
    ''' </summary>
    Public Property CompanyCode As String
        Get
            Return m_strCompanyCode
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyCode, value) Then
                m_strCompanyCode = value
                ' The flag is set before the event is raised, so a PropertyChanged handler that
                ' reads IsDirty already sees True for this change.
                m_blnIsDirty = True
                ' The event is raised synchronously, on the thread that set the property. Its
                ' handlers run before the setter returns. If a handler throws, the exception
                ' reaches the caller after the field and the dirty flag have already changed.
                RaisePropertyChanged("CompanyCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The same equality rule as CompanyCode applies. LoadByCompanyNameAsync looks a record up by
    ''' this value, and it compares in the database, not here. So two names that differ only in case
    ''' are separate values to this setter, but they may match the same row in the database,
    ''' depending on the column's collation.
    ''' </summary>
    Public Property CompanyName As String
        Get
            Return m_strCompanyName
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyName, value) Then
                m_strCompanyName = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyName")
            End If
        End Set
    End Property

    Public Property CompanyAddress As String
        Get
            Return m_strCompanyAddress
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyAddress, value) Then
                m_strCompanyAddress = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyAddress")
            End If
        End Set
    End Property

    Public Property CompanyPostalAddress As String
        Get
            Return m_strCompanyPostalAddress
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyPostalAddress, value) Then
                m_strCompanyPostalAddress = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPostalAddress")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter only stores the text. It checks neither length nor format, so any limit comes
    ''' from the NVarChar column, and an oversized value fails only when Save runs.
    ''' </summary>
    Public Property CompanyPostcode As String
        Get
            Return m_strCompanyPostcode
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyPostcode, value) Then
                m_strCompanyPostcode = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPostcode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' For Integer? values, boxing an empty nullable gives Nothing, so two empty values are equal
    ''' and nothing fires. Nothing and 0 are not equal, however. Setting 0 on a field that holds
    ''' Nothing is a change, and Save will then write 0 instead of NULL to the column.
    ''' </summary>
    Public Property SuburbID As Integer?
        Get
            Return m_intSuburbID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intSuburbID, value) Then
                m_intSuburbID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SuburbID")
            End If
        End Set
    End Property

    Public Property StateID As Integer?
        Get
            Return m_intStateID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intStateID, value) Then
                m_intStateID = value
                m_blnIsDirty = True
                RaisePropertyChanged("StateID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The reader constructor reads this column with DirectCast, so it must hold a
    ''' uniqueidentifier. A column of any other type throws InvalidCastException while the record is
    ''' being built. Both commands send it as SqlDbType.UniqueIdentifier.
    ''' </summary>
    Public Property CountryID As Guid?
        Get
            Return m_gCountryID
        End Get
        Set(value As Guid?)
            If Not Object.Equals(m_gCountryID, value) Then
                m_gCountryID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CountryID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not nullable: a new record starts as False and is saved as an active company unless this is
    ''' set. LoadAllActive filters on the database column behind this property.
    ''' </summary>
    Public Property CompanyInactive As Boolean
        Get
            Return m_blnCompanyInactive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnCompanyInactive, value) Then
                m_blnCompanyInactive = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyInactive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter checks no range beyond what Short itself allows. Both values are Short, so
    ''' Object.Equals compares like with like, and assigning the same level again is a no-op.
    ''' </summary>
    Public Property CompanyPricingLevel As Short
        Get
            Return m_shtCompanyPricingLevel
        End Get
        Set(value As Short)
            If Not Object.Equals(m_shtCompanyPricingLevel, value) Then
                m_shtCompanyPricingLevel = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPricingLevel")
            End If
        End Set
    End Property

    Public Property CompanyWebsite As String
        Get
            Return m_strCompanyWebsite
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyWebsite, value) Then
                m_strCompanyWebsite = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyWebsite")
            End If
        End Set
    End Property

    Public Property CompanyTruckRunNo As Integer?
        Get
            Return m_intCompanyTruckRunNo
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intCompanyTruckRunNo, value) Then
                m_intCompanyTruckRunNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTruckRunNo")
            End If
        End Set
    End Property

    Public Property CompanyDeliveryPriority As Integer?
        Get
            Return m_intCompanyDeliveryPriority
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intCompanyDeliveryPriority, value) Then
                m_intCompanyDeliveryPriority = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyDeliveryPriority")
            End If
        End Set
    End Property

    Public Property CompanyTerminalNo As Integer?
        Get
            Return m_intCompanyTerminalNo
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intCompanyTerminalNo, value) Then
                m_intCompanyTerminalNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTerminalNo")
            End If
        End Set
    End Property

    Public Property CompanyTypeID As Integer?
        Get
            Return m_intCompanyTypeID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intCompanyTypeID, value) Then
                m_intCompanyTypeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTypeID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as a plain Integer?. Nothing in this class gives its values a meaning or checks them
    ''' against a list, so any integer, and Nothing, is accepted and saved.
    ''' </summary>
    Public Property CompanyStatus As Integer?
        Get
            Return m_intCompanyStatus
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intCompanyStatus, value) Then
                m_intCompanyStatus = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyStatus")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date equality looks only at ticks and ignores Kind. A Local and a Utc value with the same
    ''' ticks count as the same value, and no change is raised. Both commands send the field as
    ''' SqlDbType.DateTime, which the server stores to about a three-hundredth of a second. A value
    ''' that is saved and then loaded again can differ from the original in its last milliseconds.
    ''' </summary>
    Public Property CompanyEditDate As Date?
        Get
            Return m_dCompanyEditDate
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dCompanyEditDate, value) Then
                m_dCompanyEditDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEditDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal equality ignores scale. Setting 1.50 over a stored 1.5 is therefore no change and
    ''' raises nothing. The Decimal parameter has no precision or scale of its own, so SqlClient
    ''' derives them from the value, and the column's scale decides what is actually kept. Until the
    ''' row is read again, the object can hold more decimal places than the database stores.
    ''' </summary>
    Public Property CompanyRebate As Decimal?
        Get
            Return m_decCompanyRebate
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decCompanyRebate, value) Then
                m_decCompanyRebate = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyRebate")
            End If
        End Set
    End Property

    Public Property GroupID As Integer?
        Get
            Return m_intGroupID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intGroupID, value) Then
                m_intGroupID = value
                m_blnIsDirty = True
                RaisePropertyChanged("GroupID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held and sent as text, as NVarChar, with no numeric parsing in this class. "30" and " 30"
    ''' are therefore different values, and both are stored exactly as given.
    ''' </summary>
    Public Property CompanyCreditDays As String
        Get
            Return m_strCompanyCreditDays
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyCreditDays, value) Then
                m_strCompanyCreditDays = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCreditDays")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A three-state flag: Nothing, True or False. Unlike CompanyInactive, a NULL column is read
    ''' back as Nothing and saved again as NULL. Setting False on a record that holds Nothing counts
    ''' as a change.
    ''' </summary>
    Public Property CompanyRequiresOrderNo As Boolean?
        Get
            Return m_blnCompanyRequiresOrderNo
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnCompanyRequiresOrderNo, value) Then
                m_blnCompanyRequiresOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyRequiresOrderNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter checks the text's format in no way. Whatever string is set is what the UPDATE or
    ''' INSERT sends.
    ''' </summary>
    Public Property CompanyEmailAddress As String
        Get
            Return m_strCompanyEmailAddress
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyEmailAddress, value) Then
                m_strCompanyEmailAddress = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEmailAddress")
            End If
        End Set
    End Property

    Public Property CompanyFax As String
        Get
            Return m_strCompanyFax
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyFax, value) Then
                m_strCompanyFax = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyFax")
            End If
        End Set
    End Property

    Public Property CompanyTel As String
        Get
            Return m_strCompanyTel
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyTel, value) Then
                m_strCompanyTel = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTel")
            End If
        End Set
    End Property

    Public Property CompanyCustomText1 As String
        Get
            Return m_strCompanyCustomText1
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyCustomText1, value) Then
                m_strCompanyCustomText1 = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText1")
            End If
        End Set
    End Property

    Public Property CompanyCustomText2 As String
        Get
            Return m_strCompanyCustomText2
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyCustomText2, value) Then
                m_strCompanyCustomText2 = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText2")
            End If
        End Set
    End Property

    Public Property CompanyCustomText3 As String
        Get
            Return m_strCompanyCustomText3
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyCustomText3, value) Then
                m_strCompanyCustomText3 = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText3")
            End If
        End Set
    End Property

    Public Property CompanyCustomText4 As String
        Get
            Return m_strCompanyCustomText4
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyCustomText4, value) Then
                m_strCompanyCustomText4 = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText4")
            End If
        End Set
    End Property

    Public Property CompanyCustomText5 As String
        Get
            Return m_strCompanyCustomText5
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyCustomText5, value) Then
                m_strCompanyCustomText5 = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText5")
            End If
        End Set
    End Property

    Public Property CompanyStandingOrderNoDate As Date?
        Get
            Return m_dCompanyStandingOrderNoDate
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dCompanyStandingOrderNoDate, value) Then
                m_dCompanyStandingOrderNoDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyStandingOrderNoDate")
            End If
        End Set
    End Property

    Public Property CompanyStandingOrderNo As String
        Get
            Return m_strCompanyStandingOrderNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyStandingOrderNo, value) Then
                m_strCompanyStandingOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyStandingOrderNo")
            End If
        End Set
    End Property

    Public Property CompanyNote As String
        Get
            Return m_strCompanyNote
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyNote, value) Then
                m_strCompanyNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyNote")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Integer? value, including negative numbers. This class applies no lower bound,
    ''' so any limit has to come from the database or from the callers.
    ''' </summary>
    Public Property HooksOnLoan As Integer?
        Get
            Return m_intHooksOnLoan
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intHooksOnLoan, value) Then
                m_intHooksOnLoan = value
                m_blnIsDirty = True
                RaisePropertyChanged("HooksOnLoan")
            End If
        End Set
    End Property

    Public Property CompanyReferenceCode As String
        Get
            Return m_strCompanyReferenceCode
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyReferenceCode, value) Then
                m_strCompanyReferenceCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyReferenceCode")
            End If
        End Set
    End Property

    Public Property CompanyDiscount As Decimal?
        Get
            Return m_decCompanyDiscount
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decCompanyDiscount, value) Then
                m_decCompanyDiscount = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyDiscount")
            End If
        End Set
    End Property

    Public Property CompanyOrderNote As String
        Get
            Return m_strCompanyOrderNote
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyOrderNote, value) Then
                m_strCompanyOrderNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyOrderNote")
            End If
        End Set
    End Property

    Public Property CompanySalesNote As String
        Get
            Return m_strCompanySalesNote
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanySalesNote, value) Then
                m_strCompanySalesNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanySalesNote")
            End If
        End Set
    End Property

    Public Property CompanyEntity As String
        Get
            Return m_strCompanyEntity
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyEntity, value) Then
                m_strCompanyEntity = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEntity")
            End If
        End Set
    End Property

    Public Property CompanyContact As String
        Get
            Return m_strCompanyContact
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyContact, value) Then
                m_strCompanyContact = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyContact")
            End If
        End Set
    End Property

    Public Property CompanyIsSynch As Boolean?
        Get
            Return m_blnCompanyIsSynch
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnCompanyIsSynch, value) Then
                m_blnCompanyIsSynch = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyIsSynch")
            End If
        End Set
    End Property

    Public Property CompanyIsEnableCarton As Boolean?
        Get
            Return m_blnCompanyIsEnableCarton
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnCompanyIsEnableCarton, value) Then
                m_blnCompanyIsEnableCarton = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyIsEnableCarton")
            End If
        End Set
    End Property

    Public Property ExcludeExport As Boolean?
        Get
            Return m_blnExcludeExport
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnExcludeExport, value) Then
                m_blnExcludeExport = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExcludeExport")
            End If
        End Set
    End Property

    Public Property CompanyNotifyBackOrder As Boolean?
        Get
            Return m_blnCompanyNotifyBackOrder
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnCompanyNotifyBackOrder, value) Then
                m_blnCompanyNotifyBackOrder = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyNotifyBackOrder")
            End If
        End Set
    End Property

    Public Property CompanyReqCtnPacking As Boolean?
        Get
            Return m_blnCompanyReqCtnPacking
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnCompanyReqCtnPacking, value) Then
                m_blnCompanyReqCtnPacking = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyReqCtnPacking")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Save neither sets nor refreshes this value; the command writes whatever the field holds. A
    ''' caller that wants the column to show the time of the save must set this property before it
    ''' calls Save, which also marks the record dirty.
    ''' </summary>
    Public Property CompanyModified As Date?
        Get
            Return m_dCompanyModified
        End Get
        Set(value As Date?)
            If Not Object.Equals(m_dCompanyModified, value) Then
                m_dCompanyModified = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyModified")
            End If
        End Set
    End Property

    Public Property CompanyEmailOnExport As Boolean?
        Get
            Return m_blnCompanyEmailOnExport
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnCompanyEmailOnExport, value) Then
                m_blnCompanyEmailOnExport = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEmailOnExport")
            End If
        End Set
    End Property

    Public Property CompanyMargin As Decimal?
        Get
            Return m_decCompanyMargin
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decCompanyMargin, value) Then
                m_decCompanyMargin = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyMargin")
            End If
        End Set
    End Property

    Public Property CompanyExoAccNo As String
        Get
            Return m_strCompanyExoAccNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyExoAccNo, value) Then
                m_strCompanyExoAccNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyExoAccNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and sent like every other text column, as NVarChar, with Nothing mapped to NULL. The
    ''' class handles it no differently from the other strings.
    ''' </summary>
    Public Property CompanyConsumerKey As String
        Get
            Return m_strCompanyConsumerKey
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyConsumerKey, value) Then
                m_strCompanyConsumerKey = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyConsumerKey")
            End If
        End Set
    End Property

    Public Property CompanyConsumerSecret As String
        Get
            Return m_strCompanyConsumerSecret
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyConsumerSecret, value) Then
                m_strCompanyConsumerSecret = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyConsumerSecret")
            End If
        End Set
    End Property

    Public Property CompanyABN As String
        Get
            Return m_strCompanyABN
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyABN, value) Then
                m_strCompanyABN = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyABN")
            End If
        End Set
    End Property

    Public Property CompanyEnableBatchLot As Boolean?
        Get
            Return m_blnCompanyEnableBatchLot
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnCompanyEnableBatchLot, value) Then
                m_blnCompanyEnableBatchLot = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEnableBatchLot")
            End If
        End Set
    End Property

    Public Property FreightCompanyID As Integer?
        Get
            Return m_intFreightCompanyID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intFreightCompanyID, value) Then
                m_intFreightCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("FreightCompanyID")
            End If
        End Set
    End Property

    Public Property SiteID As Integer?
        Get
            Return m_intSiteID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intSiteID, value) Then
                m_intSiteID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SiteID")
            End If
        End Set
    End Property

    Public Property VendorNo As String
        Get
            Return m_strVendorNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strVendorNo, value) Then
                m_strVendorNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("VendorNo")
            End If
        End Set
    End Property

    Public Property VendorName As String
        Get
            Return m_strVendorName
        End Get
        Set(value As String)
            If Not Object.Equals(m_strVendorName, value) Then
                m_strVendorName = value
                m_blnIsDirty = True
                RaisePropertyChanged("VendorName")
            End If
        End Set
    End Property

    Public Property SalesForceAccountSFID As String
        Get
            Return m_strSalesForceAccountSFID
        End Get
        Set(value As String)
            If Not Object.Equals(m_strSalesForceAccountSFID, value) Then
                m_strSalesForceAccountSFID = value
                m_blnIsDirty = True
                RaisePropertyChanged("SalesForceAccountSFID")
            End If
        End Set
    End Property

    Public Property SaleManager As String
        Get
            Return m_strSaleManager
        End Get
        Set(value As String)
            If Not Object.Equals(m_strSaleManager, value) Then
                m_strSaleManager = value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleManager")
            End If
        End Set
    End Property

    Public Property ExcludeEmailInvoice As Boolean?
        Get
            Return m_blnExcludeEmailInvoice
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnExcludeEmailInvoice, value) Then
                m_blnExcludeEmailInvoice = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExcludeEmailInvoice")
            End If
        End Set
    End Property

    Public Property CompanyCurrencyCode As String
        Get
            Return m_strCompanyCurrencyCode
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyCurrencyCode, value) Then
                m_strCompanyCurrencyCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCurrencyCode")
            End If
        End Set
    End Property

    Public Property IsDistributionCentre As Boolean?
        Get
            Return m_blnIsDistributionCentre
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnIsDistributionCentre, value) Then
                m_blnIsDistributionCentre = value
                m_blnIsDirty = True
                RaisePropertyChanged("IsDistributionCentre")
            End If
        End Set
    End Property

    Public Property PaymentTermID As Integer?
        Get
            Return m_intPaymentTermID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intPaymentTermID, value) Then
                m_intPaymentTermID = value
                m_blnIsDirty = True
                RaisePropertyChanged("PaymentTermID")
            End If
        End Set
    End Property

    Public Property IncotermID As Integer?
        Get
            Return m_intIncotermID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intIncotermID, value) Then
                m_intIncotermID = value
                m_blnIsDirty = True
                RaisePropertyChanged("IncotermID")
            End If
        End Set
    End Property

    Public Property MinDeliveryDays As Integer?
        Get
            Return m_intMinDeliveryDays
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intMinDeliveryDays, value) Then
                m_intMinDeliveryDays = value
                m_blnIsDirty = True
                RaisePropertyChanged("MinDeliveryDays")
            End If
        End Set
    End Property

    Public Property CompanyExcludeReport As Boolean?
        Get
            Return m_blnCompanyExcludeReport
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnCompanyExcludeReport, value) Then
                m_blnCompanyExcludeReport = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyExcludeReport")
            End If
        End Set
    End Property

    Public Property CompanyDeliveryNote As String
        Get
            Return m_strCompanyDeliveryNote
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyDeliveryNote, value) Then
                m_strCompanyDeliveryNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyDeliveryNote")
            End If
        End Set
    End Property

    Public Property CompanyShopKey As String
        Get
            Return m_strCompanyShopKey
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyShopKey, value) Then
                m_strCompanyShopKey = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyShopKey")
            End If
        End Set
    End Property

    Public Property CompanyOpeningTime As String
        Get
            Return m_strCompanyOpeningTime
        End Get
        Set(value As String)
            If Not Object.Equals(m_strCompanyOpeningTime, value) Then
                m_strCompanyOpeningTime = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyOpeningTime")
            End If
        End Set
    End Property

    Public Property IntegrationSystemCompanyID As String
        Get
            Return m_strIntegrationSystemCompanyID
        End Get
        Set(value As String)
            If Not Object.Equals(m_strIntegrationSystemCompanyID, value) Then
                m_strIntegrationSystemCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("IntegrationSystemCompanyID")
            End If
        End Set
    End Property

    Public Property IntegrationSystemCompanySource As String
        Get
            Return m_strIntegrationSystemCompanySource
        End Get
        Set(value As String)
            If Not Object.Equals(m_strIntegrationSystemCompanySource, value) Then
                m_strIntegrationSystemCompanySource = value
                m_blnIsDirty = True
                RaisePropertyChanged("IntegrationSystemCompanySource")
            End If
        End Set
    End Property

    ''' <summary>
    ''' For a record that is not new, this decides whether Save sends an UPDATE. A new record is
    ''' inserted whatever this returns. It turns False after a successful Save. A record built from
    ''' a reader reports False until a setter other than CompanyID's changes a value.
    ''' </summary>
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return m_blnIsDirty
        End Get
    End Property

#End Region

#Region " Class Events "

    ''' <summary>
    ''' Raised through RaisePropertyChanged with the property's own name. For example, setting
    ''' CompanyFax from "1" to "2" raises it once with "CompanyFax", and setting it to "2" again
    ''' raises nothing. The event is not raised when the reader constructor fills the fields.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' A record built this way is new, so its first Save runs an INSERT. All fields start at their
    ''' defaults: Nothing for strings and nullables, 0 for the key and the pricing level, and False
    ''' for CompanyInactive. Saving such an object without setting anything still inserts a row with
    ''' those defaults and then reads back the key the database produced.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Copies the reader's current row, so the caller must already have called Read or ReadAsync.
    ''' oOrdinals gives the position of each column. A column missing from the reader has position
    ''' -1, and its field keeps its default. The fields are written directly, so no events fire,
    ''' IsDirty stays False, and m_blnIsNew stays False, which makes Save update this row.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        ' The key is converted with CInt and has no DBNull check. If the selected key column holds
        ' NULL, CInt on DBNull throws InvalidCastException and the record is not built.
        If oOrdinals.FieldCompanyID > -1 Then m_intCompanyID = CInt(drReader(oOrdinals.FieldCompanyID))
        If oOrdinals.FieldCompanyCode > -1 Then m_strCompanyCode = If(drReader.IsDBNull(oOrdinals.FieldCompanyCode), Nothing, CStr(drReader(oOrdinals.FieldCompanyCode)))
        If oOrdinals.FieldCompanyName > -1 Then m_strCompanyName = If(drReader.IsDBNull(oOrdinals.FieldCompanyName), Nothing, CStr(drReader(oOrdinals.FieldCompanyName)))
        If oOrdinals.FieldCompanyAddress > -1 Then m_strCompanyAddress = If(drReader.IsDBNull(oOrdinals.FieldCompanyAddress), Nothing, CStr(drReader(oOrdinals.FieldCompanyAddress)))
        If oOrdinals.FieldCompanyPostalAddress > -1 Then m_strCompanyPostalAddress = If(drReader.IsDBNull(oOrdinals.FieldCompanyPostalAddress), Nothing, CStr(drReader(oOrdinals.FieldCompanyPostalAddress)))
        If oOrdinals.FieldCompanyPostcode > -1 Then m_strCompanyPostcode = If(drReader.IsDBNull(oOrdinals.FieldCompanyPostcode), Nothing, CStr(drReader(oOrdinals.FieldCompanyPostcode)))
        ' New Integer?() is needed instead of Nothing. In If(condition, Nothing, CInt(x)), Nothing
        ' would take the type Integer and become 0, so a NULL SuburbID would load as 0. With New
        ' Integer?(), the result type is Integer?, and NULL loads as an empty value.
        If oOrdinals.FieldSuburbID > -1 Then m_intSuburbID = If(drReader.IsDBNull(oOrdinals.FieldSuburbID), New Integer?(), CInt(drReader(oOrdinals.FieldSuburbID)))
        If oOrdinals.FieldStateID > -1 Then m_intStateID = If(drReader.IsDBNull(oOrdinals.FieldStateID), New Integer?(), CInt(drReader(oOrdinals.FieldStateID)))
        ' DirectCast only unboxes, and it does not convert. It works because a uniqueidentifier
        ' column arrives as a boxed Guid, which then widens to Guid? on assignment.
        If oOrdinals.FieldCountryID > -1 Then m_gCountryID = If(drReader.IsDBNull(oOrdinals.FieldCountryID), New Guid?(), DirectCast(drReader(oOrdinals.FieldCountryID), Guid))
        ' A NULL is read as False here, and not as an empty value, because the field cannot hold
        ' one. The same record therefore looks active whether the column is 0 or NULL.
        If oOrdinals.FieldCompanyInactive > -1 Then m_blnCompanyInactive = If(drReader.IsDBNull(oOrdinals.FieldCompanyInactive), False, CBool(drReader(oOrdinals.FieldCompanyInactive)))
        ' 0S is a Short literal. It keeps both branches of If the same type, so no conversion from
        ' Integer is needed.
        If oOrdinals.FieldCompanyPricingLevel > -1 Then m_shtCompanyPricingLevel = If(drReader.IsDBNull(oOrdinals.FieldCompanyPricingLevel), 0S, CShort(drReader(oOrdinals.FieldCompanyPricingLevel)))
        If oOrdinals.FieldCompanyWebsite > -1 Then m_strCompanyWebsite = If(drReader.IsDBNull(oOrdinals.FieldCompanyWebsite), Nothing, CStr(drReader(oOrdinals.FieldCompanyWebsite)))
        If oOrdinals.FieldCompanyTruckRunNo > -1 Then m_intCompanyTruckRunNo = If(drReader.IsDBNull(oOrdinals.FieldCompanyTruckRunNo), New Integer?(), CInt(drReader(oOrdinals.FieldCompanyTruckRunNo)))
        If oOrdinals.FieldCompanyDeliveryPriority > -1 Then m_intCompanyDeliveryPriority = If(drReader.IsDBNull(oOrdinals.FieldCompanyDeliveryPriority), New Integer?(), CInt(drReader(oOrdinals.FieldCompanyDeliveryPriority)))
        If oOrdinals.FieldCompanyTerminalNo > -1 Then m_intCompanyTerminalNo = If(drReader.IsDBNull(oOrdinals.FieldCompanyTerminalNo), New Integer?(), CInt(drReader(oOrdinals.FieldCompanyTerminalNo)))
        If oOrdinals.FieldCompanyTypeID > -1 Then m_intCompanyTypeID = If(drReader.IsDBNull(oOrdinals.FieldCompanyTypeID), New Integer?(), CInt(drReader(oOrdinals.FieldCompanyTypeID)))
        If oOrdinals.FieldCompanyStatus > -1 Then m_intCompanyStatus = If(drReader.IsDBNull(oOrdinals.FieldCompanyStatus), New Integer?(), CInt(drReader(oOrdinals.FieldCompanyStatus)))
        ' CDate receives the boxed DateTime that a datetime column gives. The result then widens
        ' to Date? for the nullable field.
        If oOrdinals.FieldCompanyEditDate > -1 Then m_dCompanyEditDate = If(drReader.IsDBNull(oOrdinals.FieldCompanyEditDate), New Date?(), CDate(drReader(oOrdinals.FieldCompanyEditDate)))
        ' CDec takes the column's decimal value, and the value keeps the scale the database
        ' returned. 1.50 from a scale-2 column loads as 1.50, which Object.Equals still treats as
        ' equal to 1.5.
        If oOrdinals.FieldCompanyRebate > -1 Then m_decCompanyRebate = If(drReader.IsDBNull(oOrdinals.FieldCompanyRebate), New Decimal?(), CDec(drReader(oOrdinals.FieldCompanyRebate)))
        If oOrdinals.FieldGroupID > -1 Then m_intGroupID = If(drReader.IsDBNull(oOrdinals.FieldGroupID), New Integer?(), CInt(drReader(oOrdinals.FieldGroupID)))
        If oOrdinals.FieldCompanyCreditDays > -1 Then m_strCompanyCreditDays = If(drReader.IsDBNull(oOrdinals.FieldCompanyCreditDays), Nothing, CStr(drReader(oOrdinals.FieldCompanyCreditDays)))
        ' CBool reads a bit column as a Boolean, and the If keeps NULL apart as an empty Boolean?.
        ' The same three-state rule holds for every Boolean? field below.
        If oOrdinals.FieldCompanyRequiresOrderNo > -1 Then m_blnCompanyRequiresOrderNo = If(drReader.IsDBNull(oOrdinals.FieldCompanyRequiresOrderNo), New Boolean?(), CBool(drReader(oOrdinals.FieldCompanyRequiresOrderNo)))
        If oOrdinals.FieldCompanyEmailAddress > -1 Then m_strCompanyEmailAddress = If(drReader.IsDBNull(oOrdinals.FieldCompanyEmailAddress), Nothing, CStr(drReader(oOrdinals.FieldCompanyEmailAddress)))
        If oOrdinals.FieldCompanyFax > -1 Then m_strCompanyFax = If(drReader.IsDBNull(oOrdinals.FieldCompanyFax), Nothing, CStr(drReader(oOrdinals.FieldCompanyFax)))
        If oOrdinals.FieldCompanyTel > -1 Then m_strCompanyTel = If(drReader.IsDBNull(oOrdinals.FieldCompanyTel), Nothing, CStr(drReader(oOrdinals.FieldCompanyTel)))
        If oOrdinals.FieldCompanyCustomText1 > -1 Then m_strCompanyCustomText1 = If(drReader.IsDBNull(oOrdinals.FieldCompanyCustomText1), Nothing, CStr(drReader(oOrdinals.FieldCompanyCustomText1)))
        If oOrdinals.FieldCompanyCustomText2 > -1 Then m_strCompanyCustomText2 = If(drReader.IsDBNull(oOrdinals.FieldCompanyCustomText2), Nothing, CStr(drReader(oOrdinals.FieldCompanyCustomText2)))
        If oOrdinals.FieldCompanyCustomText3 > -1 Then m_strCompanyCustomText3 = If(drReader.IsDBNull(oOrdinals.FieldCompanyCustomText3), Nothing, CStr(drReader(oOrdinals.FieldCompanyCustomText3)))
        If oOrdinals.FieldCompanyCustomText4 > -1 Then m_strCompanyCustomText4 = If(drReader.IsDBNull(oOrdinals.FieldCompanyCustomText4), Nothing, CStr(drReader(oOrdinals.FieldCompanyCustomText4)))
        If oOrdinals.FieldCompanyCustomText5 > -1 Then m_strCompanyCustomText5 = If(drReader.IsDBNull(oOrdinals.FieldCompanyCustomText5), Nothing, CStr(drReader(oOrdinals.FieldCompanyCustomText5)))
        If oOrdinals.FieldCompanyStandingOrderNoDate > -1 Then m_dCompanyStandingOrderNoDate = If(drReader.IsDBNull(oOrdinals.FieldCompanyStandingOrderNoDate), New Date?(), CDate(drReader(oOrdinals.FieldCompanyStandingOrderNoDate)))
        If oOrdinals.FieldCompanyStandingOrderNo > -1 Then m_strCompanyStandingOrderNo = If(drReader.IsDBNull(oOrdinals.FieldCompanyStandingOrderNo), Nothing, CStr(drReader(oOrdinals.FieldCompanyStandingOrderNo)))
        If oOrdinals.FieldCompanyNote > -1 Then m_strCompanyNote = If(drReader.IsDBNull(oOrdinals.FieldCompanyNote), Nothing, CStr(drReader(oOrdinals.FieldCompanyNote)))
        If oOrdinals.FieldHooksOnLoan > -1 Then m_intHooksOnLoan = If(drReader.IsDBNull(oOrdinals.FieldHooksOnLoan), New Integer?(), CInt(drReader(oOrdinals.FieldHooksOnLoan)))
        If oOrdinals.FieldCompanyReferenceCode > -1 Then m_strCompanyReferenceCode = If(drReader.IsDBNull(oOrdinals.FieldCompanyReferenceCode), Nothing, CStr(drReader(oOrdinals.FieldCompanyReferenceCode)))
        If oOrdinals.FieldCompanyDiscount > -1 Then m_decCompanyDiscount = If(drReader.IsDBNull(oOrdinals.FieldCompanyDiscount), New Decimal?(), CDec(drReader(oOrdinals.FieldCompanyDiscount)))
        If oOrdinals.FieldCompanyOrderNote > -1 Then m_strCompanyOrderNote = If(drReader.IsDBNull(oOrdinals.FieldCompanyOrderNote), Nothing, CStr(drReader(oOrdinals.FieldCompanyOrderNote)))
        If oOrdinals.FieldCompanySalesNote > -1 Then m_strCompanySalesNote = If(drReader.IsDBNull(oOrdinals.FieldCompanySalesNote), Nothing, CStr(drReader(oOrdinals.FieldCompanySalesNote)))
        If oOrdinals.FieldCompanyEntity > -1 Then m_strCompanyEntity = If(drReader.IsDBNull(oOrdinals.FieldCompanyEntity), Nothing, CStr(drReader(oOrdinals.FieldCompanyEntity)))
        If oOrdinals.FieldCompanyContact > -1 Then m_strCompanyContact = If(drReader.IsDBNull(oOrdinals.FieldCompanyContact), Nothing, CStr(drReader(oOrdinals.FieldCompanyContact)))
        If oOrdinals.FieldCompanyIsSynch > -1 Then m_blnCompanyIsSynch = If(drReader.IsDBNull(oOrdinals.FieldCompanyIsSynch), New Boolean?(), CBool(drReader(oOrdinals.FieldCompanyIsSynch)))
        If oOrdinals.FieldCompanyIsEnableCarton > -1 Then m_blnCompanyIsEnableCarton = If(drReader.IsDBNull(oOrdinals.FieldCompanyIsEnableCarton), New Boolean?(), CBool(drReader(oOrdinals.FieldCompanyIsEnableCarton)))
        If oOrdinals.FieldExcludeExport > -1 Then m_blnExcludeExport = If(drReader.IsDBNull(oOrdinals.FieldExcludeExport), New Boolean?(), CBool(drReader(oOrdinals.FieldExcludeExport)))
        If oOrdinals.FieldCompanyNotifyBackOrder > -1 Then m_blnCompanyNotifyBackOrder = If(drReader.IsDBNull(oOrdinals.FieldCompanyNotifyBackOrder), New Boolean?(), CBool(drReader(oOrdinals.FieldCompanyNotifyBackOrder)))
        If oOrdinals.FieldCompanyReqCtnPacking > -1 Then m_blnCompanyReqCtnPacking = If(drReader.IsDBNull(oOrdinals.FieldCompanyReqCtnPacking), New Boolean?(), CBool(drReader(oOrdinals.FieldCompanyReqCtnPacking)))
        If oOrdinals.FieldCompanyModified > -1 Then m_dCompanyModified = If(drReader.IsDBNull(oOrdinals.FieldCompanyModified), New Date?(), CDate(drReader(oOrdinals.FieldCompanyModified)))
        If oOrdinals.FieldCompanyEmailOnExport > -1 Then m_blnCompanyEmailOnExport = If(drReader.IsDBNull(oOrdinals.FieldCompanyEmailOnExport), New Boolean?(), CBool(drReader(oOrdinals.FieldCompanyEmailOnExport)))
        If oOrdinals.FieldCompanyMargin > -1 Then m_decCompanyMargin = If(drReader.IsDBNull(oOrdinals.FieldCompanyMargin), New Decimal?(), CDec(drReader(oOrdinals.FieldCompanyMargin)))
        If oOrdinals.FieldCompanyExoAccNo > -1 Then m_strCompanyExoAccNo = If(drReader.IsDBNull(oOrdinals.FieldCompanyExoAccNo), Nothing, CStr(drReader(oOrdinals.FieldCompanyExoAccNo)))
        If oOrdinals.FieldCompanyConsumerKey > -1 Then m_strCompanyConsumerKey = If(drReader.IsDBNull(oOrdinals.FieldCompanyConsumerKey), Nothing, CStr(drReader(oOrdinals.FieldCompanyConsumerKey)))
        If oOrdinals.FieldCompanyConsumerSecret > -1 Then m_strCompanyConsumerSecret = If(drReader.IsDBNull(oOrdinals.FieldCompanyConsumerSecret), Nothing, CStr(drReader(oOrdinals.FieldCompanyConsumerSecret)))
        If oOrdinals.FieldCompanyABN > -1 Then m_strCompanyABN = If(drReader.IsDBNull(oOrdinals.FieldCompanyABN), Nothing, CStr(drReader(oOrdinals.FieldCompanyABN)))
        If oOrdinals.FieldCompanyEnableBatchLot > -1 Then m_blnCompanyEnableBatchLot = If(drReader.IsDBNull(oOrdinals.FieldCompanyEnableBatchLot), New Boolean?(), CBool(drReader(oOrdinals.FieldCompanyEnableBatchLot)))
        If oOrdinals.FieldFreightCompanyID > -1 Then m_intFreightCompanyID = If(drReader.IsDBNull(oOrdinals.FieldFreightCompanyID), New Integer?(), CInt(drReader(oOrdinals.FieldFreightCompanyID)))
        If oOrdinals.FieldSiteID > -1 Then m_intSiteID = If(drReader.IsDBNull(oOrdinals.FieldSiteID), New Integer?(), CInt(drReader(oOrdinals.FieldSiteID)))
        If oOrdinals.FieldVendorNo > -1 Then m_strVendorNo = If(drReader.IsDBNull(oOrdinals.FieldVendorNo), Nothing, CStr(drReader(oOrdinals.FieldVendorNo)))
        If oOrdinals.FieldVendorName > -1 Then m_strVendorName = If(drReader.IsDBNull(oOrdinals.FieldVendorName), Nothing, CStr(drReader(oOrdinals.FieldVendorName)))
        If oOrdinals.FieldSalesForceAccountSFID > -1 Then m_strSalesForceAccountSFID = If(drReader.IsDBNull(oOrdinals.FieldSalesForceAccountSFID), Nothing, CStr(drReader(oOrdinals.FieldSalesForceAccountSFID)))
        If oOrdinals.FieldSaleManager > -1 Then m_strSaleManager = If(drReader.IsDBNull(oOrdinals.FieldSaleManager), Nothing, CStr(drReader(oOrdinals.FieldSaleManager)))
        If oOrdinals.FieldExcludeEmailInvoice > -1 Then m_blnExcludeEmailInvoice = If(drReader.IsDBNull(oOrdinals.FieldExcludeEmailInvoice), New Boolean?(), CBool(drReader(oOrdinals.FieldExcludeEmailInvoice)))
        If oOrdinals.FieldCompanyCurrencyCode > -1 Then m_strCompanyCurrencyCode = If(drReader.IsDBNull(oOrdinals.FieldCompanyCurrencyCode), Nothing, CStr(drReader(oOrdinals.FieldCompanyCurrencyCode)))
        If oOrdinals.FieldIsDistributionCentre > -1 Then m_blnIsDistributionCentre = If(drReader.IsDBNull(oOrdinals.FieldIsDistributionCentre), New Boolean?(), CBool(drReader(oOrdinals.FieldIsDistributionCentre)))
        If oOrdinals.FieldPaymentTermID > -1 Then m_intPaymentTermID = If(drReader.IsDBNull(oOrdinals.FieldPaymentTermID), New Integer?(), CInt(drReader(oOrdinals.FieldPaymentTermID)))
        If oOrdinals.FieldIncotermID > -1 Then m_intIncotermID = If(drReader.IsDBNull(oOrdinals.FieldIncotermID), New Integer?(), CInt(drReader(oOrdinals.FieldIncotermID)))
        If oOrdinals.FieldMinDeliveryDays > -1 Then m_intMinDeliveryDays = If(drReader.IsDBNull(oOrdinals.FieldMinDeliveryDays), New Integer?(), CInt(drReader(oOrdinals.FieldMinDeliveryDays)))
        If oOrdinals.FieldCompanyExcludeReport > -1 Then m_blnCompanyExcludeReport = If(drReader.IsDBNull(oOrdinals.FieldCompanyExcludeReport), New Boolean?(), CBool(drReader(oOrdinals.FieldCompanyExcludeReport)))
        If oOrdinals.FieldCompanyDeliveryNote > -1 Then m_strCompanyDeliveryNote = If(drReader.IsDBNull(oOrdinals.FieldCompanyDeliveryNote), Nothing, CStr(drReader(oOrdinals.FieldCompanyDeliveryNote)))
        If oOrdinals.FieldCompanyShopKey > -1 Then m_strCompanyShopKey = If(drReader.IsDBNull(oOrdinals.FieldCompanyShopKey), Nothing, CStr(drReader(oOrdinals.FieldCompanyShopKey)))
        If oOrdinals.FieldCompanyOpeningTime > -1 Then m_strCompanyOpeningTime = If(drReader.IsDBNull(oOrdinals.FieldCompanyOpeningTime), Nothing, CStr(drReader(oOrdinals.FieldCompanyOpeningTime)))
        If oOrdinals.FieldIntegrationSystemCompanyID > -1 Then m_strIntegrationSystemCompanyID = If(drReader.IsDBNull(oOrdinals.FieldIntegrationSystemCompanyID), Nothing, CStr(drReader(oOrdinals.FieldIntegrationSystemCompanyID)))
        If oOrdinals.FieldIntegrationSystemCompanySource > -1 Then m_strIntegrationSystemCompanySource = If(drReader.IsDBNull(oOrdinals.FieldIntegrationSystemCompanySource), Nothing, CStr(drReader(oOrdinals.FieldIntegrationSystemCompanySource)))
    End Sub

    ''' <summary>
    ''' Protected, so that a derived type can also raise notifications, for example for a value it
    ''' computes from these properties.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        ' The two-argument If returns the string when it is not Nothing, and DBNull.Value
        ' otherwise. DirectCast to Object gives both operands a common type. An empty string is
        ' not Nothing, so it is sent as "" and not as NULL.
        scCommand.Parameters(0).Value = If(m_strCompanyCode, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(1).Value = If(m_strCompanyName, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(2).Value = If(m_strCompanyAddress, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(3).Value = If(m_strCompanyPostalAddress, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(4).Value = If(m_strCompanyPostcode, DirectCast(DBNull.Value, Object))
        ' With an Integer? as the first operand, If returns the boxed integer when a value is
        ' present, and DBNull.Value when it is empty. For example, SuburbID 12 is sent as 12, and
        ' Nothing is sent as NULL.
        scCommand.Parameters(5).Value = If(m_intSuburbID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(6).Value = If(m_intStateID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(7).Value = If(m_gCountryID, DirectCast(DBNull.Value, Object))
        ' This field and the next one cannot be empty, so they are assigned directly with no
        ' DBNull path. CompanyInactive False goes as bit 0, and pricing level 0 goes as SmallInt
        ' 0.
        scCommand.Parameters(8).Value = m_blnCompanyInactive
        scCommand.Parameters(9).Value = m_shtCompanyPricingLevel
        scCommand.Parameters(10).Value = If(m_strCompanyWebsite, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(11).Value = If(m_intCompanyTruckRunNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(12).Value = If(m_intCompanyDeliveryPriority, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(13).Value = If(m_intCompanyTerminalNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(14).Value = If(m_intCompanyTypeID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(15).Value = If(m_intCompanyStatus, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(16).Value = If(m_dCompanyEditDate, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(17).Value = If(m_decCompanyRebate, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(18).Value = If(m_intGroupID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(19).Value = If(m_strCompanyCreditDays, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(20).Value = If(m_blnCompanyRequiresOrderNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(21).Value = If(m_strCompanyEmailAddress, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(22).Value = If(m_strCompanyFax, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(23).Value = If(m_strCompanyTel, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(24).Value = If(m_strCompanyCustomText1, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(25).Value = If(m_strCompanyCustomText2, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(26).Value = If(m_strCompanyCustomText3, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(27).Value = If(m_strCompanyCustomText4, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(28).Value = If(m_strCompanyCustomText5, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(29).Value = If(m_dCompanyStandingOrderNoDate, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(30).Value = If(m_strCompanyStandingOrderNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(31).Value = If(m_strCompanyNote, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(32).Value = If(m_intHooksOnLoan, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(33).Value = If(m_strCompanyReferenceCode, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(34).Value = If(m_decCompanyDiscount, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(35).Value = If(m_strCompanyOrderNote, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(36).Value = If(m_strCompanySalesNote, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(37).Value = If(m_strCompanyEntity, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(38).Value = If(m_strCompanyContact, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(39).Value = If(m_blnCompanyIsSynch, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(40).Value = If(m_blnCompanyIsEnableCarton, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(41).Value = If(m_blnExcludeExport, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(42).Value = If(m_blnCompanyNotifyBackOrder, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(43).Value = If(m_blnCompanyReqCtnPacking, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(44).Value = If(m_dCompanyModified, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(45).Value = If(m_blnCompanyEmailOnExport, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(46).Value = If(m_decCompanyMargin, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(47).Value = If(m_strCompanyExoAccNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(48).Value = If(m_strCompanyConsumerKey, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(49).Value = If(m_strCompanyConsumerSecret, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(50).Value = If(m_strCompanyABN, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(51).Value = If(m_blnCompanyEnableBatchLot, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(52).Value = If(m_intFreightCompanyID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(53).Value = If(m_intSiteID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(54).Value = If(m_strVendorNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(55).Value = If(m_strVendorName, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(56).Value = If(m_strSalesForceAccountSFID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(57).Value = If(m_strSaleManager, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(58).Value = If(m_blnExcludeEmailInvoice, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(59).Value = If(m_strCompanyCurrencyCode, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(60).Value = If(m_blnIsDistributionCentre, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(61).Value = If(m_intPaymentTermID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(62).Value = If(m_intIncotermID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(63).Value = If(m_intMinDeliveryDays, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(64).Value = If(m_blnCompanyExcludeReport, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(65).Value = If(m_strCompanyDeliveryNote, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(66).Value = If(m_strCompanyShopKey, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(67).Value = If(m_strCompanyOpeningTime, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(68).Value = If(m_strIntegrationSystemCompanyID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(69).Value = If(m_strIntegrationSystemCompanySource, DirectCast(DBNull.Value, Object))
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        ' The key is sent as the WHERE value. It is whatever the record holds from its load or
        ' from its last insert, including a value set through the CompanyID property.
        scCommand.Parameters(0).Value = m_intCompanyID
        scCommand.Parameters(1).Value = If(m_strCompanyCode, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(2).Value = If(m_strCompanyName, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(3).Value = If(m_strCompanyAddress, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(4).Value = If(m_strCompanyPostalAddress, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(5).Value = If(m_strCompanyPostcode, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(6).Value = If(m_intSuburbID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(7).Value = If(m_intStateID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(8).Value = If(m_gCountryID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(9).Value = m_blnCompanyInactive
        scCommand.Parameters(10).Value = m_shtCompanyPricingLevel
        scCommand.Parameters(11).Value = If(m_strCompanyWebsite, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(12).Value = If(m_intCompanyTruckRunNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(13).Value = If(m_intCompanyDeliveryPriority, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(14).Value = If(m_intCompanyTerminalNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(15).Value = If(m_intCompanyTypeID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(16).Value = If(m_intCompanyStatus, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(17).Value = If(m_dCompanyEditDate, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(18).Value = If(m_decCompanyRebate, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(19).Value = If(m_intGroupID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(20).Value = If(m_strCompanyCreditDays, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(21).Value = If(m_blnCompanyRequiresOrderNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(22).Value = If(m_strCompanyEmailAddress, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(23).Value = If(m_strCompanyFax, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(24).Value = If(m_strCompanyTel, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(25).Value = If(m_strCompanyCustomText1, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(26).Value = If(m_strCompanyCustomText2, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(27).Value = If(m_strCompanyCustomText3, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(28).Value = If(m_strCompanyCustomText4, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(29).Value = If(m_strCompanyCustomText5, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(30).Value = If(m_dCompanyStandingOrderNoDate, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(31).Value = If(m_strCompanyStandingOrderNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(32).Value = If(m_strCompanyNote, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(33).Value = If(m_intHooksOnLoan, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(34).Value = If(m_strCompanyReferenceCode, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(35).Value = If(m_decCompanyDiscount, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(36).Value = If(m_strCompanyOrderNote, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(37).Value = If(m_strCompanySalesNote, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(38).Value = If(m_strCompanyEntity, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(39).Value = If(m_strCompanyContact, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(40).Value = If(m_blnCompanyIsSynch, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(41).Value = If(m_blnCompanyIsEnableCarton, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(42).Value = If(m_blnExcludeExport, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(43).Value = If(m_blnCompanyNotifyBackOrder, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(44).Value = If(m_blnCompanyReqCtnPacking, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(45).Value = If(m_dCompanyModified, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(46).Value = If(m_blnCompanyEmailOnExport, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(47).Value = If(m_decCompanyMargin, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(48).Value = If(m_strCompanyExoAccNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(49).Value = If(m_strCompanyConsumerKey, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(50).Value = If(m_strCompanyConsumerSecret, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(51).Value = If(m_strCompanyABN, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(52).Value = If(m_blnCompanyEnableBatchLot, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(53).Value = If(m_intFreightCompanyID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(54).Value = If(m_intSiteID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(55).Value = If(m_strVendorNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(56).Value = If(m_strVendorName, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(57).Value = If(m_strSalesForceAccountSFID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(58).Value = If(m_strSaleManager, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(59).Value = If(m_blnExcludeEmailInvoice, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(60).Value = If(m_strCompanyCurrencyCode, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(61).Value = If(m_blnIsDistributionCentre, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(62).Value = If(m_intPaymentTermID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(63).Value = If(m_intIncotermID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(64).Value = If(m_intMinDeliveryDays, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(65).Value = If(m_blnCompanyExcludeReport, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(66).Value = If(m_strCompanyDeliveryNote, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(67).Value = If(m_strCompanyShopKey, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(68).Value = If(m_strCompanyOpeningTime, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(69).Value = If(m_strIntegrationSystemCompanyID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(70).Value = If(m_strIntegrationSystemCompanySource, DirectCast(DBNull.Value, Object))
    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' No WHERE and no ORDER BY, so this returns every row in whatever order the server produces.
    ''' An empty table gives an empty list, not Nothing. The connection must already be open,
    ''' because nothing here opens it. The command is disposed when the Using block exits, after the
    ''' awaited load finishes.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompany))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns the single matching record, or Nothing when no row has this key. The ID goes as an
    ''' Int parameter, so no value is pasted into the SQL text.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(intCompanyID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompany)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[CompanyID] = @CompanyID"}, New SqlParameter() {CreateParam("@CompanyID", SqlDbType.Int, intCompanyID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' The comparison follows the column's collation on the server. If several rows share a code,
    ''' LoadFromCommandAsync keeps the first one the server returns. Without an ORDER BY, which row
    ''' that is, is not fixed. No match returns Nothing.
    ''' </summary>
    Public Shared Async Function LoadByCompanyCodeAsync(strCompanyCode As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompany)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[CompanyCode] = @CompanyCode"}, New SqlParameter() {CreateParam("@CompanyCode", SqlDbType.NVarChar, strCompanyCode)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Works like LoadByCompanyCodeAsync, but on the name column. The NVarChar parameter has no
    ''' size set, so SqlClient sizes it from the string passed in.
    ''' </summary>
    Public Shared Async Function LoadByCompanyNameAsync(strCompanyName As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompany)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[CompanyName] = @CompanyName"}, New SqlParameter() {CreateParam("@CompanyName", SqlDbType.NVarChar, strCompanyName)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Synchronous, unlike the other loaders. False is sent as bit 0. Rows whose CompanyInactive is
    ''' NULL do not satisfy "= 0", so they are left out here. Yet the reader constructor would show
    ''' those same rows as active (False) when they are loaded through LoadAllAsync.
    ''' </summary>
    Public Shared Function LoadAllActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompany)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[CompanyInactive] = @CompanyInactive"}, New SqlParameter() {CreateParam("@CompanyInactive", SqlDbType.Bit, False)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

#End Region

#Region " Save "

    ''' <summary>
    ''' Three cases. A new record runs an INSERT and takes its key back. A loaded, dirty record runs
    ''' an UPDATE. A loaded, clean record sends nothing. If the connection has an open transaction,
    ''' SqlClient requires the command to carry it, so the caller must pass stTransaction in that
    ''' case. This method is synchronous, and there is no async version here.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Using drReader As SqlDataReader = scCommand.ExecuteReader()
                    ' Column 0 of the single row from @Output is the new key. It is assigned
                    ' through the CompanyID property, so listeners see the change, and the Object
                    ' is converted to Integer implicitly. If no row comes back, CompanyID keeps
                    ' its current value, which is 0 for a record built with New().
                    If drReader.Read() Then CompanyID = drReader(0)
                End Using
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                ' The number of affected rows is not checked. If no row has this CompanyID, the
                ' update changes nothing, raises no error, and the flags below are still cleared.
                scCommand.ExecuteNonQuery()
            End Using
        End If
        ' These lines run only when no exception has left the method. If the command fails,
        ' m_blnIsNew and m_blnIsDirty stay as they were, so calling Save again repeats the same
        ' INSERT or UPDATE.
        m_blnIsNew = False
        m_blnIsDirty = False
    End Sub

#End Region

#Region " Utility functions "

    ''' <summary>
    ''' The synchronous twin of LoadFromCommandListAsync. The Ordinals are built once per result
    ''' set, and every row reuses them, so each column name is looked up only once per reader. Only
    ''' the first result set is read. The reader is closed when the Using block ends, even if a row
    ''' fails to convert.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbSmsCompany)
        Dim lstRecords As New List(Of DbSmsCompany)
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Dim oOrdinals As New Ordinals(drReader)
            Do While drReader.Read()
                lstRecords.Add(New DbSmsCompany(drReader, oOrdinals))
            Loop
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Reads at most one row. The Ordinals are built before ReadAsync, because they need only the
    ''' column names, not a row. With no rows the result stays Nothing, and callers must check for
    ''' that.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCompany)
        Dim oRecord As DbSmsCompany = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            ' Only the first row becomes a record. Any further rows are left unread and are
            ' discarded when the reader is disposed.
            If Await drReader.ReadAsync() Then oRecord = New DbSmsCompany(drReader, oOrdinals)
        End Using
        Return oRecord
    End Function

    ''' <summary>
    ''' Awaits both opening the reader and each row. An empty result gives an empty list, so callers
    ''' can loop over it without a Nothing check.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsCompany))
        Dim lstRecords As New List(Of DbSmsCompany)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            Do While Await drReader.ReadAsync()
                lstRecords.Add(New DbSmsCompany(drReader, oOrdinals))
            Loop
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Builds the query text from its parts and returns a new command that the caller must dispose,
    ''' as the loaders do with Using. The WHERE and ORDER BY strings are copied into the SQL
    ''' verbatim, so every value has to come in through aspParams. None of the loaders shown here
    ''' passes astrSort.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [Company]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition gets its own parentheses, and the conditions are joined with AND. For
            ' example, {"[A] = @A", "[B] = 1 OR [C] = 2"} gives "WHERE ([A] = @A)" followed by
            ' "AND ([B] = 1 OR [C] = 2)". The parentheses keep an OR from spreading beyond its own
            ' condition.
            strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If
        ' The command is tied to the given connection and transaction, and it gets SQLTIMEOUT as
        ' its timeout. Nothing here opens the connection.
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            ' AddRange adds the SqlParameter objects themselves. SqlClient refuses a parameter
            ' that already belongs to another command's collection, so every call needs fresh
            ' parameters, which is what the loaders build.
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return scCommand
    End Function

    ''' <summary>
    ''' The key column is left out of the column list, so the database supplies it. OUTPUT writes
    ''' the inserted key into a table variable, and the final SELECT returns it as a one-row result,
    ''' which Save reads. Because OUTPUT goes INTO a table variable, the insert is allowed even when
    ''' [Company] has enabled triggers, which OUTPUT without INTO does not permit.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "DECLARE @Output TABLE([CompanyID] INT);" & vbCrLf & "INSERT INTO [Company] ([CompanyCode], [CompanyName], [CompanyAddress], [CompanyPostalAddress], [CompanyPostcode], [SuburbID], [StateID], [CountryID], [CompanyInactive], [CompanyPricingLevel], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText1], [CompanyCustomText2], [CompanyCustomText3], [CompanyCustomText4], [CompanyCustomText5], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [CompanyNote], [HooksOnLoan], [CompanyReferenceCode], [CompanyDiscount], [CompanyOrderNote], [CompanySalesNote], [CompanyEntity], [CompanyContact], [CompanyIsSynch], [CompanyIsEnableCarton], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID], [SiteID], [VendorNo], [VendorName], [SalesForceAccountSFID], [SaleManager], [ExcludeEmailInvoice], [CompanyCurrencyCode], [IsDistributionCentre], [PaymentTermID], [IncotermID], [MinDeliveryDays], [CompanyExcludeReport], [CompanyDeliveryNote], [CompanyShopKey], [CompanyOpeningTime], [IntegrationSystemCompanyID], [IntegrationSystemCompanySource])" & vbCrLf & "OUTPUT INSERTED.[CompanyID] INTO @Output" & vbCrLf & "VALUES (@CompanyCode, @CompanyName, @CompanyAddress, @CompanyPostalAddress, @CompanyPostcode, @SuburbID, @StateID, @CountryID, @CompanyInactive, @CompanyPricingLevel, @CompanyWebsite, @CompanyTruckRunNo, @CompanyDeliveryPriority, @CompanyTerminalNo, @CompanyTypeID, @CompanyStatus, @CompanyEditDate, @CompanyRebate, @GroupID, @CompanyCreditDays, @CompanyRequiresOrderNo, @CompanyEmailAddress, @CompanyFax, @CompanyTel, @CompanyCustomText1, @CompanyCustomText2, @CompanyCustomText3, @CompanyCustomText4, @CompanyCustomText5, @CompanyStandingOrderNoDate, @CompanyStandingOrderNo, @CompanyNote, @HooksOnLoan, @CompanyReferenceCode, @CompanyDiscount, @CompanyOrderNote, @CompanySalesNote, @CompanyEntity, @CompanyContact, @CompanyIsSynch, @CompanyIsEnableCarton, @ExcludeExport, @CompanyNotifyBackOrder, @CompanyReqCtnPacking, @CompanyModified, @CompanyEmailOnExport, @CompanyMargin, @CompanyExoAccNo, @CompanyConsumerKey, @CompanyConsumerSecret, @CompanyABN, @CompanyEnableBatchLot, @FreightCompanyID, @SiteID, @VendorNo, @VendorName, @SalesForceAccountSFID, @SaleManager, @ExcludeEmailInvoice, @CompanyCurrencyCode, @IsDistributionCentre, @PaymentTermID, @IncotermID, @MinDeliveryDays, @CompanyExcludeReport, @CompanyDeliveryNote, @CompanyShopKey, @CompanyOpeningTime, @IntegrationSystemCompanyID, @IntegrationSystemCompanySource);" & vbCrLf & "SELECT * FROM @Output"
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' The order of these .Add calls fixes the indexes that SetParamsInsert writes to. The
        ' first call is index 0 and the last is index 69. The names only tie each index to its
        ' placeholder in the VALUES list.
        With scCommand.Parameters
            ' No size is given, so SqlClient sizes each NVarChar parameter from the value it
            ' carries when the command runs.
            .Add("@CompanyCode", SqlDbType.NVarChar)
            .Add("@CompanyName", SqlDbType.NVarChar)
            .Add("@CompanyAddress", SqlDbType.NVarChar)
            .Add("@CompanyPostalAddress", SqlDbType.NVarChar)
            .Add("@CompanyPostcode", SqlDbType.NVarChar)
            .Add("@SuburbID", SqlDbType.Int)
            .Add("@StateID", SqlDbType.Int)
            ' Matches the Guid? field, and DBNull.Value is sent when that field is empty.
            .Add("@CountryID", SqlDbType.UniqueIdentifier)
            .Add("@CompanyInactive", SqlDbType.Bit)
            .Add("@CompanyPricingLevel", SqlDbType.SmallInt)
            .Add("@CompanyWebsite", SqlDbType.NVarChar)
            .Add("@CompanyTruckRunNo", SqlDbType.Int)
            .Add("@CompanyDeliveryPriority", SqlDbType.Int)
            .Add("@CompanyTerminalNo", SqlDbType.Int)
            .Add("@CompanyTypeID", SqlDbType.Int)
            .Add("@CompanyStatus", SqlDbType.Int)
            ' SqlDbType.DateTime carries the older SQL datetime type, which has a coarser
            ' precision than .NET's Date. The same applies to the other DateTime parameters here.
            .Add("@CompanyEditDate", SqlDbType.DateTime)
            ' Precision and scale are not set, so they come from each value as it is sent. The
            ' column's own scale then decides what is stored.
            .Add("@CompanyRebate", SqlDbType.Decimal)
            .Add("@GroupID", SqlDbType.Int)
            .Add("@CompanyCreditDays", SqlDbType.NVarChar)
            .Add("@CompanyRequiresOrderNo", SqlDbType.Bit)
            .Add("@CompanyEmailAddress", SqlDbType.NVarChar)
            .Add("@CompanyFax", SqlDbType.NVarChar)
            .Add("@CompanyTel", SqlDbType.NVarChar)
            .Add("@CompanyCustomText1", SqlDbType.NVarChar)
            .Add("@CompanyCustomText2", SqlDbType.NVarChar)
            .Add("@CompanyCustomText3", SqlDbType.NVarChar)
            .Add("@CompanyCustomText4", SqlDbType.NVarChar)
            .Add("@CompanyCustomText5", SqlDbType.NVarChar)
            .Add("@CompanyStandingOrderNoDate", SqlDbType.DateTime)
            .Add("@CompanyStandingOrderNo", SqlDbType.NVarChar)
            .Add("@CompanyNote", SqlDbType.NVarChar)
            .Add("@HooksOnLoan", SqlDbType.Int)
            .Add("@CompanyReferenceCode", SqlDbType.NVarChar)
            .Add("@CompanyDiscount", SqlDbType.Decimal)
            .Add("@CompanyOrderNote", SqlDbType.NVarChar)
            .Add("@CompanySalesNote", SqlDbType.NVarChar)
            .Add("@CompanyEntity", SqlDbType.NVarChar)
            .Add("@CompanyContact", SqlDbType.NVarChar)
            .Add("@CompanyIsSynch", SqlDbType.Bit)
            .Add("@CompanyIsEnableCarton", SqlDbType.Bit)
            .Add("@ExcludeExport", SqlDbType.Bit)
            .Add("@CompanyNotifyBackOrder", SqlDbType.Bit)
            .Add("@CompanyReqCtnPacking", SqlDbType.Bit)
            .Add("@CompanyModified", SqlDbType.DateTime)
            .Add("@CompanyEmailOnExport", SqlDbType.Bit)
            .Add("@CompanyMargin", SqlDbType.Decimal)
            .Add("@CompanyExoAccNo", SqlDbType.NVarChar)
            .Add("@CompanyConsumerKey", SqlDbType.NVarChar)
            .Add("@CompanyConsumerSecret", SqlDbType.NVarChar)
            .Add("@CompanyABN", SqlDbType.NVarChar)
            .Add("@CompanyEnableBatchLot", SqlDbType.Bit)
            .Add("@FreightCompanyID", SqlDbType.Int)
            .Add("@SiteID", SqlDbType.Int)
            .Add("@VendorNo", SqlDbType.NVarChar)
            .Add("@VendorName", SqlDbType.NVarChar)
            .Add("@SalesForceAccountSFID", SqlDbType.NVarChar)
            .Add("@SaleManager", SqlDbType.NVarChar)
            .Add("@ExcludeEmailInvoice", SqlDbType.Bit)
            .Add("@CompanyCurrencyCode", SqlDbType.NVarChar)
            .Add("@IsDistributionCentre", SqlDbType.Bit)
            .Add("@PaymentTermID", SqlDbType.Int)
            .Add("@IncotermID", SqlDbType.Int)
            .Add("@MinDeliveryDays", SqlDbType.Int)
            .Add("@CompanyExcludeReport", SqlDbType.Bit)
            .Add("@CompanyDeliveryNote", SqlDbType.NVarChar)
            .Add("@CompanyShopKey", SqlDbType.NVarChar)
            .Add("@CompanyOpeningTime", SqlDbType.NVarChar)
            .Add("@IntegrationSystemCompanyID", SqlDbType.NVarChar)
            .Add("@IntegrationSystemCompanySource", SqlDbType.NVarChar)
        End With
        Return scCommand
    End Function

    ''' <summary>
    ''' The UPDATE writes every column, not only the ones that changed. Suppose two objects are
    ''' loaded from the same row. One changes the fax and saves, then the other changes the name and
    ''' saves. The second save writes its old fax back, so the last object saved decides every
    ''' column.
    ''' </summary>
    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "UPDATE [Company]" & vbCrLf & "SET [CompanyCode] = @CompanyCode, [CompanyName] = @CompanyName, [CompanyAddress] = @CompanyAddress, [CompanyPostalAddress] = @CompanyPostalAddress, [CompanyPostcode] = @CompanyPostcode, [SuburbID] = @SuburbID, [StateID] = @StateID, [CountryID] = @CountryID, [CompanyInactive] = @CompanyInactive, [CompanyPricingLevel] = @CompanyPricingLevel, [CompanyWebsite] = @CompanyWebsite, [CompanyTruckRunNo] = @CompanyTruckRunNo, [CompanyDeliveryPriority] = @CompanyDeliveryPriority, [CompanyTerminalNo] = @CompanyTerminalNo, [CompanyTypeID] = @CompanyTypeID, [CompanyStatus] = @CompanyStatus, [CompanyEditDate] = @CompanyEditDate, [CompanyRebate] = @CompanyRebate, [GroupID] = @GroupID, [CompanyCreditDays] = @CompanyCreditDays, [CompanyRequiresOrderNo] = @CompanyRequiresOrderNo, [CompanyEmailAddress] = @CompanyEmailAddress, [CompanyFax] = @CompanyFax, [CompanyTel] = @CompanyTel, [CompanyCustomText1] = @CompanyCustomText1, [CompanyCustomText2] = @CompanyCustomText2, [CompanyCustomText3] = @CompanyCustomText3, [CompanyCustomText4] = @CompanyCustomText4, [CompanyCustomText5] = @CompanyCustomText5, [CompanyStandingOrderNoDate] = @CompanyStandingOrderNoDate, [CompanyStandingOrderNo] = @CompanyStandingOrderNo, [CompanyNote] = @CompanyNote, [HooksOnLoan] = @HooksOnLoan, [CompanyReferenceCode] = @CompanyReferenceCode, [CompanyDiscount] = @CompanyDiscount, [CompanyOrderNote] = @CompanyOrderNote, [CompanySalesNote] = @CompanySalesNote, [CompanyEntity] = @CompanyEntity, [CompanyContact] = @CompanyContact, [CompanyIsSynch] = @CompanyIsSynch, [CompanyIsEnableCarton] = @CompanyIsEnableCarton, [ExcludeExport] = @ExcludeExport, [CompanyNotifyBackOrder] = @CompanyNotifyBackOrder, [CompanyReqCtnPacking] = @CompanyReqCtnPacking, [CompanyModified] = @CompanyModified, [CompanyEmailOnExport] = @CompanyEmailOnExport, [CompanyMargin] = @CompanyMargin, [CompanyExoAccNo] = @CompanyExoAccNo, [CompanyConsumerKey] = @CompanyConsumerKey, [CompanyConsumerSecret] = @CompanyConsumerSecret, [CompanyABN] = @CompanyABN, [CompanyEnableBatchLot] = @CompanyEnableBatchLot, [FreightCompanyID] = @FreightCompanyID, [SiteID] = @SiteID, [VendorNo] = @VendorNo, [VendorName] = @VendorName, [SalesForceAccountSFID] = @SalesForceAccountSFID, [SaleManager] = @SaleManager, [ExcludeEmailInvoice] = @ExcludeEmailInvoice, [CompanyCurrencyCode] = @CompanyCurrencyCode, [IsDistributionCentre] = @IsDistributionCentre, [PaymentTermID] = @PaymentTermID, [IncotermID] = @IncotermID, [MinDeliveryDays] = @MinDeliveryDays, [CompanyExcludeReport] = @CompanyExcludeReport, [CompanyDeliveryNote] = @CompanyDeliveryNote, [CompanyShopKey] = @CompanyShopKey, [CompanyOpeningTime] = @CompanyOpeningTime, [IntegrationSystemCompanyID] = @IntegrationSystemCompanyID, [IntegrationSystemCompanySource] = @IntegrationSystemCompanySource" & vbCrLf & "WHERE ([CompanyID] = @CompanyID)"
        ' The SQL matches exactly one row by key. SetParamsUpdate has to supply every parameter,
        ' because all of them appear in the SET list.
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        With scCommand.Parameters
            ' @CompanyID is added first so that it is index 0. SetParamsUpdate relies on this, and
            ' every later parameter therefore sits one index higher than in CreateInsert.
            .Add("@CompanyID", SqlDbType.Int)
            .Add("@CompanyCode", SqlDbType.NVarChar)
            .Add("@CompanyName", SqlDbType.NVarChar)
            .Add("@CompanyAddress", SqlDbType.NVarChar)
            .Add("@CompanyPostalAddress", SqlDbType.NVarChar)
            .Add("@CompanyPostcode", SqlDbType.NVarChar)
            .Add("@SuburbID", SqlDbType.Int)
            .Add("@StateID", SqlDbType.Int)
            .Add("@CountryID", SqlDbType.UniqueIdentifier)
            .Add("@CompanyInactive", SqlDbType.Bit)
            .Add("@CompanyPricingLevel", SqlDbType.SmallInt)
            .Add("@CompanyWebsite", SqlDbType.NVarChar)
            .Add("@CompanyTruckRunNo", SqlDbType.Int)
            .Add("@CompanyDeliveryPriority", SqlDbType.Int)
            .Add("@CompanyTerminalNo", SqlDbType.Int)
            .Add("@CompanyTypeID", SqlDbType.Int)
            .Add("@CompanyStatus", SqlDbType.Int)
            .Add("@CompanyEditDate", SqlDbType.DateTime)
            .Add("@CompanyRebate", SqlDbType.Decimal)
            .Add("@GroupID", SqlDbType.Int)
            .Add("@CompanyCreditDays", SqlDbType.NVarChar)
            .Add("@CompanyRequiresOrderNo", SqlDbType.Bit)
            .Add("@CompanyEmailAddress", SqlDbType.NVarChar)
            .Add("@CompanyFax", SqlDbType.NVarChar)
            .Add("@CompanyTel", SqlDbType.NVarChar)
            .Add("@CompanyCustomText1", SqlDbType.NVarChar)
            .Add("@CompanyCustomText2", SqlDbType.NVarChar)
            .Add("@CompanyCustomText3", SqlDbType.NVarChar)
            .Add("@CompanyCustomText4", SqlDbType.NVarChar)
            .Add("@CompanyCustomText5", SqlDbType.NVarChar)
            .Add("@CompanyStandingOrderNoDate", SqlDbType.DateTime)
            .Add("@CompanyStandingOrderNo", SqlDbType.NVarChar)
            .Add("@CompanyNote", SqlDbType.NVarChar)
            .Add("@HooksOnLoan", SqlDbType.Int)
            .Add("@CompanyReferenceCode", SqlDbType.NVarChar)
            .Add("@CompanyDiscount", SqlDbType.Decimal)
            .Add("@CompanyOrderNote", SqlDbType.NVarChar)
            .Add("@CompanySalesNote", SqlDbType.NVarChar)
            .Add("@CompanyEntity", SqlDbType.NVarChar)
            .Add("@CompanyContact", SqlDbType.NVarChar)
            .Add("@CompanyIsSynch", SqlDbType.Bit)
            .Add("@CompanyIsEnableCarton", SqlDbType.Bit)
            .Add("@ExcludeExport", SqlDbType.Bit)
            .Add("@CompanyNotifyBackOrder", SqlDbType.Bit)
            .Add("@CompanyReqCtnPacking", SqlDbType.Bit)
            .Add("@CompanyModified", SqlDbType.DateTime)
            .Add("@CompanyEmailOnExport", SqlDbType.Bit)
            .Add("@CompanyMargin", SqlDbType.Decimal)
            .Add("@CompanyExoAccNo", SqlDbType.NVarChar)
            .Add("@CompanyConsumerKey", SqlDbType.NVarChar)
            .Add("@CompanyConsumerSecret", SqlDbType.NVarChar)
            .Add("@CompanyABN", SqlDbType.NVarChar)
            .Add("@CompanyEnableBatchLot", SqlDbType.Bit)
            .Add("@FreightCompanyID", SqlDbType.Int)
            .Add("@SiteID", SqlDbType.Int)
            .Add("@VendorNo", SqlDbType.NVarChar)
            .Add("@VendorName", SqlDbType.NVarChar)
            .Add("@SalesForceAccountSFID", SqlDbType.NVarChar)
            .Add("@SaleManager", SqlDbType.NVarChar)
            .Add("@ExcludeEmailInvoice", SqlDbType.Bit)
            .Add("@CompanyCurrencyCode", SqlDbType.NVarChar)
            .Add("@IsDistributionCentre", SqlDbType.Bit)
            .Add("@PaymentTermID", SqlDbType.Int)
            .Add("@IncotermID", SqlDbType.Int)
            .Add("@MinDeliveryDays", SqlDbType.Int)
            .Add("@CompanyExcludeReport", SqlDbType.Bit)
            .Add("@CompanyDeliveryNote", SqlDbType.NVarChar)
            .Add("@CompanyShopKey", SqlDbType.NVarChar)
            .Add("@CompanyOpeningTime", SqlDbType.NVarChar)
            .Add("@IntegrationSystemCompanyID", SqlDbType.NVarChar)
            .Add("@IntegrationSystemCompanySource", SqlDbType.NVarChar)
        End With
        Return scCommand
    End Function

#End Region

    ''' <summary>
    ''' Maps each column the record knows to its position in one reader's result, so that the row
    ''' constructor can skip columns that are absent and needs no name lookups per row.
    ''' </summary>
    Public NotInheritable Class Ordinals
        ''' <summary>
        ''' Holds -1 when the reader has no such column. The row constructor tests for &gt; -1
        ''' before it reads any column.
        ''' </summary>
        Public FieldCompanyID As Integer
        Public FieldCompanyCode As Integer
        Public FieldCompanyName As Integer
        Public FieldCompanyAddress As Integer
        Public FieldCompanyPostalAddress As Integer
        Public FieldCompanyPostcode As Integer
        Public FieldSuburbID As Integer
        Public FieldStateID As Integer
        Public FieldCountryID As Integer
        Public FieldCompanyInactive As Integer
        Public FieldCompanyPricingLevel As Integer
        Public FieldCompanyWebsite As Integer
        Public FieldCompanyTruckRunNo As Integer
        Public FieldCompanyDeliveryPriority As Integer
        Public FieldCompanyTerminalNo As Integer
        Public FieldCompanyTypeID As Integer
        Public FieldCompanyStatus As Integer
        Public FieldCompanyEditDate As Integer
        Public FieldCompanyRebate As Integer
        Public FieldGroupID As Integer
        Public FieldCompanyCreditDays As Integer
        Public FieldCompanyRequiresOrderNo As Integer
        Public FieldCompanyEmailAddress As Integer
        Public FieldCompanyFax As Integer
        Public FieldCompanyTel As Integer
        Public FieldCompanyCustomText1 As Integer
        Public FieldCompanyCustomText2 As Integer
        Public FieldCompanyCustomText3 As Integer
        Public FieldCompanyCustomText4 As Integer
        Public FieldCompanyCustomText5 As Integer
        Public FieldCompanyStandingOrderNoDate As Integer
        Public FieldCompanyStandingOrderNo As Integer
        Public FieldCompanyNote As Integer
        Public FieldHooksOnLoan As Integer
        Public FieldCompanyReferenceCode As Integer
        Public FieldCompanyDiscount As Integer
        Public FieldCompanyOrderNote As Integer
        Public FieldCompanySalesNote As Integer
        Public FieldCompanyEntity As Integer
        Public FieldCompanyContact As Integer
        Public FieldCompanyIsSynch As Integer
        Public FieldCompanyIsEnableCarton As Integer
        Public FieldExcludeExport As Integer
        Public FieldCompanyNotifyBackOrder As Integer
        Public FieldCompanyReqCtnPacking As Integer
        Public FieldCompanyModified As Integer
        Public FieldCompanyEmailOnExport As Integer
        Public FieldCompanyMargin As Integer
        Public FieldCompanyExoAccNo As Integer
        Public FieldCompanyConsumerKey As Integer
        Public FieldCompanyConsumerSecret As Integer
        Public FieldCompanyABN As Integer
        Public FieldCompanyEnableBatchLot As Integer
        Public FieldFreightCompanyID As Integer
        Public FieldSiteID As Integer
        Public FieldVendorNo As Integer
        Public FieldVendorName As Integer
        Public FieldSalesForceAccountSFID As Integer
        Public FieldSaleManager As Integer
        Public FieldExcludeEmailInvoice As Integer
        Public FieldCompanyCurrencyCode As Integer
        Public FieldIsDistributionCentre As Integer
        Public FieldPaymentTermID As Integer
        Public FieldIncotermID As Integer
        Public FieldMinDeliveryDays As Integer
        Public FieldCompanyExcludeReport As Integer
        Public FieldCompanyDeliveryNote As Integer
        Public FieldCompanyShopKey As Integer
        Public FieldCompanyOpeningTime As Integer
        Public FieldIntegrationSystemCompanyID As Integer
        Public FieldIntegrationSystemCompanySource As Integer

        ''' <summary>
        ''' Lists the reader's column names once, in lower case, and finds each expected name in
        ''' that list. For a SELECT built by CreateSelect, "companyid" is at 0 and "companycode" is
        ''' at 1, so FieldCompanyID is 0 and FieldCompanyCode is 1.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFields As New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                ' GetName returns the bare column name without its brackets. Lower-casing it makes
                ' the match below case-insensitive for the reader's names.
                lstFields.Add(drReader.GetName(intIndex).ToLower())
            Next
            ' A Nothing prefix becomes an empty string. With the prefix "c_", this looks for
            ' "c_companyid", which lets a query alias its columns. The prefix itself is not
            ' lower-cased, so it must be passed in lower case, or nothing matches. IndexOf returns
            ' the first match, so with duplicate names the earlier column wins. If there is no
            ' match, the result is -1.
            FieldCompanyID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyid")
            FieldCompanyCode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companycode")
            FieldCompanyName = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyname")
            FieldCompanyAddress = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyaddress")
            FieldCompanyPostalAddress = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companypostaladdress")
            FieldCompanyPostcode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companypostcode")
            FieldSuburbID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "suburbid")
            FieldStateID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "stateid")
            FieldCountryID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "countryid")
            FieldCompanyInactive = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyinactive")
            FieldCompanyPricingLevel = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companypricinglevel")
            FieldCompanyWebsite = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companywebsite")
            FieldCompanyTruckRunNo = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companytruckrunno")
            FieldCompanyDeliveryPriority = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companydeliverypriority")
            FieldCompanyTerminalNo = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyterminalno")
            FieldCompanyTypeID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companytypeid")
            FieldCompanyStatus = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companystatus")
            FieldCompanyEditDate = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyeditdate")
            FieldCompanyRebate = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyrebate")
            FieldGroupID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "groupid")
            FieldCompanyCreditDays = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companycreditdays")
            FieldCompanyRequiresOrderNo = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyrequiresorderno")
            FieldCompanyEmailAddress = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyemailaddress")
            FieldCompanyFax = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyfax")
            FieldCompanyTel = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companytel")
            FieldCompanyCustomText1 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companycustomtext1")
            FieldCompanyCustomText2 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companycustomtext2")
            FieldCompanyCustomText3 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companycustomtext3")
            FieldCompanyCustomText4 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companycustomtext4")
            FieldCompanyCustomText5 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companycustomtext5")
            FieldCompanyStandingOrderNoDate = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companystandingordernodate")
            FieldCompanyStandingOrderNo = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companystandingorderno")
            FieldCompanyNote = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companynote")
            FieldHooksOnLoan = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "hooksonloan")
            FieldCompanyReferenceCode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyreferencecode")
            FieldCompanyDiscount = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companydiscount")
            FieldCompanyOrderNote = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyordernote")
            FieldCompanySalesNote = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companysalesnote")
            FieldCompanyEntity = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyentity")
            FieldCompanyContact = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companycontact")
            FieldCompanyIsSynch = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyissynch")
            FieldCompanyIsEnableCarton = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyisenablecarton")
            FieldExcludeExport = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "excludeexport")
            FieldCompanyNotifyBackOrder = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companynotifybackorder")
            FieldCompanyReqCtnPacking = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyreqctnpacking")
            FieldCompanyModified = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companymodified")
            FieldCompanyEmailOnExport = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyemailonexport")
            FieldCompanyMargin = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companymargin")
            FieldCompanyExoAccNo = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyexoaccno")
            FieldCompanyConsumerKey = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyconsumerkey")
            FieldCompanyConsumerSecret = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyconsumersecret")
            FieldCompanyABN = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyabn")
            FieldCompanyEnableBatchLot = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyenablebatchlot")
            FieldFreightCompanyID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "freightcompanyid")
            FieldSiteID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "siteid")
            FieldVendorNo = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "vendorno")
            FieldVendorName = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "vendorname")
            FieldSalesForceAccountSFID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "salesforceaccountsfid")
            FieldSaleManager = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "salemanager")
            FieldExcludeEmailInvoice = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "excludeemailinvoice")
            FieldCompanyCurrencyCode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companycurrencycode")
            FieldIsDistributionCentre = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "isdistributioncentre")
            FieldPaymentTermID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "paymenttermid")
            FieldIncotermID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "incotermid")
            FieldMinDeliveryDays = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "mindeliverydays")
            FieldCompanyExcludeReport = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyexcludereport")
            FieldCompanyDeliveryNote = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companydeliverynote")
            FieldCompanyShopKey = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyshopkey")
            FieldCompanyOpeningTime = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyopeningtime")
            FieldIntegrationSystemCompanyID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "integrationsystemcompanyid")
            ' After this line every field holds either a valid position or -1. No check here
            ' requires any column to be present, not even the key.
            FieldIntegrationSystemCompanySource = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "integrationsystemcompanysource")
        End Sub
    End Class

End Class
