''' <summary>
''' An unset field defaults to NoAuth, since members count from zero.
''' </summary>
Public Enum SmtpAuthMethod
    NoAuth
    Plain
    MSOAuth2
    MSGraphAPI
    GoogleOAuth2
    ' The names the SMTPEmailMethod setting and EmailProcessor use.
    none = NoAuth
    oauth2_microsoft = MSOAuth2
    oauth2_google = GoogleOAuth2
End Enum

Public Enum EncryptionMethod
    None
    StartTLS
    SSL
End Enum
