' Reads and writes rows of the Supplier table through a connection the caller supplies, building
' every command with SqlCommandFactory.Create and no transaction. The retrieval methods return all
' supplier codes as a DataTable, look up one name by its code, or test whether a code exists.
' Insert writes every column of a new row, while Update writes only the columns named by the
' parameters passed in, matching the row by supplier code. None of the methods opens or closes the
' connection, so the reader, scalar and non-query calls need it already open. Insert and Update
' wrap any failure in an ApplicationException that keeps the original as its inner exception.
Imports System.Data.SqlClient
Namespace PlantControlSystem
Public Class clsPcsSupplier

#Region " Retrieval Methods "

    ''' <summary>
    ''' Returns a single fldSupplierCode column for every row, in no guaranteed order because the
    ''' query has no ORDER BY; an empty table gives a DataTable with that column and zero rows.
    ''' </summary>
    Friend Shared Function GetSupplierCodeDataTable(ByVal sqlConn As SqlConnection) As DataTable
        Dim table As DataTable
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create( _
                                        "SELECT fldSupplierCode FROM [Supplier] ", _
                                        sqlConn, Nothing)

            ' Fill opens the connection itself if it is closed and then restores that state, so
            ' this is the one method here that also works on a closed connection.
            Dim SqlAdp As New SqlDataAdapter(sqlCmd)
            table = New DataTable("Supplier")
            SqlAdp.Fill(table)
        End Using
        Return table
    End Function

    ''' <summary>
    ''' Returns "" when no row matches or every matching name is NULL; if several rows share the
    ''' code, the loop keeps the last non-null name it reads.
    ''' </summary>
    Friend Shared Function GetSupplierNameByCode(ByVal sqlConn As SqlConnection, _
                                                 ByVal strSupplierCode As String) As String

        Dim strSupplierName As String = ""
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create( _
                                    "SELECT fldSupplierName FROM [Supplier] " & _
                                    "WHERE (fldSupplierCode = @fldSupplierCode)", _
                                    sqlConn, Nothing)
            sqlCmd.Parameters.AddWithValue("@fldSupplierCode", strSupplierCode)

            Using sdr As SqlDataReader = sqlCmd.ExecuteReader()
                While sdr.Read
                    ' A NULL name is skipped rather than cast, because CStr on DBNull would throw;
                    ' the result keeps its earlier value.
                    If sdr(0) IsNot DBNull.Value Then
                        strSupplierName = CStr(sdr(0))
                    End If
                End While
                sdr.Close()
            End Using
        End Using
        Return strSupplierName
    End Function

    ''' <summary>
    ''' Returns True whenever one or more rows carry the code, so duplicate codes also give True; it
    ''' says nothing about how many exist.
    ''' </summary>
    Friend Shared Function CheckSupplierCodeExisting(ByVal sqlConn As SqlConnection, _
                                                     ByVal strSupplierCode As String) As Boolean
        Dim blnRet As Boolean = False
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create( _
                                    "SELECT COUNT(fldSupplierCode) FROM [Supplier] " & _
                                    "WHERE (fldSupplierCode = @fldSupplierCode)", _
                                    sqlConn, Nothing)
            sqlCmd.Parameters.AddWithValue("@fldSupplierCode", strSupplierCode)
            ' COUNT always yields exactly one row, so ExecuteScalar gives an integer here, zero
            ' when nothing matches.
            Dim Count As Integer = CInt(sqlCmd.ExecuteScalar)
            If Count > 0 Then
                blnRet = True
            End If
        End Using
        Return blnRet
    End Function

#End Region

