' The rptSaleProducts2 report, whose Crystal Reports design is not in the project: a plain class on the
' Crystal Reports stand-in (stubs/CrystalDecisions) with the report objects that the tasks look up.
Public Class rptSaleProducts2
    Inherits CrystalDecisions.CrystalReports.Engine.ReportDocument

    Public Sub New()
        AddTextObjects("txtStartDate", "txtEndDate", "txtLicenseCompany")
    End Sub

End Class
