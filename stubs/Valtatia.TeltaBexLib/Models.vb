' Stand-in for the JD* models of the maker's Valtatia.TeltaBexLib: the records the TeltaBex API returns as JSON,
' with the fields the plug-ins read.

Public Class JDCarton
    Public Property CartonID As Long
    Public Property Barcode As String
    Public Property ProductID As String
    Public Property AusmeatPieces As Integer?
    Public Property NominalWeight As Decimal?
    Public Property GrossWeight As Decimal?
    Public Property ProducedDate As Date?
    Public Property SlaughterDate As Date?
    Public Property DispatchTime As Date?
    Public Property LastTransaction As Date?
    Public Property IsAvailable As Boolean?
    Public Property IsDeleted As Boolean?
    Public Property SalesOrderNo As Integer?
    Public Property SalesOrderLine As Integer?
End Class

Public Class JDLot
    Public Property LotName As String
    Public Property LotKillDate As Date?
    Public Property CurrentHead As Integer?
    Public Property TailtagOrPIC As String
    Public Property Bodies As New List(Of JDLotBody)
End Class

Public Class JDLotBody
    Public Property BodyID As Integer?
    Public Property KillDate As Date?
    Public Property RFID As String
    Public Property Sex As String
    Public Property Grade As String
    Public Property Dentition As Integer?
    Public Property Ossification As Short?
    Public Property Marbling As String
    Public Property MeatColour As String
    Public Property LeftBruise As Integer?
    Public Property RightBruise As Integer?
    Public Property LeftP8Fat As Decimal?
    Public Property RightP8Fat As Decimal?
    Public Property BleedWeight As Decimal?
    Public Property BodyHotWeight As Decimal?
    Public Property BodyColdWeight As Decimal?
    Public Property LeftColdWeight As Decimal?
    Public Property RightColdWeight As Decimal?
End Class

Public Class JDOrder
    Public Property OrderNo As Integer?
    Public Property OrderName As String
    Public Property BuyerReference As String
    Public Property OrderStatusText As String
    Public Property OrderCreatedDateTime As Date?
    Public Property Lines As New List(Of JDOrderLine)
End Class

Public Class JDOrderLine
    Public Property OrderLineNo As Integer?
    Public Property ProductID As String
    Public Property MaxAmount As Integer?
    Public Property CurrAmount As Integer?
    Public Property ShippedAmount As Integer?
    Public Property CurrentNominal As Decimal?
    Public Property MinProdDate As Date?
    Public Property MaxProdDate As Date?
End Class

Public Class JDProduct
    Public Property ProductID As String
    Public Property GTIN As String
    Public Property ProductName As String
    Public Property ShortName As String
    Public Property FullDescription As String
    Public Property Active As String
    Public Property RefrigerationCode As String
    Public Property HalalStatus As String
    Public Property ExpiryMethod As String
    Public Property ExpiryValue As Integer?
    Public Property LastModified As Date?
End Class
