' Synchronises a list of TeltaBex products into the PCS and SMS product tables.
' SyncTeltaBexProductsAsync loads every PCS product, additional, expiry and SMS product, indexes
' them in lookups, and loads the template product named by TemplatePlu. CreateProductMatches then
' filters and de-duplicates the incoming products and pairs each one with any existing records.
' For each match, missing records are built from the template by the Create helpers, and existing
' records can have their external IDs rewritten. The changed matches are saved through
' ProductMatch.SavePcsSmsProductsAsync, and newly created products can be reported by an
' XSLT-rendered email.
#Region " Imports "

Imports Valtatia.TeltaBexLib
Imports PlantControlSystem.Service.DataContracts
Imports System.IO

Imports System.Xml.Linq
Imports System.Data.SqlClient

#End Region 'Imports

''' <summary>
''' Holds the sync settings as properties; one call to SyncTeltaBexProductsAsync uses them for a
''' whole run, and the run's own state lives in that method's locals.
''' </summary>
Public NotInheritable Class TeltaBexProductSync

#Region " Properties "

    ''' <summary>
    ''' Written to the sync source fields of new and updated PCS and SMS records, and used to filter
    ''' the external ID lookup, so a PCS product can match by TeltaBex ProductID only when it
    ''' carries this same source value.
    ''' </summary>
    Public Property IntegrationSystemProductSource As String
    ''' <summary>
    ''' Product code that must exist in the PCS product, additional and expiry tables and in the SMS
    ''' product table; its rows are copied as the starting values of every created record.
    ''' </summary>
    Public Property TemplatePlu As String
    ''' <summary>
    ''' Passed to ModelHandling.ApplyOverrides after each new record is built, with prefix "PP." for
    ''' PCS products, "PPA." for PCS additionals and "SP." for SMS products.
    ''' </summary>
    Public Property Parameters As Dictionary(Of String, String)
    Public Property EmailService As IPluginEmailService
    Public Property LoggingService As IPluginLoggerService
    ''' <summary>
    ''' When null or empty, no email is sent; otherwise it is the recipient string given to the
    ''' report email.
    ''' </summary>
    Public Property NotificationEmails As String = Nothing
    ''' <summary>
    ''' When True, each product rejected by CreateProductMatches is also logged with its main
    ''' fields, not just counted.
    ''' </summary>
    Public Property LogBadProducts As Boolean = False
    ''' <summary>
    ''' Only the GTIN value adds the barcode fallback in CreateProductMatches; with any other value,
    ''' products match solely by external ID.
    ''' </summary>
    Public Property ProductSyncMatchMethod As ProductSyncMatchMethodEnum = ProductSyncMatchMethodEnum.GTIN
    ''' <summary>
    ''' When True, an existing PCS or SMS record whose sync source or ID differs from the TeltaBex
    ''' product is rewritten and saved.
    ''' </summary>
    Public Property UpdateExistingExternalProductIDs As Boolean = True
    ''' <summary>
    ''' Placed between a product code and its numeric suffix when CreatePcsProduct has to make a
    ''' code unique, e.g. "931234567890-1".
    ''' </summary>
    Public Property DuplicateProductCodeDelimiter As String = "-"

#End Region 'Properties

#Region " Methods "

#Region " Helper methods "

    ''' <summary>
    ''' Values of the TeltaBex Active field that count as active; any other value, including null,
    ''' counts as inactive.
    ''' </summary>
    Private Shared ReadOnly _TrueStrings As String() = New String() {"Y", "y", "T", "t", "1"}

    ''' <summary>
    ''' Filters jdProducts in place, sorts it and removes duplicates, then looks up the existing PCS
    ''' record for each survivor, along with its additional, expiries and SMS record. It returns one
    ''' ProductMatch per remaining product, except those whose barcode fails to parse. Only the
    ''' barcode-parse step is skipped per product; the other filters remove products from the list
    ''' itself.
    ''' </summary>
    Private Function CreateProductMatches(jdProducts As List(Of JDProduct), pcsProductsLookupByBarcode As ILookup(Of Long, DbPcsProduct),
        pcsProductsLookupByExternalID As ILookup(Of String, DbPcsProduct), pcsProductAdditionalsLookupByProductCode As ILookup(Of String, DbPcsProductAdditional),
        pcsProductExpiriesLookupByProductCode As ILookup(Of String, DbPcsProductExpiry), smsProductsLookupByProductCode As ILookup(Of String, DbSmsProduct),
        logBadProducts As Boolean, loggingService As IPluginLoggerService) _
        As List(Of ProductMatch)

        Dim productMatches As New List(Of ProductMatch)
        Dim badJdProducts As List(Of JDProduct)
        Dim removed As Integer

        ' The checks run in this order, and each one removes its products before the next query
        ' runs. A null GTIN is therefore gone before .Length is read, and each bad product is
        ' counted and logged under the first rule it breaks.
        badJdProducts = (From x In jdProducts Where String.IsNullOrEmpty(x.GTIN)).ToList
        If badJdProducts.Count > 0 Then
            removed = RemoveItems(jdProducts, badJdProducts)
            If loggingService IsNot Nothing Then loggingService.LogWarning(String.Format("Ignoring {0} TeltaBex products with null/empty GTIN", removed))
            If logBadProducts Then LogJdProducts("    Ingored JD product: ", badJdProducts, loggingService)
        End If

        ' Longer GTINs pass this check. Only the 12 characters starting at index 1 are used later,
        ' and these need at least 13 characters for Substring.
        badJdProducts = (From x In jdProducts Where x.GTIN.Length < 14).ToList
        If badJdProducts.Count > 0 Then
            removed = RemoveItems(jdProducts, badJdProducts)
            If loggingService IsNot Nothing Then loggingService.LogWarning(String.Format("Ignoring {0} TeltaBex products with GTINs < 14 digits", removed))
            If logBadProducts Then LogJdProducts("    Ingored JD product: ", badJdProducts, loggingService)
        End If

        badJdProducts = (From x In jdProducts Where Not AreAllCharsDigits(x.GTIN)).ToList
        If badJdProducts.Count > 0 Then
            removed = RemoveItems(jdProducts, badJdProducts)
            If loggingService IsNot Nothing Then loggingService.LogWarning(String.Format("Ignoring {0} TeltaBex products where GTIN contains non-digit characters", removed))
            If logBadProducts Then LogJdProducts("    Ingored JD product: ", badJdProducts, loggingService)
        End If

        'Compare TeltaBexProduct objects and return -ve if x < y, 0 if x = y, or +ve if x > y.
        jdProducts.Sort(Function(x, y)
                            'Compare the item ID (product = first 12 digits of GTIN)...
                            Dim compareProduct As Integer = String.CompareOrdinal(x.GTIN.Substring(1, 12), y.GTIN.Substring(1, 12))
                            ' The key skips the GTIN's first character: for "09312345678901" it is
                            ' "931234567890", the same string later parsed as the barcode.
                            If compareProduct <> 0 Then Return compareProduct
                            'Same product. Compare the last modified times...
                            If x.LastModified.HasValue AndAlso Not y.LastModified.HasValue Then Return 1
                            ' Within one key, an entry without LastModified sorts before one with
                            ' it, so undated entries count as oldest. Two undated entries compare
                            ' equal, and List.Sort is not stable, so which of them ends last is
                            ' not fixed.
                            If Not x.LastModified.HasValue AndAlso y.LastModified.HasValue Then Return -1
                            If Not x.LastModified.HasValue AndAlso Not y.LastModified.HasValue Then Return 0
                            Return DateTime.Compare(x.LastModified.Value, y.LastModified.Value)
                        End Function)

        'The previous sort will put duplicates adjacent to eachother, with one last modified at the end of each group of duplicates. Now 
        'remove all duplicates except the last, and log as skipped.
        badJdProducts = jdProducts.GroupBy(
            Function(x) x.GTIN.Substring(1, 12)
        ).SelectMany(
            Function(x) x.Take(x.Count - 1)
        ).ToList
        ' GroupBy keeps source order inside each group, so Take(Count - 1) selects every entry but
        ' the last, which is the newest. For example, one key with times 1, 3 and none sorts as
        ' none, 1, 3, and the entries for none and 1 are removed.
        If badJdProducts.Count > 0 Then
            removed = RemoveItems(jdProducts, badJdProducts)
            If loggingService IsNot Nothing Then loggingService.LogWarning(String.Format("Ignoring {0} TeltaBex products with duplicate GTINs (taking newest product)", removed))
            If logBadProducts Then LogJdProducts("    Ingored JD product: ", badJdProducts, loggingService)
        End If

        ' The count here is after all filtering, so it can be lower than the list the caller
        ' passed in.
        If loggingService IsNot Nothing Then loggingService.LogDebug(String.Format("Matching {0} TeltaBex products to PCS/SMS products...", jdProducts.Count))
        Dim barcodeStr As String
        Dim barcodeLong As Long
        Dim pcsProduct As DbPcsProduct
        Dim pcsAdditional As DbPcsProductAdditional
        Dim smsProduct As DbSmsProduct
        Dim pcsExpiries As List(Of DbPcsProductExpiry)
        For Each jdProduct In jdProducts

            'Parse the barcode.
            barcodeStr = jdProduct.GTIN.Substring(1, 12)
            ' Every remaining GTIN passed the digit check, so this branch only logs and skips; a
            ' skipped product gets no ProductMatch and is not synced.
            If Not Long.TryParse(barcodeStr, barcodeLong) Then
                If loggingService IsNot Nothing Then loggingService.LogWarning(String.Format("teltaBex product ID {0} barcode ""{1}"" failed to parse", jdProduct.ProductID, barcodeStr))
                Continue For
            End If

            ' A missing key in an ILookup yields an empty sequence, so FirstOrDefault gives
            ' Nothing rather than throwing. The external ID lookup holds only PCS products tagged
            ' with IntegrationSystemProductSource, so a linked product wins over a barcode match.
            pcsProduct = pcsProductsLookupByExternalID(jdProduct.ProductID).FirstOrDefault
            If pcsProduct Is Nothing Then
                ' The barcode lookup is keyed by the parsed Long, so leading zeros do not matter:
                ' "031234567890" and "31234567890" both match a stored 31234567890.
                Select Case ProductSyncMatchMethod
                    Case ProductSyncMatchMethodEnum.GTIN
                        pcsProduct = pcsProductsLookupByBarcode(barcodeLong).FirstOrDefault
                End Select
            End If

            ' Three cases are possible: no PCS product at all, a PCS product without an SMS
            ' record, or both. Missing parts stay Nothing for the sync loop to create.
            If pcsProduct Is Nothing Then
                'Existing PCS product does not exist
                productMatches.Add(New ProductMatch(barcodeStr, jdProduct, Nothing, Nothing, Nothing, Nothing))
            Else 'Existing PCS product found
                ' The related records are found by the matched PCS product's code. ToList gives an
                ' empty list, not Nothing, when there are no expiries, which the sync loop treats
                ' differently from Nothing.
                pcsAdditional = pcsProductAdditionalsLookupByProductCode(pcsProduct.fldProductCode).FirstOrDefault
                pcsExpiries = pcsProductExpiriesLookupByProductCode(pcsProduct.fldProductCode).ToList
                smsProduct = smsProductsLookupByProductCode(pcsProduct.fldProductCode).FirstOrDefault
                If smsProduct Is Nothing Then
                    'Existing SMS product not found
                    productMatches.Add(New ProductMatch(barcodeStr, jdProduct, pcsProduct, pcsAdditional, pcsExpiries, Nothing))
                Else
                    'Full existing product found.
                    productMatches.Add(New ProductMatch(barcodeStr, jdProduct, pcsProduct, pcsAdditional, pcsExpiries, smsProduct))
                End If
            End If
        Next 'jdProduct

        Return productMatches
    End Function

    ''' <summary>
    ''' Writes one warning per product; null fields are shown as "&lt;null&gt;" so that a missing
    ''' value can be told apart from an empty one.
    ''' </summary>
    Private Sub LogJdProducts(prefix As String, products As IEnumerable(Of JDProduct), loggingService As IPluginLoggerService)
        Dim s As String

        For Each jdProduct In products
            s = prefix & String.Format(
                "ProductID=""{0}"", GTIN=""{1}"", Name=""{2}"", FullDescription=""{3}"", Active=""{4}""",
                If(jdProduct.ProductID, "<null>"), If(jdProduct.GTIN, "<null>"), If(jdProduct.ProductName, "<null>"),
                If(jdProduct.FullDescription, "<null>"), If(jdProduct.Active, "<null>")
            )
            If loggingService IsNot Nothing Then loggingService.LogWarning(s)
        Next 'product
    End Sub

    ''' <summary>
    ''' Builds a new PCS product from the template and the TeltaBex data. It also picks the product
    ''' code, reserves it in usedProductCodes and stores it in match.ProductCode. The other Create
    ''' helpers read that code later.
    ''' </summary>
    Private Function CreatePcsProduct(match As ProductMatch, template As ProductTemplate, usedProductCodes As HashSet(Of String)) As DbPcsProduct
        Dim pcsProduct As New DbPcsProduct
        ' For an unmatched product, match.ProductCode is Nothing, so the barcode string is the
        ' base code, e.g. "931234567890".
        Dim baseProductCode = If(match.ProductCode, match.ProductBarcode)
        Dim productCode = baseProductCode
        Dim suffix As Integer
        ' HashSet.Add returns False when the code is already taken, so the loop tries base, then
        ' base-1, base-2 and so on. The code it settles on is reserved in the shared set, so later
        ' matches in the same run cannot take it.
        While Not usedProductCodes.Add(productCode)
            suffix += 1 'Duplicates get suffix "-1", "-2", ...
            productCode = baseProductCode & DuplicateProductCodeDelimiter & suffix.ToString
        End While
        ' This must be set before CreatePcsProductAdditional, CreatePcsExpiries and
        ' CreateSmsProduct run, because they copy match.ProductCode as the code that joins their
        ' records to this product.
        match.ProductCode = productCode
        ' Every other readable and writable template property becomes the starting value; the
        ' assignments below then overwrite the fields that come from TeltaBex or must start fresh.
        CopyProperties(template.PcsProduct, pcsProduct, "fldProductCode")

        'Update the new PCS product with all of the new product's data EXCEPT the ProductID.
        pcsProduct.ProductExternalSyncSource = IntegrationSystemProductSource
        pcsProduct.ProductExternalSyncID = match.TeltaBexProduct.ProductID
        pcsProduct.fldProductCode = productCode
        ' ProductBarcode already passed Long.TryParse in CreateProductMatches, so Long.Parse gets
        ' the same 12-digit string here.
        pcsProduct.fldProductEANBarcode = Long.Parse(match.ProductBarcode)
        pcsProduct.fldProductGeneralStatement = match.TeltaBexProduct.ShortName
        pcsProduct.fldProductDescription = match.TeltaBexProduct.FullDescription
        pcsProduct.fldProductRetailReadyDescription = match.TeltaBexProduct.FullDescription
        ' Active only when the TeltaBex value is one of _TrueStrings, e.g. "Y" or "1"; a null or
        ' "N" value gives False.
        pcsProduct.fldProductActive = _TrueStrings.Contains(match.TeltaBexProduct.Active)
        pcsProduct.fldProductEnterPieces = False
        pcsProduct.fldProductUseExpiry = True
        ' Frozen only for a refrigeration code of "F" in either case; a null code compares unequal
        ' and gives False.
        pcsProduct.fldProductFrozen = String.Equals(match.TeltaBexProduct.RefrigerationCode, "F", StringComparison.InvariantCultureIgnoreCase)
        ' Stock levels and nutrition values are reset to zero or empty, so the new product does
        ' not inherit the template product's figures.
        pcsProduct.fldProductLevel = 0
        pcsProduct.fldProductLevelWeight = 0
        pcsProduct.fldProductLastWarning = DateTime.Now
        pcsProduct.fldProductLastPrint = DateTime.Now
        pcsProduct.fldProductNutritionServes = 0
        pcsProduct.fldProductNutritionSize = 0
        pcsProduct.fldProductNutritionEnergy = 0
        pcsProduct.fldProductNutritionProtein = 0
        pcsProduct.fldProductNutritionFat = 0
        pcsProduct.fldProductNutritionCarbTotal = 0
        pcsProduct.fldProductNutritionSugars = 0
        pcsProduct.fldProductNutritionSodium = 0
        pcsProduct.fldProductNutritionPotassium = 0
        pcsProduct.fldProductNutritionIngredients = String.Empty
        pcsProduct.fldProductNutritionAllergens = String.Empty
        pcsProduct.fldProductNutritionFat = 0
        pcsProduct.fldProductNutritionFatTotal = 0
        pcsProduct.fldModifiedDate = DateTime.Now

        Return pcsProduct
    End Function

    ''' <summary>
    ''' Copies the template additional without its ProductAdditionalID, so the template's ID is not
    ''' carried onto the new record, then links it to the product through match.ProductCode.
    ''' </summary>
    Private Function CreatePcsProductAdditional(match As ProductMatch, template As ProductTemplate) As DbPcsProductAdditional
        Dim pcsProductAdditional As New DbPcsProductAdditional
        CopyProperties(template.PcsProductAdditional, pcsProductAdditional, "ProductAdditionalID")
        'The ProductCode is what joins to PCS/DbProduct.fldProductCode so it MUST match what the parent product was given.  So update it
        'now, and this DbProductAdditional will sort of link to the correct parent DbProduct in the database.
        pcsProductAdditional.ProductCode = match.ProductCode
        'Update specific properties with new product data.
        pcsProductAdditional.ProductLogDateTime = DateTime.Now
        ' Both timestamps use the local time at the moment the record is built.
        pcsProductAdditional.ProductCreated = DateTime.Now
        Return pcsProductAdditional
    End Function

    ''' <summary>
    ''' Produces one expiry per template expiry row, with the same values apart from fldProductCode;
    ''' a template with 3 expiry rows gives 3 new rows.
    ''' </summary>
    Private Function CreatePcsExpiries(match As ProductMatch, template As ProductTemplate) As List(Of DbPcsProductExpiry)
        Dim pcsExpiry As DbPcsProductExpiry
        Dim pcsExpiries As New List(Of DbPcsProductExpiry)
        For Each expiry In template.PcsProductExpiries
            pcsExpiry = New DbPcsProductExpiry
            CopyProperties(expiry, pcsExpiry, "fldProductCode")
            pcsExpiry.fldProductCode = match.ProductCode
            pcsExpiries.Add(pcsExpiry)
        Next
        Return pcsExpiries
    End Function

    ''' <summary>
    ''' Copies the template SMS product without its ProductID, then sets the PLU code to
    ''' match.ProductCode so the SMS record shares the PCS product's code. Its active flag is the
    ''' inverse of the PCS one, derived from the same Active value.
    ''' </summary>
    Private Function CreateSmsProduct(match As ProductMatch, template As ProductTemplate) As DbSmsProduct
        Dim smsProduct As New DbSmsProduct
        CopyProperties(template.SmsProduct, smsProduct, "ProductID")
        smsProduct.ProductPLUCode = match.ProductCode
        smsProduct.ProductDescription = match.TeltaBexProduct.FullDescription
        smsProduct.ProductInactive = Not _TrueStrings.Contains(match.TeltaBexProduct.Active)
        smsProduct.ProductEANBarcode = Long.Parse(match.ProductBarcode)
        smsProduct.ProductWebDescription = match.TeltaBexProduct.FullDescription
        smsProduct.ProductCustomerCode = String.Empty
        smsProduct.IntegrationSystemProductSource = IntegrationSystemProductSource
        smsProduct.IntegrationSystemProductID = match.TeltaBexProduct.ProductID
        ' Weight, quantity, replacement codes and last-sync fields are cleared, so the template's
        ' stock and sync history are not copied.
        smsProduct.ProductCurrentWeight = 0
        smsProduct.ProductCurrentQTY = 0
        smsProduct.ProductReplacementCode1 = String.Empty
        smsProduct.ProductReplacementCode2 = String.Empty
        smsProduct.ProductLastSyncBL = Nothing
        smsProduct.ProductLastSyncBN = Nothing
        smsProduct.ProductLastSyncFS = Nothing
        Return smsProduct
    End Function

    ''' <summary>
    ''' Uses reflection over the public instance properties of the compile-time type T that can be
    ''' both read and written. It assigns each value from source to destination, skipping names in
    ''' excludedFields. Properties that exist only on a derived runtime type are not copied.
    ''' </summary>
    Private Shared Sub CopyProperties(Of T)(source As T, destination As T, ParamArray excludedFields As String())
        For Each prop In (From p In GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance) Where p.CanRead AndAlso p.CanWrite AndAlso Not excludedFields.Contains(p.Name))
            prop.SetValue(destination, prop.GetValue(source))
        Next
    End Sub

    ''' <summary>
    ''' Bundles the four records of the template product. The constructor is private, so instances
    ''' come only from LoadFromTemplateProduct, which guarantees that every part was found.
    ''' </summary>
    Public Class ProductTemplate
        Public ReadOnly Property PcsProduct As DbPcsProduct
        Public ReadOnly Property PcsProductAdditional As DbPcsProductAdditional
        Public ReadOnly Property PcsProductExpiries As List(Of DbPcsProductExpiry)
        Public ReadOnly Property SmsProduct As DbSmsProduct
        Private Sub New(pcsProduct As DbPcsProduct, pcsProductAdditional As DbPcsProductAdditional, pcsProductExpiries As List(Of DbPcsProductExpiry), smsProduct As DbSmsProduct)
            _PcsProduct = pcsProduct
            _PcsProductAdditional = pcsProductAdditional
            _PcsProductExpiries = pcsProductExpiries
            _SmsProduct = smsProduct
        End Sub
        ''' <summary>
        ''' Looks up each part by templatePlu and takes the first row if there are several. It
        ''' throws ApplicationException naming the table as soon as one part is missing. Because it
        ''' runs before any matching, a bad TemplatePlu stops the sync before anything is created or
        ''' saved.
        ''' </summary>
        Public Shared Function LoadFromTemplateProduct(templatePlu As String, pcsProductsLookupByProductCode As ILookup(Of String, DbPcsProduct),
            pcsProductAdditionalsLookupByProductCode As ILookup(Of String, DbPcsProductAdditional),
            pcsProductExpiriesLookupByProductCode As ILookup(Of String, DbPcsProductExpiry), smsProductsLookupByProductCode As ILookup(Of String, DbSmsProduct)) _
            As ProductTemplate

            Dim pcsProduct, pcsProductTemplate As DbPcsProduct
            Dim pcsAdditional, pcsProductAdditionalTemplate As DbPcsProductAdditional
            Dim pcsProductExpiries, pcsProductExpiriesTemplate As List(Of DbPcsProductExpiry)
            Dim smsProduct, smsProductTemplate As DbSmsProduct

            pcsProductTemplate = pcsProductsLookupByProductCode(templatePlu).FirstOrDefault
            If pcsProductTemplate Is Nothing Then Throw New ApplicationException(String.Format("Product code ""{0}"" not found in PCS Product table.", templatePlu))
            pcsProduct = pcsProductTemplate

            pcsProductAdditionalTemplate = pcsProductAdditionalsLookupByProductCode(templatePlu).FirstOrDefault
            If pcsProductAdditionalTemplate Is Nothing Then Throw New ApplicationException(String.Format("Product code ""{0}"" not found in PCS ProductAdditional table.", templatePlu))
            pcsAdditional = pcsProductAdditionalTemplate

            pcsProductExpiriesTemplate = pcsProductExpiriesLookupByProductCode(templatePlu).ToList
            ' The template needs at least one expiry row; with none, the call fails here instead
            ' of producing products without expiries.
            If pcsProductExpiriesTemplate Is Nothing OrElse pcsProductExpiriesTemplate.Count = 0 Then Throw New ApplicationException(String.Format("Product code ""{0}"" has no expiry data in PCS ProductExpiry table.", templatePlu))
            pcsProductExpiries = pcsProductExpiriesTemplate

            smsProductTemplate = smsProductsLookupByProductCode(templatePlu).FirstOrDefault
            If smsProductTemplate Is Nothing Then Throw New ApplicationException(String.Format("Product code ""{0}"" not found in SMS Product table.", templatePlu))
            smsProduct = smsProductTemplate

            Return New ProductTemplate(pcsProduct, pcsAdditional, pcsProductExpiries, smsProduct)
        End Function
    End Class

#End Region 'Helper methods

    ''' <summary>
    ''' Runs a full sync: it loads and indexes all existing records, loads the template, matches
    ''' products, creates or updates records, saves only the changed matches, and then emails and
    ''' logs. PCS work uses pcsConn and pcsTrans, SMS work uses smsConn and smsTrans; the optional
    ''' transactions are passed to every load and save.
    ''' </summary>
    Public Async Function SyncTeltaBexProductsAsync(jdProducts As List(Of JDProduct), pcsConn As SqlConnection, smsConn As SqlConnection, Optional pcsTrans As SqlTransaction = Nothing, Optional smsTrans As SqlTransaction = Nothing) As Task

        Dim pcsProducts As List(Of DbPcsProduct)
        Dim usedProductCodes As New HashSet(Of String)
        Dim pcsProductAdditionals As List(Of DbPcsProductAdditional)
        Dim pcsProductExpiries As List(Of DbPcsProductExpiry)
        Dim smsProducts As List(Of DbSmsProduct)

        Dim pcsProductsLookupByBarcode As ILookup(Of Long, DbPcsProduct)
        Dim pcsProducsLookupByProductCode As ILookup(Of String, DbPcsProduct)
        Dim pcsProductsLookupByExternalID As ILookup(Of String, DbPcsProduct)
        Dim pcsProductAdditionalsLookupByProductCode As ILookup(Of String, DbPcsProductAdditional)
        Dim pcsProductExpiriesLookupByProductCode As ILookup(Of String, DbPcsProductExpiry)
        Dim smsProductsLookupByProductCode As ILookup(Of String, DbSmsProduct)

        Dim template As ProductTemplate

        Dim productMatches As List(Of ProductMatch)
        Dim productMatchesNew As New List(Of ProductMatch) 'For email notifications only.
        Dim productMatchesModified As New List(Of ProductMatch) 'Must be distinct.
        Dim productCodesModified As New HashSet(Of String)
        Dim productsCreated As Integer
        Dim productAdditionalsCreated As Integer
        Dim expiriesCreated As Integer
        Dim smsProductScanCodesCreated As Integer

        Dim jdCopy As New List(Of JDProduct)(jdProducts) 'So the original list input param is not modified.
        ' Everything is loaded into memory once, so all matching below is done through lookups,
        ' with no further queries.
        pcsProducts = Await DbPcsProduct.LoadAllAsync(pcsConn, pcsTrans)

        'We are looking up by barcode so that TeltaBex products can be matched against the PCS product barcodes.  If the PCS product was
        'linked to the insertingsystem, we would use the external id property of the PcsProduct instead.
        pcsProductsLookupByBarcode = pcsProducts.ToLookup(Function(x) x.fldProductEANBarcode, Function(x) x)
        ' Only products already tagged with this integration's source are indexed by external ID,
        ' so IDs from other sources cannot cause a match.
        pcsProductsLookupByExternalID = (From x In pcsProducts Where x.ProductExternalSyncSource = IntegrationSystemProductSource).ToLookup(Function(x) x.ProductExternalSyncID, Function(x) x)
        ' This lookup is used only to find the template product.
        pcsProducsLookupByProductCode = pcsProducts.ToLookup(Function(x) x.fldProductCode, Function(x) x)

        pcsProductAdditionals = Await DbPcsProductAdditional.LoadAllAsync(pcsConn, pcsTrans)
        pcsProductAdditionalsLookupByProductCode = pcsProductAdditionals.ToLookup(Function(x) x.ProductCode, Function(x) x)
        pcsProductExpiries = Await DbPcsProductExpiry.LoadAllAsync(pcsConn, pcsTrans)
        pcsProductExpiriesLookupByProductCode = pcsProductExpiries.ToLookup(Function(x) x.fldProductCode, Function(x) x)
        smsProducts = Await DbSmsProduct.LoadAllAsync(smsConn, smsTrans)
        smsProductsLookupByProductCode = smsProducts.ToLookup(Function(x) x.ProductPLUCode, Function(x) x)

        ' Codes from both the PCS and SMS tables are reserved, so a generated code collides with
        ' neither table.
        For Each pcsProd In pcsProducts
            usedProductCodes.Add(pcsProd.fldProductCode)
        Next
        For Each smsProd In smsProducts
            usedProductCodes.Add(smsProd.ProductPLUCode)
        Next

        ' Loaded after the lookups exist and before matching; it throws when any part of the
        ' template is missing.
        template = ProductTemplate.LoadFromTemplateProduct(TemplatePlu, pcsProducsLookupByProductCode, pcsProductAdditionalsLookupByProductCode,
                                                           pcsProductExpiriesLookupByProductCode, smsProductsLookupByProductCode)

        ' The copy is passed because CreateProductMatches removes rejected products from the list
        ' it receives.
        productMatches = CreateProductMatches(jdCopy, pcsProductsLookupByBarcode, pcsProductsLookupByExternalID, pcsProductAdditionalsLookupByProductCode, pcsProductExpiriesLookupByProductCode,
                                              smsProductsLookupByProductCode, LogBadProducts, LoggingService)
        If productMatches.Count > 0 Then
            If LoggingService IsNot Nothing Then LoggingService.LogDebug(String.Format("Checking/importing {0} new TeltaBex products...", productMatches.Count))

            ' The PCS product step comes first because the later steps read
            ' match.PcsProduct.fldProductCode and match.ProductCode, which are only set once a PCS
            ' product exists.
            For Each match In productMatches
                'Create PcsProduct, PcsProductAdditional, PcsProductExpiry and SmsProduct records as required.
                If match.PcsProduct Is Nothing Then
                    match.PcsProduct = CreatePcsProduct(match, template, usedProductCodes)
                    ModelHandling.ApplyOverrides("PP.", match.PcsProduct, Parameters)
                    ' The first change for a product code puts the match in the lists; later
                    ' changes for the same code add nothing, which keeps productMatchesModified
                    ' distinct. The match object itself carries every change, so saving it once
                    ' saves them all.
                    If productCodesModified.Add(match.PcsProduct.fldProductCode) Then
                        productMatchesNew.Add(match)
                        productMatchesModified.Add(match)
                    End If
                    productsCreated += 1
                ElseIf UpdateExistingExternalProductIDs Then
                    'Update the match PcsProduct items InsertingSystem properties to be correct.
                    If Not match.PcsProduct.ProductExternalSyncSource = IntegrationSystemProductSource OrElse Not match.PcsProduct.ProductExternalSyncID = match.TeltaBexProduct.ProductID Then
                        ' Runs only when the sync source or sync ID actually differs, so
                        ' already-linked products are not marked as modified.
                        match.PcsProduct.ProductExternalSyncSource = IntegrationSystemProductSource
                        match.PcsProduct.ProductExternalSyncID = match.TeltaBexProduct.ProductID
                        If productCodesModified.Add(match.PcsProduct.fldProductCode) Then productMatchesModified.Add(match)
                    End If
                End If
                If match.PcsProductAdditional Is Nothing Then
                    match.PcsProductAdditional = CreatePcsProductAdditional(match, template)
                    ModelHandling.ApplyOverrides("PPA.", match.PcsProductAdditional, Parameters)
                    If productCodesModified.Add(match.PcsProduct.fldProductCode) Then
                        productMatchesNew.Add(match)
                        productMatchesModified.Add(match)
                    End If
                    productAdditionalsCreated += 1
                End If
                ' Expiries are created when the match has none: Nothing for a new product, or an
                ' empty list for an existing product whose template has rows.
                If match.PcsExpiries Is Nothing OrElse (match.PcsExpiries.Count = 0 AndAlso template.PcsProductExpiries.Count > 0) Then
                    match.PcsExpiries = CreatePcsExpiries(match, template)
                    If productCodesModified.Add(match.PcsProduct.fldProductCode) Then productMatchesModified.Add(match)
                    ' Counts expiry rows, not products, so one product can add several to this
                    ' total.
                    expiriesCreated += match.PcsExpiries.Count
                End If
                If match.SmsProduct Is Nothing Then
                    match.SmsProduct = CreateSmsProduct(match, template)
                    ModelHandling.ApplyOverrides("SP.", match.SmsProduct, Parameters)
                    If productCodesModified.Add(match.PcsProduct.fldProductCode) Then
                        productMatchesNew.Add(match)
                        productMatchesModified.Add(match)
                    End If
                    smsProductScanCodesCreated += 1
                ElseIf UpdateExistingExternalProductIDs Then
                    'Update the match SmsProduct items InsertingSystem properties to be correct.
                    If Not match.SmsProduct.IntegrationSystemProductSource = IntegrationSystemProductSource OrElse Not match.SmsProduct.IntegrationSystemProductID = match.TeltaBexProduct.ProductID Then
                        ' Runs only when the SMS record's integration source or ID differs from
                        ' the current values.
                        match.SmsProduct.IntegrationSystemProductSource = IntegrationSystemProductSource
                        match.SmsProduct.IntegrationSystemProductID = match.TeltaBexProduct.ProductID
                        If productCodesModified.Add(match.PcsProduct.fldProductCode) Then productMatchesModified.Add(match)
                    End If
                End If
            Next

            ' Matches with no created or changed record are not in productMatchesModified and are
            ' not saved.
            If productMatchesModified.Count > 0 Then
                If LoggingService IsNot Nothing Then LoggingService.LogInfo(String.Format("Saving {0} new/updated products to database...", productMatchesModified.Count))
                Await ProductMatch.SavePcsSmsProductsAsync(productMatchesModified, pcsConn, smsConn, pcsTrans, smsTrans)
            End If

            'Notify about new products discovered...
            If Not String.IsNullOrEmpty(NotificationEmails) AndAlso productMatchesNew.Count > 0 Then
                ' Runs after the save, so the email reports products that have already been
                ' written.
                If LoggingService IsNot Nothing Then LoggingService.LogDebug(String.Format("Sending email notification to {0} about {1} new products...", NotificationEmails, productMatchesNew.Count))
                Await SendEmailAsync(productMatchesNew)
            End If

            ' Creating only expiries does not trigger this summary line.
            If productsCreated > 0 OrElse productAdditionalsCreated > 0 OrElse smsProductScanCodesCreated > 0 Then
                If LoggingService IsNot Nothing Then LoggingService.LogInfo($"Created products: {productsCreated} PCS products, {productAdditionalsCreated} PCS product additionals, {expiriesCreated} PCS expiries, {smsProductScanCodesCreated} SMS products")
            End If
        Else
            If LoggingService IsNot Nothing Then LoggingService.LogDebug("No products to import")
        End If

    End Function

    ''' <summary>
    ''' Pairs one TeltaBex product with its PCS and SMS records. Members start as the existing
    ''' records or Nothing, and the sync loop fills them in place with created records.
    ''' </summary>
    Private Class ProductMatch
#Region "Properties"

        Public Property ProductCode As String
        Public ReadOnly Property ProductBarcode As String
        Public ReadOnly Property TeltaBexProduct As JDProduct
        Public Property PcsProduct As DbPcsProduct
        Public Property PcsProductAdditional As DbPcsProductAdditional
        Public Property SmsProduct As DbSmsProduct
        Public Property PcsExpiries As List(Of DbPcsProductExpiry)

#End Region 'Properties

#Region " Methods "

        Public Sub New(productBarcodeValue As String, teltaBexProductValue As JDProduct, pcsProductValue As DbPcsProduct, pcsProductAdditionalValue As DbPcsProductAdditional, pcsExpiriesValue As List(Of DbPcsProductExpiry), smsProductValue As DbSmsProduct)
            'ProductCode set to PCS product code to help consolidate TeltaBex products when matching products when 
            'multiple teltabex products can map to the same PCS product.
            ProductCode = pcsProductValue?.fldProductCode
            ' ProductBarcode is the 12-character string taken from the GTIN, not the whole GTIN.
            _ProductBarcode = productBarcodeValue
            _TeltaBexProduct = teltaBexProductValue
            PcsProduct = pcsProductValue
            PcsProductAdditional = pcsProductAdditionalValue
            PcsExpiries = pcsExpiriesValue
            SmsProduct = smsProductValue
        End Sub

        ''' <summary>
        ''' Builds one Product element for the email report, with a child for each record. It
        ''' enumerates PcsExpiries, which the sync loop has set to a list for every match by the
        ''' time reports are built.
        ''' </summary>
        Public Function ToReportProduct() As XElement
            Return New XElement(
                "Product",
                New XElement("Barcode", ProductBarcode),
                ModelHandling.ModelToXElement(TeltaBexProduct, "TeltaBex"),
                ModelHandling.ModelToXElement(PcsProduct, "Pcs"),
                ModelHandling.ModelToXElement(PcsProductAdditional, "PcsAdditional"),
                New XElement("PcsExpiries", From x In PcsExpiries Select ModelHandling.ModelToXElement(x, "Expiry")),
                ModelHandling.ModelToXElement(SmsProduct, "Sms")
            )
        End Function

        ''' <summary>
        ''' Collects the non-null records of the given matches, whether created or existing, and
        ''' saves them per table. Expiry lists that are empty are skipped.
        ''' </summary>
        Public Shared Async Function SavePcsSmsProductsAsync(productMatches As List(Of ProductMatch), pcsConn As SqlConnection, smsConn As SqlConnection, Optional pcsTrans As SqlTransaction = Nothing, Optional smsTrans As SqlTransaction = Nothing) As Task
            Dim pcsProducts As New List(Of DbPcsProduct)
            Dim pcsProductAdditionals As New List(Of DbPcsProductAdditional)
            Dim pcsProductExpiries As New List(Of DbPcsProductExpiry)
            Dim smsProducts As New List(Of DbSmsProduct)

            'Copy in all items from the list of products that need to be stored.
            pcsProducts.AddRange((From match In productMatches Where match.PcsProduct IsNot Nothing Select match.PcsProduct))
            pcsProductAdditionals.AddRange((From match In productMatches Where match.PcsProductAdditional IsNot Nothing Select match.PcsProductAdditional))
            pcsProductExpiries.AddRange((From x In productMatches Where x.PcsExpiries IsNot Nothing AndAlso x.PcsExpiries.Count > 0).SelectMany(Function(x) x.PcsExpiries))
            smsProducts.AddRange((From match In productMatches Where match.SmsProduct IsNot Nothing Select match.SmsProduct))

            ' The PCS tables are saved in order (products, additionals, expiries) on pcsConn and
            ' pcsTrans, and then SMS products on smsConn and smsTrans.
            Await DbPcsProduct.SaveAsync(pcsProducts, pcsConn, pcsTrans)
            Await DbPcsProductAdditional.SaveAsync(pcsProductAdditionals, pcsConn, pcsTrans)
            Await DbPcsProductExpiry.SaveAsync(pcsProductExpiries, pcsConn, pcsTrans)
            Await DbSmsProduct.SaveAsync(smsProducts, smsConn, smsTrans)

        End Function

