' Holds the settings for an order download task: a remote file-system connection and the rules for
' turning downloaded orders into orders, companies and lines. Load is the only way to build an
' instance. It starts from the property initializers and asks IPluginParamsService for each
' setting by its property name, passing the current value as the fallback. It then attaches the
' raw dictionary so that keys it doesn't read are still available.
Imports PlantControlSystem.Service.DataContracts

Friend Class TaskDataDownloadOrders

    ''' <summary>
    ''' Host, Port, User, Pass and Path describe the remote location; Port starts at 22 and Path at
    ''' a relative folder name.
    ''' </summary>
    Public Property FileSystem As FileSystem = FileSystem.SFTP

    Public Property Host As String = String.Empty
    Public Property Port As Integer = 22
    Public Property User As String = String.Empty
    Public Property Pass As String = String.Empty
    Public Property Path As String = "fresho_orders"

    Public Property CompanyIdentity As OrderDownloadCompanyIdentity = OrderDownloadCompanyIdentity.CompanyID
    ''' <summary>
    ''' Each instance gets its own one-element list, so changing one task's list doesn't touch
    ''' another's.
    ''' </summary>
    Public Property ProductIdentitySearchList As List(Of ProductIdentity) = New List(Of ProductIdentity)({ProductIdentity.SMSProductPLU})
    Public Property DisableActiveCheck As Boolean = False
    ''' <summary>
    ''' EmployeeCode and SalesRepCode both default to -1 when no parameter is given.
    ''' </summary>
    Public Property EmployeeCode As Integer = -1
    Public Property SalesRepCode As Integer = -1
    Public Property OrderLocation As String = String.Empty
    Public Property OrderSource As String = "Fresho"
    Public Property OrderNote As String = String.Empty
    Public Property OrderLineNote As String = String.Empty
    Public Property OrderApprove As Boolean = False
    Public Property OrderItemTypeSource As OrderItemTypeSource = OrderItemTypeSource.SMSDefault
    Public Property OrderItemTypeStaticWeightBased As String = "KILO"
    Public Property OrderItemTypeStaticNonWeightBased As String = "EACH"
    Public Property OrderDeliveryOverride As Boolean = True
    Public Property CreateCompanyIfNotFound As Boolean = False
    Public Property CompanyCodePrefix As String = String.Empty
    Public Property CreateCompanySMSPriceLevel As Short = 0
    ''' <summary>
    ''' Typed Object, so Load has to give GetParam an explicit Of Object type argument.
    ''' </summary>
    Public Property CreateCompanySMSCompanyTypeDesc As Object = "N/A"
    ''' <summary>
    ''' Grouped by State, so one state can carry several entries. This stays Nothing when the
    ''' parameter is not supplied.
    ''' </summary>
    Public Property StateLocationMapping As ILookup(Of String, TaskDataStateLocationMapping)
    ''' <summary>
    ''' Has no initializer, so it is Nothing unless the parameters provide it.
    ''' </summary>
    Public Property IgnoreFreshoProductCodes As List(Of String)
    Public Property OrderLinePriceSource As OrderLinePriceSource = OrderLinePriceSource.SmsPrice
    ''' <summary>
    ''' Set to the same dictionary passed to Load, not a copy.
    ''' </summary>
    Public Property ExtraParams As Dictionary(Of String, String)

    ''' <summary>
    ''' Private, so callers must go through Load.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each setting is read once, in declaration order, and each read falls back to that property's
    ''' current default.
    ''' </summary>
    Public Shared Function Load(parameters As Dictionary(Of String, String), params As IPluginParamsService) As TaskDataDownloadOrders
        Dim result As New TaskDataDownloadOrders
        result.FileSystem = params.GetParam(parameters, NameOf(FileSystem), result.FileSystem)
        result.Host = params.GetParam(parameters, NameOf(Host), result.Host)
        result.Port = params.GetParam(parameters, NameOf(Port), result.Port)
        result.User = params.GetParam(parameters, NameOf(User), result.User)
        result.Pass = params.GetParam(parameters, NameOf(Pass), result.Pass)
        result.Path = params.GetParam(parameters, NameOf(Path), result.Path)
        result.CompanyIdentity = params.GetParam(parameters, NameOf(CompanyIdentity), result.CompanyIdentity)
        result.ProductIdentitySearchList = params.GetParam(parameters, NameOf(ProductIdentitySearchList), result.ProductIdentitySearchList)
        result.DisableActiveCheck = params.GetParam(parameters, NameOf(DisableActiveCheck), result.DisableActiveCheck)
        result.EmployeeCode = params.GetParam(parameters, NameOf(EmployeeCode), result.EmployeeCode)
        result.SalesRepCode = params.GetParam(parameters, NameOf(SalesRepCode), result.SalesRepCode)
        result.OrderLocation = params.GetParam(parameters, NameOf(OrderLocation), result.OrderLocation)
        result.OrderSource = params.GetParam(parameters, NameOf(OrderSource), result.OrderSource)
        result.OrderNote = params.GetParam(parameters, NameOf(OrderNote), result.OrderNote)
        result.OrderLineNote = params.GetParam(parameters, NameOf(OrderLineNote), result.OrderLineNote)
        result.OrderApprove = params.GetParam(parameters, NameOf(OrderApprove), result.OrderApprove)
        result.OrderItemTypeSource = params.GetParam(parameters, NameOf(OrderItemTypeSource), result.OrderItemTypeSource)
        result.OrderItemTypeStaticWeightBased = params.GetParam(parameters, NameOf(OrderItemTypeStaticWeightBased), result.OrderItemTypeStaticWeightBased)
        result.OrderItemTypeStaticNonWeightBased = params.GetParam(parameters, NameOf(OrderItemTypeStaticNonWeightBased), result.OrderItemTypeStaticNonWeightBased)
        result.OrderDeliveryOverride = params.GetParam(parameters, NameOf(OrderDeliveryOverride), result.OrderDeliveryOverride)
        result.CreateCompanyIfNotFound = params.GetParam(parameters, NameOf(CreateCompanyIfNotFound), result.CreateCompanyIfNotFound)
        result.CompanyCodePrefix = params.GetParam(parameters, NameOf(CompanyCodePrefix), result.CompanyCodePrefix)
        result.CreateCompanySMSPriceLevel = params.GetParam(parameters, NameOf(CreateCompanySMSPriceLevel), result.CreateCompanySMSPriceLevel)
        result.CreateCompanySMSCompanyTypeDesc = params.GetParam(Of Object)(parameters, NameOf(CreateCompanySMSCompanyTypeDesc), result.CreateCompanySMSCompanyTypeDesc)
        ' The fallback is Nothing and ?. carries it through, so a missing parameter leaves the
        ' lookup Nothing instead of throwing. For example, entries (A, L1), (A, L2) and (B, L3)
        ' give lookup("A") = [L1, L2]. An absent key such as "C" gives an empty sequence.
        result.StateLocationMapping = params.GetParam(Of List(Of TaskDataStateLocationMapping))(parameters, NameOf(StateLocationMapping), Nothing)?.ToLookup(Function(x) x.State)
        result.IgnoreFreshoProductCodes = params.GetParam(parameters, NameOf(IgnoreFreshoProductCodes), result.IgnoreFreshoProductCodes)
        result.OrderLinePriceSource = params.GetParam(parameters, NameOf(OrderLinePriceSource), result.OrderLinePriceSource)
        result.ExtraParams = parameters
        Return result
    End Function

    ''' <summary>
    ''' One row of the state mapping: the State it is grouped by and the OrderLocation for that
    ''' state.
    ''' </summary>
    Public Class TaskDataStateLocationMapping
        Public Property State As String
        Public Property OrderLocation As String
    End Class

End Class
