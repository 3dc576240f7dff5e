' Converts between CSV text and either DataTables or lists of model objects, in both directions.
' Model columns come from public instance properties: GetModelColumnProps drops those marked
' XmlIgnore, and GetModelColumnNames or GetTypePropertyNameDictionary map them to header names,
' preferring an XmlElement name. Writing goes through Compile, which builds each row as a list of
' strings and hands it to WriteCsvLine and EscapeCsvEntry. Reading pulls one logical record at a
' time with ReadCsvRecord, which keeps quoted line breaks inside the record, then splits it with
' ParseCsvLine. File and stream overloads only open a reader and delegate to the TextReader
' overloads.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml.Serialization

Public Class Csv

#Region "Compile Methods"

  ''' <summary>
  ''' Returns the public instance properties of T in reflection order, skipping any that carry
  ''' XmlIgnore; this order defines the column order for both Compile and ParseModel.
  ''' </summary>
  Private Shared Function GetModelColumnProps(Of T As Class)() As List(Of PropertyInfo)

    Dim lstModels As New List(Of PropertyInfo)()
    For Each prop As PropertyInfo In GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)

      Dim xmlIgnore As XmlIgnoreAttribute = prop.GetCustomAttribute(Of XmlIgnoreAttribute)()

      If xmlIgnore Is Nothing Then
        lstModels.Add(prop)
      End If
    Next

    Return lstModels

  End Function

  ''' <summary>
  ''' Produces one name per property, index-aligned with lstProperties, using a non-empty XmlElement
  ''' ElementName or else the property name; for example, a property Qty marked
  ''' XmlElement("Quantity") yields Quantity.
  ''' </summary>
  Private Shared Function GetModelColumnNames(Of T As Class)(lstProperties As List(Of PropertyInfo)) As List(Of String)
    Dim lstColumns As New List(Of String)()

    For Each prop As PropertyInfo In lstProperties
      Dim xmlElem As XmlElementAttribute = prop.GetCustomAttribute(Of XmlElementAttribute)()
      If xmlElem IsNot Nothing AndAlso Not String.IsNullOrEmpty(xmlElem.ElementName) Then
        lstColumns.Add(xmlElem.ElementName)
      Else
        lstColumns.Add(prop.Name)
      End If
    Next

    Return lstColumns

  End Function

  ''' <summary>
  ''' Compiles a given list into a CSV string and returns 
  ''' </summary>
  Public Shared Function Compile(Of T As Class)(blnIncludeHeaders As Boolean, lstDataRows As List(Of T)) As String

    Dim lstPropertyInfos = GetModelColumnProps(Of T)()
    Dim lstColumns As List(Of String) = GetModelColumnNames(Of T)(lstPropertyInfos)

    Using sw As New StringWriter()

      If blnIncludeHeaders Then

        WriteCsvLine(sw, lstColumns)

      End If

      ' lstColumns is reused as the row buffer once headers are written; clearing it per row keeps
      ' exactly one value per property on each line.
      For Each objData As T In lstDataRows

        lstColumns.Clear()

        For Each prop As PropertyInfo In lstPropertyInfos
          ' A getter or serializer that throws yields an empty cell instead of aborting the whole
          ' export; appending an empty string turns a Nothing result into "" so EscapeCsvEntry
          ' always receives a string.
          Try
            lstColumns.Add(Serialization.SerializeValue(prop.GetValue(objData)) & "")
          Catch
            lstColumns.Add("")
          End Try
        Next

        WriteCsvLine(sw, lstColumns)

      Next

      ' The result is taken from the writer before End Using disposes it.
      Compile = sw.ToString()

    End Using

  End Function

  ''' <summary>
  ''' Headers come from ColumnName and each cell is read by column index, so values line up with the
  ''' header order.
  ''' </summary>
  Public Shared Function Compile(blnIncludeHeaders As Boolean, dtTable As DataTable) As String

    Dim lstColumns As New List(Of String)()
    Dim i As Integer

    Using sw As New StringWriter()

      If blnIncludeHeaders Then
        For i = 0 To dtTable.Columns.Count - 1
          lstColumns.Add(dtTable.Columns(i).ColumnName)
        Next
        WriteCsvLine(sw, lstColumns)
      End If

      For Each drRow As DataRow In dtTable.Rows
        lstColumns.Clear()
        For i = 0 To dtTable.Columns.Count - 1
          lstColumns.Add(Serialization.SerializeValue(drRow(i)) & "")
        Next

        WriteCsvLine(sw, lstColumns)

      Next

      Compile = sw.ToString()

    End Using

  End Function

