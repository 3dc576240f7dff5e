' The rptSalesShiftSubreport1 report, whose Crystal Reports design is not in the project: a plain class on the
' Crystal Reports stand-in (stubs/CrystalDecisions) with the report objects that the tasks look up.
Public Class rptSalesShiftSubreport1
    Inherits CrystalDecisions.CrystalReports.Engine.ReportDocument

    Public Sub New()
        AddTextObjects("txtShiftTotal")
    End Sub

End Class
