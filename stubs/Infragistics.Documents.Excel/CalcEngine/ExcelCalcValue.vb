' Stand-in for Infragistics.Documents.Excel.CalcEngine.ExcelCalcValue: Excel serial date conversion.
Namespace CalcEngine

    Public Class ExcelCalcValue

        ''' <summary>The date of an Excel serial number, in the workbook's date system (1900, or 1904 when the workbook says so).</summary>
        Public Shared Function ExcelDateToDateTime(wbBook As Workbook, dblValue As Double) As Date
            If wbBook IsNot Nothing AndAlso wbBook.XL.Use1904DateSystem Then dblValue += 1462
            Return Date.FromOADate(dblValue)
        End Function

    End Class

End Namespace
