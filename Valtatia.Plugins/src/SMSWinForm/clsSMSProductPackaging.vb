' Manages ProductPackaging rows, which have only a description and no active flag, over an open
' connection owned by the caller. GetID finds a row by exact text, returns -1 on a miss, and can
' create the missing row via the Insert function. That Insert returns the key read from
' @@Identity. The Insert Sub writes a row with a caller-supplied ID.
Imports System.Data.SqlClient
Namespace SMSWinForm
Public Class clsSMSProductPackaging
    Friend Shared Function GetID(ByVal sqlConn As SqlClient.SqlConnection, ByVal strProductPackaging As String, Optional ByVal blnForceInsert As Boolean = False) As Integer
        Dim intRet As Integer
        intRet = -1
        ' No active filter applies here. Any row with equal text matches, and the last one read is
        ' returned.
        Using sqlCmdProductPackaging As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT ProductPackagingID FROM ProductPackaging WHERE (ProductPackaging = @ProductPackaging)", sqlConn, Nothing)
            sqlCmdProductPackaging.Parameters.AddWithValue("@ProductPackaging", strProductPackaging).Value = strProductPackaging
            Dim reader As SqlClient.SqlDataReader
            reader = sqlCmdProductPackaging.ExecuteReader()
            Do While reader.Read()
                intRet = CInt(reader.Item(0))
            Loop
            ' Closed before the possible Insert, because that call runs new commands on sqlConn
            ' and a connection cannot run them while a reader is open.
            reader.Close()
            If intRet = -1 And blnForceInsert = True Then
                intRet = Insert(sqlConn, strProductPackaging)
            End If
        End Using
        Return intRet
    End Function
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal strProductPackaging As String) As Integer
        Dim intRet As Integer
        intRet = -1
        Try
            Using SqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [ProductPackaging] ([ProductPackaging]) VALUES (@ProductPackaging)", scConnection, Nothing)
                SqlCmd.Parameters.Add("@ProductPackaging", SqlDbType.NVarChar).Value = strProductPackaging
                SqlCmd.ExecuteNonQuery()
            End Using
            ' Runs on the same connection right after the INSERT so @@Identity is that row's key.
            ' CType converts the returned numeric to Integer.
            Using SQLCmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                Dim intID As Integer
                intID = CType(SQLCmd.ExecuteScalar, Integer)
                intRet = intID
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductPackaging.Insert: Error inserting record to table ""ProductPackaging"": " & ex.Message, ex)
        End Try
        Return intRet
    End Function
    ''' <summary>
    ''' Used when the packaging ID must be kept. IDENTITY_INSERT is turned on around the explicit
    ''' insert and off afterwards, because only one table per session may have it on.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal intProductPackagingID As Integer, ByVal strProductPackaging As String)
        Try
            Using SqlCmd As SqlCommand = SqlCommandFactory.Create(
                    "SET IDENTITY_INSERT [ProductPackaging] ON;" &
                    " INSERT INTO [ProductPackaging] ([ProductPackagingID], [ProductPackaging]) VALUES (@ProductPackagingID, @ProductPackaging);" &
                    " SET IDENTITY_INSERT [ProductPackaging] OFF;", scConnection, Nothing)
                SqlCmd.Parameters.Add("@ProductPackagingID", SqlDbType.Int).Value = intProductPackagingID
                SqlCmd.Parameters.Add("@ProductPackaging", SqlDbType.NVarChar).Value = strProductPackaging
                SqlCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductPackaging.Insert: Error inserting record to table ""ProductPackaging"": " & ex.Message, ex)
        End Try
    End Sub
End Class
End Namespace
