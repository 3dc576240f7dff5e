' Provides shared database helpers for the Grade table: loading every row into a DataSet, testing
' whether a grade code exists, inserting a row and looking up a code by its description. Every
' method works on an open SqlConnection supplied by the caller and builds its command through
' SqlCommandFactory, so opening and closing the connection are left to the caller. GetDataSet and
' Insert rewrap failures in an ApplicationException that names the method and keeps the original
' as the inner exception, while Check and GetGradeCode let exceptions propagate unchanged.
Namespace PlantControlSystem
Public Class clsPCSGRADE

#Region " Methods "           

    ''' <summary>
    ''' Returns a dataset containing the records in the table "GRADE".
    ''' </summary>
    ''' <param name="scConnection">The System.Data.SqlClient.SqlConnection to execute the query with.</param>
    ''' <returns>A System.Data.Dataset containing the query results.</returns>
    Friend Shared Function GetDataSet(ByVal scConnection As System.Data.SqlClient.SqlConnection) As System.Data.DataSet

        Dim dtsToReturn As System.Data.DataSet

        Try

            Using cmdQuery As System.Data.SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [fldGradeCode], " & _
                    "[fldGradeDescription], " & _
                    "[fldGradeActive], " & _
                    "[fldSexCode], " & _
                    "[fldDentition], " & _
                    "[fldMinWeight], " & _
                    "[fldMaxWeight], " & _
                    "[fldSpecieCode], " & _
                    "[fldGradeTare]" & _
                    " FROM [Grade]", scConnection, Nothing)
                Using adpResults As New System.Data.SqlClient.SqlDataAdapter(cmdQuery)
                    dtsToReturn = New System.Data.DataSet
                    ' The table is named "Grade" inside the DataSet, so callers read it as
                    ' Tables("Grade"); an empty Grade table still yields that table with zero
                    ' rows.
                    adpResults.Fill(dtsToReturn, "Grade")
                End Using
            End Using

            Return dtsToReturn

        Catch ex As Exception
            ' The message prefix and the inner exception let a caller see both which helper failed
            ' and the original SQL error.
            Throw New System.ApplicationException("clsPCSGrade.GetDataSet: Error retrieving data from table ""Grade"": " & ex.Message, ex)
        End Try

    End Function

#End Region

#Region " Selecting Methods "

    ''' <summary>
    ''' Checks whether a record in the database matches the supplied grade code.
    ''' </summary>
    ''' <param name="cnn">The System.Data.SqlClient.SqlConnection to execute the query with.</param>
    ''' <param name="strGradeCode">The grade code to look for.</param>
    ''' <returns>True if a matching record exists.</returns>
    Friend Shared Function Check(ByVal cnn As System.Data.SqlClient.SqlConnection, _
     ByVal strGradeCode As String) As Boolean
        Dim bolReturnValue As Boolean = False

        ' LIKE rather than = means SQL wildcards in the argument are honoured: "A%" returns True
        ' if any grade code starts with A, and "_" matches any single character.
        Using cmdSelect As System.Data.SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT fldGradeCode FROM GRADE WHERE " & _
             "(fldGradeCode LIKE @fldGradeCode)", cnn, Nothing)
            cmdSelect.Parameters.AddWithValue("@fldGradeCode", strGradeCode)
            Using dtrResults As System.Data.SqlClient.SqlDataReader = cmdSelect.ExecuteReader
                ' The loop reads every matching row only to set the flag, so the result is True
                ' for one or more matches and stays False when none match.
                Do While dtrResults.Read

                    bolReturnValue = True

                Loop
                dtrResults.Close()
            End Using

        End Using

        Return bolReturnValue

    End Function

#End Region

#Region " Inserting Methods "

    ''' <summary>
    ''' Inserts a new record into the table "Grade".
    ''' </summary>
    ''' <param name="scConnection">The System.Data.SqlClient.SqlConnection to execute the query with.</param>
    Friend Shared Sub Insert(ByVal scConnection As System.Data.SqlClient.SqlConnection, _
     ByVal strfldGradeCode As String, _
     ByVal strfldGradeDescription As String, _
     ByVal blnfldGradeActive As Boolean, _
     ByVal strfldSexCode As String, _
     ByVal shtfldDentition As Nullable(Of Short), _
     ByVal decfldMinWeight As Nullable(Of Decimal), _
     ByVal decfldMaxWeight As Nullable(Of Decimal), _
     ByVal shtfldSpecieCode As Nullable(Of Short), _
     ByVal decfldGradeTare As Nullable(Of Decimal))
        Try

            Using cmdInsert As System.Data.SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO [Grade] ([fldGradeCode], " & _
          "[fldGradeDescription], " & _
          "[fldGradeActive], " & _
          "[fldSexCode], " & _
          "[fldDentition], " & _
          "[fldMinWeight], " & _
          "[fldMaxWeight], " & _
          "[fldSpecieCode], " & _
          "[fldGradeTare]) VALUES (@fldGradeCode, @fldGradeDescription, @fldGradeActive, @fldSexCode, @fldDentition, @fldMinWeight, @fldMaxWeight, @fldSpecieCode, @fldGradeTare)", scConnection, Nothing)


                ' Code and description are assigned as given, without the Nothing-to-DBNull
                ' mapping that the optional fields below receive.
                cmdInsert.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar).Value = strfldGradeCode

                cmdInsert.Parameters.Add("@fldGradeDescription", SqlDbType.NVarChar).Value = strfldGradeDescription

                cmdInsert.Parameters.Add("@fldGradeActive", SqlDbType.Bit).Value = blnfldGradeActive

                ' Each optional field follows the same pattern: Nothing becomes DBNull.Value so
                ' the column is stored as NULL, otherwise the value is sent; the parameter is
                ' added in both branches so every placeholder in the INSERT has a matching
                ' parameter.
                If strfldSexCode Is Nothing Then
                    cmdInsert.Parameters.Add("@fldSexCode", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@fldSexCode", SqlDbType.NVarChar).Value = strfldSexCode
                End If


                If shtfldDentition Is Nothing Then
                    cmdInsert.Parameters.Add("@fldDentition", SqlDbType.SmallInt).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@fldDentition", SqlDbType.SmallInt).Value = shtfldDentition
                End If


                If decfldMinWeight Is Nothing Then
                    ' Weights and tare are typed as SQL Money, which holds four decimal places.
                    cmdInsert.Parameters.Add("@fldMinWeight", SqlDbType.Money).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@fldMinWeight", SqlDbType.Money).Value = decfldMinWeight
                End If


                If decfldMaxWeight Is Nothing Then
                    cmdInsert.Parameters.Add("@fldMaxWeight", SqlDbType.Money).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@fldMaxWeight", SqlDbType.Money).Value = decfldMaxWeight
                End If


                If shtfldSpecieCode Is Nothing Then
                    cmdInsert.Parameters.Add("@fldSpecieCode", SqlDbType.SmallInt).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@fldSpecieCode", SqlDbType.SmallInt).Value = shtfldSpecieCode
                End If


                If decfldGradeTare Is Nothing Then
                    cmdInsert.Parameters.Add("@fldGradeTare", SqlDbType.Money).Value = System.DBNull.Value
                Else
                    cmdInsert.Parameters.Add("@fldGradeTare", SqlDbType.Money).Value = decfldGradeTare
                End If


                cmdInsert.ExecuteNonQuery()

            End Using

        Catch ex As System.Exception
            ' Insert adds exactly one row without first checking for an existing grade code, so a
            ' duplicate-key error from the database surfaces here as an ApplicationException;
            ' Check can be called beforehand.
            Throw New System.ApplicationException("clsPCSGrade.Insert: Error inserting record to table ""Grade"": " & ex.Message, ex)
        End Try

    End Sub

#End Region


#Region " Return Values "

    ''' <summary>
    ''' Looks up the grade code by exact description match and returns "" when no row matches; if
    ''' several grades share the description, the loop keeps overwriting the result, so the code
    ''' from the last row read is returned.
    ''' </summary>
    Friend Shared Function GetGradeCode(sqlConn As SqlClient.SqlConnection, ByVal strGradeDescription As String) As String
        Dim strGradeCode As String = ""
        Dim dtrResults As System.Data.SqlClient.SqlDataReader

        Using sqlCmd As System.Data.SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT fldGradeCode FROM GRADE WHERE (fldGradeDescription = @fldGradeDescription) ", sqlConn, Nothing)
            sqlCmd.Parameters.AddWithValue("@fldGradeDescription", strGradeDescription).Value = strGradeDescription
            dtrResults = sqlCmd.ExecuteReader

            Do While dtrResults.Read
                ' Column 0 is fldGradeCode, the only column selected, and the Object is converted
                ' implicitly to String.
                strGradeCode = dtrResults(0)
            Loop
            ' The reader is not in a Using block, so this explicit Close releases it before the
            ' command is disposed.
            dtrResults.Close()
        End Using

        Return strGradeCode

    End Function

#End Region


End Class
End Namespace
