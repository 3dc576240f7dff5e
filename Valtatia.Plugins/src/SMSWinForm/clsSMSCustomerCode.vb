' Reads rows of the CustomerCode table into a DataTable named "CustomerCode", either filtered by
' equality on any columns the caller names through SQL parameters, or looked up by code among
' active rows that have a matching Product. Both functions build the SQL text, obtain a command
' from SqlCommandFactory on the caller's connection, and fill the table through a SqlDataAdapter.
' Any failure is rethrown as an ApplicationException that keeps the original as its inner
' exception.
Option Strict On
Option Explicit On
Imports System.Data.SqlClient
Imports System.Collections.Generic

Namespace SMSWinForm
Public Class clsSMSCustomerCode

    ''' <summary>
    ''' Each parameter name doubles as the column name, so the filter columns are chosen entirely by
    ''' the caller.
    ''' </summary>
    Friend Shared Function GetDataTable(scConnection As SqlConnection, ByVal ParamArray aspParams() As SqlParameter) As DataTable

        Try
            Dim aspWheres As New List(Of String)
            Dim strSql As String = _
                "SELECT [CustomerCodeID], [GroupID], [CompanyID], [ProductID], [CustomerCodeCode], [CustomerCodeDescription], [CustomerCodeActive], [CustomerCodeCreated], [CustomerCodeModified] FROM [CustomerCode]"
            Dim aspParam As SqlParameter
            For Each aspParam In aspParams
                ' This exception is raised inside the Try, so the caller receives it wrapped by
                ' the Catch below.
                If Not aspParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                ' For example, "@CompanyID" yields "[CompanyID] = @CompanyID"; Trim strips '@'
                ' from both ends of the name.
                aspWheres.Add("[" + aspParam.ParameterName.Trim("@"c) + "] = " & aspParam.ParameterName)
            Next aspParam
            ' With no parameters, no WHERE clause is added and every row is returned.
            If aspWheres.Count > 0 Then strSql &= " WHERE " & Join(aspWheres.ToArray, " AND ")
            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                scCommand.Parameters.AddRange(aspParams)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    Dim dt As New DataTable("CustomerCode")
                    sdaAdapter.Fill(dt)
                    Return dt
                End Using ' sdaAdapter
            End Using ' scCommand
        Catch ex As Exception
            Throw New _
                ApplicationException("clsSMSCustomerCode.GetDataTable: Error retrieving data from table ""CustomerCode"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Matches on the code with an exact parameterised comparison and returns only rows whose
    ''' CustomerCodeActive is 1.
    ''' </summary>
    Friend Shared Function GetCustomerCodeTable(scConnection As SqlConnection, strCustomerCodeCode As String) As DataTable
        Try
            Dim aspWheres As New List(Of String)
            ' ProductID is qualified because both joined tables have that column, which would
            ' otherwise be ambiguous. The INNER JOIN drops codes with no matching Product row.
            Dim strSql As String = _
                "SELECT [CustomerCodeID], [GroupID], [CompanyID], CustomerCode.[ProductID], [CustomerCodeCode], [CustomerCodeDescription], [CustomerCodeActive], [CustomerCodeCreated], [CustomerCodeModified]" & _
                " FROM [CustomerCode]" & _
                " INNER JOIN [Product] ON [CustomerCode].[ProductID] =[Product].[ProductID]" & _
            " WHERE [CustomerCodeCode]=@CustomerCodeCode AND [CustomerCodeActive]=1"

            Using scCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, Nothing)
                scCommand.Parameters.Add(New SqlParameter("@CustomerCodeCode", strCustomerCodeCode))
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    Dim dt As New DataTable("CustomerCode")
                    sdaAdapter.Fill(dt)
                    Return dt
                End Using ' sdaAdapter
            End Using ' scCommand

        Catch ex As Exception
            ' The message text is the same one GetDataTable uses.
            Throw New _
                ApplicationException("clsSMSCustomerCode.GetDataTable: Error retrieving data from table ""CustomerCode"": " & ex.Message, ex)
        End Try

    End Function

End Class
End Namespace
