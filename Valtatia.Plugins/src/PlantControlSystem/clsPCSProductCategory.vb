' Finds, creates and lists ProductCategory rows on a connection supplied by the caller. GetID
' resolves an active category description to its ID and, when asked, creates a missing one through
' the Insert overload that lets the server assign the identity, returning the new ID. The other
' Insert overload writes a caller-chosen ID instead. GetProductCategoryDataTable reads the whole
' table, active and inactive rows alike.
Imports System.Data.SqlClient
Imports System.Data

Namespace PlantControlSystem

    Public Class clsPCSProductCategory

        Friend Shared Function GetID(ByVal scConnection As SqlConnection, ByVal strProductCategory As String, Optional ByVal blnForceInsert As Boolean = False) As Integer
            ' -1 means "not found". It is returned when no active category has exactly this
            ' description and blnForceInsert is False.
            GetID = -1
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT fldProductCategoryID FROM ProductCategory WHERE (fldProductCategoryDescription = @fldProductCategoryDescription) AND fldProductCategoryActive=1", scConnection, Nothing)
                cmd.Parameters.AddWithValue("@fldProductCategoryDescription", strProductCategory)

                Using dr As SqlDataReader = cmd.ExecuteReader
                    ' If several active rows share the description, each read overwrites the
                    ' previous value, so the last row returned is used.
                    While dr.Read
                        GetID = dr.Item(0)
                    End While
                    dr.Close()
                End Using
                ' The lookup considers active rows only. An inactive row with the same description
                ' is not found, so forcing creates a second, active row instead of reusing the
                ' inactive one.
                If GetID = -1 And blnForceInsert = True Then
                    GetID = Insert(scConnection, strProductCategory, True)
                End If
            End Using

        End Function

        ' ADO NET Helper Method
        Friend Shared Function Insert( _
            ByVal scConnection As SqlConnection, _
                ByVal strProductCategoryDescription As String, _
                ByVal blnProductCategoryActive As Boolean) _
            As Integer
            Dim intProductCategoryID As Integer = -1
            Try
                ' Perform Insert Command
                Using cmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [ProductCategory] ([fldProductCategoryDescription], [fldProductCategoryActive]) VALUES (@fldProductCategoryDescription, @fldProductCategoryActive)", scConnection, Nothing)
                    cmd.Parameters.Add("@fldProductCategoryDescription", SqlDbType.NVarChar).Value = strProductCategoryDescription
                    cmd.Parameters.Add("@fldProductCategoryActive", SqlDbType.Bit).Value = blnProductCategoryActive

                    cmd.ExecuteNonQuery()
                End Using
                ' Assign Latest Identity
                Using idcmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                    intProductCategoryID = CType(idcmd.ExecuteScalar(), Integer)
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductCategory.Insert: Error inserting record to table ""ProductCategory"": " & ex.Message, ex)
            End Try
            Return intProductCategoryID
        End Function

        ' ADO NET Helper Method
        Friend Shared Sub Insert( _
            ByVal scConnection As SqlConnection, _
                ByVal intProductCategoryID As Integer, _
                ByVal strProductCategoryDescription As String, _
                ByVal blnProductCategoryActive As Boolean _
            )
            Try
                ' Perform Insert Command
                Using cmd As SqlCommand = SqlCommandFactory.Create("SET IDENTITY_INSERT [ProductCategory] ON;" & _
                    " INSERT INTO [ProductCategory] ([fldProductCategoryID], [fldProductCategoryDescription], [fldProductCategoryActive]) VALUES (@fldProductCategoryID, @fldProductCategoryDescription, @fldProductCategoryActive)" & _
                    " SET IDENTITY_INSERT [ProductCategory] OFF;", scConnection, Nothing)

                    cmd.Parameters.Add("@fldProductCategoryID", SqlDbType.BigInt).Value = intProductCategoryID
                    cmd.Parameters.Add("@fldProductCategoryDescription", SqlDbType.NVarChar).Value = strProductCategoryDescription
                    cmd.Parameters.Add("@fldProductCategoryActive", SqlDbType.Bit).Value = blnProductCategoryActive

                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductCategory.Insert: Error inserting record to table ""ProductCategory"": " & ex.Message, ex)
            End Try
        End Sub

        Friend Shared Function GetProductCategoryDataTable(ByVal scConnection As SqlConnection) As DataTable
            Try

                ' Returns every category, active or not, in a DataTable named ProductCategory.
                ' Fill opens and closes scConnection itself when the connection is closed.
                Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [fldProductCategoryID], [fldProductCategoryDescription], [fldProductCategoryActive] FROM [ProductCategory]", scConnection, Nothing)
                    Using Adapter As New SqlDataAdapter(cmd)
                        GetProductCategoryDataTable = New DataTable("ProductCategory")
                        Adapter.Fill(GetProductCategoryDataTable)
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductCategory.GetProductCategoryDatatable: Error retrieving data from table ""ProductCategory"": " & ex.Message, ex)
            End Try
        End Function

    End Class

End Namespace
