' Reads rows of the Bag table through a family of shared query helpers that all select the same
' fourteen columns and differ in how they filter, sort and package the result. The parameter-array
' overloads turn each SqlParameter name into a column filter, so "@StatusID" becomes "[StatusID] =
' @StatusID", and join the filters with AND. The Like overloads match string-valued parameters
' with LIKE instead. DataSet results go into a table named "Bag", DataTable results into a new
' clsDtBag, and single-row results are the first clsDrBag read, or Nothing. Every failure except a
' thread abort is rethrown as an ApplicationException that wraps the original.
Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports Wedderburn.SamPlus.Model.DTO.Database

Partial Public Class clsBag

    ''' <summary>
    ''' Returns a DataSet with one table named "Bag" holding the rows whose columns equal the given
    ''' parameters; with no parameters there is no WHERE clause and the whole table is read. Each
    ''' parameter name must start with "@" and, once the "@" is stripped, must name a column of Bag,
    ''' because it is pasted into the SQL text as a bracketed column name.
    ''' </summary>
    Friend Shared Function GetDataSet(scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlClient.SqlParameter) As DataSet

        ' A failure anywhere below, including the missing-"@" check, reaches the general Catch and
        ' is rethrown wrapped, so callers see an ApplicationException whose InnerException holds
        ' the first error.
        Try
            Dim lstrWhere As New List(Of String)
            Dim strSQL As String

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]" &
                " FROM [Bag]"

            For Each spParam As SqlClient.SqlParameter In aspParams
                ' This check protects the string building below: a name such as "BagID" without
                ' "@" would produce "[BagID] = BagID", which compares the column with itself
                ' instead of with a parameter.
                If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ' Trim removes "@" from both ends of the name, so "@BagID" yields the clause
                ' "[BagID] = @BagID"; the value stays in the parameter and never enters the SQL
                ' text.
                lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] = " & spParam.ParameterName)
            Next

            If lstrWhere.Count > 0 Then
                ' Two parameters @ProductCode and @StatusID give " WHERE [ProductCode] =
                ' @ProductCode AND [StatusID] = @StatusID"; clauses are only ever combined with
                ' AND.
                strSQL = strSQL & " WHERE " & Join(lstrWhere.ToArray, " AND ")
            End If

            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                ' The caller's own parameter objects are attached, so their names match the
                ' placeholders built above by construction; an ADO.NET parameter that already
                ' belongs to another command's collection makes AddRange throw.
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim ds As New DataSet
                    ' Fill opens the connection if it is closed and closes it again afterwards,
                    ' and leaves an already open connection open; Nothing was passed to the
                    ' factory as the transaction.
                    da.Fill(ds, "Bag")
                    Return ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            ' A thread abort is rethrown unchanged so it does not end up inside an
            ' ApplicationException.
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Filters the same way as the parameter-array GetDataSet, then appends strOrderBy. strOrderBy
    ''' is inserted verbatim as the body of ORDER BY, for example "[BagID] DESC", so it must be
    ''' valid SQL by itself. An empty string leaves a bare ORDER BY, which the server rejects, and
    ''' the caller receives the wrapped ApplicationException.
    ''' </summary>
    Friend Shared Function GetDataSetSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlClient.SqlParameter) As DataSet

        Try
            Dim lstrWhere As New List(Of String)
            Dim strSQL As String

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]" &
                " FROM [Bag]"

            For Each spParam As SqlClient.SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] = " & spParam.ParameterName)
            Next

            If lstrWhere.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(lstrWhere.ToArray, " AND ")
            End If
            ' ORDER BY must follow WHERE in SQL, so it is appended only after the filter has been
            ' added.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim ds As New DataSet
                    ' Rows go into a fresh DataSet under the table name "Bag", so they can be read
                    ' through ds.Tables("Bag").
                    da.Fill(ds, "Bag")
                    Return ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    Friend Shared Function GetDataSetLike(scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlClient.SqlParameter) As DataSet

        Try
            Dim lstrWhere As New List(Of String)
            Dim strSQL As String

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]" &
                " FROM [Bag]"

            For Each spParam As SqlClient.SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                ' The test checks the runtime type of Value, not the parameter's SqlDbType, so a
                ' parameter declared for a text column that holds DBNull still gets "=".
                If TypeOf spParam.Value Is String Then
                    lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If lstrWhere.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(lstrWhere.ToArray, " AND ")
            End If

            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim ds As New DataSet
                    da.Fill(ds, "Bag")
                    Return ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Combines the LIKE-for-strings filtering of GetDataSetLike with the verbatim ORDER BY of
    ''' GetDataSetSort. The WHERE clause is built first and strOrderBy is added after it.
    ''' </summary>
    Friend Shared Function GetDataSetLikeSort(strOrderBy As String, scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlClient.SqlParameter) As DataSet

        Try
            Dim lstrWhere As New List(Of String)
            Dim strSQL As String

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]" &
                " FROM [Bag]"

            For Each spParam As SqlClient.SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                If TypeOf spParam.Value Is String Then
                    lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If lstrWhere.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(lstrWhere.ToArray, " AND ")
            End If
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim ds As New DataSet
                    da.Fill(ds, "Bag")
                    Return ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Fetches the bag with the given BagGuid into a DataSet table named "Bag"; when nothing
    ''' matches, the result is a DataSet without rows, not Nothing.
    ''' </summary>
    Friend Shared Function GetDataSet(scConnection As SqlClient.SqlConnection,
     guidBagGuid As System.Guid) As DataSet

        Try
            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]" & " WHERE [BagGuid] = @BagGuid", scConnection, Nothing)
                ' AddWithValue infers the SQL type from the Guid, which gives a uniqueidentifier
                ' parameter for the @BagGuid placeholder in the query text.
                cm.Parameters.AddWithValue("@BagGuid", guidBagGuid)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim ds As New DataSet
                    da.Fill(ds, "Bag")
                    Return ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Works like the Guid overload of GetDataSet, with strOrderBy appended verbatim after the
    ''' WHERE clause; the ordering only has an effect when more than one row shares that BagGuid.
    ''' </summary>
    Friend Shared Function GetDataSetSort(strOrderBy As String,
     scConnection As SqlClient.SqlConnection, guidBagGuid As System.Guid) As DataSet

        Try
            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]" & " WHERE [BagGuid] = @BagGuid" & " ORDER BY " & strOrderBy, scConnection, Nothing)
                cm.Parameters.AddWithValue("@BagGuid", guidBagGuid)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim ds As New DataSet
                    da.Fill(ds, "Bag")
                    Return ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Runs the same query as the Guid overload of GetDataSet and returns the whole DataSet, not a
    ''' single row; the two differ only in the method name carried in the error message.
    ''' </summary>
    Friend Shared Function GetRecord(scConnection As SqlClient.SqlConnection,
     guidBagGuid As System.Guid) As DataSet

        Try
            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]" & " WHERE [BagGuid] = @BagGuid", scConnection, Nothing)
                cm.Parameters.AddWithValue("@BagGuid", guidBagGuid)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim ds As New DataSet
                    da.Fill(ds, "Bag")
                    Return ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetRecord: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Builds its equality filter the same way as the parameter-array GetDataSet and returns every
    ''' matching row in the "Bag" table, so a caller that wants one record must check the row count
    ''' itself.
    ''' </summary>
    Friend Shared Function GetRecord(scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlClient.SqlParameter) As DataSet

        Try
            Dim lstrWhere As New List(Of String)
            Dim strSQL As String

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]" &
                " FROM [Bag]"

            For Each spParam As SqlClient.SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] = " & spParam.ParameterName)
            Next

            If lstrWhere.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(lstrWhere.ToArray, " AND ")
            End If

            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim ds As New DataSet
                    da.Fill(ds, "Bag")
                    Return ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetRecord: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' LIKE-for-strings counterpart of GetRecord that returns every matching row; a pattern of "%"
    ''' on a string column returns all rows where that column is not null.
    ''' </summary>
    Friend Shared Function GetRecordLike(scConnection As SqlClient.SqlConnection, ParamArray aspParams() As SqlClient.SqlParameter) As DataSet

        Try
            Dim lstrWhere As New List(Of String)
            Dim strSQL As String

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]" &
                " FROM [Bag]"

            For Each spParam As SqlClient.SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                If TypeOf spParam.Value Is String Then
                    lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If lstrWhere.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(lstrWhere.ToArray, " AND ")
            End If

            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim ds As New DataSet
                    da.Fill(ds, "Bag")
                    Return ds
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetRecord: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Reads the whole Bag table within stTransaction and returns only its first row as a clsDrBag,
    ''' or Nothing when the table is empty. With no ORDER BY the server decides which row comes
    ''' first, so repeated calls are not guaranteed to return the same bag.
    ''' </summary>
    Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection,
     stTransaction As SqlClient.SqlTransaction) As clsBag.clsDrBag

        ' Because the return value is set first, a run that leaves the Using blocks without
        ' reaching Return, which happens when no rows are read, gives the caller Nothing.
        GetDataRow = Nothing
        Try
            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]", scConnection, stTransaction)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Using dt As New clsBag.clsDtBag
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            ' DirectCast throws InvalidCastException unless the rows that clsDtBag
                            ' creates are clsDrBag instances.
                            Return DirectCast(dt.Rows(0), clsBag.clsDrBag)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataRow: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Applies the parameter-array equality filter within stTransaction and returns the first
    ''' matching row, or Nothing. All matches are still read into the table, and without ORDER BY
    ''' the server decides which one is first.
    ''' </summary>
    Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection,
     stTransaction As SqlClient.SqlTransaction, ParamArray aspParams() As SqlClient.SqlParameter) As clsBag.clsDrBag

        GetDataRow = Nothing
        Try
            Dim lstrWhere As New List(Of String)
            Dim strSQL As String

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]" &
                " FROM [Bag]"

            For Each spParam As SqlClient.SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] = " & spParam.ParameterName)
            Next

            If lstrWhere.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(lstrWhere.ToArray, " AND ")
            End If

            ' Unlike the DataSet methods, this one forwards stTransaction to the factory, so the
            ' query can take part in a transaction already open on scConnection.
            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Using dt As New clsBag.clsDtBag
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            Return DirectCast(dt.Rows(0), clsBag.clsDrBag)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataRow: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' LIKE-for-strings version of the filtered GetDataRow. A pattern that matches several bags
    ''' still yields only the first row read, and Nothing is returned when none match.
    ''' </summary>
    Friend Shared Function GetDataRowLike(scConnection As SqlClient.SqlConnection,
     stTransaction As SqlClient.SqlTransaction, ParamArray aspParams() As SqlClient.SqlParameter) As clsBag.clsDrBag

        GetDataRowLike = Nothing
        Try
            Dim lstrWhere As New List(Of String)
            Dim strSQL As String

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]" &
                " FROM [Bag]"

            For Each spParam As SqlClient.SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                If TypeOf spParam.Value Is String Then
                    lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] LIKE " & spParam.ParameterName)
                Else
                    lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] = " & spParam.ParameterName)
                End If
            Next

            If lstrWhere.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(lstrWhere.ToArray, " AND ")
            End If

            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Using dt As New clsBag.clsDtBag
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            Return DirectCast(dt.Rows(0), clsBag.clsDrBag)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataRow: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Returns the row with the given BagGuid as a clsDrBag read within stTransaction, or Nothing
    ''' if there is none; it is the single-row, transaction-aware counterpart of GetRecord with a
    ''' Guid.
    ''' </summary>
    Friend Shared Function GetDataRow(scConnection As SqlClient.SqlConnection,
     stTransaction As SqlClient.SqlTransaction, guidBagGuid As System.Guid) As clsBag.clsDrBag

        GetDataRow = Nothing
        Try
            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]" & " WHERE [BagGuid] = @BagGuid", scConnection, stTransaction)
                cm.Parameters.AddWithValue("@BagGuid", guidBagGuid)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Using dt As New clsBag.clsDtBag
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            Return DirectCast(dt.Rows(0), clsBag.clsDrBag)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataRow: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Returns the entire Bag table as a new clsDtBag read within stTransaction. The table is not
    ''' disposed here, so the caller owns it, and an empty Bag table gives an empty clsDtBag rather
    ''' than Nothing.
    ''' </summary>
    Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection,
     stTransaction As SqlClient.SqlTransaction) As clsBag.clsDtBag

        Try
            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]", scConnection, stTransaction)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    ' Unlike in GetDataRow, the table is created outside a Using block because it
                    ' is the return value and must outlive the call.
                    Dim dt As New clsBag.clsDtBag
                    da.Fill(dt)
                    Return dt
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Reads the whole table like GetDataTable, with strOrderBy appended verbatim as the ORDER BY
    ''' body. The rows of the returned clsDtBag therefore follow the caller's sort, for example
    ''' "[BagWeight] DESC, [BagID]".
    ''' </summary>
    Friend Shared Function GetDataTableSort(strOrderBy As String,
     scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As clsBag.clsDtBag

        Try
            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]" & " ORDER BY " & strOrderBy, scConnection, stTransaction)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim dt As New clsBag.clsDtBag
                    da.Fill(dt)
                    Return dt
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function


    Friend Shared Function GetDataTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction, ParamArray aspParams() As SqlClient.SqlParameter) As clsBag.clsDtBag

        Try
            Dim lstrWhere As New List(Of String)
            Dim strSQL As String

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]" &
                " FROM [Bag]"

            For Each spParam As SqlClient.SqlParameter In aspParams
                ' A name without "@" is rejected before any SQL is sent; the ApplicationException
                ' thrown here is caught below and wrapped again, so its text appears after the
                ' GetDataTable prefix in the outer message.
                If Not spParam.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                lstrWhere.Add("[" & spParam.ParameterName.Trim({"@"c}) & "] = " & spParam.ParameterName)
            Next

            If lstrWhere.Count > 0 Then
                strSQL = strSQL & " WHERE " & Join(lstrWhere.ToArray, " AND ")
            End If

            Using cm As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                cm.Parameters.AddRange(aspParams)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    Dim dt As New clsBag.clsDtBag
                    da.Fill(dt)
                    Return dt
                End Using
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & ex.Message, ex)
        End Try

    End Function

End Class
