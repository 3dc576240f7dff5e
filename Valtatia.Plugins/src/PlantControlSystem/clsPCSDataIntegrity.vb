' Finds product rows that break reference or barcode rules and exports them to an Excel workbook.
' Each Get function runs one fixed query through GetDatatable and returns the matching rows.
' CreateExcelReport calls all three, turns each result into a worksheet through AddSheet, and
' saves the file. Errors from the Get functions propagate to direct callers, but inside
' CreateExcelReport they are logged and the function returns Nothing.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Infragistics.Documents.Excel
Imports Valtatia.Logging

Namespace PlantControlSystem
    Public Class clsPCSDataIntegrity

        Public Shared Function GetMissingGrades(scConnection As SqlConnection) As DataTable
            ' A LEFT JOIN combined with an IS NULL test keeps only products whose grade code has
            ' no matching GRADE row.
            Dim strQuery As String = "SELECT p.fldProductGrade AS [Missing Grades], p.fldProductCode AS [PLU Code], p.fldProductDescription AS [PLU Desc] FROM Product p
                        LEFT JOIN GRADE g ON g.fldGradeCode = p.fldProductGrade
                        WHERE g.fldGradeCode IS NULL"

            Return GetDatatable(scConnection, strQuery)
        End Function

        Public Shared Function GetMissingPackages(scConnection As SqlConnection) As DataTable
            ' Uses the same anti-join pattern as the grade check, against PACKAGE.
            Dim strQuery As String = "SELECT p.fldProductPackage AS [Missing Packages], p.fldProductCode AS [PLU Code], p.fldProductDescription AS [PLU Desc] FROM Product p
                        LEFT JOIN PACKAGE pk ON pk.fldPackageCode = p.fldProductPackage
                        WHERE pk.fldPackageCode IS NULL"

            Return GetDatatable(scConnection, strQuery)
        End Function

        Public Shared Function GetNonStandardProducts(scConnection As SqlConnection) As DataTable
            ' LEN returns NULL for a NULL barcode, so products with no barcode are not listed. LEN
            ' also ignores trailing spaces, so a 12-digit code padded with spaces still counts as
            ' 12.
            Dim strQuery As String = "SELECT [fldProductCode] AS [PLU], [fldProductDescription] AS [PLU Desc], [fldProductEANBarcode] AS [EAN], LEN([fldProductEANBarcode]) AS [BarcodeLength], 
                        fldProductActive [Is Active], pc.fldProductCategoryDescription As [Category], pt.fldProductTypeDescription AS [Type]
                        FROM [Product]
                        left join ProductCategory pc on pc.fldProductCategoryID = Product.fldProductCategoryID
                        left join PRODUCTTYPE pt on pt.fldProductTypeID = Product.fldProductTypeID
                        WHERE LEN([fldProductEANBarcode]) <> 12 AND LEN([fldProductEANBarcode]) <> 7"

            Return GetDatatable(scConnection, strQuery)
        End Function

        ''' <summary>Retrieve a data table for the given data query.</summary>
        Private Shared Function GetDatatable(scConnection As SqlConnection, strQuery As String) As DataTable
            Dim dt As New DataTable

            Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strQuery, scConnection, Nothing)
                Using sdaAdapter As New SqlDataAdapter(sqlCmd)
                    sdaAdapter.Fill(dt)
                End Using
            End Using

            Return dt
        End Function

        Public Shared Function CreateExcelReport(scConnection As SqlConnection, strFileName As String) As String
            Dim strFullPath As String = Application.StartupPath
            ' Path.Combine returns strFileName unchanged when it is already rooted, so an absolute
            ' file name bypasses the startup folder.
            strFullPath = IO.Path.Combine(strFullPath, strFileName)

            ' This collapses the doubled separator when StartupPath already ends in "\": "C:\" +
            ' "\" + "r.xlsx" gives "C:\r.xlsx". The first two characters are kept as they are, so
            ' the leading "\\" of a network share path stays.
            strFullPath = strFullPath.Substring(0, 2) & strFullPath.Substring(2).Replace("\\", "\")

            Try
                Dim wbWorkbook As New Workbook(CType(6, WorkbookFormat))
                ' Sheets are added in this order and appear as tabs in the same order; a failing
                ' query at any step means nothing is saved.
                AddSheet(wbWorkbook, GetMissingGrades(scConnection), "Missing Grades")
                AddSheet(wbWorkbook, GetMissingPackages(scConnection), "Missing Packages")
                AddSheet(wbWorkbook, GetNonStandardProducts(scConnection), "Product EAN not 12 or 7 digit")

                wbWorkbook.Save(strFullPath)
            Catch ex As Exception
                ' Every failure, whether in the queries, the sheet building or Save, is only
                ' logged, so callers must treat Nothing as failure.
                Log.LogError(ex.Message)
                Return Nothing
            End Try

            Return strFullPath
        End Function

        ''' <summary>
        ''' Writes column names into row 0 and the table rows from row 1 down, e.g. a three-column
        ''' table with two rows fills cells A1:C3. The sheet is returned, but the callers here
        ''' ignore it.
        ''' </summary>
        Private Shared Function AddSheet(wbWorkbook As Workbook, dtTable As DataTable, strSheet As String) As Worksheet
            Dim wsWorksheet As Worksheet = wbWorkbook.Worksheets.Add(strSheet)
            Dim colIndex As Integer = 0

            ' Write header row.
            For Each column As DataColumn In dtTable.Columns
                wsWorksheet.Rows(0).Cells(colIndex).Value = column.ColumnName
                colIndex += 1
            Next

            ' Write data rows.
            Dim rowIndex = 1
            For Each row As DataRow In dtTable.Rows
                colIndex = 0

                For Each column As DataColumn In dtTable.Columns
                    wsWorksheet.Rows(rowIndex).Cells(colIndex).Value = row(column.ColumnName)
                    colIndex += 1
                Next

                rowIndex += 1
            Next
            Return wsWorksheet
        End Function

    End Class
End Namespace
