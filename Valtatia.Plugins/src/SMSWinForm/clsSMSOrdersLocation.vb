' Resolves and adds OrdersLocation rows on an open connection passed in by the caller. GetID
' returns -1 when no description matches and never inserts, so a miss needs a separate Insert
' call. Insert adds the row and returns its generated key via @@Identity.
Imports System.Data.SqlClient
Namespace SMSWinForm
Public Class clsSMSOrdersLocation
    Friend Shared Function GetID(ByVal cnn As SqlConnection, ByVal strLocation As String) As Integer
        Dim intRet As Integer
        intRet = -1
        ' With LIKE, % and _ in strLocation act as wildcards. The active flag is not checked, and
        ' when several rows match, the last one read is returned.
        Dim cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT OrdersLocationID FROM OrdersLocation WHERE (OrdersLocationDescription LIKE @OrdersLocationDescription)", cnn, Nothing)
        cmd.Parameters.AddWithValue("@OrdersLocationDescription", strLocation).Value = strLocation
        Dim reader As SqlClient.SqlDataReader
        reader = cmd.ExecuteReader()
        Do While reader.Read()
            intRet = CInt(reader.Item(0))
        Loop
        reader.Close()
        Return intRet
    End Function
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal strOrdersLocationDescription As String, ByVal blnOrdersLocationActive As Boolean) As Integer
        Dim intRet As Integer
        Try
            Using SqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [OrdersLocation] ([OrdersLocationDescription], [OrdersLocationActive]) VALUES (@OrdersLocationDescription, @OrdersLocationActive)", scConnection, Nothing)
                SqlCmd.Parameters.Add("@OrdersLocationDescription", SqlDbType.NVarChar).Value = strOrdersLocationDescription
                SqlCmd.Parameters.Add("@OrdersLocationActive", SqlDbType.Bit).Value = blnOrdersLocationActive
                SqlCmd.ExecuteNonQuery()
            End Using
            ' Executed on the same connection immediately after the INSERT so that @@Identity
            ' reports that row's key. The result is converted to Integer on assignment.
            Using SQLCmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                Dim intID As Integer
                intID = SQLCmd.ExecuteScalar
                intRet = intID
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSOrdersLocation.Insert: Error inserting record to table ""OrdersLocation"": " & ex.Message, ex)
        End Try
        Return intRet
    End Function
End Class
End Namespace
