Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data

Public Class Database

#Region "Execute"

    Public Shared Function ExecuteNonQueryPCS(ByVal psServices As PluginServices, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As Integer

        ' Each PCS/SMS wrapper opens its own connection from the matching connection string and
        ' hands it to the overload below. Using disposes the connection even when the query
        ' throws, so the explicit Close runs only on success.
        Using cSql As New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            cSql.Open()

            ExecuteNonQueryPCS = ExecuteNonQuery(cSql, strQuery, aspParameters)

            cSql.Close()
        End Using

    End Function
    Public Shared Function ExecuteNonQuerySMS(ByVal psServices As PluginServices, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As Integer

        Using cSql As New SqlConnection(psServices.DatabaseService.SmsConnectionString)
            cSql.Open()

            ExecuteNonQuerySMS = ExecuteNonQuery(cSql, strQuery, aspParameters)

            cSql.Close()
        End Using

    End Function
    ''' <summary>
    ''' The caller must pass an already open connection, because SqlCommand.ExecuteNonQuery throws
    ''' on a closed one. The result is the affected-row count, or -1 when the batch reports none,
    ''' for example under SET NOCOUNT ON.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal scConnection As SqlConnection, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As Integer

        Using scCommand As New SqlCommand(strQuery, scConnection)
            ' A SqlParameter can sit in only one command's collection at a time, so each call
            ' needs freshly built parameters, for example from Param. An empty ParamArray adds
            ' nothing.
            scCommand.Parameters.AddRange(aspParameters)
            ExecuteNonQuery = scCommand.ExecuteNonQuery()
        End Using

    End Function


    Public Shared Function ExecuteDataSetPCS(ByVal psServices As PluginServices, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As DataSet
        Dim dsReturn As New DataSet
        Using cSql As New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            cSql.Open()

            dsReturn = ExecuteDataSet(cSql, strQuery, aspParameters)

            cSql.Close()
        End Using
        Return dsReturn
    End Function
    Public Shared Function ExecuteDataSetSMS(ByVal psServices As PluginServices, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As DataSet

        Dim dsReturn As New DataSet
        Using cSql As New SqlConnection(psServices.DatabaseService.SmsConnectionString)
            cSql.Open()

            dsReturn = ExecuteDataSet(cSql, strQuery, aspParameters)

            cSql.Close()
        End Using
        Return dsReturn
    End Function
    ''' <summary>
    ''' SqlDataAdapter.Fill opens a closed connection itself and leaves it as it found it. Each
    ''' result set of the batch becomes one table, named Table, Table1 and so on.
    ''' </summary>
    Public Shared Function ExecuteDataSet(ByVal scConnection As SqlConnection, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As DataSet

        Dim dsReturn As New DataSet

        Using scCommand As New SqlCommand(strQuery, scConnection)
            scCommand.Parameters.AddRange(aspParameters)

            Using sdaAdapter As New SqlDataAdapter(scCommand)
                sdaAdapter.Fill(dsReturn)
            End Using


        End Using

        Return dsReturn
    End Function


    Public Shared Function ExecuteDataTablePCS(ByVal psServices As PluginServices, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As DataTable
        Dim dtReturn As New DataTable
        Using cSql As New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            cSql.Open()

            dtReturn = ExecuteDataTable(cSql, strQuery, aspParameters)
            cSql.Close()
        End Using

        Return dtReturn
    End Function
    Public Shared Function ExecuteDataTableSMS(ByVal psServices As PluginServices, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As DataTable
        Dim dtReturn As New DataTable
        Using cSql As New SqlConnection(psServices.DatabaseService.SmsConnectionString)
            cSql.Open()

            dtReturn = ExecuteDataTable(cSql, strQuery, aspParameters)
            cSql.Close()
        End Using

        Return dtReturn
    End Function
    ''' <summary>
    ''' Fill(DataTable) loads only the first result set. Later result sets in the batch are ignored.
    ''' </summary>
    Public Shared Function ExecuteDataTable(ByVal scConnection As SqlConnection, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As DataTable
        Dim dtReturn As New DataTable

        Using scCommand As New SqlCommand(strQuery, scConnection)
            scCommand.Parameters.AddRange(aspParameters)

            Using adapter As New SqlDataAdapter(scCommand)
                adapter.Fill(dtReturn)
            End Using

        End Using

        Return dtReturn
    End Function

    Public Shared Function ExecuteScalarPCS(ByVal psServices As PluginServices, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As Object
        Dim oReturn As Object

        Using cSql As New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            cSql.Open()

            oReturn = ExecuteScalar(cSql, strQuery, aspParameters)
            cSql.Close()
        End Using

        Return oReturn
    End Function
    Public Shared Function ExecuteScalarSMS(ByVal psServices As PluginServices, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As Object
        Dim oReturn As Object

        Using cSql As New SqlConnection(psServices.DatabaseService.SmsConnectionString)
            cSql.Open()

            oReturn = ExecuteScalar(cSql, strQuery, aspParameters)
            cSql.Close()
        End Using

        Return oReturn
    End Function
    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row. It returns Nothing when there are
    ''' no rows and DBNull.Value when that cell is NULL, so callers must test for both before
    ''' converting.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal scConnection As SqlConnection, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As Object
        Dim oReturn As Object

        Using scCommand As New SqlCommand(strQuery, scConnection)
            scCommand.Parameters.AddRange(aspParameters)
            oReturn = scCommand.ExecuteScalar()
        End Using

        Return oReturn
    End Function

    ''' <summary>
    ''' Builds a lookup from a two-column query, with column 0 as the key and column 1 as the value.
    ''' Extra columns are ignored. The connection must already be open for ExecuteReader.
    ''' </summary>
    Public Shared Function GetDictionary(Of T1, T2)(ByVal scConnection As SqlConnection, ByVal strQuery As String, ByVal ParamArray aspParameters() As SqlParameter) As Dictionary(Of T1, T2)
        Dim dctReturn As New Dictionary(Of T1, T2)

        Using scCommand As New SqlCommand(strQuery, scConnection)
            scCommand.Parameters.AddRange(aspParameters)
            Using srdrReader As SqlDataReader = scCommand.ExecuteReader()
                While srdrReader.Read() = True
                    ' Dictionary.Add throws on a repeated key, so the query must return distinct
                    ' keys; for example, two rows keyed 5 end the call with an exception. A cell
                    ' that cannot be converted to T1 or T2 also makes the call throw.
                    dctReturn.Add(CType(srdrReader.Item(0), T1), CType(srdrReader.Item(1), T2))
                End While
                srdrReader.Close()
            End Using
        End Using

        Return dctReturn
    End Function

    Public Shared Sub ExecuteStoredProcPCS(ByVal psServices As PluginServices, ByVal strProcName As String, ByVal ParamArray aspParameters() As SqlParameter)

        Using cSql As New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            cSql.Open()
            ExecuteStoredProc(cSql, strProcName, aspParameters)
            cSql.Close()
        End Using

    End Sub
    Public Shared Sub ExecuteStoredProcSMS(ByVal psServices As PluginServices, ByVal strProcName As String, ByVal ParamArray aspParameters() As SqlParameter)

        Using cSql As New SqlConnection(psServices.DatabaseService.SmsConnectionString)
            cSql.Open()
            ExecuteStoredProc(cSql, strProcName, aspParameters)
            cSql.Close()
        End Using

    End Sub
    ''' <summary>
    ''' strProcName holds only the procedure name, not SQL text. Arguments bind by parameter name,
    ''' and any result sets are discarded. Output and return-value parameters can be read from the
    ''' passed SqlParameter objects once this returns.
    ''' </summary>
    Public Shared Sub ExecuteStoredProc(ByVal scConnection As SqlConnection, ByVal strProcName As String, ByVal ParamArray aspParameters() As SqlParameter)

        Using scCommand As New SqlCommand(strProcName, scConnection)
            scCommand.CommandType = CommandType.StoredProcedure

            scCommand.Parameters.AddRange(aspParameters)
            scCommand.ExecuteNonQuery()
        End Using

    End Sub

#End Region

    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a single-quoted T-SQL literal; O'Brien
    ''' becomes O''Brien. Only quotes are changed, and a Nothing input throws.
    ''' </summary>
    Public Shared Function EscString(ByVal strInput As String) As String
        Return strInput.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds a typed, named parameter. A value of Nothing leaves the parameter unsupplied rather
    ''' than NULL, and a stored procedure then reports it as missing. Pass DBNull.Value to send SQL
    ''' NULL.
    ''' </summary>
    Public Shared Function Param(ByVal strName As String, ByVal sdtType As System.Data.SqlDbType, ByVal objValue As Object) As SqlParameter
        Dim spReturn As New SqlParameter(strName, sdtType)
        spReturn.Value = objValue
        Return spReturn
    End Function
End Class
