Imports System.Data.SqlClient

''' <summary>
''' Keeps the token as JSON in one row of a key/value table, for example Config(fldConfigKey, fldConfigValue).
''' </summary>
Public Class OAuth2KeyStoreDatabase
    Inherits OAuth2KeyStore

    ''' <summary>
    ''' Cache filled by the first Get that finds a stored value, and replaced on every Set.
    ''' </summary>
    Private _token As OAuth2Token

    ''' <summary>
    ''' TableName, KeyColumn and ValueColumn are put into the SQL text inside brackets. Only
    ''' KeyValue and the token JSON travel as parameters.
    ''' </summary>
    Public Property ConnectionString As String
    Public Property TableName As String
    Public Property KeyColumn As String
    Public Property KeyValue As String
    Public Property ValueColumn As String

    Public Sub New(connectionString As String, tableName As String, keyColumn As String, keyValue As String, valueColumn As String)
        Me.ConnectionString = connectionString
        Me.TableName = tableName
        Me.KeyColumn = keyColumn
        Me.KeyValue = keyValue
        Me.ValueColumn = valueColumn
    End Sub

    ''' <summary>
    ''' While nothing is stored, _token stays Nothing, so each Get queries the table again.
    ''' </summary>
    Public Overrides Property Token As OAuth2Token
        Get
            If _token Is Nothing Then
                ' ExecuteScalar gives Nothing when no row matches and DBNull for a NULL column.
                ' TryCast turns DBNull into Nothing, so both cases mean no token.
                Dim strJson = TryCast(Execute($"SELECT [{ValueColumn}] FROM [{TableName}] WHERE [{KeyColumn}] = @key", Nothing, True), String)
                _token = If(String.IsNullOrEmpty(strJson), Nothing, OAuth2Token.Deserialize(strJson))
            End If

            Return _token
        End Get
        Set(value As OAuth2Token)
            _token = value
            ' Nothing becomes NULL in the row. The row is kept, and a later Get finds no token.
            Dim strJson As String = value?.Serialize
            ' Updates first. Zero rows changed means no row exists for KeyValue yet, so one is
            ' inserted.
            If CInt(Execute($"UPDATE [{TableName}] SET [{ValueColumn}] = @value WHERE [{KeyColumn}] = @key", strJson, False)) = 0 Then
                Execute($"INSERT INTO [{TableName}] ([{KeyColumn}], [{ValueColumn}]) VALUES (@key, @value)", strJson, False)
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property IsExpired As Boolean
        Get
            ' May query the database when nothing is cached yet.
            Dim oToken As OAuth2Token = Token
            Return oToken Is Nothing OrElse oToken.IsExpiring
        End Get
    End Property

    ''' <summary>
    ''' Runs one statement with @key and @value; returns the first value read, or the rows changed.
    ''' </summary>
    Private Function Execute(strSql As String, strValue As String, bRead As Boolean) As Object
        ' Each statement opens its own connection and closes it on return.
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Using comm As New SqlCommand(strSql, conn)
                comm.Parameters.AddWithValue("@key", KeyValue)
                ' SqlClient treats a parameter whose Value is Nothing as not supplied, so
                ' DBNull.Value is sent to store NULL. A SELECT ignores the unused @value.
                comm.Parameters.AddWithValue("@value", If(CObj(strValue), DBNull.Value))
                If bRead Then
                    Return comm.ExecuteScalar()
                End If
                ' Boxed Integer count of the rows changed, which the Token setter converts with
                ' CInt.
                Return comm.ExecuteNonQuery()
            End Using
        End Using
    End Function
End Class
