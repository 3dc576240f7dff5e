''' <summary>
''' Carries an authorization response's code and state, set once through a Friend constructor so
''' only this assembly can create instances.
''' </summary>
Public Class OAuth2AuthorizeResponse
    Public ReadOnly Property Code As String
    Public ReadOnly Property State As String

    Friend Sub New(strCode As String, strState As String)
        _Code = strCode
        _State = strState
    End Sub
End Class
