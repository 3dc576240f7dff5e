' Builds a carton loadout object from an XML element. The outer Deserialize reads the header
' fields, matching element names without regard to case. For a "carton" element it walks
' List/Pallet children and passes each pallet to the pallet Deserialize, which reads the pallet
' number and carton serials.
Imports System.Xml.Linq

Public Class MelriniaCartonLoadout
    Public Property SalesOrder As String
    Public Property ContractNo As String
    Public Property Seal As String
    Public Property Container As String
    Public Property PortMark As String
    Public ReadOnly Property Pallets As New List(Of MelriniaCartonLoadoutPallet)

    Public Shared Function Deserialize(xeSource As XElement) As MelriniaCartonLoadout
        Dim o As New MelriniaCartonLoadout
        For Each xeRoot In xeSource.Elements
            ' Names are lower-cased before matching, so "SealNo"-style casing differences don't
            ' matter. Unknown names are ignored, and a repeated name overwrites the earlier value.
            Select Case xeRoot.Name.LocalName.ToLower
                Case "salesorder" : o.SalesOrder = xeRoot.Value
                Case "contractno" : o.ContractNo = xeRoot.Value
                Case "seal" : o.Seal = xeRoot.Value
                Case "container" : o.Container = xeRoot.Value
                Case "portmark" : o.PortMark = xeRoot.Value
                Case "carton"
                    ' These lookups are case-sensitive; if "List" is absent, Element returns
                    ' Nothing and Elements is called on it.
                    For Each xePallet In xeRoot.Element("List").Elements("Pallet")
                        ' Childless pallets, such as an empty <Pallet/>, are skipped.
                        If xePallet.HasElements Then o.Pallets.Add(MelriniaCartonLoadoutPallet.Deserialize(xePallet))
                    Next
            End Select
        Next
        Return o
    End Function
End Class

Public Class MelriniaCartonLoadoutPallet
    Public Property PalletNumber As String
    Public ReadOnly Property CartonSerials As New List(Of String)

    Public Shared Function Deserialize(xePallet As XElement) As MelriniaCartonLoadoutPallet
        Dim o As New MelriniaCartonLoadoutPallet
        o.PalletNumber = xePallet.Element("PalletNumber").Value
        ' Every child of Cartons is taken as a serial, whatever its name, in document order.
        For Each xeString In xePallet.Element("Cartons").Elements
            o.CartonSerials.Add(xeString.Value)
        Next
        Return o
    End Function
End Class
