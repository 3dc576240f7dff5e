Option Compare Text

Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Web.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Price lookups and updates for the Specials tables.
''' </summary>
Public Class clsSMSSpecials

    ''' <summary>
    ''' Returns the lowest SpecialPrice among the company's specials for the product whose dates
    ''' cover today, or 0 when none does. Any failure, including one from Update, ends the loop and
    ''' is swallowed, so the price found up to that row is returned.
    ''' </summary>
    Friend Shared Function GetPrice(ByVal SqlConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal intCompanyID As Integer, ByVal intProductID As Integer) As Decimal

        ' Initialise
        Dim decPrice As Decimal = Nothing

        ' Errors are suppressed; the price found so far is returned
        Try
            ' Retrieve Company's product Special ID
            Dim strSQL As String = "SELECT SpecialsCompany.SpecialID, SpecialsCompany.CompanyID, SpecialsProducts.ProductID, Specials.SpecialActive, Specials.SpecialStartDate, Specials.SpecialEndDate, SpecialsProducts.SpecialPrice" & _
                                   " FROM SpecialsCompany INNER JOIN Specials ON SpecialsCompany.SpecialID = Specials.SpecialID" & _
                                   " INNER JOIN SpecialsProducts ON Specials.SpecialID = SpecialsProducts.SpecialID" & _
                                   " WHERE (SpecialsCompany.CompanyID = @CompanyID) And (SpecialsProducts.ProductID = @ProductID)" & _
                                   " ORDER BY Specials.SpecialStartDate, Specials.SpecialEndDate"

            ' SpecialActive is selected but not filtered on. A special already set inactive still
            ' counts if its dates cover today.
            Dim dtSpecials As DataSet

            ' Define SQL command
            Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, SqlConnection, stTransaction)
                With cmd
                    .Parameters.AddWithValue("@CompanyID", intCompanyID)
                    .Parameters.AddWithValue("@ProductID", intProductID)
                End With

                ' Create data adapter
                Dim dataAdapter As New SqlDataAdapter(cmd)

                ' Fill dataset
                dtSpecials = New DataSet
                dataAdapter.Fill(dtSpecials, "Specials")
            End Using

            ' If record exists
            If dtSpecials.Tables(0).Rows.Count > 0 Then
                ' Declare variables
                Dim dtToday As Date = Now.Date
                ' Start and end dates are compared as whole days, both inclusive.
                Dim dtAltDate As Date
                ' A special whose end date has passed is set inactive inside the caller's
                ' transaction. One that has not started yet is skipped and left unchanged.
                Dim ts As TimeSpan

                ' Declare row iterator
                Dim dr As DataRow

                ' Check each special
                For Each dr In dtSpecials.Tables(0).Rows

                    ' Get special date range
                    dtAltDate = CDate(dr("SpecialStartDate")).Date

                    ' Calculate difference between Today and the SpecialStartDate
                    ts = dtToday - dtAltDate

                    ' Is date in range?
                    If (ts.TotalHours >= 0) Then
                        ' Get end date
                        dtAltDate = CDate(dr("SpecialEndDate")).Date

                        ' Calculate difference between the SpecialEndDate and Today
                        ts = dtAltDate - dtToday

                        ' Is date in range?
                        If (ts.TotalHours >= 0) Then
                            ' Save price
                            If decPrice = 0 Then
                                ' A value of 0 means nothing has been kept yet, so a special
                                ' priced 0 is replaced by any later match. For example, prices 0
                                ' then 5 give 5.
                                decPrice = dr("SpecialPrice")
                            Else
                                ' Otherwise the lower price is kept. For example, 9.50 and then
                                ' 8.00 give 8.00.
                                If decPrice > dr("SpecialPrice") Then
                                    decPrice = dr("SpecialPrice")
                                End If
                            End If

                        Else
                            ' The special record is expired. Set the status of the Special to InActive.
                            Update(SqlConnection, stTransaction, dr("SpecialID"), New SqlParameter("@SpecialActive", False))

                        End If
                    End If
                Next ' row iterator
            End If

        Catch ex As Exception
            ' Ignore exception

        End Try

        ' Return price
        Return decPrice

    End Function

    ''' <summary>
    ''' Updates a record in the "Specials" table.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal intSpecialID As Integer, ByVal ParamArray aspParams() As SqlParameter)
        ' Uses the same SET-building rule as the CoupaOrders update, so "@SpecialActive" becomes
        ' "[SpecialActive] = @SpecialActive". With no parameters the SQL is invalid, and the error
        ' is reported as ApplicationException.
        Try

            ' Build SQL statement for SqlCommand
            Dim alSets As New List(Of String)()
            For Each sp As SqlParameter In aspParams

                If (Not sp.ParameterName.StartsWith("@")) Then

                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sp.ParameterName)

                End If

                alSets.Add("[" & sp.ParameterName.TrimStart("@"c) & "] = " & sp.ParameterName)
            Next

            ' SQL statement for SqlCommand
            Dim strSQL As String = "UPDATE [Specials] SET " & String.Join(", ", alSets.ToArray()) & " WHERE [SpecialID] = @SpecialID"

            Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)

                ' Add SQL Parameters
                sqlCmd.Parameters.Add("@SpecialID", SqlDbType.Int).Value = intSpecialID
                ' An instance already in another command's collection is rejected, so build fresh
                ' SqlParameter objects for each call.
                sqlCmd.Parameters.AddRange(aspParams)

                sqlCmd.ExecuteNonQuery()

            End Using

        Catch e As Threading.ThreadAbortException
            ' Kept unwrapped. The runtime re-raises a thread abort at the end of the catch in any
            ' case.
            Throw
        Catch e As Exception
            Throw New ApplicationException("clsSMSSpecials.Update: Error updating record in table ""Specials"": " & e.Message, e)
        End Try
    End Sub

End Class
