' Reads rows of the PalletLocation table into typed ADO.NET containers: either a
' clsDtPalletLocation table, or a clsDsPalletLocation data set filled under the table name
' "PalletLocation". Every method selects the same four columns. The methods differ only in the
' filter (none, one ID, '=' on caller parameters, or LIKE for string-valued parameters) and in
' whether an ORDER BY clause, first passed through CheckOrderByClause, is appended. Each call
' opens its own connection from the given string, builds its command through
' SqlCommandFactory.Create, fills a new result and disposes the rest, so calls share no state. Any
' failure other than a thread abort reaches the caller as an ApplicationException that wraps the
' original error.
Imports System.Data.SqlClient
Imports System.IO

Namespace PlantControlSystem
Partial Friend NotInheritable Class clsPCSPalletLocation

#Region "Query Functions"
    ''' <summary>
    ''' Return a single PalletLocation records
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataTableLike(ByVal g_strPCSConnectionString As String, _
                                  ByVal ParamArray aspParams() As SqlParameter) As clsDtPalletLocation
        ' Returns a new table holding each row that meets all of the caller's conditions. With no
        ' parameters there is no WHERE clause and every row comes back. When nothing matches, the
        ' table is empty rather than Nothing.
        Try
            Dim aspParam As SqlParameter
            Dim astrParamList As New List(Of String)
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation]"

            ' Each parameter becomes one condition whose column is its own name without the '@'.
            ' Parameter names must therefore equal PalletLocation column names, so
            ' "@fldPalletLocationLabel" filters [fldPalletLocationLabel].
            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then
                    ' This throw happens inside the Try, so the caller receives it wrapped by the
                    ' general handler below, with this text appended after the "Error retrieving
                    ' data" prefix.
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                ' The test looks at the runtime type of Value. A String picks LIKE, so '%' and '_'
                ' in the value act as wildcards. Numbers, Booleans, Nothing and DBNull.Value all
                ' fall to the '=' branch.
                If TypeOf (aspParam.Value) Is String Then
                    ' Trim strips every leading and trailing '@', so "@fldPalletLocationLabel"
                    ' yields "[fldPalletLocationLabel] LIKE @fldPalletLocationLabel".
                    astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & aspParam.ParameterName)
                Else
                    astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                End If
            Next

            If astrParamList.Count > 0 Then
                ' Conditions are joined with AND in the order the parameters were passed. For
                ' example, a String "@fldPalletLocationLabel" = "A%" and a Boolean
                ' "@fldPalletLocationActive" = True give " WHERE [fldPalletLocationLabel] LIKE
                ' @fldPalletLocationLabel AND [fldPalletLocationActive] =
                ' @fldPalletLocationActive".
                strSQL = strSQL & " WHERE " & Join(astrParamList.ToArray, " AND ")
            End If

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                ' The command gets the finished SQL text and the already open connection; the
                ' third argument is passed as Nothing.
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    ' The caller's own SqlParameter objects are attached here and supply the
                    ' values for the placeholders in the WHERE text. ADO.NET allows a parameter in
                    ' only one collection at a time, so callers should build fresh parameters for
                    ' each call rather than reuse them.
                    SQLCmd.Parameters.AddRange(aspParams)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        ' A fresh typed table is created for every call. Fill then loads the
                        ' result rows into it, matching result columns to table columns by name.
                        GetDataTableLike = New clsDtPalletLocation
                        SQLDataAdapt.Fill(GetDataTableLike)
                    End Using
                End Using
                ' The connection is closed explicitly on success. If Fill throws, the End Using
                ' disposal closes it instead.
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            ' A thread abort is rethrown unchanged, so only other errors get wrapped.
            Throw

        Catch ex As Exception
            ' Every other failure is wrapped here with the original kept as InnerException,
            ' including a bad connection string, a SQL error, an unknown column name or the '@'
            ' check above.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation records
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataTableLikeSort(ByVal g_strPCSConnectionString As String, _
                                  ByVal strOrderBy As String, _
                                  ByVal ParamArray aspParams() As SqlParameter) As clsDtPalletLocation
        ' Builds the same LIKE/'=' filter as GetDataTableLike, then sorts by strOrderBy.
        Try
            Dim aspParam As SqlParameter
            Dim astrParamList As New List(Of String)
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                If TypeOf (aspParam.Value) Is String Then
                    astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & aspParam.ParameterName)
                Else
                    astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                End If
            Next

            If astrParamList.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(astrParamList.ToArray, " AND ")
            End If

            ' ORDER BY must follow WHERE, so it is appended last. strOrderBy must name at least
            ' one column. An empty or Nothing value passes CheckOrderByClause, but it leaves a
            ' bare "ORDER BY " that the server rejects, and that surfaces as the wrapped
            ' ApplicationException.
            strSQL = strSQL & " ORDER BY " & CheckOrderByClause(strOrderBy)

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    ' The parameters are attached after the text is complete, so the placeholders
                    ' in the WHERE part resolve against them.
                    SQLCmd.Parameters.AddRange(aspParams)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataTableLikeSort = New clsDtPalletLocation
                        SQLDataAdapt.Fill(GetDataTableLikeSort)
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            ' A thread abort passes through unwrapped.
            Throw

        Catch ex As Exception
            ' The check inside CheckOrderByClause runs within this Try, so a rejected sort clause
            ' is also reported through this wrapper.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation record based on ID
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="lngfldPalletLocationID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataTable(ByVal g_strPCSConnectionString As String, _
                                  ByVal lngfldPalletLocationID As Long) As clsDtPalletLocation
        ' Filters on fldPalletLocationID alone. The result holds the rows with that ID, or no rows
        ' when the ID is absent.
        Try
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation] " & _
                                   "WHERE [fldPalletLocationID] = @fldPalletLocationID"

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    ' AddWithValue infers a BigInt parameter from the Long argument. The parameter
                    ' is created here, so unlike the ParamArray overloads nothing from the caller
                    ' is attached to the command.
                    SQLCmd.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataTable = New clsDtPalletLocation
                        SQLDataAdapt.Fill(GetDataTable)
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            ' Rethrown as is so the abort is not turned into an ApplicationException.
            Throw

        Catch ex As Exception
            ' Connection, SQL and fill failures all arrive here and are wrapped with the original
            ' as InnerException.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation record based on ID
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="lngfldPalletLocationID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataTableSort(ByVal g_strPCSConnectionString As String, _
                                                                    ByVal strOrderBy As String, _
                                                                    ByVal lngfldPalletLocationID As Long) As clsDtPalletLocation
        ' The ORDER BY text is checked while the SQL string is built, before any connection opens.
        ' A rejected clause therefore costs no database round trip and is still wrapped by the
        ' handler below.
        Try
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation] " & _
                                   "WHERE [fldPalletLocationID] = @fldPalletLocationID " & _
                                   "ORDER BY " & CheckOrderByClause(strOrderBy)

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    ' The ID is the only placeholder in this statement, so one parameter is
                    ' enough.
                    SQLCmd.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataTableSort = New clsDtPalletLocation
                        SQLDataAdapt.Fill(GetDataTableSort)
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            ' A thread abort is not wrapped.
            Throw

        Catch ex As Exception
            ' Any other error is wrapped with the original kept as InnerException.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a full list of PalletLocation
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSet(ByVal g_strPCSConnectionString As String) As clsDsPalletLocation
        ' Returns every row of PalletLocation, unfiltered. With no ORDER BY, the row order is
        ' whatever the server returns.
        Try
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation]"

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataSet = New clsDsPalletLocation
                        ' Filling with a table name puts the rows into the data set's table called
                        ' "PalletLocation", creating one if the data set has none by that name.
                        ' Readers of the result find the rows through Tables("PalletLocation").
                        SQLDataAdapt.Fill(GetDataSet, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            ' A thread abort passes through unchanged.
            Throw

        Catch ex As Exception
            ' Other failures are wrapped with the original as InnerException.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a full list of PalletLocation
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSetSort(ByVal g_strPCSConnectionString As String, _
                                                                    ByVal strOrderBy As String) As clsDsPalletLocation
        Try
            ' Same unfiltered query as GetDataSet, with the checked sort clause appended directly
            ' after FROM.
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation] " & _
                                   "ORDER BY " & CheckOrderByClause(strOrderBy)

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataSetSort = New clsDsPalletLocation
                        ' Rows arrive in the order given by the sort clause and are stored in that
                        ' order under "PalletLocation".
                        SQLDataAdapt.Fill(GetDataSetSort, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' A bad sort clause, whether rejected by the check or by the server, ends up wrapped
            ' here.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation records
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSet(ByVal g_strPCSConnectionString As String, _
                                  ByVal ParamArray aspParams() As SqlParameter) As clsDsPalletLocation
        ' Unlike the Like overloads, every parameter here is compared with '=', strings included.
        ' A '%' in a string value is therefore matched literally, not as a wildcard.
        Try
            Dim aspParam As SqlParameter
            Dim astrParamList As New List(Of String)
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                ' For example, "@fldPalletLocationID" with value 5 gives "[fldPalletLocationID] =
                ' @fldPalletLocationID". A Nothing or DBNull value still produces '=', not IS
                ' NULL.
                astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
            Next

            If astrParamList.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(astrParamList.ToArray, " AND ")
            End If

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    ' The caller's parameter objects supply the values; see the note on reusing
                    ' them in GetDataTableLike.
                    SQLCmd.Parameters.AddRange(aspParams)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataSet = New clsDsPalletLocation
                        SQLDataAdapt.Fill(GetDataSet, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Wraps every non-abort failure, including the '@' name check above.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation records
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSetSort(ByVal g_strPCSConnectionString As String, _
                                  ByVal strOrderBy As String, _
                                  ByVal ParamArray aspParams() As SqlParameter) As clsDsPalletLocation
        ' Equality filter as in the parameter overload of GetDataSet, then sorted by strOrderBy.
        Try
            Dim aspParam As SqlParameter
            Dim astrParamList As New List(Of String)
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
            Next

            If astrParamList.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(astrParamList.ToArray, " AND ")
            End If

            ' The sort clause goes after the WHERE part, and no WHERE part is written when no
            ' parameters are given. strOrderBy must name at least one column, because an empty
            ' clause leaves a bare ORDER BY.
            strSQL = strSQL & " ORDER BY " & CheckOrderByClause(strOrderBy)

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    ' The placeholders in the finished text are resolved from these parameters at
                    ' execution time.
                    SQLCmd.Parameters.AddRange(aspParams)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataSetSort = New clsDsPalletLocation
                        SQLDataAdapt.Fill(GetDataSetSort, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Name-check, sort-check and server errors are all reported through this wrapper.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation records
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSetLike(ByVal g_strPCSConnectionString As String, _
                                  ByVal ParamArray aspParams() As SqlParameter) As clsDsPalletLocation
        ' Same filter rules as GetDataTableLike (LIKE for String values, '=' for others), but the
        ' rows are returned in a data set under the table name "PalletLocation".
        Try
            Dim aspParam As SqlParameter
            Dim astrParamList As New List(Of String)
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                ' Only the runtime type of Value decides the operator. A numeric ID passed as the
                ' string "5" is compared with LIKE, which treats it as a pattern with no
                ' wildcards.
                If TypeOf (aspParam.Value) Is String Then
                    astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & aspParam.ParameterName)
                Else
                    astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                End If
            Next

            If astrParamList.Count > 0 Then
                ' The conditions must all hold, because they are joined with AND; there is no way
                ' to request OR through these parameters.
                strSQL = strSQL & " WHERE " & Join(astrParamList.ToArray, " AND ")
            End If

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    SQLCmd.Parameters.AddRange(aspParams)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataSetLike = New clsDsPalletLocation
                        ' Matching rows go into the "PalletLocation" table of a new data set.
                        SQLDataAdapt.Fill(GetDataSetLike, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Wraps every non-abort failure with the original as InnerException.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation records
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSetLikeSort(ByVal g_strPCSConnectionString As String, _
                                  ByVal strOrderBy As String, _
                                  ByVal ParamArray aspParams() As SqlParameter) As clsDsPalletLocation
        ' Combines the LIKE filter of GetDataSetLike with a checked ORDER BY.
        Try
            Dim aspParam As SqlParameter
            Dim astrParamList As New List(Of String)
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                If TypeOf (aspParam.Value) Is String Then
                    astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & aspParam.ParameterName)
                Else
                    astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                End If
            Next

            If astrParamList.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(astrParamList.ToArray, " AND ")
            End If

            ' For example, the clause "fldPalletLocationLabel DESC, fldPalletLocationID" gives
            ' "... WHERE [fldPalletLocationLabel] LIKE @fldPalletLocationLabel ORDER BY
            ' fldPalletLocationLabel DESC, fldPalletLocationID".
            strSQL = strSQL & " ORDER BY " & CheckOrderByClause(strOrderBy)

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    SQLCmd.Parameters.AddRange(aspParams)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataSetLikeSort = New clsDsPalletLocation
                        ' Rows are stored in the sorted order under "PalletLocation".
                        SQLDataAdapt.Fill(GetDataSetLikeSort, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' A rejected sort clause also arrives here wrapped.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation record based on ID
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="lngfldPalletLocationID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSet(ByVal g_strPCSConnectionString As String, _
                                  ByVal lngfldPalletLocationID As Long) As clsDsPalletLocation
        ' Single-ID lookup like GetDataTable, but the result is a data set with the rows under
        ' "PalletLocation".
        Try
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation] " & _
                                   "WHERE [fldPalletLocationID] = @fldPalletLocationID"

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    ' The Long argument gives a BigInt parameter whose name matches the
                    ' placeholder in the text.
                    SQLCmd.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataSet = New clsDsPalletLocation
                        SQLDataAdapt.Fill(GetDataSet, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Failures other than a thread abort are wrapped with the original as InnerException.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation record based on ID
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="lngfldPalletLocationID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataSetSort(ByVal g_strPCSConnectionString As String, _
                                  ByVal strOrderBy As String, _
                                  ByVal lngfldPalletLocationID As Long) As clsDsPalletLocation
        ' Single-ID lookup with a checked ORDER BY. Because the WHERE clause fixes the ID, sorting
        ' only affects the order when several rows share that ID.
        Try
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation] " & _
                                   "WHERE [fldPalletLocationID] = @fldPalletLocationID " & _
                                   "ORDER BY " & CheckOrderByClause(strOrderBy)

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    ' This parameter is created per call, so only the ID and the sort text come
                    ' from the caller.
                    SQLCmd.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetDataSetSort = New clsDsPalletLocation
                        SQLDataAdapt.Fill(GetDataSetSort, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Sort-check failures raised while building the string are wrapped here too.
            Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation record based on ID
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="lngfldPalletLocationID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetRecord(ByVal g_strPCSConnectionString As String, _
                                  ByVal lngfldPalletLocationID As Long) As clsDsPalletLocation
        ' Runs the same query and fills the same shape as the ID overload of GetDataSet; only the
        ' error-message prefix differs.
        Try
            Dim strSQL As String = "SELECT [fldPalletLocationID], " & _
                                          "[fldPalletLocationDescription], " & _
                                          "[fldPalletLocationActive], " & _
                                          "[fldPalletLocationLabel] " & _
                                   "FROM [PalletLocation] " & _
                                   "WHERE [fldPalletLocationID] = @fldPalletLocationID"

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    SQLCmd.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetRecord = New clsDsPalletLocation
                        ' No row, or several rows, can be returned. Nothing here limits the result
                        ' to one row or checks the count.
                        SQLDataAdapt.Fill(GetRecord, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Wraps every non-abort failure with the original as InnerException.
            Throw New ApplicationException("clsPCSPalletLocation.GetRecord: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation record based on input parameters.
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetRecord(ByVal g_strPCSConnectionString As String, _
                                  ByVal ParamArray aspParams() As SqlParameter) As clsDsPalletLocation
        ' Equality filter on caller parameters, as in the parameter overload of GetDataSet. Every
        ' row meeting all conditions is returned, not just one.
        Try
            Dim aspParam As SqlParameter
            Dim astrParamList As New List(Of String)
            Dim strSQL As String
            strSQL = "SELECT [fldPalletLocationID], " & _
                            "[fldPalletLocationDescription], " & _
                            "[fldPalletLocationActive], " & _
                            "[fldPalletLocationLabel] " & _
                     "FROM [PalletLocation]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                ' Strings are compared with '=' here too, so wildcard characters in values match
                ' literally.
                astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
            Next

            If astrParamList.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(astrParamList.ToArray, " AND ")
            End If

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    ' The values come from the caller's parameter objects; see the note on reuse
                    ' in GetDataTableLike.
                    SQLCmd.Parameters.AddRange(aspParams)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetRecord = New clsDsPalletLocation
                        SQLDataAdapt.Fill(GetRecord, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Name-check, connection and SQL failures are all wrapped with the original as
            ' InnerException.
            Throw New ApplicationException("clsPCSPalletLocation.GetRecord: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Return a single PalletLocation record based on input parameters.
    ''' Uses LIKE for string fields and = for all other types
    ''' </summary>
    ''' <param name="g_strPCSConnectionString"></param>
    ''' <param name="aspParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetRecordLike(ByVal g_strPCSConnectionString As String, _
                                  ByVal ParamArray aspParams() As SqlParameter) As clsDsPalletLocation
        ' Same filter rules as GetDataTableLike, returned in a data set. Like GetRecord, it
        ' returns every matching row, not just one.
        Try
            Dim aspParam As SqlParameter
            Dim astrParamList As New List(Of String)
            Dim strSQL As String
            strSQL = "SELECT [fldPalletLocationID], " & _
                            "[fldPalletLocationDescription], " & _
                            "[fldPalletLocationActive], " & _
                            "[fldPalletLocationLabel] " & _
                     "FROM [PalletLocation]"

            For Each aspParam In aspParams
                If Not aspParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                ' A String value selects LIKE, so "A%" for "@fldPalletLocationLabel" returns every
                ' row whose label starts with A.
                If TypeOf (aspParam.Value) Is String Then
                    astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & aspParam.ParameterName)
                Else
                    astrParamList.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                End If
            Next

            If astrParamList.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(astrParamList.ToArray, " AND ")
            End If

            Using SQLConnect As New SqlConnection(g_strPCSConnectionString)
                SQLConnect.Open()
                Using SQLCmd As SqlCommand = SqlCommandFactory.Create(strSQL, SQLConnect, Nothing)
                    ' The caller's parameter objects supply the values; see the note on reuse in
                    ' GetDataTableLike.
                    SQLCmd.Parameters.AddRange(aspParams)
                    Using SQLDataAdapt As New SqlDataAdapter(SQLCmd)
                        GetRecordLike = New clsDsPalletLocation
                        SQLDataAdapt.Fill(GetRecordLike, "PalletLocation")
                    End Using
                End Using
                SQLConnect.Close()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw

        Catch ex As Exception
            ' Wraps every non-abort failure with the original as InnerException.
            Throw New ApplicationException("clsPCSPalletLocation.GetRecord: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' The pattern of a sort: a comma list of column names, each optionally bracketed, qualified
    ''' once with a dot and followed by ASC or DESC.
    ''' </summary>
    Private Const strOrderByList As String = "\s*\[?\w+\]?(\.\[?\w+\]?)?(\s+(ASC|DESC))?(\s*,\s*\[?\w+\]?(\.\[?\w+\]?)?(\s+(ASC|DESC))?)*"

    ''' <summary>
    ''' Allow only column names, brackets, dots, commas and spaces (with ASC/DESC) in an ORDER BY clause
    ''' </summary>
    Private Shared Function CheckOrderByClause(ByVal strOrderBy As String) As String
        ' A Nothing clause skips the test and is returned as is. Otherwise only a comma list of
        ' names, each optionally bracketed, qualified once with a dot and followed by ASC or DESC,
        ' may appear. So "[fldPalletLocationLabel] DESC, fldPalletLocationID" passes, while
        ' anything with a quote, semicolon, hyphen, parenthesis or other word, such as
        ' "LEN(fldPalletLocationLabel)", throws. The empty string matches because the pattern
        ' allows an empty list.
        If strOrderBy IsNot Nothing AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(strOrderBy, "^(" & strOrderByList & ")?\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            ' The raw clause is included in the message. Every caller invokes this check inside
            ' its own Try, so this exception reaches callers wrapped by that method's handler.
            Throw New ApplicationException("Invalid ORDER BY clause: " & strOrderBy)
        End If
        ' An accepted clause is returned exactly as given, with no trimming or quoting, and is
        ' concatenated straight after "ORDER BY ".
        Return strOrderBy
    End Function
#End Region
End Class
End Namespace
