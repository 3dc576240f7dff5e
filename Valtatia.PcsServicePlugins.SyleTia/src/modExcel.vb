' Reads one worksheet of an Excel file, through Infragistics, into either an untyped DataTable or
' a list of objects of type T. The public overloads load the workbook from a path, pick the sheet
' by index or name, and hand it to a private loader. The model loader maps header text to writable
' properties, matching property names first and then XmlElement names. It converts each cell to
' the property's type, with dates read through the workbook, and silently skips any cell that
' fails.
Imports System.Reflection
Imports System.Xml.Serialization
Imports Infragistics.Documents.Excel

Module modExcel

    Function LoadDataTableFromExcel(strExcelFile As String, intSheetIndex As Integer, blnFirstLineIsHeader As Boolean) As DataTable
        ' The whole file is loaded on every call, and the sheet index or name must exist in the
        ' workbook.
        Return LoadDataTableFromWorkbook(Workbook.Load(strExcelFile).Worksheets(intSheetIndex), blnFirstLineIsHeader)
    End Function

    Function LoadDataTableFromExcel(strExcelFile As String, strSheetName As String, blnFirstLineIsHeader As Boolean) As DataTable
        Return LoadDataTableFromWorkbook(Workbook.Load(strExcelFile).Worksheets(strSheetName), blnFirstLineIsHeader)
    End Function

    Function LoadDataModelFromExcel(Of T As {Class, New})(strExcelFile As String, intSheetIndex As Integer) As List(Of T)

        ' The workbook is kept and passed on because Date conversion needs it.
        Dim wBook As Workbook = Workbook.Load(strExcelFile)
        Dim wSheet As Worksheet = wBook.Worksheets(intSheetIndex)

        Return LoadDataModelFromWorkbook(Of T)(wBook, wSheet)

    End Function

    Function LoadDataModelFromExcel(Of T As {Class, New})(strExcelFile As String, strSheetName As String) As List(Of T)

        Dim wBook As Workbook = Workbook.Load(strExcelFile)
        Dim wSheet As Worksheet = wBook.Worksheets(strSheetName)

        Return LoadDataModelFromWorkbook(Of T)(wBook, wSheet)

    End Function

    Private Function LoadDataTableFromWorkbook(wSheet As Worksheet, blnFirstLineIsHeader As Boolean) As DataTable

        Dim dtData As New DataTable
        Dim intFirstRow As Integer = 0
        Dim intLastRow As Integer = wSheet.Rows.Count - 1
        ' The column count comes from the first row only, and every later row is read across that
        ' many cells.
        Dim intLastColumn As Integer = wSheet.Rows(0).Cells.Count - 1

        If blnFirstLineIsHeader Then
            Dim wRow As WorksheetRow = wSheet.Rows(intFirstRow)
            For n As Integer = 0 To intLastColumn
                Dim wCell As WorksheetCell = wRow.Cells(n)
                ' The header cell text becomes the column name, so each header cell needs a value
                ' and the names must be distinct for Columns.Add.
                dtData.Columns.Add(wCell.Value.ToString)
            Next
            intFirstRow += 1
        Else
            For n As Integer = 0 To intLastColumn
                ' Without a header the columns get DataTable's default names, and row 0 is read as
                ' data.
                dtData.Columns.Add()
            Next
        End If

        For n As Integer = intFirstRow To intLastRow
            Dim wRow As WorksheetRow = wSheet.Rows(n)
            Dim dtRow As DataRow = dtData.NewRow
            For a As Integer = 0 To intLastColumn
                Dim wCell As WorksheetCell = wRow.Cells(a)
                dtRow(a) = wCell.Value
            Next
            dtData.Rows.Add(dtRow)
        Next

        Return dtData

    End Function

    Private Function LoadDataModelFromWorkbook(Of T As {Class, New})(wWorkbook As Workbook, wSheet As Worksheet) As List(Of T)

        Dim lstData As New List(Of T)
        Dim dictProperties As Dictionary(Of String, PropertyInfo) = GetTypePropertyDictionary(Of T)()

        'Always expects a header row on the first line, and starts reading on the second line
        Dim intFirstRow As Integer = 0
        Dim intLastRow As Integer = wSheet.Rows.Count - 1
        Dim intLastColumn As Integer = wSheet.Rows(0).Cells.Count - 1
        Dim arrstrHeader(intLastColumn) As String
        Dim wRow As WorksheetRow
        Dim wCell As WorksheetCell

        'Gather the headers
        wRow = wSheet.Rows(intFirstRow)
        For n As Integer = 0 To intLastColumn
            wCell = wRow.Cells(n)
            ' Headers are trimmed and lowercased to match the dictionary keys, so a header "
            ' StartDate " maps to a property named StartDate.
            arrstrHeader(n) = wCell.Value.ToString.Trim.ToLower
        Next

        'Iterate through the data, and populate a new list based on mapped properties in the header
        intFirstRow += 1
        For n As Integer = intFirstRow To intLastRow
            wRow = wSheet.Rows(n)
            ' Every data row yields one object, even when no header maps to a property.
            Dim objDataModel As T = New T
            For a As Integer = 0 To intLastColumn
                wCell = wRow.Cells(a)
                ' Each cell has its own Try, so a failed read or conversion leaves just that
                ' property at its default and the rest of the row continues.
                Try
                    If dictProperties.ContainsKey(arrstrHeader(a)) Then
                        Dim piProperty As PropertyInfo = dictProperties(arrstrHeader(a))
                        Dim objValue As Object = wCell.Value
                        objValue = ConvertReadType(wWorkbook, objValue, piProperty.PropertyType)
                        piProperty.SetValue(objDataModel, Convert.ChangeType(objValue, piProperty.PropertyType))
                    End If
                Catch
                    'Silently fail when the value can not be read
                End Try
            Next
            lstData.Add(objDataModel)
        Next

        Return lstData

    End Function

    Private Function GetTypePropertyDictionary(Of T As Class)() As Dictionary(Of String, PropertyInfo)

        Dim dictData As New Dictionary(Of String, PropertyInfo)

        'The mapping should give priority to the name of the property first.
        'If the type has an XmlElement attribute, that same mapping can support a second mapped name,
        'but only after trying to match the property name first.

        'Get mapping by the property name
        For Each piProperty As PropertyInfo In GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            If piProperty.CanWrite Then
                ' Keys are the lowercased names of public, writable instance properties, so
                ' matching ignores case and read-only properties never receive values.
                dictData(piProperty.Name.ToLower) = piProperty
            End If
        Next

        'Get mapping by the attribute name
        For Each piProperty As PropertyInfo In GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            ' This pass runs second, so an XmlElement name equal to another property's lowercased
            ' name leaves that entry in place.
            If piProperty.CanWrite Then
                Dim attAttribute As XmlElementAttribute
                attAttribute = TryCast(piProperty.GetCustomAttribute(Of XmlElementAttribute), XmlElementAttribute)
                If attAttribute IsNot Nothing AndAlso Not dictData.ContainsKey(attAttribute.ElementName.ToLower) Then
                    dictData(attAttribute.ElementName.ToLower) = piProperty
                End If
            End If
        Next

        Return dictData

    End Function

    Private Function ConvertReadType(wWorkbook As Workbook, objValue As Object, tType As Type) As Object

        ' A Date target takes the cell value as an Excel serial number and converts it using the
        ' workbook's date settings; a text cell makes CDbl throw, which the caller swallows.
        If tType = GetType(Date) Then
            Return Infragistics.Documents.Excel.CalcEngine.ExcelCalcValue.ExcelDateToDateTime(wWorkbook, CDbl(objValue))
        Else
            ' Other types use Convert.ChangeType, so a numeric cell of 3.0 for an Integer property
            ' gives 3; an empty cell's Nothing is rejected for value types, and the property keeps
            ' its default.
            Return Convert.ChangeType(objValue, tType)
        End If

    End Function

End Module
