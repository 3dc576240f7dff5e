' Plain data objects for a customer record, pairing contact details with company and billing
' address fields, with no logic of their own.
Namespace SalesForce.Model
    Public Class Customer
        Public Property phone As String
        Public Property lastName As String
        Public Property inactive As Boolean
        Public Property firstName As String
        Public Property fax As String
        Public Property email As String
        Public Property description As String
        Public Property contactSFID As String
        Public Property companyName As String
        ''' <summary>
        ''' Unlike the other fields, this is typed Object, so it accepts a value of any type.
        ''' </summary>
        Public Property companyId As Object
        Public Property billingStreet As String
        Public Property billingState As String
        Public Property billingPostCode As String
        Public Property billingCity As String
        Public Property accountSFID As String
    End Class
End Namespace
