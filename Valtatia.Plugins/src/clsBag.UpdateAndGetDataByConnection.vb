' Provides the shared ADO.NET access routines for the Bag table. There is a full-row update keyed
' by BagGuid, a partial update built from caller parameters, and a family of readers returning
' either the first matching row, a typed clsDtBag, or an untyped DataSet. Every routine builds its
' SQL text, gets a command from SqlCommandFactory.Create on the caller's connection, and runs it
' through ExecuteNonQuery or a SqlDataAdapter fill. The parameter-driven variants share one rule:
' each SqlParameter name must be '@' plus a Bag column name, because the column reference in the
' SQL is derived from that name. Failures other than thread aborts are rethrown as
' ApplicationException with the original kept as the inner exception.
Imports System.Data.SqlClient

Partial Public Class clsBag


#Region "DB Access Methods"
    'DB Methods - table: Bag
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, _
                           ByVal stTransaction As SqlTransaction, _
                           ByVal drRow As clsDrBag)
        ' Writes every non-key column of drRow back to the row whose BagGuid matches; BagGuid
        ' itself appears only in the WHERE clause. The command runs inside stTransaction, so the
        ' caller decides on commit or rollback. The affected-row count is not examined, so a
        ' BagGuid that matches nothing completes without error.
        Try
            Using cmd As SqlCommand = SqlCommandFactory.Create("UPDATE [Bag] SET [BagID] = @BagID, [SampleGuid] = @SampleGuid, [ProductCode] = @ProductCode, [BagWeight] = @BagWeight, [LocationID] = @LocationID, [LoadingDetailID] = @LoadingDetailID, [TruckID] = @TruckID, [OrderDetailID] = @OrderDetailID, [StatusID] = @StatusID, [BagNote] = @BagNote, [TrailerID] = @TrailerID, [IsManuallyCreated] = @IsManuallyCreated, [BagFC] = @BagFC WHERE [BagGuid] = @BagGuid", scConnection, stTransaction)

                ' Values come straight from the typed row; a null column yields DBNull.Value from
                ' Item, which is sent as SQL NULL, so nullable columns need no special handling
                ' here.
                cmd.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = drRow.Item("BagGuid")

                ' BagID is an ordinary writable column, separate from the BagGuid key used to
                ' locate the row.
                cmd.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = drRow.Item("BagID")

                cmd.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = drRow.Item("SampleGuid")

                cmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = drRow.Item("ProductCode")

                cmd.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = drRow.Item("BagWeight")

                cmd.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = drRow.Item("LocationID")

                cmd.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = drRow.Item("LoadingDetailID")

                cmd.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = drRow.Item("TruckID")

                cmd.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = drRow.Item("OrderDetailID")

                cmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = drRow.Item("StatusID")

                cmd.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = drRow.Item("BagNote")

                cmd.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = drRow.Item("TrailerID")

                cmd.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = drRow.Item("IsManuallyCreated")

                cmd.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = drRow.Item("BagFC")

                ' ExecuteNonQuery needs scConnection to be open already, and a non-Nothing
                ' stTransaction must belong to that same connection.
                cmd.ExecuteNonQuery()
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            ' Thread aborts are rethrown unchanged so they keep their type instead of being
            ' wrapped by the handler below.
            Throw
        Catch excError As Exception
            ' Any other failure, including server errors, is wrapped with a message naming the
            ' table, and the original exception is kept as InnerException.
            Throw New ApplicationException("clsDBBag.Update: Error updating record in table ""Bag"": " & excError.Message, excError)
        End Try
    End Sub

    Friend Shared Sub Update(ByVal scConnection As SqlConnection, _
                           ByVal stTransaction As SqlTransaction, _
                           ByVal guidBagGuid As Guid, _
                           ByVal ParamArray aspParams() As SqlParameter)
        ' Holds one "column = @param" fragment per caller parameter, in the order given, to form
        ' the SET list.
        Dim arrSets As New List(Of String)

        Try
            For Each spParam As SqlParameter In aspParams
                ' Names without '@' would not refer to a declared parameter, so they are refused
                ' before any SQL is sent.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' TrimStart drops the leading '@' to get the column name. The name goes into
                    ' brackets as is, so it must match a real Bag column or the statement fails.
                    arrSets.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
                End If
            Next

            ' Only parameter names reach the SQL text; the values themselves travel as parameters.
            Using cmd As SqlCommand = SqlCommandFactory.Create("UPDATE [Bag] SET " & String.Join(", ", arrSets.ToArray) & " WHERE [BagGuid] = @BagGuid", scConnection, stTransaction)
                ' @BagGuid is reserved for the key, so a caller parameter with that name would add
                ' a second parameter of the same name.
                cmd.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = guidBagGuid
                ' The caller's SqlParameter objects are attached to this command's collection.
                ' ADO.NET lets a parameter belong to only one collection, so an instance already
                ' held by another command cannot be added again.
                cmd.Parameters.AddRange(aspParams)

                cmd.ExecuteNonQuery()
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.Update: Error updating record in table ""Bag"": " & excError.Message, excError)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole Bag table with no filter and returns only its first row, or Nothing when the
    ''' table is empty. With no ORDER BY, which row comes first is whatever order the server
    ''' returns.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection) As clsDrBag
        Dim drResult As clsDrBag = Nothing

        Try
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]", scConnection, Nothing)
                ' Fill opens the connection if it is closed and returns it to closed afterwards,
                ' so readers work with either an open or a closed connection.
                Using da As New SqlDataAdapter(cmd)
                    ' The DirectCast below relies on the rows of clsDtBag being clsDrBag
                    ' instances.
                    Using dtNew As New clsDtBag
                        da.Fill(dtNew)

                        ' Zero rows leave drResult as Nothing, so callers must test for Nothing
                        ' rather than expect an exception.
                        If (dtNew.Rows.Count > 0) Then
                            drResult = DirectCast(dtNew.Rows(0), clsDrBag)
                        End If
                    End Using
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataRow: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try

        Return drResult
    End Function

    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, _
                                     ByVal ParamArray aspParams() As SqlParameter) As clsDrBag
        Dim drResult As clsDrBag = Nothing

        Try
            Dim strSQL As String
            Dim arrSearch As New List(Of String)

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' Trim strips '@' from both ends of the name, which for a valid name removes
                    ' only the prefix. A DBNull value still produces "=", which under the default
                    ' ANSI_NULLS setting matches no row.
                    arrSearch.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                End If
            Next

            If (arrSearch.Count > 0) Then
                ' Join here is the Visual Basic Strings.Join, which takes the array first and the
                ' separator second.
                strSQL = strSQL & " WHERE " & Join(arrSearch.ToArray, " AND ")
            End If

            Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cmd.Parameters.AddRange(aspParams)

                Using da As New SqlDataAdapter(cmd)
                    Using dt As New clsDtBag
                        da.Fill(dt)

                        If (dt.Rows.Count > 0) Then
                            drResult = DirectCast(dt.Rows(0), clsDrBag)
                        End If
                    End Using
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataRow: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try

        Return drResult
    End Function


    ''' <summary>
    ''' Works like the parameterised GetDataRow, except that string-valued parameters are compared
    ''' with LIKE. The caller puts any wildcards in the value itself; other value types still use
    ''' equality.
    ''' </summary>
    Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, _
                                     ByVal ParamArray aspParams() As SqlParameter) As clsDrBag
        Dim drResult As clsDrBag = Nothing

        Try
            Dim strSQL As String
            Dim arrSearch As New List(Of String)

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' The choice depends on the runtime type of Value, not on SqlDbType. For
                    ' example, @BagID with value "B-%" becomes [BagID] LIKE @BagID, while a Guid
                    ' @TruckID becomes [TruckID] = @TruckID. A string with no wildcard characters
                    ' must match the whole column value.
                    If TypeOf spParam.Value Is String Then
                        arrSearch.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
                    Else
                        arrSearch.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                    End If
                End If
            Next

            If (arrSearch.Count > 0) Then
                strSQL = strSQL & " WHERE " & Join(arrSearch.ToArray, " AND ")
            End If

            Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cmd.Parameters.AddRange(aspParams)

                Using da As New SqlDataAdapter(cmd)
                    Using dt As New clsDtBag
                        da.Fill(dt)

                        If (dt.Rows.Count > 0) Then
                            drResult = DirectCast(dt.Rows(0), clsDrBag)
                        End If
                    End Using
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataRow: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try

        Return drResult
    End Function

    ''' <summary>
    ''' Fetches the row for one BagGuid value and returns Nothing if that Guid is not present.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, _
                                     ByVal guidBagGuid As Guid) As clsDrBag
        Dim drResult As clsDrBag = Nothing

        Try
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag] WHERE [BagGuid] = @BagGuid", scConnection, Nothing)
                ' AddWithValue infers UniqueIdentifier from the Guid argument, which matches the
                ' explicit typing used in Update.
                cmd.Parameters.AddWithValue("@BagGuid", guidBagGuid)

                Using da As New SqlDataAdapter(cmd)
                    Using dt As New clsDtBag
                        da.Fill(dt)

                        If (dt.Rows.Count > 0) Then
                            drResult = DirectCast(dt.Rows(0), clsDrBag)
                        End If
                    End Using
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataRow: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try

        Return drResult
    End Function

    ''' <summary>
    ''' Returns every Bag row in a new typed table. The table is created outside any Using block
    ''' because it is the return value and must stay usable after this method exits.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection) As clsDtBag
        Try
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]", scConnection, Nothing)
                Using da As New SqlDataAdapter(cmd)
                    Dim dtResult As New clsDtBag
                    da.Fill(dtResult)
                    Return dtResult
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try
    End Function

    ''' <summary>
    ''' Returns all rows ordered by strOrderBy, which is appended verbatim after ORDER BY, for
    ''' example "[BagWeight] DESC, [BagID]". The text must be a non-empty, valid ORDER BY list for
    ''' this table's columns, or the server rejects the query.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As clsDtBag
        Try
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag] ORDER BY " & strOrderBy, scConnection, Nothing)
                Using da As New SqlDataAdapter(cmd)
                    Dim dtResult As New clsDtBag
                    da.Fill(dtResult)
                    Return dtResult
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try
    End Function


    ''' <summary>
    ''' Typed-table counterpart of the parameterised GetDataRow. It builds the same equality WHERE
    ''' clause but returns every matching row, and gives an empty table rather than Nothing when
    ''' none match.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, _
                                     ByVal ParamArray aspParams() As SqlParameter) As clsDtBag
        Try
            Dim strSQL As String
            Dim arrSearch As New List(Of String)

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    arrSearch.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                End If
            Next

            If (arrSearch.Count > 0) Then
                strSQL = strSQL & " WHERE " & Join(arrSearch.ToArray, " AND ")
            End If

            Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cmd.Parameters.AddRange(aspParams)

                Using da As New SqlDataAdapter(cmd)
                    Dim dtResult As New clsDtBag
                    da.Fill(dtResult)
                    Return dtResult
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try
    End Function

    ''' <summary>
    ''' Combines the equality filter with caller-supplied ordering. strOrderBy follows the same
    ''' rules as in the other Sort readers.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, _
                                     ByVal ParamArray aspParams() As SqlParameter) As clsDtBag
        Try
            Dim strSQL As String
            Dim arrSearch As New List(Of String)

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    arrSearch.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                End If
            Next

            If (arrSearch.Count > 0) Then
                strSQL = strSQL & " WHERE " & Join(arrSearch.ToArray, " AND ")
            End If

            ' ORDER BY is appended after the optional WHERE, so the clause order stays valid
            ' whether or not any filters were given.
            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cmd.Parameters.AddRange(aspParams)

                Using da As New SqlDataAdapter(cmd)
                    Dim dtResult As New clsDtBag
                    da.Fill(dtResult)
                    Return dtResult
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try
    End Function


    ''' <summary>
    ''' Returns every row matching the filter, using LIKE for string values and equality for others,
    ''' as in GetDataRowLike.
    ''' </summary>
    Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, _
                                     ByVal ParamArray aspParams() As SqlParameter) As clsDtBag
        Try
            Dim strSQL As String
            Dim arrSearch As New List(Of String)

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    ' For example, @BagNote = "%damaged%" matches notes containing that text
                    ' anywhere, while a Decimal @BagWeight stays an exact match.
                    If TypeOf spParam.Value Is String Then
                        arrSearch.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
                    Else
                        arrSearch.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                    End If
                End If
            Next

            If (arrSearch.Count > 0) Then
                strSQL = strSQL & " WHERE " & Join(arrSearch.ToArray, " AND ")
            End If

            Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cmd.Parameters.AddRange(aspParams)

                Using da As New SqlDataAdapter(cmd)
                    Dim dtResult As New clsDtBag
                    da.Fill(dtResult)
                    Return dtResult
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try
    End Function

    ''' <summary>
    ''' Applies LIKE filtering and then the caller's ordering; strOrderBy goes after the WHERE
    ''' clause exactly as in GetDataTableSort with parameters.
    ''' </summary>
    Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, _
                                     ByVal ParamArray aspParams() As SqlParameter) As clsDtBag
        Try
            Dim strSQL As String
            Dim arrSearch As New List(Of String)

            strSQL = "SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]"

            For Each spParam As SqlParameter In aspParams
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                Else
                    If TypeOf spParam.Value Is String Then
                        arrSearch.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
                    Else
                        arrSearch.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
                    End If
                End If
            Next

            If (arrSearch.Count > 0) Then
                strSQL = strSQL & " WHERE " & Join(arrSearch.ToArray, " AND ")
            End If

            strSQL = strSQL & " ORDER BY " & strOrderBy

            Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                cmd.Parameters.AddRange(aspParams)

                Using da As New SqlDataAdapter(cmd)
                    Dim dtResult As New clsDtBag
                    da.Fill(dtResult)
                    Return dtResult
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try
    End Function

    ''' <summary>
    ''' Returns a typed table holding the rows whose BagGuid equals guidBagGuid; the table is empty
    ''' when there is no match.
    ''' </summary>
    Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, _
                                     ByVal guidBagGuid As Guid) As clsDtBag
        Try
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag] WHERE [BagGuid] = @BagGuid", scConnection, Nothing)
                cmd.Parameters.AddWithValue("@BagGuid", guidBagGuid)

                Using da As New SqlDataAdapter(cmd)
                    Dim dtResult As New clsDtBag
                    da.Fill(dtResult)
                    Return dtResult
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try
    End Function

    ''' <summary>
    ''' Performs the same key lookup with strOrderBy appended after the WHERE clause, under the same
    ''' rules as the other Sort readers.
    ''' </summary>
    Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, _
                                     ByVal guidBagGuid As Guid) As clsDtBag
        Try
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag] WHERE [BagGuid] = @BagGuid ORDER BY " & strOrderBy, scConnection, Nothing)
                cmd.Parameters.AddWithValue("@BagGuid", guidBagGuid)

                Using da As New SqlDataAdapter(cmd)
                    Dim dtResult As New clsDtBag
                    da.Fill(dtResult)
                    Return dtResult
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataTable: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try
    End Function


    ''' <summary>
    ''' Returns all rows in an untyped DataSet. Unlike the other readers, its rows are plain DataRow
    ''' objects rather than clsDrBag, and callers reach them through Tables("Bag").
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet
        Try
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag]", scConnection, Nothing)
                Using da As New SqlDataAdapter(cmd)
                    Dim dsResult As New DataSet
                    ' Naming the table "Bag" gives callers a fixed key; without a name, the
                    ' adapter would call the table "Table".
                    da.Fill(dsResult, "Bag")
                    Return dsResult
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try
    End Function

    ''' <summary>
    ''' Sorted form of GetDataSet; strOrderBy is inserted after ORDER BY exactly as in
    ''' GetDataTableSort.
    ''' </summary>
    Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As DataSet
        Try
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC] FROM [Bag] ORDER BY " & strOrderBy, scConnection, Nothing)
                Using da As New SqlDataAdapter(cmd)
                    Dim dsResult As New DataSet
                    da.Fill(dsResult, "Bag")
                    Return dsResult
                End Using
            End Using
        Catch thrExc As System.Threading.ThreadAbortException
            Throw
        Catch excError As Exception
            Throw New ApplicationException("clsDBBag.GetDataSet: Error retrieving data from table ""Bag"": " & excError.Message, excError)
        End Try
    End Function

#End Region

End Class
