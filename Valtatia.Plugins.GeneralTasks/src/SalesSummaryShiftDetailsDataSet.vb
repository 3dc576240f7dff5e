Partial Class SalesSummaryShiftDetailsDataSet
    Partial Class SalesShiftPaymentsDataTable

    End Class

End Class
