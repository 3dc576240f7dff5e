Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization

''' <summary>
''' Replaces the property name (normally used for column naming)
''' </summary>
Public Class CsvColumnNameAttribute
    Inherits Attribute
    Private _Name As String
    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    ''' <summary>
    ''' CsvGenerator writes this name as the column header, and CsvParser matches headers against it
    ''' before XmlElementAttribute names and property names.
    ''' </summary>
    Public Sub New(name As String)
        MyBase.New()
        _Name = name
    End Sub
End Class

''' <summary>
''' The property is not intended to be serialized as a CSV column
''' </summary>
Public Class CsvIgnoreAttribute
    Inherits Attribute
End Class

''' <summary>
''' If present, indicates that the column should not be generated when serializing the
''' data model to CSV if all values within the column are null. Nullable types which can
''' have values serialized normally are not affected.
''' </summary>
Public Class CsvIgnoreIfAllNullsAttribute
    Inherits Attribute
End Class

''' <summary>Deserializes a CSV into a list of objects based on the columns populated in the first row</summary>
Public NotInheritable Class CsvParser

    ''' <summary>
    ''' All members are Shared; the private constructor keeps callers from creating instances.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Every public instance property is a column candidate unless marked XmlIgnore. CsvIgnore is
    ''' not consulted here, so a property can be read from CSV yet left out of generated CSV.
    ''' </summary>
    Private Shared Function GetModelColumnProps(Of T As Class)() As List(Of PropertyInfo)
        Dim lstProps As New List(Of PropertyInfo)

        'Get the properties to be parsed from the model that can be populated from CSV. Private or ignored properties cannot be populated.
        Dim arrProps As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
        For Each pi As PropertyInfo In arrProps
            If pi.GetCustomAttribute(Of XmlIgnoreAttribute)() Is Nothing Then
                lstProps.Add(pi)
            End If
        Next

        Return lstProps
    End Function

    ''' <summary>
    ''' Returns one name per property in the same order, so index i of both lists refers to the same
    ''' property: the CsvColumnNameAttribute name that CsvGenerator writes, else the
    ''' XmlElementAttribute name. An XmlElementAttribute with an empty ElementName falls back to the
    ''' property name.
    ''' </summary>
    Private Shared Function GetModelColumnNames(Of T As Class)(lstProperties As List(Of PropertyInfo)) As List(Of String)
        Dim lstNames As New List(Of String)
        Dim oElementAttr As XmlElementAttribute
        For Each pi As PropertyInfo In lstProperties
            oElementAttr = pi.GetCustomAttribute(Of XmlElementAttribute)()
            If pi.GetCustomAttribute(Of CsvColumnNameAttribute)() IsNot Nothing Then
                lstNames.Add(pi.GetCustomAttribute(Of CsvColumnNameAttribute)().Name)
            ElseIf Not oElementAttr Is Nothing AndAlso Not String.IsNullOrEmpty(oElementAttr.ElementName) Then
                lstNames.Add(oElementAttr.ElementName)
            Else
                lstNames.Add(pi.Name)
            End If
        Next
        Return lstNames
    End Function

    ''' <summary>Parses a CSV from a string</summary>
    ''' <remarks>The first row must contain column headers. Column headers are compared to property
    ''' names in a case-insensitive manner, or to the name specified as an XmlElementAttribute
    ''' (preferred for XML serialization).</remarks>
    Public Shared Function ParseModelString(Of T As {Class, New})(strCsvText As String) As List(Of T)
        Using trReader As New StringReader(strCsvText)
            Return ParseModel(Of T)(trReader)
        End Using
    End Function

    ''' <summary>Parses a CSV from a stream</summary>
    ''' <remarks>The first row must contain column headers. Column headers are compared to property
    ''' names in a case-insensitive manner, or to the name specified as an XmlElementAttribute
    ''' (preferred for XML serialization).</remarks>
    Public Shared Function ParseModel(Of T As {Class, New})(trReader As TextReader) As List(Of T)
        Dim lstPropertiesByCol As List(Of PropertyInfo) = GetModelColumnProps(Of T)()
        Dim lstPropertyNamesByCol As List(Of String) = GetModelColumnNames(Of T)(lstPropertiesByCol)
        Dim dicPropertiesByColName As New Dictionary(Of String, PropertyInfo)

        'Turn the define properties/property names into a dictionary for case-insensitive matching
        For iPropertyCol As Integer = 0 To lstPropertiesByCol.Count - 1
            ' Keys are lower case; if two properties share a name ignoring case, the later one
            ' replaces the earlier.
            If Not dicPropertiesByColName.ContainsKey(lstPropertyNamesByCol(iPropertyCol).ToLower()) Then
                dicPropertiesByColName.Add(lstPropertyNamesByCol(iPropertyCol).ToLower(), lstPropertiesByCol(iPropertyCol))
            Else
                dicPropertiesByColName(lstPropertyNamesByCol(iPropertyCol).ToLower()) = lstPropertiesByCol(iPropertyCol)
            End If
        Next

        'Parse the header record and map each incoming column to a property
        Dim strLine As String = trReader.ReadLine()
        ' An empty reader makes strLine Nothing; there is no header, so an empty list is returned.
        If strLine Is Nothing Then Return New List(Of T)()
        Dim lstColumnNames As List(Of String) = ParseCsvLine(strLine)
        Dim lstModelProperties As New List(Of PropertyInfo)
        ' One entry per header column, Nothing for unmatched headers, so the index lines up with
        ' the value index of every data row.
        For Each strColumn As String In lstColumnNames
            If dicPropertiesByColName.ContainsKey(strColumn.ToLower()) Then
                lstModelProperties.Add(dicPropertiesByColName(strColumn.ToLower()))
            Else
                lstModelProperties.Add(Nothing)
            End If
        Next

        'Process all other lines
        Dim lstModels As New List(Of T)
        Dim oModel As T, lstValues As List(Of String), piProperty As PropertyInfo
        strLine = trReader.ReadLine()
        Do While strLine IsNot Nothing
            ' Only zero-length lines are skipped; a line of spaces is parsed as data.
            If strLine.Length > 0 Then
                'Parse the line and map data to columns
                lstValues = ParseCsvLine(strLine)

                'Create and populate the model; note that column matching allows for skipping empty
                'columns, or ignoring columns not defined as properties of the data model
                oModel = Activator.CreateInstance(Of T)()
                ' Values are taken by header position. In a row shorter than the header, mapped
                ' columns past its end keep their default values; extra trailing values are ignored.
                For iCol As Integer = 0 To lstModelProperties.Count - 1
                    piProperty = lstModelProperties(iCol)
                    If piProperty Is Nothing OrElse iCol >= lstValues.Count Then Continue For
                    ' Conversion errors propagate and abort the whole parse; no partial list is
                    ' returned.
                    piProperty.SetValue(oModel, ParseValue(piProperty.PropertyType, lstValues(iCol)))
                Next
                lstModels.Add(oModel)
            End If

            strLine = trReader.ReadLine()
        Loop

        Return lstModels
    End Function

    ''' <summary>Parses a CSV line into a list of string values, adjusting for escape characters, double quotes, etc.</summary>
    Private Shared Function ParseCsvLine(strLine As String) As List(Of String)
        ' A doubled quote toggles bInString twice, so it stays inside the field. Example:
        ' "a,""b""",c gives the values a,"b" and c. A quoted value keeps its inner spaces; a field
        ' with text outside its quotes, such as a leading space, fails the quote check and is only
        ' trimmed, quotes kept.
        Dim strCol As String = "", lstCols As New List(Of String), bInString As Boolean
        Dim cCurr As Char

        For Each cCurr In strLine.ToCharArray()
            ' Every comma outside quotes ends a field, so a,b, gives three values, the last one
            ' empty.
            If (cCurr = "," And Not bInString) Then
                'New column if the comma is NOT in a quoted string; trim whitespace etc. as needed
                If strCol.StartsWith("""") And strCol.EndsWith("""") And strCol.Length >= 2 Then
                    'If the string starts and ends with a double quote AND has at least
                    'two characters (for both quotes), assume this is a quoted string;
                    'remove quotes and turn escaped quotes ("""" -> ") into single
                    'quotes
                    strCol = strCol.Substring(1, strCol.Length - 2)
                    strCol = strCol.Replace("""""", """")
                Else
                    'Unquoted string; just trim
                    strCol = strCol.Trim()
                End If

                'Add the column to the output list
                lstCols.Add(strCol)
                strCol = ""
            ElseIf cCurr = """"c Then
                'We've found a quote; toggle our "in-quote-string" flag and add the quote char to the current column.
                bInString = Not bInString
                strCol &= cCurr
            Else
                strCol &= cCurr
            End If
        Next

        'For the last column, quote cleanup has to be the same as done for columns with a comma in-line
        If strCol.StartsWith("""") And strCol.EndsWith("""") And strCol.Length >= 2 Then
            'If the string starts and ends with a double quote AND has at least
            'two characters (for both quotes), assume this is a quoted string;
            'remove quotes and turn escaped quotes ("""" -> ") into single
            'quotes
            strCol = strCol.Substring(1, strCol.Length - 2)
            strCol = strCol.Replace("""""", """")
        Else
            'Unquoted string; just trim
            strCol = strCol.Trim()
        End If

        'Add the column to the collection
        lstCols.Add(strCol)
        Return lstCols
    End Function

    ''' <summary>
    ''' Number and date parsing uses the current culture. For non-nullable numbers and dates an
    ''' empty value throws FormatException; the nullable forms return Nothing for it.
    ''' </summary>
    Private Shared Function ParseValue(tType As Type, strValue As String) As Object
        If tType Is GetType(String) Then
            Return strValue
        ElseIf tType Is GetType(Integer) Then
            Return Integer.Parse(strValue)
        ElseIf tType Is GetType(Long) Then
            Return Long.Parse(strValue)
        ElseIf tType Is GetType(Decimal) Then
            Return Decimal.Parse(strValue)
        ElseIf tType Is GetType(Single) Then
            Return Single.Parse(strValue)
        ElseIf tType Is GetType(Double) Then
            Return Double.Parse(strValue)
        ElseIf tType Is GetType(Date) Then
            Return Date.Parse(strValue)
        ElseIf tType Is GetType(Boolean) Then
            ' t, true, yes, y or 1 in any case is True; anything else, empty included, is False.
            Return {"t", "true", "yes", "y", "1"}.Contains(strValue.ToLower())
        ElseIf tType Is GetType(Integer?) Then
            Return If(Not String.IsNullOrEmpty(strValue), New Integer?(Integer.Parse(strValue)), New Integer?())
        ElseIf tType Is GetType(Long?) Then
            Return If(Not String.IsNullOrEmpty(strValue), New Long?(Long.Parse(strValue)), New Long?())
        ElseIf tType Is GetType(Decimal?) Then
            Return If(Not String.IsNullOrEmpty(strValue), New Decimal?(Decimal.Parse(strValue)), New Decimal?())
        ElseIf tType Is GetType(Single?) Then
            Return If(Not String.IsNullOrEmpty(strValue), New Single?(Single.Parse(strValue)), New Single?())
        ElseIf tType Is GetType(Double?) Then
            Return If(Not String.IsNullOrEmpty(strValue), New Double?(Double.Parse(strValue)), New Double?())
        ElseIf tType Is GetType(Date?) Then
            Return If(Not String.IsNullOrEmpty(strValue), New Date?(Date.Parse(strValue)), New Date?())
        ElseIf tType Is GetType(Boolean?) Then
            ' Empty gives Nothing; otherwise t, true, yes, y or 1 in any case is True.
            Return If(Not String.IsNullOrEmpty(strValue), New Boolean?({"t", "true", "yes", "y", "1"}.Contains(strValue.ToLower())), New Boolean?())
        Else
            ' Enums, Char, Byte, Short, Guid and every other type not listed above end up here.
            Throw New Exception(String.Format("Unsupported data type ""{0}"" encountered when parsing CSV into a data model", tType.Name))
        End If
    End Function
End Class
