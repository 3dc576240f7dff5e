' Stand-in for Infragistics.Documents.Excel's cell formatting (CellFormat, its font, fill, borders and
' alignment, and a column's width), written onto the ClosedXML cell style.
Imports System.Drawing
Imports ClosedXML.Excel

Public Enum WorkbookFormat
    Excel97To2003
    Excel2007
    StrictOpenXml
End Enum

Public Enum ExcelDefaultableBoolean
    [Default]
    [True]
    [False]
End Enum

''' <summary>
''' Only three of the Infragistics line styles; Medium, Thick, Dashed, Double and the others have no
''' counterpart here.
''' </summary>
Public Enum CellBorderLineStyle
    [Default]
    None
    Thin
End Enum

Public Enum HorizontalCellAlignment
    [Default]
    Left
    Center
    Right
End Enum

Public Enum VerticalCellAlignment
    [Default]
    Top
    Center
    Bottom
End Enum

Public Class WorkbookColorInfo
    Friend ReadOnly Color As Color

    Public Sub New(clrColor As Color)
        Color = clrColor
    End Sub
End Class

''' <summary>
''' Only CreateSolidFill is given, where Infragistics also builds pattern and gradient fills.
''' </summary>
Public Class CellFill
    Friend ReadOnly Color As Color

    Private Sub New(clrColor As Color)
        Color = clrColor
    End Sub

    Public Shared Function CreateSolidFill(clrColor As Color) As CellFill
        Return New CellFill(clrColor)
    End Function
End Class

Public Class WorksheetColumn
    Private ReadOnly m_xlColumn As IXLColumn

    Friend Sub New(xlColumn As IXLColumn)
        m_xlColumn = xlColumn
    End Sub

    ''' <summary>The width in 256ths of a character.</summary>
    Public Property Width As Integer
        Get
            Return CInt(m_xlColumn.Width * 256)
        End Get
        Set(value As Integer)
            m_xlColumn.Width = value / 256
        End Set
    End Property
End Class

Public Class WorkbookFont
    Private ReadOnly m_xlFont As IXLFont

    Friend Sub New(xlFont As IXLFont)
        m_xlFont = xlFont
    End Sub

    Public WriteOnly Property Bold As ExcelDefaultableBoolean
        Set(value As ExcelDefaultableBoolean)
            ' Anything but True turns bold off, so Default clears bold instead of leaving it unset
            ' for the style to supply as Infragistics does.
            m_xlFont.Bold = (value = ExcelDefaultableBoolean.True)
        End Set
    End Property

    Public WriteOnly Property ColorInfo As WorkbookColorInfo
        Set(value As WorkbookColorInfo)
            m_xlFont.FontColor = XLColor.FromColor(value.Color)
        End Set
    End Property
End Class

Public Class CellFormat
    Private ReadOnly m_xlStyle As IXLStyle

    Friend Sub New(xlStyle As IXLStyle)
        m_xlStyle = xlStyle
    End Sub

    Public ReadOnly Property Font As WorkbookFont
        Get
            Return New WorkbookFont(m_xlStyle.Font)
        End Get
    End Property

    Public WriteOnly Property Fill As CellFill
        Set(value As CellFill)
            m_xlStyle.Fill.BackgroundColor = XLColor.FromColor(value.Color)
        End Set
    End Property

    Public WriteOnly Property Rotation As Integer
        Set(value As Integer)
            m_xlStyle.Alignment.TextRotation = value
        End Set
    End Property

    Public WriteOnly Property Alignment As HorizontalCellAlignment
        Set(value As HorizontalCellAlignment)
            m_xlStyle.Alignment.Horizontal = If(value = HorizontalCellAlignment.Left, XLAlignmentHorizontalValues.Left,
                If(value = HorizontalCellAlignment.Center, XLAlignmentHorizontalValues.Center,
                If(value = HorizontalCellAlignment.Right, XLAlignmentHorizontalValues.Right, XLAlignmentHorizontalValues.General)))
        End Set
    End Property

    Public WriteOnly Property VerticalAlignment As VerticalCellAlignment
        Set(value As VerticalCellAlignment)
            m_xlStyle.Alignment.Vertical = If(value = VerticalCellAlignment.Top, XLAlignmentVerticalValues.Top,
                If(value = VerticalCellAlignment.Center, XLAlignmentVerticalValues.Center, XLAlignmentVerticalValues.Bottom))
        End Set
    End Property

    Public WriteOnly Property FormatString As String
        Set(value As String)
            m_xlStyle.NumberFormat.Format = value
        End Set
    End Property

    ''' <summary>
    ''' Only Thin draws a line: Default is written as None, where Infragistics leaves it unset for
    ''' the style to decide.
    ''' </summary>
    Private Shared Function ToXL(value As CellBorderLineStyle) As XLBorderStyleValues
        Return If(value = CellBorderLineStyle.Thin, XLBorderStyleValues.Thin, XLBorderStyleValues.None)
    End Function

    Public WriteOnly Property LeftBorderStyle As CellBorderLineStyle
        Set(value As CellBorderLineStyle)
            m_xlStyle.Border.LeftBorder = ToXL(value)
        End Set
    End Property

    Public WriteOnly Property RightBorderStyle As CellBorderLineStyle
        Set(value As CellBorderLineStyle)
            m_xlStyle.Border.RightBorder = ToXL(value)
        End Set
    End Property

    Public WriteOnly Property TopBorderStyle As CellBorderLineStyle
        Set(value As CellBorderLineStyle)
            m_xlStyle.Border.TopBorder = ToXL(value)
        End Set
    End Property

    Public WriteOnly Property BottomBorderStyle As CellBorderLineStyle
        Set(value As CellBorderLineStyle)
            m_xlStyle.Border.BottomBorder = ToXL(value)
        End Set
    End Property
End Class
