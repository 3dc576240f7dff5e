' Reads and writes OrderTemplates rows on a connection the caller has already opened.
' GetActiveStandingOrders fills a DataTable of active templates joined to their company.
' GetOrderTemplateIDByName maps a description to an active template ID, using -1 for no match.
' Insert adds a template and returns the key read back through @@Identity. Insert and the name
' lookup build plain SqlCommand objects, while the DataTable query goes through SqlCommandFactory.
Imports System.Data.SqlClient
Imports Valtatia.Plugins.SMSWinForm
Namespace SMSWinForm
Public Class clsSMSOrderTemplates

    ''' <summary>
    ''' A template qualifies only if it is active, has a non-null CompanyID with a matching Company
    ''' row (because of the inner join), and has at least one weekday flag set. For example, a
    ''' template with only OrderTemplateWed=1 is returned, while one with all seven flags at 0 is
    ''' not.
    ''' </summary>
    Friend Shared Function GetActiveStandingOrders(ByVal sqlConn As SqlConnection) As DataTable
        Dim dt As DataTable
        Using sqlCmdOrderTemplates As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT " &
                                                            "OrderTemplates.OrderTemplateID, " &
                                                            "OrderTemplates.CompanyID, " &
                                                            "Company.CompanyName, " &
                                                            "OrderTemplates.OrderTemplateDescription  , OrderTemplateSun, OrderTemplateMon, OrderTemplateTue, OrderTemplateWed, OrderTemplateThu, OrderTemplateFri, OrderTemplateSat  , OrderTemplateOrderNo, OrderTemplateOrderInstructions, OrderTemplateOrderNote " &
                                                            "FROM OrderTemplates INNER JOIN Company ON OrderTemplates.CompanyID = Company.CompanyID " &
                                                            "WHERE (OrderTemplateActive = 1) AND OrderTemplates.CompanyID IS NOT NUll AND (OrderTemplateSun=1 OR OrderTemplateMon=1 OR OrderTemplateTue=1 OR  OrderTemplateWed=1 OR  OrderTemplateThu=1 OR OrderTemplateFri=1 OR OrderTemplateSat=1)", sqlConn, Nothing)
            Dim da As New SqlClient.SqlDataAdapter(sqlCmdOrderTemplates)
            dt = New DataTable("OrderTemplates")
            ' Fill leaves an already open connection open. It only opens and closes the connection
            ' itself when it was closed.
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Friend Shared Function GetOrderTemplateIDByName(ByVal sqlConn As SqlClient.SqlConnection, strOrderTemplateName As String) As Integer
        Dim intRet As Integer = -1
        Dim strSQL As String
        strSQL = "SELECT OrderTemplateID FROM OrderTemplates " &
                "WHERE OrderTemplateActive=1 AND TRIM(OrderTemplateDescription) = @OrderTemplateDescription"

        Using sqlCmdOrderTemplates As New SqlClient.SqlCommand(strSQL, sqlConn)
            sqlCmdOrderTemplates.Parameters.AddWithValue("@OrderTemplateDescription", strOrderTemplateName)
            ' ExecuteScalar yields the first column of the first row, or Nothing when no active
            ' row matches. -1 is handed to ParseInteger as the fallback value.
            intRet = clsGeneralMethods.ParseInteger(sqlCmdOrderTemplates.ExecuteScalar, -1)
        End Using
        Return intRet
    End Function

    ''' <summary>
    ''' When the nullable CompanyID and OrderTemplateAll have no value, they are sent as DBNull so
    ''' the columns are stored as SQL NULL rather than 0 or False. A template inserted without a
    ''' company never appears in GetActiveStandingOrders.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection,
ByVal blnOrderTemplateActive As Boolean, ByVal strOrderTemplateDescription As String, ByVal intCompanyID As Nullable(Of Integer), ByVal blnOrderTemplateAll As Nullable(Of Boolean)) As Integer
        Dim intRet As Integer
        Try
            Dim strSQL As String = "INSERT INTO [OrderTemplates] ([OrderTemplateActive], [OrderTemplateDescription], [CompanyID], [OrderTemplateAll]) VALUES (@OrderTemplateActive, @OrderTemplateDescription, @CompanyID, @OrderTemplateAll)"
            Using sqlCmdInsert As New SqlClient.SqlCommand(strSQL, scConnection)
                sqlCmdInsert.Parameters.Add("@OrderTemplateActive", SqlDbType.Bit).Value = blnOrderTemplateActive
                sqlCmdInsert.Parameters.Add("@OrderTemplateDescription", SqlDbType.NVarChar).Value = strOrderTemplateDescription
                If intCompanyID Is Nothing Then
                    sqlCmdInsert.Parameters.Add("@CompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlCmdInsert.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID
                End If
                If blnOrderTemplateAll Is Nothing Then
                    sqlCmdInsert.Parameters.Add("@OrderTemplateAll", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCmdInsert.Parameters.Add("@OrderTemplateAll", SqlDbType.Bit).Value = blnOrderTemplateAll
                End If
                sqlCmdInsert.ExecuteNonQuery()
            End Using
            ' Runs on the same connection straight after the INSERT so that @@Identity reflects
            ' the key that insert generated.
            Using SQLCmd As New SqlClient.SqlCommand("SELECT @@Identity", scConnection)
                Dim intID As Integer
                intID = SQLCmd.ExecuteScalar()
                intRet = intID
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsSMSOrderTemplates.Insert: Error inserting record to table ""OrderTemplates"": " & ex.Message, ex)
        End Try
        Return intRet
    End Function


End Class
End Namespace
