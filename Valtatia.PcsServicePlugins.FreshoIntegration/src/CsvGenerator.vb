Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization

''' <summary>Serializes a list of objects of the chained type into a CSV file based on the column
''' format of the chained object type</summary>
Public Class CsvGenerator(Of T As {Class, New})
    Public Sub New()

    End Sub
    Private _TrueValue As String = "True"
    Public Property TrueValue() As String
        Get
            Return _TrueValue
        End Get
        Set(value As String)
            _TrueValue = value
        End Set
    End Property
    Private _FalseValue As String = "False"
    Public Property FalseValue() As String
        Get
            Return _FalseValue
        End Get
        Set(value As String)
            _FalseValue = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to Date.ToString; the default "O" gives the ISO 8601 round-trip form.
    ''' </summary>
    Private _DateFormat As String = "O"
    Public Property DateFormat() As String
        Get
            Return _DateFormat
        End Get
        Set(value As String)
            _DateFormat = value
        End Set
    End Property
    ''' <summary>
    ''' Written for any property that holds Nothing.
    ''' </summary>
    Private _NullValue As String = String.Empty
    Public Property NullValue() As String
        Get
            Return _NullValue
        End Get
        Set(value As String)
            _NullValue = value
        End Set
    End Property
    Private _FirstRowAsHeader As Boolean = True
    Public Property FirstRowAsHeader() As Boolean
        Get
            Return _FirstRowAsHeader
        End Get
        Set(value As Boolean)
            _FirstRowAsHeader = value
        End Set
    End Property
    Private _DataSource As List(Of T)
    Public Property DataSource() As List(Of T)
        Get
            Return _DataSource
        End Get
        Set(value As List(Of T))
            _DataSource = value
        End Set
    End Property
    ''' <summary>
    ''' Cells reach EscapeCsvEntry already converted to strings, so when True every cell is quoted,
    ''' header names, numbers and NullValue included.
    ''' </summary>
    Private _QuoteAllStrings As Boolean = False
    Public Property QuoteAllStrings() As Boolean
        Get
            Return _QuoteAllStrings
        End Get
        Set(value As Boolean)
            _QuoteAllStrings = value
        End Set
    End Property
    ''' <summary>
    ''' Keyed by property name, not by CsvColumnNameAttribute name; matching follows the
    ''' dictionary's own comparer.
    ''' </summary>
    Private _ColumnNameOverrides As Dictionary(Of String, String) = Nothing
    Public Property ColumnNameOverrides() As Dictionary(Of String, String)
        Get
            Return _ColumnNameOverrides
        End Get
        Set(value As Dictionary(Of String, String))
            _ColumnNameOverrides = value
        End Set
    End Property

    ''' <summary>
    ''' DataSource must be set first; For Each over Nothing throws. An empty list marks every
    ''' IgnoreIfAllNulls column as unused, so those are dropped from the header, and no data rows
    ''' follow.
    ''' </summary>
    Public Function Serialize() As String
        Dim lstEntries As New List(Of Object)

        'Figure out properties to output
        Dim arrProps As PropertyInfo() = GetModelColumnProps().ToArray()
        Dim arrCols As String() = GetModelColumnNames(arrProps, ColumnNameOverrides).ToArray()
        Dim arrIgnoreIfAllNulls As Boolean() = GetModelIgnoreIfAllNulls(arrProps).ToArray()
        Dim arrColumnsInUse As Boolean() = GetColumnInUseFlags(DataSource, arrProps)
        Using trWriter As New StringWriter

            'Write the header row
            If FirstRowAsHeader Then
                ' The header and row loops use the same skip test, which keeps every row aligned
                ' with the header.
                For iCol As Integer = 0 To arrCols.Length - 1
                    If arrIgnoreIfAllNulls(iCol) AndAlso Not arrColumnsInUse(iCol) Then
                        'Skip the column if all values are null
                        Continue For
                    Else
                        lstEntries.Add(arrCols(iCol))
                    End If
                Next
                WriteCsvLine(trWriter, lstEntries)
            End If

            For Each oRecord As T In DataSource
                'Start a new line
                lstEntries.Clear()

                'Iterate through each property unless it is (1) ignored if all nulls and (2)
                'does not contain any value to be serialized
                For iCol As Integer = 0 To arrProps.Length - 1
                    If arrIgnoreIfAllNulls(iCol) AndAlso Not arrColumnsInUse(iCol) Then Continue For

                    'Append value as delimited with commas and escaped as needed
                    Dim pi As PropertyInfo = arrProps(iCol)
                    ' A getter that throws, or a type SerializeValue does not support, gives an
                    ' empty cell rather than NullValue, and the rest of the row is still written.
                    Try
                        Dim oValue As Object = pi.GetValue(oRecord)
                        lstEntries.Add(SerializeValue(oValue))
                    Catch
                        lstEntries.Add(String.Empty)
                    End Try
                Next


                WriteCsvLine(trWriter, lstEntries)
            Next

            Return trWriter.ToString
        End Using
    End Function

    Private Shared Function GetModelColumnProps() As List(Of PropertyInfo)
        Dim lstProps As New List(Of PropertyInfo)

        'Get the properties to be parsed from the model that can be populated from CSV. Private or ignored properties cannot be populated.
        Dim arrProps As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
        For Each pi As PropertyInfo In arrProps
            If pi.GetCustomAttribute(Of CsvIgnoreAttribute)() Is Nothing Then
                lstProps.Add(pi)
            End If
        Next

        Return lstProps
    End Function

    Private Shared Function GetModelColumnNames(props As PropertyInfo()) As List(Of String)
        Dim lstColumns As New List(Of String)

        For Each pi As PropertyInfo In props
            Dim oColNameAttr As CsvColumnNameAttribute = pi.GetCustomAttribute(Of CsvColumnNameAttribute)()
            If oColNameAttr IsNot Nothing AndAlso Not String.IsNullOrEmpty(oColNameAttr.Name) Then
                lstColumns.Add(oColNameAttr.Name)
            Else
                lstColumns.Add(pi.Name)
            End If
        Next

        Return lstColumns
    End Function

    ''' <summary>
    ''' Name priority: a non-blank override for the property name, trimmed; then a non-empty
    ''' CsvColumnNameAttribute name; then the property name.
    ''' </summary>
    Private Shared Function GetModelColumnNames(props As PropertyInfo(), dicOverrides As Dictionary(Of String, String)) As List(Of String)
        Dim lstColumns As New List(Of String)
        Dim strOverride As String = Nothing

        For Each pi As PropertyInfo In props
            'Non-null dictionary AND name is included?
            If Not dicOverrides Is Nothing AndAlso dicOverrides.TryGetValue(pi.Name, strOverride) AndAlso Not String.IsNullOrWhiteSpace(strOverride) Then
                lstColumns.Add(strOverride.Trim)
                Continue For
            End If

            'Check for attributes and default
            Dim oColNameAttr As CsvColumnNameAttribute = pi.GetCustomAttribute(Of CsvColumnNameAttribute)()
            If oColNameAttr IsNot Nothing AndAlso Not String.IsNullOrEmpty(oColNameAttr.Name) Then
                lstColumns.Add(oColNameAttr.Name)
            Else
                lstColumns.Add(pi.Name)
            End If
        Next

        Return lstColumns
    End Function

    Private Shared Function GetModelIgnoreIfAllNulls(props As PropertyInfo()) As List(Of Boolean)
        Dim lstIgnoreIfAllNulls As New List(Of Boolean)
        For Each pi As PropertyInfo In props
            Dim oIgnoreIfAllNullsAttr As CsvIgnoreIfAllNullsAttribute = pi.GetCustomAttribute(Of CsvIgnoreIfAllNullsAttribute)()
            lstIgnoreIfAllNulls.Add(oIgnoreIfAllNullsAttr IsNot Nothing)
        Next

        Return lstIgnoreIfAllNulls
    End Function

    ''' <summary>
    ''' A column counts as in use once any record has a non-Nothing value. Non-nullable value types
    ''' always box to a value, so they are in use whenever there is a record. Getter exceptions here
    ''' are not caught.
    ''' </summary>
    Private Shared Function GetColumnInUseFlags(records As List(Of T), props As PropertyInfo()) As Boolean()
        Dim arrColsInUse(0 To props.Count - 1) As Boolean, iColsInUse As Integer

        For Each oRecord As T In records
            For iCol As Integer = 0 To props.Length - 1
                If props(iCol).GetValue(oRecord) IsNot Nothing Then
                    'Flag the column so it won't be reported as all-null if actually in use
                    If Not arrColsInUse(iCol) Then
                        arrColsInUse(iCol) = True

                        'Escape the loop when all columns are confirmed as in-use
                        iColsInUse += 1
                        ' This Exit For leaves only the property loop; the check below ends the
                        ' record loop too.
                        If iColsInUse >= props.Length Then Exit For
                    End If
                End If
            Next

            'All columns should now be flagged, so we can escape the loop
            If iColsInUse >= props.Length Then Exit For
        Next

        Return arrColsInUse
    End Function

    ''' <summary>
    ''' WriteLine ends each row with Environment.NewLine.
    ''' </summary>
    Private Sub WriteCsvLine(ByRef writer As TextWriter, entries As List(Of Object))
        Dim strLine As String = String.Join(",", entries.Select(Function(x)
                                                                    'Escape each entry (quote those with a comma, quote, or newline)
                                                                    Return EscapeCsvEntry(x)
                                                                End Function))
        writer.WriteLine(strLine)
    End Sub

    Private Function EscapeCsvEntry(value As Object) As String
        If value Is Nothing Then
            Return NullValue
        ElseIf TypeOf value Is String AndAlso QuoteAllStrings Then
            'Hard quote - turn any quotes derived from the value into double quotes and surround with quotes
            Return String.Format("""{0}""", DirectCast(value, String).Replace("""", """"""))
        Else
            Dim strSerialized As String = SerializeValue(value)

            'Prevent dates represented as numbers in CSVs from being automatically converted to number format
            'by Excel (or similar). This results in a NUMBER being sent in a STRING column, but it guarantees
            'that the data is correctly used in strings. When the records are being reimported, the leading
            'and end single-quotes are removed.
            If strSerialized.EndsWith("'") Then strSerialized = String.Format("'{0}'", strSerialized)

            ' Example: say "hi", ok is written as "say ""hi"", ok".
            If strSerialized.Contains("""") OrElse strSerialized.Contains(vbCr) OrElse strSerialized.Contains(vbLf) OrElse strSerialized.Contains(",") Then
                'Surround with quotes and turn any quote chars within into double quote chars
                Return String.Format("""{0}""", strSerialized.Replace("""", """"""))
            Else
                'No quotes needed
                Return strSerialized
            End If
        End If
    End Function

    Private Function SerializeValue(value As Object) As String
        If value Is Nothing Then
            Return NullValue
        End If

        Dim tType As Type = value.GetType()
        tType = If(Nullable.GetUnderlyingType(tType), tType)
        Select Case tType
            Case GetType(String)
                Return DirectCast(value, String)
            ' ToString uses the current culture, so with a comma decimal separator 1.5 becomes 1,5
            ' and EscapeCsvEntry then quotes it.
            Case GetType(Byte), GetType(Short), GetType(UShort), GetType(Integer), GetType(UInteger), GetType(Long), GetType(ULong), GetType(Decimal), GetType(Single), GetType(Double)
                Return value.ToString
            Case GetType(Date)
                Return DirectCast(value, Date).ToString(DateFormat)
            Case GetType(Boolean)
                Return If(CBool(value), TrueValue, FalseValue)
            Case Else
                ' Char, Guid, enums and other unlisted types throw; Serialize catches this and
                ' writes an empty cell.
                Throw New Exception(String.Format("Unsupported data type ""{0}"" encountered when serializing CSV", tType.Name))
        End Select
    End Function

End Class
