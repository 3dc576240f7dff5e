' Builds the list of special prices active now, one per company and product pair, keeping the
' lowest price when several specials cover the same pair. LoadAsync reads the active specials,
' their company links and their product links from the given connection, then joins them in memory
' by special ID. A special flagged for all levels yields entries with no company, while any other
' special yields entries for each linked company and product. Instances come only from LoadAsync,
' since the constructor is private.
Imports Valtatia.SMSOrders
Imports PlantControlSystem.Service.DataContracts
Imports System.Data.SqlClient

Public Class SpecialPrice

    ''' <summary>
    ''' Nothing when the price applies to all levels rather than to one company.
    ''' </summary>
    Public ReadOnly Property CompanyID As Integer?
    Public ReadOnly Property ProductID As Integer
    Public ReadOnly Property PriceEx As Decimal


    Private Sub New(intCompanyID As Integer?, intProductID As Integer, decPriceEx As Decimal)
        _CompanyID = intCompanyID
        _ProductID = intProductID
        _PriceEx = decPriceEx
    End Sub

    Public Shared Async Function LoadAsync(scSmsConnection As SqlConnection) As Task(Of List(Of SpecialPrice))
        'SPRO-96
        'Load Special Prices

        Dim dictSpecials As New Dictionary(Of (CompanyID As Integer?, ProductID As Integer), Decimal)

        ' A null company key marks prices that apply to every level; tuples holding Nothing
        ' compare equal, so all-level prices share one key per product.
        Dim ALL_LEVELS As Integer? = Nothing

        ' Only specials active at the current time are loaded, while the company and product links
        ' are loaded in full and filtered per special below.
        Dim alDbSmsSpecial As List(Of DbSmsSpecial) = Await DbSmsSpecial.LoadAllActiveByDateAsync(True, Date.Now, scSmsConnection, Nothing)
        Dim alDbSmsSpecialCompany As List(Of DbSmsSpecialCompany) = Await DbSmsSpecialCompany.LoadAllAsync(scSmsConnection, Nothing)
        Dim alDbSmsSpecialProduct As List(Of DbSmsSpecialProduct) = Await DbSmsSpecialProduct.LoadAllAsync(scSmsConnection, Nothing)
        For Each dbSpecial As DbSmsSpecial In alDbSmsSpecial
            If dbSpecial.SpecialAllLevels = True Then
                'all levels
                For Each dbSpecialProduct As DbSmsSpecialProduct In alDbSmsSpecialProduct.Where(Function(sp) sp.SpecialID = dbSpecial.SpecialID)
                    ' Example: two all-level specials pricing product 5 at 4.50 and 3.90 leave
                    ' 3.90 stored under (Nothing, 5).
                    If dictSpecials.ContainsKey((ALL_LEVELS, dbSpecialProduct.ProductID)) = True Then
                        'not the 1st special price for the product, keep min
                        If dbSpecialProduct.SpecialPrice < dictSpecials((ALL_LEVELS, dbSpecialProduct.ProductID)) Then dictSpecials((ALL_LEVELS, dbSpecialProduct.ProductID)) = dbSpecialProduct.SpecialPrice
                    Else
                        dictSpecials.Add((ALL_LEVELS, dbSpecialProduct.ProductID), dbSpecialProduct.SpecialPrice)
                    End If
                Next
            Else
                'per company levels
                For Each dbSpecialCompany As DbSmsSpecialCompany In alDbSmsSpecialCompany.Where(Function(sc) sc.SpecialID = dbSpecial.SpecialID)
                    'per product
                    For Each dbSpecialProduct As DbSmsSpecialProduct In alDbSmsSpecialProduct.Where(Function(sp) sp.SpecialID = dbSpecial.SpecialID)
                        ' Every company of the special is paired with every product of the
                        ' special, so 2 companies and 3 products give 6 keys.
                        If dictSpecials.ContainsKey((dbSpecialCompany.CompanyID, dbSpecialProduct.ProductID)) = True Then
                            'not the 1st special price for the product, keep min
                            If dbSpecialProduct.SpecialPrice < dictSpecials((dbSpecialCompany.CompanyID, dbSpecialProduct.ProductID)) Then dictSpecials((dbSpecialCompany.CompanyID, dbSpecialProduct.ProductID)) = dbSpecialProduct.SpecialPrice
                        Else
                            dictSpecials.Add((dbSpecialCompany.CompanyID, dbSpecialProduct.ProductID), dbSpecialProduct.SpecialPrice)
                        End If
                    Next

                Next
            End If

        Next

        ' Dictionary enumeration order is not guaranteed, so the returned list has no defined
        ' order.
        Return dictSpecials.Select(Function(kvp) New SpecialPrice(kvp.Key.CompanyID, kvp.Key.ProductID, kvp.Value)).ToList
    End Function

End Class
