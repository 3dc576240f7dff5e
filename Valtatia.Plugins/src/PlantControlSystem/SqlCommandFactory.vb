Imports System.Data.SqlClient

Namespace PlantControlSystem
''' <summary>
''' Makes the SqlCommand that the record classes run: the SQL on the given connection, enlisted in the
''' given transaction (Nothing for none).
''' </summary>
Friend NotInheritable Class SqlCommandFactory

    Friend Shared Function Create(ByVal strSQL As String, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As SqlCommand
        Return New SqlCommand(strSQL, scConnection, stTransaction)
    End Function

End Class
End Namespace
