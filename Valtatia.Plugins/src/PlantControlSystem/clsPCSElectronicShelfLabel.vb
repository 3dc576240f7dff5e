' Loads every active electronic shelf label, with the code, EAN barcode, description and price of
' its linked product, into a DataTable named "Product" using the caller's connection.
Imports System.Data.SqlClient
Imports System.Data

Namespace PlantControlSystem

    Public Class clsPCSElectronicShelfLabel

        Friend Shared Function GetElectronicShelfLabelDataTable(ByVal scConnection As SqlConnection) As DataTable
            Try

                ' The inner join drops active labels whose ProductCode has no Product row. A
                ' product linked to several active labels appears once per label.
                Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [ElectronicShelfLabel].TagNumber, " & _
                        "[Product].[fldProductCode] , " & _
                        " [Product].[fldProductEANBarcode], " & _
                        "[Product].[fldProductDescription], " & _
                        " [Product].[fldProductPrice] " & _
                        " FROM [ElectronicShelfLabel] " & _
                        " INNER JOIN " & _
                        "[Product] ON [ElectronicShelfLabel].[ProductCode] = [Product].[fldProductCode] " & _
                        "WHERE [ElectronicShelfLabel].[Active]=1 ", scConnection, Nothing)
                    Using Adapter As New SqlDataAdapter(cmd)
                        GetElectronicShelfLabelDataTable = New DataTable("Product")
                        Adapter.Fill(GetElectronicShelfLabelDataTable)
                    End Using
                End Using
            Catch ex As Exception
                ' Any failure is rethrown as an ApplicationException that keeps the original as
                ' its inner exception.
                Throw New ApplicationException("clsElectronicShelfLabel.GetElectronicShelfLabelDataTable: Error retrieving data from table ""ElectronicShelfLabel"": " & ex.Message, ex)
            End Try
        End Function

    End Class

End Namespace
