' Pulls pallet records from each active remote site's SQL Server database into the local
' PalletRemote table, tracking progress per site with a row-version watermark stored in xDBSynch.
' RunTaskAsync loads the site list and drops sites whose connection value is unusable. For each
' remaining site it counts pending rows, then calls SyncBatch repeatedly until a batch comes back
' smaller than the batch size. SyncBatch reads the next slice from the remote joins into a
' DataTable, bulk-copies it into a session temp table on the local connection, and merges it into
' PalletRemote. Each batch commits together with its saved watermark in one local transaction, and
' a failure at one site is logged without stopping the others.
Option Compare Text

Imports PlantControlSystem.Service.DataContracts
Imports System.Data.SqlClient
Imports System.Runtime.ExceptionServices

<ScheduledTask2("Remote Pallet Sync", "Syncs pallets to/from remote sites over a VPN.", False)>
<ScheduledTask2Param("Sync", "MaxBatchSize", GetType(Integer), False, "The maximum number of pallets to sync in a single query. Defaults to 1000.")>
Public Class RemotePalletSyncTask
    Implements IScheduledTask2

    ''' <summary>
    ''' Used when the MaxBatchSize parameter is not supplied; it bounds the TOP clause of each
    ''' remote read and decides when the batch loop stops.
    ''' </summary>
    Private Const DEFAULT_MAX_BATCH_SIZE As Integer = 1000

    ''' <summary>
    ''' Filled from the service provider at the start of each run and read by the helper methods
    ''' afterwards; _maxBatchSize is the row limit passed to every SyncBatch call.
    ''' </summary>
    Private _logger As IPluginLoggerService
    Private _database As IPluginDatabaseService
    Private _maxBatchSize As Integer

    ''' <summary>
    '''     Represents a site from which pallet data will be synced, and the settings/parameters for that sync source.
    ''' </summary>
    Private Class SyncSource
        Public ReadOnly Property DBSynchID As Guid
        Public ReadOnly Property DBSynchSiteName As String
        Public ReadOnly Property DBSynchURL As String
        Public ReadOnly Property DBSynchSupplierCode As String
        ''' <summary>
        ''' Watermark: the largest combined row version already merged from this site. Nothing means
        ''' the site has never synced, and callers treat it as 0 so the first batch starts from the
        ''' beginning.
        ''' </summary>
        Public Property DBSynchLastPalletRowVersion As Long?

        ''' <summary>
        ''' Reads the reader's current row, so it must only be called after a successful ReadAsync;
        ''' being private, LoadAsync is the only way to build a source. A database NULL watermark
        ''' becomes Nothing rather than failing the cast.
        ''' </summary>
        Private Sub New(reader As SqlDataReader)
            Me.DBSynchID = CType(reader("DBSynchID"), Guid)
            Me.DBSynchSiteName = CType(reader("DBSynchSiteName"), String)
            Me.DBSynchURL = CType(reader("DBSynchURL"), String)
            Me.DBSynchSupplierCode = CType(reader("DBSynchSupplierCode"), String)
            Me.DBSynchLastPalletRowVersion = If(
                reader.IsDBNull(reader.GetOrdinal("DBSynchLastPalletRowVersion")),
                Nothing,
                CType(reader("DBSynchLastPalletRowVersion"), Long?)
            )
        End Sub

        ''' <summary>
        ''' Writes back only this site's watermark, keyed by DBSynchID. RunTaskAsync passes the
        ''' batch's local transaction so the new watermark commits or rolls back together with the
        ''' merged pallets.
        ''' </summary>
        Public Async Function SaveAsync(
            localConnection As SqlConnection,
            Optional localTransaction As SqlTransaction = Nothing
        ) As Task
            Const SQL_UPDATE As String = "UPDATE [xDBSynch]
