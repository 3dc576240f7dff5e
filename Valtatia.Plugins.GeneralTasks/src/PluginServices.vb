Imports Valtatia.Logging
Imports System.Web.Services
Imports PlantControlSystem.Service.DataContracts


''' <summary>
''' Services are resolved through the provider on demand, so plugin code can build this object
''' before any service is used.
''' </summary>
Public Class PluginServices

#Region "Members"

  ''' <summary>
  ''' This holds the service provider that is responsible for resolving an instance of the services that are
  ''' available to the plugin.
  ''' </summary>
  Private m_pspServiceProvider As IPluginServiceProvider

  ''' <summary>
  ''' A reference to the database service that is provided by the PCS service provider.
  ''' </summary>
  Private m_pdsDatabaseService As IPluginDatabaseService

  ''' <summary>
  ''' A reference to the Email service that is provided by the PCS service provider.
  ''' </summary>
  Private m_pesEmailService As IPluginEmailService

  ''' <summary>
  ''' A reference to the Config service that is provided by the PCS service provider.
  ''' </summary>
  Private m_pcsConfigService As IPluginConfigService

  ''' <summary>
  ''' A reference to the BarTender service that is provided by the PCS service provider.
  ''' </summary>
  Private m_pbtsBarTender As IPluginBarTenderService

#End Region

#Region "Properties"

  ''' <summary>
  ''' Provide access to the database service.
  ''' </summary>
  Public ReadOnly Property DatabaseService() As IPluginDatabaseService
    Get
      ' A service is resolved only on first access and then kept; if the provider returns
      ' Nothing, the next access asks again.
      If (m_pdsDatabaseService Is Nothing) Then m_pdsDatabaseService = m_pspServiceProvider.GetService(Of IPluginDatabaseService)()
      Return m_pdsDatabaseService
    End Get
  End Property

  ''' <summary>
  ''' Provide access to the email service.
  ''' </summary>
  Public ReadOnly Property EmailService() As IPluginEmailService
    Get
      If (m_pesEmailService Is Nothing) Then m_pesEmailService = m_pspServiceProvider.GetService(Of IPluginEmailService)()
      Return m_pesEmailService
    End Get
  End Property

  ''' <summary>
  ''' Provide access to the config service.
  ''' </summary>
  Public ReadOnly Property ConfigService() As IPluginConfigService
    Get
      If (m_pcsConfigService Is Nothing) Then m_pcsConfigService = m_pspServiceProvider.GetService(Of IPluginConfigService)()
      Return m_pcsConfigService
    End Get
  End Property

  ''' <summary>
  ''' Provide access to the BarTender service.
  ''' </summary>
  Public ReadOnly Property BarTenderService() As IPluginBarTenderService
    Get
      If (m_pbtsBarTender Is Nothing) Then m_pbtsBarTender = m_pspServiceProvider.GetService(Of IPluginBarTenderService)()
      Return m_pbtsBarTender
    End Get
  End Property

#End Region

  Private m_cpConfig As ConfigProxy
  Public ReadOnly Property Config As ConfigProxy
    Get
      ' The proxy is built once from whatever ConfigService returns on first access and is never
      ' rebuilt, even if that service is later resolved again.
      If (m_cpConfig Is Nothing) Then m_cpConfig = New ConfigProxy(ConfigService)
      Return m_cpConfig
    End Get
  End Property


  Public Sub New(ByVal pspServiceProvider As IPluginServiceProvider)
    MyBase.New()

    ' The provider is not checked here, so a Nothing provider fails only on the first access to
    ' a service property.
    m_pspServiceProvider = pspServiceProvider


  End Sub

End Class
