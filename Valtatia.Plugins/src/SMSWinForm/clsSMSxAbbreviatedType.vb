' Reads the xAbbreviatedType table over an open connection or a connection string. GetID returns
' the GUID of a row matching both strings. GetDataTable loads the whole table. Its string overload
' opens a connection of its own and delegates to the connection overload.
Imports System.Data.SqlClient
Namespace SMSWinForm
Public Class clsSMSxAbbreviatedType
    Friend Shared Function GetID(ByVal cnn As SqlConnection, ByVal strFullString As String, ByVal strAbbreviatedString As String) As Guid
        Dim gRet As Guid = New Guid
        ' Both comparisons use LIKE, so % and _ in either argument act as wildcards. When several
        ' rows match, the last one read wins. With no match, the initial New Guid value is
        ' returned unchanged.
        Dim cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT AbbreviatedTypeID FROM xAbbreviatedType WHERE (FullString LIKE @FullString) AND (AbbreviatedString LIKE @AbbreviatedString)", cnn, Nothing)
        cmd.Parameters.AddWithValue("@FullString", strFullString).Value = strFullString
        cmd.Parameters.AddWithValue("@AbbreviatedString", strAbbreviatedString).Value = strAbbreviatedString
        Dim reader As SqlClient.SqlDataReader
        reader = cmd.ExecuteReader()
        Do While reader.Read()
            gRet = CType(reader.Item(0), Guid)
        Loop
        reader.Close()
        Return gRet
    End Function
    Friend Shared Function GetDataTable(ByVal scConnection As SqlClient.SqlConnection) As DataTable
        Dim dt As DataTable
        Try
            Using SqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT [AbbreviatedTypeID], [FullString], [AbbreviatedString] FROM [xAbbreviatedType]", scConnection, Nothing)
                ' The table is named "xAbbreviatedType" and holds the ID, full string and
                ' abbreviated string for every row, with no filter.
                Using da As New SqlClient.SqlDataAdapter(SqlCmd)
                    dt = New DataTable("xAbbreviatedType")
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSxAbbreviatedType.GetDataTable: Error retrieving data from table ""xAbbreviatedType"": " & ex.Message, ex)
        End Try
        Return dt
    End Function
    Friend Shared Function GetDataTable(ByVal strConnectionString As String) As DataTable
        Dim dt As DataTable
        Try
            ' The Using block disposes the connection even if loading fails. A failure inside the
            ' inner call arrives already wrapped, so it gets wrapped a second time here.
            Using sqlCnn As New SqlClient.SqlConnection(strConnectionString)
                sqlCnn.Open()
                dt = GetDataTable(sqlCnn)
                sqlCnn.Close()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSxAbbreviatedType.GetDataTable: Error retrieving data from table ""xAbbreviatedType"": " & ex.Message, ex)
        End Try
        Return dt
    End Function
End Class
End Namespace
