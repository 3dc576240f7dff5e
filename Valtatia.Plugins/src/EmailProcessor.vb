Option Compare Text
Option Strict On
Option Explicit On
Imports System.Net.Mail
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Smtp
Imports System.Data.SqlClient
Imports Valtatia.Plugins.SMSWinForm

''' <summary>
''' Utility class for sending emails, both plain or with OAuth2.
''' All methods are static.
''' </summary>
Public NotInheritable Class EmailProcessor
    ''' <summary>
    ''' Exposes several SMTP settings stored in the config table, in a single easy-to-access place.
    ''' </summary>
    Public Class SettingsContainer
        ' Login settings
        Public Property EmailAuthMethod As SmtpAuthMethod = SmtpAuthMethod.plain
        Public Property EmailServer As String = String.Empty ' Used for regular SMTP only, not for OAuth2
        Public Property EmailPort As Integer = MICROSOFT_SMTP_OAUTH2_PORT ' Used for regular SMTP only, not for OAuth2
        Public Property EmailEncryption As EncryptionMethod = EncryptionMethod.STARTTLS ' Used for regular SMTP only, not for OAuth2
        Public Property EmailUsername As String = String.Empty ' Used for regular SMTP only, not for OAuth2
        Public Property EmailPassword As String = String.Empty ' Used for regular SMTP only, not for OAuth2

        ''' <summary>
        ''' Loads all relevant settings from the config table.
        ''' </summary>
        ''' <param name="connectionString"></param>
        ''' <returns></returns>
        Public Shared Function Load(connectionString As String) As SettingsContainer
            Dim instanceToPopulate As New SettingsContainer()

            Using conn As New SqlConnection(connectionString)
                conn.Open()

                Dim sqlQueryString = "SELECT [fldConfigKey], [fldConfigValue] FROM [Config] WHERE [fldConfigKey] IN ('SMTPEmailMethod', 'SMTPServer', 'SMTPPort', 'SMTPEncryptionMethod', 'SMTPUser', 'SMTPPassword') AND [fldConfigValue] IS NOT NULL"
                Using comm As New SqlCommand(sqlQueryString, conn)
                    Using dr As SqlDataReader = comm.ExecuteReader()
                        ' Loop through resultset, getting all keys and keyvalues
                        While dr.Read
                            Dim rawKey As String = (dr.GetString(0)).ToLower

                            ' Map each key to the related property in the instance
                            If rawKey = "smtpemailmethod" Then
                                Try
                                    instanceToPopulate.EmailAuthMethod = CType([Enum].Parse(GetType(SmtpAuthMethod), dr.GetString(1), True), SmtpAuthMethod)
                                    Continue While
                                Catch
                                    ' ignore, leave at default.
                                    Continue While
                                End Try
                            End If
                            If rawKey = "smtpserver" Then
                                instanceToPopulate.EmailServer = dr.GetString(1)
                            ElseIf rawKey = "smtpport" Then
                                Try
                                    instanceToPopulate.EmailPort = Integer.Parse(dr.GetString(1))
                                    Continue While
                                Catch
                                    ' ignore, leave at default.
                                    Continue While
                                End Try
                            End If
                            If rawKey = "smtpencryptionmethod" Then
                                Try
                                    instanceToPopulate.EmailEncryption = CType([Enum].Parse(GetType(EncryptionMethod), dr.GetString(1), True), EncryptionMethod)
                                    Continue While
                                Catch
                                    ' ignore, leave at default.
                                    Continue While
                                End Try
                            End If
                            If rawKey = "smtpuser" Then
                                instanceToPopulate.EmailUsername = dr.GetString(1)
                            ElseIf rawKey = "smtppassword" Then
                                Try
                                    Dim readPasswd As String = dr.GetString(1)
                                    If String.IsNullOrEmpty(readPasswd) Then
                                        instanceToPopulate.EmailPassword = String.Empty
                                    Else
                                        instanceToPopulate.EmailPassword = mdlGeneralCryptography.DESDecryptString(readPasswd)
                                    End If
                                Catch
                                    instanceToPopulate.EmailPassword = String.Empty
                                    Continue While
                                End Try
                            End If
                        End While
                    End Using
                End Using

                conn.Close()
            End Using

            Return instanceToPopulate
        End Function

        Public Sub Save(ByVal sqlConn As SqlConnection)
            clsSMSConfig.UpdateValue(sqlConn, "SMTPEmailMethod", EmailAuthMethod.ToString)
            clsSMSConfig.UpdateValue(sqlConn, "SMTPServer", EmailServer)
            clsSMSConfig.UpdateValue(sqlConn, "SMTPPort", EmailPort.ToString)
            clsSMSConfig.UpdateValue(sqlConn, "SMTPEncryptionMethod", EmailEncryption.ToString)
            clsSMSConfig.UpdateValue(sqlConn, "SMTPUser", EmailUsername)
            If EmailPassword <> New String(ChrW(1), 8) Then
                clsSMSConfig.UpdateValue(sqlConn, "SMTPPassword", mdlGeneralCryptography.DESEncryptString(EmailPassword))
            End If
        End Sub
    End Class


    Private Sub New()
        ' Prevent any instantiation, static class
    End Sub

    Private Const MICROSOFT_SMTP_OAUTH2_CLIENT_ID As String = "YOUR_MICROSOFT_CLIENT_ID" ' Only needed for Microsoft OAuth2
    Private Const MICROSOFT_SMTP_OAUTH2_CLIENT_SECRET As String = Nothing ' Only needed for Microsoft OAuth2
    Private Const MICROSOFT_SMTP_OAUTH2_REDIRECT_URI As String = "myapp://plantcontrolsystem" ' Only needed for Microsoft OAuth2, "Desktop app" redirect URI
    Private Const MICROSOFT_SMTP_OAUTH2_SCOPE As String = "https://outlook.office.com/SMTP.Send offline_access openid profile email" ' Only needed for Microsoft OAuth2
    Private Const MICROSOFT_SMTP_OAUTH2_TENANT_ID As String = "common" ' Only needed for Microsoft OAuth2
    Private Const MICROSOFT_SMTP_OAUTH2_SERVER As String = "smtp.office365.com"
    Private Const MICROSOFT_SMTP_OAUTH2_PORT As Integer = 587
    Private Const MICROSOFT_SMTP_OAUTH2_ENCRYPTION As EncryptionMethod = EncryptionMethod.STARTTLS

    Private Const MICROSOFT_GRAPHAPI_OAUTH2_CLIENT_ID As String = "YOUR_MICROSOFT_CLIENT_ID" ' Only needed for Microsoft OAuth2
    Private Const MICROSOFT_GRAPHAPI_OAUTH2_CLIENT_SECRET As String = Nothing ' Only needed for Microsoft OAuth2
    Private Const MICROSOFT_GRAPHAPI_OAUTH2_REDIRECT_URI As String = "myapp://plantcontrolsystem" ' Only needed for Microsoft OAuth2, "Desktop app" redirect URI
    Private Const MICROSOFT_GRAPHAPI_OAUTH2_SCOPE As String = "Mail.Send Mail.ReadWrite offline_access openid profile email" ' Only needed for Microsoft OAuth2
    Private Const MICROSOFT_GRAPHAPI_OAUTH2_TENANT_ID As String = "common" ' Only needed for Microsoft OAuth2

    Private Const GOOGLE_OAUTH2_CLIENT_ID As String = "YOUR_GOOGLE_CLIENT_ID" ' Only needed for Google OAuth2
    Private Const GOOGLE_OAUTH2_CLIENT_SECRET As String = "YOUR_GOOGLE_CLIENT_SECRET" ' Only needed for Google OAuth2
    Private Const GOOGLE_OAUTH2_REDIRECT_URI As String = "http://127.0.0.1/" ' Only needed for Google OAuth2
    Private Const GOOGLE_OAUTH2_SCOPE As String = "https://www.googleapis.com/auth/gmail.compose openid profile email"

    ''' <summary>
    ''' See SendAsync for details.
    ''' </summary>
    ''' <param name="connectionString"></param>
    ''' <param name="message"></param>
    ''' <param name="smtpUser"></param>
    ''' <param name="smtpPass"></param>
    ''' <param name="settings"></param>
    ''' <param name="keyStore"></param>
    Public Shared Sub Send(connectionString As String, message As MailMessage, Optional smtpUser As String = Nothing, Optional smtpPass As String = Nothing, Optional settings As SettingsContainer = Nothing, Optional keyStore As OAuth2KeyStore = Nothing)
        settings = If(settings, SettingsContainer.Load(connectionString))
        Dim api As OAuth2ApiBase = GetApi(settings.EmailAuthMethod)
        keyStore = If(keyStore, GetKeyStore(settings.EmailAuthMethod, connectionString))
        If keyStore IsNot Nothing AndAlso keyStore.Token Is Nothing Then
            ' If relevant, keystore needs to already have token
            Throw New ApplicationException("No token found in key store. Please authorize first.")
        End If
        GetMailSender(settings, api, keyStore, smtpUser, smtpPass).SendMail(message, False, Nothing)
    End Sub

    ''' <summary>
    ''' Like Send, but saves to Drafts instead of sending anywhere.
    ''' </summary>
    ''' <param name="connectionString"></param>
    ''' <param name="message"></param>
    ''' <param name="smtpUser">For SMTP auth method only. This parameter can be used to override the default user under "SMTPUser" in the "Config" table.</param>
    ''' <param name="smtpPass">For SMTP auth method only. This parameter can be used to override the default password under "SMTPPassword" in the "Config" table.</param>
    ''' <param name="settings">The default settings when empty: Loaded from the config table.</param>
    ''' <param name="keyStore">The default keystore depends on the auth method: For Microsoft OAuth: table "Config" key "SMTPMicrosoftOAuth2Token"; For Google OAuth: table "Config" key "SMTPGoogleOAuth2Token"</param>
    Public Shared Sub SendDraft(connectionString As String, message As MailMessage, Optional smtpUser As String = Nothing, Optional smtpPass As String = Nothing, Optional settings As SettingsContainer = Nothing, Optional keyStore As OAuth2KeyStore = Nothing)
        settings = If(settings, SettingsContainer.Load(connectionString))
        Dim api As OAuth2ApiBase = GetApi(settings.EmailAuthMethod)
        keyStore = If(keyStore, GetKeyStore(settings.EmailAuthMethod, connectionString))
        If keyStore IsNot Nothing AndAlso keyStore.Token Is Nothing Then
            ' If relevant, keystore needs to already have token
            Throw New ApplicationException("No token found in key store. Please authorize first.")
        End If
        GetMailSender(settings, api, keyStore, smtpUser, smtpPass).SendMail(message, True, Nothing)
    End Sub

    Private Shared Function GetApi(authMethod As SmtpAuthMethod) As OAuth2ApiBase
        Select Case authMethod
            Case SmtpAuthMethod.oauth2_microsoft
                Return New OAuth2Microsoft() With {
                    .ClientID = MICROSOFT_SMTP_OAUTH2_CLIENT_ID,
                    .ClientSecret = MICROSOFT_SMTP_OAUTH2_CLIENT_SECRET,
                    .RedirectUri = MICROSOFT_SMTP_OAUTH2_REDIRECT_URI,
                    .Scope = MICROSOFT_SMTP_OAUTH2_SCOPE,
                    .Tenant = MICROSOFT_SMTP_OAUTH2_TENANT_ID
                }
            Case SmtpAuthMethod.msgraphapi
                Return New OAuth2Microsoft() With {
                    .ClientID = MICROSOFT_GRAPHAPI_OAUTH2_CLIENT_ID,
                    .ClientSecret = MICROSOFT_GRAPHAPI_OAUTH2_CLIENT_SECRET,
                    .RedirectUri = MICROSOFT_GRAPHAPI_OAUTH2_REDIRECT_URI,
                    .Scope = MICROSOFT_GRAPHAPI_OAUTH2_SCOPE,
                    .Tenant = MICROSOFT_GRAPHAPI_OAUTH2_TENANT_ID
                }
            Case SmtpAuthMethod.oauth2_google
                Return New OAuth2Google() With {
                    .ClientID = GOOGLE_OAUTH2_CLIENT_ID,
                    .ClientSecret = GOOGLE_OAUTH2_CLIENT_SECRET,
                    .RedirectUri = GOOGLE_OAUTH2_REDIRECT_URI,
                    .Scope = GOOGLE_OAUTH2_SCOPE
                }
            Case Else
                Return Nothing
        End Select
    End Function

    Public Shared Function GetKeyStore(authMethod As SmtpAuthMethod, connectionString As String) As OAuth2KeyStore
        Dim keystorekey As String
        Select Case authMethod
            Case SmtpAuthMethod.oauth2_microsoft, SmtpAuthMethod.msgraphapi
                keystorekey = "SMTPMicrosoftOAuth2Token"
            Case SmtpAuthMethod.oauth2_google
                keystorekey = "SMTPGoogleOAuth2Token"
            Case Else
                Return Nothing
        End Select
        Return New OAuth2KeyStoreDatabase(connectionString, "Config", "fldConfigKey", keystorekey, "fldConfigValue")
    End Function

    Private Shared Function GetMailSender(settings As SettingsContainer, api As OAuth2ApiBase, keyStore As OAuth2KeyStore, smtpUserOverride As String, smtpPassOverride As String) As MailSender
        Select Case settings.EmailAuthMethod
            Case SmtpAuthMethod.none
                Return New MailSender() With {
                    .SmtpAuthMethod = settings.EmailAuthMethod,
                    .SmtpServer = settings.EmailServer,
                    .SmtpPort = settings.EmailPort,
                    .SmtpEncryption = settings.EmailEncryption
                }

            Case SmtpAuthMethod.plain
                Return New MailSender() With {
                    .SmtpAuthMethod = settings.EmailAuthMethod,
                    .SmtpServer = settings.EmailServer,
                    .SmtpPort = settings.EmailPort,
                    .SmtpEncryption = settings.EmailEncryption,
                    .SmtpUsername = If(smtpUserOverride, settings.EmailUsername),
                    .SmtpPassword = If(smtpPassOverride, settings.EmailPassword)
                }

            Case SmtpAuthMethod.oauth2_microsoft
                Return New MailSender() With {
                    .OAuth2ClientID = api.ClientID,
                    .OAuth2ClientSecret = api.ClientSecret,
                    .OAuth2TenantID = TryCast(api, OAuth2Microsoft)?.Tenant,
                    .OAuth2Scope = api.Scope,
                    .OAuth2KeyStore = keyStore,
                    .SmtpAuthMethod = SmtpAuthMethod.oauth2_microsoft,
                    .SmtpServer = MICROSOFT_SMTP_OAUTH2_SERVER,
                    .SmtpPort = MICROSOFT_SMTP_OAUTH2_PORT,
                    .SmtpEncryption = MICROSOFT_SMTP_OAUTH2_ENCRYPTION,
                    .SmtpUsername = TryGetUsernameFromToken(keyStore.Token)
                }
            Case SmtpAuthMethod.msgraphapi
                Return New MailSender() With {
                    .OAuth2ClientID = api.ClientID,
                    .OAuth2ClientSecret = api.ClientSecret,
                    .OAuth2TenantID = TryCast(api, OAuth2Microsoft)?.Tenant,
                    .OAuth2Scope = api.Scope,
                    .OAuth2KeyStore = keyStore,
                    .SmtpAuthMethod = SmtpAuthMethod.msgraphapi
                }

            Case SmtpAuthMethod.oauth2_google
                Return New MailSender() With {
                    .OAuth2ClientID = api.ClientID,
                    .OAuth2ClientSecret = api.ClientSecret,
                    .OAuth2KeyStore = keyStore,
                    .SmtpAuthMethod = SmtpAuthMethod.oauth2_google
                }
            Case Else
                Throw New ApplicationException("Selected SMTP auth method is not supported. Check your EmailEmailMethod setting.")
        End Select
    End Function

    Public Shared Function TryGetUsernameFromToken(token As OAuth2Token) As String
        Dim username As String = JwtParser.GetClaimField(token.IdentityToken, "preferred_username")
        If String.IsNullOrEmpty(username) Then
            username = JwtParser.GetClaimField(token.AccessToken, "upn")
        End If
        If String.IsNullOrEmpty(username) Then
            username = JwtParser.GetClaimField(token.IdentityToken, "email")
        End If
        Return username
    End Function

    ''' <summary>
    ''' Sends a (potentially multipart) email using the authentication method in the parameters.
    ''' </summary>
    ''' <param name="connectionString">Necessary to load the settings from the SMTP* settings in the config table.</param>
    ''' <param name="message">The message to be sent, containing a subject, destination address and a body. You can also use attachments or html multipart bodies.</param>
    ''' <param name="smtpUser">For SMTP auth method only. This parameter can be used to override the default user under "SMTPUser" in the "Config" table.</param>
    ''' <param name="smtpPass">For SMTP auth method only. This parameter can be used to override the default password under "SMTPPassword" in the "Config" table.</param>
    ''' <param name="settings">The default settings when empty: Loaded from the config table.</param>
    ''' <param name="keyStore">The default keystore depends on the auth method: For Microsoft OAuth: table "Config" key "SMTPMicrosoftOAuth2Token"; For Google OAuth: table "Config" key "SMTPGoogleOAuth2Token"</param>
    ''' <returns></returns>
    Public Shared Async Function SendAsync(connectionString As String, message As MailMessage, Optional smtpUser As String = Nothing, Optional smtpPass As String = Nothing, Optional settings As SettingsContainer = Nothing, Optional keyStore As OAuth2KeyStore = Nothing) As Task(Of Task)
        settings = If(settings, SettingsContainer.Load(connectionString))
        Dim api As OAuth2ApiBase = GetApi(settings.EmailAuthMethod)
        keyStore = If(keyStore, GetKeyStore(settings.EmailAuthMethod, connectionString))
        If keyStore IsNot Nothing AndAlso keyStore.Token Is Nothing Then
            ' If relevant, keystore needs to already have token
            Throw New ApplicationException("No token found in key store. Please authorize first.")
        End If
        Await GetMailSender(settings, api, keyStore, smtpUser, smtpPass).SendMailAsync(message, False, Nothing)
        Return Task.FromResult(True)
    End Function

    Public Shared Async Function SendDraftAsync(connectionString As String, message As MailMessage, Optional smtpUser As String = Nothing, Optional smtpPass As String = Nothing, Optional settings As SettingsContainer = Nothing, Optional keyStore As OAuth2KeyStore = Nothing) As Task(Of Task)
        settings = If(settings, SettingsContainer.Load(connectionString))
        Dim api As OAuth2ApiBase = GetApi(settings.EmailAuthMethod)
        keyStore = If(keyStore, GetKeyStore(settings.EmailAuthMethod, connectionString))
        If keyStore IsNot Nothing AndAlso keyStore.Token Is Nothing Then
            ' If relevant, keystore needs to already have token
            Throw New ApplicationException("No token found in key store. Please authorize first.")
        End If
        Await GetMailSender(settings, api, keyStore, smtpUser, smtpPass).SendMailAsync(message, True, Nothing)
        Return Task.FromResult(True)
    End Function

End Class
