' Reads every xExpiryTemplate row into a DataTable named "Product" whose columns are renamed to
' product-style names, and wraps any failure in an ApplicationException.
Option Strict On
Option Explicit On
Imports System.Data.SqlClient

Namespace PlantControlSystem
Public Class clsPCSxExpiryTemplate

    Friend Shared Function GetProductExpiryTemplate(ByVal scConnection As SqlConnection) As DataTable

        Dim dtProduct As New DataTable("Product")

        Try
            ' fldProductCode is the string literal 'Code' for every row, and the rows are sorted
            ' by freshness flag and then by package.
            Using cmPCS As SqlCommand = SqlCommandFactory.Create("SELECT 'Code' AS fldProductCode, " & _
                  "ExpiryTemplateIsFresh AS fldProductFresh, ExpiryTemplatePackage AS fldPackageCode, " & _
                  "ExpiryTemplateOffset AS fldProductBestBeforeOffset " & _
                  " FROM xExpiryTemplate ORDER BY fldProductFresh, fldPackageCode", scConnection, Nothing)
                Using daPCS As New SqlDataAdapter(cmPCS)
                    daPCS.Fill(dtProduct)
                End Using
            End Using
        Catch ex As Exception
            ' The original exception is kept as InnerException, and its message is included in the
            ' new one.
            Throw New ApplicationException("clsPCSxExpiryTemplate.xExpiryTemplate: Error retrieving data " & _
                "from table ""Product"": " & ex.Message, ex)
        End Try
        Return dtProduct
    End Function
End Class
End Namespace
