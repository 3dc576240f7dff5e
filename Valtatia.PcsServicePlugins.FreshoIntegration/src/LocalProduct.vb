' Holds one product's fixed data and a set of fifty mutable, nullable price levels. The fixed data
' is an ID, one object each of the Valtatia.Data types DbSmsProduct, DbPcsProduct and
' DbPcsProductAdditional, and three strings, all set once when the object is built. Callers fill
' the price levels either by property name or through the default indexed property, which maps
' level numbers 1 to 50 onto the matching PriceEx property and rejects any other number.
' AnyPriceValid reads those same fifty properties to tell whether at least one level carries a
' usable price. The indexer and AnyPriceValid each list the levels by hand, so adding or removing
' a level means editing the property list, both Select Case blocks and the validity check
' together.
Imports Valtatia.Data

''' <summary>
''' Friend, so only code in the same assembly can create or use it; it stores values and offers the
''' price check and indexer below, with no other behaviour.
''' </summary>
Friend Class LocalProduct

  ''' <summary>
  ''' These read-only properties get their values only from the constructor and then stay fixed for
  ''' the object's whole life.
  ''' </summary>
  Public ReadOnly Property ProductID As Integer
  ''' <summary>
  ''' Object references are kept exactly as passed in; the constructor makes no null checks, so any
  ''' of these may be Nothing if a caller supplies Nothing.
  ''' </summary>
  Public ReadOnly Property SMSProduct As DbSmsProduct
  Public ReadOnly Property PCSProduct As DbPcsProduct
  Public ReadOnly Property PCSProductAdditional As DbPcsProductAdditional
  ''' <summary>
  ''' Stored as passed; nothing in this class compares it with QuantityType or with any other value.
  ''' </summary>
  Public ReadOnly Property UnitOfOrderCode As String
  Public ReadOnly Property QuantityType As String
  ''' <summary>
  ''' Holds whatever message the caller supplied; this class neither builds nor inspects it, so an
  ''' empty or Nothing value is kept unchanged.
  ''' </summary>
  Public ReadOnly Property UomMismatchMessage As String

  ''' <summary>
  ''' Fifty independent nullable levels, all Nothing until set. Nothing means no price at that level
  ''' and is distinct from zero, though AnyPriceValid treats both as unusable.
  ''' </summary>
  Public Property PriceEx1 As Decimal?
  Public Property PriceEx2 As Decimal?
  Public Property PriceEx3 As Decimal?
  Public Property PriceEx4 As Decimal?
  Public Property PriceEx5 As Decimal?
  Public Property PriceEx6 As Decimal?
  Public Property PriceEx7 As Decimal?
  Public Property PriceEx8 As Decimal?
  Public Property PriceEx9 As Decimal?
  Public Property PriceEx10 As Decimal?
  Public Property PriceEx11 As Decimal?
  Public Property PriceEx12 As Decimal?
  Public Property PriceEx13 As Decimal?
  Public Property PriceEx14 As Decimal?
  Public Property PriceEx15 As Decimal?
  Public Property PriceEx16 As Decimal?
  Public Property PriceEx17 As Decimal?
  Public Property PriceEx18 As Decimal?
  Public Property PriceEx19 As Decimal?
  Public Property PriceEx20 As Decimal?
  Public Property PriceEx21 As Decimal?
  Public Property PriceEx22 As Decimal?
  Public Property PriceEx23 As Decimal?
  Public Property PriceEx24 As Decimal?
  Public Property PriceEx25 As Decimal?
  Public Property PriceEx26 As Decimal?
  Public Property PriceEx27 As Decimal?
  Public Property PriceEx28 As Decimal?
  Public Property PriceEx29 As Decimal?
  Public Property PriceEx30 As Decimal?
  Public Property PriceEx31 As Decimal?
  Public Property PriceEx32 As Decimal?
  Public Property PriceEx33 As Decimal?
  Public Property PriceEx34 As Decimal?
  Public Property PriceEx35 As Decimal?
  Public Property PriceEx36 As Decimal?
  Public Property PriceEx37 As Decimal?
  Public Property PriceEx38 As Decimal?
  Public Property PriceEx39 As Decimal?
  Public Property PriceEx40 As Decimal?
  Public Property PriceEx41 As Decimal?
  Public Property PriceEx42 As Decimal?
  Public Property PriceEx43 As Decimal?
  Public Property PriceEx44 As Decimal?
  Public Property PriceEx45 As Decimal?
  Public Property PriceEx46 As Decimal?
  Public Property PriceEx47 As Decimal?
  Public Property PriceEx48 As Decimal?
  Public Property PriceEx49 As Decimal?
  Public Property PriceEx50 As Decimal?

  ''' <summary>
  ''' Walks the levels from 1 to 50 with OrElse, so it stops at the first qualifying level. Nothing,
  ''' zero, negative values and exactly 0.005 all fail the strict greater-than test. Example:
  ''' PriceEx1 = 0.005 and PriceEx7 = 0.01 gives True, decided at level 7. If all fifty levels are
  ''' Nothing, the result is False.
  ''' </summary>
  Public ReadOnly Property AnyPriceValid As Boolean
    Get
      ' True as soon as at least one level holds a price above half a cent.
      Return (PriceEx1.HasValue AndAlso PriceEx1.Value > 0.005D) OrElse
      (PriceEx2.HasValue AndAlso PriceEx2.Value > 0.005D) OrElse
      (PriceEx3.HasValue AndAlso PriceEx3.Value > 0.005D) OrElse
      (PriceEx4.HasValue AndAlso PriceEx4.Value > 0.005D) OrElse
      (PriceEx5.HasValue AndAlso PriceEx5.Value > 0.005D) OrElse
      (PriceEx6.HasValue AndAlso PriceEx6.Value > 0.005D) OrElse
      (PriceEx7.HasValue AndAlso PriceEx7.Value > 0.005D) OrElse
      (PriceEx8.HasValue AndAlso PriceEx8.Value > 0.005D) OrElse
      (PriceEx9.HasValue AndAlso PriceEx9.Value > 0.005D) OrElse
      (PriceEx10.HasValue AndAlso PriceEx10.Value > 0.005D) OrElse
      (PriceEx11.HasValue AndAlso PriceEx11.Value > 0.005D) OrElse
      (PriceEx12.HasValue AndAlso PriceEx12.Value > 0.005D) OrElse
      (PriceEx13.HasValue AndAlso PriceEx13.Value > 0.005D) OrElse
      (PriceEx14.HasValue AndAlso PriceEx14.Value > 0.005D) OrElse
      (PriceEx15.HasValue AndAlso PriceEx15.Value > 0.005D) OrElse
      (PriceEx16.HasValue AndAlso PriceEx16.Value > 0.005D) OrElse
      (PriceEx17.HasValue AndAlso PriceEx17.Value > 0.005D) OrElse
      (PriceEx18.HasValue AndAlso PriceEx18.Value > 0.005D) OrElse
      (PriceEx19.HasValue AndAlso PriceEx19.Value > 0.005D) OrElse
      (PriceEx20.HasValue AndAlso PriceEx20.Value > 0.005D) OrElse
      (PriceEx21.HasValue AndAlso PriceEx21.Value > 0.005D) OrElse
      (PriceEx22.HasValue AndAlso PriceEx22.Value > 0.005D) OrElse
      (PriceEx23.HasValue AndAlso PriceEx23.Value > 0.005D) OrElse
      (PriceEx24.HasValue AndAlso PriceEx24.Value > 0.005D) OrElse
      (PriceEx25.HasValue AndAlso PriceEx25.Value > 0.005D) OrElse
      (PriceEx26.HasValue AndAlso PriceEx26.Value > 0.005D) OrElse
      (PriceEx27.HasValue AndAlso PriceEx27.Value > 0.005D) OrElse
      (PriceEx28.HasValue AndAlso PriceEx28.Value > 0.005D) OrElse
      (PriceEx29.HasValue AndAlso PriceEx29.Value > 0.005D) OrElse
      (PriceEx30.HasValue AndAlso PriceEx30.Value > 0.005D) OrElse
      (PriceEx31.HasValue AndAlso PriceEx31.Value > 0.005D) OrElse
      (PriceEx32.HasValue AndAlso PriceEx32.Value > 0.005D) OrElse
      (PriceEx33.HasValue AndAlso PriceEx33.Value > 0.005D) OrElse
      (PriceEx34.HasValue AndAlso PriceEx34.Value > 0.005D) OrElse
      (PriceEx35.HasValue AndAlso PriceEx35.Value > 0.005D) OrElse
      (PriceEx36.HasValue AndAlso PriceEx36.Value > 0.005D) OrElse
      (PriceEx37.HasValue AndAlso PriceEx37.Value > 0.005D) OrElse
      (PriceEx38.HasValue AndAlso PriceEx38.Value > 0.005D) OrElse
      (PriceEx39.HasValue AndAlso PriceEx39.Value > 0.005D) OrElse
      (PriceEx40.HasValue AndAlso PriceEx40.Value > 0.005D) OrElse
      (PriceEx41.HasValue AndAlso PriceEx41.Value > 0.005D) OrElse
      (PriceEx42.HasValue AndAlso PriceEx42.Value > 0.005D) OrElse
      (PriceEx43.HasValue AndAlso PriceEx43.Value > 0.005D) OrElse
      (PriceEx44.HasValue AndAlso PriceEx44.Value > 0.005D) OrElse
      (PriceEx45.HasValue AndAlso PriceEx45.Value > 0.005D) OrElse
      (PriceEx46.HasValue AndAlso PriceEx46.Value > 0.005D) OrElse
      (PriceEx47.HasValue AndAlso PriceEx47.Value > 0.005D) OrElse
      (PriceEx48.HasValue AndAlso PriceEx48.Value > 0.005D) OrElse
      (PriceEx49.HasValue AndAlso PriceEx49.Value > 0.005D) OrElse
      (PriceEx50.HasValue AndAlso PriceEx50.Value > 0.005D)
    End Get
  End Property

  ''' <summary>
  ''' Access to PricesEx fields by index number
  ''' </summary>
  ''' <param name="intLevel" ></param>
  ''' <remarks>
  ''' Usage: indexed property.
  ''' </remarks>
  Default Public Property PricesEx(intLevel As Integer) As Decimal?
    Get
      ' Level numbers are one-based and match the property suffix, so reading level 3 returns
      ' PriceEx3. A level that was never set returns Nothing rather than throwing.
      Select Case intLevel
        Case 1
          Return PriceEx1
        Case 2
          Return PriceEx2
        Case 3
          Return PriceEx3
        Case 4
          Return PriceEx4
        Case 5
          Return PriceEx5
        Case 6
          Return PriceEx6
        Case 7
          Return PriceEx7
        Case 8
          Return PriceEx8
        Case 9
          Return PriceEx9
        Case 10
          Return PriceEx10
        Case 11
          Return PriceEx11
        Case 12
          Return PriceEx12
        Case 13
          Return PriceEx13
        Case 14
          Return PriceEx14
        Case 15
          Return PriceEx15
        Case 16
          Return PriceEx16
        Case 17
          Return PriceEx17
        Case 18
          Return PriceEx18
        Case 19
          Return PriceEx19
        Case 20
          Return PriceEx20
        Case 21
          Return PriceEx21
        Case 22
          Return PriceEx22
        Case 23
          Return PriceEx23
        Case 24
          Return PriceEx24
        Case 25
          Return PriceEx25
        Case 26
          Return PriceEx26
        Case 27
          Return PriceEx27
        Case 28
          Return PriceEx28
        Case 29
          Return PriceEx29
        Case 30
          Return PriceEx30
        Case 31
          Return PriceEx31
        Case 32
          Return PriceEx32
        Case 33
          Return PriceEx33
        Case 34
          Return PriceEx34
        Case 35
          Return PriceEx35
        Case 36
          Return PriceEx36
        Case 37
          Return PriceEx37
        Case 38
          Return PriceEx38
        Case 39
          Return PriceEx39
        Case 40
          Return PriceEx40
        Case 41
          Return PriceEx41
        Case 42
          Return PriceEx42
        Case 43
          Return PriceEx43
        Case 44
          Return PriceEx44
        Case 45
          Return PriceEx45
        Case 46
          Return PriceEx46
        Case 47
          Return PriceEx47
        Case 48
          Return PriceEx48
        Case 49
          Return PriceEx49
        Case 50
          Return PriceEx50
        Case Else
          ' Any number outside 1 to 50, such as 0 or 51, throws instead of returning Nothing, so
          ' callers looping over levels must keep the loop within that range.
          Throw New IndexOutOfRangeException($"Invalid price level {intLevel}")
      End Select
    End Get
    Set(value As Decimal?)
      ' The setter uses the same one-based mapping as the getter, so writing 4.5 to level 12 and
      ' then reading PriceEx12 gives 4.5. Assigning Nothing clears a level back to no price.
      Select Case intLevel
        Case 1
          PriceEx1 = value
        Case 2
          PriceEx2 = value
        Case 3
          PriceEx3 = value
        Case 4
          PriceEx4 = value
        Case 5
          PriceEx5 = value
        Case 6
          PriceEx6 = value
        Case 7
          PriceEx7 = value
        Case 8
          PriceEx8 = value
        Case 9
          PriceEx9 = value
        Case 10
          PriceEx10 = value
        Case 11
          PriceEx11 = value
        Case 12
          PriceEx12 = value
        Case 13
          PriceEx13 = value
        Case 14
          PriceEx14 = value
        Case 15
          PriceEx15 = value
        Case 16
          PriceEx16 = value
        Case 17
          PriceEx17 = value
        Case 18
          PriceEx18 = value
        Case 19
          PriceEx19 = value
        Case 20
          PriceEx20 = value
        Case 21
          PriceEx21 = value
        Case 22
          PriceEx22 = value
        Case 23
          PriceEx23 = value
        Case 24
          PriceEx24 = value
        Case 25
          PriceEx25 = value
        Case 26
          PriceEx26 = value
        Case 27
          PriceEx27 = value
        Case 28
          PriceEx28 = value
        Case 29
          PriceEx29 = value
        Case 30
          PriceEx30 = value
        Case 31
          PriceEx31 = value
        Case 32
          PriceEx32 = value
        Case 33
          PriceEx33 = value
        Case 34
          PriceEx34 = value
        Case 35
          PriceEx35 = value
        Case 36
          PriceEx36 = value
        Case 37
          PriceEx37 = value
        Case 38
          PriceEx38 = value
        Case 39
          PriceEx39 = value
        Case 40
          PriceEx40 = value
        Case 41
          PriceEx41 = value
        Case 42
          PriceEx42 = value
        Case 43
          PriceEx43 = value
        Case 44
          PriceEx44 = value
        Case 45
          PriceEx45 = value
        Case 46
          PriceEx46 = value
        Case 47
          PriceEx47 = value
        Case 48
          PriceEx48 = value
        Case 49
          PriceEx49 = value
        Case 50
          PriceEx50 = value
        Case Else
          ' An out-of-range write throws before any assignment happens, so a bad index leaves
          ' every price level unchanged.
          Throw New IndexOutOfRangeException($"Invalid price level {intLevel}")
      End Select
    End Set
  End Property

  ''' <summary>
  ''' Takes every fixed value in one call because the read-only properties have no setters. Price
  ''' levels are not parameters; they start as Nothing and must be filled afterwards.
  ''' </summary>
  Public Sub New(productID As Integer, smsProduct As DbSmsProduct,
                 pcsProduct As DbPcsProduct, pcsProductAdditional As DbPcsProductAdditional,
                 unitOfOrderCode As String, quantityType As String, uomMismatchMessage As String)
    ' Sets each read-only property through the underscore-prefixed backing field that Visual Basic
    ' gives every auto-property. Values are stored as passed, with no validation, trimming or
    ' copying of the referenced objects.
    Me._ProductID = productID
    Me._SMSProduct = smsProduct
    Me._PCSProduct = pcsProduct
    Me._PCSProductAdditional = pcsProductAdditional
    Me._UnitOfOrderCode = unitOfOrderCode
    Me._QuantityType = quantityType
    Me._UomMismatchMessage = uomMismatchMessage
  End Sub

End Class