SET [DBSynchLastPalletRowVersion] = @DBSynchLastPalletRowVersion
WHERE [DBSynchID] = @DBSynchID"

            Using localCommand = SqlCommandFactory.Create(
                SQL_UPDATE,
                localConnection,
                localTransaction
            )
                ' A Nothing watermark is stored as NULL; CObj gives both If branches a common
                ' Object type.
                localCommand.Parameters.Add("@DBSynchLastPalletRowVersion", SqlDbType.BigInt).Value = If(Me.DBSynchLastPalletRowVersion, CObj(DBNull.Value))
                localCommand.Parameters.Add("@DBSynchID", SqlDbType.UniqueIdentifier).Value = Me.DBSynchID

                Await localCommand.ExecuteNonQueryAsync()
            End Using
        End Function

        ''' <summary>
        ''' Returns every xDBSynch row flagged both active and pallet-enabled; an empty list means a
        ''' run does nothing beyond opening and closing the local connection.
        ''' </summary>
        Public Shared Async Function LoadAsync(
            localConnection As SqlConnection,
            Optional localTransaction As SqlTransaction = Nothing
        ) As Task(Of List(Of SyncSource))
            Dim lstSources As New List(Of SyncSource)

            Const SQL_SELECT As String = "SELECT [DBSynchID], [DBSynchSiteName], [DBSynchURL], [DBSynchSupplierCode], [DBSynchLastPalletRowVersion]
