' Writes one row to the Log table and returns its generated key, read with SELECT @@Identity on
' the same connection right after the INSERT.
Imports System.Data.SqlClient

Namespace SMSWinForm
  Public Class clsSMSLog

#Region "Insert, Delete, Update: Parameterless"

    ''' <summary>
    ''' Each value is sent as an explicitly typed parameter (DateTime, Int, NVarChar, Int), so no
    ''' type is inferred. A failure in either command is rewrapped as an ApplicationException
    ''' carrying the original as InnerException.
    ''' </summary>
    Friend Shared Function Insert( _
          ByVal scConnection As SqlConnection, _
          ByVal dtfldLogDateTime As Date, _
          ByVal intfldLogTypeID As Integer, _
          ByVal strfldLogDescription As String, _
          ByVal intEmployeeID As Integer _
          ) As Long
      Dim longNewAutoNumber As Long

      Try
        '-- 1. Insert the record
        Dim sqlStatement As String = _
              "INSERT INTO [Log] ([fldLogDateTime], [fldLogTypeID], [fldLogDescription], [EmployeeID]) " & _
              "VALUES (@fldLogDateTime, @fldLogTypeID, @fldLogDescription, @EmployeeID)"
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create(sqlStatement, scConnection, Nothing)
          sqlCmd.Parameters.Add("@fldLogDateTime", SqlDbType.DateTime).Value = dtfldLogDateTime
          sqlCmd.Parameters.Add("@fldLogTypeID", SqlDbType.Int).Value = intfldLogTypeID
          sqlCmd.Parameters.Add("@fldLogDescription", SqlDbType.NVarChar).Value = strfldLogDescription
          sqlCmd.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = intEmployeeID
          sqlCmd.ExecuteNonQuery()
        End Using

        '-- 2. Fetch the new AutoNumber
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
          longNewAutoNumber = CLng(sqlCmd.ExecuteScalar())
        End Using

      Catch ex As Exception
        Throw New ApplicationException( _
              "clsSMSLog.Insert: Error inserting record to table ""Log"": " & ex.Message, ex)
      End Try

      Return longNewAutoNumber

    End Function

#End Region

  End Class
End Namespace
