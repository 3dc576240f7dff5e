' Strongly typed Crystal Reports classes for the sample submission report. rptSampleSubmission
' names the embedded .rpt resource that the report engine loads, and it exposes the report's first
' five sections by position. CachedrptSampleSubmission implements ICachedReport so the report can
' be cached. It creates a fresh rptSampleSubmission for each request and supplies fixed cache
' settings. Every setter in both classes discards its value, so these settings cannot be changed
' at run time.
Option Strict On
Imports System.ComponentModel
Imports System.Drawing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Public Class rptSampleSubmission
    Inherits ReportClass


    Public Overrides Property ResourceName() As String
        Get
            ' The report is identified by this file name; assignments are ignored so the name
            ' stays fixed.
            Return "rptSampleSubmission.rpt"
        End Get
        Set(ByVal value As String)
            ' Do nothing
        End Set
    End Property

    Public Overrides Property NewGenerator() As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            ' The namespace-qualified name must match the embedded resource's manifest name, or
            ' the report definition will not be found.
            Return "Valtatia.Plugins.rptSampleSubmission.rpt"
        End Get
        Set(ByVal value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' These attributes hide the section from the property grid and stop the designer from
    ''' serializing it.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section1() As Section
        Get
            ' Sections are zero-based, so Section1 maps to index 0 and Section5 to index 4.
            Return ReportDefinition.Sections(0)
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section2() As Section
        Get
            Return ReportDefinition.Sections(1)
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section3() As Section
        Get
            Return ReportDefinition.Sections(2)
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section4() As Section
        Get
            Return ReportDefinition.Sections(3)
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section5() As Section
        Get
            Return ReportDefinition.Sections(4)
        End Get
    End Property

End Class


<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")>
Public Class CachedrptSampleSubmission
    Inherits Component
    Implements ICachedReport

    Public Overridable Overloads Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overridable Overloads Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            ' False keeps database logon details from being shared between cached report
            ' instances.
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overridable Overloads Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal value As TimeSpan)
        End Set
    End Property

    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        ' A new report is built on every call, and it takes this component's Site.
        Return New rptSampleSubmission With {.Site = Site}
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String _
        Implements ICachedReport.GetCustomizedCacheKey
        ' Returning Nothing supplies no customized key, so requests are not split into separate
        ' cache entries by this method.
        Return Nothing
    End Function

End Class
