' Reads and maintains the product lines of order templates in OrderTemplatesDetails, whose rows
' are keyed by the pair OrderTemplateID and ProductID. The two readers return a DataTable of lines
' joined to Product for its weight-based flag and cost, selected either by template ID or by
' company and template description. The writers let a caller keep a template in step with a list
' of products: DeleteIrrelevantProducts drops lines outside the list, and Insert or one of the two
' Update overloads writes the rest. The writers run commands directly, so the connection must
' already be open; errors other than a thread abort come back as ApplicationException.
Imports System.Data.SqlClient

Namespace SMSWinForm
  Public Class clsSMSOrderTemplateDetails

    ''' <summary>
    ''' Lines come back in their OrderTemplatesOrder sequence. The inner join leaves out any line
    ''' whose ProductID has no Product row, and an unknown template ID gives an empty table rather
    ''' than an error.
    ''' </summary>
    Friend Shared Function GetOrderTemplateDetails(ByVal sqlConn As SqlConnection, ByVal intOrderTemplateID As Integer) As DataTable
      Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
        "SELECT OrderTemplatesDetails.OrderTemplateID, OrderTemplatesDetails.ProductID, OrderTemplatesDetails.OrderTemplateQty, " &
        "OrderTemplatesDetails.OrderTemplatePrice, OrderTemplatesDetails.OrderTemplateNote , OrderTemplatesDetails.OrderTemplateItemType, OrderTemplatesDetails.OrderTemplatesOrder, " &
        "Product.ProductWeightBased, Product.ProductCost " &
        " FROM OrderTemplatesDetails INNER JOIN Product ON OrderTemplatesDetails.ProductID = Product.ProductID " &
        "WHERE OrderTemplateID=@OrderTemplateID " &
        "ORDER BY OrderTemplatesDetails.OrderTemplateID, OrderTemplatesDetails.OrderTemplatesOrder", sqlConn, Nothing)
        sqlCmd.Parameters.Add(New SqlParameter("@OrderTemplateID", intOrderTemplateID))
        Dim sqlDa As New SqlDataAdapter(sqlCmd)
        GetOrderTemplateDetails = New DataTable("OrderTemplateDetails")
        ' SqlDataAdapter.Fill opens the connection itself if it is closed and closes it again
        ' afterwards, so this reader also works on a closed connection.
        sqlDa.Fill(GetOrderTemplateDetails)
      End Using
    End Function

    ''' <summary>
    ''' Only active templates of the given company qualify. The stored description is trimmed but
    ''' the parameter is not, so a name with leading or trailing spaces finds nothing. If several
    ''' active templates share the name, all their lines come back, grouped by template ID.
    ''' </summary>
    Friend Shared Function GetOrderTemplateDetailsByName(ByVal sqlConn As SqlConnection, ByVal lngCompanyID As Long, ByVal strOrderTemplateName As String) As DataTable
      Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
       "SELECT OrderTemplatesDetails.OrderTemplateID, OrderTemplatesDetails.ProductID, OrderTemplatesDetails.OrderTemplateQty, " &
       "OrderTemplatesDetails.OrderTemplatePrice, OrderTemplatesDetails.OrderTemplateNote , OrderTemplatesDetails.OrderTemplateItemType, OrderTemplatesDetails.OrderTemplatesOrder, " &
       "Product.ProductWeightBased, Product.ProductCost " &
       " FROM OrderTemplatesDetails INNER JOIN Product ON OrderTemplatesDetails.ProductID = Product.ProductID " &
       "INNER JOIN OrderTemplates ON OrderTemplatesDetails.OrderTemplateID = OrderTemplates.OrderTemplateID " &
       "WHERE  OrderTemplates.CompanyID = @CompanyID AND OrderTemplates.OrderTemplateActive = 1 AND TRIM(OrderTemplates.OrderTemplateDescription) = @OrderTemplateDescription " &
       "ORDER BY OrderTemplatesDetails.OrderTemplateID, OrderTemplatesDetails.OrderTemplatesOrder", sqlConn, Nothing)
        sqlCmd.Parameters.Add(New SqlParameter("@OrderTemplateDescription", strOrderTemplateName))
        sqlCmd.Parameters.Add(New SqlParameter("@CompanyID", lngCompanyID))
        Dim sqlDa As New SqlDataAdapter(sqlCmd)
        GetOrderTemplateDetailsByName = New DataTable("OrderTemplateDetails")
        sqlDa.Fill(GetOrderTemplateDetailsByName)
      End Using
    End Function

