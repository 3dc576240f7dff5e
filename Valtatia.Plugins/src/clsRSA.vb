Option Strict On
Option Explicit On
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text

''' <summary>Provides methods to use cryptography</summary>
Public Class clsRSA
    ''' <summary>Encrypts password using user's RSA public key</summary>
    ''' <param name="strBase64Asn1DerRsaPublicKey"></param>
    ''' <param name="strPassword"></param>
    ''' <remarks>User's RSA Public key is coded in Base64 encoded X.509 SubjectPublicKeyInfo format
    ''' </remarks>
    Public Shared Function EncryptPassword(ByVal strBase64Asn1DerRsaPublicKey As String, ByVal strPassword As String) As String
        Dim abytText() As Byte = (New UTF8Encoding(False)).GetBytes(strPassword)
        Dim rpKey As RSAParameters = LoadPublicKey(strBase64Asn1DerRsaPublicKey)
        Return Convert.ToBase64String(EncryptWithPublicKey(abytText, rpKey))
    End Function

    ' Encripts data using RSA public key
    Public Shared Function EncryptWithPublicKey(ByVal abytPlaintext() As Byte, ByVal rpPublicKey As RSAParameters) As Byte()
        Using rsaAlgorithm As RSA = RSA.Create
            rsaAlgorithm.ImportParameters(rpPublicKey)
            Return rsaAlgorithm.Encrypt(abytPlaintext, RSAEncryptionPadding.Pkcs1)
        End Using
    End Function

    ''' <summary>Loads RSA public key</summary>
    ''' <param name="strBase64Asn1DerRsaPublicKey"></param>
    ''' <remarks>Loads RSA public key from its Base64 ASN.1 DER representation</remarks>
    Public Shared Function LoadPublicKey(ByVal strBase64Asn1DerRsaPublicKey As String) As RSAParameters
        ' Raw data
        Dim abytDer() As Byte = Convert.FromBase64String(strBase64Asn1DerRsaPublicKey)

        ' Structure is
        ' SEQUENCE (2 elements) 30 , length = .. 
        ' ... SEQUENCE (2 elements) 30 , length = ..
        ' ....... OBJECT ID 06
        ' ....... NULL 05
        ' ... BIT STRING 03
        '       0x00
        '       0x30, length = ..
        '          INTEGER 02 - Modulus
        '          INTEGER 02 - Exponent

        ' Try to parse it only with BER/DER readers

        ' Root level, first sequence
        Dim objDerReader As New Asn1DerReader(abytDer)
        ' Get complete outer sequence, it is first and last element
        Dim objDerValue As Asn1DerReader.DerValue = objDerReader.ReadNextValue()
        ' Get inner sequence containing algorithm details and bit string containing key
        Dim objInnerReader As New Asn1DerReader(objDerValue.RawValue)
        Dim objInnerValue As Asn1DerReader.DerValue = objInnerReader.ReadNextValue()
        Dim objBitStringValue As Asn1DerReader.DerValue = objInnerReader.ReadNextValue()
        ' Get sequence containing key type ID and parameter
        Dim objKeyTypeReader As New Asn1DerReader(objInnerValue.RawValue)
        Dim objKeyTypeValue As Asn1DerReader.DerValue = objKeyTypeReader.ReadNextValue()
        ' Get OID
        objKeyTypeReader.ReadNextValue()
        Dim strOID As String = Asn1DerReader.GetOidFromDerValue(objKeyTypeValue.RawValue).Value
        ' Get bit string containing exact key
        Dim objKeyReader As New Asn1DerReader(objBitStringValue.RawValue)
        objKeyReader.SkipByte()
        Dim objKeyValue As Asn1DerReader.DerValue = objKeyReader.ReadNextValue()
        Dim objKeyDetailsReader As New Asn1DerReader(objKeyValue.RawValue)
        ' Get modulus
        Dim objModulusValue As Asn1DerReader.DerValue = objKeyDetailsReader.ReadNextValue()
        ' Get exponent
        Dim objExponentValue As Asn1DerReader.DerValue = objKeyDetailsReader.ReadNextValue()

        ' Return RSA parameters
        Return New RSAParameters() With {
            .Modulus = (From byt As Byte In objModulusValue.RawValue Skip 1).ToArray,
            .Exponent = objExponentValue.RawValue
        }
    End Function
End Class
