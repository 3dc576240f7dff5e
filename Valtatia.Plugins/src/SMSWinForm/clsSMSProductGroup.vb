' Handles ProductGroup lookups and inserts on an already open connection from the caller.
' GetFirstID yields the smallest ID. GetID looks among active rows by exact description and, if
' requested, creates the group through the value-returning Insert. That Insert returns the
' generated key obtained with @@Identity. The Sub form of Insert stores an explicit ID. A result
' of -1 means no row was found.
Imports System.Data.SqlClient
Namespace SMSWinForm
Public Class clsSMSProductGroup
    Friend Shared Function GetFirstID(ByVal cnn As SqlConnection) As Integer
        Dim intRet As Integer
        intRet = -1
        ' Sorting by ProductGroupID and keeping the top row gives the minimum ID, active or not.
        ' An empty table returns -1.
        Dim cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT TOP (1) ProductGroupID FROM ProductGroup ORDER BY ProductGroupID", cnn, Nothing)
        Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
            Do While reader.Read()
                intRet = CInt(reader.Item(0))
            Loop
            reader.Close()
        End Using
        Return intRet
    End Function
    ''' <summary>
    ''' Compares the description exactly against active groups, and when several match, the last row
    ''' read wins. A miss with blnForceInsert True inserts an active group and returns its identity.
    ''' For example, an unseen group name yields the new key rather than -1.
    ''' </summary>
    Friend Shared Function GetID(ByVal sqlConn As SqlClient.SqlConnection, ByVal strProductGroupDescription As String, Optional ByVal blnForceInsert As Boolean = False) As Integer
        Dim intRet As Integer
        intRet = -1
        Using sqlCmdProductGroup As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT ProductGroupID FROM ProductGroup WHERE (ProductGroupDescription = @ProductGroupDescription) AND ProductGroupActive=1", sqlConn, Nothing)
            sqlCmdProductGroup.Parameters.AddWithValue("@ProductGroupDescription", strProductGroupDescription).Value = strProductGroupDescription
            Dim reader As SqlClient.SqlDataReader
            reader = sqlCmdProductGroup.ExecuteReader()
            Do While reader.Read()
                intRet = CInt(reader.Item(0))
            Loop
            ' Insert reuses sqlConn, so this reader must be closed before that call. Otherwise the
            ' connection would still be busy with an open reader.
            reader.Close()
            If intRet = -1 And blnForceInsert = True Then
                intRet = Insert(sqlConn, strProductGroupDescription, True)
            End If
        End Using
        Return intRet
    End Function
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal strProductGroupDescription As String, ByVal blnProductGroupActive As Boolean) As Integer
        Dim intRet As Integer
        intRet = -1
        Try
            Using SqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [ProductGroup] ([ProductGroupDescription], [ProductGroupActive]) VALUES (@ProductGroupDescription, @ProductGroupActive)", scConnection, Nothing)
                SqlCmd.Parameters.Add("@ProductGroupDescription", SqlDbType.NVarChar).Value = strProductGroupDescription
                SqlCmd.Parameters.Add("@ProductGroupActive", SqlDbType.Bit).Value = blnProductGroupActive
                SqlCmd.ExecuteNonQuery()
            End Using
            ' Must follow the INSERT on scConnection, because @@Identity returns the last identity
            ' created in that session.
            Using SQLCmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                Dim intID As Integer
                intID = SQLCmd.ExecuteScalar
                intRet = intID
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductGroup.Insert: Error inserting record to table ""ProductGroup"": " & ex.Message, ex)
        End Try
        Return intRet
    End Function
    ''' <summary>
    ''' Inserts under a given ID. The batch enables IDENTITY_INSERT for the explicit key, then
    ''' disables it because SQL Server permits it on for just one table per session.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal intProductGroupID As Integer, ByVal strProductGroupDescription As String, ByVal blnProductGroupActive As Boolean)
        Try
            Using SqlCmd As SqlCommand = SqlCommandFactory.Create(
"SET IDENTITY_INSERT [ProductGroup] ON;" &
" INSERT INTO [ProductGroup] ([ProductGroupID], [ProductGroupDescription], [ProductGroupActive]) VALUES (@ProductGroupID, @ProductGroupDescription, @ProductGroupActive)" &
" SET IDENTITY_INSERT [ProductGroup] OFF;", scConnection, Nothing)
                SqlCmd.Parameters.Add("@ProductGroupID", SqlDbType.Int).Value = intProductGroupID
                SqlCmd.Parameters.Add("@ProductGroupDescription", SqlDbType.NVarChar).Value = strProductGroupDescription
                SqlCmd.Parameters.Add("@ProductGroupActive", SqlDbType.Bit).Value = blnProductGroupActive
                SqlCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductGroup.Insert: Error inserting record to table ""ProductGroup"": " & ex.Message, ex)
        End Try
    End Sub
End Class
End Namespace
