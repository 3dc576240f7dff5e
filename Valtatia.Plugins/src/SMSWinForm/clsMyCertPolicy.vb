Imports System.Security.Cryptography.X509Certificates

Namespace SMSWinForm

    ''' <summary>
    ''' Implements the ICertificatePolicy callback, which gets the platform's problem code for each
    ''' server certificate checked while this policy is installed.
    ''' </summary>
    Public Class clsMyCertPolicy
        Implements System.Net.ICertificatePolicy
        ''' <summary>
        ''' Accepts a certificate only when certificateProblem is 0.
        ''' </summary>
        Public Function CheckValidationResult(ByVal srvPoint As System.Net.ServicePoint, ByVal certificate As X509Certificate, ByVal request As System.Net.WebRequest, ByVal certificateProblem As Integer) As Boolean Implements System.Net.ICertificatePolicy.CheckValidationResult
            ' Any nonzero code rejects the certificate, and the request then fails; no kind of
            ' problem is let through.
            Return certificateProblem = 0
        End Function
    End Class

End Namespace
