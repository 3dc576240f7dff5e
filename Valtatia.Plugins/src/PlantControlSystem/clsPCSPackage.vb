' Reads and inserts rows of the Package table through shared methods. Each method takes a
' caller-supplied SqlConnection and builds its command with SqlCommandFactory.Create, passing no
' transaction. The methods share no state and can be called in any order, and none of them opens
' or closes the connection. GetDataSet and Insert wrap any failure in an ApplicationException that
' names the method and keeps the original as the inner exception, while GetPackageCode lets errors
' propagate unchanged.
Imports System.Data.SqlClient

Namespace PlantControlSystem
    Public Class clsPCSPackage

        ''' <summary>
        ''' Gets the full table "Package" from the database.
        ''' </summary>
        Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet
            Try
                Using selectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [fldPackageCode], [fldPackageDescription], [fldPackageButtonSet], [fldPackageActive], [fldPackageTare] FROM [Package]", scConnection, Nothing)
                    Using sdaAdapter As New SqlDataAdapter(selectCommand)
                        ' The DataSet is created inside the Try, so on failure no partly filled
                        ' result reaches the caller, only the wrapped exception; Fill names the
                        ' resulting table "Package".
                        GetDataSet = New DataSet
                        sdaAdapter.Fill(GetDataSet, "Package")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPackage.GetDataSet: Error retrieving data from table ""Package"": " & ex.Message, ex)
            End Try
        End Function 'GetDataSet


        ''' <summary>
        ''' Returns the code of the package whose description matches exactly, or an empty string
        ''' when no row matches; if several packages share the description, each row read overwrites
        ''' the result, so the last one wins.
        ''' </summary>
        Friend Shared Function GetPackageCode(ByVal sqlConn As SqlConnection, ByVal strPackageDescription As String) As String
            Dim reader As SqlDataReader
            GetPackageCode = ""
            Using selectCommand As SqlCommand = SqlCommandFactory.Create("SELECT fldPackageCode FROM [Package] WHERE (fldPackageDescription = @fldPackageDescription) ", sqlConn, Nothing)
                selectCommand.Parameters.AddWithValue("@fldPackageDescription", strPackageDescription).Value = strPackageDescription

                reader = selectCommand.ExecuteReader()
                While reader.Read()
                    GetPackageCode = reader(0)
                End While
                ' Closing the reader before the command is disposed frees the connection for the
                ' next command, since a connection allows only one open reader at a time unless
                ' MARS is enabled.
                reader.Close()
            End Using
        End Function

        ''' <summary>
        ''' Adds one Package row; a Nothing button set or tare is stored as DBNull, giving NULL in
        ''' that column rather than 0.
        ''' </summary>
        Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal strfldPackageCode As String, ByVal strfldPackageDescription As String, ByVal blnfldPackageActive As Boolean, ByVal shtfldPackageButtonSet As Nullable(Of Int16), ByVal decfldPackageTare As Nullable(Of Decimal))
            Try
                Using insertCommand As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Package] ([fldPackageCode], [fldPackageDescription], [fldPackageActive], [fldPackageButtonSet], [fldPackageTare]) VALUES (@fldPackageCode, @fldPackageDescription, @fldPackageActive, @fldPackageButtonSet, @fldPackageTare)", scConnection, Nothing)
                    insertCommand.Parameters.Add("@fldPackageCode", SqlDbType.NVarChar).Value = strfldPackageCode
                    insertCommand.Parameters.Add("@fldPackageDescription", SqlDbType.NVarChar).Value = strfldPackageDescription
                    insertCommand.Parameters.Add("@fldPackageActive", SqlDbType.Bit).Value = blnfldPackageActive
                    If Not shtfldPackageButtonSet.HasValue Then
                        insertCommand.Parameters.Add("@fldPackageButtonSet", SqlDbType.SmallInt).Value = DBNull.Value
                    Else
                        insertCommand.Parameters.Add("@fldPackageButtonSet", SqlDbType.SmallInt).Value = shtfldPackageButtonSet
                    End If
                    If Not decfldPackageTare.HasValue Then
                        insertCommand.Parameters.Add("@fldPackageTare", SqlDbType.Money).Value = DBNull.Value
                    Else
                        ' Tare is sent as Money, which SQL Server keeps to four decimal places.
                        insertCommand.Parameters.Add("@fldPackageTare", SqlDbType.Money).Value = decfldPackageTare
                    End If
                    insertCommand.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSPackage.Insert: Error inserting record to table ""Package"": " & ex.Message, ex)
            End Try
        End Sub
    End Class
End Namespace
