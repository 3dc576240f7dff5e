Imports System.Data.SqlClient

Namespace SMSWinForm
    ''' <summary>
    ''' Lookup and insert helpers for the Country table. All of them run their commands with no
    ''' transaction.
    ''' </summary>
    Public Class clsSMSCountry

        ''' <summary>
        ''' Returns the CountryID of the row whose name matches exactly, or Guid.Empty when none
        ''' does. With blnForceInsert, a missing name is added through Insert and that result is
        ''' returned.
        ''' </summary>
        Friend Shared Function GetID(ByVal sqlConn As SqlConnection, ByVal strCountryName As String, Optional ByVal blnForceInsert As Boolean = False) As System.Guid
            GetID = System.Guid.Empty
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
                                                "SELECT CountryID FROM [Country]" &
                                                " WHERE (CountryName = @CountryName) ", sqlConn, Nothing)
                sqlCmd.Parameters.AddWithValue("@CountryName", strCountryName).Value = strCountryName
                Using dr As SqlDataReader = sqlCmd.ExecuteReader
                    ' If several rows share the name, the last row read wins.
                    While dr.Read
                        GetID = dr.Item(0)
                    End While
                    ' The reader must be closed before Insert runs another command on this connection.
                    ' Without MARS, a second command fails while a reader is still open.
                    dr.Close()
                End Using
                ' force insert
                If GetID = System.Guid.Empty And blnForceInsert Then
                    ' Countries created by this lookup are always stored with CountryIsActive set
                    ' to False.
                    GetID = Insert(sqlConn, strCountryName, False)
                End If
            End Using
        End Function

#Region "clsSMSCountry Methods Insert"
        ''' <summary>
        ''' insert the record and returns the new ID
        ''' </summary>
        ''' <returns>Guid</returns>
        Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal strCountry As String, ByVal blnCountryIsActive As Boolean) As System.Guid
            Insert = System.Guid.Empty
            ' The insert is two commands: the INSERT, then a SELECT of the new row's CountryID by
            ' its name. The key is a uniqueidentifier that the table's default makes, not an
            ' identity, so @@Identity would not give it.
            Try
                ' ---------------------
                ' INSERT record SQL
                ' ---------------------
                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
                                "INSERT INTO [Country] ([CountryName], [CountryIsActive]" &
                                ") VALUES (@CountryName, @CountryIsActive" &
                                ")", scConnection, Nothing)

                    ' Add parameters
                    sqlCmd.Parameters.Add("@CountryName", SqlDbType.NVarChar).Value = strCountry
                    sqlCmd.Parameters.Add("@CountryIsActive", SqlDbType.Bit).Value = blnCountryIsActive

                    ' Execute the insert command
                    sqlCmd.ExecuteNonQuery()
                End Using

                ' ----------------------------------------
                ' Get the ID created for the new record
                ' ----------------------------------------
                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
                        "SELECT CountryID FROM [Country] WHERE (CountryName = @CountryName)", scConnection, Nothing)
                    sqlCmd.Parameters.Add("@CountryName", SqlDbType.NVarChar).Value = strCountry

                    ' Execute the query and get the new ID
                    Insert = sqlCmd.ExecuteScalar

                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsSMSCountry.Insert: Error inserting record to table ""Country"": " & ex.Message, ex)
            End Try

        End Function

        ''' <summary>
        ''' Insert a record with the specified identity
        ''' </summary>
        ''' <param name="scConnection">The database connection</param>
        ''' <param name="intCountryID">The intCountryID.</param>
        ''' <param name="strCountryName">The strCountryName</param>
        ''' <param name="blnCountryIsActive">The blnCountryIsActive.</param>
        ''' <remarks>Same as normal insert but uses specified identity</remarks>
        Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal intCountryID As Integer, ByVal strCountryName As String, ByVal blnCountryIsActive As Boolean)
            ' IDENTITY_INSERT is switched on, the row is written with the caller's CountryID, and
            ' the setting is switched off again, all in one batch. A CountryID that already exists
            ' fails, and the error is wrapped.
            Try
                ' ------------------------------------------
                ' SET IDENTITY_INSERT AND INSERT record SQL
                ' ------------------------------------------
                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
                                "SET IDENTITY_INSERT [Country] ON;" &
                                " INSERT INTO [Country] ([CountryID], [CountryName], [CountryIsActive]) VALUES (@CountryID, @CountryName, @CountryIsActive)" &
                                " SET IDENTITY_INSERT [Country] OFF;", scConnection, Nothing)

                    ' Add parameters
                    sqlCmd.Parameters.Add("@CountryID", SqlDbType.Int).Value = intCountryID
                    sqlCmd.Parameters.Add("@CountryName", SqlDbType.NVarChar).Value = strCountryName
                    sqlCmd.Parameters.Add("@CountryIsActive", SqlDbType.Bit).Value = blnCountryIsActive

                    ' Execute the command
                    sqlCmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsSMSCountry.Insert: Error inserting record to table ""Country"": " & ex.Message, ex)
            End Try

        End Sub
#End Region

    End Class
End Namespace
