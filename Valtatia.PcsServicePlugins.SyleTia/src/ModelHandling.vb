' Reads XML files and moves values between plain objects and XML by reflecting over public
' instance properties. LoadXml and DeserializeXml each open a file read-only with shared read
' access. LoadModelGeneric builds a model from the child elements of an XElement, and
' ModelToXElement writes one child element per writable property. ApplyOverrides overwrites
' properties from a string dictionary whose keys are a prefix plus the property name. Both the
' load path and the override path turn text into values through Serialization.ParseValue, using
' the property's declared type.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Xml.Serialization
Imports System.Reflection
Imports System.IO

Friend Class ModelHandling

    ''' <summary>
    ''' Returns only the root element, so the XML declaration and any top-level comments or
    ''' processing instructions are dropped. A missing file or malformed XML throws from FileStream
    ''' or XDocument.Load.
    ''' </summary>
    Public Shared Function LoadXml(ByVal strFile As String) As XElement

        Dim xRet As New XDocument

        'Open file.
        Using fs As New FileStream( _
                strFile, _
                FileMode.Open, _
                FileAccess.Read, _
                FileShare.Read)
            xRet = XDocument.Load(fs)
        End Using

        Return xRet.Root

    End Function

    Public Shared Function DeserializeXml(Of T As {Class, New})(ByVal strFile As String) As T

        'Open file.
        Using fs As New FileStream( _
                strFile, _
                FileMode.Open, _
                FileAccess.Read, _
                FileShare.Read)
            Dim xs As New XmlSerializer(GetType(T))
            ' TryCast yields Nothing instead of throwing when the deserialized object is not a T.
            ' The result is assigned inside Using, so the stream is closed before the function
            ' returns.
            DeserializeXml = TryCast(xs.Deserialize(fs), T)
        End Using

    End Function

    ''' <summary>
    ''' Returns True when at least one property changed and False otherwise, because an unassigned
    ''' Boolean function result defaults to False. Example: with prefix "p." and a key "p.Count",
    ''' Count is parsed from that value and set only if it differs. An override that matches the
    ''' current value leaves both the model and the result untouched.
    ''' </summary>
    Public Shared Function ApplyOverrides(ByVal strParamPrefix As String, _
                                          ByVal objModel As Object, _
                                          ByVal dicParams As Dictionary(Of String, String)) As Boolean

        Dim objNew, objOld As Object
        For Each pi As PropertyInfo In objModel.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty).Where(Function(p) p.CanWrite)
            If dicParams.ContainsKey(strParamPrefix & pi.Name) Then
                objNew = Serialization.ParseValue(pi.PropertyType, dicParams(strParamPrefix & pi.Name))
                objOld = pi.GetValue(objModel)
                ' A property is written when the old and new values differ in nullness, in runtime
                ' type, or by Object.Equals.
                If (Not CompareTypes(objOld, objNew)) OrElse (Not Object.Equals(objOld, objNew)) Then
                    pi.SetValue(objModel, objNew)
                    ApplyOverrides = True
                End If
            End If
        Next

    End Function

    Public Shared Function LoadModelGeneric(Of T As {New})(ByVal xeSource As XElement) As T

        LoadModelGeneric = New T
        PopulateModel(LoadModelGeneric, xeSource)

    End Function

    Public Shared Function ModelToXElement(ByVal model As Object, ByVal elementName As String) As XElement

        ' A Nothing model gives Nothing. A property whose value is Nothing becomes an empty
        ' element.
        If model IsNot Nothing Then
            Dim xeRet, xeField As XElement
            Dim objVal As Object
            xeRet = New XElement(elementName)
            For Each pi As PropertyInfo In model.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty).Where(Function(p) p.CanWrite)
                objVal = pi.GetValue(model)
                xeField = New XElement(pi.Name, objVal)
                xeRet.Add(xeField)
            Next
            Return xeRet
        Else
            Return Nothing
        End If

    End Function

    Private Shared Function CompareTypes(ByVal objLeft As Object, ByVal objRight As Object) As Boolean

        If objLeft Is Nothing AndAlso objRight Is Nothing Then
            Return True
        ElseIf objLeft Is Nothing AndAlso objRight IsNot Nothing Then
            Return False
        ElseIf objLeft IsNot Nothing AndAlso objRight Is Nothing Then
            Return False
        ElseIf objLeft.GetType IsNot objRight.GetType Then
            Return False
        Else
            Return True
        End If

    End Function
    Private Shared Sub PopulateModel(ByVal objModel As Object, _
                                     ByVal xeSource As XElement)

        Dim t As Type = objModel.GetType
        Dim pi As PropertyInfo
        For Each xeField As XElement In xeSource.Elements
            ' Element names are matched to properties case-insensitively, and elements with no
            ' matching property are ignored.
            pi = t.GetProperty(xeField.Name.LocalName, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public)
            If pi IsNot Nothing Then
                Try
                    ' List(Of ) properties are skipped. A failure on one property is written to
                    ' standard error and loading moves on to the next element, so the model can
                    ' end up only partly filled.
                    If pi.PropertyType.IsGenericType AndAlso pi.PropertyType.GetGenericTypeDefinition Is GetType(List(Of )) Then
                        Continue For
                    Else
                        pi.SetValue(objModel, Serialization.ParseValue(pi.PropertyType, xeField.Value))
                    End If
                Catch ex As Exception
                    Console.Error.WriteLine(String.Format( _
                                            "Warning: Property ""{0}"" failed to deserialize: {1}", _
                                            pi.Name, _
                                            ex.Message))
                End Try
            End If
        Next

    End Sub

End Class
