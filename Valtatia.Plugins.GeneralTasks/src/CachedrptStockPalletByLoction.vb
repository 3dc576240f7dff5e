Imports CrystalDecisions.ReportSource
Imports System.ComponentModel
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Xml.Serialization
Imports System.Drawing


<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedrptStockPalletByLoction
  Inherits Component
  Implements ICachedReport

        Public Sub New()
        End Sub

#Region "Cache Options"
        ''' <summary>
        ''' Gets or sets a value indicating whether the report is cacheable.
        ''' </summary>
        <Browsable(False)> _
        Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
            Get
                ' Always reports the report as cacheable; the setter ignores any assigned value,
                ' so this cannot be turned off from outside.
                Return True
            End Get
            Set(Byval Value as Boolean)

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value indicating if the data is the same for all users.
        ''' </summary>
        <Browsable(False)> _
        Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
            Get
                ' False keeps database logon info separate per user rather than shared.
                ' Assignments are ignored.
                Return False
            End Get
            Set(Byval Value as Boolean)

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the cache timeout up to 1 day granularity.
        ''' </summary>
        <Browsable(False)> _
        Public Overridable Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
            Get
                ' The timeout is fixed to the shared default constant and the setter discards any
                ' other value.
                Return CachedReportConstants.DEFAULT_TIMEOUT
            End Get
            Set(Byval Value as TimeSpan)

            End Set
        End Property

#End Region

    ''' <summary>
    ''' Creates a new instance of the report.
    ''' </summary>
    ''' <returns>Return a new instance of the ReportDocument class.</returns>
    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim rptDoc As rptStockPalletByLoction = New rptStockPalletByLoction()
        ' Passes on this component's site so the new report document sits in the same container.
        rptDoc.Site = Site
        Return rptDoc

    End Function
    ''' <summary>
    ''' Returns a customized string to be used as the key for identifying the cached report instance.
    ''' </summary>
    ''' <param name="request">Encapsulates the parameter and logon info.</param>
    ''' <returns>Override this function to return a customized string that will be used as the 
    ''' key for identifying the cached report instance.</returns>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        ' Returning Nothing leaves the cache key to the caching framework's default rather than a
        ' custom string.
        Dim key As String = Nothing

        Return key
    End Function
End Class
