' Writes rows to the PalletLocation table, either adding new rows or overwriting an existing row
' matched by fldPalletLocationID. Each operation comes in up to three connection modes. With a
' connection string, the method opens and closes its own connection. With an open connection, the
' caller owns it and it stays open. With an open connection and a transaction, the transaction
' goes to every command so all statements run inside it. Inserts that leave out the ID read the
' database-assigned value back with SELECT @@Identity on the same connection, and either return it
' or store it in the row. Every method rethrows ThreadAbortException unchanged and wraps any other
' error in an ApplicationException that keeps the original as the inner exception.
Imports System.Data.SqlClient

Namespace PlantControlSystem
    Partial Friend NotInheritable Class clsPCSPalletLocation
        'Inserts a record into the "PalletLocation" table. (Using a new connection)
        Friend Shared Function Insert(ByVal g_strPCSConnectionString As String, ByVal strfldPalletLocationDescription As String, ByVal blnfldPalletLocationActive As Boolean, ByVal strfldPalletLocationLabel As String) As Long

            ' Returns the new fldPalletLocationID assigned by the database. The caller therefore
            ' supplies only the three data columns.
            Try
                Dim strSQL As String

                ' The ID column is left out of the column list so the table generates it. The
                ' generated value is read back further down.
                strSQL = "INSERT INTO [PalletLocation] " & _
                         "([fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                         "VALUES (@fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)"


                ' The connection is created from the string and owned by this method. The Using
                ' block disposes it even when the insert or the identity read throws, so no
                ' connection leaks on the error path.
                Using cnTrakIT As New SqlConnection(g_strPCSConnectionString)

                    cnTrakIT.Open()

                    ' Nothing is passed as the transaction argument, so both statements run
                    ' outside any caller transaction on this private connection.
                    Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create(strSQL, cnTrakIT, Nothing)
                        cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strfldPalletLocationDescription
                        cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnfldPalletLocationActive
                        ' Only the label gets a Nothing-to-DBNull conversion, so a missing label
                        ' is stored as NULL. For example, Insert(cs, "Bay 3", True, Nothing)
                        ' writes NULL to fldPalletLocationLabel. The description is passed to
                        ' SqlClient exactly as given.
                        If strfldPalletLocationLabel Is Nothing Then
                            cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = DBNull.Value
                        Else
                            cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strfldPalletLocationLabel
                        End If


                        ' The row count returned by ExecuteNonQuery is not checked. Any failure
                        ' reaches the caller only as an exception.
                        cmdTrakIT.ExecuteNonQuery()
                    End Using

                    'Return the autoincremented value

                    Using cmdTemp As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", cnTrakIT, Nothing)
                        ' @@Identity is tracked per session, so this query must run on the same
                        ' open connection as the insert; a fresh connection would not see the
                        ' value. SQL Server returns it as a numeric value, so ExecuteScalar yields
                        ' a Decimal and CType narrows it, e.g. 42D becomes 42L. If no identity was
                        ' generated the result is DBNull and the cast throws, which the Catch
                        ' below wraps.
                        Insert = CType(cmdTemp.ExecuteScalar(), Long)
                    End Using
                    ' Closing here is followed by disposal at End Using. The error path relies on
                    ' disposal alone.
                    cnTrakIT.Close()
                End Using

            Catch ex As System.Threading.ThreadAbortException
                ' ThreadAbortException is rethrown unchanged so an aborting thread is not reported
                ' as a data error. This catch must stay ahead of the general Exception catch, or
                ' the wrapping below would swallow it.
                Throw
            Catch ex As Exception
                ' The message gets a fixed method prefix and the original text, and the original
                ' exception is kept as InnerException. Callers can therefore tell SqlException
                ' causes apart.
                Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        'Inserts a record into the "PalletLocation" table. (Using a new connection)
        Friend Shared Sub Insert(ByVal g_strPCSConnectionString As String, ByVal lngfldPalletLocationID As Long, ByVal strfldPalletLocationDescription As String, ByVal blnfldPalletLocationActive As Boolean, ByVal strfldPalletLocationLabel As String)

            ' Writes a caller-chosen ID together with the data columns and returns nothing, since
            ' the key is already known to the caller.
            Try
                Dim strSQL As String

                ' The ID is part of the column list here, so whether the insert succeeds depends
                ' on how the table treats explicit values for that column.
                strSQL = "INSERT INTO [PalletLocation] " & _
                         "([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                         "VALUES (@fldPalletLocationID, @fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)"


                Using cnTrakIT As New SqlConnection(g_strPCSConnectionString)

                    cnTrakIT.Open()

                    Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create(strSQL, cnTrakIT, Nothing)
                        ' The Long key is sent as BigInt, matching the type used for the same
                        ' column by the Update methods.
                        cmdTrakIT.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngfldPalletLocationID
                        cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strfldPalletLocationDescription
                        cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnfldPalletLocationActive
                        If strfldPalletLocationLabel Is Nothing Then
                            cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = DBNull.Value
                        Else
                            cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strfldPalletLocationLabel
                        End If


                        cmdTrakIT.ExecuteNonQuery()
                    End Using


                    ' There is no identity read-back in this variant, so the connection is closed
                    ' right after the single statement.
                    cnTrakIT.Close()
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        'Inserts a record into the "PalletLocation" table. (Using a new connection and a record from a DataRow)
        Friend Shared Sub InsertAutoKeys(ByVal g_strPCSConnectionString As String, ByVal drRow As clsDrPalletLocation)

            ' Row-based counterpart of the auto-key Insert. It returns nothing and instead writes
            ' the generated key into drRow. The caller's row object is therefore modified as a
            ' side effect.
            Try
                Dim strSQL As String

                strSQL = "INSERT INTO [PalletLocation] " & _
                         "([fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                         "VALUES (@fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)"


                Using cnTrakIT As New SqlConnection(g_strPCSConnectionString)

                    cnTrakIT.Open()

                    Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create(strSQL, cnTrakIT, Nothing)
                        ' Values are read from the row by column name and passed as they are.
                        ' Unlike the scalar overloads, no Nothing check is made, so whatever the
                        ' row holds for each column goes straight into the parameters.
                        cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = drRow("fldPalletLocationDescription")
                        cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = drRow("fldPalletLocationActive")
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = drRow("fldPalletLocationLabel")


                        cmdTrakIT.ExecuteNonQuery()
                    End Using

                    'Return the autoincremented value

                    Using cmdTemp As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", cnTrakIT, Nothing)
                        ' The identity value is stored in the row as the raw ExecuteScalar object,
                        ' with no cast to Long. The row receives whatever type the query returns.
                        drRow("fldPalletLocationID") = cmdTemp.ExecuteScalar()
                    End Using
                    cnTrakIT.Close()
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.InsertAutoKeys: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        'Inserts a record into the "PalletLocation" table. (Using a new connection and a record from a DataRow)
        Friend Shared Sub InsertManualKeys(ByVal g_strPCSConnectionString As String, ByVal drRow As clsDrPalletLocation)

            ' Row-based counterpart of the explicit-ID Insert. The key is taken from the row's own
            ' fldPalletLocationID column, so the row must already hold the key before this call.
            Try
                Dim strSQL As String

                strSQL = "INSERT INTO [PalletLocation] " & _
                         "([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                         "VALUES (@fldPalletLocationID, @fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)"


                Using cnTrakIT As New SqlConnection(g_strPCSConnectionString)

                    cnTrakIT.Open()

                    Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create(strSQL, cnTrakIT, Nothing)
                        ' The row value is assigned to a BigInt parameter without conversion, so
                        ' SqlClient converts it when the command runs. A value it cannot convert
                        ' fails at ExecuteNonQuery and is wrapped by the Catch.
                        cmdTrakIT.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = drRow("fldPalletLocationID")
                        cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = drRow("fldPalletLocationDescription")
                        cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = drRow("fldPalletLocationActive")
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = drRow("fldPalletLocationLabel")


                        cmdTrakIT.ExecuteNonQuery()
                    End Using


                    ' Only one statement runs, so no key is written back to the row.
                    cnTrakIT.Close()
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        'Inserts a record into the "PalletLocation" table. (Using a supplied connection)
        Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal strfldPalletLocationDescription As String, ByVal blnfldPalletLocationActive As Boolean, ByVal strfldPalletLocationLabel As String) As Long

            ' Uses a connection the caller supplies, which must already be open because this
            ' method never opens or closes it. Ownership stays with the caller, which can run
            ' several of these methods on one connection.
            Try

                ' Nothing is passed as the transaction. If the caller has a local transaction
                ' pending on this connection, SqlClient rejects commands that are not enlisted in
                ' it, so the transaction overloads must be used instead.
                Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create("INSERT INTO [PalletLocation] " & _
                                                                         "([fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                                                                         "VALUES (@fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)", scConnection, Nothing)
                    cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strfldPalletLocationDescription
                    cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnfldPalletLocationActive
                    If strfldPalletLocationLabel Is Nothing Then
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strfldPalletLocationLabel
                    End If


                    cmdTrakIT.ExecuteNonQuery()
                End Using

                'Return the autoincremented value

                Using cmdTemp As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                    ' Reading @@Identity on the caller's connection gives the last identity
                    ' generated in that session. The read must come straight after the insert,
                    ' with no other identity-generating statement issued on the connection in
                    ' between.
                    Insert = CType(cmdTemp.ExecuteScalar(), Long)
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        'Inserts a record into the "PalletLocation" table. (Using a supplied connection)
        Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal lngfldPalletLocationID As Long, ByVal strfldPalletLocationDescription As String, ByVal blnfldPalletLocationActive As Boolean, ByVal strfldPalletLocationLabel As String)

            Try

                ' Explicit-ID insert on a caller-owned open connection. The connection is left
                ' open for the caller's further work.
                Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create("INSERT INTO [PalletLocation] " & _
                                                                         "([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                                                                         "VALUES (@fldPalletLocationID, @fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)", scConnection, Nothing)
                    ' The ID is sent exactly as supplied. Zero or negative values are not screened
                    ' here.
                    cmdTrakIT.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngfldPalletLocationID
                    cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strfldPalletLocationDescription
                    cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnfldPalletLocationActive
                    If strfldPalletLocationLabel Is Nothing Then
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strfldPalletLocationLabel
                    End If


                    cmdTrakIT.ExecuteNonQuery()
                End Using


            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        'Inserts a record into the "PalletLocation" table. (Using a supplied connection and a record from a DataRow)
        Friend Shared Sub InsertAutoKeys(ByVal scConnection As SqlConnection, ByVal drRow As clsDrPalletLocation)

            Try

                ' Auto-key, row-based insert on a caller-owned connection. As with the other
                ' AutoKeys variants, the generated key ends up in drRow rather than in a return
                ' value.
                Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create("INSERT INTO [PalletLocation] " & _
                                                                         "([fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                                                                         "VALUES (@fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)", scConnection, Nothing)
                    cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = drRow("fldPalletLocationDescription")
                    cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = drRow("fldPalletLocationActive")
                    cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = drRow("fldPalletLocationLabel")


                    cmdTrakIT.ExecuteNonQuery()
                End Using

                'Return the autoincremented value

                Using cmdTemp As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                    ' The assignment happens only after a successful insert. If ExecuteNonQuery
                    ' throws, the row's fldPalletLocationID keeps its earlier value.
                    drRow("fldPalletLocationID") = cmdTemp.ExecuteScalar()
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.InsertAutoKeys: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        'Inserts a record into the "PalletLocation" table. (Using a supplied connection and a record from a DataRow)
        Friend Shared Sub InsertManualKeys(ByVal scConnection As SqlConnection, ByVal drRow As clsDrPalletLocation)

            Try

                ' Explicit-key, row-based insert on a caller-owned connection. All four values,
                ' including the key, come from drRow.
                Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create("INSERT INTO [PalletLocation] " & _
                                                                         "([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                                                                         "VALUES (@fldPalletLocationID, @fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)", scConnection, Nothing)
                    cmdTrakIT.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = drRow("fldPalletLocationID")
                    cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = drRow("fldPalletLocationDescription")
                    cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = drRow("fldPalletLocationActive")
                    cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = drRow("fldPalletLocationLabel")


                    cmdTrakIT.ExecuteNonQuery()
                End Using


            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        'Inserts a record into the "PalletLocation" table. (Using a supplied connection and transaction)
        Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strfldPalletLocationDescription As String, ByVal blnfldPalletLocationActive As Boolean, ByVal strfldPalletLocationLabel As String) As Long

            Try

                ' The transaction is handed to both this command and the identity query. SqlClient
                ' requires every command on a connection with a pending local transaction to carry
                ' that transaction, so a Nothing here would make the command fail.
                Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create("INSERT INTO [PalletLocation] " & _
                                                                         "([fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                                                                         "VALUES (@fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)", scConnection, stTransaction)
                    cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strfldPalletLocationDescription
                    cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnfldPalletLocationActive
                    If strfldPalletLocationLabel Is Nothing Then
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strfldPalletLocationLabel
                    End If


                    cmdTrakIT.ExecuteNonQuery()
                End Using

                'Return the autoincremented value

                Using cmdTemp As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, stTransaction)
                    ' Because the identity query runs in the same transaction and session, it sees
                    ' the key of the row just inserted even before the caller commits. If the
                    ' caller later rolls back, that returned key no longer refers to a stored row.
                    Insert = CType(cmdTemp.ExecuteScalar(), Long)
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Function

        'Inserts a record into the "PalletLocation" table. (Using a supplied connection and transaction)
        Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal lngfldPalletLocationID As Long, ByVal strfldPalletLocationDescription As String, ByVal blnfldPalletLocationActive As Boolean, ByVal strfldPalletLocationLabel As String)

            Try

                ' Explicit-ID insert inside the caller's transaction. Commit or rollback is left
                ' entirely to the caller, so this method never ends the transaction, even on
                ' failure.
                Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create("INSERT INTO [PalletLocation] " & _
                                                                         "([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                                                                         "VALUES (@fldPalletLocationID, @fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)", scConnection, stTransaction)
                    cmdTrakIT.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngfldPalletLocationID
                    cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strfldPalletLocationDescription
                    cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnfldPalletLocationActive
                    If strfldPalletLocationLabel Is Nothing Then
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strfldPalletLocationLabel
                    End If


                    cmdTrakIT.ExecuteNonQuery()
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        'Inserts a record into the "PalletLocation" table. (Using a supplied connection, transaction and a record from a DataRow)
        Friend Shared Sub InsertAutoKeys(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal drRow As clsDrPalletLocation)

            Try

                ' Auto-key, row-based insert inside the caller's transaction. The caller commits
                ' or rolls back afterwards.
                Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create("INSERT INTO [PalletLocation] " & _
                                                                         "([fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                                                                         "VALUES (@fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)", scConnection, stTransaction)
                    cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = drRow("fldPalletLocationDescription")
                    cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = drRow("fldPalletLocationActive")
                    cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = drRow("fldPalletLocationLabel")


                    cmdTrakIT.ExecuteNonQuery()
                End Using

                'Return the autoincremented value

                Using cmdTemp As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, stTransaction)
                    ' The key is written into the row before the transaction is committed. A
                    ' caller that rolls back must treat the row's key as no longer valid.
                    drRow("fldPalletLocationID") = cmdTemp.ExecuteScalar()
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.InsertAutoKeys: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        'Inserts a record into the "PalletLocation" table. (Using a supplied connection, transaction and a record from a DataRow)
        Friend Shared Sub InsertManualKeys(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal drRow As clsDrPalletLocation)

            Try

                ' Explicit-key, row-based insert inside the caller's transaction. The key is read
                ' from the row exactly as in the other InsertManualKeys overloads.
                Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create("INSERT INTO [PalletLocation] " & _
                                                                         "([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) " & _
                                                                         "VALUES (@fldPalletLocationID, @fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel)", scConnection, stTransaction)
                    cmdTrakIT.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = drRow("fldPalletLocationID")
                    cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = drRow("fldPalletLocationDescription")
                    cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = drRow("fldPalletLocationActive")
                    cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = drRow("fldPalletLocationLabel")


                    cmdTrakIT.ExecuteNonQuery()
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        'Updates a record in the "PalletLocation" table. (Using a new connection)
        Friend Shared Sub Update(ByVal g_strPCSConnectionString As String, ByVal lngfldPalletLocationID As Long, ByVal strfldPalletLocationDescription As String, ByVal blnfldPalletLocationActive As Boolean, ByVal strfldPalletLocationLabel As String)

            ' Overwrites all three data columns of the row whose key equals
            ' lngfldPalletLocationID, on a connection opened and closed here.
            Try
                Dim strSQL As String

                ' The WHERE clause matches on the key only. Every data column is rewritten even if
                ' just one changed, so callers must pass the current values for columns they do
                ' not mean to change.
                strSQL = "UPDATE [PalletLocation] SET " & _
               "[fldPalletLocationDescription] = @fldPalletLocationDescription, " & _
               "[fldPalletLocationActive] = @fldPalletLocationActive, " & _
               "[fldPalletLocationLabel] = @fldPalletLocationLabel " & _
               "WHERE [fldPalletLocationID] = @fldPalletLocationID"

                Using cnTrakIT As New SqlConnection(g_strPCSConnectionString)

                    cnTrakIT.Open()

                    Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create(strSQL, cnTrakIT, Nothing)
                        ' The key parameter takes part only in the WHERE clause. The key column
                        ' itself is never changed by this statement.
                        cmdTrakIT.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = lngfldPalletLocationID
                        cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strfldPalletLocationDescription
                        cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnfldPalletLocationActive
                        ' A Nothing label clears the stored label to NULL. It does not leave the
                        ' existing value in place.
                        If strfldPalletLocationLabel Is Nothing Then
                            cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = DBNull.Value
                        Else
                            cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strfldPalletLocationLabel
                        End If


                        ' If no row has the given key, the statement affects zero rows and no
                        ' error is raised. For example, Update(cs, 999, "X", True, "L") with no
                        ' row 999 returns silently.
                        cmdTrakIT.ExecuteNonQuery()
                    End Using


                    cnTrakIT.Close()
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                ' Update errors get their own message prefix, so logs can tell a failed update
                ' from a failed insert.
                Throw New ApplicationException("clsPCSPalletLocation.Update: Error updating record in table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

        'Updates a record in the "PalletLocation" table. (Using a new connection and a record from a DataRow)
        Friend Shared Sub Update(ByVal g_strPCSConnectionString As String, ByVal drRow As clsDrPalletLocation)

            ' Row-based Update that takes the key and all three data values from drRow. The row is
            ' only read and never changed.
            Try
                Dim strSQL As String

                strSQL = "UPDATE [PalletLocation] SET " & _
               "[fldPalletLocationDescription] = @fldPalletLocationDescription, " & _
               "[fldPalletLocationActive] = @fldPalletLocationActive, " & _
               "[fldPalletLocationLabel] = @fldPalletLocationLabel " & _
               "WHERE [fldPalletLocationID] = @fldPalletLocationID"

                Using cnTrakIT As New SqlConnection(g_strPCSConnectionString)

                    cnTrakIT.Open()

                    Using cmdTrakIT As SqlCommand = SqlCommandFactory.Create(strSQL, cnTrakIT, Nothing)
                        ' The key comes from the row's fldPalletLocationID column. The row must
                        ' already carry the key of an existing record, for example one filled in
                        ' by InsertAutoKeys.
                        cmdTrakIT.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = drRow("fldPalletLocationID")
                        cmdTrakIT.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = drRow("fldPalletLocationDescription")
                        cmdTrakIT.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = drRow("fldPalletLocationActive")
                        cmdTrakIT.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = drRow("fldPalletLocationLabel")


                        ' As in the scalar Update, a key that matches no record leaves the table
                        ' unchanged without raising an error.
                        cmdTrakIT.ExecuteNonQuery()
                    End Using


                    cnTrakIT.Close()
                End Using

            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                ' Every failure, including a row value the parameters cannot convert, surfaces as
                ' an ApplicationException with the SqlClient error as InnerException.
                Throw New ApplicationException("clsPCSPalletLocation.Update: Error updating record in table ""PalletLocation"": " & ex.Message, ex)
            End Try
        End Sub

    End Class
End Namespace
