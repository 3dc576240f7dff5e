' Reads, filters and deletes rows of the PalletLocation table, and resolves a pallet location's
' ID, description or label, in some cases adding a new row when the lookup finds nothing. Filter
' methods take the SqlParameters built by the Param helpers, strip the leading '@' from each name
' and use the rest as the column name, so each parameter both names the column and carries its
' value. The overloads differ in who owns the connection: those given a connection string open and
' close their own, while those given a SqlConnection run on it as passed and leave opening,
' closing and committing to the caller. Failures other than a thread abort are rethrown as
' ApplicationException with the original exception kept as the inner one.
Option Compare Text

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Valtatia.Logging

Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Script.Serialization 

Imports Wedderburn.SamPlus.Model.DTO
Imports PlantControlSystem.Service.DataContracts
Imports PlantControlSystem.Service.DataContracts.DCWarehouse
Imports PlantControlSystem.Service.DataContracts.DCStocktake

Namespace PlantControlSystem

  Partial Friend NotInheritable Class clsPCSPalletLocation

#Region " Methods "

    ''' <summary>
    ''' Loads matching rows into the DataSet table "PalletLocation". Each parameter adds one AND-ed
    ''' condition, so with no parameters every row is loaded. Because Fill runs through
    ''' SqlDataAdapter, the connection may be closed: the adapter opens it and closes it again.
    ''' </summary>
    Friend Shared Sub FillLike(ByVal dsDataSet As DataSet, _
                               ByVal scConnection As SqlConnection, _
                               ByVal stTransaction As SqlTransaction, _
                               ByVal ParamArray aspParams As SqlParameter())
      Try

        Dim strSQL As String
        Dim lstrWhereClause As New List(Of String)
        Dim spParam As SqlParameter

        ' The column list is fixed, so the filled table always has these four columns whatever
        ' filter is applied.
        strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

        ' Parameter names must match real column names after the '@' is removed, because they are
        ' inserted into the SQL as bracketed identifiers.
        For Each spParam In aspParams
          If Not spParam.ParameterName.StartsWith("@") Then
            Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
          End If
          ' String values are compared with LIKE and all other values with =. For example,
          ' @fldPalletLocationDescription = "%Bay%" with @fldPalletLocationActive = True gives
          ' "[fldPalletLocationDescription] LIKE @fldPalletLocationDescription AND
          ' [fldPalletLocationActive] = @fldPalletLocationActive".
          If TypeOf spParam.Value Is String Then
            lstrWhereClause.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
          Else
            lstrWhereClause.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
          End If
        Next spParam
        ' Without this check, an empty parameter list would leave a bare " WHERE " and the SQL
        ' would be invalid.
        If lstrWhereClause.Count > 0 Then
          strSQL = strSQL & " WHERE " & Join(lstrWhereClause.ToArray, " AND ")
        End If

        Using scmCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
          ' The SQL refers to these same parameter objects by name, so the values are sent as
          ' parameters and never pasted into the SQL text.
          scmCommand.Parameters.AddRange(aspParams)
          Using sdaAdapter As New SqlDataAdapter(scmCommand)
            sdaAdapter.Fill(dsDataSet, "PalletLocation")
          End Using
        End Using

      Catch ex As ThreadAbortException
        ' A thread abort is rethrown unchanged, so callers see the abort itself rather than a
        ' wrapped ApplicationException.
        Throw
      Catch ex As Exception
        ' The original exception is kept as the inner exception, so the SQL error detail and its
        ' stack trace survive the wrapping.
        Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Works like FillLike, building the same LIKE or = filter from the parameters, and then
    ''' appends the caller's ORDER BY text after it has passed the pattern check below.
    ''' </summary>
    Friend Shared Sub FillLikeSort(ByVal dsDataSet As DataSet, ByVal strOrderBy As String, _
                                   ByVal scConnection As SqlConnection, _
                                   ByVal stTransaction As SqlTransaction, _
                               ByVal ParamArray aspParams As SqlParameter())
      Try

        Dim strSQL As String
        Dim lstrWhereClause As New List(Of String)
        Dim spParam As SqlParameter

        strSQL = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation]"

        For Each spParam In aspParams
          If Not spParam.ParameterName.StartsWith("@") Then
            Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
          End If
          If TypeOf spParam.Value Is String Then
            lstrWhereClause.Add("[" & spParam.ParameterName.Trim("@"c) & "] LIKE " & spParam.ParameterName)
          Else
            lstrWhereClause.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
          End If
        Next spParam
        If lstrWhereClause.Count > 0 Then
          strSQL = strSQL & " WHERE " & Join(lstrWhereClause.ToArray, " AND ")
        End If
        ' Only a comma list of column names, each optionally followed by ASC or DESC, is allowed,
        ' so "[fldPalletLocationDescription] DESC, fldPalletLocationID" passes and anything
        ' containing quotes, semicolons, dashes, parentheses or other words is rejected. The sort
        ' text goes into the SQL as it is.
        If strOrderBy IsNot Nothing AndAlso Not Regex.IsMatch(strOrderBy, "^(" & strOrderByList & ")?\s*$", RegexOptions.IgnoreCase) Then
          Throw New ApplicationException("Invalid sort order: " & strOrderBy)
        End If
        strSQL = strSQL & " ORDER BY " & strOrderBy

        ' The command is built only after the sort text has been validated, so a rejected sort
        ' order never reaches the database.
        Using scmCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
          scmCommand.Parameters.AddRange(aspParams)
          Using sdaAdapter As New SqlDataAdapter(scmCommand)
            sdaAdapter.Fill(dsDataSet, "PalletLocation")
          End Using
        End Using

      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Loads the single row with the given ID into "PalletLocation", adding to any rows already in
    ''' that table. If no row has that ID, nothing is added.
    ''' </summary>
    Friend Shared Sub Fill(ByVal dsDataSet As DataSet, _
                           ByVal scConnection As SqlConnection, _
                           ByVal stTransaction As SqlTransaction, _
                           ByVal lngfldPalletLocationID As Int64)
      Try

        Const strSQL As String = "SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel] FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID"

        Using scmCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
          ' AddWithValue infers BigInt from the Int64 argument, which matches the type used by
          ' ParamfldPalletLocationID.
          scmCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)

          Using sdaAdapter As New SqlDataAdapter(scmCommand)
            sdaAdapter.Fill(dsDataSet, "PalletLocation")
          End Using
        End Using

      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsPCSPalletLocation.Fill: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Opens a private connection for this one delete, so the delete commits on its own and cannot
    ''' join a caller's transaction.
    ''' </summary>
    Friend Shared Sub Delete(ByVal g_strPCSConnectionString As String, ByVal lngfldPalletLocationID As Int64)
      Try

        Dim strSQL As String = "DELETE FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID"

        ' The Using block disposes the connection even when ExecuteNonQuery throws, so the
        ' explicit Close below only matters on success.
        Using scnConnection As New SqlConnection(g_strPCSConnectionString)
          scnConnection.Open()

          Using scmCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scnConnection, Nothing)
            scmCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
            scmCommand.ExecuteNonQuery()
          End Using

          scnConnection.Close()
        End Using

      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsPCSPalletLocation.Delete: Error deleting data from table ""PalletLocation"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Deletes every row matching all the parameters, each one compared with =, even for strings.
    ''' An empty parameter list leaves the DELETE with no WHERE clause, so every row in the table is
    ''' removed.
    ''' </summary>
    Friend Shared Sub Delete(ByVal g_strPCSConnectionString As String, ByVal ParamArray aspParams As SqlParameter())
      Try

        Dim strSQL As String
        Dim lstrWhereClause As New List(Of String)
        Dim spParam As SqlParameter

        strSQL = "DELETE FROM [PalletLocation]"

        Using scnConnection As New SqlConnection(g_strPCSConnectionString)
          scnConnection.Open()

          ' Names are checked after the connection has been opened, so a bad name throws inside
          ' the Using block and the connection is still disposed.
          For Each spParam In aspParams
            If Not spParam.ParameterName.StartsWith("@") Then
              Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
            End If
            ' Unlike FillLike there is no LIKE branch here, so a LikeParam value such as "%Bay%"
            ' is compared literally, percent signs included.
            lstrWhereClause.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
          Next spParam
          If lstrWhereClause.Count > 0 Then
            strSQL = strSQL & " WHERE " & Join(lstrWhereClause.ToArray, " AND ")
          End If

          Using scmCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scnConnection, Nothing)
            scmCommand.Parameters.AddRange(aspParams)
            scmCommand.ExecuteNonQuery()
          End Using

          scnConnection.Close()
        End Using
      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsPCSPalletLocation.Delete: Error deleting data from table ""PalletLocation"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' The connection must already be open, because ExecuteNonQuery does not open it. If the
    ''' connection has a local transaction in progress, use the transaction overloads instead,
    ''' because ADO.NET rejects a command that has no transaction on such a connection.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal lngfldPalletLocationID As Int64)
      Try

        Const strSQL As String = "DELETE FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID"

        ' Passing Nothing as the transaction means this delete commits on its own.
        Using scmCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
          scmCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
          scmCommand.ExecuteNonQuery()
        End Using

      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsPCSPalletLocation.Delete: Error deleting data from table ""PalletLocation"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Same rules as the connection-string filter delete: equality only, and no parameters means
    ''' every row is removed. The caller owns the connection and must have opened it.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams As SqlParameter())
      Try

        Dim strSQL As String
        Dim lstrWhereClause As New List(Of String)
        Dim spParam As SqlParameter

        strSQL = "DELETE FROM [PalletLocation]"

        For Each spParam In aspParams
          If Not spParam.ParameterName.StartsWith("@") Then
            Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
          End If
          lstrWhereClause.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
        Next spParam
        ' This is the only thing that keeps the delete limited. With an empty aspParams the clause
        ' is skipped and the whole table is deleted.
        If lstrWhereClause.Count > 0 Then
          strSQL = strSQL & " WHERE " & Join(lstrWhereClause.ToArray, " AND ")
        End If

        Using scmCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
          scmCommand.Parameters.AddRange(aspParams)
          scmCommand.ExecuteNonQuery()
        End Using

      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsPCSPalletLocation.Delete: Error deleting data from table ""PalletLocation"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Runs inside the caller's transaction, so the delete is undone if the caller rolls back and
    ''' becomes permanent only when the caller commits.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal lngfldPalletLocationID As Int64)
      Try

        Const strSQL As String = "DELETE FROM [PalletLocation] WHERE [fldPalletLocationID] = @fldPalletLocationID"

        Using scmCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
          scmCommand.Parameters.AddWithValue("@fldPalletLocationID", lngfldPalletLocationID)
          scmCommand.ExecuteNonQuery()
        End Using

      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsPCSPalletLocation.Delete: Error deleting data from table ""PalletLocation"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Filtered delete inside the caller's transaction. Conditions are AND-ed equalities, and no
    ''' parameters means every row in the table is deleted within that transaction.
    ''' </summary>
    Friend Shared Sub Delete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal ParamArray aspParams As SqlParameter())
      Try

        Dim strSQL As String
        Dim lstrWhereClause As New List(Of String)
        Dim spParam As SqlParameter

        strSQL = "DELETE FROM [PalletLocation]"

        For Each spParam In aspParams
          If Not spParam.ParameterName.StartsWith("@") Then
            Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
          End If
          lstrWhereClause.Add("[" & spParam.ParameterName.Trim("@"c) & "] = " & spParam.ParameterName)
        Next spParam
        If lstrWhereClause.Count > 0 Then
          strSQL = strSQL & " WHERE " & Join(lstrWhereClause.ToArray, " AND ")
        End If

        Using scmCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
          scmCommand.Parameters.AddRange(aspParams)
          scmCommand.ExecuteNonQuery()
        End Using

      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsPCSPalletLocation.Delete: Error deleting data from table ""PalletLocation"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Searches an already-loaded typed table in memory rather than the database, and returns the
    ''' first row Select gives back, or Nothing when no row matches. DataTable.Select has no
    ''' parameter binding, so each value is turned into literal filter text.
    ''' </summary>
    Friend Shared Function LookupDataRowFromTable(ByVal dtTable As clsDtPalletLocation, _
                                                  ByVal ParamArray aspParams As SqlParameter()) As clsDrPalletLocation
      Dim lstrWhereClause As New List(Of String)
      Dim spParam As SqlParameter
      Dim adrResults() As clsDrPalletLocation

      Try
        For Each spParam In aspParams
          If Not spParam.ParameterName.StartsWith("@") Then
            Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
          End If
          ' Strings are wrapped in single quotes and any embedded quote is doubled, so O'Neil
          ' becomes 'O''Neil' and cannot end the literal early.
          If TypeOf spParam.Value Is String Then
            lstrWhereClause.Add(spParam.ParameterName.Substring(1) & " = '" & CType(spParam.Value, String).Replace("'", "''") & "'")
          ElseIf TypeOf spParam.Value Is Boolean Then
            ' Booleans become the quoted text 'True' or 'False', which the filter compares against
            ' the Boolean column.
            lstrWhereClause.Add(spParam.ParameterName.Substring(1) & " = '" & CType(CType(spParam.Value, Boolean), String) & "'")
          ElseIf TypeOf spParam.Value Is DateTime Then
            lstrWhereClause.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat, spParam.ParameterName.Substring(1) & " = {0}", spParam.Value))
          ElseIf IsNumeric(spParam.Value) Then
            ' Numbers are formatted with the invariant culture so the decimal separator is always
            ' '.', whatever the thread's culture. For example, @fldPalletLocationID = 7 becomes
            ' "fldPalletLocationID = 7".
            lstrWhereClause.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture.NumberFormat, spParam.ParameterName.Substring(1) & " = {0}", spParam.Value))
          Else
            ' Any other value type stops the whole lookup, because there is no way to write it as
            ' filter text. The error is rethrown wrapped by the catch below.
            Throw New ApplicationException("Cannot select by data type '" & spParam.Value.GetType.ToString & "' on field [" & spParam.ParameterName.Substring(1) & "]")
          End If
        Next spParam
        ' With no parameters the filter is an empty string, and Select then returns every row, so
        ' the first row of the table is returned.
        adrResults = dtTable.Select(String.Join(" AND ", lstrWhereClause.ToArray))
        If adrResults Is Nothing OrElse adrResults.Length = 0 Then
          Return Nothing
        Else
          Return adrResults(0)
        End If

      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsPCSPalletLocation.LookupDataRowFromTable: Error filtering data in table ""PalletLocation"": " & ex.Message, ex)
      End Try
    End Function

    ''' <summary>
    ''' Works like LookupDataRowFromTable, but copies every matching row into a new table. The
    ''' caller gets rows independent of dtTable, so changing them leaves the source table untouched.
    ''' </summary>
    Friend Shared Function LookupDataTableFromTable(ByVal dtTable As clsDtPalletLocation, _
                                                    ByVal ParamArray aspParams As SqlParameter()) As clsDtPalletLocation
      Dim lstrWhereClause As New List(Of String)
      Dim spParam As SqlParameter
      Dim adrResults() As clsDrPalletLocation
      Dim dt As clsDtPalletLocation

      Try
        ' The result table is created before filtering, so when nothing matches the caller gets an
        ' empty table rather than Nothing.
        dt = New clsDtPalletLocation()
        For Each spParam In aspParams
          If Not spParam.ParameterName.StartsWith("@") Then
            Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
          End If
          If TypeOf spParam.Value Is String Then
            lstrWhereClause.Add(spParam.ParameterName.Substring(1) & " = '" & CType(spParam.Value, String).Replace("'", "''") & "'")
          ElseIf TypeOf spParam.Value Is Boolean Then
            lstrWhereClause.Add(spParam.ParameterName.Substring(1) & " = '" & CType(CType(spParam.Value, Boolean), String) & "'")
          ElseIf TypeOf spParam.Value Is DateTime Then
            lstrWhereClause.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat, spParam.ParameterName.Substring(1) & " = {0}", spParam.Value))
          ElseIf IsNumeric(spParam.Value) Then
            lstrWhereClause.Add(String.Format(System.Globalization.CultureInfo.InvariantCulture.NumberFormat, spParam.ParameterName.Substring(1) & " = {0}", spParam.Value))
          Else
            Throw New ApplicationException("Cannot select by data type '" & spParam.Value.GetType.ToString & "' on field [" & spParam.ParameterName.Substring(1) & "]")
          End If
        Next spParam
        adrResults = dtTable.Select(String.Join(" AND ", lstrWhereClause.ToArray))
        If Not adrResults Is Nothing Then
          Dim adrResult As clsDrPalletLocation
          For Each adrResult In adrResults
            ' ImportRow copies the row's values and its row state into the new table; the source
            ' row itself is not moved.
            dt.ImportRow(adrResult)
          Next adrResult
        End If

      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsPCSPalletLocation.LookupDataTableFromTable: Error filtering data in table ""PalletLocation"": " & ex.Message, ex)
      End Try
      Return dt
    End Function

#End Region

#Region " Parameters "

    ''' <summary>
    ''' Returns a BigInt parameter named after the ID column, ready for the filter methods above or
    ''' for a command.
    ''' </summary>
    Friend Shared Function ParamfldPalletLocationID(ByVal lngfldPalletLocationID As Int64) As SqlParameter
      Return New SqlParameter With { _
          .ParameterName = "@fldPalletLocationID", _
          .SqlDbType = SqlDbType.BigInt, _
          .Value = lngfldPalletLocationID _
        }
    End Function

    ''' <summary>
    ''' When used with FillLike this plain string still goes through LIKE, so it matches as an exact
    ''' value only if the text contains no wildcard characters.
    ''' </summary>
    Friend Shared Function ParamfldPalletLocationDescription(ByVal strfldPalletLocationDescription As String) As SqlParameter
      Return New SqlParameter With { _
          .ParameterName = "@fldPalletLocationDescription", _
          .SqlDbType = SqlDbType.NVarChar, _
          .Value = strfldPalletLocationDescription _
        }
    End Function

    ''' <summary>
    ''' Builds a "contains" pattern for FillLike: the text is wrapped in '%', and any '%' already in
    ''' it becomes '[%]' so it matches a literal percent sign. For example, "50%" becomes "%50[%]%".
    ''' </summary>
    Friend Shared Function LikeParamfldPalletLocationDescription(ByVal strfldPalletLocationDescription As String) As SqlParameter
      Return New SqlParameter With { _
          .ParameterName = "@fldPalletLocationDescription", _
          .SqlDbType = SqlDbType.NVarChar, _
          .Value = "%" & strfldPalletLocationDescription.Replace("%", "[%]") & "%" _
        }
    End Function

    ''' <summary>
    ''' Returns a Bit parameter, which FillLike compares with = because its value is not a String.
    ''' </summary>
    Friend Shared Function ParamfldPalletLocationActive(ByVal blnfldPalletLocationActive As Boolean) As SqlParameter
      Return New SqlParameter With { _
          .ParameterName = "@fldPalletLocationActive", _
          .SqlDbType = SqlDbType.Bit, _
          .Value = blnfldPalletLocationActive _
        }
    End Function

    ''' <summary>
    ''' A Nothing label is sent as DBNull, so the column can be stored as NULL rather than causing
    ''' an error.
    ''' </summary>
    Friend Shared Function ParamfldPalletLocationLabel(ByVal strfldPalletLocationLabel As String) As SqlParameter
      Dim spParam As New SqlParameter
      spParam.ParameterName = "@fldPalletLocationLabel"
      spParam.SqlDbType = SqlDbType.NVarChar
      ' Once the value is DBNull it is no longer a String, so FillLike compares this parameter
      ' with = and not with LIKE.
      If strfldPalletLocationLabel Is Nothing Then
        spParam.Value = System.DBNull.Value
      Else
        spParam.Value = strfldPalletLocationLabel
      End If
      Return spParam
    End Function

    ''' <summary>
    ''' Same wrapping and '%' escaping as LikeParamfldPalletLocationDescription, applied to the
    ''' label column.
    ''' </summary>
    Friend Shared Function LikeParamfldPalletLocationLabel(ByVal strfldPalletLocationLabel As String) As SqlParameter
      Return New SqlParameter With { _
          .ParameterName = "@fldPalletLocationLabel", _
          .SqlDbType = SqlDbType.NVarChar, _
          .Value = "%" & strfldPalletLocationLabel.Replace("%", "[%]") & "%" _
        }
    End Function

