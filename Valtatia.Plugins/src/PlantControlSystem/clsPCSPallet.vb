' Looks up pallets from a comma-separated list of IDs and returns one row per pallet, with its
' Pallet columns plus a count of its PalletDetails rows. The ID string is split into separate
' values, and each value is bound to its own numbered parameter. Only the parameter names are
' spliced into the IN list, so the values never enter the SQL text. Any failure is rethrown as an
' ApplicationException that carries the original as its inner exception.
Imports System.Data.SqlClient

Namespace PlantControlSystem
    Public Class clsPCSPallet
        Friend Shared Function GetPalletTableByIDs(ByVal scConnection As SqlConnection, ByVal strIDs As String) As DataTable
            Try
                'Get unique string alias for each field
                Dim aliases As New Generic.List(Of String)

                'Pass each ID as a parameter
                Dim lstIDParams As New Generic.List(Of String)
                Dim lstIDValues As New Generic.List(Of String)
                ' A Nothing input is treated as empty and splits into one empty value, so the IN
                ' list always has at least one entry; a trailing comma likewise adds an empty
                ' value.
                For Each strID As String In If(strIDs, "").Split(","c)
                    ' Quotes are stripped so an already-quoted list also works: "'A1', B2" gives
                    ' the values A1 and B2.
                    lstIDValues.Add(strID.Trim().Trim("'"c))
                    ' Naming the parameter from Count after the Add pairs value 0 with @PalletID0
                    ' and value 1 with @PalletID1, which keeps both lists aligned for the binding
                    ' loop.
                    lstIDParams.Add("@PalletID" & (lstIDValues.Count - 1).ToString())
                Next

                'Buil query
                Using selectCommand As SqlCommand = SqlCommandFactory.Create("SELECT [Pallet].[fldPalletID], [fldPalletQuantity], [fldPalletWeight], [fldPalletState], [fldPalletDateTime], [fldOperatorCode], [fldPalletProductCode], [fldPalletBatchNo], [fldPalletUsedBy], [fldPalletBayCode], [fldPalletLocationID], [fldPalletNote], [fldPalletProductDescription]" &
                                                                                  ", [fldPalletCompleted], COUNT([PalletDetails].[fldPalletID]) AS [TotalCarton], [fldPalletUsedBy], [PalletTotalWgt]" &
                                                                                    " FROM [Pallet]" &
                                                                                      " INNER JOIN PalletDetails ON [Pallet].[fldPalletID] = [PalletDetails].[fldPalletID]" &
                                                                                  " WHERE [Pallet].[fldPalletID] IN (" & String.Join(", ", lstIDParams) & ")" &
                                                                                    " GROUP BY [Pallet].[fldPalletID], [fldPalletQuantity], [fldPalletWeight], [fldPalletState], [fldPalletDateTime], [fldOperatorCode], [fldPalletProductCode], [fldPalletBatchNo], [fldPalletUsedBy], [fldPalletBayCode], [fldPalletLocationID], [fldPalletNote], [fldPalletProductDescription]" &
                                                                                    ", [fldPalletCompleted], [PalletTotalQty], [fldPalletUsedBy], [PalletTotalWgt]" _
                                                                             , scConnection, Nothing)
                    For intIndex As Integer = 0 To lstIDParams.Count - 1
                        selectCommand.Parameters.AddWithValue(lstIDParams(intIndex), lstIDValues(intIndex))
                    Next
                    Using sdaAdapter As New SqlDataAdapter(selectCommand)
                        ' Because of the INNER JOIN, pallets with no PalletDetails rows are left
                        ' out, and TotalCarton counts detail rows per pallet through the GROUP BY.
                        GetPalletTableByIDs = New DataTable("Pallet")
                        sdaAdapter.Fill(GetPalletTableByIDs)
                    End Using
                End Using

            Catch ex As Exception
                Throw New ApplicationException("clsPCSPallet.GetPalletTableByIDs: Error retrieving data from table ""Pallet"": " & ex.Message, ex)
            End Try
        End Function
    End Class
End Namespace
