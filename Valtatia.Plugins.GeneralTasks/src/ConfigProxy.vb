' Loads plugin configuration once, in the constructor, and exposes it as typed properties. Each
' setting starts from its property initializer, or the type default where there is none. The
' constructor then asks IPluginConfigService for the value under a key that matches the property
' name and passes the raw string to a TryParse helper, which overwrites the default only when the
' string is non-empty. NLISExceptionUpdateDate is the only setting that can be changed later, and
' its setter writes the new value back to the same service.
Option Strict On
Imports PlantControlSystem.Service.DataContracts

Public Class ConfigProxy
    ''' <summary>
    ''' Kept after construction only so the NLISExceptionUpdateDate setter can persist changes. It
    ''' is assigned before anything else in the constructor.
    ''' </summary>
    Private m_pcsConfig As IPluginConfigService

    ''' <summary>
    ''' Backing field for the one writable setting. The constructor fills it directly rather than
    ''' through the property, so loading the value does not write it back to the service.
    ''' </summary>
    Private m_strNLISExceptionUpdateDate As String = String.Empty

    ''' <summary>
    ''' A read-write property, unlike the others. Reads return the cached field and never query the
    ''' service again.
    ''' </summary>
    Public Property NLISExceptionUpdateDate() As String
        Get
            Return m_strNLISExceptionUpdateDate
        End Get
        Set(ByVal value As String)
            ' Updates the cache first, so later reads on this instance see the new value whatever
            ' the service call does.
            m_strNLISExceptionUpdateDate = value
            ' Writes through to the config store under the same key the constructor reads, so the
            ' next ConfigProxy built from this service picks up the change.
            m_pcsConfig.set_PcsConfigValue("NLISExceptionUpdateDate", value)

        End Set
    End Property

    ''' <summary>
    ''' The initializer runs before the constructor body, so Me.DefaultSaleTax reads 0.1 there and
    ''' that is kept when the stored key is missing or empty. ReadOnly auto-properties like this one
    ''' can still be assigned inside the constructor, which is how every loaded value reaches them.
    ''' </summary>
    Public ReadOnly Property DefaultSaleTax() As Single = 0.1F
    ''' <summary>
    ''' Boolean, Integer and Long properties without an initializer default to False or 0 whenever
    ''' their key is absent or empty.
    ''' </summary>
    Public ReadOnly Property DefaultAutoReplenishmentSingleOrder() As Boolean
    Public ReadOnly Property DefaultAutoReplenishmentUseMin() As Boolean
    Public ReadOnly Property DefaultStockUsePalletData() As Boolean
    Public ReadOnly Property EnableReplenishmentRecording() As Boolean
    Public ReadOnly Property RemoteOrdersIgnorePackagedFlag() As Boolean
    Public ReadOnly Property RemoteOrdersLocalSMSCompanyID() As Long
    Public ReadOnly Property RemoteOrdersCheckoutAddDays() As Integer
    Public ReadOnly Property RemoteOrdersRemoteSMSCompanyID() As Long
    Public ReadOnly Property DefaultServiceAutoPickingInterval() As Integer
    Public ReadOnly Property DefaultPalletLabelQTY() As Integer
    Public ReadOnly Property DefaultBatchLabelQTY() As Integer
    Public ReadOnly Property DefaultCustomerLabelQTY() As Integer
    Public ReadOnly Property DefaultHQWebService() As String = String.Empty
    Public ReadOnly Property DefaulEmailShopProduction() As String = String.Empty
    Public ReadOnly Property DefaultSaleAccountProduct As String = String.Empty
    Public ReadOnly Property DefaulEmailShopSales() As String = String.Empty
    Public ReadOnly Property DefaulEmailPalletStock() As String = String.Empty
    Public ReadOnly Property DefaultEmailEDITo() As String = String.Empty
    Public ReadOnly Property DefaulEmailKillBuffer() As String = String.Empty
    Public ReadOnly Property DefaultPalletLabel() As String = String.Empty
    Public ReadOnly Property DefaultPalletLabelParameterName() As String = String.Empty
    Public ReadOnly Property DefaultBatchLabel() As String = String.Empty
    Public ReadOnly Property DefaultBatchLabelParameterName() As String = String.Empty
    Public ReadOnly Property DefaultCustomerLabel() As String = String.Empty
    Public ReadOnly Property DefaultCustomerLabelParameterName() As String = String.Empty
    Public ReadOnly Property DefaulEmailProduction() As String = String.Empty
    Public ReadOnly Property ErrorLogSending() As Boolean
    Public ReadOnly Property ChilkatCode() As String = "YOUR-CHILKAT-UNLOCK-CODE"
    Public ReadOnly Property SMTPServer() As String = String.Empty
    Public ReadOnly Property SMTPUser() As String = String.Empty
    Public ReadOnly Property SMTPPassword() As String = String.Empty
    Public ReadOnly Property SMTPAuthMethod() As String = String.Empty
    ''' <summary>
    ''' Defaults to 587 when SMTPPort is empty. A non-empty but unparseable value such as "abc"
    ''' makes Integer.TryParse output 0, so the port becomes 0 rather than 587.
    ''' </summary>
    Public ReadOnly Property SMTPPort() As Integer = 587
    Public ReadOnly Property SMTPStartTLS() As Boolean
    Public ReadOnly Property SMTPSsl() As Boolean
    Public ReadOnly Property SMTPEmailFrom() As String = String.Empty
    Public ReadOnly Property SMTPEmailTo() As String = String.Empty
    Public ReadOnly Property SMTPEmailSubject() As String = String.Empty
    Public ReadOnly Property LicensedCompany() As String = String.Empty
    Public ReadOnly Property SiteName() As String = String.Empty
    Public ReadOnly Property InvoiceExportPath() As String = String.Empty
    Public ReadOnly Property InvoiceNoPrefix() As String = String.Empty
    Public ReadOnly Property AppAutoUpdateRemotePath() As String = String.Empty
    Public ReadOnly Property AppAutoUpdateUserName() As String = String.Empty
    Public ReadOnly Property AppAutoUpdatePassword() As String = String.Empty
    Public ReadOnly Property AppAutoUpdateURLPCSExcludeTable() As String = String.Empty
    Public ReadOnly Property AppAutoUpdateURLPCSExcludeFields() As String = String.Empty
    Public ReadOnly Property AppAutoUpdateURLSMSExcludeFields() As String = String.Empty
    Public ReadOnly Property NLISExceptionFile() As String = String.Empty
    Public ReadOnly Property NLISExpectionDownloadSiteFull() As String = String.Empty
    Public ReadOnly Property AppAutoUpdateURLPCS() As String = String.Empty
    Public ReadOnly Property AppAutoUpdateURLSMS() As String = String.Empty
    Public ReadOnly Property AppAutoUpdateURLPCSSize() As Long

    ''' <summary>
    ''' Every setting follows the same three steps. Copy the current property value into a local,
    ''' let the helper overwrite the local from the service string, then assign the local back to
    ''' the property. The helpers' Boolean results are ignored, so a failed parse is not reported to
    ''' the caller.
    ''' </summary>
    Public Sub New(ByVal pcsConfig As IPluginConfigService)
        ' Must precede any use of the NLISExceptionUpdateDate setter, which dereferences this
        ' field.
        m_pcsConfig = pcsConfig

        ' Sales Orders
        Dim sngTax As Single = Me.DefaultSaleTax
        ' Single.TryParse uses the current culture. "0.15" gives 0.15 where the decimal separator
        ' is a dot, but may fail elsewhere. A failure stores 0, not 0.1.
        TryParseSingle(pcsConfig.get_PcsConfigValue("DefaultSaleTax"), sngTax)
        ' Assigning a ReadOnly auto-property is allowed here only because this is the constructor.
        ' The same line in any other method would not compile.
        DefaultSaleTax = sngTax

        ' Automatic Re-Order
        Dim blnAutoReplenishmentSingleOrder As Boolean = Me.DefaultAutoReplenishmentSingleOrder
        ' Any non-empty value outside the accepted true spellings, including "false" or "0", sets
        ' the flag False.
        TryParseBoolean(pcsConfig.get_PcsConfigValue("DefaultAutoReplenishmentSingleOrder"), blnAutoReplenishmentSingleOrder)
        DefaultAutoReplenishmentSingleOrder = blnAutoReplenishmentSingleOrder
        Dim blnAutoReplenishmentUseMin As Boolean = Me.DefaultAutoReplenishmentUseMin
        TryParseBoolean(pcsConfig.get_PcsConfigValue("DefaultAutoReplenishmentUseMin"), blnAutoReplenishmentUseMin)
        DefaultAutoReplenishmentUseMin = blnAutoReplenishmentUseMin

        ' Stock Initialization
        Dim blnStockUsePalletData As Boolean = Me.DefaultStockUsePalletData
        TryParseBoolean(pcsConfig.get_PcsConfigValue("DefaultStockUsePalletData"), blnStockUsePalletData)
        DefaultStockUsePalletData = blnStockUsePalletData

        Dim blnEnableReplenishmentRecording As Boolean = Me.EnableReplenishmentRecording
        ' Same load pattern, with the argument list split across lines.
        TryParseBoolean(pcsConfig.get_PcsConfigValue("EnableReplenishmentRecording"),
                        blnEnableReplenishmentRecording)
        EnableReplenishmentRecording = blnEnableReplenishmentRecording

        ' Remote Orders
        Dim blnRemoteOrdersIgnorePackagedFlag As Boolean = Me.RemoteOrdersIgnorePackagedFlag
        TryParseBoolean(pcsConfig.get_PcsConfigValue("RemoteOrdersIgnorePackagedFlag"), blnRemoteOrdersIgnorePackagedFlag)
        RemoteOrdersIgnorePackagedFlag = blnRemoteOrdersIgnorePackagedFlag

        Dim lngRemoteOrdersLocalSMSCompanyID As Long = Me.RemoteOrdersLocalSMSCompanyID
        ' Long.TryParse outputs 0 for non-numeric text, so a malformed company ID becomes 0 rather
        ' than keeping its default.
        TryParseLong(pcsConfig.get_PcsConfigValue("RemoteOrdersLocalSMSCompanyID"), lngRemoteOrdersLocalSMSCompanyID)
        RemoteOrdersLocalSMSCompanyID = lngRemoteOrdersLocalSMSCompanyID

        Dim iRemoteOrdersCheckoutAddDays As Integer = Me.RemoteOrdersCheckoutAddDays
        ' Integer.TryParse rejects values beyond Integer range, for example "3000000000", and the
        ' setting then becomes 0.
        TryParseInteger(pcsConfig.get_PcsConfigValue("RemoteOrdersCheckoutAddDays"), iRemoteOrdersCheckoutAddDays)
        RemoteOrdersCheckoutAddDays = iRemoteOrdersCheckoutAddDays

        Dim lngRemoteOrdersRemoteSMSCompanyID As Long = Me.RemoteOrdersRemoteSMSCompanyID
        TryParseLong(pcsConfig.get_PcsConfigValue("RemoteOrdersRemoteSMSCompanyID"), lngRemoteOrdersRemoteSMSCompanyID)
        RemoteOrdersRemoteSMSCompanyID = lngRemoteOrdersRemoteSMSCompanyID

        Dim iDefaultServiceAutoPickingInterval As Integer = Me.DefaultServiceAutoPickingInterval
        TryParseInteger(pcsConfig.get_PcsConfigValue("DefaultServiceAutoPickingInterval"),
                        iDefaultServiceAutoPickingInterval)
        DefaultServiceAutoPickingInterval = iDefaultServiceAutoPickingInterval

        ' Default Label Print Qty
        Dim iDefaultPalletLabelQTY As Integer = Me.DefaultPalletLabelQTY
        TryParseInteger(pcsConfig.get_PcsConfigValue("DefaultPalletLabelQTY"), iDefaultPalletLabelQTY)
        DefaultPalletLabelQTY = iDefaultPalletLabelQTY

        Dim iDefaultBatchLabelQTY As Integer = Me.DefaultBatchLabelQTY
        TryParseInteger(pcsConfig.get_PcsConfigValue("DefaultBatchLabelQTY"), iDefaultBatchLabelQTY)
        DefaultBatchLabelQTY = iDefaultBatchLabelQTY

        Dim iDefaultCustomerLabelQTY As Integer = Me.DefaultCustomerLabelQTY
        TryParseInteger(pcsConfig.get_PcsConfigValue("DefaultCustomerLabelQTY"), iDefaultCustomerLabelQTY)
        DefaultCustomerLabelQTY = iDefaultCustomerLabelQTY

        ' Default WebService
        Dim strDefaultHQWebService As String = Me.DefaultHQWebService
        ' Strings are taken verbatim with no trimming or validation. A value of " " is non-empty
        ' and replaces the empty default.
        TryParseString(pcsConfig.get_PcsConfigValue("DefaultHQWebService"), strDefaultHQWebService)
        DefaultHQWebService = strDefaultHQWebService

        Dim strDefaulEmailShopProduction As String = Me.DefaulEmailShopProduction
        TryParseString(pcsConfig.get_PcsConfigValue("DefaulEmailShopProduction"), strDefaulEmailShopProduction)
        DefaulEmailShopProduction = strDefaulEmailShopProduction

        Dim strDefaultSaleAccountProduct As String = Me.DefaultSaleAccountProduct
        TryParseString(pcsConfig.get_PcsConfigValue("DefaultSaleAccountProduct"), strDefaultSaleAccountProduct)
        DefaultSaleAccountProduct = strDefaultSaleAccountProduct

        Dim strDefaulEmailShopSales As String = Me.DefaulEmailShopSales
        TryParseString(pcsConfig.get_PcsConfigValue("DefaulEmailShopSales"), strDefaulEmailShopSales)
        DefaulEmailShopSales = strDefaulEmailShopSales

        Dim strDefaulEmailPalletStock As String = Me.DefaulEmailPalletStock
        TryParseString(pcsConfig.get_PcsConfigValue("DefaulEmailPalletStock"), strDefaulEmailPalletStock)
        DefaulEmailPalletStock = strDefaulEmailPalletStock

        Dim strDefaultEmailEDITo As String = Me.DefaultEmailEDITo
        TryParseString(pcsConfig.get_PcsConfigValue("DefaultEmailEDITo"), strDefaultEmailEDITo)
        DefaultEmailEDITo = strDefaultEmailEDITo

        Dim strDefaulEmailKillBuffer As String = Me.DefaulEmailKillBuffer
        TryParseString(pcsConfig.get_PcsConfigValue("DefaulEmailKillBuffer"), strDefaulEmailKillBuffer)
        DefaulEmailKillBuffer = strDefaulEmailKillBuffer

        Dim strDefaultPalletLabel As String = Me.DefaultPalletLabel
        TryParseString(pcsConfig.get_PcsConfigValue("DefaultPalletLabel"), strDefaultPalletLabel)
        DefaultPalletLabel = strDefaultPalletLabel

        Dim strDefaultPalletLabelParameterName As String = Me.DefaultPalletLabelParameterName
        TryParseString(pcsConfig.get_PcsConfigValue("DefaultPalletLabelParameterName"),
                       strDefaultPalletLabelParameterName)
        DefaultPalletLabelParameterName = strDefaultPalletLabelParameterName

        Dim strDefaultBatchLabel As String = Me.DefaultBatchLabel
        TryParseString(pcsConfig.get_PcsConfigValue("DefaultBatchLabel"), strDefaultBatchLabel)
        DefaultBatchLabel = strDefaultBatchLabel

        Dim strDefaultBatchLabelParameterName As String = Me.DefaultBatchLabelParameterName
        TryParseString(pcsConfig.get_PcsConfigValue("DefaultBatchLabelParameterName"), strDefaultBatchLabelParameterName)
        DefaultBatchLabelParameterName = strDefaultBatchLabelParameterName

        Dim strDefaultCustomerLabel As String = Me.DefaultCustomerLabel
        TryParseString(pcsConfig.get_PcsConfigValue("DefaultCustomerLabel"), strDefaultCustomerLabel)
        DefaultCustomerLabel = strDefaultCustomerLabel

        Dim strDefaultCustomerLabelParameterName As String = Me.DefaultCustomerLabelParameterName
        TryParseString(pcsConfig.get_PcsConfigValue("DefaultCustomerLabelParameterName"),
                       strDefaultCustomerLabelParameterName)
        DefaultCustomerLabelParameterName = strDefaultCustomerLabelParameterName

        Dim strDefaulEmailProduction As String = Me.DefaulEmailProduction
        TryParseString(pcsConfig.get_PcsConfigValue("DefaulEmailProduction"), strDefaulEmailProduction)
        DefaulEmailProduction = strDefaulEmailProduction

        'chilkat
        Dim blnErrorLogSending As Boolean = Me.ErrorLogSending
        ' Same Boolean rules as the other flags. "Y", "yes" and "1" enable it, and anything else
        ' non-empty disables it.
        TryParseBoolean(pcsConfig.get_PcsConfigValue("ErrorLogSending"), blnErrorLogSending)
        ErrorLogSending = blnErrorLogSending

        Dim strChilkatCode As String = Me.ChilkatCode
        ' The initializer value in ChilkatCode survives only when the stored key is null or empty.
        TryParseString(pcsConfig.get_PcsConfigValue("ChilkatCode"), strChilkatCode)
        ChilkatCode = strChilkatCode

        'SMTP - SEND MAIL
        Dim strSMTPServer As String = Me.SMTPServer
        ' The SMTP settings are loaded independently of one another. Nothing here checks that
        ' server, port, TLS and SSL form a consistent combination.
        TryParseString(pcsConfig.get_PcsConfigValue("SMTPServer"), strSMTPServer)
        SMTPServer = strSMTPServer

        Dim strSMTPUser As String = Me.SMTPUser
        TryParseString(pcsConfig.get_PcsConfigValue("SMTPUser"), strSMTPUser)
        SMTPUser = strSMTPUser

        Dim strSMTPPassword As String = Me.SMTPPassword
        TryParseString(pcsConfig.get_PcsConfigValue("SMTPPassword"), strSMTPPassword)
        SMTPPassword = strSMTPPassword

        Dim strSMTPAuthMethod As String = Me.SMTPAuthMethod
        TryParseString(pcsConfig.get_PcsConfigValue("SMTPAuthMethod"), strSMTPAuthMethod)
        SMTPAuthMethod = strSMTPAuthMethod

        Dim iSMTPPort As Integer = Me.SMTPPort
        ' See SMTPPort: empty keeps 587, and non-numeric text yields 0.
        TryParseInteger(pcsConfig.get_PcsConfigValue("SMTPPort"), iSMTPPort)
        SMTPPort = iSMTPPort

        Dim blnSMTPStartTLS As Boolean = Me.SMTPStartTLS
        ' SMTPStartTLS and SMTPSsl are parsed separately, so both can end up True at once.
        TryParseBoolean(pcsConfig.get_PcsConfigValue("SMTPStartTLS"), blnSMTPStartTLS)
        SMTPStartTLS = blnSMTPStartTLS

        Dim blnSMTPSsl As Boolean = Me.SMTPSsl
        TryParseBoolean(pcsConfig.get_PcsConfigValue("SMTPSsl"), blnSMTPSsl)
        SMTPSsl = blnSMTPSsl

        Dim strSMTPEmailFrom As String = Me.SMTPEmailFrom
        TryParseString(pcsConfig.get_PcsConfigValue("SMTPEmailFrom"), strSMTPEmailFrom)
        SMTPEmailFrom = strSMTPEmailFrom

        Dim strSMTPEmailTo As String = Me.SMTPEmailTo
        TryParseString(pcsConfig.get_PcsConfigValue("SMTPEmailTo"), strSMTPEmailTo)
        SMTPEmailTo = strSMTPEmailTo

        Dim strSMTPEmailSubject As String = Me.SMTPEmailSubject
        TryParseString(pcsConfig.get_PcsConfigValue("SMTPEmailSubject"), strSMTPEmailSubject)
        SMTPEmailSubject = strSMTPEmailSubject

        'InvoiceExportPath
        Dim strLicensedCompany As String = Me.LicensedCompany
        ' Loaded like the other strings, and left as an empty string when the key is missing.
        TryParseString(pcsConfig.get_PcsConfigValue("LicensedCompany"), strLicensedCompany)
        LicensedCompany = strLicensedCompany

        Dim strSiteName As String = Me.SiteName
        TryParseString(pcsConfig.get_PcsConfigValue("SiteName"), strSiteName)
        SiteName = strSiteName

        Dim strInvoiceExportPath As String = Me.InvoiceExportPath
        TryParseString(pcsConfig.get_PcsConfigValue("InvoiceExportPath"), strInvoiceExportPath)
        InvoiceExportPath = strInvoiceExportPath

        Dim strInvoiceNoPrefix As String = Me.InvoiceNoPrefix
        TryParseString(pcsConfig.get_PcsConfigValue("InvoiceNoPrefix"), strInvoiceNoPrefix)
        InvoiceNoPrefix = strInvoiceNoPrefix

        'App AutoUpdate
        Dim strAppAutoUpdateRemotePath As String = Me.AppAutoUpdateRemotePath
        TryParseString(pcsConfig.get_PcsConfigValue("AppAutoUpdateRemotePath"), strAppAutoUpdateRemotePath)
        AppAutoUpdateRemotePath = strAppAutoUpdateRemotePath

        Dim strAppAutoUpdateUserName As String = Me.AppAutoUpdateUserName
        TryParseString(pcsConfig.get_PcsConfigValue("AppAutoUpdateUserName"), strAppAutoUpdateUserName)
        AppAutoUpdateUserName = strAppAutoUpdateUserName

        Dim strAppAutoUpdatePassword As String = Me.AppAutoUpdatePassword
        TryParseString(pcsConfig.get_PcsConfigValue("AppAutoUpdatePassword"), strAppAutoUpdatePassword)
        AppAutoUpdatePassword = strAppAutoUpdatePassword

        Dim strAppAutoUpdateURLPCSExcludeTable As String = Me.AppAutoUpdateURLPCSExcludeTable
        TryParseString(pcsConfig.get_PcsConfigValue("AppAutoUpdateURLPCSExcludeTable"), strAppAutoUpdateURLPCSExcludeTable)
        AppAutoUpdateURLPCSExcludeTable = strAppAutoUpdateURLPCSExcludeTable

        Dim strAppAutoUpdateURLPCSExcludeFields As String = Me.AppAutoUpdateURLPCSExcludeFields
        TryParseString(pcsConfig.get_PcsConfigValue("AppAutoUpdateURLPCSExcludeFields"), strAppAutoUpdateURLPCSExcludeFields)
        AppAutoUpdateURLPCSExcludeFields = strAppAutoUpdateURLPCSExcludeFields

        Dim strAppAutoUpdateURLSMSExcludeFields As String = Me.AppAutoUpdateURLSMSExcludeFields
        TryParseString(pcsConfig.get_PcsConfigValue("AppAutoUpdateURLSMSExcludeFields"), strAppAutoUpdateURLSMSExcludeFields)
        AppAutoUpdateURLSMSExcludeFields = strAppAutoUpdateURLSMSExcludeFields

        Dim strNLISExceptionFile As String = Me.NLISExceptionFile
        TryParseString(pcsConfig.get_PcsConfigValue("NLISExceptionFile"), strNLISExceptionFile)
        NLISExceptionFile = strNLISExceptionFile

        Dim strNLISExpectionDownloadSiteFull As String = Me.NLISExpectionDownloadSiteFull
        TryParseString(pcsConfig.get_PcsConfigValue("NLISExpectionDownloadSiteFull"), strNLISExpectionDownloadSiteFull)
        NLISExpectionDownloadSiteFull = strNLISExpectionDownloadSiteFull

        ' Passes the backing field ByRef and bypasses the property setter, so reading the stored
        ' date during construction does not trigger set_PcsConfigValue.
        TryParseString(pcsConfig.get_PcsConfigValue("NLISExceptionUpdateDate"), m_strNLISExceptionUpdateDate)

        Dim strAppAutoUpdateURLPCS As String = Me.AppAutoUpdateURLPCS
        TryParseString(pcsConfig.get_PcsConfigValue("AppAutoUpdateURLPCS"), strAppAutoUpdateURLPCS)
        AppAutoUpdateURLPCS = strAppAutoUpdateURLPCS

        Dim strAppAutoUpdateURLSMS As String = Me.AppAutoUpdateURLSMS
        TryParseString(pcsConfig.get_PcsConfigValue("AppAutoUpdateURLSMS"), strAppAutoUpdateURLSMS)
        AppAutoUpdateURLSMS = strAppAutoUpdateURLSMS

        Dim lngAppAutoUpdateURLPCSSize As Long = Me.AppAutoUpdateURLPCSSize
        ' Parsed as Long, so sizes above Integer.MaxValue are accepted. Non-numeric text yields 0.
        TryParseLong(pcsConfig.get_PcsConfigValue("AppAutoUpdateURLPCSSize"), lngAppAutoUpdateURLPCSSize)
        AppAutoUpdateURLPCSSize = lngAppAutoUpdateURLPCSSize

    End Sub

    ''' <summary>
    ''' Returns False for null or empty input without touching blnValue, so the caller's default
    ''' stands. Otherwise the value is always set and True is returned, even for unrecognised text.
    ''' </summary>
    Private Shared Function TryParseBoolean(ByVal strSource As String, ByRef blnValue As Boolean) As Boolean
        Dim blnParsed As Boolean
        If String.IsNullOrEmpty(strSource) Then
            blnParsed = False
        Else
            ' The comparison is exact after upper-casing. "true" and "y" match, but " true" with a
            ' leading space or "on" do not, and both give False. ToUpper follows the current
            ' culture.
            blnValue = {"TRUE", "YES", "Y", "T", "1"}.Contains(strSource.ToUpper)
            blnParsed = True
        End If
        Return blnParsed
    End Function

    ''' <summary>
    ''' Returns False on null or empty input and leaves intValue unchanged. On non-empty input the
    ''' result comes from Integer.TryParse.
    ''' </summary>
    Private Shared Function TryParseInteger(ByVal strSource As String, ByRef intValue As Integer) As Boolean
        Dim blnParsed As Boolean
        If String.IsNullOrEmpty(strSource) Then
            blnParsed = False
        Else
            ' Integer.TryParse sets intValue to 0 whenever parsing fails, so only empty input
            ' preserves the caller's default.
            blnParsed = Integer.TryParse(strSource, intValue)
        End If
        Return blnParsed
    End Function

    ''' <summary>
    ''' Same contract as TryParseInteger but for 64-bit values. Failed parsing of non-empty text
    ''' leaves lngValue at 0.
    ''' </summary>
    Private Shared Function TryParseLong(ByVal strSource As String, ByRef lngValue As Long) As Boolean
        Dim blnParsed As Boolean
        If String.IsNullOrEmpty(strSource) Then
            blnParsed = False
        Else
            ' Accepts an optional sign and surrounding whitespace under the default number style.
            ' "1.5" or "1,000" fail and produce 0.
            blnParsed = Long.TryParse(strSource, lngValue)
        End If
        Return blnParsed
    End Function

    ''' <summary>
    ''' Same contract for Single. Only null or empty input keeps the caller's default.
    ''' </summary>
    Private Shared Function TryParseSingle(ByVal strSource As String, ByRef sngValue As Single) As Boolean
        Dim blnParsed As Boolean
        If String.IsNullOrEmpty(strSource) Then
            blnParsed = False
        Else
            ' Parses using the thread's current culture. The same stored string can therefore load
            ' differently on machines with different regional settings.
            blnParsed = Single.TryParse(strSource, sngValue)
        End If
        Return blnParsed
    End Function

    ''' <summary>
    ''' Never fails on non-empty input, so it effectively means "use the stored string if there is
    ''' one". The Boolean result only distinguishes empty from present.
    ''' </summary>
    Private Shared Function TryParseString(ByVal strSource As String, ByRef strValue As String) As Boolean
        Dim blnParsed As Boolean
        ' Null and empty are treated the same, so a setting cannot be cleared to an empty string
        ' through the service. It falls back to the default instead.
        If String.IsNullOrEmpty(strSource) Then
            blnParsed = False
        Else
            ' Copies the reference unchanged. Whitespace and letter case from the config store are
            ' kept exactly.
            strValue = strSource
            blnParsed = True
        End If
        Return blnParsed
    End Function

End Class
