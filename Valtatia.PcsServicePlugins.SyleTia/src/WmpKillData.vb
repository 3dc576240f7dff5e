' Maps one kill record for XML serialization, binding each property to an element name given
' verbatim, spaces and symbols included.
Imports System.Xml.Serialization

Public Class WmpKillData

    ''' <summary>
    ''' Every value field is nullable, so a missing date, count or measurement stays Nothing rather
    ''' than zero or Date.MinValue.
    ''' </summary>
    <XmlElement("Processing date")>
    Public Property ProcessingDate As Date?
    <XmlElement("Lot reference")>
    Public Property LotReference As String
    <XmlElement("Farmer")>
    Public Property Farmer As String
    <XmlElement("Body#")>
    Public Property BodyNum As Integer?
    <XmlElement("Sex")>
    Public Property Sex As String
    <XmlElement("Dentition")>
    Public Property Dentition As Integer?
    ''' <summary>
    ''' FatDepth is Int16?, so only values from -32768 to 32767 fit.
    ''' </summary>
    <XmlElement("Fat depth")>
    Public Property FatDepth As Int16?
    <XmlElement("Body wgt")>
    Public Property BodyWeight As Decimal?
    <XmlElement("NLIS/NAIT RFID")>
    Public Property NlisNaitRfid As String
    <XmlElement("Tag 1")>
    Public Property Tag1 As String
    <XmlElement("Tag 2/PIC")>
    Public Property Tag2Pic As String
    <XmlElement("Count")>
    Public Property Count As Integer?
    <XmlElement("Category")>
    Public Property Category As String
    <XmlElement("Client")>
    Public Property Client As String

End Class
