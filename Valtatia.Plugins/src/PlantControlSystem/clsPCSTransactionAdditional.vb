Imports System.Data.SqlClient

Namespace PlantControlSystem
''' <summary>
''' Writes the TransactionAdditional rows that hold each transaction's pallet location.
''' </summary>
Public Class clsPCSTransactionAdditional

    ''' <summary>Records the pallet location of one transaction.</summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal lngTransactionID As Long, ByVal lngPalletLocationID As Long, ByVal dtCreated As Date, ByVal dtModified As Date)
        Using cmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO TransactionAdditional (TransactionAdditionalID, fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime) VALUES (@GuidID, @TransactionID, @LocationID, @Created, @Modified)", scConnection, Nothing)
            cmd.Parameters.AddWithValue("@GuidID", Guid.NewGuid())
            cmd.Parameters.AddWithValue("@TransactionID", lngTransactionID)
            cmd.Parameters.AddWithValue("@LocationID", lngPalletLocationID)
            cmd.Parameters.AddWithValue("@Created", dtCreated)
            cmd.Parameters.AddWithValue("@Modified", dtModified)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Gives every transaction that has no TransactionAdditional row one at its product's default
    ''' location (ProductAdditional.ProductDefaultLocationID). A product code limits it to that
    ''' product; Nothing takes all products.
    ''' </summary>
    Friend Shared Sub DefaultLocations(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strProductCode As String)
        Using cmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO TransactionAdditional (TransactionAdditionalID, fldTransactionID, fldPalletLocationID, CreatedDateTime, ModifiedDateTime)" &
                " SELECT NEWID(), [TRANSACTION].fldTransactionID, ProductAdditional.ProductDefaultLocationID, GETDATE(), GETDATE() FROM [TRANSACTION]" &
                " INNER JOIN ProductAdditional ON [TRANSACTION].fldProductCode = ProductAdditional.ProductCode" &
                " LEFT JOIN TransactionAdditional ON [TRANSACTION].fldTransactionID = TransactionAdditional.fldTransactionID" &
                " WHERE TransactionAdditional.fldTransactionID IS NULL AND ProductAdditional.ProductDefaultLocationID IS NOT NULL" &
                " AND (@ProductCode IS NULL OR [TRANSACTION].fldProductCode = @ProductCode)", scConnection, stTransaction)
            cmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 50).Value = If(CObj(strProductCode), DBNull.Value)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
End Namespace