#End Region

#Region "Model Interfaces"

  ''' <summary>
  ''' The file, stream and string overloads only open a reader and delegate to the TextReader
  ''' overload; disposing the StreamReader in the Stream overload also closes the caller's stream.
  ''' </summary>
  Public Shared Function ParseModel(Of T As {New, Class})(strFileName As String) As List(Of T)

    Using sr As New StreamReader(strFileName)
      ParseModel = ParseModel(Of T)(sr)
    End Using

  End Function

  Public Shared Function ParseModel(Of T As {New, Class})(sStream As Stream) As List(Of T)

    Using sr As New StreamReader(sStream)
      ParseModel = ParseModel(Of T)(sr)
    End Using

  End Function

  Public Shared Function ParseModelString(Of T As {New, Class})(strCsvText As String) As List(Of T)

    Using sr As New StringReader(strCsvText)
      ParseModelString = ParseModel(Of T)(sr)
    End Using

  End Function

  Public Shared Function ParseModel(Of T As {New, Class})(trReader As TextReader) As List(Of T)
    Dim lstPropertyInfo As List(Of PropertyInfo) = GetModelColumnProps(Of T)()
    Dim lstColumns As List(Of String) = GetModelColumnNames(Of T)(lstPropertyInfo)

    ' Keys are lowercased so header matching ignores case; if two properties map to the same name,
    ' the later one overwrites the earlier.
    Dim dict As New Dictionary(Of String, PropertyInfo)
    For i = 0 To lstPropertyInfo.Count - 1
      If Not dict.ContainsKey(lstColumns(i).ToLower()) Then dict.Add(lstColumns(i).ToLower(), lstPropertyInfo(i)) Else dict(lstColumns(i).ToLower()) = lstPropertyInfo(i)
    Next

    Dim strHeadLine As String = ReadCsvRecord(trReader)
    ' Empty input yields an empty list rather than Nothing.
    If strHeadLine Is Nothing Then Return New List(Of T)
    Dim lstEntries As List(Of String) = ParseCsvLine(strHeadLine)
    ' This list is index-aligned with the header cells, and unknown or read-only columns get
    ' Nothing to keep their position; for the header Id,Extra with only Id known, it holds {Id
    ' property, Nothing}.
    Dim lstColumnInfos As New List(Of PropertyInfo)
    For Each strCell In lstEntries
      If dict.ContainsKey(strCell.ToLower()) AndAlso dict(strCell.ToLower()).CanWrite Then
        lstColumnInfos.Add(dict(strCell.ToLower()))
      Else
        lstColumnInfos.Add(Nothing)
      End If
    Next

    Dim ModelReturn As New List(Of T)

    strHeadLine = ReadCsvRecord(trReader)

    While Not strHeadLine Is Nothing

      ' Blank records, such as a trailing empty line, produce no object.
      If strHeadLine.Length > 0 Then

        lstEntries = ParseCsvLine(strHeadLine)

        Dim objNew As New T

        ' Iterates over header positions rather than row cells, and the null-conditional call
        ' skips columns that mapped to Nothing.
        For i = 0 To lstColumnInfos.Count - 1
          Dim prop As PropertyInfo = lstColumnInfos(i)
          prop?.SetValue(objNew, Serialization.ParseValue(prop.PropertyType, lstEntries(i)))
        Next

        ModelReturn.Add(objNew)

      End If

      strHeadLine = ReadCsvRecord(trReader)

    End While

    Return ModelReturn

  End Function

