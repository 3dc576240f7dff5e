' Maps one offal carton for XML serialization under verbatim element names; its dates, numbers and
' weights are not nullable, so absent elements leave zero or Date.MinValue.
Imports System.Xml.Serialization

Public Class WmpOffal
    <XmlElement("Product")>
    Public Property Product As String
    <XmlElement("Sgtr Date")>
    Public Property SlaughterDate As Date
    <XmlElement("Prod Date")>
    Public Property ProductionDate As Date
    <XmlElement("Carton Number")>
    Public Property CartonNumber As Integer
    <XmlElement("Pieces")>
    Public Property Pieces As Integer
    <XmlElement("Gross (kg)")>
    Public Property GrossWeight As Decimal
    <XmlElement("Net (kg)")>
    Public Property NetWeight As Decimal
    <XmlElement("Barcode")>
    Public Property Barcode As String

End Class
