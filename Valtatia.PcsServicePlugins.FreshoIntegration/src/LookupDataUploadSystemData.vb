' Loads the reference tables an upload needs from two SQL connections, one for the Sms data and
' one for the Pcs data, and returns them as one read-only snapshot. LoadAsync reads every table,
' trims the product and company lists to the ones linked to a named Fresho web-order site, drops
' companies that fail address validation, and gives each remaining company an optional 1-based
' price level. It then calls the private constructor, which stores the lists and builds every
' ILookup from them once. All filtering has to happen before construction, because the lookups are
' not rebuilt afterwards.
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.SMSOrders
Imports Valtatia.PcsServicePlugins.SharedLibrary
Imports Valtatia.PcsServicePlugins.SharedLibrary.PcsPackageExtensions
Imports Valtatia.PcsServicePlugins.SharedLibrary.SmsPackagingExtensions

''' <summary>
''' Holds the loaded tables both as raw lists and as keyed lookups. The only way to create one is
''' LoadAsync, so every instance has already been through site filtering, company validation and
''' price-level assignment.
''' </summary>
Friend Class LookupDataUploadSystemData

    ''' <summary>
    ''' The list properties keep the rows exactly as LoadAsync passed them. SmsCompanyList and
    ''' SmsProductList have already been reduced by the site and validation filters. The other lists
    ''' are complete, or limited to active or currently relevant rows where LoadAsync used those
    ''' loaders.
    ''' </summary>
    Public ReadOnly Property SmsCompanyList As List(Of DbSmsCompany)
    Public ReadOnly Property SmsProductList As List(Of DbSmsProduct)
    Public ReadOnly Property SmsCompanyAccountList As List(Of DbSmsCompanyAccount)
    Public ReadOnly Property PcsProductList As List(Of DbPcsProduct)
    Public ReadOnly Property PcsProductAdditionalList As List(Of DbPcsProductAdditional)
    Public ReadOnly Property SmsProductUnitsOfMeasure As List(Of DbSmsProductUnitOfMeasure)
    Public ReadOnly Property SmsUnitsOfMeasure As List(Of DbSmsUnitOfMeasure)
    Public ReadOnly Property SmsOrderTemplatelist As List(Of DbSmsOrderTemplate)
    Public ReadOnly Property SmsOrderTemplateDetailList As List(Of DbSmsOrderTemplateDetail)
    Public ReadOnly Property SmsSpecialPriceList As List(Of SpecialPrice)
    Public ReadOnly Property SmsCompanyProductList As List(Of DbSmsCompanyProduct)
    Public ReadOnly Property SmsProductCategoryList As List(Of DbSmsProductCategory)
    Public ReadOnly Property SmsPaymentTermsList As List(Of DbSmsPaymentTerms)
    Public ReadOnly Property SmsProductLocationList As List(Of DbSmsProductLocation)
    Public ReadOnly Property SmsSpeciesList As List(Of DbSmsSpecies)
    Public ReadOnly Property SmsProductTypeList As List(Of DbSmsProductType)
    Public ReadOnly Property SmsProductGroupList As List(Of DbSmsProductGroup)
    Public ReadOnly Property SmsProductAreaList As List(Of DbSmsProductArea)
    Public ReadOnly Property SmsProductExceptionList As List(Of DbSmsProductException)
    Public ReadOnly Property PcsProductRetailSpecialList As List(Of DbPcsProductRetailSpecial)
    Public ReadOnly Property PcsGradeList As List(Of DbPcsGrade)
    Public ReadOnly Property PcsSpeciesList As List(Of DbPcsSpecie)
    Public ReadOnly Property PcsPackageList As List(Of DbPcsPackage)
    Public ReadOnly Property PcsProductTypeList As List(Of DbPcsProductType)
    Public ReadOnly Property PcsProductLocationList As List(Of DbPcsProductLocation)
    Public ReadOnly Property SmsProductPackagingList As List(Of DbSmsProductPackaging)

    ''' <summary>
    ''' Has one entry for each company left in SmsCompanyList. PriceLevel holds the 1-based position
    ''' of the company's pricing level in the task's PriceLevelList, or Nothing when that level does
    ''' not appear there.
    ''' </summary>
    Public ReadOnly Property FreshoCompanyPriceLevelsList As List(Of (CompanyID As Integer, PriceLevel As Integer?))

    ''' <summary>
    ''' Each lookup is built with Enumerable.ToLookup. A missing key returns an empty sequence
    ''' instead of throwing. Rows that share a key are grouped together, so a caller that expects a
    ''' single row must pick one itself, for example with FirstOrDefault.
    ''' </summary>
    Public ReadOnly Property SmsCompanyLookup As ILookup(Of Integer, DbSmsCompany)
    ''' <summary>
    ''' The code and name lookups use trimmed keys, so a caller must trim its search value too. A
    ''' stored code "ABC  " is found under "ABC" only.
    ''' </summary>
    Public ReadOnly Property SmsCompanyLookupByCode As ILookup(Of String, DbSmsCompany)
    Public ReadOnly Property SmsCompanyLookupByName As ILookup(Of String, DbSmsCompany)
    Public ReadOnly Property SmsProductLookup As ILookup(Of Integer, DbSmsProduct)
    ''' <summary>
    ''' Only accounts with a CompanyID are in this lookup. Accounts without one can still be found
    ''' through SmsCompanyAccountLookupByName or the list.
    ''' </summary>
    Public ReadOnly Property SmsCompanyAccountLookup As ILookup(Of Integer, DbSmsCompanyAccount)
    Public ReadOnly Property SmsCompanyAccountLookupByName As ILookup(Of String, DbSmsCompanyAccount)
    Public ReadOnly Property PcsProductLookup As ILookup(Of String, DbPcsProduct)
    Public ReadOnly Property PcsProductAdditionalLookup As ILookup(Of String, DbPcsProductAdditional)
    Public ReadOnly Property SmsProductUnitOfMeasureLookup As ILookup(Of Integer, DbSmsProductUnitOfMeasure)
    Public ReadOnly Property SmsUnitOfMeasureLookup As ILookup(Of Integer, DbSmsUnitOfMeasure)
    ''' <summary>
    ''' The key is a (ProductID, CompanyID) tuple with a nullable CompanyID. Rows whose CompanyID is
    ''' Nothing group under (ProductID, Nothing), which a caller has to query separately from the
    ''' company-specific key.
    ''' </summary>
    Public ReadOnly Property SmsSpecialPriceLookup As ILookup(Of (ProductID As Integer, CompanyID As Integer?), SpecialPrice)
    Public ReadOnly Property SmsProductCategoryLookup As ILookup(Of Guid, DbSmsProductCategory)
    Public ReadOnly Property SmsPaymentTermsLookup As ILookup(Of Integer, DbSmsPaymentTerms)
    Public ReadOnly Property SmsProductLocationLookup As ILookup(Of Integer, DbSmsProductLocation)
    Public ReadOnly Property SmsSpeciesLookup As ILookup(Of Short, DbSmsSpecies)
    Public ReadOnly Property SmsProductTypeLookup As ILookup(Of Integer, DbSmsProductType)
    Public ReadOnly Property SmsProductGroupLookup As ILookup(Of Integer, DbSmsProductGroup)
    Public ReadOnly Property SmsProductAreaLookup As ILookup(Of Integer, DbSmsProductArea)
    ''' <summary>
    ''' This key uses a non-nullable CompanyID, so it must be matched with an Integer company ID
    ''' rather than an Integer?.
    ''' </summary>
    Public ReadOnly Property SmsProductExceptionLookup As ILookup(Of (ProductID As Integer, CompanyID As Integer), DbSmsProductException)
    ''' <summary>
    ''' This key pairs a string product code with a Long company ID. An Integer company ID has to be
    ''' widened before it will match, because tuple equality compares by element value and type.
    ''' </summary>
    Public ReadOnly Property PcsProductRetailSpecialLookup As ILookup(Of (ProductCode As String, CompanyID As Long), DbPcsProductRetailSpecial)
    Public ReadOnly Property PcsSpeciesLookup As ILookup(Of Short, DbPcsSpecie)
    Public ReadOnly Property PcsPackageLookup As ILookup(Of String, DbPcsPackage)
    Public ReadOnly Property PcsProductTypeLookup As ILookup(Of Integer, DbPcsProductType)
    Public ReadOnly Property PcsProductLocationLookup As ILookup(Of Long, DbPcsProductLocation)
    Public ReadOnly Property PcsGradeLookup As ILookup(Of String, DbPcsGrade)
    Public ReadOnly Property SmsProductPackagingLookup As ILookup(Of Integer, DbSmsProductPackaging)
    Public ReadOnly Property FreshoCompanyPriceLevelsLookup As ILookup(Of Integer, (CompanyID As Integer, PriceLevel As Integer?))

    ''' <summary>
    ''' The constructor is private so that instances come only from LoadAsync, which supplies lists
    ''' that are already filtered. The parameter order is not the same as the property order:
    ''' company, account, then product.
    ''' </summary>
    Private Sub New(smsCompanyList As List(Of DbSmsCompany), smsCompanyAccountList As List(Of DbSmsCompanyAccount), smsProductList As List(Of DbSmsProduct),
                    pcsProductList As List(Of DbPcsProduct), pcsProductAdditionalList As List(Of DbPcsProductAdditional), smsProductUnitsOfMeasure As List(Of DbSmsProductUnitOfMeasure),
                    smsUnitsOfMeasure As List(Of DbSmsUnitOfMeasure), smsOrderTemplatelist As List(Of DbSmsOrderTemplate), smsOrderTemplateDetailList As List(Of DbSmsOrderTemplateDetail),
                    smsSpecialPriceList As List(Of SpecialPrice), smsCompanyProductList As List(Of DbSmsCompanyProduct),
                    smsProductCategoryList As List(Of DbSmsProductCategory), smsPaymentTermsList As List(Of DbSmsPaymentTerms), smsProductLocationList As List(Of DbSmsProductLocation),
                    smsSpeciesList As List(Of DbSmsSpecies), smsProductTypeList As List(Of DbSmsProductType), smsProductGroupList As List(Of DbSmsProductGroup),
                    smsProductAreaList As List(Of DbSmsProductArea), smsProductExceptionList As List(Of DbSmsProductException),
                    pcsProductRetailSpecialList As List(Of DbPcsProductRetailSpecial), pcsGradeList As List(Of DbPcsGrade), pcsSpeciesList As List(Of DbPcsSpecie),
                    pcsPackageList As List(Of DbPcsPackage), pcsProductTypeList As List(Of DbPcsProductType), pcsProductLocationList As List(Of DbPcsProductLocation),
                    smsProductPackagingList As List(Of DbSmsProductPackaging), freshoCompanyPriceLevelsList As List(Of (CompanyID As Integer, PriceLevel As Integer?)))

        ' These lines assign the backing fields of the ReadOnly auto-properties, which is allowed
        ' only inside the constructor. The stored lists are the caller's own List instances.
        _SmsCompanyList = smsCompanyList
        _SmsProductList = smsProductList
        _SmsCompanyAccountList = smsCompanyAccountList
        _PcsProductList = pcsProductList
        _PcsProductAdditionalList = pcsProductAdditionalList
        _SmsProductUnitsOfMeasure = smsProductUnitsOfMeasure
        _SmsUnitsOfMeasure = smsUnitsOfMeasure
        _SmsOrderTemplatelist = smsOrderTemplatelist
        _SmsOrderTemplateDetailList = smsOrderTemplateDetailList
        _SmsSpecialPriceList = smsSpecialPriceList
        _SmsCompanyProductList = smsCompanyProductList
        _SmsProductCategoryList = smsProductCategoryList
        _SmsPaymentTermsList = smsPaymentTermsList
        _SmsProductLocationList = smsProductLocationList
        _SmsSpeciesList = smsSpeciesList
        _SmsProductTypeList = smsProductTypeList
        _SmsProductGroupList = smsProductGroupList
        _SmsProductAreaList = smsProductAreaList
        _SmsProductExceptionList = smsProductExceptionList
        _PcsProductRetailSpecialList = pcsProductRetailSpecialList
        _PcsGradeList = pcsGradeList
        _PcsSpeciesList = pcsSpeciesList
        _PcsPackageList = pcsPackageList
        _PcsProductTypeList = pcsProductTypeList
        _PcsProductLocationList = pcsProductLocationList
        _SmsProductPackagingList = smsProductPackagingList
        _FreshoCompanyPriceLevelsList = freshoCompanyPriceLevelsList

        ' ToLookup builds its result right away. If one of the lists is changed after
        ' construction, the list property shows the change but the lookup built here does not.
        _SmsCompanyLookup = smsCompanyList.ToLookup(Function(c) c.CompanyID)
        ' Trim is called on every CompanyCode, CompanyName and CompanyAccountName. So those fields
        ' must not be Nothing, or building the lookup throws a NullReferenceException.
        _SmsCompanyLookupByCode = smsCompanyList.ToLookup(Function(c) c.CompanyCode.Trim)
        _SmsCompanyLookupByName = smsCompanyList.ToLookup(Function(c) c.CompanyName.Trim)
        _SmsProductLookup = smsProductList.ToLookup(Function(p) p.ProductID)
        ' HasValue is checked first because reading .Value on an empty Integer? throws
        ' InvalidOperationException.
        _SmsCompanyAccountLookup = smsCompanyAccountList.Where(Function(x) x.CompanyID.HasValue).ToLookup(Function(x) x.CompanyID.Value)
        _SmsCompanyAccountLookupByName = smsCompanyAccountList.ToLookup(Function(x) x.CompanyAccountName.Trim)
        _PcsProductLookup = pcsProductList.ToLookup(Function(x) x.fldProductCode)
        _PcsProductAdditionalLookup = pcsProductAdditionalList.ToLookup(Function(x) x.ProductCode)
        _SmsProductUnitOfMeasureLookup = smsProductUnitsOfMeasure.ToLookup(Function(x) x.ProductID)
        _SmsUnitOfMeasureLookup = smsUnitsOfMeasure.ToLookup(Function(x) x.UnitOfMeasureID)
        ' Value-tuple keys compare element by element. Two special prices with the same ProductID
        ' and CompanyID fall into the same group.
        _SmsSpecialPriceLookup = smsSpecialPriceList.ToLookup(Function(sp) (sp.ProductID, sp.CompanyID))
        _SmsProductCategoryLookup = smsProductCategoryList.ToLookup(Function(pc) pc.ProductCategoryID)
        _SmsPaymentTermsLookup = smsPaymentTermsList.ToLookup(Function(pt) pt.PaymentTermID)
        _SmsProductLocationLookup = smsProductLocationList.ToLookup(Function(pl) pl.ProductLocationID)
        _SmsSpeciesLookup = smsSpeciesList.ToLookup(Function(s) s.SpecieCode)
        _SmsProductTypeLookup = smsProductTypeList.ToLookup(Function(x) x.ProductTypeID)
        _SmsProductGroupLookup = smsProductGroupList.ToLookup(Function(pg) pg.ProductGroupID)
        _SmsProductAreaLookup = smsProductAreaList.ToLookup(Function(pg) pg.ProductAreaID)
        _SmsProductExceptionLookup = smsProductExceptionList.ToLookup(Function(pe) (pe.ProductID, pe.CompanyID))
        ' A retail special is grouped by product code together with company ID. The same product
        ' for two companies gives two separate groups.
        _PcsProductRetailSpecialLookup = pcsProductRetailSpecialList.ToLookup(Function(prs) (prs.fldProductCode, prs.fldProductRetailSpecialCompanyID))
        _PcsGradeLookup = pcsGradeList.ToLookup(Function(x) x.fldGradeCode)
        _PcsSpeciesLookup = pcsSpeciesList.ToLookup(Function(x) x.fldSpecieCode)
        _PcsPackageLookup = pcsPackageList.ToLookup(Function(x) x.fldPackageCode)
        _PcsProductTypeLookup = pcsProductTypeList.ToLookup(Function(x) x.fldProductTypeID)
        _PcsProductLocationLookup = pcsProductLocationList.ToLookup(Function(x) x.fldProductLocationID)
        _SmsProductPackagingLookup = smsProductPackagingList.ToLookup(Function(x) x.ProductPackagingID)
        _FreshoCompanyPriceLevelsLookup = freshoCompanyPriceLevelsList.ToLookup(Function(cpl) cpl.CompanyID)

    End Sub

    ''' <summary>
    ''' Checks that the address field picked by the task's CompanyAddressSource is filled in. Blank
    ''' means Nothing, empty or whitespace. For example, a company with only a postal address fails
    ''' when the source is CompanyAddress and passes when it is PostalAddress. Any other source
    ''' value always passes.
    ''' </summary>
    Private Shared Function ValidateCompanyDetails(cCompany As DbSmsCompany, tdTaskData As TaskDataUploadSystemData) As Boolean
        If tdTaskData.CompanyAddressSource = CompanyAddressSource.CompanyAddress AndAlso String.IsNullOrWhiteSpace(cCompany.CompanyAddress) Then
            Return False
        ElseIf tdTaskData.CompanyAddressSource = CompanyAddressSource.PostalAddress AndAlso String.IsNullOrWhiteSpace(cCompany.CompanyPostalAddress) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads each table one after another with sequential awaits on the two connections, so both
    ''' connections must be open and usable for the whole call. Any loader exception, or the
    ''' price-level exception below, ends the load and no instance is returned. maxPriceLevel is the
    ''' upper bound allowed for an assigned price level.
    ''' </summary>
    Public Shared Async Function LoadAsync(taskData As TaskDataUploadSystemData, pcsConn As SqlClient.SqlConnection, smsConn As SqlClient.SqlConnection, logger As IPluginLoggerService, maxPriceLevel As Integer) As Task(Of LookupDataUploadSystemData)
        Dim smsCompanyList As List(Of DbSmsCompany) = Await DbSmsCompany.LoadAllAsync(smsConn, Nothing)
        Dim smsProductList As List(Of DbSmsProduct) = Await DbSmsProduct.LoadAllAsync(smsConn, Nothing)
        Dim smsCompanyAccountList As List(Of DbSmsCompanyAccount) = Await DbSmsCompanyAccount.LoadAllAsync(smsConn, Nothing)
        Dim pcsProductList As List(Of DbPcsProduct) = Await DbPcsProduct.LoadAllAsync(pcsConn, Nothing)
        Dim pcsProductAdditionalList As List(Of DbPcsProductAdditional) = Await DbPcsProductAdditional.LoadAllAsync(pcsConn, Nothing)
        Dim smsProductUnitsOfMeasure As List(Of DbSmsProductUnitOfMeasure) = Await DbSmsProductUnitOfMeasure.LoadAllAsync(smsConn, Nothing)
        ' Units of measure, order templates and company products use LoadAllActiveAsync with True.
        ' The other tables load every row.
        Dim smsUnitsOfMeasure As List(Of DbSmsUnitOfMeasure) = Await DbSmsUnitOfMeasure.LoadAllActiveAsync(True, smsConn, Nothing)
        Dim smsOrderTemplatelist As List(Of DbSmsOrderTemplate) = Await DbSmsOrderTemplate.LoadAllActiveAsync(True, smsConn, Nothing)
        Dim smsOrderTemplateDetailList As List(Of DbSmsOrderTemplateDetail) = Await DbSmsOrderTemplateDetail.LoadAllAsync(smsConn, Nothing)
        Dim smsSpecialPriceList As List(Of SpecialPrice) = Await SpecialPrice.LoadAsync(smsConn)
        Dim smsCompanyProductList As List(Of DbSmsCompanyProduct) = Await DbSmsCompanyProduct.LoadAllActiveAsync(True, smsConn, Nothing)
        Dim smsProductCategoryList As List(Of DbSmsProductCategory) = Await DbSmsProductCategory.LoadAllAsync(smsConn, Nothing)
        Dim smsPaymentTermsList As List(Of DbSmsPaymentTerms) = Await DbSmsPaymentTerms.LoadAllAsync(smsConn, Nothing)
        Dim smsProductLocationList As List(Of DbSmsProductLocation) = Await DbSmsProductLocation.LoadAllAsync(smsConn, Nothing)
        Dim smsSpeciesList As List(Of DbSmsSpecies) = Await DbSmsSpecies.LoadAllAsync(smsConn, Nothing)
        Dim smsProductTypeList As List(Of DbSmsProductType) = Await DbSmsProductType.LoadAllAsync(smsConn, Nothing)
        Dim smsProductGroupList As List(Of DbSmsProductGroup) = Await DbSmsProductGroup.LoadAllAsync(smsConn, Nothing)
        Dim smsProductAreaList As List(Of DbSmsProductArea) = Await DbSmsProductArea.LoadAllAsync(smsConn, Nothing)
        ' Exceptions and retail specials are loaded as relevant to the current local time, read
        ' separately for each call. Both other filter arguments are Nothing.
        Dim smsProductExceptionList As List(Of DbSmsProductException) = Await DbSmsProductException.LoadAllRelevantAsync(Nothing, Nothing, Date.Now, smsConn, Nothing)
        Dim pcsProductRetailSpecialList As List(Of DbPcsProductRetailSpecial) = Await DbPcsProductRetailSpecial.LoadAllRelevantAsync(Nothing, Nothing, Date.Now, pcsConn, Nothing)
        Dim pcsGradeList As List(Of DbPcsGrade) = Await DbPcsGrade.LoadAllAsync(pcsConn, Nothing)
        Dim pcsSpeciesList As List(Of DbPcsSpecie) = Await DbPcsSpecie.LoadAllAsync(pcsConn, Nothing)
        Dim pcsPackageList As List(Of DbPcsPackage) = Await DbPcsPackage.LoadAllAsync(pcsConn, Nothing)
        Dim pcsProductTypeList As List(Of DbPcsProductType) = Await DbPcsProductType.LoadAllAsync(pcsConn, Nothing)
        Dim pcsProductLocationList As List(Of DbPcsProductLocation) = Await DbPcsProductLocation.LoadAllAsync(pcsConn, Nothing)
        Dim smsProductPackagingList As List(Of DbSmsProductPackaging) = Await DbSmsProductPackaging.LoadAllAsync(smsConn, Nothing)

        ' This list is filled only after companies have been filtered, so it lines up one-to-one
        ' with the final SmsCompanyList.
        Dim freshoCompanyPriceLevelsList As New List(Of (CompanyID As Integer, PriceLevel As Integer?))

        ' Site filtering happens only when SiteName is set and a web-order site of type "Fresho"
        ' with that name exists. Otherwise all loaded products and companies are kept.
        If Not String.IsNullOrEmpty(taskData.SiteName) Then
            Dim site As DbSmsWebOrderSite = Await DbSmsWebOrderSite.LoadByNameTypeAsync(taskData.SiteName, "Fresho", smsConn, Nothing)
            If site IsNot Nothing Then
                ' Keeps only products linked to the site. If the site has no linked products,
                ' SmsProductList ends up empty, and so does SmsProductLookup.
                Dim siteIDList As List(Of Integer) = (Await DbSmsWebOrderSiteProduct.LoadByWebOrderSiteIDAsync(site.WebOrderSiteID, smsConn, Nothing)).Select(Function(wos) wos.ProductID).ToList()
                smsProductList.RemoveAll(Function(p) Not siteIDList.Contains(p.ProductID))

                ' siteIDList is reused here to hold company IDs, and companies not linked to the
                ' site are removed in the same way.
                siteIDList = (Await DbSmsWebOrderSiteCompany.LoadByWebOrderSiteIDAsync(site.WebOrderSiteID, smsConn, Nothing)).Select(Function(wos) wos.CompanyID).ToList()
                smsCompanyList.RemoveAll(Function(c) Not siteIDList.Contains(c.CompanyID))
            End If
        End If

        ' RemoveAll returns how many companies it removed. Because this runs after the site
        ' filter, the count covers only site companies that failed ValidateCompanyDetails. The
        ' warning is skipped when logger is Nothing.
        Dim invalidCount As Integer = smsCompanyList.RemoveAll(Function(x) Not ValidateCompanyDetails(x, taskData))
        If invalidCount > 0 AndAlso logger IsNot Nothing Then
            ' Log warning of ignored companies
            logger.LogWarning(String.Format("{0} companies ignored due to data validation failure. {1} companies remain in list.", invalidCount, smsCompanyList.Count))
        End If

        ' Each company's price level is its pricing level's zero-based index in PriceLevelList
        ' plus one, ignoring Nothing entries. For example, with PriceLevelList {Nothing, 3, 5} and
        ' a company pricing level of 5, FindIndex returns 2, so the price level is 3. If the same
        ' value appears more than once, the first match wins.
        For Each cCompany In smsCompanyList
            If taskData.PriceLevelList.Any(Function(x) x IsNot Nothing AndAlso x.Value = cCompany.CompanyPricingLevel) Then
                Dim priceLevel As Integer = taskData.PriceLevelList.FindIndex(Function(x) x IsNot Nothing AndAlso x.Value = cCompany.CompanyPricingLevel) + 1

                ' The Any check above means FindIndex is never -1 here, so in practice only the
                ' upper bound can fail. In the example, a maxPriceLevel of 2 would throw and abort
                ' the whole load instead of skipping that one company.
                If priceLevel < 1 OrElse priceLevel > maxPriceLevel Then
                    Throw New IndexOutOfRangeException($"Price level {priceLevel} encountered when uploading Fresho customers. Is the task price level list defined correctly or the wrong API version used?")
                Else
                    freshoCompanyPriceLevelsList.Add((cCompany.CompanyID, priceLevel))
                End If
            Else
                ' A company whose pricing level is not in the task list still gets an entry, with
                ' Nothing as its PriceLevel, so FreshoCompanyPriceLevelsLookup returns a row for
                ' every remaining company.
                freshoCompanyPriceLevelsList.Add((cCompany.CompanyID, Nothing))
            End If
        Next

        ' The filtered lists are passed to the constructor, so the lookups built there reflect the
        ' site and validation filtering. The argument order has to match the constructor's
        ' parameters, where the account list comes before the product list.
        Return New LookupDataUploadSystemData(smsCompanyList, smsCompanyAccountList, smsProductList, pcsProductList, pcsProductAdditionalList, smsProductUnitsOfMeasure,
                                              smsUnitsOfMeasure, smsOrderTemplatelist, smsOrderTemplateDetailList, smsSpecialPriceList,
                                              smsCompanyProductList, smsProductCategoryList, smsPaymentTermsList, smsProductLocationList,
                                              smsSpeciesList, smsProductTypeList, smsProductGroupList, smsProductAreaList, smsProductExceptionList,
                                              pcsProductRetailSpecialList, pcsGradeList, pcsSpeciesList, pcsPackageList, pcsProductTypeList,
                                              pcsProductLocationList, smsProductPackagingList, freshoCompanyPriceLevelsList)
    End Function

End Class
