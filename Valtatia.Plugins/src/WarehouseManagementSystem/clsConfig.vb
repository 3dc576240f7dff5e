' Reads and writes key/value settings in a Config table using parameterized SQL built by
' SqlCommandFactory. Update and Insert open and close their own connection from a connection
' string. GetValue and GetConfigValue run on a connection the caller has already opened, and they
' leave it open. Update and GetValue use the fldConfigKey/fldConfigValue columns, while Insert and
' GetConfigValue use ConfigKey/ConfigValue, so a value is found only by the reader that uses the
' same columns as its writer.
Imports Valtatia.Logging
Imports System.Data.SqlClient

Namespace WarehouseManagementSystem
Public Class clsConfig


    ''' <summary>
    ''' Returns True when at least one row with the key was changed. A missing key is not inserted,
    ''' so zero affected rows gives False. Any exception, including a failed connection open, is
    ''' logged and becomes False instead of reaching the caller.
    ''' </summary>
    Friend Shared Function Update(ByVal strConnectionString As String, ByVal strKey As String, ByVal strValue As String) As Boolean
        Dim strSQL As String
        Dim RetVal As Integer

        Try
            ' Stays 0 if anything throws before ExecuteNonQuery, which makes the final comparison
            ' return False.
            RetVal = 0
            strSQL = "UPDATE CONFIG SET fldConfigValue = @fldConfigValue WHERE (fldConfigKey = @fldConfigKey)"
            Using SqlConnection As New SqlConnection(strConnectionString)
                SqlConnection.Open()
                Using SqlCommand As SqlCommand = SqlCommandFactory.Create(strSQL, SqlConnection)
                    With SqlCommand
                        .Parameters.AddWithValue("@fldConfigKey", strKey)
                        .Parameters.AddWithValue("@fldConfigValue", strValue)

                        ' Every row sharing the key is updated, so two duplicates give a count of
                        ' 2, which still returns True.
                        RetVal = SqlCommand.ExecuteNonQuery()
                    End With
                End Using
                SqlConnection.Close()
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString())
        End Try

        Return (RetVal <> 0)
    End Function

    ''' <summary>
    ''' The connection must already be open and is not closed here. Every row is read and the last
    ''' non-NULL value wins, so with duplicate keys the result follows the reader's row order. No
    ''' matching row, or only NULL values, returns the empty string.
    ''' </summary>
    Friend Shared Function GetValue(ByVal SqlConnection As SqlConnection, ByVal strKey As String) As String
        Dim ReturnValue As String = ""
        Using SqlCommand As SqlCommand = SqlCommandFactory.Create("SELECT fldConfigValue FROM Config WHERE (fldConfigKey = @ConfigKey)", SqlConnection)
            SqlCommand.Parameters.AddWithValue("@ConfigKey", strKey)
            Using SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
                While SqlDataReader.Read()
                    If SqlDataReader(0) IsNot DBNull.Value Then
                        ReturnValue = CType(SqlDataReader(0), String)
                    End If
                End While
                SqlDataReader.Close()
            End Using
        End Using
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Works the same way as GetValue but reads the ConfigKey/ConfigValue columns, which are the
    ''' ones Insert writes.
    ''' </summary>
    Friend Shared Function GetConfigValue(ByVal SqlConnection As SqlConnection, ByVal strKey As String) As String
        Dim ReturnValue As String = ""
        Using SqlCommand As SqlCommand = SqlCommandFactory.Create("SELECT ConfigValue FROM Config WHERE (ConfigKey = @ConfigKey)", SqlConnection)
            SqlCommand.Parameters.AddWithValue("@ConfigKey", strKey)
            Using SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
                While SqlDataReader.Read()
                    If SqlDataReader(0) IsNot DBNull.Value Then
                        ReturnValue = CType(SqlDataReader(0), String)
                    End If
                End While
                SqlDataReader.Close()
            End Using
        End Using
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Has no Try block, so a failed open or a rejected insert reaches the caller as an exception,
    ''' unlike Update. The machine name is stored with the row but is not used by either reader
    ''' here.
    ''' </summary>
    Friend Shared Sub Insert(ByVal strConnectionString As String, ByVal strKey As String, ByVal strValue As String, ByVal strMachine As String)
        Dim strSQL As String

        strSQL = "INSERT INTO Config(ConfigKey, ConfigValue, ConfigMachine) VALUES (@ConfigKey, @ConfigValue, @ConfigMachine)"
        Using SqlConnection As New SqlConnection(strConnectionString)
            SqlConnection.Open()
            Using SqlCommand As SqlCommand = SqlCommandFactory.Create(strSQL, SqlConnection)
                SqlCommand.Parameters.AddWithValue("@ConfigKey", strKey)
                SqlCommand.Parameters.AddWithValue("@ConfigValue", strValue)
                SqlCommand.Parameters.AddWithValue("@ConfigMachine", strMachine)
                SqlCommand.ExecuteNonQuery()
            End Using
            SqlConnection.Close()
        End Using
    End Sub

End Class
End Namespace
