Option Compare Text
Imports System.IO
Imports Valtatia.Logging
Imports Infragistics.Documents.Excel
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Globalization
Imports System.Net
Namespace PlantControlSystem
    Public Class clsPCSGeneralTasks
        ''' <summary>
        ''' Connection string for the plant control database that GenerateProductLevelReportExcel
        ''' opens and queries.
        ''' </summary>
        Dim m_strConnectionString_PCS As String = ""
        ''' <summary>
        ''' Kept alongside the PCS string; only whether it is non-empty is written to the log, not
        ''' its text.
        ''' </summary>
        Dim m_strConnectionString_SMS As String = ""
        ''' <summary>
        ''' Optional name/value settings supplied by the caller; may stay Nothing when the
        ''' constructor gets none.
        ''' </summary>
        Dim m_dicParameters As Dictionary(Of String, String) = Nothing

        Public Sub New(strPCSConnection As String, strSMSConnection As String, Optional dicParameters As Dictionary(Of String, String) = Nothing)
            MyBase.New()
            m_strConnectionString_PCS = strPCSConnection
            m_strConnectionString_SMS = strSMSConnection
            m_dicParameters = dicParameters
            ' ORs TLS 1.2 into the process-wide ServicePointManager setting, so protocols already
            ' enabled stay on and every later HTTP connection in the application domain is
            ' affected, not just this instance.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            ' Logs True or False for whether a connection string was supplied, so the string and
            ' any credentials in it never reach the log.
            Log.LogDebug("clsPCSGeneralTasks - PCS Connection set: " & (Not String.IsNullOrEmpty(m_strConnectionString_PCS)).ToString())
            Log.LogDebug("clsPCSGeneralTasks - SMS Connection set: " & (Not String.IsNullOrEmpty(m_strConnectionString_SMS)).ToString())
        End Sub

        ''' <summary>
        ''' Returns the bytes of an .xlsx report of unsold stock, one sheet per pallet location, or
        ''' Nothing if anything throws. strSQLExtraFilter is appended as raw SQL after "AND", so it
        ''' must be a complete condition over the joined tables. lstStorageLocations both limits the
        ''' rows and fixes which sheets come first.
        ''' </summary>
        Public Function GenerateProductLevelReportExcel(blnIncludeDateColumns As Boolean, strSQLExtraFilter As String, Optional lstStorageLocations As List(Of String) = Nothing) As Byte()
            Dim arrResult() As Byte = Nothing
            Try
                Using srcConnection_PCS As New SqlConnection(m_strConnectionString_PCS)
                    srcConnection_PCS.Open()

                    ' Each result row is one product at one pallet location on one day: Qty counts
                    ' transactions and Wgt sums net weight. Style 103 turns the date into
                    ' dd/mm/yyyy text, the format PivotByProductAndDate parses back. The SPECIE
                    ' and ProductCategory joins add no columns, but as inner joins they drop
                    ' products without a matching species or category.
                    Dim strSQL As String = " SELECT [TRANSACTION].fldProductCode, Product.fldProductDescription, Product.fldProductValue, Product.fldProductPrice, PalletLocation.fldPalletLocationDescription  
                                            , SUM([TRANSACTION].fldTransactionNetWeight) As Wgt, COUNT(*) AS Qty, CONVERT(VARCHAR, [TRANSACTION].fldTransactionDateTime, 103) AS fldTransactionDateTime
                                            FROM [TRANSACTION]
                                            INNER JOIN Product On [TRANSACTION].fldProductCode = Product.fldProductCode   
                                            INNER JOIN TransactionAdditional ON [TRANSACTION].fldTransactionID = TransactionAdditional.fldTransactionID
                                            INNER JOIN PalletLocation ON TransactionAdditional.fldPalletLocationID = PalletLocation.fldPalletLocationID
                                            INNER JOIN SPECIE ON Product.fldSpecieCode = SPECIE.fldSpecieCode
                                            INNER JOIN ProductCategory ON Product.fldProductCategoryID = ProductCategory.fldProductCategoryID  
                                            WHERE([TRANSACTION].fldTransactionSold = 0) "
                    If lstStorageLocations IsNot Nothing AndAlso lstStorageLocations.Count > 0 Then
                        ' Builds one named placeholder per location, so three locations give
                        ' "@loc0,@loc1,@loc2". The loop below binds values under the same
                        ' index-based names.
                        Dim strInClause As String = String.Join(",", lstStorageLocations.Select(Function(loc, iIndex) "@loc" & iIndex.ToString()))
                        strSQL &= " AND PalletLocation.fldPalletLocationDescription IN (" & strInClause & ")"
                    End If
                    ' Added before GROUP BY, so the extra condition filters individual
                    ' transactions, not the grouped totals.
                    If Not String.IsNullOrEmpty(strSQLExtraFilter) Then
                        strSQL &= " AND " & strSQLExtraFilter
                    End If
                    ' SQL Server requires the CONVERT expression to be repeated here, because the
                    ' SELECT groups on the converted text rather than the raw date and time.
                    strSQL &= " GROUP BY [TRANSACTION].fldProductCode, Product.fldProductDescription, Product.fldProductValue, Product.fldProductPrice, PalletLocation.fldPalletLocationDescription, CONVERT(VARCHAR, [TRANSACTION].fldTransactionDateTime, 103)  
                               ORDER BY [TRANSACTION].fldProductCode "
                    Dim dtData As New DataTable()
                    Using sqlCmdPCS As New SqlCommand(strSQL, srcConnection_PCS)
                        If lstStorageLocations IsNot Nothing AndAlso lstStorageLocations.Count > 0 Then
                            For iLoc As Integer = 0 To lstStorageLocations.Count - 1
                                ' A Nothing entry is sent as DBNull; in SQL an IN list value of
                                ' NULL matches no row.
                                sqlCmdPCS.Parameters.AddWithValue("@loc" & iLoc.ToString(), If(CObj(lstStorageLocations(iLoc)), DBNull.Value))
                            Next
                        End If
                        Using drPCS As New SqlDataAdapter(sqlCmdPCS)
                            drPCS.Fill(dtData)
                        End Using
                    End Using

                    ' Splits the flat result into one pivoted table per location, with tables
                    ' named for use as worksheet names.
                    Dim dsByLocation As DataSet = BuildDataSetByPalletLocation(dtData, "fldPalletLocationDescription", blnIncludeDateColumns)
                    Dim wbReport As New Workbook(WorkbookFormat.StrictOpenXml)
                    ' Passing the same location list makes the requested locations appear first in
                    ' the workbook, in the caller's order.
                    ExportDataSetToWorkbook(dsByLocation, wbReport, lstStorageLocations)
                    arrResult = ExportWorkbookToBytes(wbReport)

                    srcConnection_PCS.Close()
                End Using
            Catch ex As Exception
                ' Errors are only logged, so callers must treat a Nothing result as failure.
                Log.LogError(ex.ToString())
            End Try
            Return arrResult
        End Function

        ''' <summary>
        ''' Splits dtSource into one table per distinct value of strColumnName, pivots each by
        ''' product and date, and names each table as a valid, unique worksheet name. When the
        ''' column is missing, or the source has no rows, it returns a single copy of the source
        ''' named "Empty Data".
        ''' </summary>
        Private Function BuildDataSetByPalletLocation(dtSource As DataTable, strColumnName As String, blnIncludeDateColumns As Boolean) As DataSet
            Dim dsResult As New DataSet()
            If dtSource Is Nothing OrElse Not dtSource.Columns.Contains(strColumnName) Then
                Dim dtEmpty As DataTable = dtSource.Copy()
                dtEmpty.TableName = "Empty Data"
                dsResult.Tables.Add(dtEmpty)
                Return dsResult
            End If
            ' ToTable with distinct set to True gives one row per location value, in order of
            ' first appearance.
            Dim dtLocations As DataTable = dtSource.DefaultView.ToTable(True, strColumnName)
            For Each drLocation As DataRow In dtLocations.Rows
                Dim strCurrentLocation As Object = drLocation(strColumnName)
                Dim strFilter As String
                Dim strTableName As String
                ' A null location cannot be matched with "=", so it gets an IS NULL filter and a
                ' sheet called "Blank".
                If strCurrentLocation Is DBNull.Value OrElse strCurrentLocation Is Nothing Then
                    strFilter = "[" & strColumnName & "] IS NULL"
                    strTableName = "Blank"
                Else
                    ' Single quotes are doubled for DataTable expression syntax, so a location
                    ' O'Brien becomes the filter value 'O''Brien'.
                    strFilter = "[" & strColumnName & "] = '" & CType(strCurrentLocation, String).Replace("'", "''") & "'"
                    strTableName = CType(strCurrentLocation, String)
                End If
                ' Clone copies only the schema; ImportRow then copies each matching row with its
                ' values.
                Dim dtFiltered As DataTable = dtSource.Clone()
                For Each drFiltered As DataRow In dtSource.Select(strFilter)
                    dtFiltered.ImportRow(drFiltered)
                Next
                Dim dtPivot As DataTable = PivotByProductAndDate(dtFiltered, blnIncludeDateColumns, "fldProductCode", "fldTransactionDateTime", "Qty")
                ' Sanitising comes before deduplication, so locations "A/B" and "A_B" both reduce
                ' to "A_B" and the second table becomes "A_B (1)".
                dtPivot.TableName = GetUniqueTableName(dsResult, GetSafeWorksheetName(strTableName))
                dsResult.Tables.Add(dtPivot)
            Next

            ' Reached when the location column exists but no rows came back, so the caller still
            ' gets a table with the query's columns.
            If dsResult.Tables.Count = 0 Then
                Dim dtEmptyLocations As DataTable = dtSource.Copy()
                dtEmptyLocations.TableName = "Empty Data"
                dsResult.Tables.Add(dtEmptyLocations)
            End If
            Return dsResult
        End Function

        ''' <summary>
        ''' Turns rows of product, date and quantity into one row per product. Descriptive columns
        ''' come from the product's first row, and there are Total Wgt and Total Qty columns. When
        ''' blnIncludeDateColumns is set, there is also one column per date, in chronological order.
        ''' When it is not set, dtDates stays an empty table and both date loops do nothing.
        ''' </summary>
        Private Function PivotByProductAndDate(dtSource As DataTable, blnIncludeDateColumns As Boolean, strProductCodeColumn As String, strDateColumn As String, strQtyColumn As String) As DataTable
            Dim dtResult As New DataTable()
            If dtSource Is Nothing Then Return dtResult
            ' Without the three key columns there is nothing to pivot, so the data is returned
            ' unchanged.
            If Not dtSource.Columns.Contains(strProductCodeColumn) OrElse Not dtSource.Columns.Contains(strDateColumn) OrElse Not dtSource.Columns.Contains(strQtyColumn) Then
                Return dtSource.Copy()
            End If
            Dim blnHasWgt As Boolean = dtSource.Columns.Contains("Wgt")
            ' Descriptive columns are typed as String, so cost and price become text here and
            ' ExportTableToWorksheet parses them back to numbers.
            dtResult.Columns.Add("fldProductCode", GetType(String))
            If dtSource.Columns.Contains("fldProductDescription") Then
                dtResult.Columns.Add("fldProductDescription", GetType(String))
            End If

            If dtSource.Columns.Contains("fldProductValue") Then
                dtResult.Columns.Add("fldProductValue", GetType(String))
            End If

            If dtSource.Columns.Contains("fldProductPrice") Then
                dtResult.Columns.Add("fldProductPrice", GetType(String))
            End If

            If dtSource.Columns.Contains("fldPalletLocationDescription") Then
                dtResult.Columns.Add("fldPalletLocationDescription", GetType(String))
            End If

            ' Total Wgt is added before Total Qty, and both come before any date column; this sets
            ' the sheet's column order.
            dtResult.Columns.Add("Total Wgt", GetType(Decimal))
            dtResult.Columns.Add("Total Qty", GetType(Decimal))

            Dim dtDates As New DataTable()
            If blnIncludeDateColumns Then
                dtDates = dtSource.DefaultView.ToTable(True, strDateColumn)
                dtDates.Columns.Add("__SortDate", GetType(Date))

                For Each dr As DataRow In dtDates.Rows
                    Dim dtParsed As Date
                    ' The dates are parsed so they sort by calendar order: as text, day 02 of a
                    ' later month would sort before day 15 of an earlier one. Values that do not
                    ' parse get Date.MaxValue and go to the end.
                    If Date.TryParseExact(CType(dr(strDateColumn), String), "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, dtParsed) Then
                        dr("__SortDate") = dtParsed
                    Else
                        dr("__SortDate") = Date.MaxValue
                    End If
                Next

                dtDates.DefaultView.Sort = "__SortDate ASC"
                ' ToTable(False, column) keeps the view's sorted order and drops the helper
                ' __SortDate column.
                dtDates = dtDates.DefaultView.ToTable(False, strDateColumn)
            End If

            For Each drDate As DataRow In dtDates.Rows
                Dim strDateValue As String = CType(drDate(strDateColumn), String)
                ' A blank date string cannot be a column name here, so it is replaced with the
                ' header "Blank Date". The lookup at the later "Blank Date" substitution must use
                ' the same text.
                If String.IsNullOrWhiteSpace(strDateValue) Then strDateValue = "Blank Date"
                dtResult.Columns.Add(strDateValue, GetType(Decimal))
            Next

            Dim dtProducts As DataTable = dtSource.DefaultView.ToTable(True, strProductCodeColumn)
            For Each drProduct As DataRow In dtProducts.Rows
                Dim strProductCode As String = CType(drProduct(strProductCodeColumn), String)
                ' Finds all source rows for this product, with quotes escaped as in
                ' BuildDataSetByPalletLocation.
                Dim arrProductRows() As DataRow = dtSource.Select("[" & strProductCodeColumn & "] = '" & strProductCode.Replace("'", "''") & "'")
                Dim drNewRow As DataRow = dtResult.NewRow()
                Dim dcTotalQty As Decimal = 0
                Dim dcTotalWgt As Decimal = 0
                drNewRow("fldProductCode") = strProductCode
                If arrProductRows.Length > 0 Then
                    ' Within one location table these values are the same for every row of a
                    ' product, so the first row is used.
                    If dtResult.Columns.Contains("fldProductDescription") AndAlso dtSource.Columns.Contains("fldProductDescription") Then
                        drNewRow("fldProductDescription") = CType(arrProductRows(0)("fldProductDescription"), String)
                    End If

                    If dtResult.Columns.Contains("fldProductValue") AndAlso dtSource.Columns.Contains("fldProductValue") Then
                        drNewRow("fldProductValue") = CType(arrProductRows(0)("fldProductValue"), String)
                    End If

                    If dtResult.Columns.Contains("fldProductPrice") AndAlso dtSource.Columns.Contains("fldProductPrice") Then
                        drNewRow("fldProductPrice") = CType(arrProductRows(0)("fldProductPrice"), String)
                    End If

                    If dtResult.Columns.Contains("fldPalletLocationDescription") AndAlso dtSource.Columns.Contains("fldPalletLocationDescription") Then
                        drNewRow("fldPalletLocationDescription") = CType(arrProductRows(0)("fldPalletLocationDescription"), String)
                    End If
                End If
                ' Sums Qty over the product's rows that have this date string, and writes 0 where
                ' there are none. For example, rows (day A, 3), (day A, 2) and (day B, 1) give A =
                ' 5 and B = 1. Under Option Compare Text the "=" comparison ignores case.
                For Each drDate As DataRow In dtDates.Rows
                    Dim strDateValue As String = CType(drDate(strDateColumn), String)
                    Dim dcQty As Decimal = 0
                    If String.IsNullOrWhiteSpace(strDateValue) Then strDateValue = "Blank Date"
                    For Each drDetail As DataRow In arrProductRows
                        If CType(drDetail(strDateColumn), String) = CType(drDate(strDateColumn), String) AndAlso Not IsDBNull(drDetail(strQtyColumn)) Then
                            dcQty += Convert.ToDecimal(drDetail(strQtyColumn))
                        End If
                    Next
                    drNewRow(strDateValue) = dcQty
                Next
                ' The totals cover every row of the product, so Total Qty equals the sum of the
                ' date columns when those exist. The filter names the fldProductCode and Wgt
                ' columns directly rather than using the parameters. At least one row always
                ' matches, because the product code was taken from dtSource.
                dcTotalQty = CType(If(dtSource.Compute("SUM(" & strQtyColumn & ")", "fldProductCode='" & strProductCode.Replace("'", "''") & "'"), 0), Decimal)
                dcTotalWgt = CType(If(dtSource.Compute("SUM(Wgt)", "fldProductCode='" & strProductCode.Replace("'", "''") & "'"), 0), Decimal)
                drNewRow("Total Qty") = dcTotalQty
                drNewRow("Total Wgt") = dcTotalWgt
                dtResult.Rows.Add(drNewRow)
            Next
            Return dtResult
        End Function

        ''' <summary>
        ''' Appends " (1)", " (2)" and so on until the name is free in the DataSet, trimming the
        ''' base so the result stays within 31 characters. For example, a 31-character base with "
        ''' (1)" (4 characters) is cut to 27 characters.
        ''' </summary>
        Private Function GetUniqueTableName(dsDataSet As DataSet, strBaseName As String) As String
            Dim strUniqueName As String = strBaseName
            Dim iSuffix As Integer = 1
            Do While dsDataSet.Tables.Contains(strUniqueName)
                Dim strSuffix As String = " (" & iSuffix.ToString() & ")"
                Dim iMaxBaseLength As Integer = 31 - strSuffix.Length
                Dim strBaseTrimmed As String = strBaseName
                If strBaseTrimmed.Length > iMaxBaseLength Then
                    strBaseTrimmed = strBaseTrimmed.Substring(0, iMaxBaseLength)
                End If
                strUniqueName = strBaseTrimmed & strSuffix
                iSuffix += 1
            Loop
            Return strUniqueName
        End Function

        ''' <summary>
        ''' Makes a name acceptable as an Excel worksheet name. An empty or whitespace name becomes
        ''' "Sheet". The characters : \ / ? * [ ] and the apostrophe become underscores, so "Bay
        ''' 1/2" gives "Bay 1_2". The result is cut to Excel's 31-character limit after trimming.
        ''' </summary>
        Private Function GetSafeWorksheetName(strName As String) As String
            Dim strSafeName As String = If(strName, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(strSafeName) Then strSafeName = "Sheet"
            Dim arrInvalidChars() As Char = New Char() {":"c, "\"c, "/"c, "?"c, "*"c, "["c, "]"c}
            For Each chrInvalid As Char In arrInvalidChars
                strSafeName = strSafeName.Replace(chrInvalid, "_"c)
            Next
            strSafeName = strSafeName.Replace("'"c, "_"c)
            If strSafeName.Length > 31 Then
                strSafeName = strSafeName.Substring(0, 31)
            End If
            Return strSafeName
        End Function

        ''' <summary>
        ''' Adds one worksheet per table. Sheets for the requested locations come first, in list
        ''' order, and a requested location with no data still gets a sheet with headers only. Every
        ''' other table follows in DataSet order.
        ''' </summary>
        Private Sub ExportDataSetToWorkbook(dsReport As DataSet, wbWorkbook As Workbook, Optional lstStorageLocations As List(Of String) = Nothing)
            If dsReport Is Nothing OrElse wbWorkbook Is Nothing Then Return
            ' Excel sheet names ignore case, so both lookups ignore case. If two tables map to the
            ' same name, the first one is kept.
            Dim dicTablesBySheetName As New Dictionary(Of String, DataTable)(StringComparer.InvariantCultureIgnoreCase)
            Dim hsAddedSheets As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
            For Each dtTable As DataTable In dsReport.Tables
                Dim strTableSheetName As String = GetSafeWorksheetName(If(dtTable.TableName, String.Empty))
                If String.IsNullOrWhiteSpace(strTableSheetName) Then
                    strTableSheetName = "Sheet" & (dicTablesBySheetName.Count + 1).ToString()
                End If
                If Not dicTablesBySheetName.ContainsKey(strTableSheetName) Then
                    dicTablesBySheetName.Add(strTableSheetName, dtTable)
                End If
            Next
            If lstStorageLocations IsNot Nothing AndAlso lstStorageLocations.Count > 0 Then
                For Each strLocation As String In lstStorageLocations
                    ' Maps each requested location to a sheet name the way
                    ' BuildDataSetByPalletLocation named its tables: blank becomes "Blank", then
                    ' the name is sanitised. A table renamed with a " (n)" suffix will not match
                    ' here and is added by the loop after this one.
                    Dim strSheetName As String = GetSafeWorksheetName(If(String.IsNullOrWhiteSpace(strLocation), "Blank", strLocation.Trim()))
                    Dim dtMatchedTable As DataTable = Nothing
                    If dicTablesBySheetName.TryGetValue(strSheetName, dtMatchedTable) Then
                        Dim wsMatched As Worksheet = wbWorkbook.Worksheets.Add(strSheetName)
                        ExportTableToWorksheet(dtMatchedTable, wsMatched)
                    Else
                        ' Clones the first table's schema so an empty location sheet shows the
                        ' same headers as the others.
                        Dim dtEmpty As DataTable = If(dsReport.Tables.Count > 0, dsReport.Tables(0).Clone(), New DataTable())
                        dtEmpty.TableName = strSheetName
                        Dim wsEmpty As Worksheet = wbWorkbook.Worksheets.Add(strSheetName)
                        ExportTableToWorksheet(dtEmpty, wsEmpty)
                    End If
                    hsAddedSheets.Add(strSheetName)
                Next
            End If
            ' Covers tables no requested location claimed, such as "Empty Data" or suffixed names.
            ' Those already written are skipped by name.
            For Each dtTable As DataTable In dsReport.Tables
                Dim strSheetName As String = GetSafeWorksheetName(If(dtTable.TableName, String.Empty))
                If Not String.IsNullOrWhiteSpace(strSheetName) AndAlso Not hsAddedSheets.Contains(strSheetName) Then
                    Dim wsReport As Worksheet = wbWorkbook.Worksheets.Add(strSheetName)
                    ExportTableToWorksheet(dtTable, wsReport)
                    hsAddedSheets.Add(strSheetName)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes a header row, then one row per DataRow. Header cells get a dark blue fill, white
        ''' text, borders and 90-degree rotation, except product code and description, which are
        ''' bold and horizontal. Values are typed by column name: codes and text stay text, cost and
        ''' price get two decimals, totals are bold, and date columns show only positive counts.
        ''' </summary>
        Private Sub ExportTableToWorksheet(dtTable As DataTable, wsSheet As Worksheet)
            Dim iCol As Integer = 0
            ' Makes the header row tall enough for column names rotated 90 degrees.
            wsSheet.Rows(0).Height = 1500
            Dim iRow As Integer
            For Each dcHeader As DataColumn In dtTable.Columns
                Dim strColumnName As String = dcHeader.ColumnName
                Dim wcCell As WorksheetCell = wsSheet.Rows(0).Cells(iCol)
                wcCell.CellFormat.Fill = CellFill.CreateSolidFill(System.Drawing.Color.FromArgb(0, 0, 102))
                wcCell.CellFormat.Font.ColorInfo = New WorkbookColorInfo(Color.White)
                wcCell.CellFormat.Rotation = 90
                wcCell.CellFormat.VerticalAlignment = VerticalCellAlignment.Center
                wcCell.CellFormat.Alignment = HorizontalCellAlignment.Center
                ApplyThinBorder(wcCell)
                ' With Option Compare Text, these Case matches ignore case. Any column not listed,
                ' which means the date columns, gets the narrow width set in Case Else.
                Select Case strColumnName
                    Case "fldProductCode"
                        strColumnName = "Product Code"
                        wcCell.CellFormat.Font.Bold = ExcelDefaultableBoolean.True
                        wcCell.CellFormat.Rotation = 0
                        wsSheet.Columns(iCol).Width = 4000
                    Case "fldProductDescription"
                        strColumnName = "Product Description"
                        wcCell.CellFormat.Font.Bold = ExcelDefaultableBoolean.True
                        wcCell.CellFormat.Rotation = 0
                        wsSheet.Columns(iCol).Width = 12000
                    Case "fldProductValue"
                        strColumnName = "Cost"
                    Case "fldProductPrice"
                        strColumnName = "Price"
                    Case "fldPalletLocationDescription"
                        strColumnName = "Location"
                    Case "fldTransactionDateTime"
                        strColumnName = "Date"
                    Case "Total Wgt", "Total Qty"
                        'Do nothing
                    Case Else
                        wsSheet.Columns(iCol).Width = 1000
                End Select
                wcCell.Value = strColumnName
                iCol += 1
            Next
            iRow = 1
            For Each drRow As DataRow In dtTable.Rows
                iCol = 0
                For Each dcCol As DataColumn In dtTable.Columns
                    Dim strColName As String = dcCol.ColumnName
                    ' Concatenating with "" turns DBNull into an empty string, so the parses below
                    ' get text instead of throwing.
                    Dim strValue As String = CType(drRow(strColName) & "", String)
                    Dim wcCellData As WorksheetCell = wsSheet.Rows(iRow).Cells(iCol)

                    Select Case strColName
                        Case "fldProductCode"
                            wcCellData.Value = strValue
                        Case "fldProductDescription"
                            wcCellData.Value = strValue
                        Case "fldProductValue", "fldProductPrice"
                            Dim decValue As Decimal = 0D
                            ' Parsed with the current culture, the same culture VB used to turn
                            ' the value into text in PivotByProductAndDate. Text that does not
                            ' parse gives 0.
                            Decimal.TryParse(strValue, NumberStyles.Any, CultureInfo.CurrentCulture, decValue)
                            wcCellData.Value = decValue
                            wcCellData.CellFormat.FormatString = "0.00"
                        Case "Total Wgt"
                            Dim dcTotalWgt As Decimal = 0D
                            Decimal.TryParse(strValue, NumberStyles.Any, CultureInfo.CurrentCulture, dcTotalWgt)
                            wcCellData.Value = dcTotalWgt
                            wcCellData.CellFormat.FormatString = "0.000"
                            wcCellData.CellFormat.Font.Bold = ExcelDefaultableBoolean.True
                        Case "Total Qty"
                            Dim iTotalQty As Integer = 0
                            ' Total Qty holds a whole-number count, so it parses as an Integer; if
                            ' parsing fails the cell shows 0.
                            Integer.TryParse(strValue, NumberStyles.Any, CultureInfo.InvariantCulture, iTotalQty)
                            wcCellData.Value = iTotalQty
                            wcCellData.CellFormat.Font.Bold = ExcelDefaultableBoolean.True
                        Case "fldPalletLocationDescription"
                            wcCellData.Value = strValue
                        ' Date columns show a count only when it is positive, so 0 leaves the cell
                        ' empty and 4 shows as 4. This keeps the grid sparse.
                        Case Else
                            Dim iQty As Integer
                            If Integer.TryParse(strValue, NumberStyles.Any, CultureInfo.InvariantCulture, iQty) AndAlso iQty > 0 Then
                                wcCellData.Value = iQty
                            Else
                                wcCellData.Value = String.Empty
                            End If
                    End Select

                    ' Every data cell gets a border, including empty ones, so the table reads as a
                    ' full grid.
                    ApplyThinBorder(wcCellData)
                    iCol += 1
                Next
                iRow += 1
            Next
        End Sub

        ''' <summary>
        ''' Serialises the whole workbook into memory; ToArray copies the stream's bytes, so the
        ''' array stays valid after the stream is disposed.
        ''' </summary>
        Private Function ExportWorkbookToBytes(wbReport As Workbook) As Byte()
            Dim arrResult As Byte()

            Using stmReport As New MemoryStream()
                wbReport.Save(stmReport, Nothing)
                arrResult = stmReport.ToArray()
            End Using

            Return arrResult
        End Function

        ''' <summary>
        ''' Shared by the header and data cells so every written cell has a thin line on all four
        ''' sides.
        ''' </summary>
        Private Sub ApplyThinBorder(wcCell As WorksheetCell)
            wcCell.CellFormat.LeftBorderStyle = CellBorderLineStyle.Thin
            wcCell.CellFormat.RightBorderStyle = CellBorderLineStyle.Thin
            wcCell.CellFormat.TopBorderStyle = CellBorderLineStyle.Thin
            wcCell.CellFormat.BottomBorderStyle = CellBorderLineStyle.Thin
        End Sub

    End Class
End Namespace
