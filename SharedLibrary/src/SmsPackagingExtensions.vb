Imports System.Runtime.CompilerServices

''' <summary>
''' Helpers for SMS product packaging records.
''' </summary>
Public Module SmsPackagingExtensions

    ''' <summary>
    ''' The packaging's description, or its ID when it has no description.
    ''' </summary>
    <Extension>
    Public Function DisplayName(smsPackaging As DbSmsProductPackaging) As String
        Return If(String.IsNullOrWhiteSpace(smsPackaging.ProductPackaging), smsPackaging.ProductPackagingID.ToString(), smsPackaging.ProductPackaging)
    End Function

End Module
