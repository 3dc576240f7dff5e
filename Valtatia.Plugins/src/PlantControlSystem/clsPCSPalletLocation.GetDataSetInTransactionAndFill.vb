' Reads rows of the PalletLocation table, always the same four columns, into strongly typed tables
' and data sets. There are three query shapes: all rows, rows matching one ID, or rows matching a
' caller-supplied list of SqlParameters that becomes a WHERE clause, optionally with LIKE for
' string values and an ORDER BY taken from CheckOrderByClause. The Get functions run on the
' caller's connection and transaction and return a new object. The Fill subs open their own
' connection from a connection string and load into a DataSet the caller owns. Every method wraps
' failures in an ApplicationException that keeps the original as InnerException, except
' ThreadAbortException, which is rethrown unchanged.
Imports System.Data.Sql
Imports System.Data
Imports System.Data.SqlClient

Imports Valtatia.Plugins.PlantControlSystem.clsGenericUtils

Namespace PlantControlSystem
    Partial Friend NotInheritable Class clsPCSPalletLocation


        '*******************************************************************************
        ' Returns a Strongly typed data table for the Pallet Location table, using
        ' a where clause on all items provided in the aspParams array, sorted by a 
        ' given order by.
        '
        ' Additionally, the SQL operator "LIKE" will be used rather than "="
        ' if the value of aspParams is a string
        '*******************************************************************************
        Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams As System.Data.SqlClient.SqlParameter()) As clsPCSPalletLocation.clsDtPalletLocation
            ' The Try also covers building the SQL text, so the '@' check below ends up inside the
            ' wrapping handler too.
            Try
                ' strSelect grows in three stages: the fixed column list, an optional WHERE, then
                ' the ORDER BY.
                Dim strSelect As String
                Dim spParam As SqlParameter

                ' List of individual where clause parts
                '  e.g. {"[city] LIKE @city", [state] = @state"}
                Dim strWhereParams As New List(Of String)

                ' SqlDataAdapter.Fill maps result columns to table columns by name, so a column
                ' renamed or added here must also exist in the typed table under that name.
                strSelect = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

                ' Each parameter adds one predicate, and its column name comes from the parameter
                ' name. Passing Nothing instead of an array makes For Each throw a
                ' NullReferenceException, which the handler below wraps.
                For Each spParam In aspParams
                    ' The '@' is required because one name serves two purposes: it is the
                    ' placeholder as written, and with the '@' stripped it is the column name.
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                                       spParam.ParameterName)
                    End If
                    ' Only a String value selects LIKE, and the caller must put in any wildcards,
                    ' e.g. "Bay%". Numbers, Booleans, Nothing and DBNull.Value all take the "="
                    ' branch.
                    If TypeOf spParam.Value Is String Then
                        ' Trim('@'c) strips '@' from both ends, so "@fldPalletLocationLabel" gives
                        ' "[fldPalletLocationLabel] LIKE @fldPalletLocationLabel".
                        strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
                    Else
                        strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                    End If
                Next

                ' Without this guard an empty parameter list would produce " WHERE " followed by
                ' nothing. With the guard, no parameters means every row is read.
                If strWhereParams.Count > 0 Then
                    ' Example: @fldPalletLocationActive = True and @fldPalletLocationDescription =
                    ' "Bay%" give " WHERE [fldPalletLocationActive] = @fldPalletLocationActive AND
                    ' [fldPalletLocationDescription] LIKE @fldPalletLocationDescription".
                    strSelect &= " WHERE " & Join(strWhereParams.ToArray(), " AND ")
                End If
                ' ORDER BY has to follow the WHERE clause, so it is appended last. strOrderBy is
                ' checked and inserted as SQL text, e.g. "[fldPalletLocationLabel] DESC". An empty
                ' value leaves a bare "ORDER BY ", which SQL Server rejects.
                strSelect &= " ORDER BY " & CheckOrderByClause(strOrderBy)

                ' The command is built on the caller's connection and transaction, and the Using
                ' blocks dispose the command and adapter once the read is done.
                Using Selectcmd As SqlCommand = SqlCommandFactory.Create(strSelect, scConnection, stTransaction)
                    ' The caller's SqlParameter objects are attached as they are, not as copies. A
                    ' parameter that already belongs to another command's collection makes
                    ' AddRange throw ArgumentException.
                    Selectcmd.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(Selectcmd)
                        ' The result is assigned through the function name before it is filled. If
                        ' Fill throws, the exception propagates and the caller gets no partly
                        ' filled table.
                        GetDataTableLikeSort = New clsDtPalletLocation()
                        ' Fill opens the connection if it is closed and returns it to that state
                        ' afterwards. Rows are added in the order the server returns them, so the
                        ' ORDER BY sequence is kept in Rows.
                        da.Fill(GetDataTableLikeSort)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' This handler must come before the general Exception handler, because VB uses the
                ' first matching Catch. Otherwise a thread abort would be wrapped like an ordinary
                ' error.
                Throw
            Catch ex As Exception
                ' The original message is appended and the exception kept as InnerException. The
                ' '@' check's own ApplicationException is therefore wrapped a second time, with
                ' this prefix in front.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        ''********************************************************************************
        '' GetDataTable
        ''
        '' Purpose: Returns a strongly typed data structure for the Pallet Location table. 
        ''          Records returned are the Pallet Location records matching the primary 
        ''          key parameter.
        ''********************************************************************************
        Friend Shared Function GetDataTable(ByVal scConnection As System.Data.SqlClient.SqlConnection _
                     , ByVal stTransaction As System.Data.SqlClient.SqlTransaction _
                     , ByVal lngfldPalletLocationID As Long) As clsDtPalletLocation
            ' The same Try/Catch shape as the parameter-list methods, but the SQL text is fixed
            ' here, so only database or connection errors reach the handler.
            Try
                ' A single parameterised filter on the ID column, with no ORDER BY, so row order
                ' is whatever the server returns.
                Using Selectcmd As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID", scConnection, stTransaction)
                    ' AddWithValue infers the SQL type from the Long argument, i.e. bigint.
                    Selectcmd.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
                    Using da As New SqlDataAdapter(Selectcmd)
                        ' When no row matches, the caller gets an empty table, not Nothing.
                        GetDataTable = New clsDtPalletLocation()
                        da.Fill(GetDataTable)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Rethrows a thread abort unchanged, ahead of the wrapping handler.
                Throw
            Catch ex As Exception
                ' Every other failure, such as a closed connection or a transaction that belongs
                ' to another connection, is wrapped with the table name and its inner exception.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        ''********************************************************************************
        '' GetDataTableSort
        ''
        '' Purpose: Returns a strongly typed data structure, sorted by the given sort
        ''          order for the Pallet Location table. Records returned are the 
        ''          Pallet Location records matching the primary key parameter.
        ''********************************************************************************
        Friend Shared Function GetDataTableSort(ByVal strOrderBy As String _
                     , ByVal scConnection As System.Data.SqlClient.SqlConnection _
                     , ByVal stTransaction As System.Data.SqlClient.SqlTransaction _
                     , ByVal lngfldPalletLocationID As Long) As clsDtPalletLocation
            ' Same as GetDataTable except for the ORDER BY appended to the fixed SQL text.
            Try
                ' The ID filter sits before the appended ORDER BY, as SQL requires. strOrderBy is
                ' checked SQL text, and an empty value leaves a bare ORDER BY that fails.
                Using Selectcmd As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID ORDER BY " & CheckOrderByClause(strOrderBy), scConnection, stTransaction)
                    ' The ID is bound as bigint, so the filter compares numbers, never text.
                    Selectcmd.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
                    Using da As New SqlDataAdapter(Selectcmd)
                        ' A new typed table is created on every call and filled in the ORDER BY
                        ' sequence.
                        GetDataTableSort = New clsDtPalletLocation()
                        da.Fill(GetDataTableSort)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Thread aborts skip the wrapping below.
                Throw
            Catch ex As Exception
                ' Wraps any error from CheckOrderByClause or from the query itself.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        ''********************************************************************************
        '' GetDataSet
        ''
        '' Purpose: Returns a strongly typed data set for the Pallet Location table. 
        ''********************************************************************************
        Friend Shared Function GetDataSet(ByVal scConnection As System.Data.SqlClient.SqlConnection _
                                        , ByVal stTransaction As System.Data.SqlClient.SqlTransaction) As clsDsPalletLocation
            ' Reads the whole table with no filter and no ordering.
            Try
                ' No parameters are added, so the text needs no placeholders.
                Using Selectcmd As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]", scConnection, stTransaction)
                    Using da As New SqlDataAdapter(Selectcmd)
                        ' The return value is a whole typed DataSet, not just a table, so callers
                        ' reach the rows through its table named PalletLocation.
                        GetDataSet = New clsDsPalletLocation
                        ' The "PalletLocation" name makes Fill load into the data set's table of
                        ' that name. Fill adds a new table only if none by that name exists.
                        da.Fill(GetDataSet, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Thread aborts pass through unwrapped.
                Throw
            Catch ex As Exception
                ' Errors carry the message prefix and the original exception.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        ''********************************************************************************
        '' GetDataSetSort
        ''
        '' Purpose: Returns a strongly typed data set, sorted by the given sort order for
        ''          the Pallet Location table. 
        ''********************************************************************************
        Friend Shared Function GetDataSetSort(ByVal strOrderBy As String _
                                        , ByVal scConnection As System.Data.SqlClient.SqlConnection _
                                        , ByVal stTransaction As System.Data.SqlClient.SqlTransaction) As clsDsPalletLocation
            ' The whole table in the caller's chosen order.
            Try
                ' With no WHERE, the ORDER BY follows directly after the FROM clause.
                Using Selectcmd As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] ORDER BY " & CheckOrderByClause(strOrderBy), scConnection, stTransaction)
                    Using da As New SqlDataAdapter(Selectcmd)
                        ' A new data set on each call, so earlier results are never mixed in.
                        GetDataSetSort = New clsDsPalletLocation
                        ' Rows go into the PalletLocation table in the ORDER BY sequence.
                        da.Fill(GetDataSetSort, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Abort passes through unchanged.
                Throw
            Catch ex As Exception
                ' Wraps both CheckOrderByClause and query errors.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        '********************************************************************************
        ' Returns a Strongly typed data set for the Pallet Location table, using
        ' a where clause on all items provided in the aspParams array.
        '********************************************************************************
        Friend Shared Function GetDataSet(ByVal scConnection As System.Data.SqlClient.SqlConnection _
                                        , ByVal stTransaction As System.Data.SqlClient.SqlTransaction _
                                        , ByVal ParamArray aspParams As System.Data.SqlClient.SqlParameter()) As clsDsPalletLocation
            ' Builds the WHERE clause the same way as the LIKE variants, but always compares with
            ' "=".
            Try
                Dim strSelect As String
                Dim spParam As SqlParameter

                ' List of individual where clause parts
                '  e.g. {"[city] LIKE @city", [state] = @state"}
                Dim strWhereParams As New List(Of String)

                ' Starts from the unfiltered select. The loop below may add conditions.
                strSelect = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

                ' Each parameter adds one "=" predicate, whatever the type of its value, so a "%"
                ' in a string value matches a literal percent sign.
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                                       spParam.ParameterName)
                    End If
                    ' Example: "@fldPalletLocationID" with value 7 adds "[fldPalletLocationID] =
                    ' @fldPalletLocationID".
                    strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                Next

                ' An empty parameter list leaves the select unfiltered and returns every row.
                If strWhereParams.Count > 0 Then
                    strSelect &= " WHERE " & Join(strWhereParams.ToArray(), " AND ")
                End If

                Using Selectcmd As SqlCommand = SqlCommandFactory.Create(strSelect, scConnection, stTransaction)
                    ' The placeholders in the text match these parameters by name.
                    Selectcmd.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(Selectcmd)
                        GetDataSet = New clsDsPalletLocation
                        ' The typed data set's PalletLocation table receives the matching rows.
                        da.Fill(GetDataSet, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Thread aborts are not wrapped.
                Throw
            Catch ex As Exception
                ' The '@' check failure arrives here too and is wrapped a second time.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        '********************************************************************************
        ' Returns a Strongly typed data set for the Pallet Location table, using
        ' a where clause on all items provided in the aspParams array, sorted by a 
        ' given order by.
        '********************************************************************************
        Friend Shared Function GetDataSetSort(ByVal strOrderBy As String _
                                        , ByVal scConnection As System.Data.SqlClient.SqlConnection _
                                        , ByVal stTransaction As System.Data.SqlClient.SqlTransaction _
                                        , ByVal ParamArray aspParams As System.Data.SqlClient.SqlParameter()) As clsDsPalletLocation
            ' Equality filter plus ordering. The steps are the same as the unsorted overload, with
            ' the ORDER BY appended last.
            Try
                Dim strSelect As String
                Dim spParam As SqlParameter

                ' List of individual where clause parts
                '  e.g. {"[city] = @city", [state] = @state"}
                Dim strWhereParams As New List(Of String)

                ' The base select without filter or ordering.
                strSelect = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

                ' Every parameter must start with '@' before any SQL is run, so one bad name
                ' rejects the whole call.
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                                       spParam.ParameterName)
                    End If
                    ' Always "=": string values are compared exactly, not as patterns.
                    strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                Next

                ' Skips the WHERE keyword when there are no parameters.
                If strWhereParams.Count > 0 Then
                    strSelect &= " WHERE " & Join(strWhereParams.ToArray(), " AND ")
                End If
                ' Appended after the optional WHERE. With no parameters it follows straight after
                ' FROM, e.g. "... FROM [PalletLocation] ORDER BY [fldPalletLocationLabel]".
                strSelect &= " ORDER BY " & CheckOrderByClause(strOrderBy)

                Using Selectcmd As SqlCommand = SqlCommandFactory.Create(strSelect, scConnection, stTransaction)
                    ' Binds the caller's parameters to the placeholders built above.
                    Selectcmd.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(Selectcmd)
                        GetDataSetSort = New clsDsPalletLocation
                        ' The filtered and sorted rows land in the data set's PalletLocation
                        ' table.
                        da.Fill(GetDataSetSort, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Abort rethrown as is.
                Throw
            Catch ex As Exception
                ' Wraps errors from validation, ordering or the query.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        '********************************************************************************
        ' Returns a Strongly typed data set for the Pallet Location table, using
        ' a where clause on all items provided in the aspParams array.
        '
        ' Additionally, the SQL operator "LIKE" will be used rather than "="
        ' if the value of aspParams is a string
        '********************************************************************************
        Friend Shared Function GetDataSetLike(ByVal scConnection As System.Data.SqlClient.SqlConnection _
                                        , ByVal stTransaction As System.Data.SqlClient.SqlTransaction _
                                        , ByVal ParamArray aspParams As System.Data.SqlClient.SqlParameter()) As clsDsPalletLocation
            ' Same as the equality overload of GetDataSet, except that string values are matched
            ' with LIKE.
            Try
                Dim strSelect As String
                Dim spParam As SqlParameter

                ' List of individual where clause parts
                '  e.g. {"[city] LIKE @city", [state] = @state"}
                Dim strWhereParams As New List(Of String)

                ' The unfiltered four-column select to which predicates are added.
                strSelect = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

                ' The operator is chosen separately for each parameter, so one query can mix LIKE
                ' and "=" predicates.
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                                       spParam.ParameterName)
                    End If
                    ' The runtime type of Value decides the operator, not the parameter's DbType.
                    ' A String value set with SqlDbType.Int would still get LIKE.
                    If TypeOf spParam.Value Is String Then
                        strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
                    Else
                        ' Non-string values, Nothing included, take "=".
                        strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                    End If
                Next

                ' When there are no parameters, no WHERE is written and all rows are returned.
                If strWhereParams.Count > 0 Then
                    strSelect &= " WHERE " & Join(strWhereParams.ToArray(), " AND ")
                End If

                Using Selectcmd As SqlCommand = SqlCommandFactory.Create(strSelect, scConnection, stTransaction)
                    ' Parameters are attached after the text is built, and their names match its
                    ' placeholders.
                    Selectcmd.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(Selectcmd)
                        GetDataSetLike = New clsDsPalletLocation
                        ' Rows are filled into the PalletLocation table of a new typed data set.
                        da.Fill(GetDataSetLike, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Thread abort passes through.
                Throw
            Catch ex As Exception
                ' Everything else is wrapped with its inner exception.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        '********************************************************************************
        ' Returns a Strongly typed data set for the Pallet Location table, using
        ' a where clause on all items provided in the aspParams array, sorted by a 
        ' given order by.
        '
        ' Additionally, the SQL operator "LIKE" will be used rather than "="
        ' if the value of aspParams is a string
        '********************************************************************************
        Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String _
                                        , ByVal scConnection As System.Data.SqlClient.SqlConnection _
                                        , ByVal stTransaction As System.Data.SqlClient.SqlTransaction _
                                        , ByVal ParamArray aspParams As System.Data.SqlClient.SqlParameter()) As clsDsPalletLocation
            ' Combines LIKE matching for string values with a caller-chosen ORDER BY.
            Try
                Dim strSelect As String
                Dim spParam As SqlParameter

                ' List of individual where clause parts
                '  e.g. {"[city] LIKE @city", [state] = @state"}
                Dim strWhereParams As New List(Of String)

                ' The base four-column select.
                strSelect = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

                ' Parameters are checked and turned into predicates one by one, in the order the
                ' caller passed them.
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                                       spParam.ParameterName)
                    End If
                    ' String values give LIKE, e.g. "A-%" matches every label that begins with
                    ' "A-". Other values give "=".
                    If TypeOf spParam.Value Is String Then
                        strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
                    Else
                        strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                    End If
                Next

                ' No parameters means no WHERE, and only the ORDER BY follows FROM.
                If strWhereParams.Count > 0 Then
                    strSelect &= " WHERE " & Join(strWhereParams.ToArray(), " AND ")
                End If
                ' ORDER BY is appended after the WHERE clause; strOrderBy is checked SQL text.
                strSelect &= " ORDER BY " & CheckOrderByClause(strOrderBy)

                Using Selectcmd As SqlCommand = SqlCommandFactory.Create(strSelect, scConnection, stTransaction)
                    ' The parameter objects join this command's collection. Reusing one of them in
                    ' another command while it still belongs here fails.
                    Selectcmd.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(Selectcmd)
                        GetDataSetLikeSort = New clsDsPalletLocation
                        ' Rows are loaded in the ORDER BY sequence.
                        da.Fill(GetDataSetLikeSort, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Thread abort rethrown.
                Throw
            Catch ex As Exception
                ' The wrapped message keeps the original as InnerException.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        '********************************************************************************
        ' GetDataSet
        '
        ' Purpose: Returns a strongly typed data structure for the Pallet Location table. 
        '          Records returned are the Pallet Location records matching the primary 
        '          key parameter.
        '********************************************************************************
        Friend Shared Function GetDataSet(ByVal scConnection As System.Data.SqlClient.SqlConnection _
                     , ByVal stTransaction As System.Data.SqlClient.SqlTransaction _
                     , ByVal lngfldPalletLocationID As Long) As clsDsPalletLocation
            ' Single-ID lookup that returns a data set instead of a table.
            Try
                ' The fixed text with one ID placeholder.
                Using Selectcmd As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID", scConnection, stTransaction)
                    ' The Long binds as bigint.
                    Selectcmd.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
                    Using da As New SqlDataAdapter(Selectcmd)
                        GetDataSet = New clsDsPalletLocation
                        ' When no row matches, the PalletLocation table stays empty.
                        da.Fill(GetDataSet, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Thread abort rethrown.
                Throw
            Catch ex As Exception
                ' Other errors are wrapped.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

#Region "CRUD Select Methods"

        '********************************************************************************
        ' GetRecord
        '
        ' Purpose: Returns a strongly typed data structure for the Pallet Location table. 
        '          Records returned are the Pallet Location records matching the primary 
        '          key parameter.
        '********************************************************************************
        Friend Shared Function GetRecord(ByVal scConnection As System.Data.SqlClient.SqlConnection _
                     , ByVal stTransaction As System.Data.SqlClient.SqlTransaction _
                     , ByVal lngfldPalletLocationID As Long) As clsDsPalletLocation
            ' Same query and result as the ID overload of GetDataSet. Only the name in the error
            ' message differs.
            Try
                ' The text filters on the ID column alone.
                Using Selectcmd As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID", _
                                                               scConnection, stTransaction)
                    ' The ID is passed as a bigint parameter, never spliced into the text.
                    Selectcmd.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
                    Using da As New SqlDataAdapter(Selectcmd)
                        GetRecord = New clsDsPalletLocation
                        ' The typed data set's PalletLocation table receives the matched rows.
                        da.Fill(GetRecord, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Thread abort rethrown.
                Throw
            Catch ex As Exception
                ' Other failures are wrapped with the GetRecord prefix.
                Throw New ApplicationException("clsPCSPalletLocation.GetRecord: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        '********************************************************************************
        ' Returns a Strongly typed data set for the Pallet Location table, using
        ' a where clause on all items provided in the aspParams array.
        '********************************************************************************
        Friend Shared Function GetRecord(ByVal scConnection As System.Data.SqlClient.SqlConnection _
                                        , ByVal stTransaction As System.Data.SqlClient.SqlTransaction _
                                        , ByVal ParamArray aspParams As System.Data.SqlClient.SqlParameter()) As clsDsPalletLocation
            ' Parameter-list lookup with equality only. It builds the same SQL as the matching
            ' GetDataSet overload.
            Try
                Dim strSelect As String
                Dim spParam As SqlParameter

                ' List of individual where clause parts
                '  e.g. {"[city] = @city", [state] = @state"}
                Dim strWhereParams As New List(Of String)

                ' The base select.
                strSelect = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

                ' Each parameter is validated and turned into a predicate.
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                                       spParam.ParameterName)
                    End If
                    ' Always "=": the parameter name without '@' becomes the bracketed column.
                    strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                Next

                ' No parameters means no WHERE, which returns all rows even though the method is
                ' named for a single record.
                If strWhereParams.Count > 0 Then
                    strSelect &= " WHERE " & Join(strWhereParams.ToArray(), " AND ")
                End If

                Using Selectcmd As SqlCommand = SqlCommandFactory.Create(strSelect, scConnection, stTransaction)
                    ' Binds the caller's parameters.
                    Selectcmd.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(Selectcmd)
                        GetRecord = New clsDsPalletLocation
                        ' Rows go into the PalletLocation table.
                        da.Fill(GetRecord, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Thread abort rethrown.
                Throw
            Catch ex As Exception
                ' Other failures are wrapped.
                Throw New ApplicationException("clsPCSPalletLocation.GetRecord: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        '********************************************************************************
        ' Returns a Strongly typed data set for the Pallet Location table, using
        ' a where clause on all items provided in the aspParams array.
        '
        ' Additionally, the SQL operator "LIKE" will be used rather than "="
        ' if the value of aspParams is a string
        '********************************************************************************
        Friend Shared Function GetRecordLike(ByVal scConnection As System.Data.SqlClient.SqlConnection _
                                        , ByVal stTransaction As System.Data.SqlClient.SqlTransaction _
                                        , ByVal ParamArray aspParams As System.Data.SqlClient.SqlParameter()) As clsDsPalletLocation
            ' The LIKE counterpart of the parameter-list GetRecord.
            Try
                Dim strSelect As String
                Dim spParam As SqlParameter

                ' List of individual where clause parts
                '  e.g. {"[city] LIKE @city", [state] = @state"}
                Dim strWhereParams As New List(Of String)

                ' The base select.
                strSelect = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

                ' The loop picks an operator for each parameter.
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                                       spParam.ParameterName)
                    End If
                    ' String values give LIKE, and all others give "=".
                    If TypeOf spParam.Value Is String Then
                        strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
                    Else
                        strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                    End If
                Next

                ' The WHERE is added only when at least one predicate exists.
                If strWhereParams.Count > 0 Then
                    strSelect &= " WHERE " & Join(strWhereParams.ToArray(), " AND ")
                End If

                Using Selectcmd As SqlCommand = SqlCommandFactory.Create(strSelect, scConnection, stTransaction)
                    ' The parameters are attached by name.
                    Selectcmd.Parameters.AddRange(aspParams)
                    Using da As New SqlDataAdapter(Selectcmd)
                        GetRecordLike = New clsDsPalletLocation
                        ' Because LIKE can match many rows, the PalletLocation table may hold more
                        ' than one record.
                        da.Fill(GetRecordLike, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Thread abort rethrown.
                Throw
            Catch ex As Exception
                ' Other failures are wrapped.
                Throw New ApplicationException("clsPCSPalletLocation.GetRecord: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Loads every row into a DataSet the caller supplies, over a private connection built from
        ''' the given string, so the read takes no part in any transaction the caller has open.
        ''' </summary>
        Friend Shared Sub Fill(ByVal g_strPCSConnectionString As String _
                             , ByVal dsDataSet As DataSet)
            Try
                Dim strCommandText As String

                ' The same four columns, with no filter or ordering.
                strCommandText = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"
                ' This connection exists only for the call, and the Using block disposes it even
                ' when Fill throws.
                Using objConnection As New SqlConnection(g_strPCSConnectionString)
                    ' Opened explicitly so the connection is ready before the command runs.
                    objConnection.Open()
                    ' Nothing is passed as the transaction because this connection never has one.
                    Using Selectcmd As SqlCommand = SqlCommandFactory.Create(strCommandText, objConnection, Nothing)
                        Using da As New SqlDataAdapter(Selectcmd)
                            ' Rows are added to the caller's PalletLocation table, which is
                            ' created if missing. If that table has a primary key, rows with a
                            ' matching key are updated instead of duplicated, so repeated calls
                            ' refresh rather than append.
                            da.Fill(dsDataSet, "PalletLocation")
                        End Using
                    End Using
                    ' Closed on the normal path, and disposal also covers the error path.
                    objConnection.Close()
                End Using

            Catch ex As Threading.ThreadAbortException
                ' Thread abort rethrown.
                Throw
            Catch ex As Exception
                ' Failures are wrapped with the Fill prefix, including connection-string and open
                ' errors.
                Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Like Fill but ordered. The strOrderBy parameter comes last in this signature.
        ''' </summary>
        Friend Shared Sub FillSort(ByVal g_strPCSConnectionString As String _
                             , ByVal dsDataSet As DataSet _
                        , ByVal strOrderBy As String)
            Try
                Dim strCommandText As String

                ' strOrderBy is checked SQL text placed after the FROM clause, since this query has
                ' no WHERE.
                strCommandText = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] ORDER BY " & CheckOrderByClause(strOrderBy)
                ' A private connection for the duration of the call.
                Using objConnection As New SqlConnection(g_strPCSConnectionString)
                    ' The connection must be open before the adapter runs the command here.
                    objConnection.Open()
                    ' The command runs without a transaction on its own connection.
                    Using Selectcmd As SqlCommand = SqlCommandFactory.Create(strCommandText, objConnection, Nothing)
                        Using da As New SqlDataAdapter(Selectcmd)
                            ' Rows are added to or merged into the caller's PalletLocation table.
                            ' Existing rows keep their positions, so the new ordering applies only
                            ' to rows added by this call.
                            da.Fill(dsDataSet, "PalletLocation")
                        End Using
                    End Using
                    ' Explicit close on success, and the Using block covers failures.
                    objConnection.Close()
                End Using

            Catch ex As Threading.ThreadAbortException
                ' Thread abort rethrown.
                Throw
            Catch ex As Exception
                ' Errors from ordering, the connection or the query are wrapped.
                Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        '********************************************************************************
        ' Returns a Strongly typed data set for the Pallet Location table, using
        ' a where clause on all items provided in the aspParams array.
        '********************************************************************************
        Friend Shared Sub Fill(ByVal g_strPCSConnectionString As String _
                                        , ByVal dsDataSet As DataSet _
                                        , ByVal ParamArray aspParams As System.Data.SqlClient.SqlParameter())
            ' The WHERE clause is built before any connection is opened, so a bad parameter name
            ' fails without touching the database.
            Try
                Dim strSelect As String
                Dim spParam As SqlParameter

                ' List of individual where clause parts
                '  e.g. {"[city] = @city", [state] = @state"}
                Dim strWhereParams As New List(Of String)

                ' The base select.
                strSelect = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

                ' Each parameter becomes an equality predicate.
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                                       spParam.ParameterName)
                    End If
                    ' Always "="; "@fldPalletLocationActive" with True gives
                    ' "[fldPalletLocationActive] = @fldPalletLocationActive".
                    strWhereParams.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                Next

                ' No parameters loads every row into the caller's data set.
                If strWhereParams.Count > 0 Then
                    strSelect &= " WHERE " & Join(strWhereParams.ToArray(), " AND ")
                End If

                ' A private connection built from the string, separate from any the caller holds.
                Using objConnection As New SqlConnection(g_strPCSConnectionString)
                    ' Opened before the command is built and run.
                    objConnection.Open()
                    Using Selectcmd As SqlCommand = SqlCommandFactory.Create(strSelect, objConnection, Nothing)
                        ' The caller's parameters are attached to this private command.
                        Selectcmd.Parameters.AddRange(aspParams)
                        Using da As New SqlDataAdapter(Selectcmd)
                            ' Matching rows are added to or merged into the caller's
                            ' PalletLocation table, next to any rows already there.
                            da.Fill(dsDataSet, "PalletLocation")
                        End Using
                    End Using
                    ' Closed on success, and disposed either way by the Using block.
                    objConnection.Close()
                End Using

            Catch ex As Threading.ThreadAbortException
                ' Thread abort rethrown.
                Throw
            Catch ex As Exception
                ' Other failures are wrapped, with the original as InnerException.
                Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

#End Region
    End Class
End Namespace