#End Region 'Methods

    End Class

    ''' <summary>
    ''' Renders the new products into an email through an XSLT template and sends it to
    ''' NotificationEmails.
    ''' </summary>
    Private Async Function SendEmailAsync(newProducts As List(Of ProductMatch)) As Task
        Try
            Dim reportXml As XElement = New XElement(
                "Report",
                New XElement("DateTime", DateTime.Now),
                New XElement("Imported", From x In newProducts Select x.ToReportProduct)
            )

            Dim assembly As Reflection.Assembly = GetType(TeltaBexProductSync).Assembly
            Dim emailTemplate As Valtatia.EmailTemplate.TemplateProcessor
            ' The stylesheet is read as an embedded resource named after the assembly, e.g.
            ' "<assembly name>.TeltaBexProductsImported.xslt".
            Using stream As Stream = assembly.GetManifestResourceStream(assembly.GetName.Name & ".TeltaBexProductsImported.xslt")
                emailTemplate = Valtatia.EmailTemplate.TemplateProcessor.FromStream(stream)
            End Using
            ' The report XML becomes the input document that the template is processed against.
            emailTemplate.Process(New XDocument(reportXml))

            ' The message is built from the processed template and sent through EmailService.
            Await EmailService.Send(emailTemplate.AsMailMessage("a@a.com", Me.NotificationEmails, Nothing, Nothing))
        Catch ex As Exception
            ' Any failure in building or sending the email is logged as a warning and not
            ' rethrown. The products have already been saved, so the sync still completes.
            If LoggingService IsNot Nothing Then LoggingService.LogWarning($"Failed to send TeltaBex products imported email. {ex.GetType.Name}: {ex.Message}")
        End Try

    End Function

#End Region 'Methods

End Class
