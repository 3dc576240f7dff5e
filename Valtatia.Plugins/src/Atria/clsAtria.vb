' Copies product records from the PCS SQL database to a remote item API as label items. Initialise
' must run first: it replaces NULLs in PRODUCT, then loads the API address, label format codes,
' barcode format and text layouts into Shared fields that ProcessingData reads later. ExportData
' drives a run by clearing the ProductIsSynch flags and then looping. On each pass, GetDataSet
' fetches up to HelmNoOfProduct rows through the configured query, and ProcessingData turns each
' numeric-coded row into an Item, marks that product synced and uploads the batch in one call.
' Option Compare Text makes the string = and Select Case comparisons in this file
' case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Threading
Imports System.Threading.Tasks
Imports Valtatia.Logging
Imports Valtatia.Plugins.PlantControlSystem
Imports Wedderburn.SamPlus.Model.DTO

Namespace Atria
''' <summary>
''' Entry points are Shared, and the settings read by Initialise are kept in Shared fields, so they
''' last for the process and are seen by every later ProcessingData call without being passed along.
''' </summary>
Public Class clsAtria
    Private Const m_strAPIClientID As String = "YOUR_API_CLIENT_ID"
    Private Const m_strAPIKey As String = "YOUR_API_KEY"
    ''' <summary>
    ''' Filled by Initialise from HelmAPIAddress with "api/" appended. It stays Nothing until
    ''' Initialise gets that far, and ProcessingData builds its Uri from it.
    ''' </summary>
    Private Shared m_strAPIAddress As String
    ''' <summary>
    ''' Replaced with a new client at the start of each ProcessingData call, built from the address
    ''' and the two constants above.
    ''' </summary>
    Private Shared m_aiInterface As AtriaInterface
    Private Shared m_lstItems As List(Of Item)

    Private m_ds As DataSet
    Private m_intRecords As Integer
    Private m_intIndex As Integer
    Private m_blnComplete As Boolean
    Private m_blnOption1 As Boolean
    Private m_strTempIP As String

    ''' <summary>
    ''' Label format ids chosen per item in ProcessingData. Code 1 is used when there are no
    ''' ingredients, 2 or 3 for short ingredient text (3 when nutrient values were sent), and 4 for
    ''' longer text. They are held as strings and converted with CInt where used, so a non-numeric
    ''' setting throws at that point.
    ''' </summary>
    Shared m_strHelmLabelCode1 As String
    Shared m_strHelmLabelCode2 As String
    Shared m_strHelmLabelCode3 As String
    Shared m_strHelmLabelCode4 As String
    ''' <summary>
    ''' Characters per line used only to measure ingredient length when picking the short or long
    ''' ingredient format. It must convert to a positive integer, because it is the divisor in that
    ''' test.
    ''' </summary>
    Shared m_strHelmNoCharacters As String
    ''' <summary>
    ''' Batch size for GetDataSet's TOP clause. ExportData also compares it with the returned row
    ''' count to tell whether another batch may remain.
    ''' </summary>
    Shared m_strHelmNoOfProduct As String
    ''' <summary>
    ''' Location id copied to every item. The group id below is the fallback used when
    ''' GetSpecieAdditionalCode finds no group code.
    ''' </summary>
    Shared m_strHelmLocationID As String
    Shared m_strHelmGroupID As String
    Shared m_strHelmExportCode As String
    ''' <summary>
    ''' Two-digit code that ProcessingData maps to a BarcodeFormat value. It is matched as text, so
    ''' "2" does not match "02".
    ''' </summary>
    Shared m_strHelmBarcodeFormat As String
    ''' <summary>
    ''' Upper-cased and compared with "TRUE" to pick the customer code column as the barcode. Any
    ''' other value selects the EAN barcode column.
    ''' </summary>
    Shared m_strUseCustomerCode As String
    ''' <summary>
    ''' Layout sizes parsed by Initialise from "RowsxCharacters" settings. A setting that does not
    ''' split into exactly two parts leaves the pair at 0, and the wrap loops in ProcessingData then
    ''' emit no rows of that text.
    ''' </summary>
    Shared m_intCommodityCharacters As Integer
    Shared m_intCommodityRows As Integer
    Shared m_intIngredientCharacters As Integer
    Shared m_intIngredientRows As Integer
    Shared m_intCoOlDescriptionCharacters As Integer
    Shared m_intCoOlDescriptionRows As Integer
    Private m_strError As String
    Private m_strCodeError As String
    Private m_strProductCode As String


    ''' <summary>
    ''' Finds a group code for the product in two queries. It reads the product's specie and product
    ''' type descriptions, then selects HelmGroupCodes rows whose HelmGroupSpecies and
    ''' HelmGroupProductType columns match them with LIKE. Because the descriptions are the LIKE
    ''' patterns, any % or _ inside them act as wildcards. The result is "" when nothing is found,
    ''' which makes ProcessingData fall back to HelmGroupID.
    ''' </summary>
    Friend Shared Function GetSpecieAdditionalCode(ByVal strPCSConnectionString As String, ByVal strProductcode As String) As String
        Dim strSql As String
        Dim strSpecieDescriptions As String
        Dim strProductType As String
        Dim strResult As String
        strResult = ""
        strSql = "Select SPECIE.fldSpecieDescription, PRODUCTTYPE.fldProductTypeDescription FROM PRODUCT INNER JOIN SPECIE On PRODUCT.fldSpecieCode = SPECIE.fldSpecieCode INNER JOIN PRODUCTTYPE On PRODUCT.fldProductTypeID = PRODUCTTYPE.fldProductTypeID WHERE (PRODUCT.fldProductCode = @fldProductCode)"
        Using sqlConnection As New SqlConnection(strPCSConnectionString)
            sqlConnection.Open()

            Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                sqlCommand.Parameters.AddWithValue("@fldProductCode", strProductcode)
                Using sqlReader As SqlDataReader = sqlCommand.ExecuteReader()
                    ' Each row read overwrites the previous one, so if a product code matched
                    ' several rows, the last one read is used.
                    While sqlReader.Read
                        strSpecieDescriptions = sqlReader.Item("fldSpecieDescription")
                        strProductType = sqlReader.Item("fldProductTypeDescription")
                    End While
                    sqlReader.Close()
                End Using
            End Using

            ' An unknown product code leaves both variables Nothing, so the group query is skipped
            ' and "" is returned.
            If strSpecieDescriptions Is Nothing OrElse strProductType Is Nothing Then
                Return strResult
            End If

            strSql = "Select HelmGroupCode FROM HelmGroupCodes WHERE (HelmGroupSpecies Like @HelmGroupSpecies) And (HelmGroupProductType Like @HelmGroupProductType) ORDER BY HelmGroupCode"
            Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                sqlCommand.Parameters.AddWithValue("@HelmGroupSpecies", strSpecieDescriptions)
                sqlCommand.Parameters.AddWithValue("@HelmGroupProductType", strProductType)

                Using sqlReader As SqlDataReader = sqlCommand.ExecuteReader()
                    While sqlReader.Read
                        ' With ORDER BY HelmGroupCode and the overwrite in this loop, the last
                        ' code in sort order is the one returned when several groups match.
                        strResult = sqlReader.Item("HelmGroupCode")
                    End While
                    sqlReader.Close()
                End Using
            End Using

            sqlConnection.Close()
        End Using

        Return strResult
    End Function
    ''' <summary>
    ''' Replaces NULLs in PRODUCT's retail description and ingredients with '', in the nutrition
    ''' columns with 0, and in the weight base with 1. ProcessingData compares and converts these
    ''' columns directly, so they need real values there. Each UPDATE runs on its own over one open
    ''' connection with no transaction. A failure is logged and the remaining updates are skipped,
    ''' and Initialise carries on regardless.
    ''' </summary>
    Private Shared Sub CleanData(ByVal strPCSConnectionString As String)
        Dim strSql As String

        Try
            Using sqlConnection As New SqlConnection(strPCSConnectionString)

                sqlConnection.Open()
                strSql = "UPDATE PRODUCT SET fldProductRetailReadyDescription = '' WHERE(fldProductRetailReadyDescription Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionPotassium = 0 WHERE(fldProductNutritionPotassium Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionSodium = 0 WHERE(fldProductNutritionSodium Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionSugars = 0 WHERE(fldProductNutritionSugars Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionServes = 0 WHERE(fldProductNutritionServes Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionSize = 0 WHERE(fldProductNutritionSize Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionEnergy = 0 WHERE(fldProductNutritionEnergy Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionFat = 0 WHERE(fldProductNutritionFat Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionProtein = 0 WHERE(fldProductNutritionProtein Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionFatTotal = 0 WHERE(fldProductNutritionFatTotal Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionCarbTotal = 0 WHERE(fldProductNutritionCarbTotal Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                strSql = "UPDATE PRODUCT SET fldProductNutritionIngredients = '' WHERE(fldProductNutritionIngredients Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                ' A weight base of 1 later becomes IsWeighed = True through CBool in
                ' ProcessingData.
                strSql = "UPDATE PRODUCT SET fldProductWeightBase = 1 WHERE(fldProductWeightBase Is NULL)"
                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                    sqlCommand.ExecuteNonQuery()
                End Using

                sqlConnection.Close()
            End Using

        Catch ex As Exception
            Log.LogError(ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Prepares a run by cleaning data and loading settings into the Shared fields. It returns
    ''' False when HelmAPIAddress is empty. It also returns False when anything throws, because the
    ''' Catch only logs and the function then ends without a Return, which yields the Boolean
    ''' default.
    ''' </summary>
    Friend Shared Function Initialise(ByVal strPCSConnectionString As String) As Boolean
        Try
            'Any clean up before proceed
            'Perform any data clean up to ensure a clean upload and no unnecessary error added to account.
            CleanData(strPCSConnectionString)

            Using sqlConnection As New SqlConnection(strPCSConnectionString)
                sqlConnection.Open()

                m_strAPIAddress = clsPcsConfig.GetValue(sqlConnection, "HelmAPIAddress")
                If String.IsNullOrEmpty(m_strAPIAddress) Then
                    Return False
                End If

                ' The suffix is appended as is, so the stored address needs its own trailing "/"
                ' for "api/" to form a separate path segment.
                m_strAPIAddress &= "api/"
                m_strHelmLabelCode1 = clsPcsConfig.GetValue(sqlConnection, "HelmLabelCode1", "103", "no ingredients, no nutrition")
                m_strHelmLabelCode2 = clsPcsConfig.GetValue(sqlConnection, "HelmLabelCode2", "107", "5 lines ingredients, no nutrition")
                m_strHelmLabelCode3 = clsPcsConfig.GetValue(sqlConnection, "HelmLabelCode3", "114", "5 lines ingredients and nutrition")
                m_strHelmLabelCode4 = clsPcsConfig.GetValue(sqlConnection, "HelmLabelCode4", "117", "10 lines ingredients and nutrition")
                m_strHelmNoCharacters = clsPcsConfig.GetValue(sqlConnection, "HelmCharacterPerLine", "10", "Helm Character Per Line")
                m_strHelmNoOfProduct = clsPcsConfig.GetValue(sqlConnection, "HelmNoOfProduct", "100", "Helm No Of Product Per Block")

                m_strHelmGroupID = clsPcsConfig.GetValue(sqlConnection, "HelmGroupID", "997", "Group Code in Helm API")
                m_strHelmLocationID = clsPcsConfig.GetValue(sqlConnection, "HelmLocationID", "1", "Location Code in Helm API")
                m_strHelmExportCode = clsPcsConfig.GetValue(sqlConnection, "HelmExportCode", "%3,%4", "Helm Export Codes eg %3,%4")
                m_strHelmBarcodeFormat = clsPcsConfig.GetValue(sqlConnection, "HelmBarcodeFormat", "02", "Helm Barcode Format refer to Doc.")
                m_strUseCustomerCode = clsPcsConfig.GetValue(sqlConnection, "HelmUseCustomCode", "TRUE", "Helm Use Custom Code - true - use cust code, false - use ean barcode.")

                ' Layout strings are "rows x characters": the default "3x18" is lowercased and
                ' split into {"3","18"}, giving 3 rows of 18 characters. The string-to-Integer
                ' assignments are late-bound, so a non-numeric part throws, lands in the Catch and
                ' makes Initialise return False.
                Dim Arr() As String = LCase(clsPcsConfig.GetValue(sqlConnection, "HelmCommodityLayout", "3x18", "Helm Commodity Layout 3x18")).ToString.Split("x")
                If Arr.Length = 2 Then
                    m_intCommodityCharacters = Arr(1)
                    m_intCommodityRows = Arr(0)
                End If

                ' Default "25x60" gives ingredient text up to 25 rows of 60 characters.
                Arr = LCase(clsPcsConfig.GetValue(sqlConnection, "HelmIngredientLayout", "25x60", "Helm Ingredient Layout 25x60")).ToString.Split("x")
                If Arr.Length = 2 Then
                    m_intIngredientCharacters = Arr(1)
                    m_intIngredientRows = Arr(0)
                End If

                ' Default "4x30" gives the country-of-origin text up to 4 rows of 30 characters.
                Arr = LCase(clsPcsConfig.GetValue(sqlConnection, "HelmCoOlDescriptionLayout", "4x30", "Helm CoOl Description Layout 4x30")).ToString.Split("x")
                If Arr.Length = 2 Then
                    m_intCoOlDescriptionCharacters = Arr(1)
                    m_intCoOlDescriptionRows = Arr(0)
                End If

            End Using

            Return True

        Catch ex As Exception
            Log.LogError(ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Sets ProductIsSynch to true on every PRODUCT row, since the statement has no WHERE clause.
    ''' It has no handler, so errors reach the caller.
    ''' </summary>
    Friend Shared Sub SetSyncStatus(ByVal strPcsConnectionString As String)
        Dim strSql As String

        strSql = "UPDATE Product SET ProductIsSynch = @ProductIsSynch"
        Using sqlConnection As New SqlConnection(strPcsConnectionString)
            sqlConnection.Open()
            Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                sqlCommand.Parameters.AddWithValue("@ProductIsSynch", True)
                sqlCommand.ExecuteNonQuery()
            End Using

            sqlConnection.Close()

        End Using


    End Sub
    ''' <summary>
    ''' Runs the SQL held in the HelmQueryString setting, capped at intNoOfRecords rows, into a
    ''' table named "products". It returns a DataSet with no tables when the setting is empty or the
    ''' query fails, because errors here are only logged.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal strPcsConnectionString As String, ByVal intNoOfRecords As Integer) As DataSet
        Dim ds As DataSet
        Dim strSql As String
        ds = New DataSet()
        Try
            Using sqlConnection As New SqlConnection(strPcsConnectionString)
                sqlConnection.Open()
                strSql = clsPcsConfig.GetValue(sqlConnection, "HelmQueryString")
                If String.IsNullOrEmpty(strSql) Then
                    Log.LogInfo("HelmQueryString is empty, please add.")
                Else
                    ' String.Replace is ordinal and case-sensitive, so only the upper-case "SELECT
                    ' " is rewritten, at every place it occurs, subqueries included. With 100,
                    ' "SELECT fldProductCode FROM ..." becomes "SELECT TOP(100)fldProductCode FROM
                    ' ...".
                    strSql = strSql.Replace("SELECT ", "SELECT TOP(" & intNoOfRecords & ")")

                    Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
                        Dim daAdapter As New SqlDataAdapter(sqlCommand)
                        daAdapter.Fill(ds, "products")
                    End Using
                End If
                sqlConnection.Close()

            End Using

        Catch ex As Exception
            Log.LogError(ex.ToString())
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Returns the best-before offset as a string. It first reads the product's package and frozen
    ''' flag, then looks up ProductExpiry by product, package and fresh state. When no expiry row is
    ''' found it returns "0" (the initial 0 converted to text). ProcessingData converts the result
    ''' to whole days.
    ''' </summary>
    Friend Shared Function GetProductDateOffset(ByVal strPCSConnectionString As String, ByVal strProductCode As String) As String
        Dim strSql As String
        Dim blnProductFrozen As Boolean
        Dim strProductFresh As Boolean

        Dim strProductPackage As String
        Dim strDaysOffset As String = 0

        strSql = "SELECT fldProductPackage, fldProductFrozen FROM Product WHERE (fldProductCode = @fldProductCode)"
        Using sqlConnection As New SqlConnection(strPCSConnectionString)
            sqlConnection.Open()

            Dim sqlCommand As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
            sqlCommand.Parameters.AddWithValue("@fldProductCode", strProductCode)

            Dim sqlReader As SqlDataReader = sqlCommand.ExecuteReader()

            While sqlReader.Read
                strProductPackage = sqlReader.Item("fldProductPackage")
                blnProductFrozen = sqlReader.Item("fldProductFrozen")
            End While

            sqlReader.Close()

            ' Fresh is the inverse of frozen: a frozen product looks up its fldProductFresh =
            ' False expiry row, and any other product looks up its True row.
            If blnProductFrozen Then
                strProductFresh = False
            Else
                strProductFresh = True
            End If

            strSql = "SELECT fldProductBestBeforeOffset FROM ProductExpiry WHERE (fldPackageCode = @fldPackageCode) AND (fldProductCode = @fldProductCode) AND (fldProductFresh = @fldProductFresh)"
            Dim sqlCommand2 As SqlCommand = SqlCommandFactory.Create(strSql, sqlConnection, Nothing)
            sqlCommand2.Parameters.AddWithValue("@fldProductCode", strProductCode)
            sqlCommand2.Parameters.AddWithValue("@fldPackageCode", strProductPackage)
            sqlCommand2.Parameters.AddWithValue("@fldProductFresh", strProductFresh)

            Dim sqlReader2 As SqlDataReader = sqlCommand2.ExecuteReader()

            ' Each row overwrites the previous one, so the last offset read is returned.
            While sqlReader2.Read
                strDaysOffset = sqlReader2.Item("fldProductBestBeforeOffset")
            End While

            sqlReader.Close()
            sqlConnection.Close()

        End Using
        Return strDaysOffset
    End Function
    ''' <summary>
    ''' Word-wraps text into lines of at most intRows characters, with intRows used as the line
    ''' width. For each line it scans back from position intRows to the nearest space or comma and
    ''' cuts there, keeping the comma and trimming spaces. Example, width 10: "BEEF MINCE PREMIUM"
    ''' gives "BEEF", "MINCE", "PREMIUM", then empty strings. The result is a fixed array of 51
    ''' strings, so callers may index up to row 50. Any exception is logged and gives Nothing.
    ''' </summary>
    Private Shared Function SplitStringToRowsArray(ByVal strData As String, ByVal intRows As Integer) As String()
        Dim arrReturn() As String = Nothing
        Try
            Dim intIndex As Integer
            Dim intPosition As Integer
            Dim arrWords(50) As String
            intIndex = 0
            Dim intCountCharacters As Integer = Len(strData)

            For intPosition = 0 To arrWords.Length - 1
                arrWords(intPosition) = ""
            Next

            ' intCountCharacters starts at the text length and falls by one for every position
            ' scanned and every line cut. It bounds the loop when a word wider than the line has
            ' no break to cut at, because such a word leaves strData unchanged.
            While (Len(strData) > 0)
                ' Once a full scan finds no break, the For variable ends at 0. The Mid below then
                ' keeps the whole string, and this line slot stays empty.
                For intPosition = intRows To 1 Step -1
                    If Len(strData) <= intRows Then
                        arrWords(intIndex) = strData.Trim
                        strData = ""
                        Exit For
                    ElseIf Mid(strData, intPosition, 1) = " " Or Mid(strData, intPosition, 1) = "," Then
                        arrWords(intIndex) = Mid(strData, 1, intPosition).Trim
                        Exit For
                    End If

                    intCountCharacters -= 1
                    If intCountCharacters <= 0 Then
                        Exit While
                    End If
                Next
                intIndex += 1
                ' After a cut at position p, the next line starts at p + 1. For "BEEF MINCE..."
                ' the cut at the space in position 5 leaves "MINCE PREMIUM".
                strData = Mid(strData, (intPosition + 1))
                intCountCharacters -= 1
                If intCountCharacters <= 0 Then
                    Exit While
                End If
            End While
            If arrWords(0).Length = 0 Then
                arrWords(0) = strData
            End If
            arrReturn = arrWords
        Catch ex As Exception
            Log.LogError(ex.ToString())
        End Try
        Return arrReturn
    End Function
    ''' <summary>
    ''' Maps a percentage to a logo id through a text bucket. Values 1 to 9 give "5", 10 to 94 round
    ''' down to a multiple of ten, 95 to 99 give "95", and 0, 100 and out-of-range values have their
    ''' own buckets. Example: 47 gives Floor(4.7) = 4, bucket "40" and logo 24. Negative or over-100
    ''' values fall to "0" and logo 16. intPercentage is ByRef but is left unchanged.
    ''' </summary>
    Private Shared Sub CountryOfOriginLogoDetector_Atria(ByRef intLogoID As Integer, ByRef intPercentage As Integer)
        Dim strPercentages As String
        Dim intTempPercentage As Integer
        Dim intTempLogoID As Integer

        strPercentages = 0

        If intPercentage = 0 Then
            strPercentages = "0"
        ElseIf intPercentage > 0 And intPercentage < 10 Then
            strPercentages = "5"

        ElseIf intPercentage >= 10 And intPercentage <= 94 Then
            ' The / operator divides in floating point, so 94 gives Floor(9.4) = 9 and bucket
            ' "90".
            intTempPercentage = Math.Floor(intPercentage / 10)
            intTempLogoID = 10 * intTempPercentage
            strPercentages = intTempLogoID.ToString
        ElseIf intPercentage >= 95 And intPercentage <= 99 Then
            strPercentages = "95"
        ElseIf intPercentage = 100 Then
            strPercentages = "100"
        Else
            strPercentages = "0"
        End If

        Select Case strPercentages
            Case "0"
                intLogoID = 16
            Case "5"
                intLogoID = 17
            Case "10"
                intLogoID = 18
            Case "20"
                intLogoID = 20
            Case "30"
                intLogoID = 22
            Case "40"
                intLogoID = 24
            Case "50"
                intLogoID = 26
            Case "60"
                intLogoID = 28
            Case "70"
                intLogoID = 30
            Case "80"
                intLogoID = 32
            Case "90"
                intLogoID = 34
            Case "95"
                intLogoID = 35
            Case "100"
                intLogoID = 36
            Case Else
                intLogoID = 16
        End Select

    End Sub
    ''' <summary>
    ''' Runs one sync and does nothing unless Initialise succeeds. It clears the synced flags, then
    ''' fetches and processes batches until a batch comes back smaller than HelmNoOfProduct or 30
    ''' minutes have passed. Elapsed time is checked only before a fetch, so a batch started at
    ''' minute 29 still runs to completion. Errors are logged and end the run.
    ''' </summary>
    Friend Shared Sub ExportData(ByVal strPcsConnectionString As String)
        Dim dsData As DataSet
        Dim blnResult As Boolean
        Dim strError As String
        Dim strHelmCodeExport As String()

        Dim dtStart As DateTime = Now
        Dim tsSpan As TimeSpan

        dsData = New DataSet

        Try


            If Initialise(strPcsConnectionString) Then
                Using sqlConnection As New SqlConnection(strPcsConnectionString)
                    sqlConnection.Open()
                    Dim strSQL As String
                    ' Resets the flags at the start of each run. ProcessingData sets
                    ' ProductIsSynch back to True on each product it turns into an item.
                    strSQL = "UPDATE PRODUCT SET ProductIsSynch = 0 WHERE (ProductIsSynch = 1)"
                    Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConnection, Nothing)
                        sqlCommand.ExecuteNonQuery()
                    End Using

                    sqlConnection.Close()
                End Using

                Do
                    tsSpan = Now - dtStart
                    'run 30 minutues
                    If tsSpan.TotalMinutes >= 30 Then
                        Exit Do
                    End If

                    ' CInt throws on a non-numeric batch size, which ends the run through the
                    ' Catch below.
                    dsData = Atria.clsAtria.GetDataSet(strPcsConnectionString, CInt(m_strHelmNoOfProduct))
                    If Not dsData Is Nothing Then
                        ' Wait blocks until the async work finishes. An exception rethrown by
                        ' ProcessingData arrives wrapped in an AggregateException and ends the run
                        ' here. One example is reading Tables(0) when GetDataSet returned no
                        ' table.
                        Atria.clsAtria.ProcessingData(strPcsConnectionString, dsData).Wait()
                        ' A full batch means more rows may remain. With a size of 100, a batch of
                        ' 100 loops again and a batch of 37 stops the run.
                        If dsData.Tables(0).Rows.Count < CDbl(m_strHelmNoOfProduct) Then
                            Exit Do
                        End If

                    End If
                Loop

            End If

        Catch ex As Exception
            Log.LogError(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Builds one Item per row with a numeric product code and uploads the batch. Exceptions are
    ''' logged here and passed on to the caller's Wait.
    ''' </summary>
    Private Shared Async Function ProcessingData(ByVal strPcsConnectionString As String, ByVal dsData As DataSet) As Task
        ' This local shadows the Shared field of the same name. Every Add and the upload in this
        ' method use the local list.
        Dim m_lstItems As List(Of Item)
        Dim intAtriaCountAll As Integer
        Try
            Dim strHelmCodeExport As String()
            Dim strMessage As String
            Dim blnHasEmptyNutritionValue As Boolean = False
            Dim intIndex As Integer = 0
            Dim strProductCode As String
            m_lstItems = New List(Of Item)
            ' A new client is built for each batch from the Shared address. If Initialise has not
            ' set the address, the Uri constructor throws on Nothing.
            m_aiInterface = New AtriaInterface(New Uri(m_strAPIAddress), m_strAPIClientID, m_strAPIKey)

            Dim decTaxPercentage As Decimal
            Dim strItemUploadDelaySeconds As String
            Using sqlConnection As New SqlConnection(strPcsConnectionString)
                sqlConnection.Open()

                ' The setting is converted to Decimal by late binding. The default "0.1" makes
                ' taxed prices 1.1 times the stored price.
                decTaxPercentage = clsPcsConfig.GetValue(sqlConnection, "DefaultSaleTax", "0.1", "")
                ' The value is passed to Thread.Sleep, whose argument is milliseconds: "500"
                ' pauses each row by half a second, and "0" does not pause.
                strItemUploadDelaySeconds = clsPcsConfig.GetValue(sqlConnection, "HelmSyncDelay", "0", "")
                sqlConnection.Close()
            End Using

            ' Used as a countdown for the progress log and reduced only for numeric rows. With 100
            ' rows, the first numeric row logs "99 - code: ...".
            intAtriaCountAll = dsData.Tables(0).Rows.Count
            For Each m_drAtria As DataRow In dsData.Tables(0).Rows
                ' The pause runs for every row, including rows skipped below.
                Thread.Sleep(strItemUploadDelaySeconds)

                Dim atriaProductCode As String = m_drAtria.Item("fldProductCode")
                Dim strCodeError As String

                strCodeError = m_drAtria.Item("fldProductCode")

                ' Rows whose code is not numeric produce no item, no progress line and no change
                ' to their sync flag.
                If IsNumeric(strCodeError) Then
                    Dim newItem As New Item
                    intAtriaCountAll -= 1
                    Log.LogInfo(intAtriaCountAll & " - code: " & strCodeError)
                    newItem.PLUCode = strCodeError

                    If UCase(m_strUseCustomerCode) = "TRUE" Then
                        newItem.Barcode = m_drAtria("fldProductCustCode")
                    Else
                        newItem.Barcode = m_drAtria("fldProductEANBarcode")
                    End If

                    newItem.LocationId = CInt(m_strHelmLocationID)

                    ' Each call opens its own connection. An empty result uses the configured
                    ' group id instead.
                    Dim strHelmCode As String = clsAtria.GetSpecieAdditionalCode(strPcsConnectionString, strCodeError)
                    If String.IsNullOrEmpty(strHelmCode) Then
                        newItem.GroupId = CInt(m_strHelmGroupID)
                    Else
                        newItem.GroupId = CInt(strHelmCode)
                    End If

                    Dim strDescriptionCode1 As String = ""
                    Dim strDescriptionCode As String = ""

                    ' CleanData has turned NULL retail descriptions into '', so an empty value
                    ' falls back to the plain product description.
                    If String.IsNullOrEmpty(m_drAtria.Item("fldProductRetailReadyDescription")) Then
                        ' Description holds the first 25 characters of the trimmed text. The full
                        ' text is wrapped separately into the commodity text below.
                        strDescriptionCode1 = Mid(Trim(m_drAtria.Item("fldProductDescription")), 1, 25)
                        strDescriptionCode = Trim(m_drAtria.Item("fldProductDescription"))
                    Else
                        strDescriptionCode1 = Mid(Trim(m_drAtria.Item("fldProductRetailReadyDescription")), 1, 25)
                        strDescriptionCode = Trim(m_drAtria.Item("fldProductRetailReadyDescription"))
                    End If

                    newItem.Description = strDescriptionCode1
                    ' With the default 3x18 layout, "ORGANIC GRASS FED BEEF RUMP STEAK" wraps to
                    ' "ORGANIC GRASS FED" and "BEEF RUMP STEAK". Rows beyond the layout's row
                    ' count are dropped.
                    Dim arrstrCommodity() As String = SplitStringToRowsArray(strDescriptionCode, m_intCommodityCharacters)
                    Dim strCommodity As String = ""
                    For intRowIndex As Integer = 0 To m_intCommodityRows - 1
                        ' Line breaks inside a wrapped row are removed, so each row adds exactly
                        ' one CRLF.
                        strCommodity &= arrstrCommodity(intRowIndex).Replace(vbCrLf, "").Replace(vbCrLf, "") & vbCrLf
                    Next
                    ' Removes the trailing CRLFs left by the final row and by any empty rows, so
                    ' the example above ends after "STEAK".
                    strCommodity = strCommodity.TrimEnd({ControlChars.Cr, ControlChars.Lf})

                    Dim commodityItemText As New ItemText
                    commodityItemText.Type = TextType.CommodityDescription
                    commodityItemText.Content = strCommodity
                    newItem.ItemTexts.Add(commodityItemText)

                    newItem.ShelfLife1On = True
                    ' The offset string converts implicitly to Integer, so a missing expiry row
                    ' gives a shelf life of 0 days.
                    Dim intShelfLifeDays As Integer = GetProductDateOffset(strPcsConnectionString, strCodeError)
                    newItem.ShelfLife1Days = intShelfLifeDays

                    Dim clsItemNutrient As List(Of ItemNutrient) = New List(Of ItemNutrient)
                    ' When potassium, sodium and sugars are all 0, which is what CleanData makes
                    ' of NULLs, only an Energy entry with Per100 = 0 is sent and the flag stays
                    ' False. Otherwise all eight nutrients are sent and the flag becomes True,
                    ' which later selects label code 3 rather than 2 for short ingredient text.
                    If m_drAtria.Item("fldProductNutritionPotassium") = 0 And m_drAtria.Item("fldProductNutritionSodium") = 0 And m_drAtria.Item("fldProductNutritionSugars") = 0 Then
                        blnHasEmptyNutritionValue = False
                        Dim nutrientEnergy As New ItemNutrient
                        nutrientEnergy.Per100 = 0
                        nutrientEnergy.Nutrient = Nutrient.Energy
                        clsItemNutrient.Add(nutrientEnergy)
                    Else
                        blnHasEmptyNutritionValue = True
                        Dim intServes As Integer = m_drAtria.Item("fldProductNutritionServes")
                        Dim intSize As Integer = m_drAtria.Item("fldProductNutritionSize")
                        Dim decEnergy As Decimal = m_drAtria.Item("fldProductNutritionEnergy")
                        Dim decFat As Decimal = m_drAtria.Item("fldProductNutritionFat")
                        Dim decProtein As Decimal = m_drAtria.Item("fldProductNutritionProtein")
                        Dim decFatTotal As Decimal = m_drAtria.Item("fldProductNutritionFatTotal")
                        Dim decPotassium As Decimal = m_drAtria.Item("fldProductNutritionPotassium")
                        Dim decCarbTotal As Decimal = m_drAtria.Item("fldProductNutritionCarbTotal")
                        Dim decSodium As Decimal = m_drAtria.Item("fldProductNutritionSodium")
                        Dim decSugars As Decimal = m_drAtria.Item("fldProductNutritionSugars")

                        newItem.ServingsPerPack = New Decimal(intServes)
                        newItem.ServingSize = intSize

                        Dim nutrientEnergy As New ItemNutrient
                        nutrientEnergy.Per100 = decEnergy
                        ' Per-serve values scale the per-100 value by the serving size: energy 250
                        ' with size 150 gives 250 * 150 / 100 = 375.
                        nutrientEnergy.PerServe = decEnergy * intSize / 100
                        nutrientEnergy.Nutrient = Nutrient.Energy
                        clsItemNutrient.Add(nutrientEnergy)
                        Dim nutrientFat As New ItemNutrient
                        nutrientFat.Per100 = decFat
                        nutrientFat.PerServe = decFat * intSize / 100
                        nutrientFat.Nutrient = Nutrient.FatTotal
                        clsItemNutrient.Add(nutrientFat)
                        Dim nutrientProtein As New ItemNutrient
                        nutrientProtein.Per100 = decProtein
                        nutrientProtein.PerServe = decProtein * intSize / 100
                        nutrientProtein.Nutrient = Nutrient.Protein
                        clsItemNutrient.Add(nutrientProtein)
                        Dim nutrientFatTotal As New ItemNutrient
                        nutrientFatTotal.Per100 = decFatTotal
                        nutrientFatTotal.PerServe = decFatTotal * intSize / 100
                        nutrientFatTotal.Nutrient = Nutrient.FatSaturated
                        clsItemNutrient.Add(nutrientFatTotal)
                        Dim nutrientPotassium As New ItemNutrient
                        nutrientPotassium.Per100 = decPotassium
                        nutrientPotassium.PerServe = decPotassium * intSize / 100
                        nutrientPotassium.Nutrient = Nutrient.Potassium
                        clsItemNutrient.Add(nutrientPotassium)
                        Dim nutrientCarbTotal As New ItemNutrient
                        nutrientCarbTotal.Per100 = decCarbTotal
                        nutrientCarbTotal.PerServe = decCarbTotal * intSize / 100
                        nutrientCarbTotal.Nutrient = Nutrient.ChoAvailable
                        clsItemNutrient.Add(nutrientCarbTotal)
                        Dim nutrientSodium As New ItemNutrient
                        nutrientSodium.Per100 = decSodium
                        nutrientSodium.PerServe = decSodium * intSize / 100
                        nutrientSodium.Nutrient = Nutrient.Sodium
                        clsItemNutrient.Add(nutrientSodium)
                        Dim nutrientSugars As New ItemNutrient
                        nutrientSugars.Per100 = decSugars
                        nutrientSugars.PerServe = decSugars * intSize / 100
                        nutrientSugars.Nutrient = Nutrient.Sugars
                        clsItemNutrient.Add(nutrientSugars)
                    End If
                    newItem.ItemNutrients = clsItemNutrient.ToArray


                    ' Allergen text longer than five characters gets the "ALLERGEN:" prefix and is
                    ' placed directly in front of the ingredients with no separator. Five or fewer
                    ' characters is dropped. It is used only when the ingredient text itself is
                    ' long enough to print.
                    Dim AllergensTxt As String = m_drAtria("fldProductNutritionAllergens")
                    If AllergensTxt.Length > 5 Then
                        AllergensTxt = "ALLERGEN:" & AllergensTxt
                    Else
                        AllergensTxt = ""
                    End If

                    Dim strHelmIngredents As String = m_drAtria.Item("fldProductNutritionIngredients")
                    ' Ingredient text of five characters or fewer produces no ingredient text and
                    ' uses label code 1.
                    If strHelmIngredents.Length > 5 Then
                        strHelmIngredents = AllergensTxt & strHelmIngredents


                        Dim intIgredientsLength As Integer = strHelmIngredents.Length
                        ' Estimates the line count as length divided by characters per line. With
                        ' the default of 10, 48 characters gives 4.8, which uses code 2 or 3, and
                        ' 51 gives 5.1, which uses code 4.
                        If CDec(intIgredientsLength / CInt(m_strHelmNoCharacters)) <= 5 Then
                            'if less than 5 lines speical abstract ingredients will be added here.
                            If blnHasEmptyNutritionValue Then
                                newItem.FormatId = CInt(m_strHelmLabelCode3)
                            Else
                                newItem.FormatId = CInt(m_strHelmLabelCode2)
                            End If
                            Dim strNewText As String = Mid(strHelmIngredents, 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 2 + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 3 + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 4 + 1, CInt(m_strHelmNoCharacters))
                        Else
                            newItem.FormatId = CInt(m_strHelmLabelCode4)
                            Dim strNewText As String = Mid(strHelmIngredents, 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 2 + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 3 + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 4 + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 5 + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 6 + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 7 + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 8 + 1, CInt(m_strHelmNoCharacters)) + vbCrLf + Mid(strHelmIngredents, CInt(m_strHelmNoCharacters) * 9 + 1, CInt(m_strHelmNoCharacters))
                        End If

                        ' The combined allergen and ingredient text is wrapped with the ingredient
                        ' layout, by default 60 characters per row, keeping at most the first 25
                        ' rows.
                        Dim arrstrIngredients() As String = SplitStringToRowsArray(strHelmIngredents, m_intIngredientCharacters)
                        Dim strIngredients As String = ""
                        For intRowIndex As Integer = 0 To m_intIngredientRows - 1
                            strIngredients &= arrstrIngredients(intRowIndex).Replace(vbCrLf, "").Replace(vbCrLf, "") & vbCrLf
                        Next
                        strIngredients = strIngredients.TrimEnd({ControlChars.Cr, ControlChars.Lf})
                        Dim ingredientTextItem As New ItemText
                        ingredientTextItem.Type = TextType.Ingredients
                        ingredientTextItem.Content = strIngredients
                        newItem.ItemTexts.Add(ingredientTextItem)
                    Else
                        newItem.FormatId = CInt(m_strHelmLabelCode1)
                    End If

                    Dim strHelmBarcodeFormat As String = m_strHelmBarcodeFormat

                    ' Codes "01" to "23" map to named formats. Anything else, including unpadded
                    ' values such as "2", gives BarcodeFormat.Undefined.
                    Select Case strHelmBarcodeFormat
                        Case "01"
                            newItem.BarcodeFormat = BarcodeFormat.EANUCCshortChkCode
                        Case "02"
                            newItem.BarcodeFormat = BarcodeFormat.EANUCCLongChkCode
                        Case "03"
                            newItem.BarcodeFormat = BarcodeFormat.MoneyFresh
                        Case "04"
                            newItem.BarcodeFormat = BarcodeFormat.Export
                        Case "05"
                            newItem.BarcodeFormat = BarcodeFormat.SCS
                        Case "06"
                            newItem.BarcodeFormat = BarcodeFormat.Code39
                        Case "07"
                            newItem.BarcodeFormat = BarcodeFormat.CodeBar
                        Case "08"
                            newItem.BarcodeFormat = BarcodeFormat.Chr93
                        Case "09"
                            newItem.BarcodeFormat = BarcodeFormat.XBar
                        Case "10"
                            newItem.BarcodeFormat = BarcodeFormat.CodabarDisplay
                        Case "11"
                            newItem.BarcodeFormat = BarcodeFormat.Itf25
                        Case "12"
                            newItem.BarcodeFormat = BarcodeFormat.Code25IL
                        Case "13"
                            newItem.BarcodeFormat = BarcodeFormat.Kasten
                        Case "14"
                            newItem.BarcodeFormat = BarcodeFormat.EAN8
                        Case "15"
                            newItem.BarcodeFormat = BarcodeFormat.Flatbet
                        Case "16"
                            newItem.BarcodeFormat = BarcodeFormat.PDF417
                        Case "17"
                            newItem.BarcodeFormat = BarcodeFormat.Code11
                        Case "18"
                            newItem.BarcodeFormat = BarcodeFormat.PlexBar
                        Case "19"
                            newItem.BarcodeFormat = BarcodeFormat.Channel
                        Case "20"
                            newItem.BarcodeFormat = BarcodeFormat.Code128
                        Case "21"
                            newItem.BarcodeFormat = BarcodeFormat.QRcode
                        Case "22"
                            newItem.BarcodeFormat = BarcodeFormat.MSI
                        Case "23"
                            newItem.BarcodeFormat = BarcodeFormat.RDT
                        Case Else
                            newItem.BarcodeFormat = BarcodeFormat.Undefined
                    End Select

                    ' A taxed price of 10 with DefaultSaleTax 0.1 becomes 11. FormatCurrency turns
                    ' it into currency text in the current culture before UnitPrice receives it.
                    If m_drAtria("fldProductTax") Then
                        newItem.UnitPrice = FormatCurrency((m_drAtria.Item("fldProductPrice") * (1 + decTaxPercentage)))
                    Else
                        newItem.UnitPrice = FormatCurrency((m_drAtria.Item("fldProductPrice")))
                    End If

                    ' Tare is multiplied by 1000 and rounded by CInt, so 0.015 becomes 15.
                    newItem.Tare = CInt(m_drAtria.Item("fldProductTareWeight") * 1000)

                    ' A NULL weight base ends the whole method. The remaining rows are not
                    ' processed and nothing is uploaded, but rows already handled keep their
                    ' synced flag.
                    If m_drAtria.Item("fldProductWeightBase") Is DBNull.Value Then
                        Log.LogError("Product code:" & strCodeError & " - " & "Product Weight Base is null.")
                        Exit Function
                    Else
                        newItem.IsWeighed = CBool(m_drAtria.Item("fldProductWeightBase"))
                    End If

                    newItem.PrintClerk = True

                    ' Check CoOL
                    Dim dsAllCool As DataSet = clsPCSProductAdditional.GetDataSetLike(strPcsConnectionString, New SqlParameter() {New SqlParameter("@ProductCode", strCodeError)})
                    If dsAllCool.Tables(0).Rows.Count >= 1 Then
                        If dsAllCool.Tables(0).Rows(0).Item("ProductCoOLLogo") IsNot DBNull.Value Then
                            Dim blnCoOlLogo As Boolean = dsAllCool.Tables(0).Rows(0).Item("ProductCoOLLogo")
                        End If
                        If dsAllCool.Tables(0).Rows(0).Item("ProductCoOLPercentage") IsNot DBNull.Value Then
                            Dim decCoOlPercentage As Decimal = dsAllCool.Tables(0).Rows(0).Item("ProductCoOLPercentage")
                            Dim strCoOLDescription As String = dsAllCool.Tables(0).Rows(0).Item("ProductCoOLDescription")
                            ' An empty description is replaced by the percentage followed by "%
                            ' Australian Ingredients". Otherwise the description is wrapped with
                            ' the CoOL layout, by default 4 rows of 30 characters.
                            If String.IsNullOrEmpty(strCoOLDescription) Then
                                strCoOLDescription = decCoOlPercentage.ToString & "% Australian Ingredients"
                            Else
                                Dim arrCoOlDescription() As String = SplitStringToRowsArray(strCoOLDescription, m_intCoOlDescriptionCharacters)
                                Dim strCoOlLines As String = ""
                                For intRowIndex As Integer = 0 To m_intCoOlDescriptionRows - 1
                                    strCoOlLines &= arrCoOlDescription(intRowIndex).Replace(vbCrLf, "").Replace(vbCrLf, "") & vbCrLf
                                Next
                                strCoOlLines = strCoOlLines.TrimEnd({ControlChars.Cr, ControlChars.Lf})
                                strCoOLDescription = strCoOlLines
                            End If
                            Dim ItextItem As New ItemText
                            ' Text type 8 carries the country-of-origin text, and the logo goes
                            ' into image box 5.
                            ItextItem.Type = 8
                            ItextItem.Content = strCoOLDescription
                            newItem.ItemTexts.Add(ItextItem)

                            Dim intLogoNumber As Integer = 0
                            ' Decimal-to-Integer conversion rounds half to even, so 94.5 becomes
                            ' 94, falls in bucket "90" and gives logo 34.
                            Dim intPercentage As Integer = decCoOlPercentage
                            CountryOfOriginLogoDetector_Atria(intLogoNumber, intPercentage)

                            Dim iItemLableImage As New Wedderburn.SamPlus.Model.DTO.ItemLabelImage
                            iItemLableImage.ImageBoxNo = 5
                            iItemLableImage.ImageNo = CType(intLogoNumber, Integer?)

                            newItem.ItemLabelImages.Add(iItemLableImage)

                        End If
                    End If

                    ' Active products are sent with UpdateAction.In and inactive ones with
                    ' UpdateAction.Out, so deactivation is uploaded too.
                    If m_drAtria.Item("fldProductActive") Then
                        newItem.UpdateAction = UpdateAction.[In]
                    Else
                        newItem.UpdateAction = UpdateAction.Out
                    End If

                    m_lstItems.Add(newItem)

                    ' The flag is set here, before the batch upload, so these rows stay marked
                    ' even when the upload later returns something other than "Success".
                    Using sqlConnection As New SqlConnection(strPcsConnectionString)
                        sqlConnection.Open()
                        clsPCSProduct.Update(sqlConnection, atriaProductCode, New SqlParameter() {New SqlParameter("@ProductIsSynch", True)})
                        sqlConnection.Close()
                    End Using
                End If

            Next

            Log.LogInfo("Uploading count : " & m_lstItems.Count.ToString)
            ' The whole batch goes in one call. A result other than "Success" is only logged as
            ' information and does not raise an error.
            Dim strResult As String = Await m_aiInterface.SendItemsToAtria(m_lstItems, True)
            If Not strResult = "Success" Then
                Log.LogInfo(strResult)
            End If
            Log.LogInfo("Await m_aiInterface.Upload(lstItems)")


        Catch ex As Exception
            Log.LogError(ex.ToString())
            Throw
        End Try

    End Function

End Class
End Namespace
