' ProductLookups reads every product, product additional, barcode and expiry row once through the
' given connection and transaction, and indexes them into in-memory lookup tables. The private
' constructor means instances come only from LoadAsync, which creates the object and awaits
' InternalLoadAsync to fill the tables and store the search method. FindProduct then tries the
' enabled search methods in a fixed order, normalising scanned barcodes with ExtractBarcode before
' the numeric lookups. GetBestBeforeOffset reads the expiry table built in the same load.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports Valtatia.Barcoding.Parsing
Imports PlantControlSystem.Service.DataContracts

Public Class ProductLookups
    ''' <summary>
    ''' Holds one additional barcode together with its owning product, so the additional-barcode
    ''' lookup can key on the barcode while returning the product.
    ''' </summary>
    Private Structure ProductBarcodeResult
        Public ReadOnly Barcode As Long
        Public ReadOnly Product As DbPcsProduct

        Public Sub New(strBarcode As Long, pProduct As DbPcsProduct)
            Barcode = strBarcode : Product = pProduct
        End Sub
    End Structure
    Public Async Function InternalLoadAsync(productSearchMethod As ProductSearchMethodEnum, productExternalSyncSource As String, conn As SqlConnection, Optional trans As SqlTransaction = Nothing) As Task
        '
        ' Load all products, barcodes, bestbeforeoffsets from DB 
        '
        Dim lAllProducts = Await DbPcsProduct.LoadAllAsync(conn, trans)
        Dim lAllProductAdditionals = Await DbPcsProductAdditional.LoadAllAsync(conn, trans)
        Dim lAllProductBarcodes = Await DbPcsProductBarcode.LoadAllAsync(conn, trans)
        ' Grouping barcodes by product code lets ProductAdditionalBarcodes fetch each product's
        ' barcodes directly instead of scanning the whole list once per product.
        Dim lAllProductBarcodesByCode As Lookup(Of String, DbPcsProductBarcode) = lAllProductBarcodes.ToLookup(Function(pb) pb.fldProductCode)
        '
        If productExternalSyncSource IsNot Nothing Then
            ' Only products from the given sync source are indexed; when no source is given, this
            ' table stays Nothing on an instance built by LoadAsync.
            ProductByExternalSyncID = lAllProducts.Where(Function(x) x.ProductExternalSyncSource = productExternalSyncSource).ToLookup(Function(p) p.ProductExternalSyncID)
        End If
        ProductByCode = lAllProducts.ToLookup(Function(p) p.fldProductCode)
        ProductAdditionalByCode = lAllProductAdditionals.ToLookup(Function(x) x.ProductCode)
        ' Products with a blank or whitespace customer code are left out, so such values can never
        ' match in FindProduct.
        ProductByCustCode = lAllProducts.Where(Function(p) Not String.IsNullOrWhiteSpace(p.fldProductCustCode)).ToLookup(Function(p) p.fldProductCustCode)
        ProductByBarcode = lAllProducts.ToLookup(Function(pbr) pbr.fldProductEANBarcode)
        ProductByAdditionalBarcode = ProductAdditionalBarcodes(lAllProducts, lAllProductBarcodesByCode).ToLookup(Function(pbr) pbr.Barcode, Function(pbr) pbr.Product)
        '
        Dim lAllProductExpiry = Await DbPcsProductExpiry.LoadAllAsync(conn, trans)
        ProductBestBeforeOffset = lAllProductExpiry.ToLookup(Function(pe) New ProductExpiryKey(pe))
        '
        Me.ProductSearchMethod = productSearchMethod
    End Function
    ''' <summary>
    ''' Pairs each DB product with each of its additional barcodes.
    ''' </summary>
    Private Shared Iterator Function ProductAdditionalBarcodes(lstProducts As List(Of DbPcsProduct), _
                                                               lProductBarcodesByCode As Lookup(Of String, DbPcsProductBarcode)) As IEnumerable(Of ProductBarcodeResult)
        For Each p In lstProducts
            ' Lookup.Item returns an empty sequence for a missing key, so a product without
            ' additional barcodes yields nothing and one with three yields three pairs.
            For Each pb In lProductBarcodesByCode.Item(p.fldProductCode)
                Yield New ProductBarcodeResult(pb.fldProductAltBarcodes, p)
            Next
        Next
    End Function
    '
    ' the lookup tables
    '
    Property ProductByExternalSyncID As Lookup(Of String, DbPcsProduct)
    Property ProductByCode As Lookup(Of String, DbPcsProduct)
    Property ProductAdditionalByCode As Lookup(Of String, DbPcsProductAdditional)
    Property ProductByCustCode As Lookup(Of String, DbPcsProduct)
    Property ProductByBarcode As Lookup(Of Long, DbPcsProduct)
    Property ProductByAdditionalBarcode As Lookup(Of Long, DbPcsProduct)
    Property ProductBestBeforeOffset As Lookup(Of ProductExpiryKey, DbPcsProductExpiry)

    ''' <summary>
    ''' Treated as bit flags by IsSearchMethodEnabled; the default All leaves every search step
    ''' enabled.
    ''' </summary>
    Property ProductSearchMethod As ProductSearchMethodEnum = ProductSearchMethodEnum.All
    '
    ' Lookup functions
    '
    Public Function FindProduct(productCode As String, barcode As String, externalSyncID As String) As DbPcsProduct
        ' Steps run in precedence order: external sync ID, code, customer code, EAN barcode,
        ' additional barcode. Each later step runs only while p is still Nothing, so the first hit
        ' wins.
        Dim p As DbPcsProduct = Nothing
        '
        ' 1.) First, try externalSyncID
        '
        If externalSyncID IsNot Nothing AndAlso
            p Is Nothing AndAlso
                IsSearchMethodEnabled(ProductSearchMethodEnum.ExternalSyncID) Then
            ' This table is only built when a sync source was given at load. Otherwise it is
            ' Nothing and this search is skipped.
            p = ProductByExternalSyncID?.Item(externalSyncID).FirstOrDefault
        End If
        '
        ' 2.) Second, try productCode
        '
        If productCode IsNot Nothing Then
            '
            ' ProductCode
            '
            If p Is Nothing AndAlso
                IsSearchMethodEnabled(ProductSearchMethodEnum.Code) Then
                p = ProductByCode.Item(productCode).FirstOrDefault
            End If
            '
            ' ProductCustCode
            '
            If p Is Nothing AndAlso
                IsSearchMethodEnabled(ProductSearchMethodEnum.CustCode) Then
                ' The same productCode input is tried as a customer code when no product has it as
                ' its own code.
                p = ProductByCustCode.Item(productCode).FirstOrDefault
            End If
        End If
        '
        ' 3.) Third, try barcode
        '
        If barcode IsNot Nothing Then
            ' Normalised before the numeric lookups, e.g. "4006381333931" becomes "400638133393".
            barcode = ExtractBarcode(barcode)
            '
            ' ProductBarcode
            '
            If p Is Nothing AndAlso
                IsSearchMethodEnabled(ProductSearchMethodEnum.Barcode) Then
                p = ProductByBarcode.Item(CLng(barcode)).FirstOrDefault
            End If
            '
            ' Alternative Barcode
            '
            If p Is Nothing AndAlso
                IsSearchMethodEnabled(ProductSearchMethodEnum.AdditionalBarcodes) Then
                p = ProductByAdditionalBarcode.Item(CLng(barcode)).FirstOrDefault
            End If
        End If
        '
        Return p
    End Function
    Public Function GetBestBeforeOffset(productCode As String, fresh As Boolean, packageCode As String) As Integer?
        ' CStr turns fresh into "True" or "False" as part of the key; a combination with no expiry
        ' row gives Nothing, and the null-conditional below returns Nothing.
        Dim pe As DbPcsProductExpiry = ProductBestBeforeOffset.Item(New ProductExpiryKey(productCode, CStr(fresh), packageCode)).FirstOrDefault
        Return pe?.fldProductBestBeforeOffset
    End Function
    Public Shared Function ExtractBarcode(barcode As String) As String
        If String.IsNullOrEmpty(barcode) Then
            Return String.Empty
        End If
        ' EAN-8 drops its final check digit, e.g. "12345670" becomes "1234567".
        If barcode.Length = 8 Then
            '
            ' EAN8 -> EAN7
            '
            Return barcode.Substring(0, 7)
        End If
        If barcode.Length = 13 Then
            '
            ' EAN13 -> EAN12
            '
            Return barcode.Substring(0, 12)
        End If
        ' Strings of 16 or more characters are handled as GS1 data; other lengths fall through
        ' unchanged.
        If barcode.Length >= 16 Then
            ' 1.) "01xxxxxxxxxxxxxx"
            '
            If barcode.StartsWith("01") Then
                ' Skips the "01" identifier and the GTIN's leading digit, then keeps 12 digits
                ' without the check digit: "0104006381333931" gives "400638133393".
                Return barcode.Substring(3, 12)
            End If
            '
            ' 2.) "(01)xxxxxxxxxxxxxx" or "(01)xxxxxxxxxxxxxx(3100)000034"
            '
            Try
                ' Any exception from parsing is swallowed, and the input string is then returned
                ' unchanged.
                Dim p As New EAN128(barcode, False)
                If p.HasGTIN Then
                    ' Dropping the leading digit and the check digit gives the same 12-digit form
                    ' as the EAN-13 branch.
                    barcode = p.GTIN.Substring(1, 12) ' GTIN starts with 0 
                End If
            Catch ex As Exception
            End Try
        End If
        Return barcode
    End Function
    Private Function IsSearchMethodEnabled(test As ProductSearchMethodEnum) As Boolean
        ' A bitwise test: if the method is Code plus Barcode, then testing CustCode fails and
        ' testing Code passes.
        Return (ProductSearchMethod And test) = test
    End Function
    Private Sub New()

    End Sub
    ''' <summary>
    ''' Callers must use this factory, since the constructor is private and the tables are filled
    ''' only here.
    ''' </summary>
    Public Shared Async Function LoadAsync(productSearchMethod As ProductSearchMethodEnum, productExternalSyncSource As String, conn As SqlConnection, Optional trans As SqlTransaction = Nothing) As Task(Of ProductLookups)
        Dim pl = New ProductLookups
        Await pl.InternalLoadAsync(productSearchMethod, productExternalSyncSource, conn, trans)
        Return pl
    End Function
End Class
