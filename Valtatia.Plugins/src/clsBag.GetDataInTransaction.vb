Imports System.Data.SqlClient

Partial Public Class clsBag

#Region "GetDataTable"

	''' <summary>
	''' Returns typed datatable filled with data.  Uses the ORDER BY clause to sort the datatable.
	''' </summary>
	''' <param name="strOrderBy">SQL ORDER BY clause to define the sort order of the returned data.</param>
	Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtBag

		' Each parameter adds a "[Column] = @Column" term, and the terms are joined with AND. With
		' no parameters the WHERE clause is left out, so every Bag row is returned. A DBNull value
		' gives "= NULL", which matches no rows under the server's default ANSI_NULLS setting.
		Dim strSql As String
		Dim aspParam As SqlParameter

		Try

			Dim strQueryList As New List(Of String)

			'Enclosed column names in square brackets incase there happens to be a column
			'name that has a reserved SQL word in it.

			strSql = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

			'Allow any number of parameters to define the WHERE clause dynamically
			For Each aspParam In aspParams
				'Check for correct parameter format
				If (Not aspParam.ParameterName.StartsWith("@")) Then _
				 Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

				'Create expression (@ characters are not part of the column name)
				strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
			Next

			'Build the query expression if parameters were provided
			If (strQueryList.Count > 0) Then _
			 strSql += " WHERE " & Join(strQueryList.ToArray, " AND ")

			' The check runs inside the Try, so a rejected clause reaches the caller as an
			' ApplicationException that wraps the check's own ApplicationException. Only
			' characters are checked: "[ProductCode], BagID DESC" passes, while a quote,
			' semicolon, hyphen or parenthesis is rejected before any SQL is built into a command.
			CheckBagOrderBy(strOrderBy)
			' ORDER BY is appended after the WHERE clause because SQL requires it to come last.
			strSql += " ORDER BY " & strOrderBy

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

				' A SqlParameter can belong to only one parameter collection. Passing an object
				' already added to another command makes AddRange throw, so each call needs fresh
				' parameter objects.
				cmdCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataTableSort = New clsDtBag
					' Fill opens the connection if it is closed and closes it again afterwards. A
					' connection that was already open is left open.
					daAdapter.Fill(GetDataTableSort)

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			' ThreadAbortException is rethrown as it is so the abort is not hidden inside an
			' ApplicationException. Every other failure is wrapped, with the original kept as
			' InnerException.
			Throw
		Catch ex As Exception
			' The message prefix names GetDataTable for every overload in this region, so the
			' inner exception and stack trace show which overload failed.
			Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns typed datatable filled with data.  Uses WHERE LIKE with search parameters. If the search parameter value is not a String then equals comparison is used
	''' </summary>
	''' <param name="aspParams">List of search parameters to be used in WHERE LIKE in the form @FieldName</param>
	Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtBag

		' String values are compared with LIKE and all other values with "=". There is no ORDER
		' BY, so row order is whatever the server returns.
		Dim strSql As String
		Dim aspParam As SqlParameter

		Try

			Dim strQueryList As New List(Of String)

			'Enclosed column names in square brackets incase there happens to be a column
			'name that has a reserved SQL word in it.

			strSql = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

			'Allow any number of parameters to define the WHERE clause dynamically
			For Each aspParam In aspParams
				'Check for correct parameter format
				If (Not aspParam.ParameterName.StartsWith("@")) Then _
				 Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

				'Create expression (@ characters are not part of the column name)
				If TypeOf aspParam.Value Is String Then
					' Wildcards must be inside the value itself. A value of "AB%" for @ProductCode
					' matches every product code starting with AB. "AB" with no wildcard behaves
					' like an equality test.
					strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
				Else
					' Guids, numbers, booleans and DBNull are not Strings, so they are compared
					' with "=" even in the LIKE variants.
					strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
				End If
			Next

			'Build the query expression if parameters were provided
			If (strQueryList.Count > 0) Then _
			 strSql += " WHERE " & Join(strQueryList.ToArray, " AND ")

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

				cmdCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataTableLike = New clsDtBag
					daAdapter.Fill(GetDataTableLike)

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns typed datatable filled with data.  Sorts the data based upon the strOrderBy parameter.
	''' Uses WHERE LIKE with search parameters. If the search parameter value is not a String 
	''' then equals comparison is used
	''' </summary>
	''' <param name="strOrderBy">SQL ORDER BY clause to define the sort order of the returned data.</param>
	''' <param name="aspParams">List of search parameters to be used in WHERE LIKE in the form @FieldName</param>
	Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As clsDtBag

		' This combines the LIKE/equality filter of GetDataTableLike with the checked ORDER BY of
		' GetDataTableSort.
		Dim strSql As String
		Dim aspParam As SqlParameter

		Try

			Dim strQueryList As New List(Of String)

			'Enclosed column names in square brackets incase there happens to be a column
			'name that has a reserved SQL word in it.

			strSql = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

			'Allow any number of parameters to define the WHERE clause dynamically
			For Each aspParam In aspParams
				'Check for correct parameter format
				If (Not aspParam.ParameterName.StartsWith("@")) Then _
				 Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

				'Create expression (@ characters are not part of the column name)
				If TypeOf aspParam.Value Is String Then
					strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
				Else
					strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
				End If
			Next

			'Build the query expression if parameters were provided
			If (strQueryList.Count > 0) Then _
			 strSql += " WHERE " & Join(strQueryList.ToArray, " AND ")

			' The sort clause is checked and appended only after the WHERE clause is complete,
			' keeping ORDER BY as the final clause.
			CheckBagOrderBy(strOrderBy)
			strSql += " ORDER BY " & strOrderBy

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

				cmdCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataTableLikeSort = New clsDtBag
					daAdapter.Fill(GetDataTableLikeSort)

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns a typed DataTable
	''' </summary>
	Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, guidBagGuid As System.Guid) As clsDtBag

		' The table is empty when no bag has the given Guid.
		Try

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag] WHERE [BagGuid] = @BagGuid", scConnection, stTransaction)

				cmdCommand.Parameters.AddWithValue("@BagGuid", guidBagGuid)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataTable = New clsDtBag
					daAdapter.Fill(GetDataTable)

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns a typed DataTable sorted on strOrderBy
	''' </summary>
	''' <param name="strOrderBy">SQL ORDER BY clause to define the sort order of the returned data.</param>
	Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, guidBagGuid As System.Guid) As clsDtBag

		Try

			' The clause is checked before the command text is built, so a rejected clause never
			' reaches the server.
			CheckBagOrderBy(strOrderBy)

			' Only strOrderBy is concatenated into the text. The Guid is always passed as a
			' parameter.
			Using cmdCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag] WHERE [BagGuid] = @BagGuid ORDER BY " & strOrderBy, scConnection, stTransaction)

				' AddWithValue infers the uniqueidentifier type from the Guid value.
				cmdCommand.Parameters.AddWithValue("@BagGuid", guidBagGuid)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataTableSort = New clsDtBag
					daAdapter.Fill(GetDataTableSort)

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