#Region "Insert, Delete, Update: Parameterless"

    Friend Shared Sub DeleteIrrelevantProducts(ByVal sqlConn As SqlConnection, ByVal intOrderTemplateID As Integer, ByVal lstRetainProductIDs As List(Of String))
      Try
        '-- one parameter per retained product
        Dim lstParamNames As New List(Of String)
        ' Each ID gets its own numbered parameter name, so the values travel as parameters and are
        ' never spliced into the SQL text.
        For intIndex As Integer = 0 To lstRetainProductIDs.Count - 1
          lstParamNames.Add("@RetainProductID" & intIndex.ToString)
        Next

        '-- Delete those that do not appear in the order anymore
        Dim strDeleteStatement As String = _
            "DELETE FROM [OrderTemplatesDetails] " & _
            "WHERE [OrderTemplateID] = @OrderTemplateID " & _
            "AND [ProductID] NOT IN (" & String.Join(",", lstParamNames) & ")"
        Using sqlCmd As New SqlCommand(strDeleteStatement, sqlConn)
          sqlCmd.Parameters.AddWithValue("@OrderTemplateID", intOrderTemplateID)
          For intIndex As Integer = 0 To lstRetainProductIDs.Count - 1
            sqlCmd.Parameters.AddWithValue(lstParamNames(intIndex), lstRetainProductIDs(intIndex))
          Next
          sqlCmd.ExecuteNonQuery()
        End Using
      Catch ex As System.Threading.ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException( _
          "clsSMSOrderTemplatesDetails.DeleteIrrelevantProducts: Error deleting data from table ""OrderTemplatesDetails"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Adds one line. Quantity and price are sent as Money, which stores four decimal places. A
    ''' Nothing item type or an empty sort order is stored as NULL.
    ''' </summary>
    Friend Shared Sub Insert( _
       ByVal scConnection As SqlConnection, _
       ByVal intOrderTemplateID As Integer, _
       ByVal intProductID As Integer, _
       ByVal decOrderTemplateQty As Decimal, _
       ByVal decOrderTemplatePrice As Decimal, _
       ByVal strOrderTemplateNote As String, _
       ByVal strOrderTemplateItemType As String, _
       ByVal intOrderTemplatesOrder As Integer?)

      Try
        Dim strSQLStatement As String = _
            "INSERT INTO [OrderTemplatesDetails] " & _
            "([OrderTemplateID], [ProductID], [OrderTemplateQty], [OrderTemplatePrice], [OrderTemplateNote], [OrderTemplateItemType], [OrderTemplatesOrder]" & _
            ") " & _
            "VALUES " & _
            "(@OrderTemplateID, @ProductID, @OrderTemplateQty, @OrderTemplatePrice, @OrderTemplateNote, @OrderTemplateItemType, @OrderTemplatesOrder" & _
            ")"
        Using sqlCmd As New SqlClient.SqlCommand(strSQLStatement, scConnection)
          sqlCmd.Parameters.Add("@OrderTemplateID", SqlDbType.Int).Value = intOrderTemplateID
          sqlCmd.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID
          sqlCmd.Parameters.Add("@OrderTemplateQty", SqlDbType.Money).Value = decOrderTemplateQty
          sqlCmd.Parameters.Add("@OrderTemplatePrice", SqlDbType.Money).Value = decOrderTemplatePrice
          sqlCmd.Parameters.Add("@OrderTemplateNote", SqlDbType.NVarChar).Value = strOrderTemplateNote
          If strOrderTemplateItemType Is Nothing Then
            sqlCmd.Parameters.Add("@OrderTemplateItemType", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            sqlCmd.Parameters.Add("@OrderTemplateItemType", SqlDbType.NVarChar).Value = strOrderTemplateItemType
          End If
          If Not intOrderTemplatesOrder.HasValue Then
            sqlCmd.Parameters.Add("@OrderTemplatesOrder", SqlDbType.Int).Value = DBNull.Value
          Else
            sqlCmd.Parameters.Add("@OrderTemplatesOrder", SqlDbType.Int).Value = intOrderTemplatesOrder
          End If
          sqlCmd.ExecuteNonQuery()
        End Using
      Catch ex As System.Threading.ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException( _
            "clsSMSOrderTemplatesDetails.Insert: Error inserting record to table ""OrderTemplatesDetails"": " & ex.Message, ex)
      End Try

    End Sub

    Friend Shared Sub Update( _
        ByVal scConnection As SqlConnection, _
        ByVal intOrderTemplateID As Integer, _
        ByVal intProductID As Integer, _
        ParamArray aspParams As SqlParameter() _
        )
      Dim alsUpdateConditions As New List(Of String)

      Try
        '-- build up Set-Values part of command-text
        For Each sfTemp As SqlClient.SqlParameter In aspParams
          If Not sfTemp.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sfTemp.ParameterName)
          ' TrimStart removes every leading @ to get the column name, while the full name stays in
          ' place as the placeholder.
          alsUpdateConditions.Add("[" & sfTemp.ParameterName.TrimStart(New Char() {"@"c}) & "] = " & sfTemp.ParameterName)
        Next

        '-- build the Where-clause from the key/product array
        Dim strSQLUpdate As String = "UPDATE [OrderTemplatesDetails] SET " & String.Join(", ", alsUpdateConditions.ToArray) & " " & _
            "WHERE [OrderTemplateID] = @OrderTemplateID " & _
            "AND [ProductID] = @ProductID"

        '-- do the update
        Using sfCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQLUpdate, scConnection)
          sfCmd.Parameters.Add("@OrderTemplateID", System.Data.SqlDbType.Int).Value = intOrderTemplateID
          sfCmd.Parameters.Add("@ProductID", System.Data.SqlDbType.Int).Value = intProductID
          sfCmd.Parameters.AddRange(aspParams)
          sfCmd.ExecuteNonQuery()
        End Using
      Catch ex As System.Threading.ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException("clsSMSOrderTemplatesDetails.Update: Error updating record in table ""OrderTemplatesDetails"": " & ex.Message, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Overwrites all five editable fields of the line keyed by template and product, with the same
    ''' NULL handling as Insert. If no line matches, nothing changes and no error is raised.
    ''' </summary>
    Friend Shared Sub Update( _
        ByVal scConnection As SqlConnection, _
        ByVal intOrderTemplateID As Integer, _
        ByVal intProductID As Integer, _
        ByVal decOrderTemplateQty As Decimal, _
       ByVal decOrderTemplatePrice As Decimal, _
       ByVal strOrderTemplateNote As String, _
       ByVal strOrderTemplateItemType As String, _
       ByVal intOrderTemplatesOrder As Integer?)
      Try
        Dim strSQLStatement As String = _
            "UPDATE [OrderTemplatesDetails] SET " & _
            "[OrderTemplateQty] = @OrderTemplateQty, [OrderTemplatePrice] = @OrderTemplatePrice, [OrderTemplateNote] = @OrderTemplateNote, [OrderTemplateItemType] = @OrderTemplateItemType, [OrderTemplatesOrder] = @OrderTemplatesOrder " & _
            "WHERE [OrderTemplateID] = @OrderTemplateID " & _
            "AND [ProductID] = @ProductID"
        Using sqlCmd As New SqlClient.SqlCommand(strSQLStatement, scConnection)
          sqlCmd.Parameters.Add("@OrderTemplateID", SqlDbType.Int).Value = intOrderTemplateID
          sqlCmd.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID
          sqlCmd.Parameters.Add("@OrderTemplateQty", SqlDbType.Money).Value = decOrderTemplateQty
          sqlCmd.Parameters.Add("@OrderTemplatePrice", SqlDbType.Money).Value = decOrderTemplatePrice
          sqlCmd.Parameters.Add("@OrderTemplateNote", SqlDbType.NVarChar).Value = strOrderTemplateNote
          If strOrderTemplateItemType Is Nothing Then
            sqlCmd.Parameters.Add("@OrderTemplateItemType", SqlDbType.NVarChar).Value = DBNull.Value
          Else
            sqlCmd.Parameters.Add("@OrderTemplateItemType", SqlDbType.NVarChar).Value = strOrderTemplateItemType
          End If
          If Not intOrderTemplatesOrder.HasValue Then
            sqlCmd.Parameters.Add("@OrderTemplatesOrder", SqlDbType.Int).Value = DBNull.Value
          Else
            sqlCmd.Parameters.Add("@OrderTemplatesOrder", SqlDbType.Int).Value = intOrderTemplatesOrder
          End If
          sqlCmd.ExecuteNonQuery()
        End Using
      Catch ex As System.Threading.ThreadAbortException
        Throw
      Catch ex As Exception
        Throw New ApplicationException( _
          "clsSMSOrderTemplatesDetails.Update: Error updating record in table ""OrderTemplatesDetails"": " & ex.Message, ex)
      End Try

    End Sub

#End Region

  End Class
End Namespace
