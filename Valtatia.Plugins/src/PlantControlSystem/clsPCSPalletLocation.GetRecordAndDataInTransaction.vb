' Reads rows of the PalletLocation table into typed containers (a data set, a data table or a
' single data row), always selecting the same four columns. Each method builds a SELECT, gets a
' command from SqlCommandFactory.Create for the given connection and transaction, and lets a
' SqlDataAdapter fill the result. The ParamArray overloads turn each parameter's name, minus its
' '@', into a column name and join the conditions with AND. They use LIKE for string values in the
' Like variants and equality everywhere else, and the Sort variants append an ORDER BY built by
' CheckOrderByClause. The data set methods pass Nothing as the transaction, while the data table
' and data row methods hand the caller's transaction on. Each method rethrows every failure except
' a thread abort as an ApplicationException that carries a method prefix and the original as its
' inner exception.
Option Strict On
Option Explicit On 

Imports System.Data.SqlClient
Imports Valtatia.Plugins.PlantControlSystem
Imports PlantControlSystem.Service.DataContracts
Imports PlantControlSystem.Service.DataContracts.Requests

Namespace PlantControlSystem
    Partial Friend NotInheritable Class clsPCSPalletLocation

        ''' <summary>
        ''' Returns the rows matching every supplied parameter in a new typed data set. With no
        ''' parameters no WHERE is added and the whole table is read.
        ''' </summary>
        Friend Shared Function GetDataSetLike(ByVal scConnection As SqlClient.SqlConnection, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDsPalletLocation
            Try
                Dim strSql As String
                Dim aspParam As SqlClient.SqlParameter
                ' Holds one condition per parameter; the conditions are joined with AND once the
                ' loop ends.
                Dim aWhere As Generic.List(Of String) = New Generic.List(Of String)

                strSql = "SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]"

                ' Each parameter becomes one condition whose column is the parameter name without
                ' '@', so every parameter must be named after a PalletLocation column, e.g.
                ' @fldPalletLocationLabel filters [fldPalletLocationLabel].
                For Each aspParam In aspParams
                    ' The throw happens inside the Try, so the caller receives this message as the
                    ' inner exception of the wrapping ApplicationException from the Catch below,
                    ' not directly.
                    If Not aspParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                    End If
                    ' String values get LIKE so callers can pass wildcards: a value of 'A%' for
                    ' @fldPalletLocationLabel gives [fldPalletLocationLabel] LIKE
                    ' @fldPalletLocationLabel and matches labels starting with A. A DBNull or
                    ' Nothing value is not a String and takes the equality branch.
                    If TypeOf aspParam.Value Is String Then
                        ' Trim strips '@' from both ends of the name only; any '@' inside the name
                        ' stays part of the bracketed column name.
                        aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & aspParam.ParameterName)
                    Else
                        ' Non-string values such as a Long id or a Boolean active flag are
                        ' compared with equality.
                        aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                    End If
                Next

                ' Two parameters give, for example, WHERE [fldPalletLocationActive] =
                ' @fldPalletLocationActive AND [fldPalletLocationLabel] LIKE
                ' @fldPalletLocationLabel.
                If aWhere.Count > 0 Then
                    strSql += " WHERE " & Join(aWhere.ToArray, " AND ")
                End If

                ' The factory receives the assembled text, the connection and Nothing for the
                ' transaction.
                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    ' The same parameter objects that named the conditions are attached here, so
                    ' the names in the SQL and in the collection always match. A SqlParameter can
                    ' belong to only one command's collection, so callers should build new
                    ' parameter objects for each call.
                    scCommand.Parameters.AddRange(aspParams)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        ' The return variable is set before Fill; if Fill throws, the Catch turns
                        ' the call into an exception, so a partly filled set is never handed back.
                        GetDataSetLike = New clsDsPalletLocation()
                        ' Fill opens a closed connection for the query and closes it again, but
                        ' leaves an already open connection open; rows land in the data set's
                        ' table named PalletLocation.
                        sdaAdapter.Fill(GetDataSetLike, "PalletLocation")
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                ' A thread abort is rethrown unchanged rather than wrapped, so code above sees the
                ' abort's own exception type.
                Throw
            Catch Ex As Exception
                ' Any other failure, including the '@' check above, is wrapped with a
                ' table-specific message; this prefix is shared by the other data set methods in
                ' this file.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Filters like GetDataSetLike and then sorts; strOrderBy comes first in the signature
        ''' because a ParamArray has to be the last parameter.
        ''' </summary>
        Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlClient.SqlConnection, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDsPalletLocation
            Try
                Dim strSql As String
                Dim aspParam As SqlClient.SqlParameter
                Dim aWhere As Generic.List(Of String) = New Generic.List(Of String)

                strSql = "SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]"

                ' Same name-to-column rule as GetDataSetLike: the trimmed parameter name is the
                ' column and must carry a leading '@'.
                For Each aspParam In aspParams
                    If Not aspParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                    End If
                    ' Strings use LIKE so wildcard patterns work; every other value type is
                    ' compared with equality.
                    If TypeOf aspParam.Value Is String Then
                        aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & aspParam.ParameterName)
                    Else
                        aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                    End If
                Next

                ' The WHERE is added before the ORDER BY below, the order SQL requires.
                If aWhere.Count > 0 Then
                    strSql += " WHERE " & Join(aWhere.ToArray, " AND ")
                End If

                ' The sort text cannot be sent as a SQL parameter, so it is concatenated after
                ' passing through CheckOrderByClause. ORDER BY is always appended, so an empty
                ' result from that check would leave the statement ending in "ORDER BY " and make
                ' it fail.
                strSql += " ORDER BY " & CheckOrderByClause(strOrderBy)

                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    ' The parameters are attached after the full text is built; their names match
                    ' the placeholders written in the loop above.
                    scCommand.Parameters.AddRange(aspParams)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        GetDataSetLikeSort = New clsDsPalletLocation()
                        sdaAdapter.Fill(GetDataSetLikeSort, "PalletLocation")
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                ' The message prefix names GetDataSet, the same as the unsorted method.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Reads the row whose key equals lngfldPalletLocationID into a new data set; an unknown id
        ''' gives an empty PalletLocation table, not an error.
        ''' </summary>
        Friend Shared Function GetDataSet(ByVal scConnection As SqlClient.SqlConnection, ByVal lngfldPalletLocationID As Long) As clsDsPalletLocation
            Try
                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]" _
                & " WHERE [fldPalletLocationID] = @fldPalletLocationID", scConnection, Nothing)

                    ' AddWithValue infers BigInt from the Long argument, so the id is sent as a
                    ' 64-bit integer.
                    scCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        GetDataSet = New clsDsPalletLocation()
                        sdaAdapter.Fill(GetDataSet, "PalletLocation")
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Same key lookup as GetDataSet with an ORDER BY added; the sort changes the result only
        ''' when several rows share the id.
        ''' </summary>
        Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlClient.SqlConnection, ByVal lngfldPalletLocationID As Long) As clsDsPalletLocation
            Try

                ' The ORDER BY text is concatenated after the WHERE while the command is created,
                ' so CheckOrderByClause runs before any database work.
                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]" _
                & " WHERE [fldPalletLocationID] = @fldPalletLocationID" _
                & " ORDER BY " & CheckOrderByClause(strOrderBy), scConnection, Nothing)

                    scCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        GetDataSetSort = New clsDsPalletLocation()
                        sdaAdapter.Fill(GetDataSetSort, "PalletLocation")
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Runs the same query as GetDataSet for one id and returns the same kind of data set; only
        ''' the error message prefix differs.
        ''' </summary>
        Friend Shared Function GetRecord(ByVal scConnection As SqlClient.SqlConnection, ByVal lngfldPalletLocationID As Long) As clsDsPalletLocation
            Try
                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]" _
                & " WHERE [fldPalletLocationID] = @fldPalletLocationID", scConnection, Nothing)

                    scCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        GetRecord = New clsDsPalletLocation()
                        sdaAdapter.Fill(GetRecord, "PalletLocation")
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetRecord: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Unlike the Like variants, every parameter becomes an equality test, so a string such as
        ''' 'A%' is matched literally, percent sign included.
        ''' </summary>
        Friend Shared Function GetRecord(ByVal scConnection As SqlClient.SqlConnection, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDsPalletLocation
            Try
                Dim strSql As String
                Dim aspParam As SqlClient.SqlParameter
                Dim aWhere As Generic.List(Of String) = New Generic.List(Of String)

                strSql = "SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]"

                For Each aspParam In aspParams
                    If Not aspParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                    End If
                    ' An equality test against a DBNull value finds no rows under SQL Server's
                    ' default ANSI_NULLS behaviour, because NULL = NULL is not true there.
                    aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                Next

                If aWhere.Count > 0 Then
                    strSql += " WHERE " & Join(aWhere.ToArray, " AND ")
                End If

                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    ' Parameters are attached in the order given, the same order their conditions
                    ' appear in the WHERE.
                    scCommand.Parameters.AddRange(aspParams)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        GetRecord = New clsDsPalletLocation()
                        sdaAdapter.Fill(GetRecord, "PalletLocation")
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetRecord: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Filters the same way as GetDataSetLike and returns a data set; only its error message
        ''' prefix, taken from GetRecord, differs.
        ''' </summary>
        Friend Shared Function GetRecordLike(ByVal scConnection As SqlClient.SqlConnection, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDsPalletLocation
            Try
                Dim strSql As String
                Dim aspParam As SqlClient.SqlParameter
                Dim aWhere As Generic.List(Of String) = New Generic.List(Of String)

                strSql = "SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]"

                For Each aspParam In aspParams
                    If Not aspParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                    End If
                    ' LIKE applies only when the value is a String; Nothing and DBNull values get
                    ' equality.
                    If TypeOf aspParam.Value Is String Then
                        aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & aspParam.ParameterName)
                    Else
                        aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                    End If
                Next

                If aWhere.Count > 0 Then
                    strSql += " WHERE " & Join(aWhere.ToArray, " AND ")
                End If

                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    ' No transaction was passed to the factory, so this read takes part only in
                    ' whatever the connection itself is doing.
                    scCommand.Parameters.AddRange(aspParams)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        GetRecordLike = New clsDsPalletLocation()
                        sdaAdapter.Fill(GetRecordLike, "PalletLocation")
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetRecord: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Reads the whole table within stTransaction and returns only its first row, or Nothing
        ''' when the table is empty. There is no WHERE or ORDER BY, so the server decides which row
        ''' comes first.
        ''' </summary>
        Friend Shared Function GetDataRow(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As clsDrPalletLocation
            Dim drRow As clsDrPalletLocation = Nothing
            Try
                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]", scConnection, stTransaction)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        ' A typed table is filled so its rows are clsDrPalletLocation, which the
                        ' CType below relies on; the table is disposed on leaving this block,
                        ' while the row already taken from it is returned.
                        Using dtPalletLocation As clsDtPalletLocation = New clsDtPalletLocation()
                            ' Filling a table directly, rather than a named table in a data set,
                            ' needs no table name.
                            sdaAdapter.Fill(dtPalletLocation)
                            ' With zero rows drRow stays Nothing, so callers must check for
                            ' Nothing; no exception is raised.
                            If dtPalletLocation.Rows.Count > 0 Then
                                drRow = CType(dtPalletLocation.Rows(0), clsDrPalletLocation)
                            End If
                        End Using
                    End Using
                End Using
                ' The Return comes after the Using blocks, so the command, adapter and table are
                ' disposed before the row goes back.
                Return drRow
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Builds an equality filter from the parameters within stTransaction and returns the first
        ''' matching row or Nothing. A bare GetDataRow(conn, tx) call binds to the overload without
        ''' a ParamArray, because VB prefers a candidate that needs no expansion; with no parameters
        ''' both read the unfiltered table.
        ''' </summary>
        Friend Shared Function GetDataRow(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDrPalletLocation
            Dim drRow As clsDrPalletLocation = Nothing
            Try
                Dim strSql As String
                Dim aspParam As SqlClient.SqlParameter
                Dim aWhere As Generic.List(Of String) = New Generic.List(Of String)

                strSql = "SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]"

                For Each aspParam In aspParams
                    If Not aspParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                    End If
                    ' Always equality here: a string value containing '%' is compared as written.
                    aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                Next

                If aWhere.Count > 0 Then
                    strSql += " WHERE " & Join(aWhere.ToArray, " AND ")
                End If

                ' The caller's transaction is handed to the factory, so this read can run inside
                ' work the caller has not yet committed.
                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)
                    scCommand.Parameters.AddRange(aspParams)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        Using dtPalletLocation As clsDtPalletLocation = New clsDtPalletLocation()
                            sdaAdapter.Fill(dtPalletLocation)
                            ' Only the first matching row is kept even if several match; the rest
                            ' are dropped along with the table.
                            If dtPalletLocation.Rows.Count > 0 Then
                                drRow = CType(dtPalletLocation.Rows(0), clsDrPalletLocation)
                            End If
                        End Using
                    End Using
                End Using
                Return drRow
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Same as the filtered GetDataRow except that string parameters use LIKE; a broad pattern
        ''' such as '%' can match many rows, and only the first is returned.
        ''' </summary>
        Friend Shared Function GetDataRowLike(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDrPalletLocation
            Dim drRow As clsDrPalletLocation = Nothing
            Try
                Dim strSql As String
                Dim aspParam As SqlClient.SqlParameter
                Dim aWhere As Generic.List(Of String) = New Generic.List(Of String)

                strSql = "SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]"

                For Each aspParam In aspParams
                    If Not aspParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                    End If
                    ' The string test looks at the parameter's Value at call time, so a parameter
                    ' set to DBNull falls back to equality.
                    If TypeOf aspParam.Value Is String Then
                        aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & aspParam.ParameterName)
                    Else
                        aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                    End If
                Next

                If aWhere.Count > 0 Then
                    strSql += " WHERE " & Join(aWhere.ToArray, " AND ")
                End If

                ' Runs within stTransaction, unlike the LIKE search that returns a data set.
                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)
                    scCommand.Parameters.AddRange(aspParams)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        Using dtPalletLocation As clsDtPalletLocation = New clsDtPalletLocation()
                            sdaAdapter.Fill(dtPalletLocation)
                            If dtPalletLocation.Rows.Count > 0 Then
                                drRow = CType(dtPalletLocation.Rows(0), clsDrPalletLocation)
                            End If
                        End Using
                    End Using
                End Using
                Return drRow
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Looks up one key inside stTransaction and returns Nothing for an unknown id. A Long
        ''' third argument selects this overload, since the ParamArray overload accepts only
        ''' SqlParameter values.
        ''' </summary>
        Friend Shared Function GetDataRow(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal lngfldPalletLocationID As Long) As clsDrPalletLocation
            Dim drRow As clsDrPalletLocation = Nothing
            Try
                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]" _
                & " WHERE [fldPalletLocationID] = @fldPalletLocationID", scConnection, stTransaction)
                    ' BigInt is inferred from the Long, matching the typed id used by the other
                    ' key lookups.
                    scCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        Using dtPalletLocation As clsDtPalletLocation = New clsDtPalletLocation()
                            sdaAdapter.Fill(dtPalletLocation)
                            ' A match on the key column is expected to give at most one row; the
                            ' first is returned in any case.
                            If dtPalletLocation.Rows.Count > 0 Then
                                drRow = CType(dtPalletLocation.Rows(0), clsDrPalletLocation)
                            End If
                        End Using
                    End Using
                End Using
                Return drRow
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Reads the entire table inside stTransaction into a new typed table; an empty table comes
        ''' back as a table with no rows, not Nothing.
        ''' </summary>
        Friend Shared Function GetDataTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As clsDtPalletLocation
            Try
                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]", scConnection, stTransaction)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        ' The typed table is created here and not disposed, so the caller takes
                        ' ownership of it.
                        GetDataTable = New clsDtPalletLocation()
                        sdaAdapter.Fill(GetDataTable)
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Reads the entire table in the order given by the checked clause, within the caller's
        ''' transaction.
        ''' </summary>
        Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As clsDtPalletLocation
            Try
                ' With no WHERE, the ORDER BY follows FROM directly.
                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]" _
                & " ORDER BY " & CheckOrderByClause(strOrderBy), scConnection, stTransaction)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        GetDataTableSort = New clsDtPalletLocation()
                        sdaAdapter.Fill(GetDataTableSort)
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Builds an equality filter from the parameters within stTransaction; with no parameters
        ''' it returns the whole table, the same as the two-argument overload.
        ''' </summary>
        Friend Shared Function GetDataTable(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtPalletLocation
            Try
                Dim strSql As String
                Dim aspParam As SqlClient.SqlParameter
                Dim aWhere As Generic.List(Of String) = New Generic.List(Of String)

                strSql = "SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]"

                For Each aspParam In aspParams
                    If Not aspParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                    End If
                    ' Every condition is an equality test, so callers wanting wildcard matches
                    ' must use GetDataTableLike.
                    aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                Next

                If aWhere.Count > 0 Then
                    strSql += " WHERE " & Join(aWhere.ToArray, " AND ")
                End If

                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)
                    ' Attaching the caller's parameter objects here ties them to this command's
                    ' collection.
                    scCommand.Parameters.AddRange(aspParams)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        GetDataTable = New clsDtPalletLocation()
                        sdaAdapter.Fill(GetDataTable)
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Builds an equality filter, then sorts by the checked clause, all within stTransaction.
        ''' </summary>
        Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtPalletLocation
            Try
                Dim strSql As String
                Dim aspParam As SqlClient.SqlParameter
                Dim aWhere As Generic.List(Of String) = New Generic.List(Of String)

                strSql = "SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]"

                For Each aspParam In aspParams
                    If Not aspParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                    End If
                    ' The trimmed parameter name becomes the column: @fldPalletLocationActive
                    ' becomes [fldPalletLocationActive] = @fldPalletLocationActive.
                    aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                Next

                If aWhere.Count > 0 Then
                    strSql += " WHERE " & Join(aWhere.ToArray, " AND ")
                End If

                ' ORDER BY goes after the optional WHERE; it is appended even when there are no
                ' parameters.
                strSql += " ORDER BY " & CheckOrderByClause(strOrderBy)

                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)
                    scCommand.Parameters.AddRange(aspParams)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        GetDataTableSort = New clsDtPalletLocation()
                        sdaAdapter.Fill(GetDataTableSort)
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

        ''' <summary>
        ''' Like GetDataTable with parameters, but string values use LIKE; runs within stTransaction
        ''' and returns every match as a typed table.
        ''' </summary>
        Friend Shared Function GetDataTableLike(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDtPalletLocation
            Try
                Dim strSql As String
                Dim aspParam As SqlClient.SqlParameter
                Dim aWhere As Generic.List(Of String) = New Generic.List(Of String)

                strSql = "SELECT " _
                & "[fldPalletLocationID], " _
                & "[fldPalletLocationDescription], " _
                & "[fldPalletLocationActive], " _
                & "[fldPalletLocationLabel]" _
                & " FROM [PalletLocation]"

                For Each aspParam In aspParams
                    If Not aspParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                    End If
                    ' A String value switches the condition to LIKE; for example '%North%' on
                    ' @fldPalletLocationDescription matches any description containing North.
                    If TypeOf aspParam.Value Is String Then
                        aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & aspParam.ParameterName)
                    Else
                        aWhere.Add("[" & aspParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & aspParam.ParameterName)
                    End If
                Next

                If aWhere.Count > 0 Then
                    strSql += " WHERE " & Join(aWhere.ToArray, " AND ")
                End If

                Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)
                    ' The parameters keep their caller-supplied types and values; only their names
                    ' were used in the text.
                    scCommand.Parameters.AddRange(aspParams)
                    Using sdaAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(scCommand)
                        GetDataTableLike = New clsDtPalletLocation()
                        sdaAdapter.Fill(GetDataTableLike)
                    End Using
                End Using
            Catch ThreadEx As Threading.ThreadAbortException
                Throw
            Catch Ex As Exception
                ' This shares the GetDataTable message prefix with the other table methods, and
                ' the original exception stays available as the inner exception.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & Ex.Message, Ex)
            End Try
        End Function

    End Class

End Namespace
