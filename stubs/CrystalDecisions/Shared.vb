' Stand-in for Crystal Reports' CrystalDecisions.Shared: the export, print and parameter value types
' that the report code sets. A report renderer is not rebuilt; see ReportDocument.Export.
Namespace CrystalDecisions.Shared

    Public Enum PaperOrientation
        DefaultPaperOrientation
        Portrait
        Landscape
    End Enum

    Public Enum ExportDestinationType
        NoDestination
        DiskFile
    End Enum

    Public Enum ExportFormatType
        NoFormat
        PortableDocFormat
    End Enum

    Public Enum RoundingFormat
        RoundToHundredth
        RoundToTenThousandth
    End Enum

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    Public Class ExportOptions
        Public Property DestinationOptions As Object
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportFormatType As ExportFormatType
    End Class

    Public MustInherit Class ParameterValue
    End Class

    Public Class ParameterDiscreteValue
        Inherits ParameterValue

        Public Property Value As Object
    End Class

    Public Class ParameterValues
        Inherits System.Collections.ObjectModel.Collection(Of ParameterValue)
    End Class

    ''' <summary>What a report viewer asks a cached report for: nothing here reads it.</summary>
    Public Class RequestContext
    End Class

End Namespace
