' Helpers that push an array of DbPcsLot records through a session temp table named #Source and
' apply a merge whose output is mapped back onto the array. All of them run on the caller's
' connection and transaction. The expected sequence is: create #Source (the full merge shape or
' the ID-only delete shape), bulk copy the rows into it, execute the merge command through
' ProcessMergeAsync, then drop #Source. Because the table name is fixed, only one #Source can
' exist per session, so each create must be matched by a drop before the next create.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbPcsLot
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Reads the merge command's result rows. Column 0 is a lot ID, column 1 is the action name,
    ''' and column 2 is either null or a zero-based position in atRecords. For example, the row
    ''' (1234, "INSERT", 3) sets atRecords(3).fldLotID to 1234 and adds one to the insert count.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords() As DbPcsLot,
                                               ByVal scMerge As SqlCommand,
                                               ByVal scConnection As SqlConnection,
                                               ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim iInserted As Integer
        Dim iUpdated As Integer
        Dim iDeleted As Integer

        Using myReader As SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try
                ' A row whose column 2 is null still counts toward the totals, but no record gets
                ' an ID written to it.
                Do While Await myReader.ReadAsync
                    'Update record index
                    If Not myReader.IsDBNull(2) Then atRecords(myReader(2)).fldLotID = myReader(0)

                    'Collect changes
                    Select Case CStr(myReader(1)).ToLower
                        Case "insert"
                            iInserted += 1
                        Case "update"
                            iUpdated += 1
                        Case "delete"
                            iDeleted += 1
                    End Select
                Loop
            Finally
                myReader.Close()
            End Try
        End Using

        ' The totals cover every row the reader returned, whether or not an ID was written back to
        ' a record.
        Return New Changes(iInserted, iUpdated, iDeleted)
    End Function
    ''' <summary>
    ''' Fills a DataTable shaped by CreateBulkMergeTable, one row per record, and bulk copies it
    ''' into #Source. #Source must already exist on this connection, so
    ''' CreateMergeSourceTempTableAsync has to run first.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbPcsLot,
                                                           ByVal scConnection As SqlConnection,
                                                           ByVal stTransaction As SqlTransaction) As Task
        Using dt = DbPcsLot.CreateBulkMergeTable
            Dim dr As DataRow

            ' Rows are added in array order, so the Nth record is the Nth row sent to the server.
            For Each rcd In atRecords
                dr = dt.NewRow
                rcd.SetRowMerge(dr)
                dt.Rows.Add(dr)
            Next

            ' The bulk copy is given the caller's transaction so its inserts belong to the same
            ' unit of work as the create, merge and drop.
            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulkCopy.DestinationTableName = "#Source"
                ' Each column is mapped by name, so the DataTable's column order does not need to
                ' match the column order of #Source.
                For Each oColumn As DataColumn In dt.Columns
                    scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next
                Await scBulkCopy.WriteToServerAsync(dt)
            End Using
        End Using

        Return
    End Function
    ''' <summary>
    ''' Creates the merge staging table as a local temp table, which only this session can see.
    ''' __RecordIndex__ numbers rows from 0 in the order they are inserted, which lines up with the
    ''' zero-based positions that ProcessMergeAsync reads from column 2. __MODIFIED__ is NOT NULL,
    ''' so every uploaded row must supply a value for it.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection,
                                                             ByVal stTransaction As SqlTransaction) As Task
        Dim sSQL As String

        'This gets run after upload when data is bulk copied to the temp table
        sSQL = "CREATE TABLE [#Source] ([fldLotID] BIGINT, [fldDate] DATETIME, [fldLotNumber] INT, " &
                                      "[fldDeliveryDate] DATETIME, [fldPen] VARCHAR(MAX), [fldProducerID] BIGINT, [fldAgentID] BIGINT, " &
                                      "[fldNLISMode] BIT, [fldSpecieCode] SMALLINT, [fldGradeFedCode] VARCHAR(MAX), " &
                                      "[fldHeadCount] INT, [fldHeadCondemned] INT, [fldHeadDOA] INT, [fldTailtag] VARCHAR(MAX), " &
                                      "[fldTrim] SMALLINT, [fldNote] VARCHAR(MAX), [fldDefaultPriceKG] SMALLMONEY, [fldGSTExempt] BIT, " &
                                      "[fldLevyPerHead] SMALLMONEY, [fldWeighBillNo] INT, [fldMSANo] VARCHAR(MAX), " &
                                      "[fldMSABreedPerc] SMALLINT, [fldMSAHGPStatus] BIT, [fldMSARinseFlush] BIT, " &
                                      "[fldMSAMilkFedVealer] BIT, [fldMSAHungMethod] VARCHAR(MAX), [fldLotProcessed] BIT, " &
                                      "[fldLevyPecentage] SMALLMONEY, [fldMSRequired] BIT, [fldLevyPerKilo] SMALLMONEY, [fldTest] VARCHAR(MAX), " &
                                      "[fldComment] VARCHAR(MAX), [fldLevyPHD] SMALLMONEY, [fldHideCompanyID] BIGINT, " &
                                      "[fldMSASaleyard] BIT, [fldProcessorID] BIGINT, [fldPrivateKill] BIT, " &
                                      "[fldFemalePricePenalty] SMALLMONEY, [fldLotOrganicRegistrtionNo] VARCHAR(MAX), " &
                                      "[fldLotServiceKill] BIT, [fldLotOrderNo] VARCHAR(MAX), [fldLotAdjustmentNote] VARCHAR(MAX), " &
                                      "[fldLotAdjustmentPrice] MONEY, [fldLotAdjustmentGST] BIT, [fldPricingCode] VARCHAR(MAX), " &
                                      "[fldLotFileMSA] VARCHAR(MAX), [fldLotFileNVD] VARCHAR(MAX), [fldLotFileOrganic] VARCHAR(MAX), [fldLotLevyBIO] SMALLMONEY, " &
                                      "[fldLotExport] BIT, [fldLotTimeOwned] VARCHAR(MAX), [fldLotVendorBread] BIT, [fldLotBrand] VARCHAR(MAX), " &
                                      "[fldLotNLISUploaded] BIT, [fldMSAFeedType] VARCHAR(MAX), [fldMSANoDaysOnFeed] INT, " &
                                      "[fldMSAVendorDecCount] INT, [fldMSAVendorDecSerial] BIGINT, [fldMSANVDSNPrefix] VARCHAR(MAX), " &
                                      "[fldLotLineNo] INT, [fldEnableHideCredit] BIT, [VendorID] INT, [VendorPic] NVARCHAR(MAX), " &
                                      "[VendorMSA] NVARCHAR(MAX), [VendorLPANo] NVARCHAR(MAX), [OwnerLPANo] NVARCHAR(MAX), " &
                                      "[fldLotScheduleID] BIGINT, [LotImportedDate] DATETIME, [fldOperatorCode] INT, " &
                                      "[ServiceOrderID] BIGINT, [CarcaseOrderID] BIGINT, [ExternalID] VARCHAR(MAX), " &
                                      "[__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(sSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
        Return
    End Function
    ''' <summary>
    ''' Creates the ID-only form of #Source. It shares the name with the merge form, so it cannot
    ''' coexist with that table in the same session.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection,
                                                              ByVal stTransaction As SqlTransaction) As Task
        Dim sSQL As String

        'This gets run after upload when data is bulk copied to the temp table
        sSQL = "CREATE TABLE [#Source] ([fldLotID] BIGINT)"

        Using scCommand As New SqlCommand(sSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
        Return
    End Function
    ''' <summary>
    ''' Drops #Source, whichever form it was created in. Without this, a later create on the same
    ''' connection would fail because the name is still taken.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection,
                                                      ByVal stTransaction As SqlTransaction) As Task
        Dim sSQL As String

        'This gets run after upload is complete through merge
        sSQL = "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(sSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
        Return
    End Function
    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
        Dim oValue As Object

        'Execute command
        oValue = Await scCommand.ExecuteScalarAsync
        Return oValue
    End Function
End Class
