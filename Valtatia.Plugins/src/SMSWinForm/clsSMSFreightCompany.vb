' Looks up and creates FreightCompany rows over an open SqlConnection supplied by the caller.
' GetFirstID and GetID report a miss as -1. GetID can fall back to the value-returning Insert,
' which adds an active row and reads its new key back with @@Identity. The Sub overload of Insert
' stores a caller-chosen ID instead.
Imports System.Data.SqlClient
Namespace SMSWinForm
Public Class clsSMSFreightCompany
    Friend Shared Function GetFirstID(ByVal cnn As SqlConnection) As Integer
        Dim intRet As Integer
        intRet = -1
        ' Ordering by ID before TOP (1) returns the smallest ID, whether or not that row is
        ' active. An empty table reads no rows, so the result stays -1.
        Dim cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT TOP (1) FreightCompanyID FROM FreightCompany ORDER BY FreightCompanyID", cnn, Nothing)
        Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
            Do While reader.Read()
                intRet = CInt(reader.Item(0))
            Loop
            reader.Close()
        End Using
        Return intRet
    End Function
    ''' <summary>
    ''' Matches the description exactly and only among active rows. If several rows match, the last
    ''' one read wins. When blnForceInsert is True and nothing matches, a new active row is inserted
    ''' and its identity is returned instead of -1.
    ''' </summary>
    Friend Shared Function GetID(ByVal sqlConn As SqlClient.SqlConnection, ByVal strFreightCompanyDescription As String, Optional ByVal blnForceInsert As Boolean = False) As Integer
        Dim intRet As Integer
        intRet = -1
        Using sqlCmdFreightCompany As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT FreightCompanyID FROM FreightCompany WHERE (FreightCompanyDescription = @FreightCompanyDescription) AND FreightCompanyActive=1", sqlConn, Nothing)
            sqlCmdFreightCompany.Parameters.AddWithValue("@FreightCompanyDescription", strFreightCompanyDescription).Value = strFreightCompanyDescription
            Dim reader As SqlClient.SqlDataReader
            reader = sqlCmdFreightCompany.ExecuteReader()
            Do While reader.Read()
                intRet = CInt(reader.Item(0))
            Loop
            ' The reader has to be closed before Insert runs another command on the same
            ' connection. A SqlConnection allows only one open reader unless multiple active
            ' result sets are enabled.
            reader.Close()
            If intRet = -1 And blnForceInsert = True Then
                intRet = Insert(sqlConn, strFreightCompanyDescription, True)
            End If
        End Using
        Return intRet
    End Function
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal strFreightCompanyDescription As String, ByVal blnFreightCompanyActive As Boolean) As Integer
        Dim intRet As Integer
        intRet = -1
        Try
            Using SqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [FreightCompany] ([FreightCompanyDescription], [FreightCompanyActive]) VALUES (@FreightCompanyDescription, @FreightCompanyActive)", scConnection, Nothing)
                SqlCmd.Parameters.Add("@FreightCompanyDescription", SqlDbType.NVarChar).Value = strFreightCompanyDescription
                SqlCmd.Parameters.Add("@FreightCompanyActive", SqlDbType.Bit).Value = blnFreightCompanyActive
                SqlCmd.ExecuteNonQuery()
            End Using
            ' @@Identity gives the last identity generated in this connection's session, so it
            ' must follow the INSERT on the same connection. The numeric it returns is converted
            ' to Integer on assignment.
            Using SQLCmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                Dim intID As Integer
                intID = SQLCmd.ExecuteScalar
                intRet = intID
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSFreightCompany.Insert: Error inserting record to table ""FreightCompany"": " & ex.Message, ex)
        End Try
        Return intRet
    End Function
    ''' <summary>
    ''' Takes the ID explicitly. IDENTITY_INSERT lets that value go into the identity column, and
    ''' the batch turns it OFF again because SQL Server allows it ON for only one table per session.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal intFreightCompanyID As Integer, ByVal strFreightCompanyDescription As String, ByVal blnFreightCompanyActive As Boolean)
        Try
            Using SqlCmd As SqlCommand = SqlCommandFactory.Create(
"SET IDENTITY_INSERT [FreightCompany] ON;" &
" INSERT INTO [FreightCompany] ([FreightCompanyID], [FreightCompanyDescription], [FreightCompanyActive]) VALUES (@FreightCompanyID, @FreightCompanyDescription, @FreightCompanyActive)" &
" SET IDENTITY_INSERT [FreightCompany] OFF;", scConnection, Nothing)
                SqlCmd.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = intFreightCompanyID
                SqlCmd.Parameters.Add("@FreightCompanyDescription", SqlDbType.NVarChar).Value = strFreightCompanyDescription
                SqlCmd.Parameters.Add("@FreightCompanyActive", SqlDbType.Bit).Value = blnFreightCompanyActive
                SqlCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSFreightCompany.Insert: Error inserting record to table ""FreightCompany"": " & ex.Message, ex)
        End Try
    End Sub
End Class
End Namespace
