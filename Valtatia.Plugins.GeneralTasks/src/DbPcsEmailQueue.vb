Imports System.Data.SqlClient

''' <summary>
''' One row of the EmailQueue table, the PCS database's e-mail spool, keyed by EmailQueueID. A row
''' is pending while EmailQueueSentUtc is NULL.
''' </summary>
Public Class DbPcsEmailQueue

    ''' <summary>
    ''' Shared by every command built in this class as its CommandTimeout.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    Public Property EmailQueueID As Integer
    Public Property EmailQueueFrom As String
    Public Property EmailQueueTo As String
    Public Property EmailQueueSubject As String
    Public Property EmailQueueBody As String
    ''' <summary>
    ''' Nothing means the mail has not been sent. LoadAllPendingAsync selects only rows where this
    ''' is NULL, and Save writes it back as NULL when it has no value, so the row stays pending.
    ''' </summary>
    Public Property EmailQueueSentUtc As DateTime?
    ''' <summary>
    ''' A NULL in the table is read as 0, the same way the ISNULL in the pending query treats it.
    ''' </summary>
    Public Property EmailQueueSendTries As Integer
    Public Property EmailQueueError As String

    ''' <summary>
    ''' Columns are read by ordinal, so their order must match the SELECT list in
    ''' LoadAllPendingAsync. A reordered SELECT would put values into the wrong properties. Only the
    ''' ID is read without a null check.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        EmailQueueID = drReader(0)
        EmailQueueFrom = If(drReader.IsDBNull(1), Nothing, drReader(1))
        EmailQueueTo = If(drReader.IsDBNull(2), Nothing, drReader(2))
        EmailQueueSubject = If(drReader.IsDBNull(3), Nothing, drReader(3))
        EmailQueueBody = If(drReader.IsDBNull(4), Nothing, drReader(4))
        ' The typed Nothing keeps this If expression Nullable. Without it, a NULL column would
        ' become DateTime.MinValue instead of Nothing.
        EmailQueueSentUtc = If(drReader.IsDBNull(5), CType(Nothing, DateTime?), CType(drReader(5), DateTime))
        EmailQueueSendTries = If(drReader.IsDBNull(6), 0, drReader(6))
        EmailQueueError = If(drReader.IsDBNull(7), Nothing, drReader(7))
    End Sub

    ''' <summary>
    ''' The mails not sent yet that have been tried fewer than intMaxTries times, oldest first.
    ''' </summary>
    Public Shared Async Function LoadAllPendingAsync(ByVal intMaxTries As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsEmailQueue))
        ' With @MaxTries = 3, rows with NULL, 0, 1 or 2 tries are returned and a row at 3 is not.
        ' An empty result gives an empty list, not Nothing.
        Dim strSQL As String = "SELECT [EmailQueueID], [EmailQueueFrom], [EmailQueueTo], [EmailQueueSubject], [EmailQueueBody], [EmailQueueSentUtc], [EmailQueueSendTries], [EmailQueueError]" & vbNewLine &
            "FROM [EmailQueue]" & vbNewLine & "WHERE ([EmailQueueSentUtc] IS NULL) AND (ISNULL([EmailQueueSendTries], 0) < @MaxTries)" & vbNewLine & "ORDER BY [EmailQueueID]"
        Dim lstRecords As New List(Of DbPcsEmailQueue)
        ' When the connection has an open transaction, SqlClient requires that transaction to be
        ' passed here, or the command fails.
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.Parameters.Add("@MaxTries", SqlDbType.Int).Value = intMaxTries
            Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
                Do While Await drReader.ReadAsync()
                    lstRecords.Add(New DbPcsEmailQueue(drReader))
                Loop
            End Using
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Writes back the outcome of a send: the sent time, the number of tries and the last error.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        ' All three outcome columns are overwritten from the object's current values, so it must
        ' hold the full outcome before this is called. If no row has this ID, nothing is updated
        ' and no error is raised.
        Dim strSQL As String = "UPDATE [EmailQueue]" & vbNewLine & "SET [EmailQueueSentUtc] = @EmailQueueSentUtc, [EmailQueueSendTries] = @EmailQueueSendTries, [EmailQueueError] = @EmailQueueError" & vbNewLine & "WHERE ([EmailQueueID] = @EmailQueueID)"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.Parameters.Add("@EmailQueueID", SqlDbType.Int).Value = EmailQueueID
            ' CObj gives both branches the type Object, so a missing time is sent as DBNull and
            ' stored as NULL.
            scCommand.Parameters.Add("@EmailQueueSentUtc", SqlDbType.DateTime).Value = If(EmailQueueSentUtc.HasValue, CObj(EmailQueueSentUtc.Value), DBNull.Value)
            scCommand.Parameters.Add("@EmailQueueSendTries", SqlDbType.Int).Value = EmailQueueSendTries
            ' A Nothing error becomes DBNull, which clears any earlier error stored in the row.
            scCommand.Parameters.Add("@EmailQueueError", SqlDbType.NVarChar).Value = If(EmailQueueError, CObj(DBNull.Value))
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

End Class
