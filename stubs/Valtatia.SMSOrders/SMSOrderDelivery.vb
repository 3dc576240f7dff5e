' Stand-in for Valtatia.SMSOrders.Data.SMSOrderDelivery (maker's library, not available): an SMS order's delivery details.
Namespace Data
    Public Class SMSOrderDelivery
        Public Property Email As String
        Public Property CompanyName As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property City As String
        Public Property State As String
        Public Property Postcode As String
        Public Property Country As String
        Public Property OnlineOrderID As String
        Public Property Phone As String
        Public Property AllowMarketing As Boolean
        Public Property Completed As Boolean
        Public Property Paid As Boolean
        Public Property PaymentReference As String
        Public Property PaymentAmount As Decimal?
        Public Property ExternalIdentifier As String
    End Class
End Namespace