FROM [xDBSynch]
WHERE [DBSynchIsActive] = 1
AND [DBSynchIsPallet] = 1"

            Using localCommand = SqlCommandFactory.Create(
                SQL_SELECT,
                localConnection,
                localTransaction
            )
                Using reader = Await localCommand.ExecuteReaderAsync()
                    Try
                        Do While Await reader.ReadAsync()
                            lstSources.Add(New SyncSource(reader))
                        Loop
                    Finally
                        reader.Close()
                    End Try
                End Using
            End Using

            Return lstSources
        End Function

    End Class

    ''' <summary>
    ''' Outcome of one SyncBatch call: rows read from the remote site, which can exceed the limit
    ''' because of WITH TIES, the highest row version among them, and how many the merge inserted
    ''' versus updated.
    ''' </summary>
    Private Class SyncResult
        Public ReadOnly Property RecordsSynced As Integer
        Public ReadOnly Property NewRowVersion As Long
        Public ReadOnly Property CountInserted As Integer
        Public ReadOnly Property CountUpdated As Integer

        Public Sub New(recordsSynced As Integer, newRowVersion As Long, countInserted As Integer, countUpdated As Integer)
            Me.RecordsSynced = recordsSynced
            Me.NewRowVersion = newRowVersion
            Me.CountInserted = countInserted
            Me.CountUpdated = countUpdated
        End Sub
    End Class

    Public Async Function RunTaskAsync(
        dTriggerTimestamp As Date,
        dicParameters As Generic.Dictionary(Of String, String),
        pspServiceProvider As IPluginServiceProvider
    ) As Task Implements IScheduledTask2.RunTaskAsync
        ' Anything not caught per site, such as failing to open the local connection or load the
        ' site list, ends the whole run and is logged as an error instead of propagating.
        Try
            Me._logger = pspServiceProvider.GetService(Of IPluginLoggerService)()
            Me._database = pspServiceProvider.GetService(Of IPluginDatabaseService)()
            Me._maxBatchSize = modTaskParams.GetParamInt(dicParameters, "MaxBatchSize", DEFAULT_MAX_BATCH_SIZE)

            ' One local connection is shared by every site and every batch, so the #Source temp
            ' table SyncBatch creates on it lives for the whole session unless dropped.
            Using localConnection As New SqlConnection(Me._database.PcsConnectionString)
                Await localConnection.OpenAsync()

                Dim lstSources = Await SyncSource.LoadAsync(localConnection)

                ' Remove any sources that don't make sense to sync from, e.g. they're not setup completely or not configured right.
                lstSources.RemoveAll(
                    Function(x As SyncSource) As Boolean
                        Dim uriLocalHost As New Uri("http://localhost/")

                        If String.IsNullOrEmpty(x.DBSynchSiteName) Then
                            ' Without a site name the sync can't be identified, so skip the site.
                            Return True
                        End If

                        ' An empty connection value leaves nothing to connect to.
                        If String.IsNullOrEmpty(x.DBSynchURL) Then
                            Return True
                        End If

                        ' Only SQL Server connection strings are supported; skip sites configured with a URL.
                        If Uri.TryCreate(x.DBSynchURL, UriKind.Absolute, uriLocalHost) Then
                            Return True

                        Else
                            ' A value that is not an absolute URI must still be accepted by
                            ' SqlConnectionStringBuilder; one it rejects is dropped here instead
                            ' of failing later in the SqlConnection constructor.
                            Try
                                ' Check if the site URL in [xDBSynch].[DBSynchURL] is a valid connection string
                                Dim remoteConnStrBuilder = New SqlConnectionStringBuilder(x.DBSynchURL)
                            Catch ex As Exception
                                ' The connection string can't be used, so skip trying to sync it.
                                Return True
                            End Try
                            ' Kept: the value is used as the remote database's connection string.
                            Return False
                        End If
                    End Function
                )

                ' Sites are synced one after another; the inner Try means a failure at one site is
                ' only logged as a warning and the loop continues with the next.
                For Each source In lstSources
                    Me._logger?.LogDebug(String.Format("Attempting sync from site ""{0}""...", source.DBSynchSiteName))

                    Try
                        Dim countRecordsSynced As Integer
                        Dim countRecordsInserted As Integer
                        Dim countRecordsUpdated As Integer

                        Using remoteConnection As New SqlConnection(source.DBSynchURL)
                            Await remoteConnection.OpenAsync()

                            countRecordsSynced = 0
                            countRecordsInserted = 0
                            countRecordsUpdated = 0
                            ' A source that has never synced counts from row version 0, i.e.
                            ' everything. The count only decides whether to sync and feeds the log
                            ' line; the batches do not depend on it.
                            Dim intNumRecordsToSync As Integer = Await Me.GetRecordCountToSync(
                                source.DBSynchLastPalletRowVersion.GetValueOrDefault(),
                                remoteConnection
                            )

                            ' With nothing pending, no local transaction is opened and no
                            ' watermark is written.
                            If intNumRecordsToSync > 0 Then
                                Me._logger?.LogInfo(String.Format("Syncing {0} remote pallets from site ""{1}""...", intNumRecordsToSync, source.DBSynchSiteName))

                                Dim batchResult As SyncResult = Nothing

                                ' Each pass handles one batch in its own local transaction, so
                                ' committed batches survive a later failure. The loop repeats
                                ' while a batch returns at least _maxBatchSize rows: with a limit
                                ' of 1000, a batch of 1000 or more (ties can push it to 1003)
                                ' triggers another read, while 999 means the site is drained.
                                Do
                                    Using localTransaction As SqlTransaction = localConnection.BeginTransaction()
                                        ' Read fresh each pass, since a successful batch advances
                                        ' the source's watermark before the next iteration.
                                        Dim startRowVersion As Long = source.DBSynchLastPalletRowVersion.GetValueOrDefault()
                                        batchResult = Await Me.SyncBatch(
                                            startRowVersion,
                                            Me._maxBatchSize,
                                            source.DBSynchSupplierCode,
                                            localConnection,
                                            localTransaction,
                                            remoteConnection
                                        )

                                        ' An empty batch leaves the watermark unchanged; the
                                        ' transaction still commits, though nothing was written in
                                        ' it.
                                        If batchResult.RecordsSynced > 0 Then
                                            source.DBSynchLastPalletRowVersion = batchResult.NewRowVersion
                                            ' Saved in the same transaction as the merge so the
                                            ' watermark never moves past rows that were rolled
                                            ' back.
                                            Await source.SaveAsync(localConnection, localTransaction)

                                            Me._logger?.LogDebug(
                                                String.Format(
                                                    "Synced {0} pallets on this batch cycle (rowversions {1} to {2}, {3} inserted, {4} existing/updated)",
                                                    batchResult.RecordsSynced,
                                                    startRowVersion,
                                                    batchResult.NewRowVersion,
                                                    batchResult.CountInserted,
                                                    batchResult.CountUpdated
                                                )
                                            )

                                            countRecordsSynced += batchResult.RecordsSynced
                                            countRecordsInserted += batchResult.CountInserted
                                            countRecordsUpdated += batchResult.CountUpdated
                                        End If

                                        ' If SyncBatch or SaveAsync throws, this is skipped and
                                        ' disposing the transaction rolls back that batch's merge
                                        ' and watermark together.
                                        localTransaction.Commit()
                                    End Using
                                Loop While batchResult.RecordsSynced >= Me._maxBatchSize
                            End If

                            remoteConnection.Close()
                        End Using

                        If countRecordsSynced > 0 Then
                            Me._logger.LogInfo(
                                String.Format(
                                    "Synced {0} remote pallets from site ""{1}"": {2} new, {3} existing.",
                                    countRecordsSynced,
                                    source.DBSynchSiteName,
                                    countRecordsInserted,
                                    countRecordsUpdated
                                )
                            )
                        End If

                    Catch ex As Exception
                        ' Only the exception type and message are logged. The next run reloads
                        ' watermarks from xDBSynch, so it resumes after the last committed batch.
                        Me._logger?.LogWarning(
                            String.Format(
                                "Failed to sync external pallets from site ""{0}"": {1} {2}",
                                source.DBSynchSiteName,
                                ex.GetType().Name,
                                ex.Message
                            )
                        )
                    End Try
                Next

                ' Do this after all syncing completes.
                localConnection.Close()
            End Using
        Catch ex As Exception
            Me._logger?.LogError("There was an error syncing pallet data to remote site.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads changed rows past startRowVersion from the remote site and upserts them into
    ''' PalletRemote under supplierCode within the caller's transaction. It returns the counts and
    ''' new watermark but neither commits nor updates the source; RunTaskAsync does both.
    ''' </summary>
    Private Async Function SyncBatch(
        startRowVersion As Long,
        maxNumRecords As Integer,
        supplierCode As String,
        localConnection As SqlConnection,
        localTransaction As SqlTransaction,
        remoteConnection As SqlConnection
    ) As Task(Of SyncResult)
        Dim lngNewRowVersion As Long
        Dim intRowVersionOrdinal As Integer
        Dim lngRecordIndex As Integer
        Dim intRecordCounter As Integer
        Dim lngRowVersion As Long
        Dim intNumRecordsSynced As Integer
        ' Holds a failure from the bulk copy or merge so the temp table can still be dropped
        ' before the error is rethrown.
        Dim exSQL As Exception = Nothing
        Dim intOutputCountInserted As Integer = 0
        Dim intOutputCountUpdated As Integer = 0

        Dim command As SqlCommand

        ' Get from remote database
        Dim SQL_SELECT As String = "SELECT TOP (@Limit) WITH TIES pd.[fldPalletID] AS [PalletRemotePalletID],
