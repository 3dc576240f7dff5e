Imports System.Data.SqlClient

Namespace PlantControlSystem
''' <summary>
''' The Transfer rows that the accounting import creates and the stock transfer export completes.
''' </summary>
Public Class clsPCSTransfer

    ''' <summary>Marks the transfer as exported.</summary>
    Friend Shared Sub Export(ByVal scConnection As SqlConnection, ByVal guidTransferID As Guid)
        Using cmd As SqlCommand = SqlCommandFactory.Create("UPDATE Transfer SET TransferExported = 1 WHERE (TransferID = @TransferID)", scConnection, Nothing)
            cmd.Parameters.AddWithValue("@TransferID", guidTransferID)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
End Namespace
