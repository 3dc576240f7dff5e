' Adds one EDI control message row and returns its generated key. The single method runs the
' parameterised INSERT and then a SELECT @@Identity on the same connection. The connection must
' therefore already be open, and no other insert may run on it between the two commands.
Imports System.Data.SqlClient

Namespace SMSWinForm
  Public Class clsSMSEDIControlMessages

#Region "Insert, Delete, Update: Parameterless"

    ''' <summary>
    ''' Every column value is passed as a parameter whose SQL type is inferred from the .NET value,
    ''' so the nine arguments map one-to-one onto the nine columns; strFileName is stored in
    ''' MessageFileName.
    ''' </summary>
    Friend Shared Function InsertEDIControlMessages(
        ByVal scConnection As SqlConnection,
        ByVal strInterchangeControlNoFrom As String,
        ByVal strInterchangeControlNoTo As String,
        ByVal strEDIAddressSender As String,
        ByVal strEDIAddressReceiver As String,
        ByVal strMessageType As String,
        ByVal strMessageNo As String,
        ByVal strMessageStatus As String,
        ByVal strFileName As String,
        ByVal dtmCreatedDate As DateTime) As Long
      Dim longNewAutoNumber As Long

      Try
        '-- 1. Insert the record
        Dim sqlStatement As String = "INSERT INTO [EDIControlMessages] ([InterchangeControlNoFrom], [InterchangeControlNoTo], [EDIAddressSender], [EDIAddressReceiver], [MessageType], [MessageNo], [MessageStatus], [MessageFileName], [CreatedDate]) VALUES (@InterchangeControlNoFrom, @InterchangeControlNoTo, @EDIAddressSender, @EDIAddressReceiver, @MessageType, @MessageNo, @MessageStatus, @MessageFileName, @CreatedDate)"
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create(sqlStatement, scConnection, Nothing)
          sqlCmd.Parameters.Add(New SqlParameter("@InterchangeControlNoFrom", strInterchangeControlNoFrom))
          sqlCmd.Parameters.Add(New SqlParameter("@InterchangeControlNoTo", strInterchangeControlNoTo))
          sqlCmd.Parameters.Add(New SqlParameter("@EDIAddressSender", strEDIAddressSender))
          sqlCmd.Parameters.Add(New SqlParameter("@EDIAddressReceiver", strEDIAddressReceiver))
          sqlCmd.Parameters.Add(New SqlParameter("@MessageType", strMessageType))
          sqlCmd.Parameters.Add(New SqlParameter("@MessageNo", strMessageNo))
          sqlCmd.Parameters.Add(New SqlParameter("@MessageStatus", strMessageStatus))
          sqlCmd.Parameters.Add(New SqlParameter("@MessageFileName", strFileName))
          sqlCmd.Parameters.Add(New SqlParameter("@CreatedDate", dtmCreatedDate))
          sqlCmd.ExecuteNonQuery()
        End Using

        '-- 2. Fetch the new AutoNumber
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
          longNewAutoNumber = CLng(sqlCmd.ExecuteScalar())
        End Using

      Catch ex As Exception
        Throw New ApplicationException("clsSMSEDIControlMessages.InsertEDIControlMessages: Error inserting record to table ""EDIControlMessages"": " & ex.Message, ex)
      End Try

      Return longNewAutoNumber

    End Function
#End Region

  End Class
End Namespace