#End Region


#Region "GetDataSet"

	''' <summary>
	''' Returns a Data Set.  All Records are retrieved by this method.
	''' </summary>
	Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As DataSet

		' This loads every Bag row into memory in a new DataSet, with no filter and no sort.
		Try

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]", scConnection, stTransaction)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataSet = New DataSet
					' Naming the table "Bag" lets callers reach it through Tables("Bag") instead
					' of the adapter's default name "Table".
					daAdapter.Fill(GetDataSet, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns a Data Set.  All Records are retrieved by this method sorted on strOrderBy.
	''' </summary>
	''' <param name="strOrderBy">SQL ORDER BY clause to define the sort order of the returned data.</param>
	Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As DataSet

		Try

			' The check happens inside the Try, so a rejected clause comes back wrapped like any
			' other failure.
			CheckBagOrderBy(strOrderBy)

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag] ORDER BY " & strOrderBy, scConnection, stTransaction)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataSetSort = New DataSet
					daAdapter.Fill(GetDataSetSort, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns a Data Set.  Uses the WHERE clause to filter data.  The parameters define
	''' the matching values to be returned from the database.
	''' </summary>
	''' <param name="aspParams">Search parameters in the form @FieldName, compared with equals in the WHERE clause.</param>
	Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As DataSet

		' This is the DataSet counterpart of the equality filter. All parameters must match (AND),
		' and an empty parameter list returns the whole table.
		Dim strSql As String
		Dim aspParam As SqlParameter

		Try

			Dim strQueryList As New List(Of String)

			'Enclosed column names in square brackets incase there happens to be a column
			'name that has a reserved SQL word in it.

			strSql = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

			'Allow any number of parameters to define the WHERE clause dynamically
			For Each aspParam In aspParams
				'Check for correct parameter format
				If (Not aspParam.ParameterName.StartsWith("@")) Then _
				 Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

				'Create expression (@ characters are not part of the column name)
				strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
			Next

			'Build the query expression if parameters were provided
			If (strQueryList.Count > 0) Then _
			 strSql += " WHERE " & Join(strQueryList.ToArray, " AND ")

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

				cmdCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataSet = New DataSet
					daAdapter.Fill(GetDataSet, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns a Data Set.  Uses the WHERE clause to filter data.  The parameters define
	''' the matching values to be returned from the database.
	''' </summary>
	''' <param name="strOrderBy">SQL ORDER BY clause to define the sort order of the returned data.</param>
	''' <param name="aspParams">Search parameters in the form @FieldName, compared with equals in the WHERE clause.</param>
	Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As DataSet

		' This uses the equality filter followed by the checked sort, and returns the rows in a
		' DataSet table named "Bag".
		Dim strSql As String
		Dim aspParam As SqlParameter

		Try

			Dim strQueryList As New List(Of String)

			'Enclosed column names in square brackets incase there happens to be a column
			'name that has a reserved SQL word in it.

			strSql = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

			'Allow any number of parameters to define the WHERE clause dynamically
			For Each aspParam In aspParams
				'Check for correct parameter format
				If (Not aspParam.ParameterName.StartsWith("@")) Then _
				 Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

				'Create expression (@ characters are not part of the column name)
				strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
			Next

			'Build the query expression if parameters were provided
			If (strQueryList.Count > 0) Then _
			 strSql += " WHERE " & Join(strQueryList.ToArray, " AND ")

			' The check sits after the WHERE clause is built, so a parameter name lacking "@" is
			' reported before a bad sort clause.
			CheckBagOrderBy(strOrderBy)
			strSql += " ORDER BY " & strOrderBy

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

				cmdCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataSetSort = New DataSet
					daAdapter.Fill(GetDataSetSort, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns a Data Set.  Uses the WHERE LIKE with search parameters. If the search parameter value is not a String 
	''' then equals comparison is used 
	''' </summary>
	''' <param name="aspParams">List of search parameters to be used in WHERE LIKE in the form @FieldName</param>
	Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As DataSet

		' String values use LIKE and all other values use "=". The result is an unsorted DataSet
		' table named "Bag".
		Dim strSql As String
		Dim aspParam As SqlParameter

		Try

			Dim strQueryList As New List(Of String)

			'Enclosed column names in square brackets incase there happens to be a column
			'name that has a reserved SQL word in it.

			strSql = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

			'Allow any number of parameters to define the WHERE clause dynamically
			For Each aspParam In aspParams
				'Check for correct parameter format
				If (Not aspParam.ParameterName.StartsWith("@")) Then _
				 Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

				'Create expression (@ characters are not part of the column name)
				If TypeOf aspParam.Value Is String Then
					strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
				Else
					strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
				End If
			Next

			'Build the query expression if parameters were provided
			If (strQueryList.Count > 0) Then _
			 strSql += " WHERE " & Join(strQueryList.ToArray, " AND ")

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

				cmdCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataSetLike = New DataSet
					daAdapter.Fill(GetDataSetLike, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns a Data Set.  Uses the WHERE LIKE with search parameters. If the search parameter value is not a String 
	''' then equals comparison is used 
	''' </summary>
	''' <param name="strOrderBy">SQL ORDER BY clause to define the sort order of the returned data.</param>
	''' <param name="aspParams">List of search parameters to be used in WHERE LIKE in the form @FieldName</param>
	Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As DataSet

		' This uses the LIKE/equality filter followed by the checked sort, in a DataSet table
		' named "Bag".
		Dim strSql As String
		Dim aspParam As SqlParameter

		Try

			Dim strQueryList As New List(Of String)

			'Enclosed column names in square brackets incase there happens to be a column
			'name that has a reserved SQL word in it.

			strSql = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

			'Allow any number of parameters to define the WHERE clause dynamically
			For Each aspParam In aspParams
				'Check for correct parameter format
				If (Not aspParam.ParameterName.StartsWith("@")) Then _
				 Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

				'Create expression (@ characters are not part of the column name)
				If TypeOf aspParam.Value Is String Then
					strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
				Else
					strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
				End If
			Next

			'Build the query expression if parameters were provided
			If (strQueryList.Count > 0) Then _
			 strSql += " WHERE " & Join(strQueryList.ToArray, " AND ")

			CheckBagOrderBy(strOrderBy)
			strSql += " ORDER BY " & strOrderBy

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

				cmdCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataSetLikeSort = New DataSet
					daAdapter.Fill(GetDataSetLikeSort, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

#End Region


#Region "GetRecord"

	''' <summary>
	''' Returns a DataSet containing one record
	''' </summary>
	Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, guidBagGuid As System.Guid) As DataSet

		' The query matches GetRecord's. An unknown Guid yields an empty "Bag" table, not an
		' exception.
		Try

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag] WHERE [BagGuid] = @BagGuid", scConnection, stTransaction)

				cmdCommand.Parameters.AddWithValue("@BagGuid", guidBagGuid)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetDataSet = New DataSet
					daAdapter.Fill(GetDataSet, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns a DataSet containing a single data record
	''' </summary>
	Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, guidBagGuid As System.Guid) As DataSet

		' An unknown Guid leaves the "Bag" table empty. Callers must check Rows.Count before
		' reading the first row.
		Try

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag] WHERE [BagGuid] = @BagGuid", scConnection, stTransaction)

				cmdCommand.Parameters.AddWithValue("@BagGuid", guidBagGuid)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetRecord = New DataSet
					daAdapter.Fill(GetRecord, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetRecord: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns a DataSet containing the matching data records
	''' </summary>
	''' <param name="aspParams">Search parameters in the form @FieldName, compared with equals in the WHERE clause.</param>
	Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As DataSet

		' Despite the name, every matching row is returned, and an empty parameter list returns
		' the whole table.
		Dim strSql As String
		Dim aspParam As SqlParameter

		Try

			Dim strQueryList As New List(Of String)

			'Enclosed column names in square brackets incase there happens to be a column
			'name that has a reserved SQL word in it.

			strSql = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

			'Allow any number of parameters to define the WHERE clause dynamically
			For Each aspParam In aspParams
				'Check for correct parameter format
				If (Not aspParam.ParameterName.StartsWith("@")) Then _
				 Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

				'Create expression (@ characters are not part of the column name)
				strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
			Next

			'Build the query expression if parameters were provided
			If (strQueryList.Count > 0) Then _
			 strSql += " WHERE " & Join(strQueryList.ToArray, " AND ")

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

				cmdCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetRecord = New DataSet
					daAdapter.Fill(GetRecord, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetRecord: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

	''' <summary>
	''' Returns a DataSet containing the matching data records
	''' </summary>
	''' <param name="aspParams">List of search parameters to be used in WHERE LIKE in the form @FieldName</param>
	Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams() As SqlParameter) As DataSet

		' This works like GetRecord with parameters, except String values are matched with LIKE,
		' so patterns such as "AB%" return all matching bags.
		Dim strSql As String
		Dim aspParam As SqlParameter

		Try

			Dim strQueryList As New List(Of String)

			'Enclosed column names in square brackets incase there happens to be a column
			'name that has a reserved SQL word in it.

			strSql = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

			'Allow any number of parameters to define the WHERE clause dynamically
			For Each aspParam In aspParams
				'Check for correct parameter format
				If (Not aspParam.ParameterName.StartsWith("@")) Then _
				 Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)

				'Create expression (@ characters are not part of the column name)
				If TypeOf aspParam.Value Is String Then
					strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] LIKE " & aspParam.ParameterName)
				Else
					strQueryList.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
				End If
			Next

			'Build the query expression if parameters were provided
			If (strQueryList.Count > 0) Then _
			 strSql += " WHERE " & Join(strQueryList.ToArray, " AND ")

			Using cmdCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

				cmdCommand.Parameters.AddRange(aspParams)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					GetRecordLike = New DataSet
					daAdapter.Fill(GetRecordLike, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.GetRecord: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Function

#End Region

#Region "Fill"

	''' <summary>
	''' Fill a DataSet
	''' </summary>
	Friend Shared Sub Fill(ByVal dsDataSet As DataSet, ByVal scConnection As SqlConnection)

		' Rows are loaded into the caller's DataSet. If it already holds a "Bag" table, rows are
		' added to that table. Where that table has a primary key, a row with the same key is
		' refreshed rather than duplicated.
		Try

			' The command is created with no transaction.
			Using cmdCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]", scConnection, Nothing)

				Using daAdapter As New SqlDataAdapter(cmdCommand)

					daAdapter.Fill(dsDataSet, "Bag")

				End Using

			End Using

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Throw New ApplicationException("clsDBBag.Fill: Error retrieving data from table ""Bag"": " & ex.Message, ex)
		End Try

	End Sub


#End Region

	''' <summary>
	''' Rejects an ORDER BY clause that holds anything but column names, brackets, dots, commas and spaces.
	''' </summary>
	Private Shared Sub CheckBagOrderBy(ByVal strOrderBy As String)

		' Nothing is accepted without inspection. An empty string also passes, because the loop
		' has no characters to test.
		If strOrderBy Is Nothing Then Exit Sub

		For Each chrChar As Char In strOrderBy
			' IsLetterOrDigit accepts any Unicode letter or digit, not only ASCII. Underscore,
			' comma, brackets, dot and space allow forms such as "[Bag].[BagID] DESC,
			' ProductCode".
			If Not (Char.IsLetterOrDigit(chrChar) OrElse " _,[].".IndexOf(chrChar) >= 0) Then
				' The whole clause is included in the message so the caller can see which input
				' was rejected.
				Throw New ApplicationException("Invalid character in ORDER BY clause: " & strOrderBy)
			End If
		Next

	End Sub

End Class
