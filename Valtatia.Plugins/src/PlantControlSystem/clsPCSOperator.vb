Imports System.Data.SqlClient

Namespace PlantControlSystem
    ''' <summary>
    ''' Data access for table Operator. Every method is Shared. Reads and inserts use the
    ''' SqlConnection the caller passes in, except GetName, which opens its own connection from a
    ''' connection string.
    ''' </summary>
    Public Class clsPCSOperator
#Region "Order of data access methods"
        ''' <summary>
        ''' Only these names may appear in an ORDER BY list passed to ValidateOrderBy. They are the
        ''' columns every SELECT in this class returns, so a column added to those SELECTs cannot be
        ''' sorted on until it is added here as well.
        ''' </summary>
        Private Shared ReadOnly astrOrderByColumns() As String = {"fldOperatorCode", "fldOperatorName", "fldOperatorPassword", "fldOperatorMaster", "fldOperatorActive", "fldOperatorDomainUser", "fldOperatorMSAGraderCode", "OperatorPreviledge"}

        ''' <summary>
        ''' Check that an ORDER BY list names only columns of table "Operator", each optionally followed by ASC or DESC.
        ''' </summary>
        Private Shared Function ValidateOrderBy(ByVal strOrderBy As String) As String
            ' Nothing is handed back unchanged without any check. Every other value, including an
            ' empty string, goes through the loop below.
            If strOrderBy Is Nothing Then Return strOrderBy

            ' The list is split on commas only, so each comma starts a new sort item that is
            ' checked on its own.
            For Each strPart As String In strOrderBy.Split(","c)
                ' Each item must be one or two words, split on spaces or tabs. An empty string, a
                ' trailing comma ("fldOperatorName,") or a doubled comma gives an item with no
                ' words and throws. A third word, such as a COLLATE clause, also throws.
                Dim astrWords() As String = strPart.Trim().Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If astrWords.Length < 1 OrElse astrWords.Length > 2 Then
                    Throw New ApplicationException("Invalid sort expression: " & strPart)
                End If
                Dim strColumn As String = astrWords(0)
                ' Square brackets are stripped before the lookup, so "[fldOperatorName]" and
                ' "fldOperatorName" are both accepted. "[]" has length 2 and is left as it is, so
                ' it fails the lookup. A bracket on one side only is not stripped either.
                If strColumn.StartsWith("[") AndAlso strColumn.EndsWith("]") AndAlso strColumn.Length > 2 Then
                    strColumn = strColumn.Substring(1, strColumn.Length - 2)
                End If
                Dim blnKnown As Boolean = False
                For Each strKnown As String In astrOrderByColumns
                    ' Column names match without regard to case, so "FLDOPERATORCODE" is accepted.
                    If String.Equals(strKnown, strColumn, StringComparison.OrdinalIgnoreCase) Then
                        blnKnown = True
                        Exit For
                    End If
                Next
                If Not blnKnown Then
                    Throw New ApplicationException("Invalid sort column: " & astrWords(0))
                End If
                ' The direction word, if given, must be ASC or DESC in any case. With a single
                ' word the server's default ascending order applies.
                If astrWords.Length = 2 AndAlso Not String.Equals(astrWords(1), "ASC", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(astrWords(1), "DESC", StringComparison.OrdinalIgnoreCase) Then
                    Throw New ApplicationException("Invalid sort direction: " & astrWords(1))
                End If
            Next

            ' The input is returned as given, not rebuilt, so brackets, spacing and case reach the
            ' SQL exactly as the caller wrote them. Example: "fldOperatorName desc,
            ' [fldOperatorCode]" passes both item checks and is appended unchanged.
            Return strOrderBy
        End Function

        ''' <summary>
        ''' Looks up one operator's name by code and returns it as a String.
        ''' </summary>
        Friend Shared Function GetName(ByVal strConnectionString As String, ByVal strCode As String) As String
            Dim strValue As String
            Dim strCmd As String = "SELECT fldOperatorName FROM Operator WHERE (fldOperatorCode = @fldOperatorCode)"

            ' This method owns its connection: it opens it here and the Using block closes it,
            ' even when the query throws. Errors are not wrapped in ApplicationException as they
            ' are in the other methods.
            Using scConn As New SqlConnection(strConnectionString)
                scConn.Open()
                Using scCmd As SqlCommand = SqlCommandFactory.Create(strCmd, scConn, Nothing)
                    ' strCode goes to the server as text, while the other lookups by code send a
                    ' SmallInt.
                    scCmd.Parameters.AddWithValue("@fldOperatorCode", strCode)
                    Using rdr As SqlDataReader = scCmd.ExecuteReader()
                        ' If several rows match, the last non-NULL name read wins. A NULL name
                        ' leaves any earlier value in place.
                        Do While rdr.Read()
                            If rdr(0) IsNot DBNull.Value Then
                                strValue = CStr(rdr(0))
                            End If
                        Loop
                        rdr.Close()
                    End Using
                End Using
                scConn.Close()
            End Using

            ' Nothing is returned when no row matches or when the only matching names are NULL.
            Return strValue
        End Function

        '
        ' ----- Insert -----
        '

        ''' <summary>
        ''' Insert a record into the Operator table.
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="Insert(SqlConnection, short, string, string, bool, bool, string, string, Nullable(Of Guid))"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="shtfldOperatorCode">fldOperatorCode</param>
        ''' <param name="strfldOperatorName">fldOperatorName</param>
        ''' <param name="strfldOperatorPassword">fldOperatorPassword</param>
        ''' <param name="blnfldOperatorMaster">fldOperatorMaster</param>
        ''' <param name="blnfldOperatorActive">fldOperatorActive</param>
        ''' <param name="strfldOperatorDomainUser">fldOperatorDomainUser</param>
        ''' <param name="strfldOperatorMSAGraderCode">fldOperatorMSAGraderCode</param>
        ''' <param name="guidOperatorPreviledge">OperatorPreviledge</param>
        ''' <remarks>
        ''' Insert into table "Operator"
        ''' </remarks>
        Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal shtfldOperatorCode As Short, ByVal strfldOperatorName As String, ByVal strfldOperatorPassword As String, ByVal blnfldOperatorMaster As Boolean, ByVal blnfldOperatorActive As Boolean, ByVal strfldOperatorDomainUser As String, ByVal strfldOperatorMSAGraderCode As String, ByVal guidOperatorPreviledge As Guid?)
            ' The caller owns the connection. This method neither opens nor closes it.
            Try
                Using scCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Operator] ([fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge]) VALUES (@fldOperatorCode, @fldOperatorName, @fldOperatorPassword, @fldOperatorMaster, @fldOperatorActive, @fldOperatorDomainUser, @fldOperatorMSAGraderCode, @OperatorPreviledge)", scConnection, Nothing)
                    ' The operator code is supplied by the caller and inserted as given. Whether a
                    ' duplicate code is rejected depends on the table's own keys; such a failure
                    ' arrives as the ApplicationException below.
                    scCmd.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt).Value = shtfldOperatorCode
                    scCmd.Parameters.Add("@fldOperatorName", SqlDbType.NVarChar).Value = strfldOperatorName
                    ' A parameter whose Value is Nothing is not sent to the server at all, and the
                    ' INSERT then fails for a missing parameter. Optional strings are therefore
                    ' mapped to DBNull so that NULL is stored.
                    If strfldOperatorPassword Is Nothing Then
                        scCmd.Parameters.Add("@fldOperatorPassword", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCmd.Parameters.Add("@fldOperatorPassword", SqlDbType.NVarChar).Value = strfldOperatorPassword
                    End If
                    scCmd.Parameters.Add("@fldOperatorMaster", SqlDbType.Bit).Value = blnfldOperatorMaster
                    scCmd.Parameters.Add("@fldOperatorActive", SqlDbType.Bit).Value = blnfldOperatorActive
                    If strfldOperatorDomainUser Is Nothing Then
                        scCmd.Parameters.Add("@fldOperatorDomainUser", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCmd.Parameters.Add("@fldOperatorDomainUser", SqlDbType.NVarChar).Value = strfldOperatorDomainUser
                    End If
                    If strfldOperatorMSAGraderCode Is Nothing Then
                        scCmd.Parameters.Add("@fldOperatorMSAGraderCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        scCmd.Parameters.Add("@fldOperatorMSAGraderCode", SqlDbType.NVarChar).Value = strfldOperatorMSAGraderCode
                    End If
                    ' An empty Guid? is stored as NULL. Otherwise its Guid is sent as a
                    ' uniqueidentifier.
                    If Not (guidOperatorPreviledge.HasValue) Then
                        scCmd.Parameters.Add("@OperatorPreviledge", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                    Else
                        scCmd.Parameters.Add("@OperatorPreviledge", SqlDbType.UniqueIdentifier).Value = guidOperatorPreviledge
                    End If

                    ' ExecuteNonQuery does not open the connection itself, unlike Fill in the read
                    ' methods. The caller must pass a SqlConnection that is already open.
                    scCmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' Every failure, including one raised while the parameters are built, is rethrown
                ' as an ApplicationException. Its message starts with the method name and its
                ' InnerException holds the original exception.
                Throw New ApplicationException("clsPCSOperator.Insert: Error inserting record to table ""Operator"": " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Copies one DataRow into table Operator. The row must have all eight columns under
        ''' exactly these names. A missing column makes the DataRow indexer throw, and that error is
        ''' wrapped like any other failure.
        ''' </summary>
        Friend Shared Sub InsertManualKeys(ByVal scConnection As SqlConnection, ByVal drRow As DataRow)
            Try
                Using scCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Operator] ([fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge]) VALUES (@fldOperatorCode, @fldOperatorName, @fldOperatorPassword, @fldOperatorMaster, @fldOperatorActive, @fldOperatorDomainUser, @fldOperatorMSAGraderCode, @OperatorPreviledge)", scConnection, Nothing)
                    scCmd.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt).Value = drRow("fldOperatorCode")
                    scCmd.Parameters.Add("@fldOperatorName", SqlDbType.NVarChar).Value = drRow("fldOperatorName")
                    ' Row values pass straight through. A DBNull in the row is stored as NULL, so
                    ' the Nothing checks that Insert needs for its string arguments are not used
                    ' here.
                    scCmd.Parameters.Add("@fldOperatorPassword", SqlDbType.NVarChar).Value = drRow("fldOperatorPassword")
                    scCmd.Parameters.Add("@fldOperatorMaster", SqlDbType.Bit).Value = drRow("fldOperatorMaster")
                    scCmd.Parameters.Add("@fldOperatorActive", SqlDbType.Bit).Value = drRow("fldOperatorActive")
                    scCmd.Parameters.Add("@fldOperatorDomainUser", SqlDbType.NVarChar).Value = drRow("fldOperatorDomainUser")
                    scCmd.Parameters.Add("@fldOperatorMSAGraderCode", SqlDbType.NVarChar).Value = drRow("fldOperatorMSAGraderCode")
                    scCmd.Parameters.Add("@OperatorPreviledge", SqlDbType.UniqueIdentifier).Value = drRow("OperatorPreviledge")

                    scCmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.Insert: Error inserting record to table ""Operator"": " & ex.Message, ex)
            End Try
        End Sub

        '
        ' ----- GetDataRow -----
        '

        ''' <summary>
        ''' Return the first DataRow found in table "Operator".
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataRow(SqlConnection)"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <returns>DataRow</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection) As DataRow
            Dim drReturn As DataRow = Nothing

            Try
                ' There is no WHERE clause and no ORDER BY. The whole table is read into dt even
                ' though only one row is kept.
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]", scConnection, Nothing)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        Using dt As New DataTable
                            ' Fill opens the connection if it is closed and closes it again
                            ' afterwards, so the read methods accept either an open or a closed
                            ' connection. A connection that was already open is left open.
                            daAdp.Fill(dt)

                            ' "First" means whichever row the server happens to return first,
                            ' because this query fixes no order. Nothing is returned when the
                            ' table is empty.
                            If dt.Rows.Count > 0 Then drReturn = dt.Rows(0)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataRow: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try

            Return drReturn
        End Function

        ''' <summary>
        ''' Return the first DataRow found in table "Operator".
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataRow(SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. Example: GetDataRow(SqlParameter(&quot;@MyField&quot;, MyValue), SqlParameter(&quot;@MyField2&quot;, MyValue2))</param>
        ''' <returns>DataRow</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataRow
            Dim drReturn As DataRow = Nothing

            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    ' Each parameter name must be "@" followed by a column name of table Operator,
                    ' because the name without "@" becomes the column in the WHERE clause. A name
                    ' without "@" throws before any SQL is sent.
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    ' Trim removes every "@" at either end of the name. Example:
                    ' "@fldOperatorActive" gives "[fldOperatorActive] = @fldOperatorActive". The
                    ' name is written into the SQL text; only the value travels as a parameter.
                    aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                Next
                ' With no parameters there is no WHERE clause and every row is read. With several
                ' parameters, all conditions must hold (AND).
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray(), " AND ")
                End If

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    ' AddRange attaches the caller's own parameter objects to this command. A
                    ' SqlParameter can belong to only one parameter collection, so pass new
                    ' parameter objects on each call rather than ones already added to another
                    ' command.
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        Using dt As New DataTable
                            daAdp.Fill(dt)

                            ' Only the first matching row is kept, and no ORDER BY decides which
                            ' one that is. Nothing means no row matched.
                            If dt.Rows.Count > 0 Then drReturn = dt.Rows(0)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataRow: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try

            Return drReturn
        End Function

        ''' <summary>
        ''' Return the first DataRow found in table "Operator".
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataRowLike(SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. This method treats all params as search expressions. Example: GetDataRowLike(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataRow</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataRowLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataRow
            Dim drReturn As DataRow = Nothing

            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    ' Only a String value switches the condition to LIKE, so the caller supplies
                    ' any "%" or "_" wildcards inside the value. A string without wildcards
                    ' matches like equality. Values of any other type, including DBNull and
                    ' Nothing, use "=".
                    If TypeOf Parameter.Value Is String Then
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & Parameter.ParameterName)
                    Else
                        ' A DBNull value compared with "=" matches no row under the usual
                        ' ANSI_NULLS ON setting.
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                    End If
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray, " AND ")
                End If

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        Using dt As New DataTable
                            daAdp.Fill(dt)

                            If dt.Rows.Count > 0 Then drReturn = dt.Rows(0)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataRow: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try

            Return drReturn
        End Function

        ''' <summary>
        ''' Return the first DataRow found in table "Operator".
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataRow(SqlConnection, Short)"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <returns>DataRow</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataRow(ByVal scConnection As SqlConnection, ByVal shtfldOperatorCode As Short) As DataRow
            Dim drReturn As DataRow = Nothing

            Try
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator] WHERE [fldOperatorCode] = @fldOperatorCode", scConnection, Nothing)
                    ' AddWithValue infers SmallInt from the Short argument, the same type Insert
                    ' uses for this column.
                    scSelectCommand.Parameters.AddWithValue("@fldOperatorCode", shtfldOperatorCode)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        Using dt As New DataTable
                            daAdp.Fill(dt)

                            ' Nothing means no operator has this code.
                            If dt.Rows.Count > 0 Then drReturn = dt.Rows(0)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataRow: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try

            Return drReturn
        End Function

        '
        ' ----- GetDataTable -----
        '

        ''' <summary>
        ''' Return all rows from table "Operator".
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataTable(SqlConnection)"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <returns>DataTable</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection) As DataTable
            ' dtResults is assigned only inside the Try. Any failure is rethrown, so this function
            ' never returns a table that was not filled.
            Dim dtResults As DataTable
            Try
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]", scConnection, Nothing)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dtResults = New DataTable
                        daAdp.Fill(dtResults)
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataTable: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dtResults
        End Function

        ''' <summary>
        ''' Return all rows from table "Operator". Results will be ordered as specified by strOrderBy.
        ''' </summary>
        ''' <param name="strOrderBy">Comma delimited list of fields to sort by, appended with ASC for ascending or DESC for descending.</param>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataTableSort(String, SqlConnection)"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <returns>DataTable</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As DataTable
            Dim dtResults As DataTable
            Try
                ' ValidateOrderBy runs while the command text is built, inside the Try. A rejected
                ' sort list therefore surfaces as the ApplicationException below, with the
                ' validation error as its inner exception.
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator] ORDER BY " & ValidateOrderBy(strOrderBy), scConnection, Nothing)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dtResults = New DataTable
                        daAdp.Fill(dtResults)
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataTable: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dtResults
        End Function

        ''' <summary>
        ''' Return all rows from table "Operator".
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataTable(SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. Example: GetDataTable(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataTable</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataTable
            Dim dtResults As DataTable
            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    ' Same filter rule as GetDataRow: each name minus "@" must be a column of
                    ' Operator, and all conditions are joined with AND.
                    aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray(), " AND ")
                End If

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dtResults = New DataTable
                        daAdp.Fill(dtResults)
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataTable: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dtResults
        End Function

        ''' <summary>
        ''' Return selected rows from table "Operator". Results will be ordered as specified by strOrderBy.
        ''' </summary>
        ''' <param name="strOrderBy">Comma delimited list of fields to sort by, appended with ASC for ascending or DESC for descending.</param>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataTableSort(String, SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. Example: GetDataTable(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataTable</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataTable
            Dim dtResults As DataTable
            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray(), " AND ")
                End If

                ' ORDER BY must come after the WHERE clause in the text, so it is appended only
                ' once the filters have been joined.
                strSql &= " ORDER BY " & ValidateOrderBy(strOrderBy)

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dtResults = New DataTable
                        daAdp.Fill(dtResults)
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataTable: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dtResults
        End Function

        ''' <summary>
        ''' Return selected rows from table "Operator".
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataTableLike(SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. This method treats all params as search expressions. Example: GetDataTableLike(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataTable</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataTableLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataTable
            Dim dtResults As DataTable
            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    ' Same LIKE rule as GetDataRowLike: only String values use LIKE, with
                    ' wildcards supplied by the caller in the value.
                    If TypeOf Parameter.Value Is String Then
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & Parameter.ParameterName)
                    Else
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                    End If
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray, " AND ")
                End If

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dtResults = New DataTable
                        daAdp.Fill(dtResults)
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataTable: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dtResults
        End Function

        ''' <summary>
        ''' Return selected rows from table "Operator". Results will be ordered as specified by strOrderBy.
        ''' </summary>
        ''' <param name="strOrderBy">Comma delimited list of fields to sort by, appended with ASC for ascending or DESC for descending.</param>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataTableLikeSort(String, SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. This method treats all params as search expressions. Example: GetDataTableLike(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataTable</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataTableLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataTable
            Dim dtResults As DataTable
            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    If TypeOf Parameter.Value Is String Then
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & Parameter.ParameterName)
                    Else
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                    End If
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray, " AND ")
                End If

                ' The sort list is checked before the command is created, so an invalid list
                ' throws before anything is sent to the server.
                strSql &= " ORDER BY " & ValidateOrderBy(strOrderBy)

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dtResults = New DataTable
                        daAdp.Fill(dtResults)
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataTable: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dtResults
        End Function

        ''' <summary>
        ''' Returns all rows whose fldOperatorCode equals the given code, in no fixed order, as a
        ''' DataTable.
        ''' </summary>
        Friend Shared Function GetDataTable(ByVal scConnection As SqlConnection, ByVal shtfldOperatorCode As Short) As DataTable
            Dim dtResults As DataTable
            Try
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator] WHERE [fldOperatorCode] = @fldOperatorCode", scConnection, Nothing)
                    scSelectCommand.Parameters.AddWithValue("@fldOperatorCode", shtfldOperatorCode)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dtResults = New DataTable
                        daAdp.Fill(dtResults)
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataTable: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dtResults
        End Function

        ''' <summary>
        ''' Return all rows from table "Operator". Results will be ordered as specified by strOrderBy.
        ''' </summary>
        ''' <param name="strOrderBy">Comma delimited list of fields to sort by, appended with ASC for ascending or DESC for descending.</param>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataTableSort(String, SqlConnection, Short)"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="shtfldOperatorCode">fldOperatorCode</param>
        ''' <returns>DataTable</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataTableSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal shtfldOperatorCode As Short) As DataTable
            Dim dtResults As DataTable
            Try
                ' The sort is checked and appended after the code filter. It orders only the rows
                ' that carry this code.
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator] WHERE [fldOperatorCode] = @fldOperatorCode ORDER BY " & ValidateOrderBy(strOrderBy), scConnection, Nothing)
                    scSelectCommand.Parameters.AddWithValue("@fldOperatorCode", shtfldOperatorCode)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dtResults = New DataTable
                        daAdp.Fill(dtResults)
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataTable: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dtResults
        End Function

        '
        ' ----- GetDataSet -----
        '

        ''' <summary>
        ''' Return a DataSet of rows from table "Operator" matching specified params.
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataSet(SqlConnection)"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet
            Dim dsResults As DataSet
            Try
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]", scConnection, Nothing)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        ' The table inside the DataSet is named "Operator", so callers read it as
                        ' Tables("Operator"). A query that matches no row still leaves that table
                        ' present, with no rows.
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataSet: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

        ''' <summary>
        ''' Return a DataSet of rows from table "Operator" matching specified params. Results will be ordered as specified by strOrderBy.
        ''' </summary>
        ''' <param name="strOrderBy">Comma delimited list of fields to sort by, appended with ASC for ascending or DESC for descending.</param>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataSetSort(String, SqlConnection)"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection) As DataSet
            Dim dsResults As DataSet
            Try
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator] ORDER BY " & ValidateOrderBy(strOrderBy), scConnection, Nothing)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataSet: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

        ''' <summary>
        ''' Return a DataSet of rows from table "Operator" matching specified params.
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataSet(SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. Example: GetDataSet(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataSet
            Dim dsResults As DataSet
            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray(), " AND ")
                End If

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        ' The filter is built exactly as in GetDataTable with parameters, and the
                        ' result is placed in a table named "Operator".
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataSet: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

        ''' <summary>
        ''' Return a DataSet of rows from table "Operator" matching specified params. Results will be ordered as specified by strOrderBy.
        ''' </summary>
        ''' <param name="strOrderBy">Comma delimited list of fields to sort by, appended with ASC for ascending or DESC for descending.</param>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataSetSort(String, SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. Example: GetDataSet(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataSet
            Dim dsResults As DataSet
            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray(), " AND ")
                End If

                ' Validation happens before the command is created, so a rejected sort list sends
                ' nothing to the server.
                strSql &= " ORDER BY " & ValidateOrderBy(strOrderBy)

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataSet: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

        ''' <summary>
        ''' Return a DataSet of rows from table "Operator" matching specified params.
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataSetLike(SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. This method treats all params as search expressions. Example: GetDataSetLike(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataSetLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataSet
            Dim dsResults As DataSet
            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    ' Same LIKE rule as the other Like methods: a String value uses LIKE, anything
                    ' else uses "=".
                    If TypeOf Parameter.Value Is String Then
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & Parameter.ParameterName)
                    Else
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                    End If
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray, " AND ")
                End If

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataSet: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

        ''' <summary>
        ''' Return a DataSet of rows from table "Operator" matching specified params. Results will be ordered as specified by strOrderBy.
        ''' </summary>
        ''' <param name="strOrderBy">Comma delimited list of fields to sort by, appended with ASC for ascending or DESC for descending.</param>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataSetLikeSort(String, SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. This method treats all params as search expressions. Example: GetDataSetLike(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataSetLikeSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataSet
            Dim dsResults As DataSet
            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    If TypeOf Parameter.Value Is String Then
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & Parameter.ParameterName)
                    Else
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                    End If
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray, " AND ")
                End If

                strSql &= " ORDER BY " & ValidateOrderBy(strOrderBy)

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataSet: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

        ''' <summary>
        ''' Return a DataSet of rows from table "Operator" matching specified params.
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataSet(SqlConnection, Short)"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="shtfldOperatorCode">fldOperatorCode</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ByVal shtfldOperatorCode As Short) As DataSet
            Dim dsResults As DataSet
            Try
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator] WHERE [fldOperatorCode] = @fldOperatorCode", scConnection, Nothing)
                    ' The Short argument is sent as SmallInt, as in GetDataRow by code.
                    scSelectCommand.Parameters.AddWithValue("@fldOperatorCode", shtfldOperatorCode)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataSet: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

        ''' <summary>
        ''' Return a DataSet of rows from table "Operator" matching specified params. Results will be ordered as specified by strOrderBy.
        ''' </summary>
        ''' <param name="strOrderBy">Comma delimited list of fields to sort by, appended with ASC for ascending or DESC for descending.</param>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetDataSetSort(String, SqlConnection, Short)"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="shtfldOperatorCode">fldOperatorCode</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetDataSetSort(ByVal strOrderBy As String, ByVal scConnection As SqlConnection, ByVal shtfldOperatorCode As Short) As DataSet
            Dim dsResults As DataSet
            Try
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator] WHERE [fldOperatorCode] = @fldOperatorCode ORDER BY " & ValidateOrderBy(strOrderBy), scConnection, Nothing)
                    scSelectCommand.Parameters.AddWithValue("@fldOperatorCode", shtfldOperatorCode)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetDataSet: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

        '
        ' ----- GetRecord -----
        '

        ''' <summary>
        ''' Return a DataSet containing the row from table "Operator" matching specified params.
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetRecord(SqlConnection, Short)"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="shtfldOperatorCode">fldOperatorCode</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal shtfldOperatorCode As Short) As DataSet
            ' Runs the same query as GetDataSet(SqlConnection, Short). The DataSet holds the rows
            ' whose fldOperatorCode matches, or an empty "Operator" table when none do.
            Dim dsResults As DataSet
            Try
                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator] WHERE [fldOperatorCode] = @fldOperatorCode", scConnection, Nothing)
                    scSelectCommand.Parameters.AddWithValue("@fldOperatorCode", shtfldOperatorCode)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetRecord: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

        ''' <summary>
        ''' Return a DataSet containing the row from table "Operator" matching specified params.
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetRecord(SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. Example: GetRecord(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetRecord(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataSet
            Dim dsResults As DataSet
            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    ' Same filter rule as the other parameter methods. With no parameters every
                    ' row of the table is returned, not just one record.
                    aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray(), " AND ")
                End If

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetRecord: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

        ''' <summary>
        ''' Return a DataSet containing the row from table "Operator" matching specified params.
        ''' </summary>
        ''' <param name="scConnection">Connection to use. If you call <see cref="GetRecordLike(SqlConnection, SqlParameter())"/> in a loop, create the SqlConnection outside the loop for performance.</param>
        ''' <param name="aspParams">List of parameters to limit the query results. This method treats all params as search expressions. Example: GetRecordLike(SqlParameter("@MyField", MyValue), SqlParameter("@MyField2", MyValue2))</param>
        ''' <returns>DataSet</returns>
        ''' <remarks>Select from table "Operator"</remarks>
        Friend Shared Function GetRecordLike(ByVal scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataSet
            Dim dsResults As DataSet
            Try
                ' Begin building SQL string
                Dim strSql As String
                strSql = "SELECT [fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive], [fldOperatorDomainUser], [fldOperatorMSAGraderCode], [OperatorPreviledge] FROM [Operator]"

                Dim aList As New List(Of String)
                Dim Parameter As SqlParameter
                For Each Parameter In aspParams
                    If Not Parameter.ParameterName.StartsWith("@") Then
                        ' Throw an informative exception
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & Parameter.ParameterName)
                    End If
                    ' A String value gives a LIKE condition with caller-supplied wildcards. Every
                    ' other value is compared with "=".
                    If TypeOf Parameter.Value Is String Then
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] LIKE " & Parameter.ParameterName)
                    Else
                        aList.Add("[" & Parameter.ParameterName.Trim(New Char() {"@"c}) & "] = " & Parameter.ParameterName)
                    End If
                Next
                If aList.Count > 0 Then
                    strSql &= " WHERE " & Join(aList.ToArray(), " AND ")
                End If

                Using scSelectCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                    scSelectCommand.Parameters.AddRange(aspParams)
                    Using daAdp As New SqlDataAdapter(scSelectCommand)
                        dsResults = New DataSet
                        daAdp.Fill(dsResults, "Operator")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSOperator.GetRecord: Error retrieving data from table ""Operator"": " & ex.Message, ex)
            End Try
            Return dsResults
        End Function

#End Region

    End Class

End Namespace
