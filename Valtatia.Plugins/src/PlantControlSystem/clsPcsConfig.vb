Imports Valtatia.Logging

Namespace PlantControlSystem
''' <summary>
''' Reads and writes keyed settings in the Config table through a connection the caller has opened
''' and owns.
''' </summary>
Public Class clsPcsConfig

#Region " Methods "

    ''' <summary>
    ''' Retrieves the value of the configuration value with the key strKey
    ''' </summary>
    ''' <param name="sqlConn">sql connection to pcs</param>
    ''' <param name="strKey">Key the key of the config value that we want to return</param>
    Friend Shared Function GetValue(sqlConn As SqlClient.SqlConnection, strKey As String) As String
        ' Returns Nothing when the key is absent and never creates it, unlike the overload that
        ' takes a default. If a key is duplicated, the last row read wins.
        Dim strResult As String = Nothing

        Using sqlCmd As System.Data.SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT fldConfigValue FROM Config WHERE (fldConfigKey = @fldConfigKey)", sqlConn, Nothing)
            sqlCmd.Parameters.AddWithValue("@fldConfigKey", strKey)
            Using dtrResults As System.Data.SqlClient.SqlDataReader = sqlCmd.ExecuteReader
                Do While dtrResults.Read
                    strResult = dtrResults("fldConfigValue")
                Loop
                dtrResults.Close()
            End Using
        End Using

        Return strResult
    End Function

    ''' <summary>
    ''' Retrieves the value of the configuration value with the key strKey and creates the 
    ''' new config value with the key strKey and default value strDefaultValue if it doesn't exist.
    ''' </summary>
    ''' <param name="sqlConn">sql connection to pcs</param>
    ''' <param name="strKey">key of the config value we want to return</param>
    ''' <param name="strDefaultValue">default value to be used if the config value doesn't exist</param>
    ''' <param name="strConfigurationDescription">Description of the config value</param>
    Friend Shared Function GetValue(sqlConn As SqlClient.SqlConnection, _
     ByVal strKey As String, _
     ByVal strDefaultValue As String, _
     Optional ByVal strConfigurationDescription As String = "") As String
        Dim strValue As String = Nothing

        ' first try to get the value for this config key
        Using sqlCmd As System.Data.SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT fldConfigValue FROM Config WHERE (fldConfigKey = @fldConfigKey)", sqlConn, Nothing)
            sqlCmd.Parameters.AddWithValue("@fldConfigKey", strKey)
            Using dtrResults As System.Data.SqlClient.SqlDataReader = sqlCmd.ExecuteReader
                Do While dtrResults.Read
                    strValue = dtrResults("fldConfigValue")
                Loop
                dtrResults.Close()
            End Using
        End Using

        ' if we couldn't find the config value - create it
        If strValue Is Nothing Then
            ' create new record
            Insert(sqlConn, strKey, strDefaultValue, strConfigurationDescription)

            ' set the value to be the default value passed in
            strValue = strDefaultValue
        End If

        Return strValue
    End Function

    ''' <summary>
    ''' Updates the record in the table "CONFIG".
    ''' </summary>
    ''' <param name="scConnection">The System.Data.SqlClient.SqlConnection to execute the query with.</param>
    ''' <param name="strfldConfigKey">The key of the record to update.</param>
    ''' <param name="aspParams">A variable-length System.Data.SqlClient.SqlParameter array containing the properties to update.</param>
    Friend Shared Sub Update(ByVal scConnection As System.Data.SqlClient.SqlConnection, _
        ByVal strfldConfigKey As String, _
        ByVal ParamArray aspParams() As System.Data.SqlClient.SqlParameter)

        ' Each parameter name, minus its leading @, must equal a column name, so @fldConfigValue
        ' yields "[fldConfigValue] = @fldConfigValue". A name without @ is rejected before any SQL
        ' runs. With no parameters the SET clause is empty and the statement fails, and the
        ' failure surfaces as ApplicationException.
        Dim lstSqlUpdateParts As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)

        Try

            For Each spParam As System.Data.SqlClient.SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' TrimStart removes every leading @, so "@@x" also maps to column [x].
                    lstSqlUpdateParts.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
                End If
            Next

            Using cmdUpdate As System.Data.SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE [CONFIG]" & _
                        " SET " & String.Join(", ", lstSqlUpdateParts.ToArray) & _
                        " WHERE [fldConfigKey] = @fldConfigKey", scConnection, Nothing)


                cmdUpdate.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar).Value = strfldConfigKey

                ' AddRange throws if a parameter is already attached to another command, so
                ' callers need fresh SqlParameter objects for each call. A parameter named
                ' @fldConfigKey would clash with the key parameter added above.
                cmdUpdate.Parameters.AddRange(aspParams)


                cmdUpdate.ExecuteNonQuery()

            End Using

        Catch ex As System.Exception
            Throw New System.ApplicationException("clsPCSCONFIG.Update: Error updating record in table ""CONFIG"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region " Inserting Methods "

    ''' <summary>
    ''' Inserts a new record into the table "CONFIG".
    ''' </summary>
    ''' <param name="scConnection">The System.Data.SqlClient.SqlConnection to execute the query with.</param>
    ''' <param name="strfldConfigKey">The key of the config value.</param>
    ''' <param name="strfldConfigValue">The config value.</param>
    ''' <param name="strConfigDescription">The description of the config value.</param>
    Friend Shared Sub Insert(ByVal scConnection As System.Data.SqlClient.SqlConnection, _
     ByVal strfldConfigKey As String, _
     ByVal strfldConfigValue As String, _
     ByVal strConfigDescription As String)
        ' Unlike Update, failures here are only logged, so callers cannot tell that the row was
        ' not written.
        Try

            Using cmdInsert As System.Data.SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO [CONFIG] ([fldConfigKey], " & _
             "[fldConfigValue], [ConfigDescription]) VALUES (@fldConfigKey, @fldConfigValue, @ConfigDescription)", scConnection, Nothing)


                cmdInsert.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar).Value = strfldConfigKey

                If strfldConfigValue Is Nothing Then
                    cmdInsert.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar).Value = strfldConfigValue
                End If


                If strConfigDescription Is Nothing Then
                    cmdInsert.Parameters.Add("@ConfigDescription", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@ConfigDescription", SqlDbType.NVarChar).Value = strConfigDescription
                End If


                cmdInsert.ExecuteNonQuery()

            End Using

        Catch ex As System.Exception
            Log.LogError(ex.ToString)
        End Try

    End Sub

#End Region

End Class
End Namespace