#End Region

#Region "DataTable Interfaces"

  ''' <summary>
  ''' Saves a datatable into a file in CSV format.
  ''' </summary>
  Public Shared Sub Save(strFileName As String, blnIncludeHeaders As Boolean, dtTable As DataTable)

    System.IO.File.WriteAllText(strFileName, Compile(blnIncludeHeaders, dtTable))

  End Sub

  Public Shared Function Load(strFileName As String, blnContainsHeaders As Boolean) As DataTable

    Using sr As New StreamReader(strFileName)
      Load = Load(sr, blnContainsHeaders)
    End Using

  End Function

  Public Shared Function Load(sStream As Stream, blnContainsHeaders As Boolean) As DataTable

    Using sr As New StreamReader(sStream)
      Load = Load(sr, blnContainsHeaders)
    End Using

  End Function

  Public Shared Function Load(trReader As TextReader, blnContainsHeaders As Boolean) As DataTable

    Dim dtOutDT As New DataTable("table")
    Dim lstColumns As List(Of String)
    Dim strHeadLine As String = ""

    ' With headers, the first record names the columns; without them, columns start empty and are
    ' created as rows need them.
    If blnContainsHeaders Then
      strHeadLine = ReadCsvRecord(trReader)
      If strHeadLine Is Nothing Then Return dtOutDT
      lstColumns = ParseCsvLine(strHeadLine)
      For Each strCell As String In lstColumns
        dtOutDT.Columns.Add(New DataColumn(strCell))
      Next
    Else
      lstColumns = New List(Of String)
    End If

    strHeadLine = ReadCsvRecord(trReader)

    While Not strHeadLine Is Nothing

      If strHeadLine.Length > 0 Then

        Dim lstEntries As List(Of String) = ParseCsvLine(strHeadLine)

        ' A row wider than the known columns adds generated names FieldN, with N the one-based
        ' position; with no headers, a first row of three cells creates Field1, Field2 and Field3.
        If lstEntries.Count > lstColumns.Count Then
          For i As Integer = lstColumns.Count To lstEntries.Count - 1
            lstColumns.Add("Field" & (i + 1))
            dtOutDT.Columns.Add(New DataColumn("Field" & (i + 1)))
          Next
        End If

        dtOutDT.Rows.Add(lstEntries.ToArray())

      End If

      strHeadLine = ReadCsvRecord(trReader)

    End While

    Return dtOutDT

  End Function

  Public Shared Function Load(Of T As {New, Class})(strFileName As String, blnContainsHeaders As Boolean) As List(Of T)
    Dim lstRecords As List(Of T)

    Using sr As New StreamReader(strFileName)
      lstRecords = Load(Of T)(sr, blnContainsHeaders)
    End Using
    Return lstRecords
  End Function

  Public Shared Function Load(Of T As {New, Class})(sStream As Stream, blnContainsHeaders As Boolean) As List(Of T)
    Dim lstRecords As List(Of T)

    Using sr As New StreamReader(sStream)
      lstRecords = Load(Of T)(sr, blnContainsHeaders)
    End Using
    Return lstRecords
  End Function

  ''' <summary>
  ''' Unlike ParseModel, this matches headers through GetTypePropertyNameDictionary, which does not
  ''' skip XmlIgnore, and converts text with Convert.ChangeType or Enum.Parse instead of
  ''' Serialization.ParseValue.
  ''' </summary>
  Public Shared Function Load(Of T As {New, Class})(trReader As TextReader, blnContainsHeaders As Boolean) As List(Of T)
    Dim dtPropTable As New Dictionary(Of String, PropertyInfo)
    Dim strHeadLine, strProperty As String
    Dim lstHeaders As List(Of String) = Nothing
    Dim lstValues As List(Of String)
    Dim propRecord As PropertyInfo = Nothing
    Dim objRecord As T
    Dim objValue As Object
    Dim lstRecords As New List(Of T)

    dtPropTable = GetTypePropertyNameDictionary(Of T)()

    ' The first record is read before the header check so that, without headers, it is treated as
    ' data.
    strHeadLine = ReadCsvRecord(trReader)

    If blnContainsHeaders Then
      If strHeadLine Is Nothing Then Return lstRecords
      lstHeaders = ParseCsvLine(strHeadLine)
      strHeadLine = ReadCsvRecord(trReader)
    Else
      lstHeaders = New List(Of String)
    End If

    While Not strHeadLine Is Nothing

      If strHeadLine.Length > 0 Then

        lstValues = ParseCsvLine(strHeadLine)

        ' Extra cells get FieldN names, so they set a property only if one is literally named that
        ' way, such as Field3.
        If lstValues.Count > lstHeaders.Count Then
          For i As Integer = lstHeaders.Count To lstValues.Count - 1
            lstHeaders.Add("Field" & (i + 1))
          Next
        End If

        objRecord = New T

        For ci As Integer = 0 To lstValues.Count - 1
          strProperty = lstHeaders(ci)
          objValue = lstValues(ci)

          If Not String.IsNullOrEmpty(strProperty) Then
            If dtPropTable.TryGetValue(strProperty.ToLower(), propRecord) Then
              ' Nullable properties convert to their underlying type, so "5" into an Integer?
              ' property becomes 5.
              Dim typTarget As Type = If(Nullable.GetUnderlyingType(propRecord.PropertyType), propRecord.PropertyType)
              ' Empty text becomes Nothing for every non-string target instead of going through
              ' conversion, while a string property keeps the empty string.
              If String.IsNullOrEmpty(CStr(objValue)) AndAlso typTarget IsNot GetType(String) Then
                objValue = Nothing
              ElseIf typTarget.IsEnum Then
                ' Enum names match case-insensitively, so "red" parses to a member named Red.
                objValue = [Enum].Parse(typTarget, CStr(objValue), True)
              Else
                objValue = Convert.ChangeType(objValue, typTarget)
              End If
              propRecord.SetValue(objRecord, objValue)
            End If
          End If
        Next

        lstRecords.Add(objRecord)
      End If

      strHeadLine = ReadCsvRecord(trReader)

    End While

    Load = lstRecords
  End Function

