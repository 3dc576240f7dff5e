Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Valtatia.Logging


#Region "PayPal REST Object Classes"

Namespace SMSWinForm

End Namespace


#End Region
