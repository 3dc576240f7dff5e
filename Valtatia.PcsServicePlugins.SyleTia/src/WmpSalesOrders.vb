' Reads sales orders with LINQ to XML: DeserializeList takes each Order child, Deserialize fills
' its ID and pallets, and each pallet collects its PalletID and every Barcode child in document
' order.
Imports System.Xml.Linq

Public Class WmpSalesPallet

    Public Property PalletID As String
    Public ReadOnly Property Barcodes As New List(Of String)

    Public Shared Function Deserialize(xePallet As XElement) As WmpSalesPallet
        Dim oPallet As New WmpSalesPallet

        ' Without a PalletID child, Element returns Nothing and reading Value throws
        ' NullReferenceException.
        oPallet.PalletID = xePallet.Element("PalletID").Value

        For Each xeBarcode In xePallet.Elements("Barcode")
            oPallet.Barcodes.Add(xeBarcode.Value)
        Next

        Return oPallet
    End Function
End Class

Public Class WmpSalesOrder

    Public Property OrderID As String
    Public ReadOnly Property Pallets As New List(Of WmpSalesPallet)

    Public Shared Function Deserialize(xeSource As XElement) As WmpSalesOrder
        Dim oOrder As New WmpSalesOrder

        For Each xe In xeSource.Elements
            ' Names match case-insensitively and ignore namespaces; a repeated order ID keeps the
            ' last value and unknown children are skipped.
            Select Case xe.Name.LocalName.ToLower
                Case "orderid"
                    oOrder.OrderID = xe.Value
                Case "pallet"
                    oOrder.Pallets.Add(WmpSalesPallet.Deserialize(xe))
            End Select
        Next

        Return oOrder
    End Function

    Public Shared Function DeserializeList(xeSource As XElement) As List(Of WmpSalesOrder)
        Dim oOrders As New List(Of WmpSalesOrder)

        For Each xeOrder In xeSource.Elements("Order")
            oOrders.Add(Deserialize(xeOrder))
        Next

        Return oOrders
    End Function
End Class
