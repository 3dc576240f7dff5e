Option Strict On
Option Explicit On
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text.RegularExpressions

Public Class clsXML
    Public Shared Function GetSingleNodeInnerText(ByVal objXMLNode As Xml.XmlNode, ByVal strXPath As String) As String
        Dim strResult As String = ""
        Dim objNode As Xml.XmlNode = objXMLNode.SelectSingleNode(strXPath)
        If Not objNode Is Nothing Then strResult = objNode.InnerText
        Return strResult
    End Function

    Public Shared Function RemoveAllNameSpaces(ByVal strXML As String) As String
        ' Select all prefixes and namespace definitions in XML
        ' Namespace declaration starts with xmlns:xx="urn:xxxx". Prefix is optional.
        ' Namespace definition is urn:xxx or http://domain.
        Dim strPattern As String = "xmlns(:\w+)?=""([^""]+)""|xsi(:\w+)?=""([^""]+)"""
        Return Regex.Replace(strXML, strPattern, String.Empty)
    End Function

End Class
