' The rptSalesShiftSubreport2 report, whose Crystal Reports design is not in the project: a plain class on the
' Crystal Reports stand-in (stubs/CrystalDecisions) with the report objects that the tasks look up.
Public Class rptSalesShiftSubreport2
    Inherits CrystalDecisions.CrystalReports.Engine.ReportDocument

End Class
