' Stand-in for Infragistics.Documents.Excel.Workbook: an Excel workbook read through ClosedXML.
Imports ClosedXML.Excel

Public Class Workbook

    Friend ReadOnly XL As XLWorkbook

    Private Sub New(xlBook As XLWorkbook)
        XL = xlBook
    End Sub

    ''' <summary>A new, empty workbook; every format is written as .xlsx.</summary>
    Public Sub New(wfFormat As WorkbookFormat)
        XL = New XLWorkbook()
    End Sub

    Public Shared Function Load(strFileName As String, Optional objOptions As Object = Nothing) As Workbook
        Return New Workbook(New XLWorkbook(strFileName))
    End Function

    Public Sub Save(strFileName As String)
        XL.SaveAs(strFileName)
    End Sub

    Public Sub Save(stmStream As IO.Stream, objOptions As Object)
        XL.SaveAs(stmStream)
    End Sub

    Public ReadOnly Property Worksheets As WorksheetCollection
        Get
            Return New WorksheetCollection(Me)
        End Get
    End Property

End Class