#End Region

#Region "CSV String Transform"

  ''' <summary>
  ''' Each entry is escaped, joined with commas and ended with the writer's newline.
  ''' </summary>
  Private Shared Sub WriteCsvLine(ByRef twWriter As TextWriter, lstEntries As List(Of String))
    Dim strHeadLine As String = String.Join(",", lstEntries.Select(Function(s) EscapeCsvEntry(s)))

    twWriter.WriteLine(strHeadLine)
  End Sub

  ''' <summary>
  ''' Escapes a CSV line entry to ensure data can be written without breaking the record layout. 
  ''' </summary>
  Private Shared Function EscapeCsvEntry(strData As String) As String
    ' Quotes are doubled only when the field is wrapped: say "hi" becomes "say ""hi""", a,b
    ' becomes "a,b", and plain text passes through unchanged.
    Dim blnWrapped As Boolean = False
    Dim strOutput As String = strData

    If strData.Contains("""") Or strData.Contains(vbCr) Or strData.Contains(vbLf) Then
      blnWrapped = True
      strOutput = strOutput.Replace("""", """""")
    End If

    If strData.Contains(",") Then
      blnWrapped = True
    End If

    If blnWrapped Then
      strOutput = """" & strOutput & """"
    End If

    Return strOutput
  End Function

  ''' <summary>
  ''' Parses an individual line of CSV data into a list of entries. 
  ''' </summary>
  Private Shared Function ParseCsvLine(strLine As String) As List(Of String)
    ' Splits on commas outside quotes, toggling quote state on every quote character, so a doubled
    ' quote inside a field toggles twice and leaves the state unchanged.
    Dim lstReturn As New List(Of String)
    Dim chFocus As Char
    Dim strHold As String = ""
    Dim blnInQuotes As Boolean

    For Each chFocus In strLine.ToCharArray()

      If CStr(chFocus) = "," And blnInQuotes = False Then

        ' A field fully wrapped in quotes is unwrapped and its doubled quotes collapsed, keeping
        ' inner spaces; any other field is trimmed. The cell "x,""y""" yields x,"y", while  z
        ' yields z.
        If strHold.StartsWith("""") And strHold.EndsWith("""") And strHold.Length >= 2 Then
          strHold = strHold.Substring(1, strHold.Length - 2)
          strHold = strHold.Replace("""""", """")
        Else
          strHold = strHold.Trim()
        End If

        lstReturn.Add(strHold)
        strHold = ""

      Else
        If chFocus = """"c Then blnInQuotes = Not blnInQuotes

        strHold &= chFocus
      End If

    Next

    ' The last field has no trailing comma, so it is finished here by the same rules; an empty
    ' line thus yields a single empty entry.
    If strHold.StartsWith("""") And strHold.EndsWith("""") And strHold.Length >= 2 Then
      strHold = strHold.Substring(1, strHold.Length - 2)
      strHold = strHold.Replace("""""", """")
    Else
      strHold = strHold.Trim()
    End If

    lstReturn.Add(strHold)

    Return lstReturn
  End Function

  ''' <summary>
  ''' Reads one logical record in which CR, LF or CRLF ends the record only outside quotes, so a
  ''' quoted field may span lines. It returns Nothing only at end of input, and an empty string for
  ''' a blank line, which lets callers tell the two apart.
  ''' </summary>
  Private Shared Function ReadCsvRecord(trReader As TextReader) As String
    Dim sbRecord As New StringBuilder()
    Dim blnInQuotes As Boolean = False
    Dim intChar As Integer = trReader.Read()

    If intChar = -1 Then Return Nothing

    While intChar <> -1
      Dim chFocus As Char = ChrW(intChar)
      If Not blnInQuotes AndAlso (chFocus = ControlChars.Cr OrElse chFocus = ControlChars.Lf) Then
        ' CRLF is consumed as a single terminator so it does not produce an extra empty record.
        If chFocus = ControlChars.Cr AndAlso trReader.Peek() = AscW(ControlChars.Lf) Then trReader.Read()
        Exit While
      End If
      If chFocus = """"c Then blnInQuotes = Not blnInQuotes
      sbRecord.Append(chFocus)
      intChar = trReader.Read()
    End While

    Return sbRecord.ToString()
  End Function

  ''' <summary>
  ''' Includes only writable properties, keyed in lowercase for case-insensitive lookup. Property
  ''' names are added first and XmlElement names second, so an element name equal to another
  ''' property's name takes that key.
  ''' </summary>
  Private Shared Function GetTypePropertyNameDictionary(Of T As Class)() As Dictionary(Of String, PropertyInfo)

    Dim dtTrans As New Dictionary(Of String, PropertyInfo)

    For Each pro As PropertyInfo In GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)
      If pro.CanWrite Then dtTrans(pro.Name.ToLower()) = pro
    Next

    For Each pro As PropertyInfo In GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)
      If pro.CanWrite Then
        Dim c As XmlElementAttribute = pro.GetCustomAttribute(Of XmlElementAttribute)()
        If c IsNot Nothing Then dtTrans(c.ElementName.ToLower()) = pro
      End If
    Next

    GetTypePropertyNameDictionary = dtTrans

  End Function

#End Region

End Class
