''' <summary>
''' Customer row format whose delivery run column is headed delivery_run_code.
''' </summary>
Friend Class FreshoCustomerV2
  Inherits FreshoCustomer

  Public Sub New()
    MyBase.New()
  End Sub

  <CsvColumnName("delivery_run_code")> Public Overrides Property DeliveryRun() As String

End Class
