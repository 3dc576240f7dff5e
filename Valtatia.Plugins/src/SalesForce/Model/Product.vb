' A product record and a wrapper that holds a list of them; amount is a Decimal, which keeps
' base-10 fractions exact.
Imports System.Collections.Generic
Namespace SalesForce.Model
    Public Class Product
        Public Property productId As String
        Public Property productName As String
        Public Property isActive As Boolean
        Public Property prodDescription As String
        Public Property amount As Decimal
    End Class
    Public Class Products
        Public Property prdList As List(Of Product)
    End Class
End Namespace
