''' <summary>
''' Pairs a customer ID and a product ID with a LocalProduct and a PriceEx amount. The constructor
''' fixes the two IDs and the product reference for the life of the object. PriceEx is the only
''' value that can be set afterwards, so a price can change without rebuilding the pairing.
''' </summary>
Friend Class CustomerPrice

#Region "Properties"
  Private _CustomerID As Integer
  Public ReadOnly Property CustomerID As Integer
    Get
      Return _CustomerID
    End Get
  End Property

  Private _ProductID As Integer
  Public ReadOnly Property ProductID As Integer
    Get
      Return _ProductID
    End Get
  End Property

  Private _LocalProduct As LocalProduct
  Public ReadOnly Property LocalProduct As LocalProduct
    Get
      Return _LocalProduct
    End Get
  End Property

  Private _PriceEx As Decimal
  Public Property PriceEx As Decimal
    Get
      Return _PriceEx
    End Get
    Set(value As Decimal)
      _PriceEx = value
    End Set
  End Property
#End Region

#Region "Constructors"
  Public Sub New(ByVal intCustomerID As Integer, ByVal intProductID As Integer, lpLocalProduct As LocalProduct,
                 ByVal decPriceEx As Decimal)
    _CustomerID = intCustomerID
    _ProductID = intProductID
    _LocalProduct = lpLocalProduct
    Me.PriceEx = decPriceEx
  End Sub

#End Region

End Class
