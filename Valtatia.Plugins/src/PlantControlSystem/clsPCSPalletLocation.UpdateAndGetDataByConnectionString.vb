' Reads and writes rows of the PalletLocation table through SqlClient, as part of the
' clsPCSPalletLocation class. Each method builds SQL text, obtains a command from
' SqlCommandFactory.Create, and then either fills a clsDtPalletLocation through a SqlDataAdapter
' or runs ExecuteNonQuery. The dynamic overloads turn each '@'-prefixed SqlParameter name into a
' bracketed column name, so callers choose filter or SET columns by naming parameters after them.
' Overloads taking a connection string open and dispose their own connection per call; those
' taking a SqlConnection expect it already open and leave it open, and the transaction overloads
' attach the caller's SqlTransaction. Each failure other than a thread abort is rethrown as an
' ApplicationException with a class-and-method label, keeping the original as InnerException.
Imports System.Data.SqlClient

Namespace PlantControlSystem
    Partial Friend NotInheritable Class clsPCSPalletLocation

#Region "Methods for whole row update"

        ''' <summary>
        ''' Standard Update method
        ''' </summary>
        ''' <param name="aspParams" type="Params">Array of SqlParameter objects, each parameter name must match a field in the table.</param>
        ''' <param name="g_strPCSConnectionString">Specifies the connection string to pass to the SqlConnection to open the database connection.</param>
        Friend Shared Sub Update(ByVal g_strPCSConnectionString As String, ByVal lngfldPalletLocationID As Int64, ByVal ParamArray aspParams() As SqlParameter)
            '=========================================================
            Try
                ' Builds an UPDATE whose SET list comes entirely from aspParams, then runs it on a
                ' connection this method opens and disposes itself. With no parameters the SET
                ' list is empty, the server rejects the statement, and the error surfaces as the
                ' wrapped ApplicationException below.
                Dim strSQL As String

                ' Collects one column = @param fragment per parameter, in the order given, so the
                ' SET columns appear in argument order.
                Dim aryUpdateClauses As New List(Of String)
                For Each param As System.Data.SqlClient.SqlParameter In aspParams
                    If Not param.ParameterName.StartsWith("@") Then
                        ' This throw happens inside the Try, so the caller receives it wrapped by
                        ' the outer catch, with the clsPCSPalletLocation.Update prefix in front of
                        ' this message.
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                    End If
                    ' The column name is the parameter name minus its leading '@' characters,
                    ' placed in brackets. It goes into the SQL text unescaped, so names must be
                    ' fixed column names chosen in code, while the values stay parameterised.
                    ' Example: @fldPalletLocationLabel yields [fldPalletLocationLabel] =
                    ' @fldPalletLocationLabel.
                    aryUpdateClauses.Add("[" & param.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & param.ParameterName)
                Next

                ' Example: parameters @fldPalletLocationActive and @fldPalletLocationLabel give
                ' UPDATE [PalletLocation] SET [fldPalletLocationActive] =
                ' @fldPalletLocationActive, [fldPalletLocationLabel] = @fldPalletLocationLabel
                ' WHERE [fldPalletLocationID] = @fldPalletLocationID. The key parameter is added
                ' separately, so callers pass only the columns to change.
                strSQL = "UPDATE [PalletLocation] SET " & String.Join(", ", aryUpdateClauses.ToArray()) & " WHERE [fldPalletLocationID] = @fldPalletLocationID"

                ' A new connection is opened for this one statement and disposed at End Using, so
                ' the update commits on its own, outside any caller transaction.
                Using scConnection As New SqlConnection(g_strPCSConnectionString)
                    scConnection.Open()

                    ' Nothing is passed as the transaction because this private connection has
                    ' none.
                    Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                        ' Typed explicitly as BigInt to match the Int64 key. ExecuteNonQuery's
                        ' affected-row count is discarded, so an ID that matches no row completes
                        ' without error.
                        scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngfldPalletLocationID
                        ' AddRange hands the caller's SqlParameter objects to this command's
                        ' collection. SqlClient refuses to add a parameter already held by another
                        ' command's collection, so build fresh parameters for each call rather
                        ' than reusing one array.
                        scCommand.Parameters.AddRange(aspParams)
                        scCommand.ExecuteNonQuery()
                    End Using

                    ' Disposal at End Using would also close the connection; this explicit Close
                    ' runs only when no exception was thrown.
                    scConnection.Close()

                End Using


            Catch exThreadAbort As System.Threading.ThreadAbortException
                ' A thread abort is rethrown untouched so the general handler below does not wrap
                ' it as an ApplicationException.
                Throw

            Catch ex As Exception
                ' Any other failure, including the missing-'@' check above, SQL errors and
                ' connection failures, becomes an ApplicationException carrying the original
                ' message and the original exception as InnerException.
                Throw New ApplicationException("clsPCSPalletLocation.Update: Error updating record in table ""PalletLocation"": " & ex.Message, ex)

            End Try

        End Sub

        ''' <summary>
        ''' Standard Update method
        ''' </summary>
        ''' <param name="aspParams" type="Params">Array of SqlParameter objects, each parameter name must match a field in the table.</param>
        ''' <param name="scConnection">Specifies the SqlConnection to use, it is assumed to be already open.</param>
        Friend Shared Sub Update(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal lngfldPalletLocationID As Int64, ByVal ParamArray aspParams() As SqlParameter)
            '=========================================================
            Try
                ' Uses the same SQL construction as the connection-string overload, but runs on a
                ' caller-supplied connection that must already be open. The connection is neither
                ' opened nor closed here, so its lifetime stays with the caller.
                Dim strSQL As String

                Dim aryUpdateClauses As New List(Of String)
                For Each param As System.Data.SqlClient.SqlParameter In aspParams
                    If Not param.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                    End If
                    aryUpdateClauses.Add("[" & param.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & param.ParameterName)
                Next

                strSQL = "UPDATE [PalletLocation] SET " & String.Join(", ", aryUpdateClauses.ToArray()) & " WHERE [fldPalletLocationID] = @fldPalletLocationID"

                ' Nothing is passed as the transaction. If the caller has begun a local
                ' transaction on scConnection, SqlClient rejects commands that are not enlisted in
                ' it, so use the SqlTransaction overload in that case.
                Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngfldPalletLocationID
                    scCommand.Parameters.AddRange(aspParams)
                    scCommand.ExecuteNonQuery()
                End Using

            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Update: Error updating record in table ""PalletLocation"": " & ex.Message, ex)

            End Try

        End Sub

        ''' <summary>
        ''' Standard Update method
        ''' </summary>
        ''' <param name="stTransaction">Specifies the SqlTransaction to join for this update command.</param>
        ''' <param name="aspParams" type="Params">Array of SqlParameter objects, each parameter name must match a field in the table.</param>
        Friend Shared Sub Update(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As SqlTransaction, ByVal lngfldPalletLocationID As Int64, ByVal ParamArray aspParams() As SqlParameter)
            '=========================================================
            Try
                ' Transactional variant with identical SQL. stTransaction is handed to
                ' SqlCommandFactory.Create so the update becomes part of the caller's transaction
                ' and is committed or rolled back with it; this method does neither.
                Dim strSQL As String

                Dim aryUpdateClauses As New List(Of String)
                For Each param As System.Data.SqlClient.SqlParameter In aspParams
                    If Not param.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                    End If
                    aryUpdateClauses.Add("[" & param.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & param.ParameterName)
                Next

                strSQL = "UPDATE [PalletLocation] SET " & String.Join(", ", aryUpdateClauses.ToArray()) & " WHERE [fldPalletLocationID] = @fldPalletLocationID"

                Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngfldPalletLocationID
                    scCommand.Parameters.AddRange(aspParams)
                    scCommand.ExecuteNonQuery()
                End Using

            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Update: Error updating record in table ""PalletLocation"": " & ex.Message, ex)

            End Try

        End Sub

#End Region

#Region "Methods for single row retrieval"

        ''' <summary>
        ''' Reads the whole table without a filter and returns only its first row, or Nothing when
        ''' the table is empty. With no ORDER BY the server decides which row comes first, so
        ''' repeated calls are not guaranteed to pick the same row when several exist.
        ''' </summary>
        Friend Shared Function GetDataRow(ByVal g_strPCSConnectionString As String) As clsDrPalletLocation
            '=========================================================
            Dim dr As clsDrPalletLocation = Nothing

            Try
                Dim strSQL As String = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], " _
                 & "[fldPalletLocationLabel] FROM [PalletLocation]"

                Using scConnection As New SqlConnection(g_strPCSConnectionString)
                    scConnection.Open()

                    Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                        Using sdaAdapter As New SqlDataAdapter(scCommand)
                            ' clsDtPalletLocation is the fill target so that its rows can be cast
                            ' to clsDrPalletLocation below; if that table type produced other row
                            ' types, the DirectCast would throw and be wrapped by the catch.
                            Using dtPalletLocation As New clsDtPalletLocation
                                sdaAdapter.Fill(dtPalletLocation)

                                ' Only the first row is kept; any further rows fetched are
                                ' ignored.
                                If dtPalletLocation.Rows.Count > 0 Then
                                    dr = DirectCast(dtPalletLocation.Rows(0), clsDrPalletLocation)
                                End If

                            End Using
                        End Using 'sdaAdapter
                    End Using

                    scConnection.Close()
                End Using

            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)

            End Try

            ' dr stays Nothing when no row was read, so callers must check for Nothing before
            ' using it.
            Return dr
        End Function

        Friend Shared Function GetDataRow(ByVal g_strPCSConnectionString As String, ByVal ParamArray aspParams() As SqlParameter) As clsDrPalletLocation
            '=========================================================
            Dim dr As clsDrPalletLocation = Nothing

            Try
                Dim strSQL As String
                Dim param As SqlParameter
                Dim aryWhereClauses As New List(Of String)

                '------------------------------------------------------------
                ' process auto-generated WHERE clauses...
                '
                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], " _
                 & "[fldPalletLocationLabel] FROM [PalletLocation]"

                For Each param In aspParams
                    If Not param.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                    End If
                    ' Trim removes '@' from both ends of the name, whereas the Update overloads
                    ' use TrimStart. For ordinary names such as @fldPalletLocationActive, both
                    ' give fldPalletLocationActive.
                    aryWhereClauses.Add("[" & param.ParameterName.Trim(New Char() {"@"c}) & "] = " & param.ParameterName)
                Next

                If aryWhereClauses.Count > 0 Then
                    ' Example: parameters @fldPalletLocationActive and @fldPalletLocationLabel
                    ' produce WHERE [fldPalletLocationActive] = @fldPalletLocationActive AND
                    ' [fldPalletLocationLabel] = @fldPalletLocationLabel. Join here is the Visual
                    ' Basic Strings.Join, equivalent to String.Join with the arguments in the
                    ' other order.
                    strSQL = strSQL & " WHERE " & Join(aryWhereClauses.ToArray(), " AND ")
                End If
                '
                ' process auto-generated WHERE clauses...
                '------------------------------------------------------------

                Using scConnection As New SqlConnection(g_strPCSConnectionString)
                    scConnection.Open()

                    Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                        ' Parameters are attached after the SQL is built. Their names match the
                        ' generated placeholders because both come from the same ParameterName.
                        scCommand.Parameters.AddRange(aspParams)
                        Using sdaAdapter As New SqlDataAdapter(scCommand)
                            Using dtPalletLocation As New clsDtPalletLocation
                                sdaAdapter.Fill(dtPalletLocation)

                                If dtPalletLocation.Rows.Count > 0 Then
                                    ' The first row of a possibly larger result is returned;
                                    ' filtering on the key column gives at most one row.
                                    dr = DirectCast(dtPalletLocation.Rows(0), clsDrPalletLocation)
                                End If

                            End Using
                        End Using 'sdaAdapter
                    End Using

                    scConnection.Close()
                End Using

            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)

            End Try

            Return dr
        End Function

        Friend Shared Function GetDataRowLike(ByVal g_strPCSConnectionString As String, ByVal ParamArray aspParams() As SqlParameter) As clsDrPalletLocation
            '=========================================================
            Dim dr As clsDrPalletLocation = Nothing

            Try
                Dim strSQL As String
                Dim param As SqlParameter
                Dim aryWhereClauses As New List(Of String)

                '------------------------------------------------------------
                ' process auto-generated WHERE clauses...
                '
                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], " _
                 & "[fldPalletLocationLabel] FROM [PalletLocation]"

                For Each param In aspParams
                    If Not param.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                    End If
                    ' The choice rests on the runtime type of Value, not on the parameter's
                    ' SqlDbType. A DBNull or Nothing value falls to the = branch, and under SQL
                    ' Server's default ANSI_NULLS setting = NULL matches no rows.
                    If TypeOf param.Value Is String Then
                        ' A string without wildcards makes LIKE act as an exact match, though
                        ' characters such as %, _ and [ in the value are still read as pattern
                        ' characters.
                        aryWhereClauses.Add("[" & param.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & param.ParameterName)
                    Else
                        aryWhereClauses.Add("[" & param.ParameterName.Trim(New Char() {"@"c}) & "] = " & param.ParameterName)
                    End If
                Next

                If aryWhereClauses.Count > 0 Then
                    strSQL = strSQL & " WHERE " & Join(aryWhereClauses.ToArray(), " AND ")
                End If
                '
                ' process auto-generated WHERE clauses...
                '------------------------------------------------------------

                Using scConnection As New SqlConnection(g_strPCSConnectionString)
                    scConnection.Open()

                    Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                        scCommand.Parameters.AddRange(aspParams)
                        Using sdaAdapter As New SqlDataAdapter(scCommand)
                            Using dtPalletLocation As New clsDtPalletLocation
                                sdaAdapter.Fill(dtPalletLocation)

                                If dtPalletLocation.Rows.Count > 0 Then
                                    dr = DirectCast(dtPalletLocation.Rows(0), clsDrPalletLocation)
                                End If

                            End Using
                        End Using 'sdaAdapter
                    End Using

                    scConnection.Close()
                End Using

            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)

            End Try

            Return dr
        End Function

        ''' <summary>
        ''' Key lookup: fetches the row whose fldPalletLocationID equals the given value, returning
        ''' Nothing when no such row exists.
        ''' </summary>
        Friend Shared Function GetDataRow(ByVal g_strPCSConnectionString As String, ByVal lngfldPalletLocationID As Int64) As clsDrPalletLocation
            '=========================================================
            Dim dr As clsDrPalletLocation = Nothing

            Try
                Dim strSQL As String = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], " _
                 & "[fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID"

                Using scConnection As New SqlConnection(g_strPCSConnectionString)
                    scConnection.Open()

                    Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                        ' AddWithValue infers the SQL type from the Int64 argument, giving BigInt,
                        ' the same type the Update overloads set explicitly.
                        scCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

                        Using sdaAdapter As New SqlDataAdapter(scCommand)
                            Using dtPalletLocation As New clsDtPalletLocation
                                sdaAdapter.Fill(dtPalletLocation)

                                If dtPalletLocation.Rows.Count > 0 Then
                                    dr = DirectCast(dtPalletLocation.Rows(0), clsDrPalletLocation)
                                End If

                            End Using
                        End Using 'sdaAdapter

                    End Using

                    scConnection.Close()
                End Using

            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)

            End Try

            Return dr
        End Function

