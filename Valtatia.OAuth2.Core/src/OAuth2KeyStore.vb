''' <summary>
''' Keeps one OAuth2 token between runs. OAuth2KeyStoreFile and OAuth2KeyStoreDatabase say where.
''' </summary>
Public MustInherit Class OAuth2KeyStore

    ''' <summary>
    ''' The stored token, or Nothing when none is stored. Setting it saves it; Nothing removes it.
    ''' </summary>
    Public MustOverride Property Token As OAuth2Token

    ''' <summary>
    ''' True when there is no token or it is about to expire.
    ''' </summary>
    Public MustOverride ReadOnly Property IsExpired As Boolean
End Class
