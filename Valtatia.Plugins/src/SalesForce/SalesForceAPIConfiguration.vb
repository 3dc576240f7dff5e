Namespace SalesForce
''' <summary>
''' The CRM REST settings that SalesForceWrapper reads; clsSalesForceHelper fills them from the SMS Config table.
''' </summary>
Public Class SalesForceAPIConfiguration
    Public Property APIURL As String
    Public Property TokenURL As String
    Public Property RedirectUrl As String
    Public Property ClientId As String
    Public Property ClientSecret As String
    Public Property Username As String
    Public Property Password As String
    Public Property PasswordToken As String
End Class
End Namespace
