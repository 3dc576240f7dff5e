' The rptSalesShift report, whose Crystal Reports design is not in the project: a plain class on the
' Crystal Reports stand-in (stubs/CrystalDecisions) with the report objects that the tasks look up.
Public Class rptSalesShift
    Inherits CrystalDecisions.CrystalReports.Engine.ReportDocument

    Public Sub New()
        AddTextObjects("txtLicenseCompany")
        AddSubreport("rptSalesShiftSubreport1.rpt", New rptSalesShiftSubreport1)
        AddSubreport("rptSalesShiftSubreport2.rpt", New rptSalesShiftSubreport2)
        AddParameterFields("sngTotalShiftChange")
    End Sub

End Class
