' Loads DbPcsTransaction records from SQL Server asynchronously. Each public Load method builds
' parameterised filter conditions, gets a command from CreateSelect, and passes it to
' LoadFromCommandAsync for the first row or to LoadFromCommandListAsync for every row. The
' caller's connection and optional transaction are threaded through to CreateSelect. Each command
' is disposed once its reader has been consumed.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbPcsTransaction
  Implements INotifyPropertyChanged

#Region " Load"

  ''' <summary>
  ''' Drops the session-scoped [#Source] temporary table. It must be given the same connection, and
  ''' transaction if any, that created the table. The command fails if the table does not exist.
  ''' </summary>
  Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
      Dim strSQL As String = "DROP TABLE [#Source]"
      Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
          scCommand.CommandTimeout = SQLTIMEOUT
          Await scCommand.ExecuteNonQueryAsync
      End Using
  End Function

  ''' <summary>
  ''' Returns the first column of the first row, or Nothing when there are no rows. A database NULL
  ''' comes back as DBNull.Value, so callers must check for both.
  ''' </summary>
  Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
      Dim objResult As Object = Nothing
      objResult = Await scCommand.ExecuteScalarAsync
      Return objResult
  End Function

  ''' <summary>
  ''' Only the first row is turned into an object and any further rows are ignored. The result is
  ''' Nothing when nothing matches, so single-record callers must handle Nothing.
  ''' </summary>
  Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbPcsTransaction)
      Dim objResult As DbPcsTransaction = Nothing

      Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
          Try
              If Await drReader.ReadAsync() Then
                  objResult = New DbPcsTransaction(drReader)
              End If
          Finally
              drReader.Close()
          End Try
      End Using

      Return objResult
  End Function

  ''' <summary>
  ''' Creates one object per row, in the order the reader returns them. An empty result gives an
  ''' empty list, not Nothing.
  ''' </summary>
  Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsTransaction))
      Dim objResult As New List(Of DbPcsTransaction)

      Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
          Try
              While Await drReader.ReadAsync
                  objResult.Add(New DbPcsTransaction(drReader))
              End While
          Finally
              drReader.Close()
          End Try
      End Using

      Return objResult
  End Function

#Region "BySoldProcessorID"

  ''' <summary>
  ''' Each condition is added only when its argument has a value. For example, blnSold = True with
  ''' lngProcessorID = Nothing sends only the fldTransactionSold condition and its Bit parameter.
  ''' Both Nothing passes empty arrays to CreateSelect.
  ''' </summary>
  Public Shared Async Function LoadBySoldProcessorIDAsync(ByVal blnSold As Boolean?, ByVal lngProcessorID As Long?, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of DbPcsTransaction))
      Dim objResult As List(Of DbPcsTransaction) = Nothing
      Dim lstWhere As New List(Of String)
      Dim lstParams As New List(Of SqlParameter)
      If blnSold.HasValue Then
          lstWhere.Add("[fldTransactionSold] = @fldTransactionSold")
          lstParams.Add(CreateParam("@fldTransactionSold", SqlDbType.Bit, blnSold.Value))
      End If
      If lngProcessorID.HasValue Then
          lstWhere.Add("[ProcessorID] = @ProcessorID")
          lstParams.Add(CreateParam("@ProcessorID", SqlDbType.BigInt, lngProcessorID.Value))
      End If
      Using scCommand As SqlClient.SqlCommand = CreateSelect(lstWhere.ToArray(), lstParams.ToArray(), Nothing, scConnection, stTransaction)
          objResult = Await LoadFromCommandListAsync(scCommand)
      End Using
      Return objResult
  End Function

#End Region

#Region "ByProductCodeExternalSerial"

    ''' <summary>
    ''' Both values are sent as NVarChar parameters. Only the first matching row is returned, or
    ''' Nothing if none match.
    ''' </summary>
    Public Shared Async Function LoadByProductCodeExternalSerialAsync(ByVal strProductCode As String, ByVal strExternalSerial As String, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbPcsTransaction)
        Dim objResult As DbPcsTransaction = Nothing
        Using scCommand As SqlClient.SqlCommand = CreateSelect(New String() {"[fldProductCode] = @fldProductCode", "[fldExternalSerial] = @fldExternalSerial"}, New SqlParameter() {CreateParam("@fldProductCode", SqlDbType.NVarChar, strProductCode), CreateParam("@fldExternalSerial", SqlDbType.NVarChar, strExternalSerial)}, Nothing, scConnection, stTransaction)
            objResult = Await LoadFromCommandAsync(scCommand)
        End Using
        Return objResult
    End Function

#End Region

#Region "ByExternalSerial"

    ''' <summary>
    ''' If several rows share the serial, only the first row the query returns is kept.
    ''' </summary>
    Public Shared Async Function LoadByExternalSerialAsync(ByVal strExternalSerial As String, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbPcsTransaction)
        Dim objResult As DbPcsTransaction = Nothing
        Using scCommand As SqlClient.SqlCommand = CreateSelect(New String() {"[fldExternalSerial] = @fldExternalSerial"}, New SqlParameter() {CreateParam("@fldExternalSerial", SqlDbType.NVarChar, strExternalSerial)}, Nothing, scConnection, stTransaction)
            objResult = Await LoadFromCommandAsync(scCommand)
        End Using
        Return objResult
    End Function

#End Region

#End Region

End Class
