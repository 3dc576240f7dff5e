' Reads the Specie table and updates chosen columns of the one row identified by SpecieCode.
' Update builds its SET list from the names of the SqlParameters it receives, so each parameter
' name must be the column name with a leading @.
Imports System.Data.SqlClient

Namespace PlantControlSystem


    ''' <summary>Data access layer for table "Specie".</summary>
    Public Class clsSMSSpecie

        Friend Shared Function GetDataSet(scConnection As SqlConnection) As DataSet

            Try
                ' Create Command and connect Adapter.

                Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT [SpecieCode], [SpecieDescription], [SpecieActive] FROM [Specie]", scConnection, Nothing)
                    Using sdaAdapter As New SqlDataAdapter(sqlCmd)

                        ' Fill DataSet.

                        GetDataSet = New DataSet
                        sdaAdapter.Fill(GetDataSet, "Specie")

                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsSMSSpecie.GetDataSet: Error retrieving data from table ""Specie"": " & ex.Message, ex)
            End Try
        End Function

        Friend Shared Sub Update(scConnection As SqlConnection, shtSpecieCode As Short, ParamArray aspParams As SqlParameter())
            Dim lstParams As New List(Of String)

            Try
                For Each spParam As SqlParameter In aspParams
                    ' A name without @ is rejected before any SQL is built, and the catch below
                    ' wraps this exception a second time.
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    End If
                    ' E.g. @SpecieDescription and @SpecieActive give SET [SpecieDescription] =
                    ' @SpecieDescription, [SpecieActive] = @SpecieActive. With no parameters the
                    ' SET list is empty and the server rejects the statement.
                    lstParams.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
                Next

                ' Create Command and connect Adapter.

                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
                    "UPDATE [Specie] SET " & String.Join(", ", lstParams.ToArray) &
                    " WHERE [SpecieCode] = @SpecieCode",
                         scConnection, Nothing)

                    sqlCmd.Parameters.Add("@SpecieCode", SqlDbType.SmallInt).Value = shtSpecieCode
                    ' A SqlParameter can belong to only one command's collection at a time, so
                    ' callers must pass parameter objects not already attached elsewhere.
                    sqlCmd.Parameters.AddRange(aspParams)

                    sqlCmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsSMSSpecie.Update: Error updating record in table ""Specie"": " & ex.Message, ex)
            End Try
        End Sub

    End Class


End Namespace
