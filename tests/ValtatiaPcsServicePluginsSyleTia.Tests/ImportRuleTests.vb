' Part 005: the barcode, conversion and note-template rules the imports rest on.
Public Class ImportRuleTests

    <Fact>
    Public Sub ExtractBarcodeGivesTheTwelveDigitProductBody()
        ' Worked: 13-digit and 8-digit codes lose their last digit; a 16-digit string starting 01
        ' and its bracketed (01) form lose the 01, the next 0 and the last digit; other input
        ' comes back unchanged, and Nothing gives an empty string.
        Assert.Equal("931234567890", ProductLookups.ExtractBarcode("9312345678903"))
        Assert.Equal("1234567", ProductLookups.ExtractBarcode("12345670"))
        Assert.Equal("931234567890", ProductLookups.ExtractBarcode("0109312345678904"))
        Assert.Equal("931234567890", ProductLookups.ExtractBarcode("(01)09312345678904(3103)012345"))
        Assert.Equal("(21)ABCDEFGHIJKLMN", ProductLookups.ExtractBarcode("(21)ABCDEFGHIJKLMN"))
        Assert.Equal(String.Empty, ProductLookups.ExtractBarcode(Nothing))
        Assert.Equal("12345", ProductLookups.ExtractBarcode("12345"))
    End Sub

    <Fact>
    Public Sub ParseValueConvertsOverrideAndFileText()
        ' Boolean and enum text is read without regard to case, an empty string gives Nothing for
        ' a nullable type, and unparsable text throws FormatException.
        Assert.Equal(True, Serialization.ParseValue(GetType(Boolean), "Yes"))
        Assert.Equal(False, Serialization.ParseValue(GetType(Boolean), "no"))
        Assert.Null(Serialization.ParseValue(GetType(Integer?), ""))
        Assert.Equal(CType(42, Long?), Serialization.ParseValue(GetType(Long?), "42"))
        Assert.Equal(ProductSearchMethodEnum.Barcode, Serialization.ParseValue(GetType(ProductSearchMethodEnum), "barcode"))
        Assert.Throws(Of FormatException)(Function() Serialization.ParseValue(GetType(Decimal), "abc"))
    End Sub

    <Fact>
    Public Sub TaggedStringFillsTagsFromEntriesThenProperties()
        Dim ts As New TaggedString("Order {Order.SalesOrder} {Count} cartons {Missing} {not a tag}")
        ts("Count") = "3"
        ' Count comes from the entry, Order.SalesOrder from a property path on the object, and
        ' unknown or malformed tags are left as written.
        Assert.Equal("Order SO1 3 cartons {Missing} {not a tag}", ts.ResolveTags(New With {.Order = New MelriniaSale With {.SalesOrder = "SO1"}}))
    End Sub

End Class
