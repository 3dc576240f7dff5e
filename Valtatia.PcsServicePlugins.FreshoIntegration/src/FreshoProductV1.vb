' Holds a product's eight price levels as CSV columns named by attributes and exposes them by
' number through an overridden default indexed property. Level one is a required Decimal, while
' levels two to eight are nullable and carry CsvIgnoreIfAllNulls. The indexer maps numbers 1 to 8
' onto the matching fields and throws for any other number.
Imports System.Xml.Serialization
Imports Valtatia.Data

Friend Class FreshoProductV1
    Inherits FreshoProduct


    <CsvColumnName("level_1")>
    Public Property PriceLvl1 As Decimal


    <CsvColumnName("level_2")>
    <CsvIgnoreIfAllNulls>
    Public Property PriceLvl2 As Decimal?


    <CsvColumnName("level_3")>
    <CsvIgnoreIfAllNulls>
    Public Property PriceLvl3 As Decimal?


    <CsvColumnName("level_4")>
    <CsvIgnoreIfAllNulls>
    Public Property PriceLvl4 As Decimal?


    <CsvColumnName("level_5")>
    <CsvIgnoreIfAllNulls>
    Public Property PriceLvl5 As Decimal?


    <CsvColumnName("level_6")>
    <CsvIgnoreIfAllNulls>
    Public Property PriceLvl6 As Decimal?


    <CsvColumnName("level_7")>
    <CsvIgnoreIfAllNulls>
    Public Property PriceLvl7 As Decimal?


    <CsvColumnName("level_8")>
    <CsvIgnoreIfAllNulls>
    Public Property PriceLvl8 As Decimal?

    ''' <summary>
    ''' As the default property, it lets callers write product(3) to reach PriceLvl3. A level such
    ''' as 0 or 9 throws IndexOutOfRangeException in both the getter and the setter.
    ''' </summary>
    <CsvIgnore>
    Default Friend Overrides Property Price(intLevel As Integer) As Decimal?
        Get
            Select Case intLevel
                Case 1
                    ' Decimal widens to Decimal?, so level 1 never reads as Nothing.
                    Return PriceLvl1
                Case 2
                    Return PriceLvl2
                Case 3
                    Return PriceLvl3
                Case 4
                    Return PriceLvl4
                Case 5
                    Return PriceLvl5
                Case 6
                    Return PriceLvl6
                Case 7
                    Return PriceLvl7
                Case 8
                    Return PriceLvl8
                Case Else
                    Throw New IndexOutOfRangeException(String.Format("Invalid price level {0} trying to read Fresho product price", intLevel))
            End Select
        End Get

        Set(value As Decimal?)
            Select Case intLevel
                Case 1
                    ' PriceLvl1 is not nullable, so .Value is taken. Assigning Nothing to level 1
                    ' throws InvalidOperationException rather than storing zero.
                    PriceLvl1 = value.Value
                Case 2
                    PriceLvl2 = value
                Case 3
                    PriceLvl3 = value
                Case 4
                    PriceLvl4 = value
                Case 5
                    PriceLvl5 = value
                Case 6
                    PriceLvl6 = value
                Case 7
                    PriceLvl7 = value
                Case 8
                    PriceLvl8 = value
                Case Else
                    Throw New IndexOutOfRangeException(String.Format("Invalid price level {0} trying to read Fresho product price", intLevel))
            End Select
        End Set
    End Property
End Class
