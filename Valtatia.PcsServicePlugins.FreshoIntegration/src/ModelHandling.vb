Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System.Text

Friend Class ModelHandling
  Private Shared ReadOnly dicItemSerializers As New System.Collections.Concurrent.ConcurrentDictionary(Of Tuple(Of Type, String), XmlSerializer)

#Region "File Reading"
  ''' <summary>
  ''' Load a Xml file in XElement format.
  ''' </summary>
  ''' <param name="strFile"></param>
  ''' <returns></returns>
  Public Shared Function LoadXml(ByVal strFile As String) As XElement
    'Load Xml file.
    Dim xdDoc As New XDocument
    ' FileMode.Open throws if the file is missing. FileShare.Read lets other processes read the
    ' file while it is open here, but not write to it.
    Using fsStr As New System.IO.FileStream(strFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
      xdDoc = XDocument.Load(fsStr)
    End Using
    ' Only the root element is returned, so the declaration and any comments outside the root are
    ' dropped.
    Return xdDoc.Root
  End Function
#End Region

#Region "Xml Deserializing"
  ''' <summary>
  ''' Deserialize a Xml String provided by the caller.
  ''' </summary>
  ''' <typeparam name="T">The type that is represented by the provided Xml String.</typeparam>
  ''' <param name="strXml"></param>
  ''' <returns></returns>
  Public Shared Function DeserializeXmlString(Of T As {Class, New})(ByVal strXml As String) As T
    'The provided string will be the typed Object (if valid).
    Dim tResult As T
    'Use .NET object to deserialize to object.
    Using srdXml As New IO.StringReader(strXml)
      Dim xmlSerializer As New XmlSerializer(GetType(T))
      ' If the XML is malformed or its root does not match T, Deserialize throws rather than
      ' returning Nothing.
      tResult = TryCast(xmlSerializer.Deserialize(srdXml), T)
    End Using
    Return tResult
  End Function
#End Region

#Region "Xml Serializing"
  ''' <summary>
  ''' Serializes any object into a Xml string.
  ''' </summary>
  ''' <typeparam name="T"></typeparam>
  ''' <param name="objModel">Object (model) to serialize.</param>
  ''' <returns>Serialized object in a string format.</returns>
  Public Shared Function SerializeXml(Of T As Class)(ByVal objModel As T) As String
    'Serialize object to Xml string
    Dim strXml As String
    Dim xsSerializer As New XmlSerializer(GetType(T))
    ' A plain StringWriter reports UTF-16, and XmlWriter takes the declared encoding from the
    ' TextWriter and ignores the Encoding setting, so this writer makes the declaration say utf-8.
    Using UTF8StringWriter As New UTF8StringWriter
      Using xwrWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(UTF8StringWriter,
        New System.Xml.XmlWriterSettings With {.Encoding = System.Text.Encoding.UTF8})
        xsSerializer.Serialize(xwrWriter, objModel)
      End Using
      ' Read only after the inner Using has closed the XmlWriter, because that flushes the last of
      ' the output.
      strXml = UTF8StringWriter.ToString
    End Using
    Return strXml
  End Function

  ''' <summary>
  ''' Serializes a list of the provided models to Xml format.
  ''' </summary>
  ''' <typeparam name="T">The specific model type.</typeparam>
  ''' <param name="lstModels">List of Models to serialize.</param>
  ''' <param name="strRootElement">Node Name for the parent Serialized node.</param>
  ''' <param name="strItemElement">Node Name for each Model node within the parent Serialized node.</param>
  ''' <returns>String of Xml values.</returns>
  Public Shared Function SerializeXmlList(Of T As Class)(ByVal lstModels As List(Of T), ByVal strRootElement As String,
                                                         Optional ByVal strItemElement As String = Nothing) As String
    Dim strXml As New Text.StringBuilder
    'Define base element
    Dim xeBase As New XElement(strRootElement)
    'Serialize by item Element name.
    Dim xsSerializer As XmlSerializer
    'Serialization container for base element and children.
    Dim xdDoc As XDocument
    'Create the serializer, with the item element name as root if provided.
    If Not String.IsNullOrEmpty(strItemElement) Then
      ' Without a name, each item element takes T's default root name.
      xsSerializer = dicItemSerializers.GetOrAdd(Tuple.Create(GetType(T), strItemElement),
                                                 Function(k) New XmlSerializer(k.Item1, New XmlRootAttribute(k.Item2)))
    Else
      xsSerializer = New XmlSerializer(GetType(T))
    End If
    'Looping method to populate the xeBase model.
    For Each mdlItem In lstModels
      'Serialize each model into its own document.
      xdDoc = New XDocument
      ' The writer must be disposed before xdDoc.Root is read, or the document is still empty.
      Using xwrWriter As System.Xml.XmlWriter = xdDoc.CreateWriter
        xsSerializer.Serialize(xwrWriter, mdlItem)
      End Using
      'Append this model (Xml fragment) to the xeBase.
      xeBase.Add(xdDoc.Root)
    Next
    Dim strReturn As String
    'Save the base container and children to a Xml string
    Using mstResult As New IO.MemoryStream()
      Using srWriter As New IO.StreamWriter(mstResult, New Text.UTF8Encoding(False))
        'Set up params to properly store the Xml string.
        xdDoc = New XDocument(xeBase)
        ' A new XDocument never has a declaration, so this always adds one.
        If xdDoc.Declaration Is Nothing Then xdDoc.Declaration = New XDeclaration("1.0", "UTF-8", Nothing)
        xdDoc.Declaration.Encoding = "UTF-8"
        xdDoc.Save(srWriter)
      End Using
      ' ToArray still works after the StreamWriter has closed the stream, and closing it first
      ' makes sure every byte is flushed.
      strReturn = Text.Encoding.UTF8.GetString(mstResult.ToArray)
    End Using
    Return strReturn
  End Function
#End Region

#Region "Overriding"
  ''' <summary>
  ''' Reflectional method that finds the model's writable properties.
  ''' A property is only set when the dictionary holds the key
  ''' (prefix + property name); otherwise it is skipped.
  ''' 
  ''' The property is set from the Dictionary value with that key.
  ''' </summary>
  ''' <param name="strParamPrefix"></param>
  ''' <param name="objModel"></param>
  ''' <param name="dicParams"></param>
  Public Shared Sub ApplyOverrides(ByVal strParamPrefix As String, ByVal objModel As Object,
                                   ByVal dicParams As Dictionary(Of String, String))
    ' Only public instance properties with a setter are considered, inherited ones included.
    ' Example: prefix "Price." with key "Price.PriceEx" sets PriceEx, and other keys are ignored.
    For Each piProp In objModel.GetType.GetProperties(
      Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or
      Reflection.BindingFlags.GetProperty).Where(Function(pi) pi.CanWrite)
      'Set Properties
      If dicParams.ContainsKey(strParamPrefix & piProp.Name) Then
        SetProperty(objModel, piProp, dicParams(strParamPrefix & piProp.Name))
      End If
    Next
  End Sub

  Private Shared Sub SetProperty(ByVal objModel As Object, ByVal piProp As System.Reflection.PropertyInfo,
                                 ByVal strValue As String)
    ' There is no Try here, so one failing value stops the loop and leaves the properties set
    ' before it changed.
    Dim objValue = ValueSerialization.ParseValue(piProp.PropertyType, strValue)
    piProp.SetValue(objModel, objValue)
  End Sub
#End Region

#Region "Deserializing XElements"
  ''' <summary>
  ''' Loads the model dynamically with data from the XElement provided.
  ''' </summary>
  ''' <typeparam name="T"></typeparam>
  ''' <param name="xeSource"></param>
  ''' <returns></returns>
  Public Shared Function LoadModelGeneric(Of T As New)(ByVal xeSource As XElement) As T
    'Make a T Model
    Dim mdlResult As New T
    PopulateModel(mdlResult, xeSource)
    Return mdlResult
  End Function

  Private Shared Sub PopulateModel(ByVal objModel As Object, ByVal xeSource As XElement)
    Dim tType As Type = objModel.GetType
    ' Only direct child elements are mapped, and attributes are ignored. If an element name
    ' repeats, the last one wins.
    For Each xeElement In xeSource.Elements()
      ' The match ignores case, so <priceex> sets PriceEx. Two properties that differ only by case
      ' make GetProperty throw outside the Try.
      Dim piProperty = tType.GetProperty(xeElement.Name.LocalName,
                                         Reflection.BindingFlags.Public Or
                                         Reflection.BindingFlags.Instance Or
                                         Reflection.BindingFlags.IgnoreCase)
      If piProperty IsNot Nothing Then
        ' Any failure for one element is only logged, and that property keeps its default value.
        ' The remaining elements are still processed.
        Try
          'Set Properties
          If piProperty.PropertyType Is GetType(String) Then
            piProperty.SetValue(objModel, xeElement.Value)
          ElseIf piProperty.PropertyType Is GetType(Integer) Then
            ' An empty element throws here and is logged. Use Integer? when a value may be
            ' missing.
            piProperty.SetValue(objModel, ParseInteger(xeElement.Value))
          ElseIf piProperty.PropertyType Is GetType(Integer?) Then
            piProperty.SetValue(objModel, ParseIntegerNull(xeElement.Value))
          ElseIf piProperty.PropertyType Is GetType(Decimal) Then
            piProperty.SetValue(objModel, ParseDecimal(xeElement.Value))
          ElseIf piProperty.PropertyType Is GetType(Decimal?) Then
            piProperty.SetValue(objModel, ParseDecimalNull(xeElement.Value))
          ElseIf piProperty.PropertyType Is GetType(Boolean) Then
            piProperty.SetValue(objModel, ParseBoolean(xeElement.Value))
          ElseIf piProperty.PropertyType Is GetType(Boolean?) Then
            piProperty.SetValue(objModel, ParseBooleanNull(xeElement.Value))
          ElseIf piProperty.PropertyType Is GetType(Date) Then
            piProperty.SetValue(objModel, ParseDate(xeElement.Value))
          ElseIf piProperty.PropertyType Is GetType(Date?) Then
            piProperty.SetValue(objModel, ParseDateNull(xeElement.Value))
          ElseIf piProperty.PropertyType Is GetType(TimeSpan) Then
            piProperty.SetValue(objModel, ParseTimeSpan(xeElement.Value))
          ElseIf piProperty.PropertyType Is GetType(TimeSpan?) Then
            piProperty.SetValue(objModel, ParseTimeSpanNull(xeElement.Value))
          ElseIf piProperty.PropertyType.IsGenericType AndAlso piProperty.PropertyType.GetGenericTypeDefinition Is GetType(List(Of)) _
            Then
            'List properties are skipped.
          Else
            ' This is caught by the Catch below, so an unhandled type only logs a warning.
            Throw New ApplicationException(
              $"Data type ""{piProperty.PropertyType}"" is not handled by the XML deserializer.")
          End If
        Catch ex As Exception
          Console.Error.WriteLine($"Warning: Property ""{piProperty.Name}"" failed to deserialize: {ex.Message}")
        End Try
      Else
        Console.Error.WriteLine($"Warning: Property ""{xeElement.Name.LocalName}"" not found on type ""{tType.Name}""")
      End If
    Next
  End Sub

  Private Shared Function ParseDate(ByVal strValue As String) As Date
    ' Parsing uses the current culture, so the same text can give different dates on different
    ' machines.
    Return Date.Parse(strValue)
  End Function

  Private Shared Function ParseDateNull(ByVal strValue As String) As Date?
    ' Both "-" and an empty element mean no value.
    If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then Return Nothing
    Return Date.Parse(strValue)
  End Function

  Private Shared Function ParseInteger(ByVal strValue As String) As Integer
    Return Integer.Parse(strValue)
  End Function

  Private Shared Function ParseIntegerNull(ByVal strValue As String) As Integer?
    If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then Return Nothing
    Return Integer.Parse(strValue)
  End Function

  Private Shared Function ParseDecimal(ByVal strValue As String) As Decimal
    ' Parsing uses the current culture, so "1,5" and "1.5" can read differently.
    Return Decimal.Parse(strValue)
  End Function

  Private Shared Function ParseDecimalNull(ByVal strValue As String) As Decimal?
    If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then Return Nothing
    Return Decimal.Parse(strValue)
  End Function

  Private Shared Function ParseBoolean(ByVal strValue As String) As Boolean
    ' Input is not trimmed, so " yes" and empty text throw.
    strValue = strValue.ToLower()
    If strValue = "1" OrElse strValue = "y" OrElse strValue = "yes" OrElse
      strValue = "true" OrElse strValue = "t" Then '1 | y | yes | true | t
      Return True
    ElseIf strValue = "0" OrElse strValue = "n" OrElse strValue = "no" OrElse
      strValue = "false" OrElse strValue = "f" Then  '0 | n | no | false | f
      Return False
    Else
      Throw New ApplicationException($"Unable to parse boolean value ""{strValue}"".")
    End If
  End Function

  Private Shared Function ParseBooleanNull(ByVal strValue As String) As Boolean?
    strValue = strValue.ToLower()
    If strValue = "1" OrElse strValue = "y" OrElse strValue = "yes" OrElse
      strValue = "true" OrElse strValue = "t" Then '1 | y | yes | true | t
      Return True
    ElseIf strValue = "0" OrElse strValue = "n" OrElse strValue = "no" OrElse
      strValue = "false" OrElse strValue = "f" Then  '0 | n | no | false | f
      Return False
    Else
      ' Unlike ParseBoolean, unknown text, empty text and "-" all give Nothing without an error.
      Return Nothing
    End If
  End Function

  Private Shared Function ParseTimeSpan(ByVal strValue As String) As TimeSpan
    ' "01:30" gives 1 hour 30 minutes, but "2" gives 2 days.
    Return TimeSpan.Parse(strValue)
  End Function

  Private Shared Function ParseTimeSpanNull(ByVal strValue As String) As TimeSpan?
    If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then Return Nothing
    Return TimeSpan.Parse(strValue)
  End Function
#End Region

  ''' <summary>
  ''' A string writer that UTF-8 encodes the string (decimal problems occurred otherwise).
  ''' </summary>
  Private Class UTF8StringWriter
    Inherits System.IO.StringWriter
    Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
      Get
        Return Text.Encoding.UTF8
      End Get
    End Property
  End Class

End Class