pd.[fldTransactionID] AS [PalletRemoteSerial],
t.[fldProductCode] AS [PalletRemoteProductCode],
t.[fldTransactionDateTime] AS [PalletRemoteDate],
t.[fldTransactionExpiryDate] AS [PalletRemoteExpDate],
t.[fldTransactionPieces] AS [PalletRemotePieces],
t.[fldTransactionNetWeight] AS [PalletRemoteWeight],
t.[fldExternalSerial] AS [PalletRemoteExternalSerial],
CAST(CASE WHEN pd.[PalletDetailRowVersion] > t.[TransactionRowVersion] THEN pd.[PalletDetailRowVersion] ELSE t.[TransactionRowVersion] END AS BIGINT) AS [RowVersion]
FROM [PalletDetails] pd
INNER JOIN [Pallet] p ON pd.[fldPalletID] = p.[fldPalletID]
INNER JOIN [Transaction] t ON pd.[fldTransactionID] = t.[fldTransactionID]
WHERE pd.[PalletDetailRowVersion] > @StartRowVersion
OR t.[TransactionRowVersion] > @StartRowVersion
ORDER BY [RowVersion] ASC"

        ' Matches on supplier code, remote pallet ID and serial, comparing text
        ' case-insensitively, so a given remote row from a supplier always lands on one
        ' PalletRemote record. New rows get a NEWID key; matched rows have every data column
        ' overwritten. Each row's action is captured in @Output and returned as the result set.
        Dim SQL_MERGE As String = "DECLARE @Output TABLE([PalletRemoteID] UNIQUEIDENTIFIER, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);
