' Reads rows of the Bag table into a DataSet table named "Bag" and deletes Bag rows, through
' shared overloads that differ only in how the SQL text is assembled. Each overload builds either
' a SELECT of the same fourteen columns or a DELETE. It may add a WHERE clause derived from
' parameter names, a single BagGuid match, or a caller-supplied ORDER BY text. It then creates the
' command through SqlCommandFactory.Create, passing either no transaction or the caller's. Fill
' methods hand the command to a SqlDataAdapter and Delete methods call ExecuteNonQuery; every
' failure except a thread abort is rewrapped as ApplicationException with the original kept as
' InnerException.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

Partial Public Class clsBag

#Region "Fill Data"

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="strOrderBy">SQL Order by clause.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    Friend Shared Sub FillSort(ByVal dsDataSet As System.Data.DataSet, ByVal strOrderBy As String, ByVal scConnection As System.Data.SqlClient.SqlConnection)

        ' Validation sits inside the Try, so a rejected sort clause reaches the caller wrapped by
        ' the general handler below. The caller sees an ApplicationException starting
        ' "clsDBBag.Fill: Error retrieving data..." whose InnerException is the "Invalid sort
        ' clause." one.
        Try
            ' The sort text is pasted into the SQL verbatim, so it is screened for a statement
            ' separator and the two comment openers. For example "BagWeight DESC, BagID" passes,
            ' while "BagID;x" or "BagID --x" is rejected. A Nothing value skips the check
            ' entirely.
            If strOrderBy IsNot Nothing AndAlso (strOrderBy.Contains(";") OrElse strOrderBy.Contains("--") OrElse strOrderBy.Contains("/*")) Then
                Throw New ApplicationException("Invalid sort clause.")
            End If

            ' Selects all fourteen columns with no WHERE clause, so every Bag row comes back in
            ' the order strOrderBy names. The column list must stay in step with the other
            ' overloads because all of them fill the same DataSet table.
            Using scCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag] " & _
             "ORDER BY " & strOrderBy, scConnection, Nothing)

                ' The adapter uses scCommand as its SelectCommand; disposing the adapter leaves
                ' the DataSet and the caller's connection object untouched.
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    ' Rows land in a DataTable named "Bag", created on first use. Fill opens the
                    ' connection itself if it is closed and closes it again afterwards, while an
                    ' already-open connection stays open. A second call appends the rows again
                    ' unless the table has a primary key, in which case matching rows are
                    ' refreshed.
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using

            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Caught ahead of the general Exception clause so a thread abort propagates unchanged
            ' instead of being wrapped; this relies on the clause order.
            Throw

        Catch ex As Exception

            ' Any other failure, including the validation exceptions thrown above and SqlException
            ' from the server, becomes an ApplicationException that keeps the original as
            ' InnerException.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="aspParams">The parameters to filter the results.</param>
    Friend Shared Sub Fill(ByVal dsDataSet As System.Data.DataSet, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal ParamArray aspParams() As SqlParameter)

        Try
            Dim strSQL As String
            ' Holds one predicate per parameter; they are joined with AND, so a row must satisfy
            ' every supplied parameter.
            Dim alWhere As New System.Collections.Generic.List(Of String)
            ' The base query has no trailing space; the WHERE text appended below brings its own
            ' leading space.
            strSQL = "SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag]"

            ' Parameter names double as column names: the name minus its '@' becomes the bracketed
            ' column. For "@ProductCode" the predicate is "[ProductCode] = @ProductCode", so a
            ' parameter whose name is not a Bag column fails when the server runs the query.
            For Each spParam As SqlParameter In aspParams
                ' The '@' is required because the same string serves as the SQL placeholder; a
                ' name like "ProductCode" is rejected here before any SQL is sent.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Trim strips '@' from both ends of the name, so "@StatusID" becomes
                    ' "StatusID" for the column part while the placeholder keeps its prefix.
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            ' With an empty ParamArray no WHERE is added and the whole table is read.
            If alWhere.Count > 0 Then
                ' Two parameters "@StatusID" and "@TruckID" give " WHERE [StatusID] = @StatusID
                ' AND [TruckID] = @TruckID".
                strSQL += " WHERE " & Join(alWhere.ToArray(), " AND ")
            End If

            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                ' The caller's SqlParameter objects are attached directly. AddRange throws if an
                ' instance is still held by another command's collection, so parameters cannot be
                ' shared between concurrent commands.
                scCommand.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    ' Same target table name as every other Fill overload, so results from
                    ' different overloads merge into one DataTable.
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Thread aborts bypass the wrapping below.
            Throw

        Catch ex As Exception

            ' The message is prefixed "clsDBBag.Fill:" whichever overload failed; the original
            ' exception stays reachable as InnerException.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="strOrderBy">SQL Order by clause.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="aspParams">The parameters to filter the results.</param>
    Friend Shared Sub FillSort(ByVal dsDataSet As System.Data.DataSet, ByVal strOrderBy As String, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal ParamArray aspParams() As SqlParameter)

        Try
            Dim strSQL As String
            Dim alWhere As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag]"

            ' Same name-to-column mapping as Fill: each '@'-prefixed name yields an equality
            ' predicate on the column of that name.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            ' The WHERE clause has to be appended before ORDER BY, as SQL syntax requires. An
            ' empty ParamArray leaves just "SELECT ... FROM [Bag] ORDER BY ...".
            If alWhere.Count > 0 Then
                strSQL += " WHERE " & Join(alWhere.ToArray(), " AND ")
            End If

            ' Here the sort text is checked only after the WHERE clause is built, so when both are
            ' bad the missing-'@' error is the one reported.
            If strOrderBy IsNot Nothing AndAlso (strOrderBy.Contains(";") OrElse strOrderBy.Contains("--") OrElse strOrderBy.Contains("/*")) Then
                Throw New ApplicationException("Invalid sort clause.")
            End If

            ' With "@StatusID" and strOrderBy "BagID DESC" the finished text ends "FROM [Bag]
            ' WHERE [StatusID] = @StatusID ORDER BY BagID DESC".
            strSQL += " ORDER BY " & strOrderBy

            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                ' Only the WHERE values are bound as parameters; the ORDER BY part is literal SQL
                ' text.
                scCommand.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Re-raised untouched so it is not turned into ApplicationException.
            Throw

        Catch ex As Exception

            ' Wraps sort-validation, name-validation and database errors alike.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="aspParams">The parameters to filter the results.</param>
    Friend Shared Sub FillLike(ByVal dsDataSet As System.Data.DataSet, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal ParamArray aspParams() As SqlParameter)

        Try
            Dim strSQL As String
            Dim alWhere As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag]"

            ' The operator is chosen per parameter from the runtime type of its Value. A String
            ' gets LIKE, and anything else (numbers, Guids, DBNull, Nothing) gets =.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' LIKE applies whatever wildcards the value carries, so the caller must supply
                    ' them. "@ProductCode" with value "AB%" matches codes starting with AB, while
                    ' "AB" with no wildcard matches only AB itself.
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    ' A DBNull value still produces "= @Col", which under the default ANSI_NULLS
                    ' setting matches no rows.
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            ' Mixed predicates share AND: "@ProductCode"="AB%" and "@StatusID"=2 give " WHERE
            ' [ProductCode] LIKE @ProductCode AND [StatusID] = @StatusID".
            If alWhere.Count > 0 Then
                strSQL += " WHERE " & Join(alWhere.ToArray(), " AND ")
            End If

            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                ' The operator choice changes only the SQL text; the parameters are bound exactly
                ' as in Fill.
                scCommand.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Kept out of the general wrapper by catching it first.
            Throw

        Catch ex As Exception

            ' Shares Fill's message prefix, so a failure here reads the same as one from Fill.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="strOrderBy">SQL Order by clause.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="aspParams">The parameters to filter the results.</param>
    Friend Shared Sub FillLikeSort(ByVal dsDataSet As System.Data.DataSet, ByVal strOrderBy As String, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal ParamArray aspParams() As SqlParameter)

        Try
            Dim strSQL As String
            Dim alWhere As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag]"

            ' Same LIKE-or-equals choice as FillLike, decided by whether each Value is a String.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If alWhere.Count > 0 Then
                strSQL += " WHERE " & Join(alWhere.ToArray(), " AND ")
            End If

            ' Checked after the WHERE build but before any command exists, so a rejected clause
            ' never reaches the server.
            If strOrderBy IsNot Nothing AndAlso (strOrderBy.Contains(";") OrElse strOrderBy.Contains("--") OrElse strOrderBy.Contains("/*")) Then
                Throw New ApplicationException("Invalid sort clause.")
            End If

            ' "@BagNote" = "%torn%" with sort "BagWeight" yields "... WHERE [BagNote] LIKE
            ' @BagNote ORDER BY BagWeight".
            strSQL += " ORDER BY " & strOrderBy

            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                ' Parameters must be attached before Fill runs, otherwise the placeholders in the
                ' WHERE text would be unbound.
                scCommand.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Thread aborts pass through unwrapped.
            Throw

        Catch ex As Exception

            ' Any other error is wrapped with the table name in the message.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="guidBagGuid">Guid of BagGuid.</param>
    Friend Shared Sub Fill(ByVal dsDataSet As System.Data.DataSet, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal guidBagGuid As Guid)

        Try
            ' Fixed query text with one placeholder, so no name validation is needed; the column
            ' and parameter name are set here.
            Using scCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag] " & _
             "WHERE [BagGuid] = @BagGuid", scConnection, Nothing)

                ' AddWithValue infers SqlDbType.UniqueIdentifier from the Guid. The name must
                ' match "@BagGuid" in the query text exactly, or the server reports an undeclared
                ' variable.
                scCommand.Parameters.AddWithValue("@BagGuid", guidBagGuid)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Rethrown as is.
            Throw

        Catch ex As Exception

            ' Wrapped with the original as InnerException.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="strOrderBy">SQL Order by clause.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="guidBagGuid">Guid of BagGuid.</param>
    Friend Shared Sub FillSort(ByVal dsDataSet As System.Data.DataSet, ByVal strOrderBy As String, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal guidBagGuid As Guid)

        Try
            ' Checked before the command is built, so nothing is sent for a rejected clause.
            If strOrderBy IsNot Nothing AndAlso (strOrderBy.Contains(";") OrElse strOrderBy.Contains("--") OrElse strOrderBy.Contains("/*")) Then
                Throw New ApplicationException("Invalid sort clause.")
            End If

            ' The space after "@BagGuid" keeps it apart from ORDER BY; without it the text would
            ' read "@BagGuidORDER BY" and fail to parse.
            Using scCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag] " & _
             "WHERE [BagGuid] = @BagGuid " & _
             "ORDER BY " & strOrderBy, scConnection, Nothing)

                ' Bound the same way as in the unsorted BagGuid overload.
                scCommand.Parameters.AddWithValue("@BagGuid", guidBagGuid)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            Throw

        Catch ex As Exception

            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="stTransaction">Transaction to run SQL under.</param>
    Friend Shared Sub Fill(ByVal dsDataSet As System.Data.DataSet, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction)

        Try
            ' Unfiltered and unsorted like the first query, but stTransaction is handed to
            ' SqlCommandFactory.Create with the connection. A SqlTransaction must belong to that
            ' same connection.
            Using scCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag]", scConnection, stTransaction)

                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    ' With no ORDER BY the server returns rows in no guaranteed order, so callers
                    ' needing a stable order use FillSort.
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Propagates thread aborts unchanged.
            Throw

        Catch ex As Exception

            ' Same wrapping as the non-transaction overloads.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="strOrderBy">SQL Order by clause.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="stTransaction">Transaction to run SQL under.</param>
    Friend Shared Sub FillSort(ByVal dsDataSet As System.Data.DataSet, ByVal strOrderBy As String, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction)

        Try
            If strOrderBy IsNot Nothing AndAlso (strOrderBy.Contains(";") OrElse strOrderBy.Contains("--") OrElse strOrderBy.Contains("/*")) Then
                Throw New ApplicationException("Invalid sort clause.")
            End If

            ' Differs from the non-transaction FillSort only in passing stTransaction to the
            ' factory.
            Using scCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag] " & _
             "ORDER BY " & strOrderBy, scConnection, stTransaction)

                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    ' Rows read under the transaction go into the same "Bag" DataTable.
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Not wrapped.
            Throw

        Catch ex As Exception

            ' Wrapped, keeping the inner exception.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="stTransaction">Transaction to run SQL under.</param>
    ''' <param name="aspParams">The parameters to filter the results.</param>
    Friend Shared Sub Fill(ByVal dsDataSet As System.Data.DataSet, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction, ByVal ParamArray aspParams() As SqlParameter)

        Try
            Dim strSQL As String
            Dim alWhere As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag]"

            ' Predicate building is identical to the non-transaction Fill; change both together.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If alWhere.Count > 0 Then
                strSQL += " WHERE " & Join(alWhere.ToArray(), " AND ")
            End If

            ' The caller's transaction replaces Nothing; the rest matches the parameter-filtered
            ' Fill.
            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                ' Bound before the adapter executes; the placeholders in the WHERE text depend on
                ' it.
                scCommand.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Not wrapped.
            Throw

        Catch ex As Exception

            ' Wrapped, inner exception kept.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="strOrderBy">SQL Order by clause.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="stTransaction">Transaction to run SQL under.</param>
    ''' <param name="aspParams">The parameters to filter the results.</param>
    Friend Shared Sub FillSort(ByVal dsDataSet As System.Data.DataSet, ByVal strOrderBy As String, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction, ByVal ParamArray aspParams() As SqlParameter)

        Try
            Dim strSQL As String
            Dim alWhere As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag]"

            ' Each '@'-prefixed name becomes "[Name] = @Name", as in the other equality overloads.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If alWhere.Count > 0 Then
                strSQL += " WHERE " & Join(alWhere.ToArray(), " AND ")
            End If

            ' Validated after the WHERE build and before any database work.
            If strOrderBy IsNot Nothing AndAlso (strOrderBy.Contains(";") OrElse strOrderBy.Contains("--") OrElse strOrderBy.Contains("/*")) Then
                Throw New ApplicationException("Invalid sort clause.")
            End If

            ' No parameters and sort "BagID" give "SELECT ... FROM [Bag] ORDER BY BagID".
            strSQL += " ORDER BY " & strOrderBy

            ' Runs under stTransaction like the other transaction overloads.
            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Passed through unchanged.
            Throw

        Catch ex As Exception

            ' Wrapped with the "clsDBBag.Fill:" prefix.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="stTransaction">Transaction to run SQL under.</param>
    ''' <param name="aspParams">The parameters to filter the results.</param>
    Friend Shared Sub FillLike(ByVal dsDataSet As System.Data.DataSet, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction, ByVal ParamArray aspParams() As SqlParameter)

        Try
            Dim strSQL As String
            Dim alWhere As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag]"

            ' String values get LIKE and all other values get =, the same rule as the
            ' non-transaction FillLike.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    ' Wildcards come from the value itself; no '%' is added here.
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    ' Non-string values, including Guid and DBNull, are compared with =.
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If alWhere.Count > 0 Then
                strSQL += " WHERE " & Join(alWhere.ToArray(), " AND ")
            End If

            ' Same statement as FillLike, issued under the caller's transaction.
            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Not wrapped.
            Throw

        Catch ex As Exception

            ' Wrapped, inner exception kept.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="strOrderBy">SQL Order by clause.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="stTransaction">Transaction to run SQL under.</param>
    ''' <param name="aspParams">The parameters to filter the results.</param>
    Friend Shared Sub FillLikeSort(ByVal dsDataSet As System.Data.DataSet, ByVal strOrderBy As String, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction, ByVal ParamArray aspParams() As SqlParameter)

        Try
            Dim strSQL As String
            Dim alWhere As New System.Collections.Generic.List(Of String)
            strSQL = "SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag]"

            ' Same per-parameter LIKE-or-equals choice as FillLike.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ElseIf TypeOf spParam.Value Is String Then
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If alWhere.Count > 0 Then
                strSQL += " WHERE " & Join(alWhere.ToArray(), " AND ")
            End If

            If strOrderBy IsNot Nothing AndAlso (strOrderBy.Contains(";") OrElse strOrderBy.Contains("--") OrElse strOrderBy.Contains("/*")) Then
                Throw New ApplicationException("Invalid sort clause.")
            End If

            ' Appended after the WHERE clause, which SQL requires.
            strSQL += " ORDER BY " & strOrderBy

            ' Executes under stTransaction.
            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Not wrapped.
            Throw

        Catch ex As Exception

            ' Wrapped with the table name in the message.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Fills a dataset with records from the Bag table.</summary>
    ''' <param name="dsDataSet">Dataset to receive the data.</param>
    ''' <param name="scConnection">Connection to use to fill the dataset.</param>
    ''' <param name="stTransaction">Transaction to run SQL under.</param>
    ''' <param name="guidBagGuid">Guid of BagGuid.</param>
    Friend Shared Sub Fill(ByVal dsDataSet As System.Data.DataSet, ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction, ByVal guidBagGuid As Guid)

        Try
            ' Single-key read under the caller's transaction with a fixed placeholder name.
            Using scCommand As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], " & _
            "[BagID], " & _
            "[SampleGuid], " & _
            "[ProductCode], " & _
            "[BagWeight], " & _
            "[LocationID], " & _
            "[LoadingDetailID], " & _
            "[TruckID], " & _
            "[OrderDetailID], " & _
            "[StatusID], " & _
            "[BagNote], " & _
            "[TrailerID], " & _
            "[IsManuallyCreated], " & _
            "[BagFC] " & _
             "FROM [Bag] " & _
             "WHERE [BagGuid] = @BagGuid", scConnection, stTransaction)

                ' The Guid argument fixes the parameter type, so no SqlDbType needs to be set.
                scCommand.Parameters.AddWithValue("@BagGuid", guidBagGuid)
                Using sdaDataAdapter As SqlDataAdapter = New SqlDataAdapter(scCommand)
                    ' The result appends to or refreshes the "Bag" table, as with every other Fill
                    ' overload.
                    sdaDataAdapter.Fill(dsDataSet, "Bag")
                End Using
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Thread aborts are not wrapped.
            Throw

        Catch ex As Exception

            ' Other failures are wrapped.
            Throw New ApplicationException("clsDBBag.Fill: " & "Error retrieving data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

#End Region

#Region "Delete Data"

    ''' <summary>Deletes a record from the Bag table by a composite primary key.</summary>
    ''' <param name="scConnection">Connection to use to delete a record from the table.</param>
    ''' <param name="guidBagGuid">Guid of BagGuid.</param>
    Friend Shared Sub Delete(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal guidBagGuid As Guid)

        Try
            ' Removes the rows whose BagGuid equals the argument. A Guid matching nothing deletes
            ' nothing and raises no error, because the affected-row count from ExecuteNonQuery is
            ' discarded.
            Using scCommand As SqlCommand = SqlCommandFactory.Create("DELETE FROM [Bag] " & _
             "WHERE [BagGuid] = @BagGuid", scConnection, Nothing)

                scCommand.Parameters.AddWithValue("@BagGuid", guidBagGuid)
                ' Unlike SqlDataAdapter.Fill, ExecuteNonQuery does not open the connection, so the
                ' caller must pass an open one. A closed connection raises
                ' InvalidOperationException, which is then wrapped below.
                scCommand.ExecuteNonQuery()

            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Not wrapped.
            Throw

        Catch ex As Exception

            ' Delete failures carry the "clsDBBag.Delete:" prefix, which tells them apart from
            ' read failures by message.
            Throw New ApplicationException("clsDBBag.Delete: " & "Error deleting data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Deletes a record from the Bag table by a composite primary key.</summary>
    ''' <param name="scConnection">Connection to use to delete a record from the table.</param>
    ''' <param name="aspParams">The parameters to filter the results.</param>
    Friend Shared Sub Delete(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal ParamArray aspParams() As SqlParameter)

        Try
            Dim strSQL As String
            Dim alWhere As New System.Collections.Generic.List(Of String)
            ' DELETE needs no column list; predicates are built exactly as in Fill.
            strSQL = "DELETE FROM [Bag]"

            ' Each name must start with '@' and name a Bag column.
            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            ' With no parameters the statement has no WHERE clause and removes every row in the
            ' Bag table.
            If alWhere.Count > 0 Then
                ' "@TruckID" = 5 gives "DELETE FROM [Bag] WHERE [TruckID] = @TruckID".
                strSQL += " WHERE " & Join(alWhere.ToArray(), " AND ")
            End If

            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                scCommand.Parameters.AddRange(aspParams)
                ' Needs an open connection, as with the other Delete overloads.
                scCommand.ExecuteNonQuery()
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Not wrapped.
            Throw

        Catch ex As Exception

            ' Wrapped with the inner exception.
            Throw New ApplicationException("clsDBBag.Delete: " & "Error deleting data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Deletes a record from the Bag table by a composite primary key.</summary>
    ''' <param name="scConnection">Connection to use to delete a record from the table.</param>
    ''' <param name="stTransaction">Transaction to run SQL under.</param>
    ''' <param name="guidBagGuid">Guid of BagGuid.</param>
    Friend Shared Sub Delete(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction, ByVal guidBagGuid As Guid)

        Try
            ' Same single-key delete, issued under the caller's transaction, so the removal is
            ' undone if that transaction is rolled back.
            Using scCommand As SqlCommand = SqlCommandFactory.Create("DELETE FROM [Bag] " & _
             "WHERE [BagGuid] = @BagGuid", scConnection, stTransaction)

                scCommand.Parameters.AddWithValue("@BagGuid", guidBagGuid)
                ' The connection must be open and must be the one stTransaction belongs to.
                scCommand.ExecuteNonQuery()

            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Not wrapped.
            Throw

        Catch ex As Exception

            ' Wrapped with the inner exception.
            Throw New ApplicationException("clsDBBag.Delete: " & "Error deleting data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>Deletes a record from the Bag table by a composite primary key.</summary>
    ''' <param name="scConnection">Connection to use to delete a record from the table.</param>
    ''' <param name="stTransaction">Transaction to run SQL under.</param>
    ''' <param name="aspParams">The parameters to filter the results.</param>
    Friend Shared Sub Delete(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction, ByVal ParamArray aspParams() As SqlParameter)

        Try
            Dim strSQL As String
            Dim alWhere As New System.Collections.Generic.List(Of String)
            ' Parameter-driven delete under a transaction; the same name-to-column rule applies.
            strSQL = "DELETE FROM [Bag]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    alWhere.Add("[" & spParam.ParameterName.Trim(New Char() {"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            ' An empty ParamArray again means no WHERE clause, so every Bag row is deleted within
            ' the transaction.
            If alWhere.Count > 0 Then
                strSQL += " WHERE " & Join(alWhere.ToArray(), " AND ")
            End If

            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                scCommand.Parameters.AddRange(aspParams)
                ' The affected-row count is ignored, so zero matches is not an error.
                scCommand.ExecuteNonQuery()
            End Using

        Catch ex As System.Threading.ThreadAbortException

            ' Not wrapped.
            Throw

        Catch ex As Exception

            ' All other failures, including a missing '@', arrive as ApplicationException with the
            ' original as InnerException.
            Throw New ApplicationException("clsDBBag.Delete: " & "Error deleting data from table ""Bag"": " & ex.Message, ex)

        End Try

    End Sub

#End Region

End Class
