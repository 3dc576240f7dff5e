' Data shapes for customer lists and orders. Customers wraps a list of Customer. Each Order holds
' its line items in an array, and each item names a product code, an item type and a quantity.
Imports System.Collections.Generic
Namespace SalesForce.Model


    Public Class Customers
        Public Property cstmrList As List(Of Customer)
    End Class

    Public Class Order
        Public Property orderSFID As String
        Public Property orderNumber As String
        Public Property orderNote As String
        Public Property orderLineItems As OrderLineItem()
        Public Property orderInstructions As String
        Public Property orderCheckOutDate As String
        Public Property companyID As String
    End Class

    Public Class OrderLineItem
        Public Property productPLUCode As String
        Public Property orderItemType As String
        ''' <summary>
        ''' The quantity is a Double, so fractional quantities can be held.
        ''' </summary>
        Public Property itemQuantity As Double
    End Class
End Namespace