MERGE INTO [PalletRemote] AS d
USING #Source AS s
ON d.[PalletRemoteSupplierCode] COLLATE SQL_Latin1_General_CP1_CI_AS = @SupplierCode COLLATE SQL_Latin1_General_CP1_CI_AS
AND d.[PalletRemotePalletID] = s.[PalletRemotePalletID]
AND d.[PalletRemoteSerial] COLLATE SQL_Latin1_General_CP1_CI_AS = s.[PalletRemoteSerial] COLLATE SQL_Latin1_General_CP1_CI_AS
WHEN NOT MATCHED BY TARGET THEN
	INSERT ([PalletRemoteID], [PalletRemotePalletID], [PalletRemoteSerial], [PalletRemoteProductCode], [PalletRemoteDate], [PalletRemoteExpDate], [PalletRemotePieces], [PalletRemoteWeight], [PalletRemoteSupplierCode], [PalletRemoteExternalSerial])
	VALUES (NEWID(), s.[PalletRemotePalletID], s.[PalletRemoteSerial], s.[PalletRemoteProductCode], s.[PalletRemoteDate], s.[PalletRemoteExpDate], s.[PalletRemotePieces], s.[PalletRemoteWeight], @SupplierCode, s.[PalletRemoteExternalSerial])
WHEN MATCHED THEN
	UPDATE SET d.[PalletRemoteProductCode] = s.[PalletRemoteProductCode], d.[PalletRemoteDate] = s.[PalletRemoteDate], d.[PalletRemoteExpDate] = s.[PalletRemoteExpDate], d.[PalletRemotePieces] = s.[PalletRemotePieces], d.[PalletRemoteWeight] = s.[PalletRemoteWeight], d.[PalletRemoteSupplierCode] = @SupplierCode, d.[PalletRemoteExternalSerial] = s.[PalletRemoteExternalSerial]
