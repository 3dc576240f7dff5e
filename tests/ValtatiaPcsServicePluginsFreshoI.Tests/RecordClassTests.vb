Imports System.Data.SqlClient
Imports Valtatia.PcsServicePlugins.FreshoIntegration

''' <summary>Part 003's PCS record classes on the SQL Server stand-in (started by .ci/run), their tables
''' made from the plug-in's own schema as the PCS service stand-in makes them.</summary>
Public Class RecordClassTests
    ''' <summary>
    ''' The tables live in a database that persists between runs, so the rows use random codes to
    ''' avoid clashing.
    ''' </summary>
    Private Const PCS As String = "Data Source=127.0.0.1,14330;Initial Catalog=PCS;User ID=sa;Password=standin"

    ''' <summary>
    ''' Brings the schema up to date, then returns an open connection that the caller disposes.
    ''' </summary>
    Private Shared Function OpenPcs() As SqlConnection
        PcsServiceHost.SchemaUpdater.Apply(PCS, New DatabaseSchemaSource().GetPcsDatabaseSchemaXml())
        Dim scConnection As New SqlConnection(PCS)
        scConnection.Open()
        Return scConnection
    End Function

    <Fact>
    Public Sub GradeRowsSaveLoadMergeAndDelete()
        Using scConnection = OpenPcs()
            Dim strCode As String = Guid.NewGuid().ToString("N")
            ' Call is needed to run Save on a New expression as a statement. Saving this new
            ' record inserts it.
            Call New DbPcsGrade With {.fldGradeCode = strCode, .fldGradeDescription = "A", .fldGradeActive = True, .fldMinWeight = 1.5D}.Save(scConnection)
            Dim dbGrade = DbPcsGrade.LoadByID(strCode, scConnection)
            Assert.Equal("A", dbGrade.fldGradeDescription)
            ' fldMinWeight is read through Value, so it is nullable.
            Assert.Equal(1.5D, dbGrade.fldMinWeight.Value)
            dbGrade.fldGradeDescription = "B"
            ' Saving a loaded record updates its existing row.
            dbGrade.Save(scConnection)
            Dim dbClean = DbPcsGrade.LoadByID(strCode, scConnection)
            Assert.Equal("B", dbClean.fldGradeDescription)

            ' The bulk merge sends only new and changed records: the clean one is not counted.
            dbGrade.fldGradeDescription = "C"
            Dim dbNew As New DbPcsGrade With {.fldGradeCode = strCode & "N", .fldGradeDescription = "N", .fldGradeActive = False}
            ' dbGrade has changed, dbNew is new, and dbClean is loaded but untouched. That gives
            ' one insert and one update, with nothing counted for dbClean.
            Dim chChanges = DbPcsGrade.Save(New List(Of DbPcsGrade) From {dbGrade, dbNew, dbClean}, scConnection)
            Assert.Equal({1, 1, 0}, {chChanges.Inserted, chChanges.Updated, chChanges.Deleted})
            Assert.Equal("C", DbPcsGrade.LoadByID(strCode, scConnection).fldGradeDescription)
            ' dbNew's False for fldGradeActive was stored as given.
            Assert.False(DbPcsGrade.LoadByID(strCode & "N", scConnection).fldGradeActive)

            dbGrade.Delete(scConnection)
            ' LoadByID returns Nothing when no row has the key.
            Assert.Null(DbPcsGrade.LoadByID(strCode, scConnection))
            ' dbGrade's row is already gone, so only dbNew's delete counts. The result is the
            ' number of rows removed.
            Assert.Equal(1, DbPcsGrade.Delete(New List(Of DbPcsGrade) From {dbNew, dbGrade}, scConnection))
            Assert.Null(DbPcsGrade.LoadByID(strCode & "N", scConnection))
        End Using
    End Sub

    <Fact>
    Public Async Function ProductAdditionalRowsSaveLoadMergeAndDeleteAsync() As Task
        Using scConnection = OpenPcs()
            ' 5000000000 is beyond the Int32 range, so the location ID must be held in 64 bits.
            Dim dbAdditional As New DbPcsProductAdditional With {.ProductCode = "PA", .ProductDefaultLocationID = 5000000000L, .ProductOrganic = True}
            ' The save fills in ProductAdditionalID, since the load below finds the row by it.
            Await dbAdditional.SaveAsync(scConnection)
            Dim dbLoaded = Await DbPcsProductAdditional.LoadByIDAsync(dbAdditional.ProductAdditionalID, scConnection)
            Assert.Equal(5000000000L, dbLoaded.ProductDefaultLocationID.Value)
            Assert.True(dbLoaded.ProductOrganic)
            ' Changing a loaded record and saving it updates the row.
            dbLoaded.ProductBinNo = "B1"
            Await dbLoaded.SaveAsync(scConnection)
            Assert.Equal("B1", (Await DbPcsProductAdditional.LoadByIDAsync(dbAdditional.ProductAdditionalID, scConnection)).ProductBinNo)

            dbLoaded.ProductStarRating = 4.5D
            Dim dbNew As New DbPcsProductAdditional With {.ProductCode = "PB"}
            ' dbLoaded has changed and dbNew is new, giving one insert and one update. The bulk
            ' save also fills dbNew's ID, as the load of it below shows.
            Dim chChanges = Await DbPcsProductAdditional.SaveAsync(New List(Of DbPcsProductAdditional) From {dbLoaded, dbNew}, scConnection)
            Assert.Equal({1, 1}, {chChanges.Inserted, chChanges.Updated})
            Assert.Equal(4.5D, (Await DbPcsProductAdditional.LoadByIDAsync(dbAdditional.ProductAdditionalID, scConnection)).ProductStarRating.Value)
            Assert.Equal("PB", (Await DbPcsProductAdditional.LoadByIDAsync(dbNew.ProductAdditionalID, scConnection)).ProductCode)

            ' dbLoaded and dbAdditional share one ID, so deleting through dbLoaded removes that
            ' row.
            Await dbLoaded.DeleteAsync(scConnection)
            Assert.Null(Await DbPcsProductAdditional.LoadByIDAsync(dbAdditional.ProductAdditionalID, scConnection))
            ' Only dbNew's row is left, so one row is removed.
            Assert.Equal(1, Await DbPcsProductAdditional.DeleteAsync(New List(Of DbPcsProductAdditional) From {dbNew}, scConnection))
            Assert.Null(Await DbPcsProductAdditional.LoadByIDAsync(dbNew.ProductAdditionalID, scConnection))
        End Using
    End Function

End Class
