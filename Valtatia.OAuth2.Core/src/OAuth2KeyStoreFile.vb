Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Public Class OAuth2KeyStoreFile
    Inherits OAuth2KeyStore

    Private _token As OAuth2Token

    Public Property StorageFile As String

    Public Property EncryptionCipher As CipherType = CipherType.DES
    ' Placeholder: supply the real key
    Public Property EncryptionKey As Byte() = New Byte() {0, 0, 0, 0, 0, 0, 0, 0}
    ' Placeholder: supply the real IV
    Public Property EncryptionIV As Byte() = New Byte() {0, 0, 0, 0, 0, 0, 0, 0}

    Public Overrides Property Token As OAuth2Token
        Get
            If _token Is Nothing Then
                _token = ReadToken()
            End If

            Return _token
        End Get
        Set(value As OAuth2Token)
            _token = value
            WriteToken(value)
        End Set
    End Property

    Public Overrides ReadOnly Property IsExpired As Boolean
        Get
            Dim oToken As OAuth2Token = Token
            Return oToken Is Nothing OrElse oToken.IsExpiring
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(storageFile As String)
        Me.StorageFile = storageFile
    End Sub

    Private Function ReadToken() As OAuth2Token
        Dim strStorageFile As String = Me.StorageFile
        Dim strStorageFileBackup As String = strStorageFile + ".bak"

        Try
            Dim arrCipherText As Byte()
            If File.Exists(strStorageFile) Then
                arrCipherText = ReadFileWithRetry(strStorageFile)
            ElseIf File.Exists(strStorageFileBackup) Then
                ' If the main file doesn't exist but the backup does, use the backup.
                ' This also covers the case that saving the main file failed but the backup was already updated successfully.
                arrCipherText = ReadFileWithRetry(strStorageFileBackup)
            Else
                ' No storage file could be used, so no token is available yet.
                Return Nothing
            End If

            Dim arrPlainText As Byte() = Decrypt(arrCipherText)
            Return OAuth2Token.Deserialize(Encoding.UTF8.GetString(arrPlainText))
        Catch ex As Exception
            If File.Exists(strStorageFileBackup) AndAlso strStorageFile <> strStorageFileBackup Then
                ' All other attempts to read the token failed, so try the backup file as a final fallback.
                ' This mainly is the case when the token file is present, but the stored token couldn't be decrypted.
                ' This can happen when the token file was written on a different machine and therefore can't be decrypted now.
                Try
                    Dim arrCipherText As Byte() = ReadFileWithRetry(strStorageFileBackup)
                    Dim arrPlainText As Byte()
                    Try
                        arrPlainText = Decrypt(arrCipherText)
                    Catch
                        Return Nothing
                    End Try

                    Return OAuth2Token.Deserialize(Encoding.UTF8.GetString(arrPlainText))
                Catch
                    ' Ignore exceptions, the original exception is more useful
                End Try
            End If
        End Try

        ' Returning nothing results in the error message for a signed-out user, which is a reasonable fallback (but not optimal) in this case.
        Return Nothing
    End Function

    Private Sub WriteToken(token As OAuth2Token)
        Dim strStorageFile As String = Me.StorageFile
        Dim strStorageFileTemporary As String = strStorageFile + ".tmp"
        Dim strStorageFileBackup As String = strStorageFile + ".bak"

        Try
            Directory.CreateDirectory(Path.GetDirectoryName(strStorageFile))

            If token Is Nothing Then
                If File.Exists(strStorageFile) Then
                    File.Delete(strStorageFile)
                End If

                If File.Exists(strStorageFileBackup) Then
                    File.Delete(strStorageFileBackup)
                End If
            Else
                Dim arrPlainText As Byte() = Encoding.UTF8.GetBytes(token.Serialize)
                Dim arrCipherText As Byte() = Encrypt(arrPlainText)

                ' Write to the temporary file first and then replace the token file.
                ' This ensures the token file remains valid all the time,
                ' which is especially important if it is accessed by multiple processes at the same time.
                WriteFileWithRetry(strStorageFileTemporary, arrCipherText)

                If File.Exists(strStorageFile) Then
                    Dim guidBackup As Guid = Guid.NewGuid()
                    File.Move(strStorageFile, strStorageFile + $".{guidBackup}")

                    Try
                        File.Delete(strStorageFile)
                        File.Move(strStorageFileTemporary, strStorageFile)
                        File.Delete(strStorageFile + $".{guidBackup}")
                    Catch
                        ' Restore previous token if the new token cannot be stored
                        File.Move(strStorageFile + $".{guidBackup}", strStorageFile)
                        Throw
                    End Try
                Else
                    File.Move(strStorageFileTemporary, strStorageFile)
                End If

                ' Write a backup copy to support recovery from failed read attempts
                File.Copy(strStorageFile, strStorageFileBackup, True)

                If File.Exists(strStorageFileTemporary) Then
                    File.Delete(strStorageFileTemporary)
                End If
            End If
        Catch ex As Exception
            If File.Exists(strStorageFileTemporary) Then
                Try
                    File.Delete(strStorageFileTemporary)
                Catch
                    ' Ignore exceptions, the original exception is more useful
                End Try
            End If

            Throw New ApplicationException($"Failed to save OAuth2 token: {ex.Message}", ex)
        End Try
    End Sub

    Private Shared Function ReadFileWithRetry(filePath As String) As Byte()
        Const MAX_RETRIES As Integer = 3
        Dim iDelay As Integer = 100

        For i = 1 To MAX_RETRIES
            Try
                Return File.ReadAllBytes(filePath)
            Catch ex As IOException When i < MAX_RETRIES
                Thread.Sleep(iDelay)
                iDelay *= 2
            End Try
        Next

        ' Last attempt, let any exception propagate
        Return File.ReadAllBytes(filePath)
    End Function

    Private Shared Sub WriteFileWithRetry(filePath As String, content As Byte())
        Const MAX_RETRIES As Integer = 3
        Dim iDelay As Integer = 100

        For i = 1 To MAX_RETRIES
            Try
                File.WriteAllBytes(filePath, content)
                Return
            Catch ex As IOException When i < MAX_RETRIES
                Thread.Sleep(iDelay)
                iDelay *= 2
            End Try
        Next

        ' Last attempt, let any exception propagate
        File.WriteAllBytes(filePath, content)
    End Sub

    Private Function Encrypt(plainText As Byte()) As Byte()
        If plainText Is Nothing OrElse plainText.Length() = 0 Then
            Return plainText
        End If

        Using cipher As SymmetricAlgorithm = GetCipher()
            Using encryptor As ICryptoTransform = cipher.CreateEncryptor
                Using memoryStream As New MemoryStream()
                    Using cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
                        cryptoStream.Write(plainText, 0, plainText.Length)
                        cryptoStream.FlushFinalBlock()
                        cryptoStream.Close()
                    End Using

                    Return memoryStream.ToArray()
                End Using
            End Using
        End Using
    End Function

    Private Function Decrypt(cipherText As Byte()) As Byte()
        If cipherText Is Nothing OrElse cipherText.Length() = 0 Then
            Return cipherText
        End If

        Using cipher As SymmetricAlgorithm = GetCipher()
            Using decryptor As ICryptoTransform = cipher.CreateDecryptor
                Using memoryStream As New MemoryStream()
                    Using cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Write)
                        cryptoStream.Write(cipherText, 0, cipherText.Length)
                        cryptoStream.FlushFinalBlock()
                        cryptoStream.Close()
                    End Using

                    Return memoryStream.ToArray()
                End Using
            End Using
        End Using
    End Function

    Private Function GetCipher() As SymmetricAlgorithm
        Dim eCipher As SymmetricAlgorithm
        Select Case EncryptionCipher
            Case CipherType.DES
                eCipher = New DESCryptoServiceProvider()
            Case CipherType.TripleDES
                eCipher = New TripleDESCryptoServiceProvider()
            Case CipherType.AES
                eCipher = New AesCryptoServiceProvider()
            Case Else
                Throw New InvalidOperationException($"Unsupported cipher type: {EncryptionCipher}")
        End Select

        eCipher.Key = EncryptionKey
        eCipher.IV = EncryptionIV

        Return eCipher
    End Function

    Public Enum CipherType
        DES = 0
        TripleDES = 1
        AES = 2
    End Enum
End Class
