' Reads, looks up, creates and renames rows of the ProductType table over a caller-supplied
' SqlConnection. GetID searches rows that are not flagged inactive and can fall through to the
' identity-generating Insert, which reads the new key back with @@Identity. A second Insert
' overload stores a caller-chosen ID under IDENTITY_INSERT, and Update renames a row by ID.
' Activity is kept as an inverted flag, ProductTypeInActive, where NULL also counts as active;
' lookups return -1 for not found and other failures are rethrown as ApplicationException wrapping
' the cause.
Imports System.Data.SqlClient

Namespace SMSWinForm
Public Class clsSMSProductType
    ''' <summary>
    ''' Fills a new DataSet with all ProductType rows, inactive ones included, under the table name
    ''' ProductType, so callers read them from the Tables collection by that name.
    ''' </summary>
    Friend Shared Function GetDataSet(scConnection As SqlConnection) As DataSet

        Dim dsProductTypes As DataSet
        Try
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT [ProductTypeID], [ProductType] FROM [ProductType]", scConnection, Nothing)
                Using sqlAdapter As New SqlDataAdapter(sqlCmd)
                    dsProductTypes = New DataSet
                    sqlAdapter.Fill(dsProductTypes, "ProductType")
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductType.GetDataSet: Error retrieving data from table ""ProductType"": " & ex.Message, ex)
        End Try

        Return dsProductTypes
    End Function


    'Used by upload routine to get the ProductTypeID
    Friend Shared Function GetID(sqlConn As SqlConnection, strProductType As String, Optional ByVal blnForceInsert As Boolean = False) As Integer

        Dim intProductTypeIDToReturn As Integer = -1

        ' A row counts as active when ProductTypeInActive is NULL or 0; rows flagged 1 are
        ' skipped, and if several active rows share the name, the ID of the last row read is kept.
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT ProductTypeID FROM ProductType WHERE (ProductType = @ProductType) AND (ProductTypeInActive IS NULL OR ProductTypeInActive=0)", sqlConn, Nothing)
            sqlCmd.Parameters.AddWithValue("@ProductType", strProductType).Value = strProductType
            Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
            Do While sqlReader.Read()
                intProductTypeIDToReturn = CType(sqlReader(0), Integer)
            Loop
            ' Closing the reader here lets Insert run its own commands on the same connection.
            sqlReader.Close()

            If intProductTypeIDToReturn = -1 And blnForceInsert = True Then ' if specified that record doesn't exist and that a new one should be created
                ' Passing False as the inactive flag creates an active row, so the lookup query
                ' above will find it next time.
                intProductTypeIDToReturn = Insert(sqlConn, strProductType, False)

            End If
        End Using

        Return intProductTypeIDToReturn
    End Function


    Friend Shared Function Insert(scConnection As SqlConnection, strProductType As String, blnProductTypeInActive As Boolean) As Integer
        Dim intProductTypeID As Integer = -1

        Try
            ' Insert record
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [ProductType] ([ProductType], [ProductTypeInActive]) VALUES (@ProductType, @ProductTypeInActive)", scConnection, Nothing)
                sqlCmd.Parameters.Add("@ProductType", SqlDbType.NVarChar).Value = strProductType
                sqlCmd.Parameters.Add("@ProductTypeInActive", SqlDbType.Bit).Value = blnProductTypeInActive
                sqlCmd.ExecuteNonQuery()
            End Using

            ' Get newly inserted record id
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                ' Must follow the insert on the same connection so @@Identity yields the key just
                ' generated; the numeric value is converted to Integer.
                intProductTypeID = CType(sqlCmd.ExecuteScalar(), Integer)
            End Using

        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductType.Insert: Error inserting record to table ""ProductType"": " & ex.Message, ex)
        End Try

        Return intProductTypeID

    End Function

    ''' <summary>
    ''' Keeps a caller-supplied key instead of a generated one by enabling IDENTITY_INSERT for the
    ''' single INSERT and disabling it in the same batch; an ID already in use fails and is rethrown
    ''' as ApplicationException.
    ''' </summary>
    Friend Shared Sub Insert(scConnection As SqlConnection, intProductTypeID As Integer, strProductType As String, blnProductTypeInActive As Boolean)
        Try
            ' Insert record
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SET IDENTITY_INSERT [ProductType] ON;" & _
                                                       " INSERT INTO [ProductType] ([ProductTypeID], [ProductType], [ProductTypeInActive]) VALUES (@ProductTypeID, @ProductType, @ProductTypeInActive)" & _
                                                       " SET IDENTITY_INSERT [ProductType] OFF;", scConnection, Nothing)
                sqlCmd.Parameters.Add("@ProductTypeID", SqlDbType.Int).Value = intProductTypeID
                sqlCmd.Parameters.Add("@ProductType", SqlDbType.NVarChar).Value = strProductType
                sqlCmd.Parameters.Add("@ProductTypeInActive", SqlDbType.Bit).Value = blnProductTypeInActive
                sqlCmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductType.Insert: Error inserting record to table ""ProductType"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renames the row with the given ID and leaves its inactive flag untouched; an ID that matches
    ''' nothing updates no rows and raises no error, because the count from ExecuteNonQuery is
    ''' ignored.
    ''' </summary>
    Friend Shared Sub Update(scConnection As SqlConnection, intProductTypeID As Integer, strProductType As String)

        Try
            ' Update record
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("UPDATE [ProductType] SET [ProductType] = @ProductType WHERE [ProductTypeID] = @ProductTypeID", scConnection, Nothing)
                sqlCmd.Parameters.Add("@ProductTypeID", SqlDbType.Int).Value = intProductTypeID
                sqlCmd.Parameters.Add("@ProductType", SqlDbType.NVarChar).Value = strProductType
                sqlCmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductType.Update: Error updating record in table ""ProductType"": " & ex.Message, ex)
        End Try

    End Sub
End Class
End Namespace
