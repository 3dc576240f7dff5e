' Reads rows of the PalletLocation table through a connection the caller supplies and returns them
' as a single typed row, a typed table or a typed data set. Each method builds its SELECT text,
' gets a command from SqlCommandFactory.Create, fills through a SqlDataAdapter and disposes the
' command and adapter before returning. The variants differ only in how the text is extended: a
' WHERE clause of equality or LIKE tests built from SqlParameter names, a fixed test on
' fldPalletLocationID, or an ORDER BY clause that first passes mValidatedOrderBy. Every method is
' Shared and keeps no state between calls, and none of them disposes scConnection. Any failure
' other than a thread abort reaches the caller as an ApplicationException that keeps the original
' as its InnerException.
Imports System.Data.SqlClient


Namespace PlantControlSystem
    Partial Friend NotInheritable Class clsPCSPalletLocation

#Region " Methods - Shared - GetData - SqlConnection "

        ''' <summary>
        ''' Retrieves the first record in the table
        ''' </summary>
        ''' <param name="scConnection">A SqlConnection object we can use to connect to the database</param>
        ''' <returns>A single clsDrPalletLocation object, or Nothing if no record was found</returns>
        Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection) As clsDrPalletLocation
            ' dr stays Nothing when the query returns no rows. The row methods signal "not found"
            ' this way, while the table and data set methods return an empty container instead.
            Dim dr As clsDrPalletLocation = Nothing
            Try
                ' There is no ORDER BY, so SQL Server chooses which row counts as first. The whole
                ' table is read just to keep that one row.
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]", scConnection, Nothing)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        Using dt As New clsDtPalletLocation
                            ' Fill opens the connection if it is closed and closes it again
                            ' afterwards. A connection that is already open is left open, so the
                            ' caller controls the connection's lifetime.
                            daAdapter.Fill(dt)
                            ' The DirectCast works only because clsDtPalletLocation produces
                            ' clsDrPalletLocation rows. Any other row type would raise an
                            ' InvalidCastException, which is wrapped below. The returned row still
                            ' belongs to dt after the Using block disposes dt.
                            If dt.Rows.Count > 0 Then dr = DirectCast(dt.Rows(0), clsDrPalletLocation)
                        End Using
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                ' Catch clauses are tested in order, so this clause must stay above the general
                ' one. It lets a thread abort reach callers as a ThreadAbortException rather than
                ' wrapped in an ApplicationException.
                Throw
            Catch ex As Exception
                ' The wrapper's message joins the method tag, the table name and the inner
                ' message. For example, a timeout reads "clsPCSPalletLocation.GetDataRow: Error
                ' retrieving data from table "PalletLocation": " followed by the timeout text, and
                ' the original exception is kept as InnerException.
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dr
        End Function

        ''' <summary>
        ''' Retrieves the first record in the table, accrding to a custom query
        ''' </summary>
        ''' <param name="scConnection">A SqlConnection object we can use to connect to the database</param>
        ''' <param name="aspParams">An array of SqlParameter objects containing the parameter definitions for our custom query</param>
        ''' <returns>A single clsDrPalletLocation object, or Nothing if no record was found</returns>
        Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDrPalletLocation
            ' A call with only a connection binds to the overload without a ParamArray. An
            ' explicit empty array produces no WHERE clause and gives the same result. Passing
            ' Nothing as the array makes the For Each throw, and that error surfaces wrapped in an
            ' ApplicationException.
            Dim dr As clsDrPalletLocation = Nothing
            Try
                ' Get the data
                Dim strSQL As String
                Dim spParam As SqlParameter
                Dim aastrParams As New Generic.List(Of String)

                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"
                ' Each parameter's name also supplies the column it filters, so the filters must
                ' be named after real columns of PalletLocation.
                For Each spParam In aspParams
                    ' This check runs inside the Try, so it reaches the caller wrapped. A
                    ' parameter named "x" gives "clsPCSPalletLocation.GetDataRow: Error retrieving
                    ' data from table "PalletLocation": Parameter name missing leading '@'.
                    ' Parameter: x". A parameter whose name is Nothing fails on StartsWith and is
                    ' wrapped the same way.
                    If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    ' Trim removes every leading and trailing '@'. "@fldPalletLocationActive"
                    ' therefore becomes "[fldPalletLocationActive] = @fldPalletLocationActive",
                    ' which compares the column against the parameter of the same name.
                    aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                Next
                ' Tests are joined with AND, so every filter must hold. With @fldPalletLocationID
                ' and @fldPalletLocationActive the clause is "WHERE [fldPalletLocationID] =
                ' @fldPalletLocationID AND [fldPalletLocationActive] = @fldPalletLocationActive".
                ' With no parameters the SQL stays unfiltered.
                If aastrParams.Count > 0 Then strSQL &= " WHERE " & Join(aastrParams.ToArray, " AND ")
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    ' The same SqlParameter objects named in the SQL are attached here, so the
                    ' names in the text and in the collection always match. ADO.NET rejects a
                    ' SqlParameter that already belongs to another command's collection, so
                    ' callers need fresh parameter objects for each call.
                    cmdSelect.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        Using dt As New clsDtPalletLocation
                            daAdapter.Fill(dt)
                            If dt.Rows.Count > 0 Then dr = DirectCast(dt.Rows(0), clsDrPalletLocation)
                        End Using
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dr
        End Function

        ''' <summary>
        ''' Works like the filtered GetDataRow, but string-valued filters use LIKE instead of
        ''' equality. Its errors carry the GetDataRow tag.
        ''' </summary>
        Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDrPalletLocation
            Dim dr As clsDrPalletLocation = Nothing
            Try
                ' Get the data
                Dim strSQL As String
                Dim spParam As SqlParameter
                Dim aastrParams As New Generic.List(Of String)

                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    ' Only a String value selects LIKE. Numbers, booleans, dates, Nothing and
                    ' DBNull all fall through to "=".
                    If TypeOf (spParam.Value) Is String Then
                        ' With @fldPalletLocationDescription = "Bay%" this gives
                        ' "[fldPalletLocationDescription] LIKE @fldPalletLocationDescription",
                        ' which matches every description starting with "Bay". A string without %
                        ' or _ acts much like equality.
                        aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                    Else
                        aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                    End If
                Next
                If aastrParams.Count > 0 Then strSQL &= " WHERE " & Join(aastrParams.ToArray, " AND ")
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    cmdSelect.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        Using dt As New clsDtPalletLocation
                            daAdapter.Fill(dt)
                            If dt.Rows.Count > 0 Then dr = DirectCast(dt.Rows(0), clsDrPalletLocation)
                        End Using
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dr
        End Function

        ''' <summary>
        ''' Retrieves the record from the dabase
        ''' </summary>
        ''' <param name="scConnection">A SqlConnection object we can use to connect to the database</param>
        ''' <returns>A single clsDrPalletLocation object, or Nothing if no record was found</returns>
        Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal lngfldPalletLocationID As Long) As clsDrPalletLocation
            Dim dr As clsDrPalletLocation = Nothing
            Try
                ' The ID is sent as a parameter rather than written into the text. Only rows whose
                ' fldPalletLocationID equals it are read, and the first of them is returned.
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID", scConnection, Nothing)
                    ' AddWithValue infers the SQL type from the Long argument, which is BigInt.
                    cmdSelect.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        Using dt As New clsDtPalletLocation
                            daAdapter.Fill(dt)
                            If dt.Rows.Count > 0 Then dr = DirectCast(dt.Rows(0), clsDrPalletLocation)
                        End Using
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataRow: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dr
        End Function

        ''' <summary>
        ''' Retrieves all records in the table
        ''' </summary>
        ''' <param name="scConnection">A SqlConnection object we can use to connect to the database</param>
        ''' <returns>A clsDtPalletLocation object containing the records found</returns>
        Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection) As clsDtPalletLocation
            ' dt has no initial value, but every path either assigns it through New or throws. The
            ' method therefore never returns Nothing; an empty table has zero rows.
            Dim dt As clsDtPalletLocation
            Try
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]", scConnection, Nothing)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        ' The table is created inside the adapter's Using block but is not
                        ' disposed. It passes to the caller, who then owns it.
                        dt = New clsDtPalletLocation
                        daAdapter.Fill(dt)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' strOrderBy comes first because the overloads that take a ParamArray must end with it,
        ''' and this one keeps the same argument order.
        ''' </summary>
        Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As clsDtPalletLocation
            Dim dt As clsDtPalletLocation
            Try
                ' mValidatedOrderBy runs inside the Try, so a rejected ORDER BY text also reaches
                ' the caller wrapped in an ApplicationException.
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] ORDER BY " & mValidatedOrderBy(strOrderBy), scConnection, Nothing)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        dt = New clsDtPalletLocation
                        daAdapter.Fill(dt)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Retrieves all records in the table, accrding to a custom query
        ''' </summary>
        ''' <param name="scConnection">A SqlConnection object we can use to connect to the database</param>
        ''' <param name="aspParams">An array of SqlParameter objects containing the parameter definitions for our custom query</param>
        ''' <returns>A clsDtPalletLocation object containing the records found</returns>
        Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtPalletLocation
            ' Builds the same WHERE clause as the filtered GetDataRow, but returns every matching
            ' row rather than only the first.
            Dim dt As clsDtPalletLocation
            Try
                ' Get the data
                Dim strSQL As String
                Dim spParam As SqlParameter
                Dim aastrParams As New Generic.List(Of String)

                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                Next
                If aastrParams.Count > 0 Then strSQL &= " WHERE " & Join(aastrParams.ToArray, " AND ")
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    cmdSelect.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        dt = New clsDtPalletLocation
                        daAdapter.Fill(dt)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Combines the equality filters with a validated sort order.
        ''' </summary>
        Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtPalletLocation
            Dim dt As clsDtPalletLocation
            Try
                ' Get the data
                Dim strSQL As String
                Dim spParam As SqlParameter
                Dim aastrParams As New Generic.List(Of String)

                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                Next
                If aastrParams.Count > 0 Then strSQL &= " WHERE " & Join(aastrParams.ToArray, " AND ")
                ' ORDER BY must follow WHERE in T-SQL, so this line has to stay after the WHERE
                ' step. For example, @fldPalletLocationActive with "fldPalletLocationLabel" gives
                ' "... FROM [PalletLocation] WHERE [fldPalletLocationActive] =
                ' @fldPalletLocationActive ORDER BY fldPalletLocationLabel".
                strSQL &= " ORDER BY " & mValidatedOrderBy(strOrderBy)
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    cmdSelect.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        dt = New clsDtPalletLocation
                        daAdapter.Fill(dt)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Returns every row that passes the filters, using LIKE for String values and "=" for all
        ''' other values. Its errors carry the GetDataTable tag.
        ''' </summary>
        Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtPalletLocation
            Dim dt As clsDtPalletLocation
            Try
                ' Get the data
                Dim strSQL As String
                Dim spParam As SqlParameter
                Dim aastrParams As New Generic.List(Of String)

                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    If TypeOf (spParam.Value) Is String Then
                        aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                    Else
                        aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                    End If
                Next
                If aastrParams.Count > 0 Then strSQL &= " WHERE " & Join(aastrParams.ToArray, " AND ")
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    cmdSelect.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        dt = New clsDtPalletLocation
                        daAdapter.Fill(dt)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Same filters as GetDataTableLike, followed by a validated ORDER BY.
        ''' </summary>
        Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDtPalletLocation
            Dim dt As clsDtPalletLocation
            Try
                ' Get the data
                Dim strSQL As String
                Dim spParam As SqlParameter
                Dim aastrParams As New Generic.List(Of String)

                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    If TypeOf (spParam.Value) Is String Then
                        aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                    Else
                        aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                    End If
                Next
                If aastrParams.Count > 0 Then strSQL &= " WHERE " & Join(aastrParams.ToArray, " AND ")
                ' For example, @fldPalletLocationDescription = "A%" sorted by "fldPalletLocationID
                ' DESC" gives "WHERE [fldPalletLocationDescription] LIKE
                ' @fldPalletLocationDescription ORDER BY fldPalletLocationID DESC".
                strSQL &= " ORDER BY " & mValidatedOrderBy(strOrderBy)
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    cmdSelect.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        dt = New clsDtPalletLocation
                        daAdapter.Fill(dt)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Returns a table holding every row with the given ID, or an empty table when none match.
        ''' </summary>
        Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal lngfldPalletLocationID As Long) As clsDtPalletLocation
            Dim dt As clsDtPalletLocation
            Try
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID", scConnection, Nothing)
                    cmdSelect.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        dt = New clsDtPalletLocation
                        daAdapter.Fill(dt)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' The validated ORDER BY text is placed after the fixed ID test. Its parameter is added on
        ''' the next line, after the command text is complete.
        ''' </summary>
        Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal lngfldPalletLocationID As Long) As clsDtPalletLocation
            Dim dt As clsDtPalletLocation
            Try
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID ORDER BY " & mValidatedOrderBy(strOrderBy), scConnection, Nothing)
                    cmdSelect.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        dt = New clsDtPalletLocation
                        daAdapter.Fill(dt)
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataTable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Retrieves all records in the table
        ''' </summary>
        ''' <param name="scConnection">A SqlConnection object we can use to connect to the database</param>
        ''' <returns>A clsDsPalletLocation object containing the records found</returns>
        Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As clsDsPalletLocation
            ' Returns the unfiltered rows inside a clsDsPalletLocation rather than a bare table.
            Dim ds As clsDsPalletLocation
            Try
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]", scConnection, Nothing)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        ds = New clsDsPalletLocation
                        ' Fill loads the rows into the table named "PalletLocation" in ds, and
                        ' adds a table with that name if the data set has none. Callers should
                        ' read the result through that name.
                        daAdapter.Fill(ds, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return ds
        End Function

        ''' <summary>
        ''' Same as GetDataSet, with the rows ordered by the validated ORDER BY text.
        ''' </summary>
        Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As clsDsPalletLocation
            Dim ds As clsDsPalletLocation
            Try
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] ORDER BY " & mValidatedOrderBy(strOrderBy), scConnection, Nothing)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        ds = New clsDsPalletLocation
                        daAdapter.Fill(ds, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return ds
        End Function

        ''' <summary>
        ''' Retrieves all records in the table, accrding to a custom query
        ''' </summary>
        ''' <param name="scConnection">A SqlConnection object we can use to connect to the database</param>
        ''' <param name="aspParams">An array of SqlParameter objects containing the parameter definitions for our custom query</param>
        ''' <returns>A clsDsPalletLocation object containing the records found</returns>
        Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsPalletLocation
            ' Equality filters only. String values are not turned into LIKE tests here.
            Dim ds As clsDsPalletLocation
            Try
                ' Get the data
                Dim strSQL As String
                Dim spParam As SqlParameter
                Dim aastrParams As New Generic.List(Of String)

                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                Next
                ' No parameters means no WHERE clause, so the data set receives the whole table.
                If aastrParams.Count > 0 Then strSQL &= " WHERE " & Join(aastrParams.ToArray, " AND ")
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    cmdSelect.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        ds = New clsDsPalletLocation
                        daAdapter.Fill(ds, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return ds
        End Function

        ''' <summary>
        ''' Builds the filters first and then the ORDER BY text, in the same order as
        ''' GetDataTableSort, and fills a data set.
        ''' </summary>
        Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As clsDsPalletLocation
            Dim ds As clsDsPalletLocation
            Try
                ' Get the data
                Dim strSQL As String
                Dim spParam As SqlParameter
                Dim aastrParams As New Generic.List(Of String)

                strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"
                For Each spParam In aspParams
                    If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    aastrParams.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                Next
                If aastrParams.Count > 0 Then strSQL &= " WHERE " & Join(aastrParams.ToArray, " AND ")
                ' The validation runs inside the Try, so a rejected ORDER BY text is wrapped with
                ' the GetDataSet tag.
                strSQL &= " ORDER BY " & mValidatedOrderBy(strOrderBy)
                Using cmdSelect As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    cmdSelect.Parameters.AddRange(aspParams)
                    Using daAdapter As New SqlDataAdapter(cmdSelect)
                        ds = New clsDsPalletLocation
                        daAdapter.Fill(ds, "PalletLocation")
                    End Using
                End Using
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.GetDataSet: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
            End Try
            Return ds
        End Function

        ''' <summary>
        ''' Checks that an ORDER BY clause holds only column names, brackets, commas and sort directions
        ''' </summary>
        ''' <param name="strOrderBy">The ORDER BY clause to check</param>
        ''' <returns>The unchanged ORDER BY clause</returns>
        Private Shared Function mValidatedOrderBy(ByVal strOrderBy As String) As String
            ' Nothing fails before the match is tried, and an empty string fails because the
            ' pattern needs at least one name. A semicolon, quote, parenthesis or minus sign
            ' fails the pattern, so only a comma list of names, each optionally followed by ASC or
            ' DESC, gets through; "[fldPalletLocationLabel] DESC, fldPalletLocationID"
            ' passes. The text goes into the SQL as it is, because a column name in ORDER BY
            ' cannot be sent as a parameter.
            If strOrderBy Is Nothing OrElse Not Text.RegularExpressions.Regex.IsMatch(strOrderBy, "^" & strOrderByList & "\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then Throw New ApplicationException("Invalid ORDER BY clause: " & strOrderBy)
            ' The text comes back exactly as given, with no trimming or quoting. Whatever passed
            ' the check is exactly what the callers append after ORDER BY.
            Return strOrderBy
        End Function

#End Region


    End Class

End Namespace
