' Reads and adds rows of the SampleState table, which pairs a GUID key with a short description.
' Both shared methods use a connection the caller has already opened and build their command
' through SqlCommandFactory. Both wrap any failure in an ApplicationException that keeps the
' original exception as its inner exception.
Imports System.Data
Imports System.Data.SqlClient

Namespace WarehouseManagementSystem
#Region "Database"

    ''' <summary>
    ''' Database interface class for table: SampleState.
    ''' </summary>
    Public Class clsSampleStates

#Region "Public Methods"

        ''' <summary>
        ''' Retrieves data from table "SampleState" and returns it in a DataSet.
        ''' </summary>
        ''' <param name="SqlConnection"></param>
        ''' <returns>DataSet</returns>
        Friend Shared Function GetDataSet(ByVal SqlConnection As SqlConnection) As DataSet
            Try
                ' The whole table is loaded into a new DataSet under the table name SampleState,
                ' so callers read it as Tables("SampleState") even when it has no rows.
                Using objCommand As SqlCommand = SqlCommandFactory.Create("SELECT [SampleStateID], [SampleStateDescription] FROM [SampleState]", SqlConnection, Nothing)
                    Using dsAdapter As New SqlDataAdapter(objCommand)
                        Dim dsSamples As New DataSet
                        dsAdapter.Fill(dsSamples, "SampleState")
                        Return dsSamples
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsDBSampleState.GetDataSet: Error retrieving data from table ""SampleState"": " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Inserts a new record into table "SampleState".
        ''' </summary>
        ''' <param name="scConnection"></param>
        ''' <param name="strSampleStateDescription">String with max. 10 characters.</param>
        ''' <returns>Guid</returns>
        Friend Shared Function Insert(ByVal scConnection As SqlConnection, strSampleStateDescription As String) As Guid
            Try
                Dim strSQL As String = "INSERT INTO [SampleState] " &
                    "([SampleStateID], [SampleStateDescription]) " &
                    "VALUES (@SampleStateID, @SampleStateDescription)"
                ' The key is created here and not by the database, so the caller gets the new ID
                ' without a second query. It is returned only once ExecuteNonQuery has succeeded.
                Dim guidSampleStateID As Guid = Guid.NewGuid()
                Using objCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    objCommand.Parameters.Add("@SampleStateID", SqlDbType.UniqueIdentifier).Value = guidSampleStateID
                    ' The description is sent as NVarChar without a size, so any length limit is
                    ' left to the column definition.
                    objCommand.Parameters.Add("@SampleStateDescription", SqlDbType.NVarChar).Value = strSampleStateDescription
                    objCommand.ExecuteNonQuery()
                    Return guidSampleStateID
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsDBSampleState.Insert: Error inserting record to table ""SampleState"": " & ex.Message, ex)
            End Try
        End Function

#End Region

    End Class

#End Region

End Namespace
