Imports System.Data.SqlClient

Namespace PlantControlSystem
Partial Friend NotInheritable Class clsPCSPalletLocation

#Region "Fill Methods"

	''' <summary>
	''' Checks that an ORDER BY clause holds only column names, brackets, commas and sort directions.
	''' </summary>
	''' <param name="strOrderBy">The fields to use to create the ORDER BY statement</param>
	Private Shared Sub CheckOrderBy(ByVal strOrderBy As String)
		' The class's CheckOrderByClause admits only a comma list of column names, each with an
		' optional ASC or DESC, and throws on anything else. The text is pasted into the SQL
		' unchanged, so this is the only limit on what it may contain. A Nothing value skips the
		' check entirely.
		CheckOrderByClause(strOrderBy)
	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Fill a DataSet with a SQL parameter based filter and Sort
	''' </summary>
	''' <param name="g_strPCSConnectionString"></param>
	''' <param name="dsDataSet">A typed or non-typed DataSet to be filled. The data is placed in a table called PalletLocation within the DataSet.</param>
	''' <param name="strOrderBy">The fields to use to create the ORDER BY statement</param>
	''' <param name="aspParams">The parameters to filter the DataSet</param>
	''' <exception cref="System.Threading.ThreadAbortException">ThreadAbortException is raised when the hosted 
	''' AppDomain is shutdown while the web service is executing.
	''' </exception>
	''' <exception cref="System.ApplicationException">ApplicationException is raised if the method was unable to
	''' to complete its task for any reason. The string in the ApplicationException should indicate the
	''' problem that occured.</exception>
	''' -----------------------------------------------------------------------------
	Friend Shared Sub FillSort(ByVal g_strPCSConnectionString As String, ByVal dsDataSet As DataSet, ByVal strOrderBy As String, ByVal ParamArray aspParams As SqlParameter())
		Try
			' The check runs inside the Try, so a rejected clause reaches the caller wrapped in
			' the generic retrieval ApplicationException, with the original as InnerException.
			CheckOrderBy(strOrderBy)
			Dim strSELECT As String
			Dim aColumnSearch As New List(Of String)

			strSELECT = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

			For Each par As SqlParameter In aspParams

				' Every parameter is checked before any SQL runs. This throw lands in the Catch
				' below and is wrapped again, so callers see "clsPCSPalletLocation.Fill: Error
				' retrieving data..." rather than this message alone.
				If (par.ParameterName.StartsWith("@") = False) Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " + par.ParameterName)
				End If

				' Trim strips every leading and trailing '@', so the parameter name doubles as the
				' column name. For example, "@fldPalletLocationActive" becomes
				' "[fldPalletLocationActive] = @fldPalletLocationActive". A name that matches no
				' column only fails when SQL Server runs the query.
				aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "] = " + par.ParameterName)
			Next

			If aColumnSearch.Count > 0 Then
				' Filters are joined with AND, so a row must match every parameter. With no
				' parameters there is no WHERE clause and the whole table is read.
				strSELECT += " WHERE " + Join(aColumnSearch.ToArray(), " AND ")
			End If

			strSELECT += " ORDER BY " + strOrderBy

			' This overload owns its connection. It is opened here and disposed by Using even when
			' Fill throws, so nothing stays open after an error.
			Using scConnection As New SqlConnection(g_strPCSConnectionString)
				scConnection.Open()
				Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, Nothing)
					' AddRange attaches the caller's own SqlParameter objects rather than copies.
					' ADO.NET throws if one of them already belongs to another command's parameter
					' collection.
					spCommand.Parameters.AddRange(aspParams)

					Using daAdapter As New SqlDataAdapter(spCommand)
						' Rows go into the table named PalletLocation, which is created if the
						' DataSet lacks it. Fill adds to existing rows. Without a primary key on
						' that table, a second call duplicates rows; with one, matching rows are
						' refreshed.
						daAdapter.Fill(dsDataSet, "PalletLocation")
					End Using
				End Using
				scConnection.Close()
			End Using
		Catch ex As System.Threading.ThreadAbortException
			' Rethrown unwrapped so the abort is not turned into an ApplicationException by the
			' general handler below.
			Throw
		Catch ex As Exception
			' All other failures are wrapped with the inner exception kept, so the SQL Server
			' error stays reachable through InnerException.
			Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
		End Try
	End Sub

	''' <summary>
	''' Same as FillSort without the ORDER BY, except that string-valued parameters are compared
	''' with LIKE instead of "=". The connection is opened and disposed here.
	''' </summary>
	Friend Shared Sub FillLike(ByVal g_strPCSConnectionString As String, ByVal dsDataSet As DataSet, ByVal ParamArray aspParams As SqlParameter())
		Try
			Dim strSELECT As String
			Dim aColumnSearch As New List(Of String)

			strSELECT = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

			For Each par As SqlParameter In aspParams

				If (par.ParameterName.StartsWith("@") = False) Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " + par.ParameterName)
				End If

				' The choice rests on the runtime type of Value, not on SqlDbType. A String value
				' of "A%" matches every entry starting with A, and wildcards come only from the
				' caller's value. Numbers, booleans, dates, Nothing and DBNull.Value all fall
				' through to "=".
				If TypeOf par.Value Is String Then
					aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "] LIKE " + par.ParameterName)
				Else
					aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "] = " + par.ParameterName)
				End If
			Next

			If aColumnSearch.Count > 0 Then
				strSELECT += " WHERE " + Join(aColumnSearch.ToArray(), " AND ")
			End If

			Using scConnection As New SqlConnection(g_strPCSConnectionString)
				scConnection.Open()
				Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, Nothing)
					spCommand.Parameters.AddRange(aspParams)

					Using daAdapter As New SqlDataAdapter(spCommand)
						daAdapter.Fill(dsDataSet, "PalletLocation")
					End Using
				End Using
				scConnection.Close()
			End Using
		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
		End Try
	End Sub

	''' <summary>
	''' Combines the LIKE filtering of FillLike with a checked ORDER BY on a connection opened and
	''' disposed here.
	''' </summary>
	Friend Shared Sub FillLikeSort(ByVal g_strPCSConnectionString As String, ByVal dsDataSet As DataSet, ByVal strOrderBy As String, ByVal ParamArray aspParams As SqlParameter())
		Try
			CheckOrderBy(strOrderBy)
			Dim strSELECT As String
			Dim aColumnSearch As New List(Of String)

			strSELECT = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

			For Each par As SqlParameter In aspParams

				If (par.ParameterName.StartsWith("@") = False) Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " + par.ParameterName)
				End If

				If TypeOf par.Value Is String Then
					aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "] LIKE " + par.ParameterName)
				Else
					aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "] = " + par.ParameterName)
				End If
			Next

			If aColumnSearch.Count > 0 Then
				strSELECT += " WHERE " + Join(aColumnSearch.ToArray(), " AND ")
			End If

			strSELECT += " ORDER BY " + strOrderBy

			Using scConnection As New SqlConnection(g_strPCSConnectionString)
				scConnection.Open()
				Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, Nothing)
					spCommand.Parameters.AddRange(aspParams)

					Using daAdapter As New SqlDataAdapter(spCommand)
						daAdapter.Fill(dsDataSet, "PalletLocation")
					End Using
				End Using
				scConnection.Close()
			End Using
		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
		End Try
	End Sub

	''' <summary>
	''' Fill a DataSet by a single primary key
	''' </summary>
	''' <param name="g_strPCSConnectionString"></param>
	''' <param name="dsDataSet">A typed or non-typed DataSet to be filled. The data is placed in a table called PalletLocation within the DataSet.</param>
    ''' <param name="lngfldPalletLocationID">The PK field.</param>
	''' <exception cref="System.Threading.ThreadAbortException">ThreadAbortException is raised when the hosted 
	''' AppDomain is shutdown while the web service is executing.
	''' </exception>
	''' <exception cref="System.ApplicationException">ApplicationException is raised if the method was unable to
	''' to complete its task for any reason. The string in the ApplicationException should indicate the
	''' problem that occured.</exception>
	''' ----------------------------------------------------------------------------- 
    Friend Shared Sub Fill(ByVal g_strPCSConnectionString As String, ByVal dsDataSet As DataSet, ByVal lngfldPalletLocationID As Long)

		Try
            ' A fixed statement with one parameter, so no caller text reaches the SQL. No matching
            ' ID leaves zero rows added.
            Dim strSELECT As String = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID"

			Using scConnection As New SqlConnection(g_strPCSConnectionString)
				scConnection.Open()
				Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, Nothing)
                    ' AddWithValue infers the parameter type from the Long value, which maps to
                    ' SqlDbType.BigInt.
                    spCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

					Using daAdapter As New SqlDataAdapter(spCommand)
						daAdapter.Fill(dsDataSet, "PalletLocation")
					End Using
				End Using
				scConnection.Close()
			End Using
		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
		End Try
	End Sub

    Friend Shared Sub FillSort(ByVal g_strPCSConnectionString As String, ByVal dsDataSet As DataSet, ByVal strOrderBy As String, ByVal lngfldPalletLocationID As Long)
        Try
            CheckOrderBy(strOrderBy)
            ' Only strOrderBy is concatenated here; the ID still travels as a parameter.
            Dim strSELECT As String = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID ORDER BY " + strOrderBy

            Using scConnection As New SqlConnection(g_strPCSConnectionString)
                scConnection.Open()
                Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, Nothing)
                    spCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

                    Using daAdapter As New SqlDataAdapter(spCommand)
                        daAdapter.Fill(dsDataSet, "PalletLocation")
                    End Using
                End Using
                scConnection.Close()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
        End Try
    End Sub

	''' <summary>
	''' Fill a DataSet with all records in the table
	''' </summary>
	''' <param name="dsDataSet">A typed or non-typed DataSet to be filled. The data is placed in a table called PalletLocation within the DataSet.</param>
	''' <param name="scConnection">A SqlConnection object instance. This connection must be already opened.</param>
	''' <exception cref="System.Threading.ThreadAbortException">ThreadAbortException is raised when the hosted 
	''' AppDomain is shutdown while the web service is executing.
	''' </exception>
	''' <exception cref="System.ApplicationException">ApplicationException is raised if the method was unable to
	''' to complete its task for any reason. The string in the ApplicationException should indicate the
	''' problem that occured.</exception>
	Friend Shared Sub Fill(ByVal dsDataSet As DataSet, ByVal scConnection As SqlConnection)

		Try
            ' No Open or Close call is made here, so the caller keeps ownership of scConnection
            ' and can use it afterward. The transaction passed is Nothing. SqlClient rejects such
            ' a command on a connection with a pending transaction, so use the stTransaction
            ' overloads in that case.
            Using spCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]", scConnection, Nothing)

				Using daAdapter As New SqlDataAdapter(spCommand)
					daAdapter.Fill(dsDataSet, "PalletLocation")
				End Using
			End Using
		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
		End Try
	End Sub

    ''' <summary>
    ''' Reads the whole table in the given order on the caller's connection, without a transaction.
    ''' </summary>
    Friend Shared Sub FillSort(ByVal dsDataSet As DataSet, ByVal strOrderBy As String, ByVal scConnection As SqlConnection)

        Try
            CheckOrderBy(strOrderBy)
            Using spCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] ORDER BY " + strOrderBy, scConnection, Nothing)

                Using daAdapter As New SqlDataAdapter(spCommand)
                    daAdapter.Fill(dsDataSet, "PalletLocation")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
        End Try
    End Sub

	''' <summary>
	''' Fill a DataSet with a SQL parameter based filter
	''' </summary>
	''' <param name="dsDataSet">A typed or non-typed DataSet to be filled. The data is placed in a table called PalletLocation within the DataSet.</param>
	''' <param name="scConnection">A SqlConnection object instance. This connection must be already opened.</param>
	''' <param name="aspParams">The parameters to filter the DataSet</param>
	''' <exception cref="System.Threading.ThreadAbortException">ThreadAbortException is raised when the hosted 
	''' AppDomain is shutdown while the web service is executing.
	''' </exception>
	''' <exception cref="System.ApplicationException">ApplicationException is raised if the method was unable to
	''' to complete its task for any reason. The string in the ApplicationException should indicate the
	''' problem that occured.</exception>
	Friend Shared Sub Fill(ByVal dsDataSet As DataSet, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams As SqlParameter())
		Try
			Dim strSELECT As String
			Dim aColumnSearch As New List(Of String)

			strSELECT = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

			For Each par As SqlParameter In aspParams

				If (par.ParameterName.StartsWith("@") = False) Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " + par.ParameterName)
				End If

                ' Every parameter is matched with "=", strings included, so no wildcard is
                ' honoured here; FillLike is the pattern variant.
                aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "]" + " = " + par.ParameterName)
			Next

			If aColumnSearch.Count > 0 Then
				strSELECT += " WHERE " + Join(aColumnSearch.ToArray(), " AND ")
			End If

			' Runs on the caller's connection with no transaction. The connection stays open after
			' the read.
			Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, Nothing)
				spCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(spCommand)
					daAdapter.Fill(dsDataSet, "PalletLocation")
				End Using
			End Using
		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
		End Try
	End Sub

    Friend Shared Sub FillSort(ByVal dsDataSet As DataSet, ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams As SqlParameter())
        Try
            CheckOrderBy(strOrderBy)
            Dim strSELECT As String
            Dim aColumnSearch As New List(Of String)

            strSELECT = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

            For Each par As SqlParameter In aspParams

                If (par.ParameterName.StartsWith("@") = False) Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " + par.ParameterName)
                End If

                aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "]" + " = " + par.ParameterName)
            Next

            If aColumnSearch.Count > 0 Then
                strSELECT += " WHERE " + Join(aColumnSearch.ToArray(), " AND ")
            End If

            strSELECT += " ORDER BY " + strOrderBy

            Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, Nothing)
                spCommand.Parameters.AddRange(aspParams)

                Using daAdapter As New SqlDataAdapter(spCommand)
                    daAdapter.Fill(dsDataSet, "PalletLocation")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
        End Try
    End Sub

	''' <summary>
	''' LIKE for String values and "=" for all others, on the caller's connection, with no
	''' transaction and no sorting.
	''' </summary>
	Friend Shared Sub FillLike(ByVal dsDataSet As DataSet, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams As SqlParameter())
		Try
			Dim strSELECT As String
			Dim aColumnSearch As New List(Of String)

			strSELECT = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

			For Each par As SqlParameter In aspParams

				If (par.ParameterName.StartsWith("@") = False) Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " + par.ParameterName)
				End If

				If TypeOf par.Value Is String Then
					aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "] LIKE " + par.ParameterName)
				Else
					aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "] = " + par.ParameterName)
				End If
			Next

			If aColumnSearch.Count > 0 Then
				strSELECT += " WHERE " + Join(aColumnSearch.ToArray(), " AND ")
			End If

			Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, Nothing)
				spCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(spCommand)
					daAdapter.Fill(dsDataSet, "PalletLocation")
				End Using
			End Using
		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
		End Try
	End Sub

    ''' <summary>
    ''' LIKE filtering plus checked ORDER BY on the caller's connection. Validation comes first, so
    ''' a bad clause throws before any parameter is read.
    ''' </summary>
    Friend Shared Sub FillLikeSort(ByVal dsDataSet As DataSet, ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams As SqlParameter())
        Try
            CheckOrderBy(strOrderBy)
            Dim strSELECT As String
            Dim aColumnSearch As New List(Of String)

            strSELECT = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

            For Each par As SqlParameter In aspParams

                If (par.ParameterName.StartsWith("@") = False) Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " + par.ParameterName)
                End If

                If TypeOf par.Value Is String Then
                    aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "] LIKE " + par.ParameterName)
                Else
                    aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "] = " + par.ParameterName)
                End If
            Next

            If aColumnSearch.Count > 0 Then
                strSELECT += " WHERE " + Join(aColumnSearch.ToArray(), " AND ")
            End If

            strSELECT += " ORDER BY " + strOrderBy

            Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, Nothing)
                spCommand.Parameters.AddRange(aspParams)

                Using daAdapter As New SqlDataAdapter(spCommand)
                    daAdapter.Fill(dsDataSet, "PalletLocation")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
        End Try
    End Sub

	''' <summary>
	''' Fill a DataSet by a single primary key
	''' </summary>
	''' <param name="dsDataSet">A typed or non-typed DataSet to be filled. The data is placed in a table called PalletLocation within the DataSet.</param>
	''' <param name="scConnection">A SqlConnection object instance. This connection must be already opened.</param>
    ''' <param name="lngfldPalletLocationID">The PK field.</param>
	''' <exception cref="System.Threading.ThreadAbortException">ThreadAbortException is raised when the hosted 
	''' AppDomain is shutdown while the web service is executing.
	''' </exception>
	''' <exception cref="System.ApplicationException">ApplicationException is raised if the method was unable to
	''' to complete its task for any reason. The string in the ApplicationException should indicate the
	''' problem that occured.</exception>
    Friend Shared Sub Fill(ByVal dsDataSet As DataSet, ByVal scConnection As SqlConnection, ByVal lngfldPalletLocationID As Long)

		Try
            ' Same fixed single-key query as the connection-string overload, but on the caller's
            ' open connection.
            Using spCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID", scConnection, Nothing)
                spCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

				Using daAdapter As New SqlDataAdapter(spCommand)
					daAdapter.Fill(dsDataSet, "PalletLocation")
				End Using
			End Using
		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
		End Try
	End Sub

    Friend Shared Sub FillSort(ByVal dsDataSet As DataSet, ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal lngfldPalletLocationID As Long)
        Try
            CheckOrderBy(strOrderBy)
            ' The ORDER BY runs after a key filter; it only changes the order of the rows that
            ' match that single ID.
            Using spCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID ORDER BY " + strOrderBy, scConnection, Nothing)
                spCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

                Using daAdapter As New SqlDataAdapter(spCommand)
                    daAdapter.Fill(dsDataSet, "PalletLocation")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
        End Try
    End Sub

	''' <summary>
	''' Fill a DataSet with all records in the table
	''' </summary>
	''' <param name="dsDataSet">A typed or non-typed DataSet to be filled. The data is placed in a table called PalletLocation within the DataSet.</param>
	''' <param name="scConnection">A SqlConnection object instance. This connection must be already opened.</param>
	''' <param name="stTransaction">A SqlTransaction object instance.</param>
	''' <exception cref="System.Threading.ThreadAbortException">ThreadAbortException is raised when the hosted 
	''' AppDomain is shutdown while the web service is executing.
	''' </exception>
	''' <exception cref="System.ApplicationException">ApplicationException is raised if the method was unable to
	''' to complete its task for any reason. The string in the ApplicationException should indicate the
	''' problem that occured.</exception>
	Friend Shared Sub Fill(ByVal dsDataSet As DataSet, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		Try
			' stTransaction must belong to scConnection, because SqlClient rejects a command whose
			' transaction differs from the connection's pending one. Passing it keeps the read
			' inside that transaction, so changes made through it are visible before commit.
			Using spCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]", scConnection, stTransaction)

				Using daAdapter As New SqlDataAdapter(spCommand)
					daAdapter.Fill(dsDataSet, "PalletLocation")
				End Using
			End Using
		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
		End Try
	End Sub

    ''' <summary>
    ''' Whole-table read inside the caller's transaction, with the sort text checked before the
    ''' statement is built.
    ''' </summary>
    Friend Shared Sub FillSort(ByVal dsDataSet As DataSet, ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

        Try
            CheckOrderBy(strOrderBy)
            Using spCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] ORDER BY " + strOrderBy, scConnection, stTransaction)

                Using daAdapter As New SqlDataAdapter(spCommand)
                    daAdapter.Fill(dsDataSet, "PalletLocation")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
        End Try
    End Sub

	''' <summary>
	''' Fill a DataSet with a SQL parameter based filter
	''' </summary>
	''' <param name="dsDataSet">A typed or non-typed DataSet to be filled. The data is placed in a table called PalletLocation within the DataSet.</param>
	''' <param name="scConnection">A SqlConnection object instance. This connection must be already opened.</param>
	''' <param name="stTransaction">A SqlTransaction object instance.</param>
	''' <param name="aspParams">The parameters to filter the DataSet</param>
	''' <exception cref="System.Threading.ThreadAbortException">ThreadAbortException is raised when the hosted 
	''' AppDomain is shutdown while the web service is executing.
	''' </exception>
	''' <exception cref="System.ApplicationException">ApplicationException is raised if the method was unable to
	''' to complete its task for any reason. The string in the ApplicationException should indicate the
	''' problem that occured.</exception>
	Friend Shared Sub Fill(ByVal dsDataSet As DataSet, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter())
		' Equality filter inside the caller's transaction. String values are matched exactly, not
		' as patterns.
		Try
			Dim strSELECT As String
			Dim aColumnSearch As New List(Of String)

			strSELECT = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

			For Each par As SqlParameter In aspParams

				If (par.ParameterName.StartsWith("@") = False) Then
					Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " + par.ParameterName)
				End If

                aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "]" + " = " + par.ParameterName)
			Next

			If aColumnSearch.Count > 0 Then
				strSELECT += " WHERE " + Join(aColumnSearch.ToArray(), " AND ")
			End If

			' The parameters join the command only after the WHERE text is complete. The names in
			' the text and in the collection must stay identical, or SQL Server reports an
			' undeclared variable.
			Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, stTransaction)
				spCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(spCommand)
					daAdapter.Fill(dsDataSet, "PalletLocation")
				End Using
			End Using
		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
		End Try
	End Sub

    ''' <summary>
    ''' Equality filter plus checked ORDER BY inside the caller's transaction. Parameter order only
    ''' affects the order of the AND terms, not the result.
    ''' </summary>
    Friend Shared Sub FillSort(ByVal dsDataSet As DataSet, ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter())
        Try
            CheckOrderBy(strOrderBy)
            Dim strSELECT As String
            Dim aColumnSearch As New List(Of String)

            strSELECT = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

            For Each par As SqlParameter In aspParams

                If (par.ParameterName.StartsWith("@") = False) Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " + par.ParameterName)
                End If

                aColumnSearch.Add("[" + par.ParameterName.Trim(New Char() {"@"c}) + "]" + " = " + par.ParameterName)
            Next

            If aColumnSearch.Count > 0 Then
                strSELECT += " WHERE " + Join(aColumnSearch.ToArray(), " AND ")
            End If

            ' Appended after the WHERE clause, as T-SQL requires. Each call builds a fresh
            ' statement, so nothing carries over between calls.
            strSELECT += " ORDER BY " + strOrderBy

            Using spCommand As SqlCommand = SqlCommandFactory.Create(strSELECT, scConnection, stTransaction)
                spCommand.Parameters.AddRange(aspParams)

                Using daAdapter As New SqlDataAdapter(spCommand)
                    daAdapter.Fill(dsDataSet, "PalletLocation")
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " + ex.Message, ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
