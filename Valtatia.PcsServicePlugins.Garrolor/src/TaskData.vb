''' <summary>
''' TaskData holds the settings and lookup tables that a Garrolor plugin task reads. The shared Load
''' method builds it: it reads the "BaseUri" parameter, then loads companies, states, suburbs and
''' active products from the SMS connection into dictionaries keyed by ID or product PLU code, then
''' reads the remaining parameters. It passes everything to the private constructor. Load throws an
''' ApplicationException if any of the four lookup lists comes back as Nothing or empty, so a built
''' instance always holds at least one entry in each dictionary.
''' </summary>
Public Class TaskData
    ''' <summary>
    ''' Private, so Load is the only way to create an instance; strHost becomes BaseUri, and every
    ''' other argument maps to the property of the same meaning.
    ''' </summary>
    Private Sub New(strHost As String, strApiKey As String, dicParams As Dictionary(Of String, String), dicCompaniesByID As Dictionary(Of Integer, DbSmsCompany), dicStatesByID As Dictionary(Of Integer, DbSmsState), dicSuburbsByID As Dictionary(Of Integer, DbSmsSuburb), strFreightCompanyDescription As String, strDeliveryWindow As String, strPurchaseOrderNumberPrefix As String, strSendTo As String, blnEnableEmail As Boolean, dicProductsByCode As Dictionary(Of String, DbSmsProduct))
        _BaseUri = strHost
        _ApiKey = strApiKey
        _Params = dicParams
        _CompaniesByID = dicCompaniesByID
        _SuburbsByID = dicSuburbsByID
        _StatesByID = dicStatesByID
        _FreightCompanyDescription = strFreightCompanyDescription
        _DeliveryWindow = strDeliveryWindow
        _PurchaseOrderNumberPrefix = strPurchaseOrderNumberPrefix
        _SendTo = strSendTo
        _EnableEmail = blnEnableEmail
        _ProductsByCode = dicProductsByCode
    End Sub

    ''' <summary>
    ''' The three Await calls make states, suburbs and products load one after another on the same
    ''' connection; each check runs before the next load starts.
    ''' </summary>
    Public Shared Async Function Load(dicParameters As Dictionary(Of String, String), scSmsConnection As SqlClient.SqlConnection, pcsDbService As PlantControlSystem.Service.DataContracts.IPluginDatabaseService) As Task(Of TaskData)
        Dim dicCompaniesByID As New Dictionary(Of Integer, DbSmsCompany)
        Dim dicStatesByID As New Dictionary(Of Integer, DbSmsState)
        Dim dicSuburbsByID As New Dictionary(Of Integer, DbSmsSuburb)
        Dim dicProductsByCode As New Dictionary(Of String, DbSmsProduct)

        Dim strBaseUri As String = GetParamString(dicParameters, "BaseUri")

        ' Companies are the only table loaded synchronously here, with Nothing as the second
        ' argument, as in the other loads.
        Dim listDbCompanies As List(Of DbSmsCompany) = DbSmsCompany.LoadAllActive(scSmsConnection, Nothing)
        If listDbCompanies Is Nothing OrElse listDbCompanies.Count = 0 Then Throw New ApplicationException("No companies found in the SMS database")
        ' The Where runs lazily during the loop, so ContainsKey sees entries added earlier in the
        ' same pass; with IDs 5, 7, 5 the second 5 is skipped and the first record wins, instead
        ' of Add throwing on a duplicate key.
        For Each dbCompany As DbSmsCompany In listDbCompanies.Where(Function(dbCompany1) Not dicCompaniesByID.ContainsKey(dbCompany1.CompanyID))
            dicCompaniesByID.Add(dbCompany.CompanyID, dbCompany)
        Next

        Dim listDbStates As List(Of DbSmsState) = Await DbSmsState.LoadAllAsync(scSmsConnection, Nothing)
        If listDbStates Is Nothing OrElse listDbStates.Count = 0 Then Throw New ApplicationException("No states found in the SMS database")
        For Each dbState As DbSmsState In listDbStates.Where(Function(dbState1) Not dicStatesByID.ContainsKey(dbState1.StateID))
            dicStatesByID.Add(dbState.StateID, dbState)
        Next

        Dim listDbSuburbs As List(Of DbSmsSuburb) = Await DbSmsSuburb.LoadAllAsync(scSmsConnection, Nothing)
        If listDbSuburbs Is Nothing OrElse listDbSuburbs.Count = 0 Then Throw New ApplicationException("No suburbs found in the SMS database")
        For Each dbSuburb As DbSmsSuburb In listDbSuburbs.Where(Function(dbSuburb1) Not dicSuburbsByID.ContainsKey(dbSuburb1.SuburbID))
            dicSuburbsByID.Add(dbSuburb.SuburbID, dbSuburb)
        Next

        ' The products dictionary is keyed by ProductPLUCode rather than an ID, and the same
        ' first-occurrence rule drops later products that repeat a code.
        Dim listProducts As List(Of DbSmsProduct) = Await DbSmsProduct.LoadAllActiveAsync(True, scSmsConnection, Nothing)
        If listProducts Is Nothing OrElse listProducts.Count = 0 Then Throw New ApplicationException("No products found in the SMS database")
        For Each product As DbSmsProduct In listProducts.Where(Function(product1) Not dicProductsByCode.ContainsKey(product1.ProductPLUCode))
            dicProductsByCode.Add(product.ProductPLUCode, product)
        Next

        ' Only FreightCompanyDescription, DeliveryWindow and EnableEmail pass a fallback value to
        ' the parameter helpers.
        Dim strFreightCompanyDescription As String = GetParamString(dicParameters, "FreightCompanyDescription", "GARROLOR")
        Dim strApiKey As String = GetParamString(dicParameters, "ApiKey")
        Dim strDeliveryWindow As String = GetParamString(dicParameters, "DeliveryWindow", "STANDARD_DAY")
        Dim strPurchaseOrderNumberPrefix As String = GetParamString(dicParameters, "POPrefix")
        Dim strSendTo As String = GetParamString(dicParameters, "SendTo")
        ' The fallback is given as the string "False" and converted by GetParamBool.
        Dim blnEnableEmail As Boolean = GetParamBool(dicParameters, "EnableEmail", "False")
        ' The argument order differs from the property order; keep it matched to the constructor's
        ' parameter list.
        Return New TaskData(strBaseUri, strApiKey, dicParameters, dicCompaniesByID, dicStatesByID, dicSuburbsByID, strFreightCompanyDescription, strDeliveryWindow, strPurchaseOrderNumberPrefix, strSendTo, blnEnableEmail, dicProductsByCode)
    End Function

    ''' <summary>
    ''' These properties have no setters and are assigned only in the constructor.
    ''' </summary>
    Public ReadOnly Property BaseUri As String
    Public ReadOnly Property ApiKey As String
    Public ReadOnly Property Params As Dictionary(Of String, String)
    Public ReadOnly Property CompaniesByID As Dictionary(Of Integer, DbSmsCompany)
    Public ReadOnly Property SuburbsByID As Dictionary(Of Integer, DbSmsSuburb)
    Public ReadOnly Property StatesByID As Dictionary(Of Integer, DbSmsState)
    Public ReadOnly Property FreightCompanyDescription As String
    Public ReadOnly Property DeliveryWindow As String
    Public ReadOnly Property PurchaseOrderNumberPrefix As String
    Public ReadOnly Property SendTo As String
    Public ReadOnly Property EnableEmail As Boolean
    Public ReadOnly Property ProductsByCode As Dictionary(Of String, DbSmsProduct)
End Class
