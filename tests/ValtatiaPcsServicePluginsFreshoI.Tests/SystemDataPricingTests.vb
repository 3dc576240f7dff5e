Imports System.IO
Imports System.Reflection
Imports Valtatia.PcsServicePlugins.FreshoIntegration
Imports Valtatia.PcsServicePlugins.SharedLibrary

''' <summary>
''' The system data upload's price rules, on lookup data built in memory and a local upload folder.
''' </summary>
Public Class SystemDataPricingTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a fresh instance for each test, so each test writes its upload files into a
    ''' temp folder of its own, which Dispose then removes.
    ''' </summary>
    Private ReadOnly m_strFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nothing in this class creates the folder, so it exists only if an upload wrote into it;
        ' the check keeps Dispose from throwing when nothing did.
        If Directory.Exists(m_strFolder) Then Directory.Delete(m_strFolder, True)
    End Sub

    ''' <summary>
    ''' A V2 upload with the price levels Base (SMS level 0) and Trade (SMS level 1), over the given
    ''' lookup lists (named as the lookup data's constructor names them; the others empty).
    ''' </summary>
    Private Function CreateUpload(dicLists As Dictionary(Of String, Object)) As BusinessLogicV2
        Dim paramsService As New PcsServiceHost.ParamsService()
        ' The Local file system with this Path sends the upload's files into the per-test folder
        ' that ReadUpload reads back; the two price level entries are the Base and Trade columns
        ' the product test expects.
        Dim tdTaskData = TaskDataUploadSystemData.Load(New Dictionary(Of String, String) From {{"FileSystem", "Local"}, {"Path", m_strFolder},
            {"PriceLevelList", "[{""FreshoPriceLevelName"":""Base"",""Value"":0},{""FreshoPriceLevelName"":""Trade"",""Value"":1}]"}}, paramsService)
        ' Single throws unless the lookup class has exactly one non-public instance constructor,
        ' so adding a second one breaks this helper.
        Dim ciLookups = GetType(LookupDataUploadSystemData).GetConstructors(BindingFlags.NonPublic Or BindingFlags.Instance).Single()
        ' Each constructor parameter is matched by its exact name to a key of dicLists and any
        ' other gets a new empty instance of its type, so a renamed parameter quietly turns test
        ' data into an empty list.
        Dim ldLookups = ciLookups.Invoke(ciLookups.GetParameters().Select(Function(p) If(dicLists.ContainsKey(p.Name), dicLists(p.Name), Activator.CreateInstance(p.ParameterType))).ToArray())
        Dim blUpload As New BusinessLogicV2(New PcsServiceHost.LoggerService("test"), Nothing, tdTaskData)
        ' The field is looked up on BusinessLogic, where it is declared, because reflection on the
        ' derived type does not return a base class's private fields; the upload then runs on the
        ' lists built above.
        GetType(BusinessLogic).GetField("_lookups", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(blUpload, ldLookups)
        Return blUpload
    End Function

    Private Shared Function Special(intCompanyID As Integer?, intProductID As Integer, decPrice As Decimal) As SpecialPrice
        ' The non-public constructor takes company, product and price in that order; the product
        ' test passes Nothing as the company for a special tied to no customer.
        Return DirectCast(Activator.CreateInstance(GetType(SpecialPrice), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {intCompanyID, intProductID, decPrice}, Nothing), SpecialPrice)
    End Function

    Private Shared Function Products() As List(Of DbSmsProduct)
        Return New List(Of DbSmsProduct) From {
            New DbSmsProduct With {.ProductID = 1, .ProductPLUCode = "P1", .ProductPrice = 10.5D, .PriceLvl1 = 9.75D},
            New DbSmsProduct With {.ProductID = 2, .ProductPLUCode = "P2", .ProductPrice = 4.2D, .PriceLvl1 = 4D},
            New DbSmsProduct With {.ProductID = 3, .ProductPLUCode = "P3", .ProductPrice = 0D},
            New DbSmsProduct With {.ProductID = 4, .ProductPLUCode = "P4", .ProductPrice = 8D, .ProductInactive = True},
            New DbSmsProduct With {.ProductID = 5, .ProductPLUCode = "P5", .ProductPrice = 16D, .PriceLvl1 = 15D}}
    End Function

    Private Function ReadUpload(strFolder As String) As String()
        ' Single fails the test if the upload wrote no file or more than one into that subfolder.
        Return File.ReadAllLines(Directory.GetFiles(Path.Combine(m_strFolder, strFolder)).Single())
    End Function

    <Fact>
    Public Async Function ProductPricesComeFromEachLevelLoweredByGlobalSpecials() As Task
        Dim blUpload = CreateUpload(New Dictionary(Of String, Object) From {{"smsProductList", Products()}, {"smsSpecialPriceList", New List(Of SpecialPrice) From {Special(Nothing, 2, 3.9D)}}})

        ' Worked: P2's Base 4.2 and Trade 4 both exceed the 3.9 special, so both become 3.9, while
        ' P1 and P5 have no special and keep their own levels; only the first three columns are
        ' compared.
        Await blUpload.DoFreshoProductUploadAsync()

        ' Priceless (P3) and inactive (P4) products are left out.
        Assert.Equal({"Base,Trade,product_code", "10.5,9.75,P1", "3.9,3.9,P2", "16,15,P5"}, ReadUpload("product_availability_standard_pricing/purge_and_replace").Select(Function(l) String.Join(",", l.Split(","c).Take(3))))
    End Function

    <Fact>
    Public Async Function CustomerPricesTakeExceptionsAndOnlyLowerSpecials() As Task
        ' Company 42 gets price level 2, which the PriceLevelList does not define; its exception
        ' prices P1 at 9 under the Base 10.5, the 3.5 special undercuts P2's 4.2, and the 20
        ' special is above P5's 16.
        Dim blUpload = CreateUpload(New Dictionary(Of String, Object) From {
            {"smsProductList", Products()},
            {"smsCompanyList", New List(Of DbSmsCompany) From {New DbSmsCompany With {.CompanyID = 42, .CompanyCode = "C42", .CompanyName = "Cafe One"}}},
            {"freshoCompanyPriceLevelsList", New List(Of (CompanyID As Integer, PriceLevel As Integer?)) From {(42, 2)}},
            {"smsProductExceptionList", New List(Of DbSmsProductException) From {New DbSmsProductException With {.ProductID = 1, .CompanyID = 42, .ExceptionPrice = 9D}}},
            {"smsSpecialPriceList", New List(Of SpecialPrice) From {Special(42, 2, 3.5D), Special(42, 5, 20D)}}})

        Await blUpload.DoFreshoPerCustomerPricingUploadAsync()

        ' Fields 1, 2 and 4 are compared; the customer code written is the company ID 42, and no
        ' P5 row appears because its special would raise the price.
        Assert.Equal({"customer_code,product_code,price_ex_tax", "42,P1,9", "42,P2,3.5"}, ReadUpload("customer_specific_pricing").Select(Function(l) l.Split(","c)).Select(Function(a) $"{a(1)},{a(2)},{a(4)}"))
    End Function

End Class
