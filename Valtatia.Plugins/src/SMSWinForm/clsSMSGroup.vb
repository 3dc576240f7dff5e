' Looks up and creates rows in the Group table. GetID searches by name and, when asked, falls back
' to the ID-returning Insert, which adds the row and reads its key with SELECT @@Identity. The Sub
' overload of Insert instead writes a caller-chosen GroupID by switching IDENTITY_INSERT on around
' its INSERT. Every method expects an open connection.
Imports System.Data.SqlClient

Namespace SMSWinForm
  Public Class clsSMSGroup

    ''' <summary>
    ''' Returns -1 when no row has the name; if several rows match, the loop keeps the last one
    ''' read. With blnForceInsert True, a missing group is created inactive (GroupActive False) and
    ''' its new ID is returned instead.
    ''' </summary>
    Friend Shared Function GetID(ByVal sqlConn As SqlConnection, ByVal strGroupName As String, Optional ByVal blnForceInsert As Boolean = False) As Integer
      '-- retrieves group ID given group name. Return -1 if none
      Dim intID As Integer = -1   'default
      Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT GroupID FROM [Group] WHERE (GroupName = @GroupName) ", sqlConn, Nothing)
        sqlCmd.Parameters.AddWithValue("@GroupName", strGroupName).Value = strGroupName
        Dim sdrTest As SqlDataReader
        sdrTest = sqlCmd.ExecuteReader()
        While sdrTest.Read()
          intID = CInt(sdrTest(0))
        End While
        ' The reader is closed before Insert runs because a connection without multiple active
        ' result sets can carry only one open reader, and Insert issues further commands on that
        ' connection.
        sdrTest.Close()
        If intID = -1 And blnForceInsert = True Then
          '--no group yet --> insert and return the ID
          intID = Insert(sqlConn, strGroupName, False)
        End If
      End Using
      Return intID
    End Function

#Region "Insert, Delete, Update: Parameterless"

    Friend Shared Function Insert( _
          ByVal scConnection As SqlConnection, _
          ByVal strGroup As String, _
          ByVal blnGroupActive As Boolean _
          ) As Integer
      Dim intGroupID As Integer = -1

      Try
        '-- 1. Insert the record
        Dim sqlStatement As String = _
              "INSERT INTO [Group] ([GroupName], [GroupActive]) " & _
              "VALUES (@GroupName, @GroupActive)"
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create(sqlStatement, scConnection, Nothing)
          sqlCmd.Parameters.Add("@GroupName", SqlDbType.NVarChar).Value = strGroup
          sqlCmd.Parameters.Add("@GroupActive", SqlDbType.Bit).Value = blnGroupActive
          sqlCmd.ExecuteNonQuery()
        End Using

        '-- 2. Fetch the new AutoNumber
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
          intGroupID = CInt(sqlCmd.ExecuteScalar())
        End Using

      Catch ex As Exception
        Throw New ApplicationException( _
              "clsSMSGroup.Insert: Error inserting record to table ""Group"": " & ex.Message, ex)
      End Try

      Return intGroupID

    End Function

    Friend Shared Sub Insert( _
          ByVal scConnection As SqlConnection, _
          ByVal intGroupID As Integer, _
          ByVal strGroupName As String, _
          ByVal blnGroupActive As Boolean)
      Try
        ' IDENTITY_INSERT must be ON for an explicit value to be stored in the identity column. It
        ' is turned OFF in the same batch so later inserts go back to generated IDs.
        Dim sqlStatement As String = _
              "SET IDENTITY_INSERT [Group] ON; " & _
              "INSERT INTO [Group] ([GroupID], [GroupName], [GroupActive]) " & _
              "VALUES (@GroupID, @GroupName, @GroupActive)" & _
              " SET IDENTITY_INSERT [Group] OFF;"
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create(sqlStatement, scConnection, Nothing)
          sqlCmd.Parameters.Add("@GroupID", SqlDbType.Int).Value = intGroupID
          sqlCmd.Parameters.Add("@GroupName", SqlDbType.NVarChar).Value = strGroupName
          sqlCmd.Parameters.Add("@GroupActive", SqlDbType.Bit).Value = blnGroupActive
          sqlCmd.ExecuteNonQuery()
        End Using
      Catch ex As Exception
        Throw New ApplicationException( _
              "clsSMSGroup.Insert: Error inserting record to table ""Group"": " & ex.Message, ex)
      End Try
    End Sub

#End Region

  End Class
End Namespace
