Imports System.Data.SqlClient

''' <summary>Part 005's record classes on the SQL Server stand-in (started by .ci/run), their tables made from the
''' plug-in's own schema as the PCS service stand-in makes them.</summary>
Public Class RecordClassTests
    ''' <summary>
    ''' Each test calls this first, so the plug-in's schema is applied to the PCS database on every
    ''' open, and the tables exist whichever test runs first. The caller owns the open connection
    ''' and disposes it through its Using block.
    ''' </summary>
    Private Const PCS As String = "Data Source=127.0.0.1,14330;Initial Catalog=PCS;User ID=sa;Password=standin"

    Private Shared Function Open() As SqlConnection
        PcsServiceHost.SchemaUpdater.Apply(PCS, New DatabaseSchemaSource().GetPcsDatabaseSchemaXml())
        Dim scConnection As New SqlConnection(PCS)
        scConnection.Open()
        Return scConnection
    End Function

    ''' <summary>
    ''' Builds an unsaved lot whose field values are all fixed except the external ID. The first
    ''' test loads the lot back by that ID, and the bulk test passes A and B. fldAgentID is left
    ''' unset, so it should load back as Nothing.
    ''' </summary>
    Private Shared Function NewLot(strExternalID As String) As DbPcsLot
        Return New DbPcsLot With {.fldDate = New Date(2024, 5, 1, 6, 30, 0), .fldLotNumber = 1, .fldPen = "P1", .fldNLISMode = True, .fldSpecieCode = 2, .fldGradeFedCode = "GF",
            .fldHeadCount = 10, .fldTailtag = "T", .fldNote = "", .fldDefaultPriceKG = 3.5D, .fldMSANo = "0", .fldProducerID = 77, .fldLevyPerHead = 1.25D, .ExternalID = strExternalID}
    End Function

    ''' <summary>
    ''' Builds an unsaved kill for the given lot ID and body number. The weight of 250.5 and fat
    ''' score of 3 are the values the kill tests read back and compare.
    ''' </summary>
    Private Shared Function NewKill(lngLotID As Long, intBody As Integer) As DbPcsKill
        Return New DbPcsKill With {.fldKillDate = New Date(2024, 5, 1), .fldKillWeight = 250.5D, .fldKillFatScore = 3, .fldOperatorCode = 1, .fldGradeCode = "G",
            .fldBruiseRight = "", .fldBruiseLeft = "", .fldLotID = lngLotID, .fldBodyNo = intBody, .fldKillStampHalal = True}
    End Function

    <Fact>
    Public Sub LotInsertsLoadsUpdatesAndDeletesItsRow()
        Using scConnection = Open()
            ' A GUID in N format is 32 hex digits; the first 20 of them give this run an external
            ' ID that no earlier row should hold. That lets the load by that field find only this
            ' lot.
            Dim strExternalID = Guid.NewGuid().ToString("N").Substring(0, 20)
            Dim dlNew = NewLot(strExternalID)
            dlNew.SaveAsync(scConnection).Wait()
            ' Saving a new lot fills in its generated key. The later loads, the update check and
            ' the delete all go by that key.
            Assert.True(dlNew.fldLotID > 0)
            Dim dlLoaded = DbPcsLot.LoadByFieldsAsync(New List(Of String) From {"[ExternalID] = @ExternalID"}, New List(Of SqlParameter) From {New SqlParameter("@ExternalID", strExternalID)}, scConnection).Result
            Assert.Equal(dlNew.fldLotID, dlLoaded.fldLotID)
            Assert.Equal(New Date(2024, 5, 1, 6, 30, 0), dlLoaded.fldDate)
            Assert.Equal(1.25D, dlLoaded.fldLevyPerHead.Value)
            ' NewLot never sets the agent ID, so the nullable field comes back as Nothing rather
            ' than zero.
            Assert.Null(dlLoaded.fldAgentID)
            ' A loaded lot is saved as an update of its own row and deleted by its key.
            Dim intCount = DbPcsLot.GetCount(scConnection)
            dlLoaded.fldPen = "P2"
            dlLoaded.Save(scConnection)
            ' The row count is unchanged after the second save, so the loaded lot was updated in
            ' place and not inserted again.
            Assert.Equal(intCount, DbPcsLot.GetCount(scConnection))
            Assert.Equal("P2", DbPcsLot.LoadByID(dlNew.fldLotID, scConnection).fldPen)
            ' Of the two external IDs, only this run's ID matches a lot of producer 77, so exactly
            ' one lot comes back.
            Assert.Single(DbPcsLot.LoadByProducerExternalIDsAsync(77, New List(Of String) From {strExternalID, "none"}, scConnection).Result)
            dlLoaded.Delete(scConnection)
            Assert.Null(DbPcsLot.LoadByID(dlNew.fldLotID, scConnection))
        End Using
    End Sub

    <Fact>
    Public Sub LotBulkSaveSendsOnlyNewAndChangedLotsAndBulkDeleteRemovesThem()
        Using scConnection = Open()
            Dim lstLots As New List(Of DbPcsLot) From {NewLot("A"), NewLot("B")}
            Dim chInserted = DbPcsLot.Save(lstLots, scConnection)
            Assert.Equal(2, chInserted.Inserted)
            ' The two new lots get consecutive keys in list order. For example, if A gets 500, B
            ' gets 501.
            Assert.True(lstLots(0).fldLotID > 0 AndAlso lstLots(1).fldLotID = lstLots(0).fldLotID + 1)
            lstLots(1).fldHeadCount = 12
            ' Only B changed, so the second bulk save sends B alone. It reports 0 inserted, 1
            ' updated and 1 in total, and the unchanged A is skipped.
            Dim chUpdated = DbPcsLot.Save(lstLots, scConnection)
            Assert.Equal({0, 1, 1}, {chUpdated.Inserted, chUpdated.Updated, chUpdated.Total})
            Assert.Equal(12, DbPcsLot.LoadByID(lstLots(1).fldLotID, scConnection).fldHeadCount)
            ' The bulk delete returns the number of rows it removed, here both lots.
            Assert.Equal(2, DbPcsLot.Delete(lstLots, scConnection))
            Assert.Null(DbPcsLot.LoadByID(lstLots(0).fldLotID, scConnection))
        End Using
    End Sub

    <Fact>
    Public Sub KillSavedInARolledBackTransactionLeavesNoRowAndSavesAgainAfter()
        Using scConnection = Open()
            Dim dkKill = NewKill(5, 1)
            Using stTransaction = scConnection.BeginTransaction()
                ' The save joins the transaction. The load inside it must pass the same
                ' transaction, because SqlClient refuses a command on a connection that has a
                ' pending transaction unless the command is enlisted in it.
                dkKill.SaveAsync(scConnection, stTransaction).Wait()
                Assert.NotNull(DbPcsKill.LoadByID(dkKill.fldKillNumber, scConnection, stTransaction))
                stTransaction.Rollback()
            End Using
            ' The kill still holds the key it was given inside the transaction, but after the
            ' rollback no row has that key.
            Assert.Null(DbPcsKill.LoadByID(dkKill.fldKillNumber, scConnection))
            ' A new record is built and saved instead of reusing the rolled-back one, which still
            ' carries the key of a row that no longer exists.
            dkKill = NewKill(5, 1)
            dkKill.Save(scConnection)
            Dim dkLoaded = DbPcsKill.LoadByFieldsAsync(New List(Of String) From {"[fldKillNumber] = @KillNumber"}, New List(Of SqlParameter) From {New SqlParameter("@KillNumber", dkKill.fldKillNumber)}, scConnection).Result
            ' The fat score is converted to Decimal so that both values can be compared in one
            ' Decimal array.
            Assert.Equal({250.5D, 3D}, {dkLoaded.fldKillWeight, CDec(dkLoaded.fldKillFatScore)})
            Assert.True(dkLoaded.fldKillStampHalal)
            dkLoaded.fldKillWeight = 251D
            dkLoaded.SaveAsync(scConnection).Wait()
            Assert.Equal(251D, DbPcsKill.LoadByID(dkKill.fldKillNumber, scConnection).fldKillWeight)
            dkLoaded.Delete(scConnection)
            Assert.Null(DbPcsKill.LoadByID(dkKill.fldKillNumber, scConnection))
        End Using
    End Sub

    <Fact>
    Public Sub KillSyncInsertsUpdatesAndDeletesTheRowsNotGiven()
        Using scConnection = Open()
            Dim lstKills As New List(Of DbPcsKill) From {NewKill(6, 1), NewKill(6, 2), NewKill(6, 3)}
            Assert.Equal(3, DbPcsKill.Save(lstKills, scConnection).Inserted)
            lstKills(0).fldKillWeight = 300D
            ' Body 3 is dropped from the list and body 4 is added. The sync therefore has to
            ' insert body 4, update body 1 to 300, and delete the row of body 3.
            lstKills.RemoveAt(2)
            lstKills.Add(NewKill(6, 4))
            Dim chSync = DbPcsKill.Sync(lstKills, scConnection)
            ' Every kill given is sent, but only a changed one is updated.
            Assert.Equal({1, 1}, {chSync.Inserted, chSync.Updated})
            ' The delete count is only checked as a lower bound, because the sync removes every
            ' row the list lacks, and the table may hold rows this test did not make.
            Assert.True(chSync.Deleted >= 1)
            ' Ordered by key, the rows left are body 1 at 300, body 2 at 250.5 and body 4 at
            ' 250.5.
            Assert.Equal({300D, 250.5D, 250.5D}, DbPcsKill.LoadAll(scConnection).OrderBy(Function(k) k.fldKillNumber).Select(Function(k) k.fldKillWeight))
            ' Deleting the list returns the three rows removed. The count that follows shows the
            ' table is left empty.
            Assert.Equal(3, DbPcsKill.Delete(lstKills, scConnection))
            Assert.Equal(0, DbPcsKill.GetCount(scConnection))
        End Using
    End Sub

End Class
