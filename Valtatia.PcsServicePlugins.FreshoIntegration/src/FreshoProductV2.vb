' Holds one Fresho product row with fifty numbered price-level columns and a recommended retail
' price, each property tagged with its CSV heading. The Price default indexer maps a level number
' from 1 to 50 onto the matching property, so callers can loop over levels instead of naming each
' property. Level 1 is a plain Decimal and so always has a value. Levels 2 to 50 and RRP are
' nullable, so a level that is never filled stays Nothing. The class inherits FreshoProduct and
' overrides its Price indexer, which is itself marked CsvIgnore.
Imports Valtatia.Data.UDT

''' <summary>
''' Represents Fresho product data in v2 format, with multiple price levels.
''' </summary>
''' <remarks>
''' This class is designed with the 'V2' top price list in mind, where a single product can have 
''' several price levels. Each price level can have a different price set for it. However, 
''' customer price lists do not need to (and usually do not) differentiate prices for all 
''' available product variations. If only one price is specified in a customer price list for 
''' a product, then the same price should be applied for all customer-specific price levels for 
''' that product. This is achieved by filling in data from a customer price list into this class,
''' starting from level 1. Essentially, every price level is filled in one level higher than in
''' the original customer price list data, except that the highest customer price level data 
''' will fill the top Fresho price level.
''' </remarks>
Friend Class FreshoProductV2
    Inherits FreshoProduct

    ''' <summary>
    ''' Level 1 is the only non-nullable level, so a new object holds 0 here rather than Nothing,
    ''' and the setter in Price demands a value for it. It is tagged with the heading level_1 and,
    ''' unlike the other levels, has no CsvIgnoreIfAllNulls.
    ''' </summary>
    <CsvColumnName("level_1")>
    Public Property PriceLvl1 As Decimal
    ''' <summary>
    ''' Levels 2 to 50 are nullable, and each carries CsvIgnoreIfAllNulls alongside its level_N
    ''' heading. A level that is never assigned stays Nothing. Adding a level means adding a
    ''' property here and a matching Case in both the getter and the setter of Price, since the
    ''' indexer has no other route to these properties.
    ''' </summary>
    <CsvColumnName("level_2"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl2 As Decimal?
    <CsvColumnName("level_3"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl3 As Decimal?
    <CsvColumnName("level_4"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl4 As Decimal?
    <CsvColumnName("level_5"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl5 As Decimal?
    <CsvColumnName("level_6"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl6 As Decimal?
    <CsvColumnName("level_7"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl7 As Decimal?
    <CsvColumnName("level_8"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl8 As Decimal?
    <CsvColumnName("level_9"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl9 As Decimal?
    <CsvColumnName("level_10"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl10 As Decimal?
    <CsvColumnName("level_11"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl11 As Decimal?
    <CsvColumnName("level_12"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl12 As Decimal?
    <CsvColumnName("level_13"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl13 As Decimal?
    <CsvColumnName("level_14"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl14 As Decimal?
    <CsvColumnName("level_15"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl15 As Decimal?
    <CsvColumnName("level_16"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl16 As Decimal?
    <CsvColumnName("level_17"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl17 As Decimal?
    <CsvColumnName("level_18"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl18 As Decimal?
    <CsvColumnName("level_19"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl19 As Decimal?
    <CsvColumnName("level_20"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl20 As Decimal?
    <CsvColumnName("level_21"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl21 As Decimal?
    <CsvColumnName("level_22"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl22 As Decimal?
    <CsvColumnName("level_23"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl23 As Decimal?
    <CsvColumnName("level_24"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl24 As Decimal?
    <CsvColumnName("level_25"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl25 As Decimal?
    <CsvColumnName("level_26"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl26 As Decimal?
    <CsvColumnName("level_27"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl27 As Decimal?
    <CsvColumnName("level_28"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl28 As Decimal?
    <CsvColumnName("level_29"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl29 As Decimal?
    <CsvColumnName("level_30"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl30 As Decimal?
    <CsvColumnName("level_31"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl31 As Decimal?
    <CsvColumnName("level_32"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl32 As Decimal?
    <CsvColumnName("level_33"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl33 As Decimal?
    <CsvColumnName("level_34"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl34 As Decimal?
    <CsvColumnName("level_35"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl35 As Decimal?
    <CsvColumnName("level_36"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl36 As Decimal?
    <CsvColumnName("level_37"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl37 As Decimal?
    <CsvColumnName("level_38"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl38 As Decimal?
    <CsvColumnName("level_39"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl39 As Decimal?
    <CsvColumnName("level_40"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl40 As Decimal?
    <CsvColumnName("level_41"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl41 As Decimal?
    <CsvColumnName("level_42"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl42 As Decimal?
    <CsvColumnName("level_43"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl43 As Decimal?
    <CsvColumnName("level_44"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl44 As Decimal?
    <CsvColumnName("level_45"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl45 As Decimal?
    <CsvColumnName("level_46"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl46 As Decimal?
    <CsvColumnName("level_47"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl47 As Decimal?
    <CsvColumnName("level_48"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl48 As Decimal?
    <CsvColumnName("level_49"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl49 As Decimal?
    ''' <summary>
    ''' Level 50 is the highest level the Price indexer reaches, and asking for 51 or above throws.
    ''' It is also the last numbered price this class stores.
    ''' </summary>
    <CsvColumnName("level_50"), CsvIgnoreIfAllNulls>
    Public Overloads Property PriceLvl50 As Decimal?
    ''' <summary>
    ''' RRP, tagged rrp, sits outside the numbered scheme. Price never reads or writes it, so it has
    ''' to be set through this property directly.
    ''' </summary>
    <CsvColumnName("rrp"), CsvIgnoreIfAllNulls>
    Public Overloads Property RRP As Decimal?

    ''' <summary>
    ''' Gets or sets the price at a given price list level applicable to the product variation represented by this object.
    ''' Uses PlantControlSystem's numbering convention where the lowest price level is 1, with no upper bound.
    ''' </summary>
    <CsvIgnore>
    Default Friend Overrides Property Price(intLevel As Integer) As Decimal?
        Get
            ' The getter maps the level number straight onto a property with no offset, so
            ' Price(3) returns PriceLvl3. Any shift between customer levels and Fresho levels has
            ' to happen in the caller before it indexes here.
            Select Case intLevel
                ' PriceLvl1 widens from Decimal to Decimal?, so reading level 1 never yields
                ' Nothing. An unassigned level 1 reads as 0, which callers can't tell apart from a
                ' real zero price.
                Case 1 : Return PriceLvl1
                ' From level 2 up, the stored nullable value is returned as is, so Nothing means
                ' the level was never set or was last set to Nothing.
                Case 2 : Return PriceLvl2
                Case 3 : Return PriceLvl3
                Case 4 : Return PriceLvl4
                Case 5 : Return PriceLvl5
                Case 6 : Return PriceLvl6
                Case 7 : Return PriceLvl7
                Case 8 : Return PriceLvl8
                Case 9 : Return PriceLvl9
                Case 10 : Return PriceLvl10
                Case 11 : Return PriceLvl11
                Case 12 : Return PriceLvl12
                Case 13 : Return PriceLvl13
                Case 14 : Return PriceLvl14
                Case 15 : Return PriceLvl15
                Case 16 : Return PriceLvl16
                Case 17 : Return PriceLvl17
                Case 18 : Return PriceLvl18
                Case 19 : Return PriceLvl19
                Case 20 : Return PriceLvl20
                Case 21 : Return PriceLvl21
                Case 22 : Return PriceLvl22
                Case 23 : Return PriceLvl23
                Case 24 : Return PriceLvl24
                Case 25 : Return PriceLvl25
                Case 26 : Return PriceLvl26
                Case 27 : Return PriceLvl27
                Case 28 : Return PriceLvl28
                Case 29 : Return PriceLvl29
                Case 30 : Return PriceLvl30
                Case 31 : Return PriceLvl31
                Case 32 : Return PriceLvl32
                Case 33 : Return PriceLvl33
                Case 34 : Return PriceLvl34
                Case 35 : Return PriceLvl35
                Case 36 : Return PriceLvl36
                Case 37 : Return PriceLvl37
                Case 38 : Return PriceLvl38
                Case 39 : Return PriceLvl39
                Case 40 : Return PriceLvl40
                Case 41 : Return PriceLvl41
                Case 42 : Return PriceLvl42
                Case 43 : Return PriceLvl43
                Case 44 : Return PriceLvl44
                Case 45 : Return PriceLvl45
                Case 46 : Return PriceLvl46
                Case 47 : Return PriceLvl47
                Case 48 : Return PriceLvl48
                Case 49 : Return PriceLvl49
                Case 50 : Return PriceLvl50
                ' Level 0, negative levels and anything above 50 all land here and raise
                ' IndexOutOfRangeException rather than returning Nothing, so a caller looping over
                ' levels must stop at 50. For example, Price(0) throws, while Price(50) on a new
                ' object returns Nothing.
                Case Else : Throw New IndexOutOfRangeException($"Invalid price level {intLevel} trying to read Fresho product price")
            End Select
        End Get
        Set(value As Decimal?)
            ' The setter mirrors the getter case for case. Keep the two Select blocks in step when
            ' changing the range, or a level could be readable but not writable.
            Select Case intLevel
                ' value.Value unwraps the nullable for the non-nullable PriceLvl1, so assigning
                ' Nothing to level 1 throws InvalidOperationException and leaves the old price in
                ' place. A caller clearing levels therefore has to start at 2.
                Case 1 : PriceLvl1 = value.Value
                ' Levels 2 to 50 accept Nothing, which clears a price filled in earlier. For
                ' example, setting Price(2) = 4.5D and then Price(2) = Nothing leaves PriceLvl2
                ' empty again.
                Case 2 : PriceLvl2 = value
                Case 3 : PriceLvl3 = value
                Case 4 : PriceLvl4 = value
                Case 5 : PriceLvl5 = value
                Case 6 : PriceLvl6 = value
                Case 7 : PriceLvl7 = value
                Case 8 : PriceLvl8 = value
                Case 9 : PriceLvl9 = value
                Case 10 : PriceLvl10 = value
                Case 11 : PriceLvl11 = value
                Case 12 : PriceLvl12 = value
                Case 13 : PriceLvl13 = value
                Case 14 : PriceLvl14 = value
                Case 15 : PriceLvl15 = value
                Case 16 : PriceLvl16 = value
                Case 17 : PriceLvl17 = value
                Case 18 : PriceLvl18 = value
                Case 19 : PriceLvl19 = value
                Case 20 : PriceLvl20 = value
                Case 21 : PriceLvl21 = value
                Case 22 : PriceLvl22 = value
                Case 23 : PriceLvl23 = value
                Case 24 : PriceLvl24 = value
                Case 25 : PriceLvl25 = value
                Case 26 : PriceLvl26 = value
                Case 27 : PriceLvl27 = value
                Case 28 : PriceLvl28 = value
                Case 29 : PriceLvl29 = value
                Case 30 : PriceLvl30 = value
                Case 31 : PriceLvl31 = value
                Case 32 : PriceLvl32 = value
                Case 33 : PriceLvl33 = value
                Case 34 : PriceLvl34 = value
                Case 35 : PriceLvl35 = value
                Case 36 : PriceLvl36 = value
                Case 37 : PriceLvl37 = value
                Case 38 : PriceLvl38 = value
                Case 39 : PriceLvl39 = value
                Case 40 : PriceLvl40 = value
                Case 41 : PriceLvl41 = value
                Case 42 : PriceLvl42 = value
                Case 43 : PriceLvl43 = value
                Case 44 : PriceLvl44 = value
                Case 45 : PriceLvl45 = value
                Case 46 : PriceLvl46 = value
                Case 47 : PriceLvl47 = value
                Case 48 : PriceLvl48 = value
                Case 49 : PriceLvl49 = value
                Case 50 : PriceLvl50 = value
                ' Out-of-range writes fail the same way as reads, raising IndexOutOfRangeException
                ' with nothing stored. A price for a level above 50 therefore stops the caller
                ' instead of being silently dropped.
                Case Else : Throw New IndexOutOfRangeException($"Invalid price level {intLevel} trying to read Fresho product price")
            End Select
        End Set
    End Property

End Class
