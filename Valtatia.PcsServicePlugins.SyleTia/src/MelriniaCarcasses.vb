' Builds a carcass list from an XElement by deserializing each direct TExportCarcass child in
' document order, ignoring other children; with no matches the list stays empty.
Imports System.Xml.Linq

Public Class MelriniaCarcasses
    Private _Carcasses As New List(Of MelriniaTExportCarcass)

    Public ReadOnly Property Carcasses As List(Of MelriniaTExportCarcass)
        Get
            Return _Carcasses
        End Get
    End Property

    Public Shared Function Deserialize(xeSource As XElement) As MelriniaCarcasses
        Dim oCarcasses As New MelriniaCarcasses
        For Each xeCarcass In xeSource.Elements("TExportCarcass")
            oCarcasses.Carcasses.Add(MelriniaTExportCarcass.Deserialize(xeCarcass))
        Next
        Return oCarcasses
    End Function

End Class
