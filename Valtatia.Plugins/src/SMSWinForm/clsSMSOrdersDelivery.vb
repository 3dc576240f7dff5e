' Reads and adds order delivery details in the OrdersDelivery table. GetDataSet builds a SELECT
' over a fixed column list, with a WHERE clause made from the parameters the caller passes, one
' equality test per parameter. InsertOrderDelivery writes one row inside the caller's transaction
' under a key generated on the client, so the key is known without reading it back. Both methods
' rewrap any failure as an ApplicationException with the original as InnerException.
Imports System.Data.SqlClient


Namespace SMSWinForm
  Public Class clsSMSOrdersDelivery

#Region "General Methods: Parameterless"

    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ParamArray aspParams() As SqlParameter) As DataSet

      '-- retrieves data from the OrdersDelivery table based on the supplied parameters
      '-- only "=" conditions combined using "AND"
      '-- can be called as follows: GetDataSet(.Parameters.Add("@columnName", ...)
      Try

        '-- build up the command-text
        Dim strSQLCmdText As String, asfTemp As SqlClient.SqlParameter
        Dim aliFilters As New List(Of String)

        '-- start with basic skeleton
        strSQLCmdText = "SELECT " & _
            "[OrderDeliveryID], " & _
            "[OrderID], " & _
            "[OnlineOrderID], " & _
            "[OrderDeliveryEmail], " & _
            "[OrderDeliveryCompanyName], " & _
            "[OrderDeliveryFirstName], " & _
            "[OrderDeliveryLastName], " & _
            "[OrderDeliveryAddress1], " & _
            "[OrderDeliveryAddress2], " & _
            "[OrderDeliveryCity], " & _
            "[OrderDeliveryState], " & _
            "[OrderDeliveryCountry], " & _
            "[OrderDeliveryPostcode], " & _
            "[OrderDeliveryPhone], " & _
            "[OrderDeliveryAllowMarketing] " & _
            "FROM [OrdersDelivery]"

        '-- build up the WHERE-part of the command-text
        For Each asfTemp In aspParams
          If Not asfTemp.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & asfTemp.ParameterName)
          ' Trim strips @ from both ends of the name. The names are placed in the SQL text as they
          ' are, while the values travel only as parameters.
          aliFilters.Add("[" & asfTemp.ParameterName.Trim(New Char() {"@"c}) & "] = " & asfTemp.ParameterName)
        Next

        '-- add WHERE-clause (if any) to command-text
        If aliFilters.Count > 0 Then strSQLCmdText = strSQLCmdText & " WHERE " & Join(aliFilters.ToArray, " AND ")

        '-- initialise command and fill its parameters
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQLCmdText, scConnection, Nothing)
          ' The caller's parameter objects are attached as they are, so they must not already
          ' belong to another command's collection.
          sqlCmd.Parameters.AddRange(aspParams)

          '-- initialise and fill data-adapter and dataset
          Using sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)
            GetDataSet = New DataSet
            ' Fill opens a closed connection for the duration of the read and closes it
            ' afterwards, so GetDataSet works whether or not the connection is open.
            sqlDa.Fill(GetDataSet, "OrdersDelivery")
          End Using
        End Using
        '-- end using
      Catch ex As Exception
        Throw New ApplicationException( _
         "clsSMSOrdersDelivery.GetDataSet: Error retrieving data from table ""OrdersDelivery"": " & ex.Message, ex)
      End Try

    End Function

    ''' <summary>
    ''' The row joins stTransaction, so it is committed or rolled back together with the caller's
    ''' other work on that transaction. The connection must be the one that transaction belongs to.
    ''' </summary>
    Friend Shared Function InsertOrderDelivery( _
         ByVal scConnection As SqlConnection, _
         ByVal stTransaction As SqlTransaction, _
         ByVal intOrderID As Integer, _
         ByVal lngOnlineOrderID As Long?, _
         ByVal strOrderDeliveryEmail As String, _
         ByVal strOrderDeliveryCompanyName As String, _
         ByVal strOrderDeliveryFirstName As String, _
         ByVal strOrderDeliveryLastName As String, _
         ByVal strOrderDeliveryAddress1 As String, _
         ByVal strOrderDeliveryAddress2 As String, _
         ByVal strOrderDeliveryCity As String, _
         ByVal strOrderDeliveryState As String, _
         ByVal strOrderDeliveryCountry As String, _
         ByVal strOrderDeliveryPostcode As String, _
         ByVal strOrderDeliveryPhone As String, _
         ByVal blnOrderDeliveryAllowMarketing As Boolean _
         ) As Guid

      Try
        Dim strSqlStatement As String = _
             "INSERT INTO [OrdersDelivery] " & _
             "([OrderDeliveryID], [OrderID], [OnlineOrderID], [OrderDeliveryEmail], " & _
             "[OrderDeliveryCompanyName], [OrderDeliveryFirstName], [OrderDeliveryLastName], [OrderDeliveryAddress1], [OrderDeliveryAddress2]," & _
             " [OrderDeliveryCity], [OrderDeliveryState], [OrderDeliveryCountry], " & _
             "[OrderDeliveryPostcode], [OrderDeliveryPhone], [OrderDeliveryAllowMarketing]" & _
             ") " & _
             "VALUES " & _
             "(@OrderDeliveryID, @OrderID, @OnlineOrderID, @OrderDeliveryEmail, " & _
             "@OrderDeliveryCompanyName, @OrderDeliveryFirstName, @OrderDeliveryLastName, @OrderDeliveryAddress1, @OrderDeliveryAddress2," & _
             " @OrderDeliveryCity, @OrderDeliveryState, @OrderDeliveryCountry," & _
             " @OrderDeliveryPostcode, @OrderDeliveryPhone, @OrderDeliveryAllowMarketing" & _
             ")"
        ' The key is created here rather than by the database, and it is returned so the caller
        ' can refer to the new row at once.
        Dim guidNew As Guid = Guid.NewGuid
        Using sqlCmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSqlStatement, scConnection, stTransaction)
          sqlCmd.Parameters.Add("@OrderDeliveryID", SqlDbType.UniqueIdentifier).Value = guidNew
          sqlCmd.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID
          ' An empty lngOnlineOrderID is stored as NULL rather than as a number.
          If Not lngOnlineOrderID.HasValue Then
            sqlCmd.Parameters.Add("@OnlineOrderID", SqlDbType.BigInt).Value = DBNull.Value
          Else
            sqlCmd.Parameters.Add("@OnlineOrderID", SqlDbType.BigInt).Value = lngOnlineOrderID
          End If
          sqlCmd.Parameters.Add("@OrderDeliveryEmail", SqlDbType.NVarChar).Value = strOrderDeliveryEmail
          sqlCmd.Parameters.Add("@OrderDeliveryCompanyName", SqlDbType.NVarChar).Value = strOrderDeliveryCompanyName
          sqlCmd.Parameters.Add("@OrderDeliveryFirstName", SqlDbType.NVarChar).Value = strOrderDeliveryFirstName
          sqlCmd.Parameters.Add("@OrderDeliveryLastName", SqlDbType.NVarChar).Value = strOrderDeliveryLastName
          sqlCmd.Parameters.Add("@OrderDeliveryAddress1", SqlDbType.NVarChar).Value = strOrderDeliveryAddress1
          sqlCmd.Parameters.Add("@OrderDeliveryAddress2", SqlDbType.NVarChar).Value = strOrderDeliveryAddress2
          sqlCmd.Parameters.Add("@OrderDeliveryCity", SqlDbType.NVarChar).Value = strOrderDeliveryCity
          sqlCmd.Parameters.Add("@OrderDeliveryState", SqlDbType.NVarChar).Value = strOrderDeliveryState
          sqlCmd.Parameters.Add("@OrderDeliveryCountry", SqlDbType.NVarChar).Value = strOrderDeliveryCountry
          sqlCmd.Parameters.Add("@OrderDeliveryPostcode", SqlDbType.NVarChar).Value = strOrderDeliveryPostcode
          sqlCmd.Parameters.Add("@OrderDeliveryPhone", SqlDbType.NVarChar).Value = strOrderDeliveryPhone
          sqlCmd.Parameters.Add("@OrderDeliveryAllowMarketing", SqlDbType.Bit).Value = blnOrderDeliveryAllowMarketing
          sqlCmd.ExecuteNonQuery()
        End Using
        Return guidNew
      Catch ex As Exception
        Throw New ApplicationException("clsSMSOrdersDelivery.Insert: Error inserting record to table ""OrdersDelivery"": " & ex.Message, ex)
      End Try

    End Function

#End Region

  End Class
End Namespace