#End Region

#Region "Methods for grab bag retrieval"

        ''' <summary>
        ''' Returns every row of PalletLocation as a new clsDtPalletLocation. An empty table yields
        ''' an empty DataTable, not Nothing, and the table is not disposed here because ownership
        ''' passes to the caller.
        ''' </summary>
        Friend Shared Function GetDataTable(ByVal g_strPCSConnectionString As String) As clsDtPalletLocation
            '=========================================================
            Dim dt As clsDtPalletLocation

            Try
                Dim strSQL As String = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], " _
                 & "[fldPalletLocationLabel] FROM [PalletLocation]"

                Using scConnection As New SqlConnection(g_strPCSConnectionString)
                    scConnection.Open()

                    Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                        Using sdaAdapter As New SqlDataAdapter(scCommand)
                            ' dt is assigned inside the Try; any path that skips this assignment
                            ' throws, so Return dt is reached only with a filled table.
                            dt = New clsDtPalletLocation
                            sdaAdapter.Fill(dt)

                        End Using 'sdaAdapter
                    End Using

                    scConnection.Close()
                End Using

            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)

            End Try

            Return dt
        End Function

        ''' <summary>
        ''' Works like the unfiltered GetDataTable, but appends strOrderBy as an ORDER BY clause.
        ''' Because the sort text is spliced into the SQL rather than parameterised, it is first
        ''' validated against a pattern.
        ''' </summary>
        Friend Shared Function GetDataTableSort(ByVal g_strPCSConnectionString As String, ByVal strOrderBy As String) As clsDtPalletLocation
            '=========================================================
            Dim dt As clsDtPalletLocation

            Try
                ' The pattern accepts one or more comma-separated sort keys. Each key is an
                ' identifier, optionally in brackets, optionally qualified by one dotted part,
                ' optionally followed by ASC or DESC in any case. Example:
                ' "fldPalletLocationDescription DESC, [fldPalletLocationID]" passes, while an
                ' empty string, or text with a semicolon, quote, parenthesis or two bare words in
                ' a row, fails. A Nothing strOrderBy makes IsMatch throw ArgumentNullException,
                ' which is wrapped below.
                If Not System.Text.RegularExpressions.Regex.IsMatch(strOrderBy, "^\s*\[?\w+\]?(\.\[?\w+\]?)?(\s+(ASC|DESC))?(\s*,\s*\[?\w+\]?(\.\[?\w+\]?)?(\s+(ASC|DESC))?)*\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    ' Raised inside the Try, so the caller sees it wrapped with the GetDataTable
                    ' prefix from the catch.
                    Throw New ApplicationException("Invalid sort order: " & strOrderBy)
                End If

                ' Column names in strOrderBy are not checked against the table; an unknown column
                ' passes the pattern and is rejected by the server instead.
                Dim strSQL As String = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], " _
                 & "[fldPalletLocationLabel] FROM [PalletLocation] ORDER BY " & strOrderBy

                Using scConnection As New SqlConnection(g_strPCSConnectionString)
                    scConnection.Open()

                    Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                        Using sdaAdapter As New SqlDataAdapter(scCommand)
                            dt = New clsDtPalletLocation
                            sdaAdapter.Fill(dt)

                        End Using 'sdaAdapter
                    End Using

                    scConnection.Close()
                End Using

            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)

            End Try

            Return dt
        End Function

        Friend Shared Function GetDataTable(ByVal g_strPCSConnectionString As String, ByVal ParamArray aspParams() As SqlParameter) As clsDtPalletLocation
            '=========================================================
            Dim dt As clsDtPalletLocation

            Try
                Dim strSQL As String
                Dim param As SqlParameter
                Dim aryWhereClauses As New List(Of String)

                '------------------------------------------------------------
                ' process auto-generated WHERE clauses...
                '
                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], " _
                 & "[fldPalletLocationLabel] FROM [PalletLocation]"

                For Each param In aspParams
                    If Not param.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                    End If
                    aryWhereClauses.Add("[" & param.ParameterName.Trim(New Char() {"@"c}) & "] = " & param.ParameterName)
                Next

                If aryWhereClauses.Count > 0 Then
                    strSQL = strSQL & " WHERE " & Join(aryWhereClauses.ToArray(), " AND ")
                End If
                '
                ' process auto-generated WHERE clauses...
                '------------------------------------------------------------

                Using scConnection As New SqlConnection(g_strPCSConnectionString)
                    scConnection.Open()

                    Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                        scCommand.Parameters.AddRange(aspParams)
                        Using sdaAdapter As New SqlDataAdapter(scCommand)
                            dt = New clsDtPalletLocation
                            sdaAdapter.Fill(dt)

                        End Using 'sdaAdapter
                    End Using

                    scConnection.Close()
                End Using

            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)

            End Try

            Return dt
        End Function

        ''' <summary>
        ''' Combines the equality filter with a validated sort: the WHERE conditions are built first
        ''' and ORDER BY is appended last.
        ''' </summary>
        Friend Shared Function GetDataTableSort(ByVal g_strPCSConnectionString As String, ByVal strOrderBy As String, ByVal ParamArray aspParams() As SqlParameter) As clsDtPalletLocation
            '=========================================================
            Dim dt As clsDtPalletLocation

            Try
                Dim strSQL As String
                Dim param As SqlParameter
                Dim aryWhereClauses As New List(Of String)

                '------------------------------------------------------------
                ' process auto-generated WHERE clauses...
                '
                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], " _
                 & "[fldPalletLocationLabel] FROM [PalletLocation]"

                For Each param In aspParams
                    If Not param.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & param.ParameterName)
                    End If
                    aryWhereClauses.Add("[" & param.ParameterName.Trim(New Char() {"@"c}) & "] = " & param.ParameterName)
                Next

                If aryWhereClauses.Count > 0 Then
                    strSQL = strSQL & " WHERE " & Join(aryWhereClauses.ToArray(), " AND ")
                End If
                '
                ' process auto-generated WHERE clauses...
                '------------------------------------------------------------

                If Not System.Text.RegularExpressions.Regex.IsMatch(strOrderBy, "^\s*\[?\w+\]?(\.\[?\w+\]?)?(\s+(ASC|DESC))?(\s*,\s*\[?\w+\]?(\.\[?\w+\]?)?(\s+(ASC|DESC))?)*\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    ' Validation uses the same pattern as the unfiltered GetDataTableSort and runs
                    ' after the parameter-name checks, so a missing '@' is reported before a bad
                    ' sort order.
                    Throw New ApplicationException("Invalid sort order: " & strOrderBy)
                End If

                ' ORDER BY follows any WHERE clause, as SQL requires. Example: ... WHERE
                ' [fldPalletLocationActive] = @fldPalletLocationActive ORDER BY
                ' fldPalletLocationDescription DESC.
                strSQL = strSQL & " ORDER BY " & strOrderBy
                Using scConnection As New SqlConnection(g_strPCSConnectionString)
                    scConnection.Open()

                    Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                        scCommand.Parameters.AddRange(aspParams)
                        Using sdaAdapter As New SqlDataAdapter(scCommand)
                            dt = New clsDtPalletLocation
                            sdaAdapter.Fill(dt)

                        End Using 'sdaAdapter
                    End Using

                    scConnection.Close()
                End Using

            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)

            End Try

            Return dt
        End Function

