Imports System.Data.SqlClient

''' <summary>
''' One row of the EmailQueueAttachment table: a file attached to a mail of the EmailQueue table. A
''' row with a ContentID is sent inline.
''' </summary>
Public Class DbPcsEmailQueueAttachment

    Public Const SQLTIMEOUT As Integer = 30000

    Public Property EmailQueueAttachmentID As Integer
    Public Property EmailQueueID As Integer
    Public Property EmailQueueAttachmentFileName As String
    Public Property EmailQueueAttachmentMimeType As String
    Public Property EmailQueueAttachmentContentID As String
    ''' <summary>
    ''' After loading, a NULL column is held as an empty array rather than Nothing, so its Length
    ''' can be read without a null check.
    ''' </summary>
    Public Property EmailQueueAttachmentContent As Byte()

    ''' <summary>
    ''' Columns are read by ordinal, so they must stay in the order of the SELECT in
    ''' LoadByEmailQueueIDAsync. Both IDs are read without a null check.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        EmailQueueAttachmentID = drReader(0)
        EmailQueueID = drReader(1)
        EmailQueueAttachmentFileName = If(drReader.IsDBNull(2), Nothing, drReader(2))
        EmailQueueAttachmentMimeType = If(drReader.IsDBNull(3), Nothing, drReader(3))
        EmailQueueAttachmentContentID = If(drReader.IsDBNull(4), Nothing, drReader(4))
        EmailQueueAttachmentContent = If(drReader.IsDBNull(5), New Byte() {}, drReader(5))
    End Sub

    Public Shared Async Function LoadByEmailQueueIDAsync(ByVal intEmailQueueID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsEmailQueueAttachment))
        ' Rows come back in attachment ID order. A mail with no attachments gives an empty list.
        Dim strSQL As String = "SELECT [EmailQueueAttachmentID], [EmailQueueID], [EmailQueueAttachmentFileName], [EmailQueueAttachmentMimeType], [EmailQueueAttachmentContentID], [EmailQueueAttachmentContent]" & vbNewLine &
            "FROM [EmailQueueAttachment]" & vbNewLine & "WHERE ([EmailQueueID] = @EmailQueueID)" & vbNewLine & "ORDER BY [EmailQueueAttachmentID]"
        Dim lstRecords As New List(Of DbPcsEmailQueueAttachment)
        ' As with the queue rows, the transaction must be passed when the connection has one open.
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.Parameters.Add("@EmailQueueID", SqlDbType.Int).Value = intEmailQueueID
            ' The whole result, content bytes included, is read into memory before the reader
            ' closes.
            Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
                Do While Await drReader.ReadAsync()
                    lstRecords.Add(New DbPcsEmailQueueAttachment(drReader))
                Loop
            End Using
        End Using
        Return lstRecords
    End Function

End Class
