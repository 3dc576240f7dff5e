' Fills in product details on stocktake rows that were saved with only a scanned barcode, and
' provides the helpers that write the result back and check barcodes. LoadProductDetails opens one
' connection and copies the raw barcode into the scanned-code column wherever that column is null.
' It then reads the unfilled rows in the chosen date range and picks a parsing branch from each
' barcode's length. Every branch derives a product EAN, looks the product up through
' clsPCSProduct, and fills one set of working variables shared by all branches. Quantity and
' weight are then adjusted by the customer customization or by the product's fixed weight, and
' Update writes the values back to the row by its ID. Option Compare Text makes the string
' comparisons below case-insensitive.
Option Compare Text

Imports Valtatia.Barcoding
Imports Valtatia.Barcoding.Parsing
Imports Valtatia.Logging
Imports System.Data.SqlClient

Namespace PlantControlSystem
''' <summary>
''' Holds only Shared members, so callers use it without creating an instance.
''' </summary>
Public Class clsPCSStocktake

    ''' <summary>
    ''' Returns True only when every selected row has been processed; any exception is logged and
    ''' the function returns its default False. Each matching row is written by its own Update call,
    ''' so rows handled before a failure keep their changes.
    ''' </summary>
    Friend Shared Function LoadProductDetails(ByVal strPCSConnectionString As String, ByVal dteSelectedStartDate As Date, ByVal dteSelectedEndDate As Date) As Boolean
        Dim xscPCSConnection As SqlConnection
        ' These working values are declared once outside the loop and shared by every barcode
        ' branch. They must be reset after each row (see the end of the loop), or one row's values
        ' would leak into the next.
        Dim strBarcode As String, lngBarcode As Long, strGrade As String, strProdCode As String
        Dim strDescription As String, strPackage As String, dcmValue As Decimal, strSpecie As String
        Dim dcmLevel As Decimal, dcmLevelWeight As Decimal
        Dim strBarcodeType As String
        Dim dcmAmount As Decimal, dcmWeight As Decimal
        Dim dstProduct As DataSet
        Dim dtsTables As DataSet
        Dim intIndex As Integer, lngProdID As Long
        Dim lngStockTakeEAN As Long, lngBatchNumber As Long
        Dim strScannedProdCode As String
        Dim strEAN128 As String
        Dim dcmFixedWeight As Decimal
        Dim blnResult As Boolean = True
        Try
            xscPCSConnection = New SqlConnection(strPCSConnectionString)
            ' A single open connection is passed to every lookup and update in the loop, and the
            ' Finally block closes it.
            xscPCSConnection.Open()

            'Update Scanned code if that one is null
            Using cmSql As SqlCommand = SqlCommandFactory.Create("UPDATE StockTake SET StockTakeScannedCode = fldStockTakeProductBarCode WHERE(StockTakeScannedCode Is NULL)", xscPCSConnection, Nothing)
                ' This runs on every StockTake row, not only those in the date range. Rows whose
                ' scanned code was null now hold the raw barcode, so the scanned-code read for
                ' each row below gets a string instead of DBNull. Rows where both columns are null
                ' stay null.
                cmSql.ExecuteNonQuery()
            End Using


            ' Only rows whose description and product code are both empty strings are picked up.
            ' Once Update writes a non-empty description and code, the row drops out of later
            ' runs. Rows holding NULL in those columns do not match '' and are not selected.
            Dim scmPCSCommand As SqlCommand = SqlCommandFactory.Create("SELECT fldStockTakeID, fldStockTakeProductDescription, fldStockTakeProductPackage, fldStockTakeProductWeight, fldStockTakeProductQty, fldStockTakeProductCode, fldStockTakeProductBarCode, fldStockTakeGrade, fldStockTakeBBD, fldStockTakeEAN, fldStockTakeProductPrice, fldStockTakeProductType, fldStockTakeProductQtyCurrent, fldStockTakeProductWeightCurrent, fldStockTakeProductSpecie, fldStockTakeDate, fldStockTakeSerial, fldStockTakeLocationID, StockTakeScannedCode FROM StockTake WHERE (fldStockTakeDate BETWEEN @StartDate AND @EndDate) AND (fldStockTakeProductDescription = '') AND (fldStockTakeProductCode = '') ORDER BY fldStockTakeID", xscPCSConnection, Nothing)
            scmPCSCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = dteSelectedStartDate.Date
            ' Moves the end bound to 23:59:59 of the end day so that BETWEEN includes that whole
            ' day. For example, an end date of the 5th at 14:00 becomes the 5th at 23:59:59.
            scmPCSCommand.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = dteSelectedEndDate.Date.AddSeconds(86399)
            Dim sdaPCSAdapater As New SqlDataAdapter(scmPCSCommand)
            dtsTables = New DataSet()
            sdaPCSAdapater.Fill(dtsTables, "StockTake")

            For intIndex = 0 To dtsTables.Tables(0).Rows.Count - 1
                lngProdID = dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeID")
                ' The scanned code is the full string that the EAN128 parser reads in the Case
                ' Else and customization paths. The barcode column itself is only used to choose
                ' the branch and to cut out the EAN.
                strEAN128 = dtsTables.Tables(0).Rows(intIndex).Item("StockTakeScannedCode")

                ' The length of the stored barcode decides how the EAN is obtained. Length 1 means
                ' the product is found by its code. Length 12 is used directly as the EAN. Lengths
                ' 36 and 45 must start with "01". Any other length takes twelve characters from
                ' position 4.
                Select Case Len(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"))
                    Case 1 'keep the barcode from the existing line and update the fields.
                        If Not IsDBNull(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductCode")) Then
                            strScannedProdCode = dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductCode")
                            ' Only the first returned row is used. If nothing is found,
                            ' lngStockTakeEAN stays 0, so the row is not updated even though
                            ' blnResult remains True.
                            dstProduct = clsPCSProduct.GetDataSetLike(xscPCSConnection, New SqlParameter("@fldProductCode", strScannedProdCode))
                            If dstProduct.Tables(0).Rows.Count > 0 Then
                                lngBarcode = dstProduct.Tables(0).Rows(0).Item("fldProductEANBarcode")
                                strBarcode = lngBarcode
                                lngStockTakeEAN = lngBarcode
                                strGrade = dstProduct.Tables(0).Rows(0).Item("fldProductGrade")
                                strProdCode = strScannedProdCode
                                strDescription = dstProduct.Tables(0).Rows(0).Item("fldProductDescription")
                                strPackage = dstProduct.Tables(0).Rows(0).Item("fldProductPackage")
                                dcmValue = dstProduct.Tables(0).Rows(0).Item("fldProductValue")
                                strSpecie = ""
                                dcmLevel = dstProduct.Tables(0).Rows(0).Item("fldProductLevel")
                                dcmLevelWeight = dstProduct.Tables(0).Rows(0).Item("fldProductLevelWeight")
                                strBarcodeType = ""
                                ' For weight-based products the counted quantity is stored as the
                                ' weight. Otherwise it is stored as the amount, which the later
                                ' fixed-weight step then leaves alone because it is already
                                ' positive.
                                If dstProduct.Tables(0).Rows(0).Item("fldProductWeightBase") = True Then
                                    dcmWeight = dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductQty")
                                Else
                                    dcmAmount = dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductQty")
                                End If
                            End If
                            dstProduct.Clear()
                        End If

                    Case 12
                        lngBarcode = dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode")
                        ' If the 12 digits are not a known product EAN, GetProductBarcode may
                        ' return a replacement EAN. An empty result keeps the scanned digits.
                        If clsPCSProduct.CheckProductEANCode(xscPCSConnection, CStr(lngBarcode)) = False Then
                            strBarcode = clsPCSProduct.GetProductBarcode(xscPCSConnection, CStr(lngBarcode))
                            If strBarcode <> String.Empty Then
                                lngBarcode = strBarcode
                            End If
                        End If
                        strBarcode = lngBarcode
                        lngStockTakeEAN = lngBarcode
                        ' Cleared here and set again only when the product lookup returns a row,
                        ' so an unmatched barcode skips the write-back.
                        blnResult = False

                        dstProduct = clsPCSProduct.GetDataSetLike(xscPCSConnection, New SqlParameter("@fldProductEANBarcode", lngBarcode))
                        If dstProduct.Tables(0).Rows.Count > 0 Then
                            blnResult = True
                            strGrade = dstProduct.Tables(0).Rows(0).Item("fldProductGrade")
                            strProdCode = dstProduct.Tables(0).Rows(0).Item("fldProductCode")
                            strDescription = dstProduct.Tables(0).Rows(0).Item("fldProductDescription")
                            strPackage = dstProduct.Tables(0).Rows(0).Item("fldProductPackage")
                            dcmValue = dstProduct.Tables(0).Rows(0).Item("fldProductValue")
                            strSpecie = ""
                            dcmLevel = dstProduct.Tables(0).Rows(0).Item("fldProductLevel")
                            dcmLevelWeight = dstProduct.Tables(0).Rows(0).Item("fldProductLevelWeight")
                            strBarcodeType = ""
                            If dstProduct.Tables(0).Rows(0).Item("fldProductWeightBase") = True Then
                                dcmWeight = dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductQty")
                            Else
                                dcmAmount = dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductQty")
                            End If
                        End If
                        dstProduct.Clear()

                    Case 36 'Generic barcode

                        ' CheckEAN128Barcode36 requires the "01" prefix and exactly 36 characters.
                        ' Other 36-character barcodes fall through this Case with nothing set, and
                        ' the row is not updated.
                        If CheckEAN128Barcode36(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode")) = True Then
                            ' Skips the "01" prefix and the next character and takes the next
                            ' twelve. For example, "0101234567890125…" yields "123456789012".
                            If IsNumeric(Mid(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"), 4, 12)) = True Then
                                lngBarcode = Mid(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"), 4, 12)
                                If clsPCSProduct.CheckProductEANCode(xscPCSConnection, CStr(lngBarcode)) = False Then
                                    strBarcode = clsPCSProduct.GetProductBarcode(xscPCSConnection, CStr(lngBarcode))
                                    If strBarcode <> String.Empty Then
                                        lngBarcode = strBarcode
                                    End If
                                End If

                                lngBatchNumber = Right(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"), 8)
                                strBarcode = lngBarcode
                                lngStockTakeEAN = lngBarcode
                                blnResult = False
                                dstProduct = clsPCSProduct.GetDataSetLike(xscPCSConnection, New SqlParameter("@fldProductEANBarcode", lngBarcode))
                                If dstProduct.Tables(0).Rows.Count > 0 Then
                                    blnResult = True
                                    strGrade = dstProduct.Tables(0).Rows(0).Item("fldProductGrade")
                                    strProdCode = dstProduct.Tables(0).Rows(0).Item("fldProductCode")
                                    strDescription = dstProduct.Tables(0).Rows(0).Item("fldProductDescription")
                                    strPackage = dstProduct.Tables(0).Rows(0).Item("fldProductPackage")
                                    dcmValue = dstProduct.Tables(0).Rows(0).Item("fldProductValue")
                                    strSpecie = ""
                                    dcmLevel = dstProduct.Tables(0).Rows(0).Item("fldProductLevel")
                                    dcmLevelWeight = dstProduct.Tables(0).Rows(0).Item("fldProductLevelWeight")
                                    strBarcodeType = ""
                                    ' The barcode on this path is a non-null 36-character value,
                                    ' so this test passes. The weight is then the net-weight
                                    ' element parsed from the barcode, or 0 when the barcode has
                                    ' none.
                                    If Not IsDBNull(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode")) Or dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode") = "" Then
                                        ' dcmAmount is still 0 here, so the quantity is worked out
                                        ' after the Select, from the fixed weight or the parsed
                                        ' barcode.
                                        dcmWeight = clsPCSStocktake.GetProductWeightByEAN128(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"))
                                    End If
                                End If
                                dstProduct.Clear()
                            End If
                        End If

                    Case 45 'GS1 Barcode

                        ' The 45-character path follows the 36-character one. The difference is
                        ' that the prefix is tested inline, with no separate length check.
                        If Mid(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"), 1, 2) = "01" Then
                            If IsNumeric(Mid(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"), 4, 12)) = True Then
                                lngBarcode = Mid(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"), 4, 12)
                                If clsPCSProduct.CheckProductEANCode(xscPCSConnection, CStr(lngBarcode)) = False Then
                                    strBarcode = clsPCSProduct.GetProductBarcode(xscPCSConnection, CStr(lngBarcode))
                                    If strBarcode <> String.Empty Then
                                        lngBarcode = strBarcode
                                    End If
                                End If

                                lngBatchNumber = Right(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"), 8)
                                strBarcode = lngBarcode
                                lngStockTakeEAN = lngBarcode
                                blnResult = False
                                dstProduct = clsPCSProduct.GetDataSetLike(xscPCSConnection, New SqlParameter("@fldProductEANBarcode", lngBarcode))
                                If dstProduct.Tables(0).Rows.Count > 0 Then
                                    blnResult = True
                                    strGrade = dstProduct.Tables(0).Rows(0).Item("fldProductGrade")
                                    strProdCode = dstProduct.Tables(0).Rows(0).Item("fldProductCode")
                                    strDescription = dstProduct.Tables(0).Rows(0).Item("fldProductDescription")
                                    strPackage = dstProduct.Tables(0).Rows(0).Item("fldProductPackage")
                                    dcmValue = dstProduct.Tables(0).Rows(0).Item("fldProductValue")
                                    strSpecie = ""
                                    dcmLevel = dstProduct.Tables(0).Rows(0).Item("fldProductLevel")
                                    dcmLevelWeight = dstProduct.Tables(0).Rows(0).Item("fldProductLevelWeight")
                                    strBarcodeType = ""
                                    If Not IsDBNull(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode")) Or dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode") = "" Then
                                        dcmWeight = clsPCSStocktake.GetProductWeightByEAN128(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"))
                                    End If
                                End If
                                dstProduct.Clear()
                            End If
                        End If

                    Case Else
                        ' For lengths with no dedicated Case, the same twelve characters starting
                        ' at position 4 are used. If they are not numeric, nothing is set and
                        ' lngStockTakeEAN stays 0, so the row is not updated.
                        If IsNumeric(Mid(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"), 4, 12)) = True Then
                            lngBarcode = CLng(Mid(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode"), 4, 12))
                            If clsPCSProduct.CheckProductEANCode(xscPCSConnection, CStr(lngBarcode)) = False Then
                                strBarcode = clsPCSProduct.GetProductBarcode(xscPCSConnection, CStr(lngBarcode))
                                If strBarcode <> String.Empty Then
                                    lngBarcode = strBarcode
                                End If
                            End If
                            strBarcode = lngBarcode
                            lngStockTakeEAN = lngBarcode
                            dstProduct = clsPCSProduct.GetDataSetLike(xscPCSConnection, New SqlParameter("@fldProductEANBarcode", lngBarcode))
                            If dstProduct.Tables(0).Rows.Count > 0 Then
                                blnResult = True
                                strGrade = dstProduct.Tables(0).Rows(0).Item("fldProductGrade")
                                strProdCode = dstProduct.Tables(0).Rows(0).Item("fldProductCode")
                                strDescription = dstProduct.Tables(0).Rows(0).Item("fldProductDescription")
                                strPackage = dstProduct.Tables(0).Rows(0).Item("fldProductPackage")
                                dcmValue = dstProduct.Tables(0).Rows(0).Item("fldProductValue")
                                strSpecie = ""
                                dcmLevel = dstProduct.Tables(0).Rows(0).Item("fldProductLevel")
                                dcmLevelWeight = dstProduct.Tables(0).Rows(0).Item("fldProductLevelWeight")
                                strBarcodeType = ""
                                ' For barcodes longer than 25 characters, the weight is parsed
                                ' from the scanned-code string rather than from the barcode
                                ' column. A missing net-weight element or a parse exception both
                                ' give 0.
                                If Len(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode")) > 25 And (Not IsDBNull(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode")) Or dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode") = "") Then
                                    Try
                                        Dim ObjEAN128 As EAN128 = New EAN128(strEAN128, False)
                                        If ObjEAN128.HasNetWeight Then
                                            dcmWeight = ObjEAN128.ValueNetWeight
                                        Else
                                            dcmWeight = 0
                                        End If
                                    Catch ex As Exception
                                        dcmWeight = 0
                                    End Try
                                End If
                            Else
                                ' Unlike the branches above, blnResult starts True here, so it has
                                ' to be cleared explicitly when the product is not found.
                                blnResult = False
                            End If
                            dstProduct.Clear()
                        End If
                End Select

                If blnResult = True Then
                    ' The customization value is lowercased before the comparison. For the
                    ' "renvaria" customer the quantity is taken from the barcode or fixed at 1,
                    ' and the weight is left as the branch set it.
                    If LCase(clsPcsConfig.GetValue(xscPCSConnection, "DefaultCustomerCustomization")) = "renvaria" Then
                        Dim intPieces As Integer = clsPCSProduct.GetPieces(xscPCSConnection, strProdCode)
                        ' When GetPieces returns 0, the quantity comes from the EAN-128 quantity
                        ' element of a scanned code longer than 25 characters. A missing element,
                        ' a parse failure or a shorter code all give 1. Products with a non-zero
                        ' piece count always get 1.
                        If intPieces = 0 Then
                            'Convert EAN-128 to Quantity
                            If Len(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode")) > 25 Then
                                Try
                                    Dim ObjEAN128 As EAN128 = New EAN128(strEAN128, False)
                                    If ObjEAN128.HasQuantity Then
                                        dcmAmount = ObjEAN128.ValueQuantity
                                    Else
                                        dcmAmount = 1
                                    End If
                                Catch ex As Exception
                                    dcmAmount = 1
                                End Try
                            Else
                                dcmAmount = 1
                            End If
                        Else
                            dcmAmount = 1
                        End If
                    Else
                        Dim dcmTempWeight As Decimal = clsPCSProduct.GetFixWgt(xscPCSConnection, strProdCode)
                        If dcmTempWeight > 0 And dcmWeight > 0 Then
                            ' When both the fixed unit weight and the measured weight are
                            ' positive, the count is the measured weight divided by the unit
                            ' weight, rounded up. For example, 12.5 / 5 = 2.5 becomes 3.
                            dcmAmount = Math.Ceiling(dcmWeight / dcmTempWeight)
                        Else
                            ' This only runs when the branch left no amount, as in the 36, 45 and
                            ' Case Else paths, or in the length-12 path for weight-based products.
                            If dcmAmount <= 0 Then
                                If Len(dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductBarCode")) > 25 Then
                                    Try
                                        Dim ObjEAN128 As EAN128 = New EAN128(strEAN128, False)
                                        If ObjEAN128.HasQuantity Then
                                            dcmAmount = ObjEAN128.ValueQuantity
                                        Else
                                            dcmAmount = dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductQty")
                                            If dcmAmount <> 0 Then
                                                ' The row's quantity multiplies the weight found so
                                                ' far. With weight 0, for example quantity 4 times
                                                ' 0, the result stays 0, and the check below
                                                ' replaces it.
                                                dcmWeight = dcmAmount * dcmWeight
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' A parse failure here leaves the amount at 0, unlike the
                                        ' customization path, which falls back to 1.
                                        dcmAmount = 0
                                    End Try
                                Else
                                    dcmAmount = dtsTables.Tables(0).Rows(intIndex).Item("fldStockTakeProductQty")
                                    If dcmAmount <> 0 Then
                                        dcmWeight = dcmAmount * dcmWeight
                                    End If
                                End If
                            End If
                            If dcmWeight <= 0 Then
                                ' A row still without a positive weight gets the product's fixed
                                ' unit weight. For example, fixed weight 2, weight 0 and quantity
                                ' 4 store amount 4 and weight 2.
                                dcmWeight = dcmTempWeight
                            End If

                        End If
                    End If

                    ' A zero EAN marks a row whose product was never resolved, so the update is
                    ' skipped even when blnResult is True.
                    If lngStockTakeEAN > 0 Then
                        ' Every call builds new SqlParameter objects, because Update adds them to
                        ' its own command and ADO.NET does not allow one parameter object in two
                        ' collections.
                        Call clsPCSStocktake.Update(xscPCSConnection, lngProdID, _
                            New SqlParameter("@fldStockTakeProductBarCode", strBarcode), _
                            New SqlParameter("@fldStockTakeEAN", lngStockTakeEAN), _
                            New SqlParameter("@fldStockTakeGrade", strGrade), _
                            New SqlParameter("@fldStockTakeProductCode", strProdCode), _
                            New SqlParameter("@fldStockTakeProductDescription", strDescription), _
                            New SqlParameter("@fldStockTakeProductPackage", strPackage), _
                            New SqlParameter("@fldStockTakeProductPrice", dcmValue), _
                            New SqlParameter("@fldStockTakeProductSpecie", strSpecie), _
                            New SqlParameter("@fldStockTakeProductQtyCurrent", dcmLevel), _
                            New SqlParameter("@fldStockTakeProductWeightCurrent", dcmLevelWeight), _
                            New SqlParameter("@fldStockTakeProductType", strBarcodeType), _
                            New SqlParameter("@fldStockTakeProductWeight", dcmWeight), _
                            New SqlParameter("@fldStockTakeProductQty", dcmAmount))


                    End If
                End If
                ' The reset is what keeps the next row independent. For example, without it, a
                ' leftover positive dcmAmount would skip the quantity logic for the next row.
                blnResult = True
                strBarcode = ""
                lngStockTakeEAN = 0
                strGrade = ""
                strProdCode = ""
                strDescription = ""
                strPackage = ""
                dcmValue = 0
                strSpecie = ""
                dcmLevel = 0
                dcmLevelWeight = 0
                strBarcodeType = ""
                dcmWeight = 0
                strEAN128 = ""
                dcmAmount = 0


            Next
            LoadProductDetails = True
        Catch ex As Exception
            ' The loop stops at the first failing row, and the rest of the range stays unfilled
            ' until the next run.
            Log.LogError(ex.ToString)
        Finally
            ' The connection is Nothing only if creating it threw, for example on a malformed
            ' connection string.
            If xscPCSConnection IsNot Nothing Then
                xscPCSConnection.Close()
                xscPCSConnection.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds the SET list from the parameter names themselves, so each name without its "@" must
    ''' match a STOCKTAKE column. With no parameters the SET list is empty, the statement cannot
    ''' run, and the error is rethrown in wrapped form.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, _
   ByVal lngfldStockTakeID As Long, _
ParamArray aspParams() As SqlParameter)

        Dim lstrUpdatePairs As List(Of String)

        lstrUpdatePairs = New List(Of String)()

        Try
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    ' This check runs before any SQL is built, so a badly named parameter never
                    ' reaches the database. The exception is caught below and rethrown in wrapped
                    ' form.
                    Throw New ApplicationException( _
                     "Parameter name missing leading '@'. Parameter: " & _
                     spParam.ParameterName)
                End If

                ' Turns "@fldStockTakeGrade" into "[fldStockTakeGrade] = @fldStockTakeGrade". The
                ' brackets let column names that clash with keywords still parse.
                lstrUpdatePairs.Add( _
                 "[" & spParam.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & _
                  spParam.ParameterName)
            Next spParam

            Using scmCommand As SqlCommand = _
              SqlCommandFactory.Create( _
                    "UPDATE [STOCKTAKE] SET " & _
                    String.Join(", ", lstrUpdatePairs.ToArray()) & _
                    " WHERE [fldStockTakeID] = @fldStockTakeID", _
                    scConnection, Nothing)

                ' The row ID is added separately as BigInt so that the WHERE clause always matches
                ' on the key, whatever the caller passes.
                scmCommand.Parameters.Add( _
                  "@fldStockTakeID", SqlDbType.BigInt).Value = _
                  lngfldStockTakeID

                ' The caller's own parameter objects are attached to this command and stay in its
                ' collection, so they cannot be reused in another command.
                scmCommand.Parameters.AddRange(aspParams)

                scmCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Any failure, including the missing-"@" check, reaches the caller as an
            ' ApplicationException. The message names this routine and the table, and the original
            ' exception is kept as InnerException.
            Throw New ApplicationException( _
             "clsPCSSTOCKTAKE.Update: Error updating record in " & _
             "table ""STOCKTAKE"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the net-weight element of a GS1-128 string, or 0 when there is none. A parse
    ''' exception is not caught here; in LoadProductDetails it reaches the outer handler, which logs
    ''' it and ends processing.
    ''' </summary>
    Public Shared Function GetProductWeightByEAN128(ByVal strEAN128Barcode As String) As Decimal
        Dim ObjEAN128 As EAN128 = New EAN128(strEAN128Barcode, False)
        If ObjEAN128.HasNetWeight Then
            GetProductWeightByEAN128 = ObjEAN128.ValueNetWeight
        Else
            GetProductWeightByEAN128 = 0
        End If
    End Function

    ''' <summary>
    ''' True only for strings that start with "01" and are exactly 36 characters long. "And"
    ''' evaluates both tests.
    ''' </summary>
    Public Shared Function CheckEAN128Barcode36(strEAN128Barcode As String) As Boolean
        Try
            If Mid(strEAN128Barcode, 1, 2) = "01" And Len(strEAN128Barcode) = 36 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' After logging, the function falls through without a Return and so yields False, the
            ' Boolean default.
            Log.LogError(ex.ToString)
        End Try
    End Function

End Class
End Namespace