#End Region

#Region "Individual field update methods"

        ''' <Summary>
        ''' Updates a record in the PalletLocation table.
        ''' </Summary>
        Friend Shared Sub Update(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal lngfldPalletLocationID As Int64, ByVal strfldPalletLocationDescription As String, ByVal blnfldPalletLocationActive As Boolean, ByVal strfldPalletLocationLabel As String)
            '=========================================================
            Try
                ' Writes all three non-key columns of one row in a single statement, on a
                ' caller-opened connection outside any transaction. Every column is overwritten,
                ' so pass the current values for fields that should not change.
                Dim strSQL As String = "UPDATE [PalletLocation] SET [fldPalletLocationDescription] = @fldPalletLocationDescription, [fldPalletLocationActive] = @fldPalletLocationActive, [fldPalletLocationLabel] = @fldPalletLocationLabel WHERE [fldPalletLocationID] = @fldPalletLocationID"
                Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngfldPalletLocationID
                    scCommand.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strfldPalletLocationDescription
                    ' The Boolean goes to a Bit parameter, so True is stored as 1 and False as 0.
                    scCommand.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnfldPalletLocationActive
                    ' Only the label maps Nothing to DBNull.Value, which lets this overload store
                    ' NULL in fldPalletLocationLabel; the description is passed exactly as given.
                    If strfldPalletLocationLabel Is Nothing Then
                        scCommand.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        scCommand.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strfldPalletLocationLabel
                    End If
                    ' The affected-row count is not returned, so an ID with no matching row
                    ' completes without error.
                    scCommand.ExecuteNonQuery()
                End Using
            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Update: Error updating record in table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        ''' <Summary>
        ''' Updates a record in the PalletLocation table from a data row.
        ''' </Summary>
        Friend Shared Sub Update(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal drRow As clsDrPalletLocation)
            '=========================================================
            Try
                ' Takes all four values from the row's fields, so the row's key selects the record
                ' to overwrite. A DBNull in the row is sent through as SQL NULL, so no Nothing
                ' check is needed here.
                Dim strSQL As String = "UPDATE [PalletLocation] SET [fldPalletLocationDescription] = @fldPalletLocationDescription, [fldPalletLocationActive] = @fldPalletLocationActive, [fldPalletLocationLabel] = @fldPalletLocationLabel WHERE [fldPalletLocationID] = @fldPalletLocationID"
                Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    ' The row indexer returns Object values, and SqlClient converts them to the
                    ' declared parameter types when the command executes, so a value that cannot
                    ' convert fails at ExecuteNonQuery and is wrapped.
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = drRow("fldPalletLocationID")
                    scCommand.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = drRow("fldPalletLocationDescription")
                    scCommand.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = drRow("fldPalletLocationActive")
                    scCommand.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = drRow("fldPalletLocationLabel")
                    scCommand.ExecuteNonQuery()
                End Using
            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Update: Error updating record in table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        ''' <Summary>
        ''' Updates a record in the PalletLocation table.
        ''' </Summary>
        Friend Shared Sub Update(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As SqlTransaction, ByVal lngfldPalletLocationID As Int64, ByVal strfldPalletLocationDescription As String, ByVal blnfldPalletLocationActive As Boolean, ByVal strfldPalletLocationLabel As String)
            '=========================================================
            Try
                ' Transactional form of the field-by-field update, with the same SQL and null
                ' handling. The command is enlisted in stTransaction, and commit or rollback stays
                ' with the caller.
                Dim strSQL As String = "UPDATE [PalletLocation] SET [fldPalletLocationDescription] = @fldPalletLocationDescription, [fldPalletLocationActive] = @fldPalletLocationActive, [fldPalletLocationLabel] = @fldPalletLocationLabel WHERE [fldPalletLocationID] = @fldPalletLocationID"
                Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngfldPalletLocationID
                    scCommand.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strfldPalletLocationDescription
                    scCommand.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnfldPalletLocationActive
                    ' As in the connection-only overload, a Nothing label becomes DBNull.Value so
                    ' that NULL is written.
                    If strfldPalletLocationLabel Is Nothing Then
                        scCommand.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        scCommand.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strfldPalletLocationLabel
                    End If
                    scCommand.ExecuteNonQuery()
                End Using
            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Update: Error updating record in table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        ''' <Summary>
        ''' Updates a record in the PalletLocation table from a data row.
        ''' </Summary>
        Friend Shared Sub Update(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As SqlTransaction, ByVal drRow As clsDrPalletLocation)
            '=========================================================
            Try
                ' Transactional form of the data-row update: the row's key selects the target
                ' record, and its other three fields overwrite the stored values within
                ' stTransaction.
                Dim strSQL As String = "UPDATE [PalletLocation] SET [fldPalletLocationDescription] = @fldPalletLocationDescription, [fldPalletLocationActive] = @fldPalletLocationActive, [fldPalletLocationLabel] = @fldPalletLocationLabel WHERE [fldPalletLocationID] = @fldPalletLocationID"
                Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                    scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = drRow("fldPalletLocationID")
                    scCommand.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = drRow("fldPalletLocationDescription")
                    scCommand.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = drRow("fldPalletLocationActive")
                    scCommand.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = drRow("fldPalletLocationLabel")
                    scCommand.ExecuteNonQuery()
                End Using
            Catch exThreadAbort As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Update: Error updating record in table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

#End Region

    End Class

End Namespace