#End Region

    ''' <summary>
    ''' Returns every location description as one string, one description per line, in the order the
    ''' server returns the rows, since the query has no ORDER BY. An empty table gives "".
    ''' </summary>
    Friend Shared Function GetLocationList(ByVal g_strPCSConnectionString As String) As String

      Dim strSQL As String = "SELECT fldPalletLocationID, fldPalletLocationDescription FROM PalletLocation"
      Dim dstPalletLocations As DataSet

      Using cnSQLConnection As New SqlConnection(g_strPCSConnectionString)
        cnSQLConnection.Open()
        Using cmdSQLCommand As SqlCommand = SqlCommandFactory.Create(strSQL, cnSQLConnection, Nothing)
          Dim sdaDataAdapter As New SqlDataAdapter(cmdSQLCommand)
          dstPalletLocations = New DataSet()

          sdaDataAdapter.Fill(dstPalletLocations, "PalletLocation")
        End Using
        cnSQLConnection.Close()
      End Using

      Dim strLocationList As String = ""

      ' For rows "Bay A" and "Bay B" the result is "Bay A" & vbNewLine & "Bay B", with no trailing
      ' newline.
      For Each drLocation As DataRow In dstPalletLocations.Tables(0).Rows
        If String.IsNullOrEmpty(strLocationList) Then
          strLocationList = drLocation.Item("fldPalletLocationDescription")
        Else
          strLocationList = strLocationList & vbNewLine & drLocation.Item("fldPalletLocationDescription")
        End If
      Next drLocation

      Return strLocationList

    End Function

    ''' <summary>
    ''' Returns the description for the ID, or "" when no row has that ID. The connection must
    ''' already be open, because ExecuteReader does not open it.
    ''' </summary>
    Friend Shared Function GetLocation(ByVal SqlConnection As SqlConnection, ByVal lngLocationID As Int64) As String

      Dim strSQL As String
      Dim strLocation As String = ""

      strSQL = "SELECT fldPalletLocationDescription FROM PalletLocation WHERE (fldPalletLocationID = @fldPalletLocationID)"

      Using sqlComm As SqlCommand = SqlCommandFactory.Create(strSQL, SqlConnection, Nothing)
        sqlComm.Parameters.AddWithValue("@fldPalletLocationID", lngLocationID)
        Using rdr As SqlDataReader = sqlComm.ExecuteReader()
          ' If more than one row is read, each one overwrites the last, so the final row read is
          ' the one returned.
          While rdr.Read()
            strLocation = rdr.Item(0)
          End While
          rdr.Close()
        End Using
      End Using

      Return strLocation

    End Function

    ''' <summary>
    ''' Returns the label for the ID on a private connection. The result is "" both when the row is
    ''' missing and when its label is NULL.
    ''' </summary>
    Friend Shared Function GetLabelName(ByVal g_strPCSConnectionString As String, ByVal lngLocationID As Int64) As String

      Dim strSQL As String
      Dim strLabelName As String = ""

      strSQL = "SELECT fldPalletLocationLabel FROM PalletLocation WHERE (fldPalletLocationID = @fldPalletLocationID)"

      Using cnSQLConnection As New SqlConnection(g_strPCSConnectionString)

        cnSQLConnection.Open()

        Using cmdSQLCommand As SqlCommand = SqlCommandFactory.Create(strSQL, cnSQLConnection, Nothing)
          cmdSQLCommand.Parameters.AddWithValue("@fldPalletLocationID", lngLocationID)
          Dim drtReader As SqlDataReader = cmdSQLCommand.ExecuteReader()

          While drtReader.Read()
            ' A NULL label is skipped rather than assigned, because assigning DBNull to a String
            ' would fail.
            If drtReader.Item(0) IsNot System.DBNull.Value Then
              strLabelName = drtReader.Item(0)
            End If
          End While
          drtReader.Close()

        End Using
        cnSQLConnection.Close()
      End Using

      Return strLabelName

    End Function

    ''' <summary>
    ''' Finds a location whose description contains the trimmed text and returns its ID; if none
    ''' does, a new row is inserted and its ID is returned. The connection must already be open.
    ''' </summary>
    Friend Shared Function GetID(ByVal cnn As SqlClient.SqlConnection, ByVal strDescription As String) As Integer
      Dim ID As Integer = -1
      Dim strSQL As String
      strSQL = "SELECT fldPalletLocationID FROM PalletLocation WHERE (fldPalletLocationDescription LIKE @fldPalletLocationDescription)"
      Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, cnn, Nothing)
        ' The text is wrapped in '%' for a "contains" match, so "Bay" matches both "Bay 1" and
        ' "Loading Bay".
        cmd.Parameters.AddWithValue("@fldPalletLocationDescription", "%" & Trim(strDescription) & "%")
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        ' Each matching row overwrites ID, so when several match, the last row read wins and no
        ' insert happens. CInt throws OverflowException for an ID above Integer.MaxValue.
        While rdr.Read
          ID = CInt(rdr(0))
        End While
        rdr.Close()
      End Using

      ' -1 is the "not found" marker. Insert is given the trimmed description, True and an empty
      ' string, and whatever it returns is converted to the ID.
      If ID = -1 Then ID = CInt(Insert(cnn, Trim(strDescription), True, ""))

      Return ID
    End Function

    ''' <summary>
    ''' Looks the description up on a private connection and never inserts, so -1 is returned when
    ''' nothing matches.
    ''' </summary>
    Friend Shared Function GetID(ByVal g_strPCSConnectionString As String, ByVal strDescription As String) As Integer

      Dim ID As Integer = -1

      Dim strSQL As String
      strSQL = "SELECT fldPalletLocationID FROM PalletLocation WHERE (fldPalletLocationDescription LIKE @fldPalletLocationDescription)"
      Using cnn As New SqlConnection(g_strPCSConnectionString)
        Dim cmd As SqlCommand = SqlCommandFactory.Create(strSQL, cnn, Nothing)
        cnn.Open()
        ' No '%' is added here, so LIKE matches the whole trimmed description unless the caller's
        ' text itself contains wildcards.
        cmd.Parameters.AddWithValue("@fldPalletLocationDescription", Trim(strDescription))
        Using rdr As SqlDataReader = cmd.ExecuteReader
          While rdr.Read
            ID = CInt(rdr(0))
          End While
          rdr.Close()
        End Using
        cnn.Close()
      End Using
      Return ID
    End Function

    ''' <summary>
    ''' Finds a location by exact description within a site pattern, and inserts one when it is
    ''' missing. A site of "%" matches any site that is not NULL.
    ''' </summary>
    Friend Shared Function GetID(ByVal SqlConnection As SqlConnection, ByVal strDescription As String, ByVal strSite As String) As Integer
      Dim ID As Integer = -1
      Dim strSQL As String
      strSQL = "SELECT fldPalletLocationID FROM PalletLocation" _
              & " WHERE (fldPalletLocationDescription = @fldPalletLocationDescription)" _
              & " AND (fldPalletLocationSite LIKE @fldPalletLocationSite)"
      Using cmd As New SqlCommand(strSQL, SqlConnection)
        With cmd
          .Parameters.AddWithValue("@fldPalletLocationDescription", Trim(strDescription))
          .Parameters.AddWithValue("@fldPalletLocationSite", strSite)
        End With
        Using rdr As SqlDataReader = cmd.ExecuteReader
          While rdr.Read
            ID = CInt(rdr(0))
          End While
          rdr.Close()
        End Using
      End Using
      ' On a miss the row is inserted first, because Update needs the new ID to set the site.
      If ID = -1 Then
        ID = CInt(Insert(SqlConnection, Trim(strDescription), True, ""))
        ' With Option Compare Text this comparison ignores case. For "%" the site update is
        ' skipped, so the new row keeps whatever site value Insert left it with.
        If strSite <> "%" Then
          Update(SqlConnection, ID, New SqlParameter("@fldPalletLocationSite", strSite))
        End If
      End If
      Return ID
    End Function

    ''' <summary>
    ''' Matches only active rows with exactly this description, and inserts a new row only when
    ''' blnForceInsert is True. Otherwise -1 is returned when nothing is found.
    ''' </summary>
    Friend Shared Function GetID(ByVal scConnection As SqlClient.SqlConnection, ByVal strPalletLocation As String, _
                              Optional ByVal blnForceInsert As Boolean = False) As Integer
      Dim intId As Integer = -1

      ' Inactive rows are excluded, so an inactive location with the same description is not
      ' reused. With blnForceInsert set, a new row is created beside it.
      Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create( _
          "SELECT fldPalletLocationID FROM PalletLocation" & _
          " WHERE (fldPalletLocationDescription = @fldPalletLocationDescription) AND fldPalletLocationActive=1", scConnection, Nothing)
        cmd.Parameters.AddWithValue("@fldPalletLocationDescription", strPalletLocation)
        Using SqlDataReader As SqlClient.SqlDataReader = cmd.ExecuteReader()
          While SqlDataReader.Read
            intId = CInt(SqlDataReader(0))
          End While
          SqlDataReader.Close()
        End Using
        ' And evaluates both sides, which is harmless here because neither side has side effects.
        ' The three-argument Insert call is converted to Integer by the implicit conversion.
        If intId = -1 And blnForceInsert Then
          intId = Insert(scConnection, strPalletLocation, True)
        End If
      End Using
      Return intId
    End Function

  End Class

End Namespace
