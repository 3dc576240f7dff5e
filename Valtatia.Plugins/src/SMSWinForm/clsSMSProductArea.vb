' Finds and creates ProductArea rows through a caller-owned open connection. GetFirstID returns
' the lowest ID. GetID searches active rows by exact description and can create a missing one
' through the Insert function, which returns the identity read back with @@Identity. Both lookups
' signal "not found" with -1. The Insert Sub writes a row under an ID chosen by the caller.
Imports System.Data.SqlClient
Namespace SMSWinForm
Public Class clsSMSProductArea
    Friend Shared Function GetFirstID(ByVal cnn As SqlConnection) As Integer
        Dim intRet As Integer
        intRet = -1
        ' TOP (1) after ORDER BY ProductAreaID picks the lowest ID and ignores ProductAreaActive.
        ' With no rows, the loop never runs and -1 comes back.
        Dim cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT TOP (1) ProductAreaID FROM ProductArea ORDER BY ProductAreaID", cnn, Nothing)
        Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
            Do While reader.Read()
                intRet = CInt(reader.Item(0))
            Loop
            reader.Close()
        End Using
        Return intRet
    End Function
    ''' <summary>
    ''' Only active rows count, and the last matching row read is returned. If nothing matches and
    ''' blnForceInsert is True, the description is inserted as an active area and the new ID
    ''' replaces the -1.
    ''' </summary>
    Friend Shared Function GetID(ByVal sqlConn As SqlClient.SqlConnection, ByVal strProductAreaDescription As String, Optional ByVal blnForceInsert As Boolean = False) As Integer
        Dim intRet As Integer
        intRet = -1
        Using sqlCmdProductArea As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT ProductAreaID FROM ProductArea WHERE (ProductAreaDescription = @ProductAreaDescription) AND ProductAreaActive=1", sqlConn, Nothing)
            sqlCmdProductArea.Parameters.AddWithValue("@ProductAreaDescription", strProductAreaDescription).Value = strProductAreaDescription
            Dim reader As SqlClient.SqlDataReader
            reader = sqlCmdProductArea.ExecuteReader()
            Do While reader.Read()
                intRet = CInt(reader.Item(0))
            Loop
            ' Closing the reader first is required: Insert issues further commands on sqlConn,
            ' which cannot run while a reader is still open on it without multiple active result
            ' sets.
            reader.Close()
            If intRet = -1 And blnForceInsert = True Then
                intRet = Insert(sqlConn, strProductAreaDescription, True)
            End If
        End Using
        Return intRet
    End Function
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal strProductAreaDescription As String, ByVal blnProductAreaActive As Boolean) As Integer
        Dim intRet As Integer
        intRet = -1
        Try
            Using SqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [ProductArea] ([ProductAreaDescription], [ProductAreaActive]) VALUES (@ProductAreaDescription, @ProductAreaActive)", scConnection, Nothing)
                SqlCmd.Parameters.Add("@ProductAreaDescription", SqlDbType.NVarChar).Value = strProductAreaDescription
                SqlCmd.Parameters.Add("@ProductAreaActive", SqlDbType.Bit).Value = blnProductAreaActive
                SqlCmd.ExecuteNonQuery()
            End Using
            ' @@Identity is scoped to the connection's session, so this has to stay on
            ' scConnection and run directly after the INSERT.
            Using SQLCmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                Dim intID As Integer
                intID = SQLCmd.ExecuteScalar
                intRet = intID
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductArea.Insert: Error inserting record to table ""ProductArea"": " & ex.Message, ex)
        End Try
        Return intRet
    End Function
    ''' <summary>
    ''' Overload used when the ID must be preserved. IDENTITY_INSERT is switched on for the explicit
    ''' value and off again in the same batch, since only one table per session may have it on at a
    ''' time.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal intProductAreaID As Integer, ByVal strProductAreaDescription As String, ByVal blnProductAreaActive As Boolean)
        Try
            Using SqlCmd As SqlCommand = SqlCommandFactory.Create(
"SET IDENTITY_INSERT [ProductArea] ON;" &
" INSERT INTO [ProductArea] ([ProductAreaID], [ProductAreaDescription], [ProductAreaActive]) VALUES (@ProductAreaID, @ProductAreaDescription, @ProductAreaActive)" &
" SET IDENTITY_INSERT [ProductArea] OFF;", scConnection, Nothing)
                SqlCmd.Parameters.Add("@ProductAreaID", SqlDbType.Int).Value = intProductAreaID
                SqlCmd.Parameters.Add("@ProductAreaDescription", SqlDbType.NVarChar).Value = strProductAreaDescription
                SqlCmd.Parameters.Add("@ProductAreaActive", SqlDbType.Bit).Value = blnProductAreaActive
                SqlCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductArea.Insert: Error inserting record to table ""ProductArea"": " & ex.Message, ex)
        End Try
    End Sub
End Class
End Namespace
