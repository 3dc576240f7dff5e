' Persists an OAuth token set as JSON in isolated storage scoped to user, domain and assembly. The
' constructor loads the file into the cached tokens. The getter returns that cache, and the setter
' replaces the cache and rewrites the file, so every assignment is saved at once.
Imports System.IO
Imports System.IO.IsolatedStorage
Imports Newtonsoft.Json

Namespace SalesForce.OAuth2
    Public Class SalesForceOAuthKeyService
        Implements ISalesForceOAuthKeyService
        ''' <summary>
        ''' The default file name, used only until the constructor replaces it with the caller's
        ''' name.
        ''' </summary>
        Private m_strTokensFile As String = "SalesForceTokens.json"
        ''' <summary>
        ''' Stays Nothing until a read succeeds or a value is assigned.
        ''' </summary>
        Private m_tokens As SalesForceOAuthTokens = Nothing

        '
        ' Constructors
        '
        Public Sub New(ByVal strTokenFileName As String)
            m_strTokensFile = strTokenFileName

            ' Loading here means OAuthResponse already reflects any saved tokens when construction
            ' returns.
            ReadFromFile()
        End Sub

        '
        ' Public interface implementation
        '
        Public Property OAuthResponse As SalesForceOAuthTokens Implements ISalesForceOAuthKeyService.OAuthResponse
            Get
                Return m_tokens
            End Get

            Set(ByVal value As SalesForceOAuthTokens)
                m_tokens = value

                SaveToFile()
            End Set
        End Property

        '
        ' Private members
        '
        Private Sub ReadFromFile()
            Try
                Using store As IsolatedStorageFile = IsolatedStorageFile.GetStore(IsolatedStorageScope.User Or IsolatedStorageScope.Domain Or IsolatedStorageScope.Assembly, Nothing, Nothing)

                    Using sourceFile As IsolatedStorageFileStream = New IsolatedStorageFileStream(m_strTokensFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Using reader As StreamReader = New StreamReader(sourceFile)
                            ' The whole file is read as one JSON document; keys map to properties
                            ' through the JsonProperty names on SalesForceOAuthTokens.
                            m_tokens = JsonConvert.DeserializeObject(Of SalesForceOAuthTokens)(reader.ReadToEnd())

                            reader.Close()
                        End Using

                        store.Dispose()
                        store.Close()
                End Using
                End Using
            Catch ex As FileNotFoundException
                ' Assigning through the property rather than the field also runs SaveToFile, so a
                ' missing file leads to a file being written that holds the serialized Nothing.
                OAuthResponse = Nothing
            End Try
        End Sub

        Private Sub SaveToFile()
            Using store As IsolatedStorageFile = IsolatedStorageFile.GetStore(IsolatedStorageScope.User Or IsolatedStorageScope.Domain Or IsolatedStorageScope.Assembly, Nothing, Nothing)
                Using targetFile As IsolatedStorageFileStream = New IsolatedStorageFileStream(m_strTokensFile, FileMode.OpenOrCreate, FileAccess.Write, store)
                    ' Truncation matters because OpenOrCreate keeps old bytes: writing 200
                    ' characters over a 300-character file would otherwise leave 100 stale
                    ' characters after the new JSON.
                    targetFile.SetLength(0)

                    Using writer As StreamWriter = New StreamWriter(targetFile)
                        writer.Write(JsonConvert.SerializeObject(m_tokens))

                        writer.Close()
                    End Using
                End Using

                store.Dispose()
                store.Close()
            End Using
        End Sub
    End Class
End Namespace