#Region " Insert/Update/Delete Methods "

    ''' <summary>
    ''' Every string except Terms is bound as given, while Terms and ExcludeExport map Nothing to
    ''' SQL NULL; a duplicate key or any other database error comes back as the wrapped
    ''' ApplicationException.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlClient.SqlConnection, _
                             ByVal strfldSupplierCode As String, _
                             ByVal strfldSupplierName As String, _
                             ByVal strfldSupplierAddress As String, _
                             ByVal strfldSupplierCity As String, _
                             ByVal strfldSupplierPostCode As String, _
                             ByVal strfldSupplierTel As String, _
                             ByVal strfldSupplierFax As String, _
                             ByVal strfldSupplierEmail As String, _
                             ByVal strfldSupplierWeb As String, _
                             ByVal strfldSupplierABN As String, _
                             ByVal strfldSupplierContact1 As String, _
                             ByVal strfldSupplierContact2 As String, _
                             ByVal blnfldSupplierActive As Boolean, _
                             ByVal strfldSupplierState As String, _
                             ByVal strfldSupplierTerms As String, _
                             ByVal blnfldSupplierExcludeExport As Boolean?)
        Try
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create( _
                                            "INSERT INTO [Supplier] (" & _
                                            "[fldSupplierCode], " & _
                                            "[fldSupplierName], " & _
                                            "[fldSupplierAddress], " & _
                                            "[fldSupplierCity], " & _
                                            "[fldSupplierPostCode], " & _
                                            "[fldSupplierTel], " & _
                                            "[fldSupplierFax], " & _
                                            "[fldSupplierEmail], " & _
                                            "[fldSupplierWeb], " & _
                                            "[fldSupplierABN], " & _
                                            "[fldSupplierContact1], " & _
                                            "[fldSupplierContact2], " & _
                                            "[fldSupplierActive], " & _
                                            "[fldSupplierState], " & _
                                            "[fldSupplierTerms], " & _
                                            "[fldSupplierExcludeExport]" & _
                                            ") VALUES (" & _
                                            "@fldSupplierCode, " & _
                                            "@fldSupplierName, " & _
                                            "@fldSupplierAddress, " & _
                                            "@fldSupplierCity, " & _
                                            "@fldSupplierPostCode, " & _
                                            "@fldSupplierTel, " & _
                                            "@fldSupplierFax, " & _
                                            "@fldSupplierEmail, " & _
                                            "@fldSupplierWeb, " & _
                                            "@fldSupplierABN, " & _
                                            "@fldSupplierContact1, " & _
                                            "@fldSupplierContact2, " & _
                                            "@fldSupplierActive, " & _
                                            "@fldSupplierState, " & _
                                            "@fldSupplierTerms, " & _
                                            "@fldSupplierExcludeExport" & _
                                            ")", _
                                            scConnection, Nothing)
                sqlCmd.Parameters.Add("@fldSupplierCode", SqlDbType.NVarChar).Value = strfldSupplierCode
                sqlCmd.Parameters.Add("@fldSupplierName", SqlDbType.NVarChar).Value = strfldSupplierName
                sqlCmd.Parameters.Add("@fldSupplierAddress", SqlDbType.NVarChar).Value = strfldSupplierAddress
                sqlCmd.Parameters.Add("@fldSupplierCity", SqlDbType.NVarChar).Value = strfldSupplierCity
                sqlCmd.Parameters.Add("@fldSupplierPostCode", SqlDbType.NVarChar).Value = strfldSupplierPostCode
                sqlCmd.Parameters.Add("@fldSupplierTel", SqlDbType.NVarChar).Value = strfldSupplierTel
                sqlCmd.Parameters.Add("@fldSupplierFax", SqlDbType.NVarChar).Value = strfldSupplierFax
                sqlCmd.Parameters.Add("@fldSupplierEmail", SqlDbType.NVarChar).Value = strfldSupplierEmail
                sqlCmd.Parameters.Add("@fldSupplierWeb", SqlDbType.NVarChar).Value = strfldSupplierWeb
                sqlCmd.Parameters.Add("@fldSupplierABN", SqlDbType.NVarChar).Value = strfldSupplierABN
                sqlCmd.Parameters.Add("@fldSupplierContact1", SqlDbType.NVarChar).Value = strfldSupplierContact1
                sqlCmd.Parameters.Add("@fldSupplierContact2", SqlDbType.NVarChar).Value = strfldSupplierContact2
                sqlCmd.Parameters.Add("@fldSupplierActive", SqlDbType.Bit).Value = blnfldSupplierActive
                sqlCmd.Parameters.Add("@fldSupplierState", SqlDbType.NVarChar).Value = strfldSupplierState
                ' Nothing becomes SQL NULL, but an empty string is stored as an empty string, so
                ' "" and Nothing leave different values in the column.
                If strfldSupplierTerms Is Nothing Then
                    sqlCmd.Parameters.Add("@fldSupplierTerms", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@fldSupplierTerms", SqlDbType.NVarChar).Value = strfldSupplierTerms
                End If
                ' The nullable Boolean gives three outcomes: Nothing stores NULL, True stores bit
                ' 1 and False stores bit 0.
                If blnfldSupplierExcludeExport Is Nothing Then
                    sqlCmd.Parameters.Add("@fldSupplierExcludeExport", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@fldSupplierExcludeExport", SqlDbType.Bit).Value = blnfldSupplierExcludeExport.Value
                End If

                sqlCmd.ExecuteNonQuery()
            End Using

        Catch e As Exception
            ' The message prefix names the method and table, and the original exception is kept as
            ' InnerException for its stack trace.
            Throw New ApplicationException("clsPCSSupplier.Insert: Error inserting record to table ""Supplier"": " & e.Message, e)
        End Try
    End Sub

    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, _
                             ByVal strfldSupplierCode As String, _
                             ByVal ParamArray aspParams() As SqlClient.SqlParameter)

        Dim setParts As New List(Of String)  ' to hold each clause for set clause of our statement

        Try
            ' Create the UPDATE SET clause dynamically based on the supplied parameters, and adding each param to our collection
            For Each p As SqlParameter In aspParams
                ' Cannot assume the parameters in array provided will all have leading "@" symbol!!
                If Not p.ParameterName.StartsWith("@") Then
                    ' This check runs before any command is built, so a badly named parameter
                    ' fails without reaching the database; the Catch below then wraps this
                    ' exception as well.
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & p.ParameterName)
                End If
                ' TrimStart strips every leading "@", and the column name is enclosed in brackets,
                ' so parameter names must match the column names exactly.
                setParts.Add("[" & p.ParameterName.TrimStart("@"c) & "] = " & p.ParameterName)
            Next

            Using sqlCmd As SqlCommand = SqlCommandFactory.Create( _
                                             "UPDATE [Supplier] " & _
                                             "SET " & String.Join(", ", setParts.ToArray()) & " " & _
                                             "WHERE [fldSupplierCode] = @keySupplierCode", _
                                             scConnection, Nothing)
                ' The key uses its own name, distinct from any column-named parameter, so a caller
                ' can pass "@fldSupplierCode" to change the code itself without the two values
                ' colliding.
                sqlCmd.Parameters.Add("@keySupplierCode", SqlDbType.NVarChar).Value = strfldSupplierCode
                ' The caller's parameter objects are attached directly rather than copied; a
                ' SqlParameter can belong to only one command's collection, so these objects
                ' cannot be added to another command while this one holds them.
                sqlCmd.Parameters.AddRange(aspParams)
                sqlCmd.ExecuteNonQuery()
            End Using
        Catch e As Exception
            ' Covers both the name check and any database error, so every failure in Update
            ' reaches the caller as an ApplicationException with the cause kept inside.
            Throw New ApplicationException("clsPCSSupplier.Update: Error updating record in table ""Supplier"": " & e.Message, e)
        End Try
    End Sub

#End Region

End Class
End Namespace
