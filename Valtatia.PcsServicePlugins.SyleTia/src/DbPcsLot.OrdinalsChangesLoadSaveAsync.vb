' Loads, counts, saves and deletes lot rows over a caller-supplied SqlConnection and optional
' SqlTransaction. The read methods build a command with CreateCount or CreateSelect and hand it to
' LoadFromScalarAsync, LoadFromCommandListAsync or LoadFromCommandAsync, each inside a Using block
' so the command is disposed only after the awaited result arrives. SaveAsync picks an insert or
' an update from the m_blnIsNew and m_blnIsDirty flags and clears both once the write succeeds.
' DeleteAsync acts only on rows that are not new. Ordinals maps each expected column name to its
' position in a reader so values can be fetched by index.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.TeltaBexLib
Imports System.ComponentModel

Partial Public Class DbPcsLot
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Tallies inserted, updated and deleted rows, with Total fixed at construction as their sum;
    ''' for example New(3, 2, 1) gives Total 6. Changing a count field afterwards does not update
    ''' Total, and a default instance has every field at zero. Dim members of a Structure are
    ''' public.
    ''' </summary>
    Public Structure Changes
        Dim Total As Integer
        Dim Inserted As Integer
        Dim Updated As Integer
        Dim Deleted As Integer
        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Me.Total = intInserted + intUpdated + intDeleted
            Me.Inserted = intInserted
            Me.Updated = intUpdated
            Me.Deleted = intDeleted
        End Sub
    End Structure

    Partial Public NotInheritable Class Ordinals
        ''' <summary>
        ''' Resolves every expected column to its ordinal in the reader's current result set, so row
        ''' loading can read by index instead of by name. Any column the query does not return gets
        ''' -1.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFieldNames As New List(Of String)
            ' A reader with no columns skips this loop, leaving every ordinal at -1.
            For i As Integer = 0 To drReader.FieldCount - 1
                ' Names are lowered so matching ignores the case used in the query. If two columns
                ' share a name, IndexOf returns the first one.
                lstFieldNames.Add(drReader.GetName(i).ToLower())
            Next
            ' A Nothing prefix becomes an empty string, so names are matched bare. The prefix is
            ' not lowered, so it must already be lower case to match. For example, prefix "l_"
            ' finds a column returned as "L_fldLotID", because that column was lowered to
            ' "l_fldlotid".
            Me.FieldfldLotID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotid"))
            Me.FieldfldDate = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "flddate"))
            Me.FieldfldLotNumber = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotnumber"))
            Me.FieldfldDeliveryDate = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "flddeliverydate"))
            Me.FieldfldPen = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldpen"))
            Me.FieldfldProducerID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproducerid"))
            Me.FieldfldAgentID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldagentid"))
            Me.FieldfldNLISMode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldnlismode"))
            Me.FieldfldSpecieCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldspeciecode"))
            Me.FieldfldGradeFedCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldgradefedcode"))
            Me.FieldfldHeadCount = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldheadcount"))
            Me.FieldfldHeadCondemned = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldheadcondemned"))
            Me.FieldfldHeadDOA = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldheaddoa"))
            Me.FieldfldTailtag = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtailtag"))
            Me.FieldfldTrim = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtrim"))
            Me.FieldfldNote = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldnote"))
            Me.FieldfldDefaultPriceKG = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "flddefaultpricekg"))
            Me.FieldfldGSTExempt = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldgstexempt"))
            Me.FieldfldLevyPerHead = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlevyperhead"))
            Me.FieldfldWeighBillNo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldweighbillno"))
            Me.FieldfldMSANo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsano"))
            Me.FieldfldMSABreedPerc = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsabreedperc"))
            Me.FieldfldMSAHGPStatus = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsahgpstatus"))
            Me.FieldfldMSARinseFlush = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsarinseflush"))
            Me.FieldfldMSAMilkFedVealer = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsamilkfedvealer"))
            Me.FieldfldMSAHungMethod = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsahungmethod"))
            Me.FieldfldLotProcessed = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotprocessed"))
            Me.FieldfldLevyPecentage = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlevypecentage"))
            Me.FieldfldMSRequired = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsrequired"))
            Me.FieldfldLevyPerKilo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlevyperkilo"))
            Me.FieldfldTest = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtest"))
            Me.FieldfldComment = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldcomment"))
            Me.FieldfldLevyPHD = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlevyphd"))
            Me.FieldfldHideCompanyID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldhidecompanyid"))
            Me.FieldfldMSASaleyard = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsasaleyard"))
            Me.FieldfldProcessorID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldprocessorid"))
            Me.FieldfldPrivateKill = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldprivatekill"))
            Me.FieldfldFemalePricePenalty = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldfemalepricepenalty"))
            Me.FieldfldLotOrganicRegistrtionNo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotorganicregistrtionno"))
            Me.FieldfldLotServiceKill = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotservicekill"))
            Me.FieldfldLotOrderNo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotorderno"))
            Me.FieldfldLotAdjustmentNote = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotadjustmentnote"))
            Me.FieldfldLotAdjustmentPrice = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotadjustmentprice"))
            Me.FieldfldLotAdjustmentGST = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotadjustmentgst"))
            Me.FieldfldPricingCode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldpricingcode"))
            Me.FieldfldLotFileMSA = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotfilemsa"))
            Me.FieldfldLotFileNVD = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotfilenvd"))
            Me.FieldfldLotFileOrganic = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotfileorganic"))
            Me.FieldfldLotLevyBIO = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotlevybio"))
            Me.FieldfldLotExport = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotexport"))
            Me.FieldfldLotTimeOwned = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlottimeowned"))
            Me.FieldfldLotVendorBread = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotvendorbread"))
            Me.FieldfldLotBrand = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotbrand"))
            Me.FieldfldLotNLISUploaded = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotnlisuploaded"))
            Me.FieldfldMSAFeedType = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsafeedtype"))
            Me.FieldfldMSANoDaysOnFeed = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsanodaysonfeed"))
            Me.FieldfldMSAVendorDecCount = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsavendordeccount"))
            Me.FieldfldMSAVendorDecSerial = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsavendordecserial"))
            Me.FieldfldMSANVDSNPrefix = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmsanvdsnprefix"))
            Me.FieldfldLotLineNo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotlineno"))
            Me.FieldfldEnableHideCredit = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldenablehidecredit"))
            ' These names carry no fld stem but are matched the same way, with the same prefix, so
            ' a joined query must alias them to match.
            Me.FieldVendorID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "vendorid"))
            Me.FieldVendorPic = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "vendorpic"))
            Me.FieldVendorMSA = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "vendormsa"))
            Me.FieldVendorLPANo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "vendorlpano"))
            Me.FieldOwnerLPANo = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "ownerlpano"))
            Me.Fieldfldlotscheduleid = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldlotscheduleid"))
            Me.FieldLotImportedDate = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "lotimporteddate"))
            Me.Fieldfldoperatorcode = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldoperatorcode"))
            Me.FieldServiceOrderID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "serviceorderid"))
            Me.FieldCarcaseOrderID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "carcaseorderid"))
            ' A missing column leaves its ordinal at -1, so readers of this map must check for -1
            ' before indexing.
            Me.FieldExternalID = lstFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "externalid"))
        End Sub
    End Class

    ''' <summary>
    ''' Passes no conditions and no parameters, so the count covers whatever CreateCount selects
    ''' unfiltered. The Return inside Using awaits the scalar before the command is disposed.
    ''' </summary>
    Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using cmSelect = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromScalarAsync(cmSelect)
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsLot))
        ' With no conditions, parameters or third argument, every row the base select returns is
        ' loaded into the list.
        Using cmSelect = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(cmSelect)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(lngfldLotID As Long, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsLot)
        ' The key is bound as a BigInt parameter matching the Long argument rather than
        ' concatenated into the SQL text. The row or result returned is whatever
        ' LoadFromCommandAsync yields for this command.
        Using cmSelect = CreateSelect({"[fldLotID] = @fldLotID"}, {CreateParam("@fldLotID", SqlDbType.BigInt, lngfldLotID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(cmSelect)
        End Using
    End Function

    ''' <summary>
    ''' A new row is inserted even if it is not dirty. An existing row is updated only when dirty,
    ''' and a clean existing row causes no database call. Both flags are cleared only after the
    ''' command completes, so an exception leaves them set and a retry repeats the same insert or
    ''' update.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If Me.m_blnIsNew Then
            Using cmInsert = CreateInsert(scConnection, stTransaction)
                Me.SetParamsInsert(cmInsert)
                ' The insert command is read as a result set. The first column of its first row is
                ' taken as the generated key.
                Using drReader = Await cmInsert.ExecuteReaderAsync
                    Try
                        ' If the insert returns no row, fldLotID keeps its previous value, yet the
                        ' flags below are still cleared and the row counts as saved.
                        If Await drReader.ReadAsync() Then
                            Me.fldLotID = drReader(0)
                        End If
                    Finally
                        ' Closing here, before the flags change, releases the reader even when
                        ' reading the key throws. A connection allows one open reader at a time
                        ' unless multiple active result sets are enabled.
                        drReader.Close()
                    End Try
                End Using
                ' The dirty flag is cleared after the key assignment, so any change the assignment
                ' itself makes does not trigger a second write.
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False
            End Using
        ElseIf Me.m_blnIsDirty Then
            ' Only existing, changed rows reach here. SetParamsUpdate must fill the same
            ' parameters that CreateUpdate declares.
            Using cmUpdate = CreateUpdate(scConnection, stTransaction)
                Me.SetParamsUpdate(cmUpdate)
                Await cmUpdate.ExecuteNonQueryAsync
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' A new row was never written, so it is skipped without a database call. Neither flag changes
    ''' afterwards, so a later SaveAsync on this object sends an update if the row is dirty, or
    ''' nothing if it is clean, and never re-inserts it.
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If Not Me.m_blnIsNew Then
            Using cmDelete = CreateDelete(scConnection, stTransaction)
                Me.SetParamsDelete(cmDelete)
                ' Rows affected are not checked, so deleting a row that is already gone completes
                ' without error.
                Await cmDelete.ExecuteNonQueryAsync
            End Using
        End If
    End Function

End Class
