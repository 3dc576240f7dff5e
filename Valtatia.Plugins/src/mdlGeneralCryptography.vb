Imports System.IO
Imports System.Security.Cryptography

Module mdlGeneralCryptography


#Region "Variables"

    'crytography provider
    Private mCSP As SymmetricAlgorithm

    'create CSP Keys for 3DES and DES. keys are stores as strings for storage purposes. 
    Dim ByteConverter As New System.Text.ASCIIEncoding

    'symmetric encryption keys
    Private mCSPKey() As Byte = ByteConverter.GetBytes("KEY_HERE")
    Private mCSPIV() As Byte = ByteConverter.GetBytes("IV__HERE")

#End Region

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
            Throw ex
        Finally

        End Try

    End Function


    ''' <summary>
    '''     Decrypts passed DES encoded data
    ''' </summary>
    ''' <param name="strData">String that should be decrypted</param>
    ''' <returns></returns>
    ''' <remarks>Takes in Base64 enocded string data</remarks>
    Public Function DESDecryptString(ByVal strData As String) As String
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
            Throw ex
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
            Throw ex
        Finally

        End Try

    End Function

    ''' <summary>
    '''     Encrypts passed string using RSA algorythm, returns encrypted string representation
    ''' </summary>
    ''' <param name="strData">String that should be encrypted</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RSAEncrypt(ByVal strData As String) As String
        Try

            'convert secret data to array of bytes
            Dim iConvert As New System.Text.ASCIIEncoding
            Dim data() As Byte
            Dim result() As Byte
            Dim rsaTest As Security.Cryptography.RSACryptoServiceProvider

            data = iConvert.GetBytes(strData)
            rsaTest = New Security.Cryptography.RSACryptoServiceProvider()
            result = rsaTest.Encrypt(data, False)

            'convert bytes to string so we can save it to property
            Return iConvert.GetString(result)

        Catch ex As Exception
            Throw ex
        Finally

        End Try

    End Function

    ''' <summary>
    '''     Decrypts passed RSA encoded data
    ''' </summary>
    ''' <param name="strData">String that should be decrypted</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RSADecrypt(ByVal strData As String) As String
        Try

            'convert secret data to array of bytes
            Dim iConvert As New System.Text.ASCIIEncoding
            Dim data() As Byte
            Dim result() As Byte
            Dim rsaTest As Security.Cryptography.RSACryptoServiceProvider

            data = iConvert.GetBytes(strData)
            rsaTest = New Security.Cryptography.RSACryptoServiceProvider()
            result = rsaTest.Decrypt(data, False)

            'convert bytes to string so we can save it to property
            Return iConvert.GetString(result)

        Catch ex As Exception
            Throw ex
        Finally

        End Try

    End Function

End Module
