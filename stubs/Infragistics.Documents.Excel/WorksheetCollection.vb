' Stand-in for Infragistics.Documents.Excel.WorksheetCollection: the sheets of a workbook, by zero-based index or by name.
Public Class WorksheetCollection

    Private ReadOnly m_wbBook As Workbook

    Friend Sub New(wbBook As Workbook)
        m_wbBook = wbBook
    End Sub

    Default Public ReadOnly Property Item(intIndex As Integer) As Worksheet
        Get
            ' Each read wraps the sheet anew, so two reads are not reference-equal, unlike the
            ' lasting Worksheet objects of Infragistics.
            Return New Worksheet(m_wbBook.XL.Worksheet(intIndex + 1))
        End Get
    End Property

    Default Public ReadOnly Property Item(strName As String) As Worksheet
        Get
            Return New Worksheet(m_wbBook.XL.Worksheet(strName))
        End Get
    End Property

    Public Function Add(strName As String) As Worksheet
        Return New Worksheet(m_wbBook.XL.Worksheets.Add(strName))
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return m_wbBook.XL.Worksheets.Count
        End Get
    End Property

End Class
