' The rptSalesSummaryMain report, whose Crystal Reports design is not in the project: a plain class on the
' Crystal Reports stand-in (stubs/CrystalDecisions) with the report objects that the tasks look up.
Public Class rptSalesSummaryMain
    Inherits CrystalDecisions.CrystalReports.Engine.ReportDocument

    Public Sub New()
        AddTextObjects("txtStartDate", "txtEndDate", "txtLicenseCompany")
        AddSubreport("rptSalesSummarySubreport1.rpt", New CrystalDecisions.CrystalReports.Engine.ReportDocument)
        AddSubreport("rptSalesSummarySubreport2.rpt", New CrystalDecisions.CrystalReports.Engine.ReportDocument)
        AddParameterFields("SalesAccount")
    End Sub

End Class
