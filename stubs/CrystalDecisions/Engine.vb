' Stand-in for Crystal Reports' CrystalDecisions.CrystalReports.Engine. A report renderer is not rebuilt:
' a ReportDocument holds the data, text objects, parameters and sub-reports that the code gives it, and
' Export writes them out as plain text to the export file (whatever format the options name).
Imports System.IO
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportObject
        Public Property Name As String
    End Class

    Public Class TextObject
        Inherits ReportObject

        Public Property Text As String
    End Class

    Public Class ReportObjects
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ReportObject)

        Protected Overrides Function GetKeyForItem(roItem As ReportObject) As String
            Return roItem.Name
        End Function
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property ReportObjects As New ReportObjects
        Public ReadOnly Property Sections As New List(Of Section)
    End Class

    Public Class Section
        Public Property Name As String
    End Class

    Public Class NumericFormat
        Public Property DecimalPlaces As Integer
        Public Property RoundingFormat As RoundingFormat
    End Class

    Public Class FieldFormat
        Public ReadOnly Property NumericFormat As New NumericFormat
    End Class

    Public Class FieldObject
        Inherits ReportObject

        Public ReadOnly Property FieldFormat As New FieldFormat
    End Class

    Public Class FormulaFieldDefinition
        Public Property Name As String
        Public Property Text As String
    End Class

    Public Class FormulaFieldDefinitions
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, FormulaFieldDefinition)

        Protected Overrides Function GetKeyForItem(ffdItem As FormulaFieldDefinition) As String
            Return ffdItem.Name
        End Function
    End Class

    Public Class ParameterFieldDefinition
        Private ReadOnly m_pvCurrent As New ParameterValues

        Public Property Name As String

        ''' <summary>A copy of the applied values; changes count once handed to ApplyCurrentValues.</summary>
        Public ReadOnly Property CurrentValues As ParameterValues
            Get
                Dim pvCopy As New ParameterValues
                For Each pvValue In m_pvCurrent
                    pvCopy.Add(pvValue)
                Next
                Return pvCopy
            End Get
        End Property

        Public Sub ApplyCurrentValues(pvValues As ParameterValues)
            m_pvCurrent.Clear()
            For Each pvValue In pvValues
                m_pvCurrent.Add(pvValue)
            Next
        End Sub
    End Class

    Public Class ParameterFieldDefinitions
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ParameterFieldDefinition)

        Protected Overrides Function GetKeyForItem(pfdItem As ParameterFieldDefinition) As String
            Return pfdItem.Name
        End Function
    End Class

    Public Class DataDefinition
        Public ReadOnly Property ParameterFields As New ParameterFieldDefinitions
        Public ReadOnly Property FormulaFields As New FormulaFieldDefinitions
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String
        Public Property DissociatePageSizeAndPrinterPaperSize As Boolean
        Public Property PaperOrientation As PaperOrientation
    End Class

    Public Class ReportDocument
        Inherits System.ComponentModel.Component

        Private m_objDataSource As Object
        Private m_strLoadedFile As String
        Private ReadOnly m_dicSubreports As New Dictionary(Of String, ReportDocument)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property ReportDefinition As New ReportDefinition
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property PrintOptions As New PrintOptions
        Public ReadOnly Property ExportOptions As New ExportOptions

        ''' <summary>Declares the text objects that the designed report holds (for the report classes).</summary>
        Protected Sub AddTextObjects(ParamArray astrNames As String())
            For Each strName In astrNames
                ReportDefinition.ReportObjects.Add(New TextObject With {.Name = strName})
            Next
        End Sub

        ''' <summary>Declares the parameter fields that the designed report holds.</summary>
        Protected Sub AddParameterFields(ParamArray astrNames As String())
            For Each strName In astrNames
                DataDefinition.ParameterFields.Add(New ParameterFieldDefinition With {.Name = strName})
            Next
        End Sub

        ''' <summary>Declares a sub-report embedded in the designed report, under its .rpt name.</summary>
        Protected Sub AddSubreport(strName As String, rdSubreport As ReportDocument)
            m_dicSubreports.Add(strName, rdSubreport)
        End Sub

        ''' <summary>A DataSet or DataTable that the report shows.</summary>
        ''' <summary>The designed layout of a .rpt file is not read: only its name is kept, and the file must exist.</summary>
        Public Sub Load(strFileName As String)
            If Not File.Exists(strFileName) Then Throw New FileNotFoundException("Report file not found.", strFileName)
            m_strLoadedFile = strFileName
        End Sub

        Public Sub Close()
            m_strLoadedFile = Nothing
        End Sub

        Public Sub ExportToDisk(eftFormat As ExportFormatType, strFileName As String)
            ExportOptions.ExportFormatType = eftFormat
            ExportOptions.ExportDestinationType = ExportDestinationType.DiskFile
            ExportOptions.DestinationOptions = New DiskFileDestinationOptions With {.DiskFileName = strFileName}
            Export()
        End Sub

        Public Sub SetDataSource(objDataSource As Object)
            m_objDataSource = objDataSource
        End Sub

        Public Function OpenSubreport(strSubreportName As String) As ReportDocument
            Dim rdSubreport As ReportDocument = Nothing
            If Not m_dicSubreports.TryGetValue(strSubreportName, rdSubreport) Then
                Throw New ArgumentException("The report holds no sub-report named " & strSubreportName)
            End If
            Return rdSubreport
        End Function

        ''' <summary>Writes the report's content as text to the disk file that ExportOptions names.</summary>
        Public Sub Export()
            Dim dfdoDestination = TryCast(ExportOptions.DestinationOptions, DiskFileDestinationOptions)
            If ExportOptions.ExportDestinationType <> ExportDestinationType.DiskFile OrElse dfdoDestination Is Nothing Then
                Throw New InvalidOperationException("Only export to a disk file is supported.")
            End If
            Using swWriter As New StreamWriter(dfdoDestination.DiskFileName)
                WriteContent(swWriter, GetType(ReportDocument).Name)
            End Using
        End Sub

        Private Sub WriteContent(swWriter As TextWriter, strName As String)
            swWriter.WriteLine("Report: " & If(Me.GetType() Is GetType(ReportDocument), If(Path.GetFileName(m_strLoadedFile), strName), Me.GetType().Name))
            For Each roObject In ReportDefinition.ReportObjects
                If TypeOf roObject Is TextObject Then swWriter.WriteLine(roObject.Name & ": " & CType(roObject, TextObject).Text)
            Next
            For Each pfdField In DataDefinition.ParameterFields
                For Each pvValue In pfdField.CurrentValues
                    If TypeOf pvValue Is ParameterDiscreteValue Then swWriter.WriteLine(pfdField.Name & " = " & Convert.ToString(CType(pvValue, ParameterDiscreteValue).Value))
                Next
            Next
            Dim lstTables As New List(Of DataTable)
            If TypeOf m_objDataSource Is DataSet Then lstTables.AddRange(CType(m_objDataSource, DataSet).Tables.Cast(Of DataTable)())
            If TypeOf m_objDataSource Is DataTable Then lstTables.Add(CType(m_objDataSource, DataTable))
            For Each dtTable In lstTables
                swWriter.WriteLine("Table " & dtTable.TableName & " (" & dtTable.Rows.Count & " rows)")
                swWriter.WriteLine(String.Join(vbTab, dtTable.Columns.Cast(Of DataColumn)().Select(Function(dcColumn) dcColumn.ColumnName)))
                For Each drRow As DataRow In dtTable.Rows
                    swWriter.WriteLine(String.Join(vbTab, drRow.ItemArray.Select(Function(objValue) Convert.ToString(objValue))))
                Next
            Next
            For Each kvpSubreport In m_dicSubreports
                swWriter.WriteLine()
                kvpSubreport.Value.WriteContent(swWriter, kvpSubreport.Key)
            Next
        End Sub
    End Class

    ''' <summary>A report class compiled from a designed report; the stand-in does not read its embedded layout.</summary>
    Public Class ReportClass
        Inherits ReportDocument

        Public Overridable Property ResourceName As String
        Public Overridable Property NewGenerator As Boolean
        Public Overridable Property FullResourceName As String
    End Class

End Namespace
