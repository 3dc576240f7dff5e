' Supplies new rptSaleProducts3 reports to Crystal Reports' caching layer through CreateReport,
' with cache policy fixed by the properties: cacheable, no shared logon and the library default
' timeout. Assignments to those properties are silently discarded unless a subclass overrides
' them.
Option Strict Off
Option Explicit On

''' <summary>
''' The designer toolbox icon is the "report.bmp" resource found in the assembly that defines
''' ExportOptions.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions),"report.bmp")> _
Public Class CachedrptSaleProducts3
    Inherits System.ComponentModel.Component
    Implements CrystalDecisions.ReportSource.ICachedReport

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overridable Property IsCacheable As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Overridable Property CacheTimeOut As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
      Get
            Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
      End Get
      Set(ByVal Value As TimeSpan)
      End Set
   End Property

    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim rpt As rptSaleProducts3 = New rptSaleProducts3
        ' The report shares this component's Site, so it sees the same container; a fresh instance
        ' is built on every call.
        rpt.Site = Me.Site
        Return rpt
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        ' No custom cache key is produced from the request.
        Return Nothing
    End Function

End Class
