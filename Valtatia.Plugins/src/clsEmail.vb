Imports Valtatia.Logging
Imports System.Net.Mail
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates


Public Class clsEmail
    ' ==================================================================================================================
    'Description    :   Send Email
    ' ==================================================================================================================

#Region "Private Variables"


    Private mCSP As SymmetricAlgorithm          'symmetric encryption storage provides
    Dim ByteConverter As New System.Text.ASCIIEncoding
    Private mCSPKey() As Byte        'symmetric encryption keys
    Private mCSPIV() As Byte


#End Region

#Region "Constructors"


    Public Sub New()
        MyBase.New()

        ' ******** 1. CSP key arrays ********
        'same key values are used for both type of CSP algorythm
        mCSPKey = ByteConverter.GetBytes("KEY_HERE")    'Note: Keys & IV must be as many bytes as encryption methods requires; 
        'DES uses 8bytes while TripleDES uses 24bytes
        mCSPIV = ByteConverter.GetBytes("IV__HERE")

    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    '''     Send email
    ''' </summary>
    ''' <param name="strSMTPServer">SMTP Server name</param>
    ''' <param name="strSMTPUser">SMPT user name. Leave it empty string if no user name is required</param>
    ''' <param name="strSMTPPassword">SMTP user password. Leave it empty string if no user password is required</param>
    ''' <param name="strPort">SMTP Server port number</param>
    ''' <param name="strFrom">Sender email address</param>
    ''' <param name="strTo">Receipietn email address</param>
    ''' <param name="strSubject">Email subject</param>
    ''' <param name="strBody">Email body</param>
    ''' <param name="arrAttachment">List of file names with path for email attachments</param>
    ''' <remarks></remarks>
    Public Shared Function SendEmailMail(ByVal strSMTPServer As String, ByVal strSMTPUser As String, ByVal strSMTPPassword As String, ByVal strPort As String, ByVal blnEnableSsl As Boolean, ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, ByVal strBody As String, ByVal ParamArray arrAttachment() As String)
        Dim objSMTPClient As SmtpClient
        Dim strCCEmail As String = "."
        Dim lngPort As Integer
        Dim blnResult As Boolean = True

        Try

            'Get port value
            lngPort = CInt(strPort)

            'Send email
            objSMTPClient = New SmtpClient(strSMTPServer, lngPort)

            Using objEmailMessage As New MailMessage
                objEmailMessage.From = New System.Net.Mail.MailAddress(strFrom)
                If InStr(strCCEmail, "@", CompareMethod.Text) > 0 Then objEmailMessage.CC.Add(strCCEmail)

                objEmailMessage.To.Add(strTo)
                objEmailMessage.Subject = strSubject
                objEmailMessage.Body = strBody
                objEmailMessage.IsBodyHtml = False

                For Each strFile As String In arrAttachment
                    objEmailMessage.Attachments.Add(New Attachment(strFile))
                Next

                objSMTPClient.EnableSsl = blnEnableSsl

                If String.IsNullOrEmpty(strSMTPUser) Or String.IsNullOrEmpty(strSMTPPassword) Then
                    objSMTPClient.Credentials = New NetworkCredential
                Else
                    objSMTPClient.Credentials = New NetworkCredential(strSMTPUser, strSMTPPassword)
                End If

                Try
                    objSMTPClient.Send(objEmailMessage)
                Catch ex As Exception
                    Call Log.LogError(ex.ToString())
                    blnResult = False
                End Try

            End Using

        Catch ex As Exception
            Log.LogError("Exception Number: " & Err.Number.ToString() & vbCrLf & vbCrLf & "Exception Information :" & ex.ToString())
            blnResult = False
        End Try

        Return blnResult

    End Function

    ''' <summary>
    '''     Send email
    ''' </summary>
    ''' <param name="strSMTPServer">SMTP Server name</param>
    ''' <param name="strSMTPUser">SMPT user name. Leave it empty string if no user name is required</param>
    ''' <param name="strSMTPPassword">SMTP user password. Leave it empty string if no user password is required</param>
    ''' <param name="strPort">SMTP Server port number</param>
    ''' <param name="strFrom">Sender email address</param>
    ''' <param name="strTo">Receipietn email address</param>
    ''' <param name="strSubject">Email subject</param>
    ''' <param name="strBody">Email body</param>
    ''' <param name="arrAttachment">List of file names with path for email attachments</param>
    ''' <remarks></remarks>
    Public Shared Function SendEmailHtml(ByVal strSMTPServer As String, ByVal strSMTPUser As String, ByVal strSMTPPassword As String, ByVal strPort As String, ByVal blnEnableSsl As Boolean, ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, ByVal strBody As String, ByVal blnIsHtml As Boolean, ByVal ParamArray arrAttachment() As String)
        Dim objSMTPClient As SmtpClient
        Dim strCCEmail As String = "."
        Dim lngPort As Integer
        Dim blnResult As Boolean = True

        Try

            'Get port value
            lngPort = CInt(strPort)

            'Send email
            objSMTPClient = New SmtpClient(strSMTPServer, lngPort)

            Using objEmailMessage As New MailMessage
                objEmailMessage.From = New System.Net.Mail.MailAddress(strFrom)
                If InStr(strCCEmail, "@", CompareMethod.Text) > 0 Then objEmailMessage.CC.Add(strCCEmail)

                objEmailMessage.To.Add(strTo)
                objEmailMessage.Subject = strSubject
                objEmailMessage.Body = strBody
                objEmailMessage.IsBodyHtml = blnIsHtml

                For Each strFile As String In arrAttachment
                    objEmailMessage.Attachments.Add(New Attachment(strFile))
                Next

                objSMTPClient.EnableSsl = blnEnableSsl

                If String.IsNullOrEmpty(strSMTPUser) Or String.IsNullOrEmpty(strSMTPPassword) Then
                    objSMTPClient.Credentials = New NetworkCredential
                Else
                    objSMTPClient.Credentials = New NetworkCredential(strSMTPUser, strSMTPPassword)
                End If

                Try
                    objSMTPClient.Send(objEmailMessage)
                Catch ex As Exception
                    Call Log.LogError(ex.ToString())
                    blnResult = False
                End Try

            End Using

        Catch ex As Exception
            Log.LogError("Exception Number: " & Err.Number.ToString() & vbCrLf & vbCrLf & "Exception Information :" & ex.ToString())
            blnResult = False
        End Try

        Return blnResult

    End Function

    ''' <summary>
    '''     Send email
    ''' </summary>
    ''' <param name="strSMTPServer">SMTP Server name</param>
    ''' <param name="strSMTPUser">SMPT user name. Leave it empty string if no user name is required</param>
    ''' <param name="strSMTPPassword">SMTP user password. Leave it empty string if no user password is required</param>
    ''' <param name="strPort">SMTP Server port number</param>
    ''' <param name="strFrom">Sender email address</param>
    ''' <param name="strTo">Receipietn email address</param>
    ''' <param name="strSubject">Email subject</param>
    ''' <param name="strBody">Email body</param>
    ''' <remarks></remarks>
    Public Shared Function SendEmailHtml(ByVal strSMTPServer As String, ByVal strSMTPUser As String, ByVal strSMTPPassword As String, ByVal strPort As String, ByVal blnEnableSsl As Boolean, ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, ByVal strBody As String)
        Dim objSMTPClient As SmtpClient
        Dim strCCEmail As String = "."
        Dim lngPort As Integer
        Dim blnResult As Boolean = True

        Try

            'Get port value
            lngPort = CInt(strPort)

            'Send email
            objSMTPClient = New SmtpClient(strSMTPServer, lngPort)

            Using objEmailMessage As New MailMessage
                objEmailMessage.From = New System.Net.Mail.MailAddress(strFrom)
                If InStr(strCCEmail, "@", CompareMethod.Text) > 0 Then objEmailMessage.CC.Add(strCCEmail)

                objEmailMessage.To.Add(strTo)
                objEmailMessage.Subject = strSubject
                objEmailMessage.Body = strBody
                objEmailMessage.IsBodyHtml = True

                objSMTPClient.EnableSsl = blnEnableSsl

                If String.IsNullOrEmpty(strSMTPUser) Or String.IsNullOrEmpty(strSMTPPassword) Then
                    objSMTPClient.Credentials = New NetworkCredential
                Else
                    objSMTPClient.Credentials = New NetworkCredential(strSMTPUser, strSMTPPassword)
                End If

                Try
                    objSMTPClient.Send(objEmailMessage)
                Catch ex As Exception
                    Call Log.LogError(ex.ToString())
                    blnResult = False
                End Try

            End Using

        Catch ex As Exception
            Log.LogError("Exception Number: " & Err.Number.ToString() & vbCrLf & vbCrLf & "Exception Information :" & ex.ToString())
            blnResult = False
        End Try

        Return blnResult

    End Function

    ''' <summary>
    '''     Encrypts passed string using DES algorythm, returns encrypted string representation
    ''' </summary>
    ''' <param name="strData">String that should be encrypted</param>
    ''' <returns></returns>
    ''' <remarks>Result is Base64 encoded so that it can be stored as text with no control character 
    ''' or can be passed as string via internet</remarks>
    Public Function DESEncryptString(ByVal strData As String) As String
        Try
            mCSP = SetEnc(False)
            mCSP.Key = mCSPKey
            mCSP.IV = mCSPIV

            Dim objTransformer As ICryptoTransform = mCSP.CreateEncryptor(mCSP.Key, mCSP.IV)
            'encryption
            Dim data() As Byte

            'convert secret data to array of bytes
            Dim uEncode As New System.Text.UTF8Encoding()
            data = uEncode.GetBytes(strData)

            'will hold encrypted data
            Dim CryptoStream As MemoryStream 'write string to memory
            CryptoStream = New MemoryStream()

            'setup encryption
            Dim Encryptor As New CryptoStream(CryptoStream, objTransformer, CryptoStreamMode.Write)

            'do encryption
            Encryptor.Write(data, 0, data.Length)

            'flush the data through the encryptor
            Encryptor.FlushFinalBlock()

            'close encryptor - no more data expected
            Encryptor.Close()

            'convert bytes to string so we can save it to property
            Return Convert.ToBase64String(CryptoStream.ToArray())

        Catch ex As Exception
            Call Log.LogError(ex.ToString)
        Finally

        End Try

    End Function

    ''' <summary>
    '''     Decrypts passed DES encoded data
    ''' </summary>
    ''' <param name="strData">String that should be decrypted</param>
    ''' <returns></returns>
    ''' <remarks>Takes in Base64 enocded string data</remarks>
    Private Function DESDecryptString(ByVal strData As String) As String
        Try
            mCSP = SetEnc(False)
            mCSP.Key = mCSPKey
            mCSP.IV = mCSPIV

            Dim objTransformer As ICryptoTransform = mCSP.CreateDecryptor(mCSP.Key, mCSP.IV)
            'allocate memory to hold encrypted data
            Dim data() As Byte = Convert.FromBase64String(strData)

            'decryption
            'this object will hold decrypted (or temporary encrypted) data
            Dim decryptedProductData As MemoryStream
            decryptedProductData = New MemoryStream()

            'will hold decryption layer
            Dim Decryptor As CryptoStream
            Decryptor = New CryptoStream(decryptedProductData, objTransformer, CryptoStreamMode.Write)

            'decrypt data
            Decryptor.Write(data, 0, data.Length)
            Decryptor.FlushFinalBlock()
            Decryptor.Close()

            Dim iUTF As New System.Text.UTF8Encoding
            'display decrypted string
            Return iUTF.GetString(decryptedProductData.ToArray())

        Catch ex As Exception
            Call Log.LogError(ex.ToString)
        Finally

        End Try

    End Function

    Private Function SetEnc(ByVal blnTripleDES As Boolean) As SymmetricAlgorithm
        Try

            If Not blnTripleDES Then

                'fetch DES object
                SetEnc = New DESCryptoServiceProvider
            Else
                'fetch 3DES object
                SetEnc = New TripleDESCryptoServiceProvider
            End If
        Catch ex As Exception
            Call Log.LogError(ex.ToString)
        Finally

        End Try

    End Function

    ''' <summary>
    '''     Certificate validation callback; accepts only certificates without policy errors
    ''' </summary>
    ''' <remarks></remarks>
    Public Function AlwaysAcceptCertificateCheck(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function


#End Region

End Class
