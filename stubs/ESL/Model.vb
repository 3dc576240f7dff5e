' Plain stand-in for the electronic shelf label system's request models.
Namespace Model
    Public Class BatchImportItem
        Public Property agencyId As String
        Public Property merchantId As String
        Public Property storeID As String
        Public Property itemList As List(Of Item)
    End Class

    Public Class Item
        Public Property attrCategory As String
        Public Property attrName As String
        Public Property barCode As String
        Public Property itemTitle As String
        Public Property productCode As String
        Public Property originalPrice As String
        Public Property price As String
    End Class

    Public Class BatchBindItem
        Public Property storeId As String
        Public Property tagItemBinds As List(Of TagItemBind)
    End Class

    Public Class TagItemBind
        Public Property eslBarcode As String
        Public Property itemBarcode As String
    End Class
End Namespace