OUTPUT INSERTED.[PalletRemoteID], $action, s.[__RecordIndex__] INTO @Output;
SELECT * FROM @Output"

        ' Drop the temp table
        Dim SQL_DROP As String = "DROP TABLE #Source"

        Using dtSource As New DataTable

            ' A row qualifies if either its pallet detail or its transaction changed after the
            ' watermark, and RowVersion is the larger of the two. Ordering by it with TOP WITH
            ' TIES reads every row sharing the last version in one batch: with limit 1000 and rows
            ' 1000 to 1002 all at version 5000, 1002 rows come back, so the next batch starting
            ' above 5000 skips none.
            command = SqlCommandFactory.Create(
                SQL_SELECT,
                remoteConnection
            )
            Using command
                command.Parameters.Add(New SqlParameter("@Limit", SqlDbType.Int) With {.Value = maxNumRecords})
                command.Parameters.Add(New SqlParameter("@StartRowVersion", SqlDbType.BigInt) With {.Value = startRowVersion})

                dtSource.Clear()

                Using reader = Await command.ExecuteReaderAsync()
                    Try
                        ' DataTable.Load takes its column names from the query aliases, which
                        ' match the #Source columns the bulk copy maps to.
                        dtSource.Load(reader)
                    Finally
                        reader.Close()
                    End Try
                End Using
            End Using

            ' Get the last row version in the set
            intRowVersionOrdinal = dtSource.Columns.IndexOf("RowVersion")
            ' Starting from startRowVersion means an empty result keeps the old watermark. Taking
            ' the maximum rather than the last row keeps this independent of the ORDER BY.
            lngNewRowVersion = startRowVersion
            For Each dr As DataRow In dtSource.Rows
                lngRowVersion = CLng(dr(intRowVersionOrdinal))
                If lngRowVersion > lngNewRowVersion Then
                    lngNewRowVersion = lngRowVersion
                End If
            Next

            intNumRecordsSynced = dtSource.Rows.Count

            'Dump the rowversion
            dtSource.Columns.Remove("RowVersion")
            ' Add the record index so we can track what required the most recent rowversion
            lngRecordIndex = dtSource.Columns.Add("__RecordIndex__", GetType(Long)).Ordinal

            ' RowVersion must be removed first because #Source has no such column and every
            ' remaining column is mapped by name. Each row then gets its position 0, 1, 2 and so
            ' on in __RecordIndex__, which the merge carries into its OUTPUT rows.
            intRecordCounter = 0
            For Each dr As DataRow In dtSource.Rows
                dr(lngRecordIndex) = intRecordCounter
                intRecordCounter += 1
            Next

            ' An empty batch skips every local statement, so no temp table is created or dropped.
            If dtSource.Rows.Count > 0 Then

                'Create a temp table to paste the results in to do the upsert merge
                SQL_SELECT = "CREATE TABLE #Source ([PalletRemotePalletID] BIGINT NOT NULL, [PalletRemoteSerial] NVARCHAR(50) NOT NULL, [PalletRemoteProductCode] NVARCHAR(50) NOT NULL, [PalletRemoteDate] DATETIME NOT NULL, [PalletRemoteExpDate] DATETIME NOT NULL, [PalletRemotePieces] INT NULL, [PalletRemoteWeight] NUMERIC(18,4) NOT NULL, [PalletRemoteExternalSerial] NVARCHAR(250) NULL, [__RecordIndex__] BIGINT NOT NULL)"

                command = SqlCommandFactory.Create(
                    SQL_SELECT,
                    localConnection,
                    localTransaction
                )
                Using command
                    Await command.ExecuteNonQueryAsync()
                End Using

                Try
                    ' The bulk copy is given the caller's transaction because the connection
                    ' already has one open and #Source was created inside it.
                    Using bulkCopy As New SqlBulkCopy(
                        localConnection,
                        SqlBulkCopyOptions.[Default],
                        localTransaction
                    )
                        'fast insert from memory to the temp table
                        bulkCopy.DestinationTableName = "#Source"

                        ' Mapping by name means column order in dtSource need not match #Source.
                        For Each dcX As DataColumn In dtSource.Columns
                            bulkCopy.ColumnMappings.Add(dcX.ColumnName, dcX.ColumnName)
                        Next

                        Await bulkCopy.WriteToServerAsync(dtSource)
                    End Using

                    command = SqlCommandFactory.Create(
                        SQL_MERGE,
                        localConnection,
                        localTransaction
                    )

                    Using command
                        command.Parameters.Add("@SupplierCode", SqlDbType.NVarChar).Value = supplierCode

                        Using reader = Await command.ExecuteReaderAsync()
                            Do While Await reader.ReadAsync()
                                ' MERGE reports $action in upper case; these lower-case cases
                                ' still match because Option Compare Text makes Select Case string
                                ' comparison case-insensitive.
                                Select Case reader.GetString(1)
                                    Case "insert"
                                        intOutputCountInserted += 1
                                    Case "update"
                                        intOutputCountUpdated += 1
                                End Select
                            Loop
                        End Using
                    End Using
                Catch ex As Exception
                    ' Caught so the DROP below still runs; leaving #Source on the shared session
                    ' would make the CREATE TABLE in the next batch fail.
                    exSQL = ex
                End Try

                ' Drop the temp table
                command = SqlCommandFactory.Create(
                    SQL_DROP,
                    localConnection,
                    localTransaction
                )
                Using command
                    Await command.ExecuteNonQueryAsync()
                End Using

                If exSQL IsNot Nothing Then
                    ' Rethrows the original exception with its stack trace preserved after
                    ' cleanup, so the caller's transaction rolls back.
                    ExceptionDispatchInfo.Capture(exSQL).Throw()
                End If
            End If
        End Using

        ' For an empty batch this returns zero counts and the unchanged startRowVersion, which
        ' ends the caller's batch loop for any positive batch size.
        Return New SyncResult(
            intNumRecordsSynced,
            lngNewRowVersion,
            intOutputCountInserted,
            intOutputCountUpdated
        )
    End Function

    ''' <summary>
    ''' Counts all remote rows past the watermark, using the same joins and filter as the batch
    ''' query but with no limit.
    ''' </summary>
    Private Async Function GetRecordCountToSync(
        startRowVersion As Long,
        remoteConnection As SqlConnection
    ) As Task(Of Integer)
        Dim SQL_SELECT As String = "SELECT COUNT(*)
FROM [PalletDetails] pd
INNER JOIN [Pallet] p ON pd.[fldPalletID] = p.[fldPalletID]
INNER JOIN [Transaction] t ON pd.[fldTransactionID] = t.[fldTransactionID]
WHERE pd.[PalletDetailRowVersion] > @StartRowVersion
OR t.[TransactionRowVersion] > @StartRowVersion"

        Using command = SqlCommandFactory.Create(
            SQL_SELECT,
            remoteConnection
        )
            command.Parameters.Add(New SqlParameter("@StartRowVersion", SqlDbType.BigInt) With {.Value = startRowVersion})
            Return CInt(Await command.ExecuteScalarAsync())
        End Using
    End Function

End Class
