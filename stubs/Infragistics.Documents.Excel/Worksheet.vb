' Stand-in for Infragistics.Documents.Excel.Worksheet, WorksheetRow and WorksheetCell: rows and cells by
' zero-based index, read through ClosedXML. Rows reach to the last used row, a row's cells to its last used cell.
Imports ClosedXML.Excel

Public Class Worksheet

    Private ReadOnly m_xlSheet As IXLWorksheet

    Friend Sub New(xlSheet As IXLWorksheet)
        m_xlSheet = xlSheet
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_xlSheet.Name
        End Get
    End Property

    ''' <summary>A column by zero-based index.</summary>
    Public ReadOnly Property Columns(intIndex As Integer) As WorksheetColumn
        Get
            Return New WorksheetColumn(m_xlSheet.Column(intIndex + 1))
        End Get
    End Property

    Public ReadOnly Property Rows As WorksheetRowCollection
        Get
            Return New WorksheetRowCollection(m_xlSheet)
        End Get
    End Property

End Class

Public Class WorksheetRowCollection

    Private ReadOnly m_xlSheet As IXLWorksheet

    Friend Sub New(xlSheet As IXLWorksheet)
        m_xlSheet = xlSheet
    End Sub

    Default Public ReadOnly Property Item(intIndex As Integer) As WorksheetRow
        Get
            Return New WorksheetRow(m_xlSheet.Row(intIndex + 1))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Dim xlLast As IXLRow = m_xlSheet.LastRowUsed()
            Return If(xlLast Is Nothing, 0, xlLast.RowNumber)
        End Get
    End Property

End Class

Public Class WorksheetRow

    Private ReadOnly m_xlRow As IXLRow

    Friend Sub New(xlRow As IXLRow)
        m_xlRow = xlRow
    End Sub

    Public ReadOnly Property Cells As WorksheetCellCollection
        Get
            Return New WorksheetCellCollection(m_xlRow)
        End Get
    End Property

    ''' <summary>The height in twentieths of a point.</summary>
    Public Property Height As Integer
        Get
            Return CInt(m_xlRow.Height * 20)
        End Get
        Set(value As Integer)
            m_xlRow.Height = value / 20
        End Set
    End Property

End Class

Public Class WorksheetCellCollection

    Private ReadOnly m_xlRow As IXLRow

    Friend Sub New(xlRow As IXLRow)
        m_xlRow = xlRow
    End Sub

    Default Public ReadOnly Property Item(intIndex As Integer) As WorksheetCell
        Get
            Return New WorksheetCell(m_xlRow.Cell(intIndex + 1))
        End Get
    End Property

    ''' <summary>The last used cell of the row.</summary>
    Public Function Last() As WorksheetCell
        Return New WorksheetCell(m_xlRow.LastCellUsed())
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Dim xlLast As IXLCell = m_xlRow.LastCellUsed()
            Return If(xlLast Is Nothing, 0, xlLast.Address.ColumnNumber)
        End Get
    End Property

End Class

Public Class WorksheetCell

    Private ReadOnly m_xlCell As IXLCell

    Friend Sub New(xlCell As IXLCell)
        m_xlCell = xlCell
    End Sub

    Public ReadOnly Property ColumnIndex As Integer
        Get
            Return m_xlCell.Address.ColumnNumber - 1
        End Get
    End Property

    ''' <summary>The text the cell shows.</summary>
    Public Function GetText() As String
        Return m_xlCell.GetFormattedString()
    End Function

    Public ReadOnly Property CellFormat As CellFormat
        Get
            Return New CellFormat(m_xlCell.Style)
        End Get
    End Property

    ''' <summary>Nothing for an empty cell, a String, Boolean or Double otherwise; dates come as their Excel serial number.</summary>
    Public Property Value As Object
        Set(value As Object)
            m_xlCell.Value = If(value Is Nothing OrElse value Is DBNull.Value, Blank.Value, XLCellValue.FromObject(value))
        End Set
        Get
            Dim v As XLCellValue = m_xlCell.Value
            Select Case v.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.Boolean : Return v.GetBoolean()
                Case XLDataType.Number : Return v.GetNumber()
                Case XLDataType.DateTime : Return v.GetDateTime().ToOADate()
                Case XLDataType.TimeSpan : Return v.GetTimeSpan().TotalDays
                ' The remaining type, an error such as #N/A, comes back as its text here, where
                ' Infragistics gives an ErrorValue object.
                Case Else : Return v.ToString()
            End Select
        End Get
    End Property

End Class
