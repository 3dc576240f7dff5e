Imports System.Data.SqlClient

Namespace SMSWinForm
    ''' <summary>
    ''' Data-access helper for the CallTransaction table. Its one method runs its command with no
    ''' transaction.
    ''' </summary>
    Public Class clsSMSCallTransaction

        Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, ByVal intCallTransactionID As Integer, ByVal ParamArray aspParams() As SqlClient.SqlParameter)
            Dim asAssignments As New Generic.List(Of String)

            ' Every failure, including the missing '@' check below, is rethrown wrapped with the
            ' table name. The inner exception keeps the original error.
            Try
                ' Process aspParams into assignment clauses for the UPDATE statement
                For Each spParam As SqlParameter In aspParams

                    ' The '@' is required because the same name serves as both the column (after
                    ' trimming) and the SQL parameter reference.
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    End If

                    ' Surround column name with square brackets to allow for column names containing spaces
                    ' Columns require square brackets
                    asAssignments.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
                Next

                ' Create SqlCommand for UPDATE statement
                Using sqlCmd As SqlCommand = SqlCommandFactory.Create("UPDATE [CallTransaction] SET " & String.Join(", ", asAssignments.ToArray) & " WHERE [CallTransactionID] = @CallTransactionID", scConnection, Nothing)

                    ' Add parameters
                    sqlCmd.Parameters.Add("@CallTransactionID", SqlDbType.Int).Value = intCallTransactionID

                    ' Add assignment parameters
                    sqlCmd.Parameters.AddRange(aspParams)

                    ' Execute the assignment command
                    sqlCmd.ExecuteNonQuery()

                End Using

            Catch ex As Exception
                ' Wrap error and add message text
                Throw New ApplicationException("clsSMSCallTransaction.Update: Error updating record in table ""CallTransaction"": " & ex.Message, ex)
            End Try

        End Sub

    End Class
End Namespace
