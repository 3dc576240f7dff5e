' Picks the single retail special that applies to a product code and company on a given day, then
' returns that special's stored row. A first query loads every active candidate row. A loop
' chooses the lowest-cost candidate that is valid on the day, and a second query fetches the
' chosen row again by its ProductRetailSpecialID. Option Strict is off in this file, so the
' comparisons between DataRow values, dates and decimals in the loop depend on late-bound
' conversion.
Option Compare Text
Option Explicit On

Imports System.Data.SqlClient

Namespace PlantControlSystem
Public Class clsPCSProductRetailSpecial

    ''' <summary>
    ''' strPLUCode is matched with LIKE, so any wildcard characters in it select several product
    ''' codes. The result is a new DataSet with one table named ProductRetailSpecial, and the caller
    ''' owns it. That table holds the matching rows, or no rows when no special applies.
    ''' </summary>
    Shared Friend Function GetPricingDataset(sqlConn As SqlConnection, lngCompanyID As Int64, strPLUCode As String, dtDate As DateTime) As DataSet

        Dim sngLastSpecialCost As Decimal = 0.0

        Dim ProductRetailSpecialID As Guid

        ' Every date is compared at noon of the requested day. For example, an input of 08:15
        ' becomes 12:00 on the same day. A special therefore counts for that day if its start is
        ' at or before noon and its end is at or after noon.
        Dim dtDateQuery As DateTime = dtDate.Date.AddHours(12)

        Dim dsSpecialRetail As DataSet

        Using sqlCmnd As SqlCommand = SqlCommandFactory.Create("SELECT fldProductCode, fldProductRetailSpecialCompanyID, fldProductRetailSpecialStartDate, " &
                                      "fldProductRetailSpecialEndDate, fldProductRetailSpecialPrice, fldProductRetailSpecialDateDependent, " &
                                      "fldProductRetailSpecialActive, fldProductRetailSpecialCost, ProductRetailNormalPrice, " &
                                      "ProductRetailNormalCost, ProductRetailSpecialPrice, ProductRetailSpecialCost, ProductRetailSpecialModified, " &
                                            "ProductRetailSpecialID, ProductRetailDescriptionID FROM ProductRetailSpecial " &
                                      "WHERE (fldProductCode Like @fldProductCode) And (fldProductRetailSpecialCompanyID = @CompanyID) AND " &
                                      "(fldProductRetailSpecialActive = @fldProductRetailSpecialActive) " &
                                      "ORDER BY fldProductRetailSpecialDateDependent DESC, fldProductRetailSpecialCost", sqlConn, Nothing)

            With sqlCmnd
                .Parameters.AddWithValue("@fldProductCode", strPLUCode)
                .Parameters.AddWithValue("@CompanyID", lngCompanyID)
                .Parameters.AddWithValue("@fldProductRetailSpecialActive", True)
            End With

            Dim sqlDtAdp As New SqlDataAdapter(sqlCmnd)
            dsSpecialRetail = New DataSet
            sqlDtAdp.Fill(dsSpecialRetail, "ProductRetailSpecial")

        End Using

        ' Rows arrive with date-dependent rows first, then in ascending cost, and the loop keeps
        ' the cheapest qualifying row. A strict greater-than test means an equal cost never
        ' replaces an earlier pick. Example: a dated row in range costing 5 is chosen, a dated row
        ' costing 4 that is out of range is skipped, and an undated row costing 3 then replaces
        ' the first pick. Because 0 also means nothing has been chosen yet, a chosen row costing 0
        ' is replaced by any later qualifying row.
        For Each objRow As DataRow In dsSpecialRetail.Tables(0).Rows
            ' Date-dependent rows qualify only when the noon time falls between their start and
            ' end dates, inclusive.
            If CBool(objRow("fldProductRetailSpecialDateDependent")) Then
                If ((objRow("fldProductRetailSpecialStartDate") <= dtDateQuery) And (objRow("fldProductRetailSpecialEndDate") >= dtDateQuery)) _
                        AndAlso ((sngLastSpecialCost = 0) Or (sngLastSpecialCost > objRow("fldProductRetailSpecialCost"))) Then

                    sngLastSpecialCost = CDec(objRow("fldProductRetailSpecialCost"))

                    ' A chosen row without an ID gets a newly generated Guid, so the second query
                    ' normally finds no row for it.
                    If objRow("ProductRetailSpecialID") Is DBNull.Value Then
                        ProductRetailSpecialID = Guid.NewGuid()
                    Else
                        ProductRetailSpecialID = CType(objRow("ProductRetailSpecialID"), Guid)
                    End If

                End If
            Else
                ' Rows that are not date-dependent qualify on any day, and only the cost test
                ' applies to them.
                If (sngLastSpecialCost = 0) Or (sngLastSpecialCost > objRow("fldProductRetailSpecialCost")) Then

                    sngLastSpecialCost = CDec(objRow("fldProductRetailSpecialCost"))

                    If objRow("ProductRetailSpecialID") Is DBNull.Value Then
                        ProductRetailSpecialID = Guid.NewGuid()
                    Else
                        ProductRetailSpecialID = CType(objRow("ProductRetailSpecialID"), Guid)
                    End If

                End If
            End If
        Next

        ' The candidate DataSet is disposed here because the variable is reused for the result.
        dsSpecialRetail.Dispose()

        ' The Guid still holds its default value only when no row qualified. A fresh Guid then
        ' lets the second query run and return the table with no rows.
        If ProductRetailSpecialID = Nothing Then
            ProductRetailSpecialID = Guid.NewGuid
        End If

        ' The chosen row is fetched again by company and ID alone, so this query does not filter
        ' on the active flag, the product code or the dates.
        Using sqlCmnd As SqlCommand = SqlCommandFactory.Create("SELECT fldProductCode, fldProductRetailSpecialCompanyID, fldProductRetailSpecialStartDate, " &
                                      "fldProductRetailSpecialEndDate, fldProductRetailSpecialPrice, fldProductRetailSpecialDateDependent, " &
                                      "fldProductRetailSpecialActive, fldProductRetailSpecialCost, ProductRetailNormalPrice, " &
                                      "ProductRetailNormalCost, ProductRetailSpecialPrice, ProductRetailSpecialCost, ProductRetailSpecialModified, " &
                                            "ProductRetailSpecialID, ProductRetailDescriptionID FROM ProductRetailSpecial " &
                                        "WHERE (fldProductRetailSpecialCompanyID = @CompanyID) And (ProductRetailSpecialID = @ProductRetailSpecialID) " &
                                      "ORDER BY fldProductRetailSpecialDateDependent DESC, fldProductRetailSpecialCost", sqlConn, Nothing)

            With sqlCmnd
                .Parameters.AddWithValue("@CompanyID", lngCompanyID)
                .Parameters.AddWithValue("@ProductRetailSpecialID", ProductRetailSpecialID)
            End With

            Dim sqlDtAdp As New SqlDataAdapter(sqlCmnd)
            dsSpecialRetail = New DataSet
            sqlDtAdp.Fill(dsSpecialRetail, "ProductRetailSpecial")

            Return dsSpecialRetail

        End Using

    End Function


End Class
End Namespace
