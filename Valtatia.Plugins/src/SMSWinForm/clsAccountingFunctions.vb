Option Compare Text

Imports System.Data.SqlClient
Imports System.Globalization
Imports Valtatia.Plugins.PlantControlSystem

Namespace SMSWinForm
Public Class clsAccountingFunctions
    ''' <summary>
    ''' Rounds half away from zero at intPrecision decimal places by scaling the absolute value,
    ''' adding 0.5, flooring, then restoring the sign and scale. Example: -2.345 at precision 2
    ''' gives sign -1, 234.5 + 0.5 = 235, floor 235, result -2.35; a zero input has sign 0 and
    ''' returns 0. A precision of 29 or more, or a value whose scaled magnitude exceeds the Decimal
    ''' range, raises OverflowException, which is rethrown.
    ''' </summary>
    Public Shared Function RoundCommon(ByVal decValue As Decimal, ByVal intPrecision As Integer) As Decimal
        Try
            Dim intSign = Math.Sign(decValue)
            Dim decMultiplier As Decimal = CDec(Math.Pow(10, intPrecision))
            ' Working on Math.Abs keeps ties symmetric: 2.5 and -2.5 at precision 0 both end at
            ' magnitude 3, whereas flooring the signed value would send -2.5 to -2.
            Dim decReturn As Decimal = Math.Floor(Math.Abs(decValue) * decMultiplier + 0.5D)
            Return (CDec(intSign) * decReturn) / decMultiplier

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same rounding as the overload above, but the precision comes from the
    ''' DefaultAccountingAccuracyDigits setting read through clsSMSConfig.GetValue with "4" as its
    ''' default argument, so the setting is fetched again on every call. A stored value that CInt
    ''' cannot convert raises an exception that is rethrown.
    ''' </summary>
    Public Shared Function RoundCommon(ByVal sqlConn As SqlConnection, ByVal decValue As Decimal) As Decimal
        Try
            Dim intPrecision As Integer = CInt(clsSMSConfig.GetValue(sqlConn, "DefaultAccountingAccuracyDigits", "4"))
            Dim intSign = Math.Sign(decValue)
            Dim decMultiplier As Decimal = CDec(Math.Pow(10, intPrecision))
            Dim decReturn As Decimal = Math.Floor(Math.Abs(decValue) * decMultiplier + 0.5D)
            Return (CDec(intSign) * decReturn) / decMultiplier
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the SELECT yields at least one row whose strField equals strValue,
    ''' otherwise False. Only the value is bound as a parameter; strField and strTable are spliced
    ''' into the SQL text, the table in square brackets and the field bare, so both must be table
    ''' and column names chosen by code.
    ''' </summary>
    Friend Shared Function SMS_CheckRecordExists(ByVal SqlConnection As SqlConnection, ByVal strField As String, ByVal strTable As String, _
    ByVal strValue As String, ByVal blnString As Boolean) As Boolean
        'Check whether a record with strValue in field strField exists in table strTable
        'If the value is a string pass in blnstring=true

        SMS_CheckRecordExists = False
        Dim strSQL As String
        ' Both branches build the same statement; blnString only changes how the @Value parameter
        ' is typed below.
        If blnString Then
            strSQL = "SELECT" & " " & strField & " " & "FROM [" & strTable & "]" & " " & "WHERE" & " " & "(" & strField & " = @Value" & ")"
        Else
            'The value is numeric so no need for '
            strSQL = "SELECT" & " " & strField & " " & "FROM [" & strTable & "]" & " " & "WHERE" & " " & "(" & strField & " = @Value" & ")"
        End If
        Using sqlcmd = SqlCommandFactory.Create(strSQL, SqlConnection, Nothing)
            If blnString Then
                ' A null string is sent as an empty string so the parameter always carries a
                ' value.
                sqlcmd.Parameters.AddWithValue("@Value", If(strValue, String.Empty))
            Else
                Dim strNumber As String = If(strValue, String.Empty).Trim()
                Dim lngNumber As Long
                ' Numeric text is parsed with the invariant culture: whole numbers such as "42"
                ' bind as BigInt, anything else goes through Decimal.Parse, so "12.5" binds as
                ' Decimal 12.5. Empty, null or non-numeric text makes Decimal.Parse throw
                ' FormatException before the query runs.
                If Long.TryParse(strNumber, NumberStyles.Integer, CultureInfo.InvariantCulture, lngNumber) Then
                    sqlcmd.Parameters.Add("@Value", SqlDbType.BigInt).Value = lngNumber
                Else
                    sqlcmd.Parameters.Add("@Value", SqlDbType.Decimal).Value = Decimal.Parse(strNumber, NumberStyles.Number, CultureInfo.InvariantCulture)
                End If
            End If
            ' Every row read sets the result to True; an empty result leaves the False assigned at
            ' the start.
            Using SqlReader As SqlDataReader = sqlcmd.ExecuteReader
                While (SqlReader.Read())
                    SMS_CheckRecordExists = True
                End While
                SqlReader.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the lowest special cost in ProductRetailSpecial for the product and company, or 0
    ''' when no row applies. Rows flagged date dependent count only while the current time lies
    ''' between their start and end dates inclusive; other rows always count. Example: an
    ''' always-valid row at 5.00 and a current dated row at 3.00 return 3.00.
    ''' </summary>
    Private Shared Function GetProductRetailSpecialPriceOnly(ByVal sqlConn As SqlConnection, lngSMSCompanyID As Long, ByVal strProductCode As String) As Decimal
        Dim decSpecialPrice As Decimal = 0

        Try

            'Build SQLCommand:
            Dim sqlcmd As SqlCommand = SqlCommandFactory.Create("SELECT * FROM ProductRetailSpecial WHERE (fldProductCode = @ProductCode) AND (fldProductRetailSpecialCompanyID = " & lngSMSCompanyID & ")", sqlConn, Nothing)
            ' A null product code becomes an empty string; the company ID, a Long, was written
            ' into the command text as digits instead of being bound.
            sqlcmd.Parameters.AddWithValue("@ProductCode", If(strProductCode, String.Empty))
            Dim da As New SqlClient.SqlDataAdapter(sqlcmd)

            'Fill dataset with headers:
            Dim ds As New DataSet
            da.Fill(ds, "tTransactions")

            'Loop through all order product related records to add single payment records and work out current price based on promotions, then fill dataset with lines:
            For Each drCurrentRecord As DataRow In ds.Tables(0).Rows

                'Check for any productcode and check promo dates.....assume only the line of the current saleproduct is to be determined
                If Not drCurrentRecord("fldProductCode") Is DBNull.Value Then
                    ' Dated rows are checked against DateTime.Now each time the method runs, so
                    ' the same data can give different prices at different times; a DBNull flag
                    ' makes CBool throw, and the Catch below wraps that.
                    If CBool(drCurrentRecord("fldProductRetailSpecialDateDependent")) = True Then
                        'Update current prices depending on existence of price promotion per item code:
                        If (DateTime.Now >= drCurrentRecord("fldProductRetailSpecialStartDate") And DateTime.Now <= drCurrentRecord("fldProductRetailSpecialEndDate")) Then
                            ' 0 serves as the nothing-found-yet marker, so the first qualifying
                            ' row is taken and each later one replaces it only when cheaper.
                            If decSpecialPrice > drCurrentRecord("fldProductRetailSpecialCost") Or decSpecialPrice = 0 Then
                                decSpecialPrice = drCurrentRecord("fldProductRetailSpecialCost")
                            End If
                        End If
                    Else
                        'Get single price for all time
                        If decSpecialPrice > drCurrentRecord("fldProductRetailSpecialCost") Or decSpecialPrice = 0 Then
                            decSpecialPrice = drCurrentRecord("fldProductRetailSpecialCost")
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' The wrapper prefixes the method name and keeps the original exception as
            ' InnerException.
            Throw New ApplicationException("clsAccountingFunctions.GetProductRetailSpecialPriceOnly Error: " & ex.Message, ex)
        End Try

        GetProductRetailSpecialPriceOnly = decSpecialPrice
        Exit Function
    End Function

    ''' <summary>
    ''' Picks the base price column for the company's level from
    ''' clsPCSProductRetail.GetCompanyLevel, falls back to ProductPrice2 when that column is 0, and
    ''' then lets a positive special price replace it if lower. Example: level 3,
    ''' fldPriceRetailPrice3 = 0, ProductPrice2 = 12.00 and a special of 10.00 give 10.00; with a
    ''' special of 15.00 the result stays 12.00.
    ''' </summary>
    Public Shared Function GetProductPrice(ByVal SQLPCSConnection As SqlConnection, lngCompanyID As Long, strProductCode As String) As Decimal
        Dim decProductPrice As Decimal = 0
        Dim decSpecialPrice As Decimal = 0
        Try
            Dim intCompanyLevel As Integer = clsPCSProductRetail.GetCompanyLevel(SQLPCSConnection, lngCompanyID)

            'Get all client-specific product prices:
            Dim ds As DataSet = clsPCSProduct.GetPriceDataset(SQLPCSConnection, strProductCode)
            ' Each row overwrites decProductPrice, so with several rows the last one wins; with no
            ' rows the base price stays 0, no special can be both positive and below it, and 0 is
            ' returned.
            For Each drProduct As DataRow In ds.Tables(0).Rows
                Select Case intCompanyLevel
                    Case 0
                        decProductPrice = drProduct("fldPriceRetailCost")
                    Case 1
                        decProductPrice = drProduct("fldPriceRetailPrice1")
                    Case 2
                        decProductPrice = drProduct("fldPriceRetailPrice2")
                    Case 3
                        decProductPrice = drProduct("fldPriceRetailPrice3")
                    Case 4
                        decProductPrice = drProduct("fldPriceRetailPrice4")
                    Case 5
                        decProductPrice = drProduct("fldPriceRetailPrice5")
                    Case 6
                        decProductPrice = drProduct("fldPriceRetailPrice6")
                    Case 7
                        decProductPrice = drProduct("fldPriceRetailPrice7")
                    Case 8
                        decProductPrice = drProduct("fldPriceRetailPrice8")
                    Case 9
                        decProductPrice = drProduct("fldPriceRetailPrice9")
                    Case 10
                        decProductPrice = drProduct("fldPriceRetailPrice10")
                    ' Level 0 and any level outside 1 to 10 both use fldPriceRetailCost.
                    Case Else
                        decProductPrice = drProduct("fldPriceRetailCost")
                End Select

                'If client-specific price is 0, then just get the standard product price:
                If decProductPrice = 0 Then
                    decProductPrice = drProduct("ProductPrice2")
                End If
            Next

            ' The special price is compared only once the base price is final, so a special has to
            ' beat the ProductPrice2 fallback too.
            decSpecialPrice = GetProductRetailSpecialPriceOnly(SQLPCSConnection, lngCompanyID, strProductCode)

            'Check if any promotions are eligible:
            If decSpecialPrice < decProductPrice And decSpecialPrice > 0 Then
                decProductPrice = decSpecialPrice
            End If

        Catch ex As Exception

            Throw New ApplicationException("clsAccountingFunctions.GetProductPrice Error: " & ex.Message, ex)

        End Try
        Return decProductPrice
    End Function


    ''' <summary>
    ''' Returns the line amount excluding tax and sets decLineTaxAmount through ByRef. The unit
    ''' price is rounded to 2 places and the weight to the DefaultAccountingAccuracyDigits precision
    ''' before multiplying; weight-based lines use weight, all others quantity, and a Nothing
    ''' weight-based flag takes the quantity path. Tax is computed from the unrounded product times
    ''' the rate and rounded on its own, and stays 0 unless blnIsTaxble is True.
    ''' </summary>
    Friend Shared Function CalculateOrderLineAmountExGT(ByVal sqlConn As SqlConnection, ByVal decItemUnitPrice As Decimal,
                                                        ByVal decOrderItemWeight As Decimal, ByVal decOrderItemQuantity As Decimal,
                                                        blnIsWeightBased As Boolean?, blnIsTaxble As Boolean?, ByRef decLineTaxAmount As Decimal,
                                                        Optional intLineTotalRoundingDecimalPlaces As Integer = 2) As Decimal
        ' The DefaultSaleTax setting is read on every call, with "0.1" as the default argument,
        ' and is multiplied in directly, so 0.1 means ten percent.
        Dim decTaxRate As Decimal = clsGeneralMethods.ParseDecimal(clsSMSConfig.GetValue(sqlConn, "DefaultSaleTax", "0.1"), -1, 0)

        decLineTaxAmount = 0
        Dim decOrderItemAmount As Decimal

        decItemUnitPrice = RoundCommon(decItemUnitPrice, 2)
        decOrderItemWeight = RoundCommon(sqlConn, decOrderItemWeight)
        If blnIsWeightBased = True Then
            'Round to 2 decimal places:
            decOrderItemAmount = RoundCommon(decItemUnitPrice * decOrderItemWeight, intLineTotalRoundingDecimalPlaces)
            If blnIsTaxble IsNot Nothing AndAlso blnIsTaxble = True Then decLineTaxAmount = RoundCommon(decItemUnitPrice * decOrderItemWeight * decTaxRate, intLineTotalRoundingDecimalPlaces)
        Else
            decOrderItemAmount = RoundCommon(decItemUnitPrice * decOrderItemQuantity, intLineTotalRoundingDecimalPlaces)
            If blnIsTaxble IsNot Nothing AndAlso blnIsTaxble = True Then decLineTaxAmount = RoundCommon(decItemUnitPrice * decOrderItemQuantity * decTaxRate, intLineTotalRoundingDecimalPlaces)
        End If

        Return decOrderItemAmount
    End Function


    ''' <summary>
    ''' Variant that also multiplies by a piece count and takes the weight precision from the caller
    ''' instead of the config. Tax here is derived from the already rounded line amount, and
    ''' decLineTaxAmount is written only when the caller passes a non-Nothing value, so passing
    ''' Nothing skips tax entirely. Example: price 2.50, quantity 3 and 2 pieces give 15.00, and tax
    ''' at 0.1 gives 1.50.
    ''' </summary>
    Friend Shared Function CalculateOrderLineAmountExGT(ByVal sqlConn As SqlConnection, ByVal strProductCode As String, ByVal decItemUnitPrice As Decimal,
                                                        ByVal decOrderItemWeight As Decimal, ByVal decOrderItemQuantity As Decimal, intOrderItemPieces As Object,
                                                        strOrderType As String, blnIsWeightBased As Boolean?, blnIsTaxble As Boolean?,
                                                        intDefaultAccountingAccuracyDigits As Integer, ByRef decLineTaxAmount As Decimal?,
                                                        Optional intLineTotalDecimalPlaces As Integer = 2, Optional intUnitPriceDecimalPlaces As Integer = 0) As Decimal
        Dim decTaxRate As Decimal = clsGeneralMethods.ParseDecimal(clsSMSConfig.GetValue(sqlConn, "DefaultSaleTax", "0.1"), -1, 0)
        ' The pieces value goes through clsGeneralMethods.ParseInteger with 1 as its second
        ' argument and stays typed as Object for the products below.
        intOrderItemPieces = clsGeneralMethods.ParseInteger(intOrderItemPieces, 1)


        ' A unit-price precision of 0 is treated as the default and becomes 2, so rounding a unit
        ' price to whole units cannot be requested through this parameter.
        If intUnitPriceDecimalPlaces = 0 Then intUnitPriceDecimalPlaces = 2
        decItemUnitPrice = RoundCommon(decItemUnitPrice, intUnitPriceDecimalPlaces)
        decOrderItemWeight = RoundCommon(decOrderItemWeight, intDefaultAccountingAccuracyDigits)

        Dim decOrderItemAmount As Decimal

        If blnIsWeightBased = True Then
            'Round to 2 decimal places by default
            decOrderItemAmount = RoundCommon((decItemUnitPrice * decOrderItemWeight) * intOrderItemPieces, intLineTotalDecimalPlaces)
        Else
            decOrderItemAmount = RoundCommon((decItemUnitPrice * decOrderItemQuantity) * intOrderItemPieces, intLineTotalDecimalPlaces)
        End If

        If decLineTaxAmount IsNot Nothing Then
            decLineTaxAmount = 0
            ' With the rate 0.1 and a line amount of 3.09, tax is 0.309, rounded to 0.31 at 2
            ' places.
            If blnIsTaxble IsNot Nothing AndAlso blnIsTaxble = True Then decLineTaxAmount = RoundCommon(decOrderItemAmount * decTaxRate, intLineTotalDecimalPlaces)
        End If

        Return decOrderItemAmount
    End Function

End Class
End Namespace
