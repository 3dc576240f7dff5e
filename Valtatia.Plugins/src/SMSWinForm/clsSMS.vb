' Looks up company IDs by account name in the CompanyAccount table and reads and writes key/value
' settings in the Config table, all through commands built by SqlCommandFactory.Create. Overloads
' take either an already open SqlConnection, which the caller owns, or a connection string, in
' which case the method opens and closes its own connection. Plain config reads return Nothing
' when the key is absent. Reads that take a default instead store that default through UpdateValue
' whenever the stored value is missing or empty, so the first read also writes. Option Compare
' Text makes VB string comparisons in this file case-insensitive, which the boolean readers depend
' on.
Option Compare Text

Imports System.Data.SqlClient

Namespace SMSWinForm
Public Class clsSMSCompanyAccount
    ''' <summary>
    ''' Runs an exact-name query on the caller's open connection and returns the matching CompanyID.
    ''' </summary>
    Friend Shared Function GetCompanyIDByAccountName _
        (ByVal sqlConn As SqlConnection, ByVal strCompanyAccountName As String) As Integer

        ' Sentinel returned when no account has this name; callers can tell it apart from a real
        ' ID only if IDs are never -1.
        Dim intCompanyAccountID = -1

        'Get Company ID from Company Account Name
        Using cmd1 As SqlCommand = SqlCommandFactory.Create( _
                    "SELECT CompanyID " & _
                    "FROM CompanyAccount " & _
                    "WHERE  (CompanyAccountName = @CompanyAccountName)", sqlConn, Nothing)

            cmd1.Parameters.AddWithValue("@CompanyAccountName", strCompanyAccountName)
            Using dr As SqlDataReader = cmd1.ExecuteReader()
                While dr.Read()
                    ' If several accounts share the name, each read overwrites the variable, so
                    ' the last row returned is the one kept.
                    intCompanyAccountID = dr(0)
                End While
                dr.Close()
            End Using
        End Using

        Return intCompanyAccountID

    End Function

    Friend Shared Function GetIDforFTPorder _
        (ByVal SqlConnection As SqlConnection, ByVal strDCNumber As String) As Integer

        ' Unlike GetCompanyIDByAccountName, a miss here returns 0 rather than -1.
        Dim intCompanyAccountID As Integer = 0

        'Get Company ID from Company Account Name
        Using cmd1 As SqlCommand = SqlCommandFactory.Create( _
                    "SELECT CompanyID " & _
                    "FROM CompanyAccount " & _
                    "WHERE (CompanyAccountName LIKE @CompanyAccountName) " & _
                    "ORDER BY CASE WHEN CompanyAccountName = @DCNumber THEN 1 ELSE 0 END", SqlConnection, Nothing)

            ' Prefix pattern: for "D12" the LIKE matches "D12", "D123" and "D12A"; any % or _
            ' inside strDCNumber also acts as a wildcard. Among non-exact matches the order is not
            ' fixed, so which one wins when there is no exact match is unspecified.
            cmd1.Parameters.AddWithValue("@CompanyAccountName", strDCNumber & "%")
            cmd1.Parameters.AddWithValue("@DCNumber", strDCNumber)
            Using dr As SqlDataReader = cmd1.ExecuteReader()
                While dr.Read()
                    ' The last row read wins. An exact name match is sorted last, so it wins over
                    ' the other prefix matches.
                    intCompanyAccountID = dr(0)
                End While
                dr.Close()
            End Using
        End Using

        Return intCompanyAccountID

    End Function

End Class

Public Class clsSMSConfig

    ''' <summary>
    ''' Plain read on an open connection with no default and no write-back; the last matching row
    ''' wins.
    ''' </summary>
    Public Shared Function GetValue(cnn As SqlConnection, strKey As String) As String

        ' Stays Nothing when no row matches, which is what callers see for a missing key.
        Dim strReturn As String

        'Get data reader
        Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create( _
            "SELECT fldConfigValue FROM Config WHERE (fldConfigKey = @fldConfigKey)", cnn, Nothing)
            'Set parameters
            cmd.Parameters.AddWithValue("@fldConfigKey", strKey)

            Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    strReturn = dr(0)
                End While
                dr.Close()
            End Using
        End Using

        Return strReturn

    End Function

    ''' <summary>
    ''' Read with default on the caller's open connection; TOP 1 makes ExecuteScalar return at most
    ''' one value.
    ''' </summary>
    Public Shared Function GetValue(ByVal cnn As SqlConnection, _
                                    ByVal strConfigKey As String, _
                                    ByVal strDefaultConfigValue As String) As String

        Dim strCommand As String
        Dim str As String

        'Set command string
        strCommand = "SELECT TOP 1 fldConfigValue " & _
                  "FROM [Config] " & _
                  " WHERE [fldConfigKey] = @fldConfigKey"

        'Create command
        Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strCommand, cnn, Nothing)
            'Set parameters
            cmd.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar).Value = strConfigKey

            'Execute query
            str = cmd.ExecuteScalar & ""
            ' Concatenating with "" turns a missing row or a null into an empty string, so an
            ' absent key and a key stored as "" are both treated as unset.
            If String.IsNullOrEmpty(str) Then
                ' Persists the default so later plain reads find it. Example: key absent, default
                ' "5" gives Count 0, an INSERT of "5", and "5" returned.
                UpdateValue(cnn, strConfigKey, strDefaultConfigValue)
                str = strDefaultConfigValue
            End If
        End Using

        'Return str
        Return str

    End Function

    'Update Config with Config key name and the value to be assigned
    Public Shared Sub UpdateValue(ByVal scConnection As SqlConnection, _
                                  ByVal strfldConfigKey As String, _
                                  ByVal strfldConfigValue As String)

        ' Upsert in two round trips: count rows for the key, then insert when the count is 0, or
        ' else update every row carrying that key.
        Try

            'Create string
            Dim strCommand As String = _
               "SELECT Count(fldConfigKey) " & _
               "FROM [Config] " & _
               " WHERE [fldConfigKey] = @fldConfigKey"


            Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strCommand, scConnection, Nothing)
                'Set parameters
                cmd.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar).Value = strfldConfigKey
                ' Both parameters are attached up front because the same command object is reused
                ' for the INSERT or UPDATE; the count query simply ignores @fldConfigValue.
                cmd.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar).Value = strfldConfigValue

                'Execute query and get return
                Dim intReturn As Integer = cmd.ExecuteScalar

                'If return is zero, insert new row. Otherwise, update existing row
                If intReturn = 0 Then
                    'Create command string
                    strCommand = _
                       "INSERT INTO Config (fldConfigKey,fldConfigValue) " & _
                       "VALUES(@fldConfigKey, " & _
                       "@fldConfigValue)"
                Else
                    'Create command string
                    strCommand = _
                       "UPDATE [Config] " & _
                       "SET [fldConfigValue] = @fldConfigValue " & _
                       "WHERE [fldConfigKey] = @fldConfigKey"
                End If

                ' Swapping CommandText keeps the parameters already bound.
                cmd.CommandText = strCommand
                cmd.ExecuteNonQuery()

            End Using

        Catch ex As Exception
            ' Any failure, including a closed connection, surfaces as ApplicationException with
            ' the original kept as InnerException.
            Throw New ApplicationException( _
               "clsSMSConfig.UpdateValue: Error updating record in table ""Config"": " & ex.Message, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Upsert that owns its connection: it opens one from the string, fills a DataSet to see
    ''' whether the key exists, then issues UPDATE or INSERT on that same connection.
    ''' </summary>
    Public Shared Sub SetConfigItem(strConnectionString As String, strConfigKey As String, strConfigValue As String)

        Try

            Dim strCommand As String
            Dim dsConfig As DataSet
            'Create command string
            strCommand = "SELECT fldConfigValue FROM Config WHERE fldConfigKey = @fldConfigKey"

            Using cnnConfig As New SqlConnection(strConnectionString)
                cnnConfig.Open()

                'Create command
                Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strCommand, _
                                                             cnnConfig, Nothing)
                    'Set parameters
                    cmd.Parameters.AddWithValue("@fldConfigKey", If(strConfigKey, String.Empty))

                    'Create and fill data set
                    Dim da As New SqlClient.SqlDataAdapter(cmd)
                    dsConfig = New DataSet
                    ' Only the row count of the first table is used to choose between update and
                    ' insert.
                    da.Fill(dsConfig, "tTable")
                End Using

                'If no rows in data set, insert new row. Otherwise, update existing row
                If dsConfig.Tables(0).Rows.Count > 0 Then
                    'Create command string
                    strCommand = "UPDATE Config " & _
                                    "SET fldConfigValue = @fldConfigValue " & _
                                    "WHERE fldConfigKey = @fldConfigKey"
                Else
                    'Create command string
                    strCommand = "INSERT INTO Config (fldConfigKey,fldConfigValue) " &
                        "VALUES(@fldConfigKey, " &
                        "@fldConfigValue)"
                End If

                'Create command and execute
                Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strCommand, _
                                                             cnnConfig, Nothing)
                    'Set parameters
                    cmd.Parameters.AddWithValue("@fldConfigKey", If(strConfigKey, String.Empty))
                    ' A Nothing key or value is stored as an empty string rather than NULL.
                    cmd.Parameters.AddWithValue("@fldConfigValue", If(strConfigValue, String.Empty))

                    'Execute command
                    cmd.ExecuteNonQuery()
                End Using

                cnnConfig.Close()
            End Using

        Catch ex As Exception
            ' Wrapping keeps the original exception as InnerException.
            Throw New ApplicationException("clsSMSCompany.SetConfigItem Error: " & ex.Message, ex)
        End Try

    End Sub
    'Insert a config key
    Public Shared Sub Insert( _
        ByVal scConnection As SqlConnection, _
        ByVal strfldConfigKey As String, _
        ByVal strfldConfigValue As String)

        ' Inserts without checking for an existing key, unlike UpdateValue, so a repeat call can
        ' add a duplicate row unless the table rejects it, in which case the error is wrapped
        ' below.
        Try

            'Create string
            Dim strCommand As String = _
                    "INSERT INTO [Config] " & _
                            "([fldConfigKey], [fldConfigValue]) " & _
                            "VALUES (@fldConfigKey, @fldConfigValue)"

            Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strCommand, scConnection, Nothing)
                'Set parameters
                cmd.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar).Value = strfldConfigKey
                cmd.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar).Value = strfldConfigValue

                'Execute command
                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Throw New ApplicationException( _
               "clsSMSConfig.Insert: Error inserting record to table ""Config"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same read-with-default logic as the open-connection overload, but on a connection it opens
    ''' itself.
    ''' </summary>
    Public Shared Function GetValue(ByVal strConnectionString As String, _
                                    ByVal strConfigKey As String, _
                                    ByVal strDefaultConfigValue As String) As String

        Dim strCommand As String
        Dim str As String

        'Set command string
        strCommand = "SELECT TOP 1 fldConfigValue " & _
                  "FROM [Config] " & _
                  " WHERE [fldConfigKey] = @fldConfigKey"

        'Create command
        Using cnnConfig As New SqlConnection(strConnectionString)
            cnnConfig.Open()
            Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strCommand, cnnConfig, Nothing)

                'Set parameters
                cmd.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar).Value = strConfigKey

                'Execute query
                str = cmd.ExecuteScalar & ""
                If String.IsNullOrEmpty(str) Then
                    ' The default is written on the same connection that was opened here, before
                    ' it is closed.
                    UpdateValue(cnnConfig, strConfigKey, strDefaultConfigValue)
                    str = strDefaultConfigValue
                End If
            End Using
            cnnConfig.Close()
        End Using

        'Return str
        Return str

    End Function

    ''' <summary>
    ''' Plain read that opens its own connection; no default is applied and nothing is written.
    ''' </summary>
    Public Shared Function GetValue(ByVal strConnectionString As String, _
                                    ByVal strConfigKey As String) As String

        'Create command string
        Dim strCommand As String = _
                "SELECT fldConfigValue " & _
                "FROM Config " & _
                "WHERE (fldConfigKey = @fldConfigKey)"
        ' Returned as Nothing when no row matches the key.
        Dim strReturn As String = Nothing

        'Create connection and command
        Using cnn As New SqlClient.SqlConnection(strConnectionString)
            Dim cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strCommand, cnn, Nothing)
            cnn.Open()

            'Set parameters
            cmd.Parameters.AddWithValue("@fldConfigKey", strConfigKey)

            'Get data reader
            Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
            ' If the key appears on more than one row, the last value read is returned.
            While dr.Read()
                'Populate field
                strReturn = dr(0)
            End While
            dr.Close() : cnn.Close()
        End Using

        Return strReturn

    End Function

    ''' <summary>
    ''' True only when the stored or defaulted value equals "TRUE" in any letter case. Example: key
    ''' absent, default "False" stores "False" and returns False.
    ''' </summary>
    Public Shared Function GetBooleanValue(ByVal strConnectionString As String, _
                                    ByVal strConfigKey As String, _
                                    ByVal strDefaultConfigValue As String) As Boolean
        Return UCase(GetValue(strConnectionString, strConfigKey, strDefaultConfigValue)) = "TRUE"

    End Function
    Public Shared Function GetBooleanValue(ByVal scConnection As SqlConnection, _
                               ByVal strConfigKey As String) As Boolean

        ' Uses the plain two-argument read, so a missing key yields False and nothing is stored.
        Return UCase(GetValue(scConnection, strConfigKey)) = "TRUE"

    End Function
End Class

End Namespace
