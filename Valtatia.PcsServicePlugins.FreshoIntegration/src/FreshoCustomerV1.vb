''' <summary>
''' Customer row format whose delivery run column is headed delivery_run.
''' </summary>
Friend Class FreshoCustomerV1
  Inherits FreshoCustomer

  Public Sub New()
    MyBase.New()
  End Sub

  <CsvColumnName("delivery_run")> Public Overrides Property DeliveryRun() As String

End Class
