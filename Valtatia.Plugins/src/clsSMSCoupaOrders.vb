' Writes rows of the CoupaOrders table through a connection and transaction supplied by the
' caller. Insert adds a row under a newly generated key and returns that key, and Update later
' changes chosen columns of the row with that key. Both build their commands with
' SqlCommandFactory.Create and run them with ExecuteNonQuery, so commit and rollback stay with the
' caller. Any failure other than a thread abort is rethrown as an ApplicationException that names
' the method and the table and carries the original error as its inner exception.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Net.Mail
Imports System.Data.SqlClient

Public Class clsSMSCoupaOrders

    ''' <summary>
    ''' Inserts a record into the "CoupaOrders" table.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal decOrderID As Nullable(Of Decimal), ByVal strCoupaOrderFile As String, ByVal dtCoupaOrderDownloadedDate As Nullable(Of DateTime), ByVal blnCoupaOrderIsUploaded As Nullable(Of Boolean), ByVal dtCoupaOrderUploadedDate As Nullable(Of DateTime)) As Guid
        Try

            ' SQL statement for SqlCommand
            Dim strSQL As String = "INSERT INTO [CoupaOrders] ([CoupaOrdersID], [OrderID], [CoupaOrderFile], [CoupaOrderDownloadedDate], [CoupaOrderIsUploaded], [CoupaOrderUploadedDate]) VALUES (@CoupaOrdersID, @OrderID, @CoupaOrderFile, @CoupaOrderDownloadedDate, @CoupaOrderIsUploaded, @CoupaOrderUploadedDate)"

            ' Initialize primary key
            Dim guidCoupaOrdersID As Guid = Guid.NewGuid()

            ' The key is generated in code rather than by the database, so Insert can return it
            ' without reading the row back.
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)

                ' Add SQL Parameters
                sqlCmd.Parameters.Add("@CoupaOrdersID", SqlDbType.UniqueIdentifier).Value = guidCoupaOrdersID

                ' An argument of Nothing is sent as DBNull so the column stores SQL NULL; a
                ' Nullable that has a value is stored as its plain value.
                If (decOrderID Is Nothing) Then
                    sqlCmd.Parameters.Add("@OrderID", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@OrderID", SqlDbType.Decimal).Value = decOrderID
                End If

                ' Only Nothing becomes NULL; an empty string is stored as an empty string.
                If (strCoupaOrderFile Is Nothing) Then
                    sqlCmd.Parameters.Add("@CoupaOrderFile", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@CoupaOrderFile", SqlDbType.NVarChar).Value = strCoupaOrderFile
                End If

                If (dtCoupaOrderDownloadedDate Is Nothing) Then
                    sqlCmd.Parameters.Add("@CoupaOrderDownloadedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@CoupaOrderDownloadedDate", SqlDbType.DateTime).Value = dtCoupaOrderDownloadedDate
                End If

                If (blnCoupaOrderIsUploaded Is Nothing) Then
                    sqlCmd.Parameters.Add("@CoupaOrderIsUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@CoupaOrderIsUploaded", SqlDbType.Bit).Value = blnCoupaOrderIsUploaded
                End If

                If (dtCoupaOrderUploadedDate Is Nothing) Then
                    sqlCmd.Parameters.Add("@CoupaOrderUploadedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@CoupaOrderUploadedDate", SqlDbType.DateTime).Value = dtCoupaOrderUploadedDate
                End If

                ' The affected row count is not checked.
                sqlCmd.ExecuteNonQuery()

            End Using

            ' Return
            Return guidCoupaOrdersID

        Catch e As Threading.ThreadAbortException
            ' A thread abort is rethrown as is, so it keeps its own type instead of being wrapped.
            Throw
        Catch e As Exception
            Throw New ApplicationException("clsSMSCoupaOrders.Insert: Error inserting record to table ""CoupaOrders"": " & e.Message, e)
        End Try
    End Function

    ''' <summary>
    ''' Updates a record in the "CoupaOrders" table.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidCoupaOrdersID As Guid, ByVal ParamArray aspParams() As SqlParameter)
        Try

            ' Build SQL statement for SqlCommand
            Dim alSets As New List(Of String)()
            ' Each parameter name, without its leading @, is used as the column name. For example,
            ' @CoupaOrderIsUploaded and @CoupaOrderUploadedDate give "SET [CoupaOrderIsUploaded] =
            ' @CoupaOrderIsUploaded, [CoupaOrderUploadedDate] = @CoupaOrderUploadedDate".
            For Each sp As SqlParameter In aspParams
                ' A name without @ is rejected before any SQL runs, and the outer Catch wraps that
                ' exception a second time.
                If (Not sp.ParameterName.StartsWith("@")) Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)
                End If
                alSets.Add("[" & sp.ParameterName.TrimStart("@"c) & "] = " & sp.ParameterName)
            Next
            ' With no parameters the SET list is empty, so the statement fails on the server and
            ' its error comes back wrapped.
            Dim strSQL As String = "UPDATE [CoupaOrders] SET " & String.Join(", ", alSets.ToArray()) & " WHERE [CoupaOrdersID] = @CoupaOrdersID"

            Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)

                ' Add SQL Parameters
                sqlCmd.Parameters.Add("@CoupaOrdersID", SqlDbType.UniqueIdentifier).Value = guidCoupaOrdersID
                ' The caller's parameter objects themselves are added, so they must not already
                ' belong to another command's collection.
                sqlCmd.Parameters.AddRange(aspParams)

                ' A key that matches no row updates nothing and raises no error.
                sqlCmd.ExecuteNonQuery()

            End Using

        Catch e As Threading.ThreadAbortException
            Throw
        Catch e As Exception
            Throw New ApplicationException("clsSMSCoupaOrders.Update: Error updating record in table ""CoupaOrders"": " & e.Message, e)
        End Try
    End Sub

End Class
