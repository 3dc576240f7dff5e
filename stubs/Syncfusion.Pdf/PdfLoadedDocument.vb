' Stand-in for Syncfusion.Pdf.Parsing.PdfLoadedDocument and its pages: a PDF opened for reading, each
' page's text extracted by PdfPig.
Imports UglyToad.PdfPig

Namespace Parsing
    Public Class PdfLoadedDocument
        Implements IDisposable

        Private ReadOnly m_pdf As PdfDocument

        Public Sub New(strFileName As String)
            m_pdf = PdfDocument.Open(strFileName)
        End Sub

        Public ReadOnly Property Pages As List(Of PdfLoadedPage)
            Get
                Return m_pdf.GetPages().Select(Function(p) New PdfLoadedPage(p)).ToList()
            End Get
        End Property

        Public Sub Close(blnCompletely As Boolean)
            m_pdf.Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_pdf.Dispose()
        End Sub
    End Class

    Public Class PdfLoadedPage
        Private ReadOnly m_page As Content.Page

        Friend Sub New(page As Content.Page)
            m_page = page
        End Sub

        ''' <summary>The page's text, one line per text line, words in reading order.</summary>
        Public Function ExtractText() As String
            Dim lstLines = m_page.GetWords().GroupBy(Function(w) Math.Round(w.BoundingBox.Bottom)).OrderByDescending(Function(g) g.Key).
                Select(Function(g) String.Join(" ", g.OrderBy(Function(w) w.BoundingBox.Left).Select(Function(w) w.Text)))
            Return String.Join(Environment.NewLine, lstLines)
        End Function
    End Class
End Namespace
