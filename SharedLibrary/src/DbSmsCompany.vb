Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Company] table.
''' </summary>
Public Class DbSmsCompany
    Inherits DbRecordBase

    Public Property CompanyID As Integer
    Public Property CompanyCode As String
    Public Property CompanyName As String
    Public Property CompanyAddress As String
    Public Property CompanyPostalAddress As String
    Public Property CompanyPostcode As String
    Public Property SuburbID As Integer?
    Public Property StateID As Integer?
    Public Property CountryID As Integer?
    Public Property CompanyInactive As Boolean
    Public Property CompanyPricingLevel As Short
    Public Property CompanyWebsite As String
    Public Property CompanyTruckRunNo As Integer?
    Public Property CompanyDeliveryPriority As Integer?
    Public Property CompanyTerminalNo As Integer?
    Public Property CompanyTypeID As Integer?
    Public Property CompanyStatus As Integer?
    Public Property CompanyEditDate As Date?
    Public Property CompanyRebate As Decimal?
    Public Property GroupID As Integer?
    Public Property CompanyCreditDays As String
    Public Property CompanyRequiresOrderNo As Boolean?
    Public Property CompanyEmailAddress As String
    Public Property CompanyFax As String
    Public Property CompanyTel As String
    Public Property CompanyCustomText1 As String
    Public Property CompanyCustomText2 As String
    Public Property CompanyCustomText3 As String
    Public Property CompanyCustomText4 As String
    Public Property CompanyCustomText5 As String
    Public Property CompanyStandingOrderNoDate As Date?
    Public Property CompanyStandingOrderNo As String
    Public Property CompanyNote As String
    Public Property HooksOnLoan As Integer?
    Public Property CompanyReferenceCode As String
    Public Property CompanyDiscount As Decimal?
    Public Property CompanyOrderNote As String
    Public Property CompanySalesNote As String
    Public Property CompanyEntity As String
    Public Property CompanyContact As String
    Public Property CompanyIsSynch As Boolean?
    Public Property CompanyIsEnableCarton As Boolean?
    Public Property ExcludeExport As Boolean?
    Public Property CompanyNotifyBackOrder As Boolean?
    Public Property CompanyReqCtnPacking As Boolean?
    Public Property CompanyModified As Date?
    Public Property CompanyEmailOnExport As Boolean?
    Public Property CompanyMargin As Decimal?
    Public Property CompanyExoAccNo As String
    Public Property CompanyConsumerKey As String
    Public Property CompanyConsumerSecret As String
    Public Property CompanyABN As String
    Public Property CompanyEnableBatchLot As Boolean?
    Public Property FreightCompanyID As Integer?
    Public Property SiteID As Integer?
    Public Property VendorNo As String
    Public Property VendorName As String
    Public Property SalesForceAccountSFID As String
    Public Property SaleManager As String
    Public Property ExcludeEmailInvoice As Boolean?
    Public Property CompanyCurrencyCode As String
    Public Property IsDistributionCentre As Boolean?
    Public Property PaymentTermID As Integer?
    Public Property IncotermID As Integer?
    Public Property MinDeliveryDays As Integer?
    Public Property CompanyExcludeReport As Boolean?
    Public Property CompanyDeliveryNote As String
    Public Property CompanyShopKey As String
    Public Property CompanyOpeningTime As String

    Private m_strIntegrationSystemCompanyID As String
    Private m_strIntegrationSystemCompanySource As String

    Public Property IntegrationSystemCompanyID As String
        Get
            Return m_strIntegrationSystemCompanyID
        End Get
        Set(value As String)
            SetValue(m_strIntegrationSystemCompanyID, value)
        End Set
    End Property

    Public Property IntegrationSystemCompanySource As String
        Get
            Return m_strIntegrationSystemCompanySource
        End Get
        Set(value As String)
            SetValue(m_strIntegrationSystemCompanySource, value)
        End Set
    End Property

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompany))
        Return LoadListAsync(Of DbSmsCompany)("SELECT * FROM [Company]", scConnection, stTransaction)
    End Function

    Public Shared Function LoadByIDAsync(intCompanyID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompany)
        Return LoadOneAsync(Of DbSmsCompany)("SELECT * FROM [Company] WHERE [CompanyID] = @CompanyID", scConnection, stTransaction, CreateParam("@CompanyID", intCompanyID))
    End Function

    Public Shared Function LoadByCompanyCodeAsync(strCompanyCode As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompany)
        Return LoadOneAsync(Of DbSmsCompany)("SELECT * FROM [Company] WHERE [CompanyCode] = @Code", scConnection, stTransaction, CreateParam("@Code", strCompanyCode))
    End Function

    Public Shared Function LoadByCompanyNameAsync(strCompanyName As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompany)
        Return LoadOneAsync(Of DbSmsCompany)("SELECT * FROM [Company] WHERE [CompanyName] = @Name", scConnection, stTransaction, CreateParam("@Name", strCompanyName))
    End Function

    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        SaveRecord("Company", "CompanyID", True, scConnection, stTransaction)
    End Sub

    Public Shared Function LoadAllActive(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompany)
        Return LoadList(Of DbSmsCompany)("SELECT * FROM [Company] WHERE [CompanyInactive] = 0", scConnection, stTransaction)
    End Function

End Class
