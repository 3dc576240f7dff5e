' Contract for a service that holds a readable and writable SalesForceOAuthTokens value.
Option Strict On
Option Explicit On
Namespace SalesForce.OAuth2
    Public Interface ISalesForceOAuthKeyService
        Property OAuthResponse As SalesForceOAuthTokens
    End Interface
End Namespace
