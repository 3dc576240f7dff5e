' Maps the fifteen columns of the vw_Lot_Assay_Data view onto a change-tracked object and writes
' such objects back either one at a time or in bulk. Reads go through CreateSelect, which lists
' the columns in Ordinals order, and then through LoadFromCommand or LoadFromCommandList, which
' build each object with the reader constructor. After that, property setters mark the object
' dirty and raise PropertyChanged. The instance Save chooses INSERT or UPDATE from the new and
' dirty flags. The shared Save and Sync run a fixed sequence on one connection: create the #Source
' temp table, bulk-copy rows built by SetRowMerge, run a MERGE whose output rows are counted into
' a Changes value, drop #Source in a Finally block, and clear the flags. The Async members repeat
' these paths with awaited database calls.
Option Compare Text

Imports System.Data.SqlClient

''' <summary>
''' An object is in one of three states. It is new (m_blnIsNew True) when made by the public
''' constructor. It is clean (both flags False) when read from a reader or after a successful save.
''' It is dirty when a setter has changed a value since then.
''' </summary>
Public Class DbVwLotAssayData
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Raised only when a setter actually changes the stored value, so assigning the same value
    ''' again notifies no bound listener.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    #Region "Column Fields"
    ''' <summary>
    ''' One field per view column, declared in Ordinals order. For strings, Nothing stands for a
    ''' database NULL. For the Nullable fields, a value with no HasValue stands for NULL.
    ''' </summary>
    Private m_strSample_Ref As String
    Private m_strStockLotNumber As String
    ''' <summary>
    ''' Decimal? rather than Decimal, so that a NULL Tonnes survives a round trip instead of turning
    ''' into 0.
    ''' </summary>
    Private m_decTonnes As Decimal?
    Private m_strBWIP_StockCode As String
    Private m_strLIMSDeterminedFGStockCode As String
    Private m_dTransaction_Date As Date?
    Private m_strLotNumberStatus As String
    Private m_dDate_Sample_Received_From_LIMS As Date?
    Private m_dProductionDate As Date?
    ''' <summary>
    ''' Holds the view's TIME column, which SqlDataReader returns as a TimeSpan.
    ''' </summary>
    Private m_tsProductionTime As TimeSpan?
    Private m_decFC As Decimal?
    Private m_strSales_Order As String
    Private m_dPline_8_Date_Entered As Date?
    Private m_strBFGStockCode As String
    Private m_strBaggingLine As String
    #End Region

    #Region "Object Fields"
    ''' <summary>
    ''' True only for objects built by the public constructor. Save reads it to choose INSERT over
    ''' UPDATE, and Delete reads it to skip objects that were never stored. A successful insert or
    ''' bulk merge sets it back to False.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by any setter that changes a value, and never set by the reader constructor. The shared
    ''' Save and SaveAsync use it to pick which records to upload. A successful save or bulk merge
    ''' clears it.
    ''' </summary>
    Private m_blnIsDirty As Boolean
    #End Region

    #Region "Public Properties"
    ''' <summary>
    ''' Every setter follows the same pattern: compare with Object.Equals, and only on a difference
    ''' store the value, set the dirty flag and raise PropertyChanged. Object.Equals on strings is
    ''' ordinal and case-sensitive, so Option Compare Text does not apply here. Changing "ab" to
    ''' "AB" marks the object dirty. Changing Nothing to "" also marks it dirty, because the two are
    ''' not equal.
    ''' </summary>
    Public Property Sample_Ref() As String
        Get
            Return m_strSample_Ref
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strSample_Ref, value) Then
                m_strSample_Ref = value
                m_blnIsDirty = True
                RaisePropertyChanged("Sample_Ref")
            End If
        End Set
    End Property

    Public Property StockLotNumber() As String
        Get
            Return m_strStockLotNumber
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strStockLotNumber, value) Then
                m_strStockLotNumber = value
                m_blnIsDirty = True
                RaisePropertyChanged("StockLotNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Object.Equals compares the boxed Decimal values by number, not by scale. Setting 1.00 when
    ''' 1.0 is stored is therefore a no-op and leaves the dirty flag untouched. Setting Nothing when
    ''' 1.0 is stored counts as a change.
    ''' </summary>
    Public Property Tonnes() As Decimal?
        Get
            Return m_decTonnes
        End Get
        Set(ByVal value As Decimal?)
            If Not Object.Equals(m_decTonnes, value) Then
                m_decTonnes = value
                m_blnIsDirty = True
                RaisePropertyChanged("Tonnes")
            End If
        End Set
    End Property

    Public Property BWIP_StockCode() As String
        Get
            Return m_strBWIP_StockCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strBWIP_StockCode, value) Then
                m_strBWIP_StockCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("BWIP_StockCode")
            End If
        End Set
    End Property

    Public Property LIMSDeterminedFGStockCode() As String
        Get
            Return m_strLIMSDeterminedFGStockCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strLIMSDeterminedFGStockCode, value) Then
                m_strLIMSDeterminedFGStockCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("LIMSDeterminedFGStockCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date equality includes the time of day. A value with a non-zero time therefore differs from
    ''' the same calendar date at midnight and marks the object dirty, even though the temp table's
    ''' DATE column holds only the date.
    ''' </summary>
    Public Property Transaction_Date() As Date?
        Get
            Return m_dTransaction_Date
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dTransaction_Date, value) Then
                m_dTransaction_Date = value
                m_blnIsDirty = True
                RaisePropertyChanged("Transaction_Date")
            End If
        End Set
    End Property

    Public Property LotNumberStatus() As String
        Get
            Return m_strLotNumberStatus
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strLotNumberStatus, value) Then
                m_strLotNumberStatus = value
                m_blnIsDirty = True
                RaisePropertyChanged("LotNumberStatus")
            End If
        End Set
    End Property

    Public Property Date_Sample_Received_From_LIMS() As Date?
        Get
            Return m_dDate_Sample_Received_From_LIMS
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dDate_Sample_Received_From_LIMS, value) Then
                m_dDate_Sample_Received_From_LIMS = value
                m_blnIsDirty = True
                RaisePropertyChanged("Date_Sample_Received_From_LIMS")
            End If
        End Set
    End Property

    Public Property ProductionDate() As Date?
        Get
            Return m_dProductionDate
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dProductionDate, value) Then
                m_dProductionDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductionDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Two TimeSpan values are equal only when their tick counts match, so 08:00:00 and
    ''' 08:00:00.0000001 count as different.
    ''' </summary>
    Public Property ProductionTime() As TimeSpan?
        Get
            Return m_tsProductionTime
        End Get
        Set(ByVal value As TimeSpan?)
            If Not Object.Equals(m_tsProductionTime, value) Then
                m_tsProductionTime = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductionTime")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same change test as Tonnes: numeric equality on the boxed Decimal, and Nothing is distinct
    ''' from any number.
    ''' </summary>
    Public Property FC() As Decimal?
        Get
            Return m_decFC
        End Get
        Set(ByVal value As Decimal?)
            If Not Object.Equals(m_decFC, value) Then
                m_decFC = value
                m_blnIsDirty = True
                RaisePropertyChanged("FC")
            End If
        End Set
    End Property

    Public Property Sales_Order() As String
        Get
            Return m_strSales_Order
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strSales_Order, value) Then
                m_strSales_Order = value
                m_blnIsDirty = True
                RaisePropertyChanged("Sales_Order")
            End If
        End Set
    End Property

    Public Property Pline_8_Date_Entered() As Date?
        Get
            Return m_dPline_8_Date_Entered
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dPline_8_Date_Entered, value) Then
                m_dPline_8_Date_Entered = value
                m_blnIsDirty = True
                RaisePropertyChanged("Pline_8_Date_Entered")
            End If
        End Set
    End Property

    Public Property BFGStockCode() As String
        Get
            Return m_strBFGStockCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strBFGStockCode, value) Then
                m_strBFGStockCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("BFGStockCode")
            End If
        End Set
    End Property

    Public Property BaggingLine() As String
        Get
            Return m_strBaggingLine
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strBaggingLine, value) Then
                m_strBaggingLine = value
                m_blnIsDirty = True
                RaisePropertyChanged("BaggingLine")
            End If
        End Set
    End Property

    #End Region

    ''' <summary>
    ''' Marks the object new, so its first Save issues an INSERT. The dirty flag stays False, but
    ''' Save checks the new flag first, so that does not matter.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads the current reader row by fixed ordinal. The reader's columns must therefore come in
    ''' the order CreateSelect lists them. Both flags stay False, so a loaded object counts as
    ''' already stored and unchanged until a setter runs.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' IsDBNull is tested first because CStr on a DBNull value throws. The If expression yields
        ' Nothing instead, and CStr(Nothing) is Nothing.
        m_strSample_Ref = CStr(If(drReader.IsDBNull(Ordinals.Sample_Ref), Nothing, drReader(Ordinals.Sample_Ref)))
        m_strStockLotNumber = CStr(If(drReader.IsDBNull(Ordinals.StockLotNumber), Nothing, drReader(Ordinals.StockLotNumber)))
        ' An empty Nullable is written out here on purpose. In If(cond, Nothing, CDec(x)), VB
        ' would infer Decimal, and Nothing would become 0 instead of a missing value.
        m_decTonnes = If(drReader.IsDBNull(Ordinals.Tonnes), New Nullable(Of Decimal)(), CDec(drReader(Ordinals.Tonnes)))
        m_strBWIP_StockCode = CStr(If(drReader.IsDBNull(Ordinals.BWIP_StockCode), Nothing, drReader(Ordinals.BWIP_StockCode)))
        m_strLIMSDeterminedFGStockCode = CStr(If(drReader.IsDBNull(Ordinals.LIMSDeterminedFGStockCode), Nothing, drReader(Ordinals.LIMSDeterminedFGStockCode)))
        m_dTransaction_Date = If(drReader.IsDBNull(Ordinals.Transaction_Date), New Nullable(Of Date)(), CDate(drReader(Ordinals.Transaction_Date)))
        m_strLotNumberStatus = CStr(If(drReader.IsDBNull(Ordinals.LotNumberStatus), Nothing, drReader(Ordinals.LotNumberStatus)))
        m_dDate_Sample_Received_From_LIMS = If(drReader.IsDBNull(Ordinals.Date_Sample_Received_From_LIMS), New Nullable(Of Date)(), CDate(drReader(Ordinals.Date_Sample_Received_From_LIMS)))
        m_dProductionDate = If(drReader.IsDBNull(Ordinals.ProductionDate), New Nullable(Of Date)(), CDate(drReader(Ordinals.ProductionDate)))
        ' CType unboxes the TimeSpan that the reader hands back for a TIME column. The empty
        ' Nullable keeps a NULL time from becoming TimeSpan.Zero.
        m_tsProductionTime = If(drReader.IsDBNull(Ordinals.ProductionTime), New Nullable(Of TimeSpan)(), CType(drReader(Ordinals.ProductionTime), TimeSpan))
        m_decFC = If(drReader.IsDBNull(Ordinals.FC), New Nullable(Of Decimal)(), CDec(drReader(Ordinals.FC)))
        m_strSales_Order = CStr(If(drReader.IsDBNull(Ordinals.Sales_Order), Nothing, drReader(Ordinals.Sales_Order)))
        m_dPline_8_Date_Entered = If(drReader.IsDBNull(Ordinals.Pline_8_Date_Entered), New Nullable(Of Date)(), CDate(drReader(Ordinals.Pline_8_Date_Entered)))
        m_strBFGStockCode = CStr(If(drReader.IsDBNull(Ordinals.BFGStockCode), Nothing, drReader(Ordinals.BFGStockCode)))
        m_strBaggingLine = CStr(If(drReader.IsDBNull(Ordinals.BaggingLine), Nothing, drReader(Ordinals.BaggingLine)))
    End Sub

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached. Callers may therefore raise freely even
    ''' when nothing is bound.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    #Region "Param Setting Methods"
    ''' <summary>
    ''' Fills the command's parameters by position through Ordinals, not by name. This relies on
    ''' CreateInsert adding its fifteen parameters in exactly the Ordinals order. If(x,
    ''' DBNull.Value) sends NULL for Nothing or an empty Nullable and the value otherwise. An empty
    ''' string is sent as "", not as NULL.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        scCommand.Parameters(Ordinals.Sample_Ref).Value = If(m_strSample_Ref, DBNull.Value)
        scCommand.Parameters(Ordinals.StockLotNumber).Value = If(m_strStockLotNumber, DBNull.Value)
        scCommand.Parameters(Ordinals.Tonnes).Value = If(m_decTonnes, DBNull.Value)
        scCommand.Parameters(Ordinals.BWIP_StockCode).Value = If(m_strBWIP_StockCode, DBNull.Value)
        scCommand.Parameters(Ordinals.LIMSDeterminedFGStockCode).Value = If(m_strLIMSDeterminedFGStockCode, DBNull.Value)
        scCommand.Parameters(Ordinals.Transaction_Date).Value = If(m_dTransaction_Date, DBNull.Value)
        scCommand.Parameters(Ordinals.LotNumberStatus).Value = If(m_strLotNumberStatus, DBNull.Value)
        scCommand.Parameters(Ordinals.Date_Sample_Received_From_LIMS).Value = If(m_dDate_Sample_Received_From_LIMS, DBNull.Value)
        scCommand.Parameters(Ordinals.ProductionDate).Value = If(m_dProductionDate, DBNull.Value)
        scCommand.Parameters(Ordinals.ProductionTime).Value = If(m_tsProductionTime, DBNull.Value)
        scCommand.Parameters(Ordinals.FC).Value = If(m_decFC, DBNull.Value)
        scCommand.Parameters(Ordinals.Sales_Order).Value = If(m_strSales_Order, DBNull.Value)
        scCommand.Parameters(Ordinals.Pline_8_Date_Entered).Value = If(m_dPline_8_Date_Entered, DBNull.Value)
        scCommand.Parameters(Ordinals.BFGStockCode).Value = If(m_strBFGStockCode, DBNull.Value)
        scCommand.Parameters(Ordinals.BaggingLine).Value = If(m_strBaggingLine, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Uses the same positional mapping as SetParamsInsert, so it depends on CreateUpdate adding
    ''' its parameters in Ordinals order.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        scCommand.Parameters(Ordinals.Sample_Ref).Value = If(m_strSample_Ref, DBNull.Value)
        scCommand.Parameters(Ordinals.StockLotNumber).Value = If(m_strStockLotNumber, DBNull.Value)
        scCommand.Parameters(Ordinals.Tonnes).Value = If(m_decTonnes, DBNull.Value)
        scCommand.Parameters(Ordinals.BWIP_StockCode).Value = If(m_strBWIP_StockCode, DBNull.Value)
        scCommand.Parameters(Ordinals.LIMSDeterminedFGStockCode).Value = If(m_strLIMSDeterminedFGStockCode, DBNull.Value)
        scCommand.Parameters(Ordinals.Transaction_Date).Value = If(m_dTransaction_Date, DBNull.Value)
        scCommand.Parameters(Ordinals.LotNumberStatus).Value = If(m_strLotNumberStatus, DBNull.Value)
        scCommand.Parameters(Ordinals.Date_Sample_Received_From_LIMS).Value = If(m_dDate_Sample_Received_From_LIMS, DBNull.Value)
        scCommand.Parameters(Ordinals.ProductionDate).Value = If(m_dProductionDate, DBNull.Value)
        scCommand.Parameters(Ordinals.ProductionTime).Value = If(m_tsProductionTime, DBNull.Value)
        scCommand.Parameters(Ordinals.FC).Value = If(m_decFC, DBNull.Value)
        scCommand.Parameters(Ordinals.Sales_Order).Value = If(m_strSales_Order, DBNull.Value)
        scCommand.Parameters(Ordinals.Pline_8_Date_Entered).Value = If(m_dPline_8_Date_Entered, DBNull.Value)
        scCommand.Parameters(Ordinals.BFGStockCode).Value = If(m_strBFGStockCode, DBNull.Value)
        scCommand.Parameters(Ordinals.BaggingLine).Value = If(m_strBaggingLine, DBNull.Value)
    End Sub

    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
    End Sub
    #End Region

    #Region "Row Setting Methods"
    ''' <summary>
    ''' Writes the fifteen values into DataRow columns 0 to 14. These indexes must match the column
    ''' order that CreateBulkMergeTable builds. Nulls become DBNull.Value so the DataRow, and then
    ''' #Source, holds a real NULL. For example, Tonnes = Nothing puts DBNull in column 2, and the
    ''' MERGE then sees s.[Tonnes] IS NULL.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = If(m_strSample_Ref, DBNull.Value)
        drRow(1) = If(m_strStockLotNumber, DBNull.Value)
        drRow(2) = If(m_decTonnes, DBNull.Value)
        drRow(3) = If(m_strBWIP_StockCode, DBNull.Value)
        drRow(4) = If(m_strLIMSDeterminedFGStockCode, DBNull.Value)
        drRow(5) = If(m_dTransaction_Date, DBNull.Value)
        drRow(6) = If(m_strLotNumberStatus, DBNull.Value)
        drRow(7) = If(m_dDate_Sample_Received_From_LIMS, DBNull.Value)
        drRow(8) = If(m_dProductionDate, DBNull.Value)
        drRow(9) = If(m_tsProductionTime, DBNull.Value)
        drRow(10) = If(m_decFC, DBNull.Value)
        drRow(11) = If(m_strSales_Order, DBNull.Value)
        drRow(12) = If(m_dPline_8_Date_Entered, DBNull.Value)
        drRow(13) = If(m_strBFGStockCode, DBNull.Value)
        drRow(14) = If(m_strBaggingLine, DBNull.Value)
    End Sub

    Protected Sub SetRowDelete(ByVal drRow As DataRow)
    End Sub
    #End Region

    #Region "Public Enumeration Methods"
    ''' <summary>
    ''' Selects every row of the view with no filter or sort. The Using block disposes the command
    ''' once the list is read. An empty view gives an empty list.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbVwLotAssayData)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function
    #End Region

    #Region "Public Instance Methods"
    ''' <summary>
    ''' A new object is inserted; an old but dirty one is updated; a clean, old object issues no
    ''' command at all. The flags are cleared only after ExecuteNonQuery returns. If the command
    ''' throws, the object keeps its state and a later Save repeats the same choice.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using scCommand As SqlCommand = DbVwLotAssayData.CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = DbVwLotAssayData.CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Runs only for objects that are not new, so a never-saved object issues no command. The flags
    ''' are left as they were after the command runs.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = DbVwLotAssayData.CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub
    #End Region

    #Region "Public Static Methods"
    ''' <summary>
    ''' Uploads only records that are new or dirty, so unchanged records cost no bulk-copy traffic.
    ''' If nothing qualifies, the temp table is still created and the merge still runs, with zero
    ''' source rows.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbVwLotAssayData), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbVwLotAssayData.Changes
        Dim lstSave As LinkedList(Of DbVwLotAssayData) = New LinkedList(Of DbVwLotAssayData)()

        ' The LinkedList keeps the order of lstRecords, so the uploaded rows follow the caller's
        ' order.
        For Each vwLotAssayData As DbVwLotAssayData In lstRecords
            If vwLotAssayData.m_blnIsNew OrElse vwLotAssayData.m_blnIsDirty Then
                lstSave.AddLast(vwLotAssayData)
            End If
        Next

        ' The flags are insert and update on, delete off, so view rows that match no uploaded
        ' record are left alone.
        Return BulkMerge(lstSave.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Uploads every record regardless of its flags and turns on the delete flag. This adds WHEN
    ''' NOT MATCHED BY SOURCE THEN DELETE to the merge, so target rows the merge pairs with no
    ''' uploaded row are removed.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbVwLotAssayData), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbVwLotAssayData.Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Returns the row count that ExecuteNonQuery reports for the bulk delete command.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbVwLotAssayData), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function
    #End Region

    #Region "Private Static Methods"
    ''' <summary>
    ''' The steps must run in this order on the same connection and transaction, because #Source is
    ''' a session temp table. It is created first, filled, merged from, then dropped. The flags of
    ''' every passed record are cleared only after the merge has finished without an exception. This
    ''' includes records the merge matched but found identical.
    ''' </summary>
    Private Shared Function BulkMerge(ByVal atRecords As DbVwLotAssayData(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As DbVwLotAssayData.Changes

        ' Created outside the Try, so a failed CREATE does not lead to a DROP of a table that does
        ' not exist.
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Dim fcResult As DbVwLotAssayData.Changes

        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            ' Passes no partition fields, so the merge adds no extra match conditions and the
            ' delete clause, when enabled, is not narrowed.
            Using scMerge As SqlCommand = DbVwLotAssayData.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                fcResult = DbVwLotAssayData.ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using

        Finally
            ' Dropped in Finally so #Source does not stay on the connection after a failure. If it
            ' stayed, the next bulk call on that connection would fail at CREATE TABLE. An
            ' exception thrown by the drop itself replaces any earlier one.
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Reached only when the upload and merge succeeded; after any exception the records keep
        ' their flags for a retry.
        For Each obj As DbVwLotAssayData In atRecords
            obj.m_blnIsNew = False
            obj.m_blnIsDirty = False
        Next

        Return fcResult
    End Function

    ''' <summary>
    ''' Brackets the work with the same create, then Finally-drop of #Source as BulkMerge, using one
    ''' connection throughout.
    ''' </summary>
    Private Shared Function BulkDelete(ByVal atRecords As DbVwLotAssayData(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            Dim drRow As DataRow

            Using dtRecords As DataTable = CreateBulkDeleteTable()
                For Each obj As DbVwLotAssayData In atRecords
                    drRow = dtRecords.NewRow()
                    obj.SetRowDelete(drRow)
                    dtRecords.Rows.Add(drRow)
                Next

                Using bcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bcCopy.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtRecords.Columns
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    bcCopy.WriteToServer(dtRecords)
                End Using
            End Using

            Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' The Return sits inside the Try, so the Finally drop runs before the count
                ' reaches the caller.
                Return scMerge.ExecuteNonQuery()
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    Private Shared Function ProcessMerge(ByVal atRecords As DbVwLotAssayData(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As DbVwLotAssayData.Changes
        Dim strAction As String
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drReader As SqlDataReader = scMerge.ExecuteReader
            Try
                While drReader.Read
                    ' ToLower on its own already makes the tests below case-insensitive, and
                    ' Option Compare Text does the same for the = comparisons. SQL Server's
                    ' uppercase $action values therefore match.
                    strAction = CStr(drReader(0)).ToLower

                    If strAction = "insert" Then
                        intInserted += 1
                    ElseIf strAction = "update" Then
                        intUpdated += 1
                    ElseIf strAction = "delete" Then
                        intDeleted += 1
                    End If
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return New DbVwLotAssayData.Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Builds one DataRow per record, in array order, and streams them into #Source. Column
    ''' mappings are made by name, so each DataTable column name must equal a #Source column name,
    ''' spaces included. Column order does not have to match. __RecordIndex__ has no DataTable
    ''' column, so the server fills it from IDENTITY(0, 1).
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbVwLotAssayData(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Using dtRecords As DataTable = CreateBulkMergeTable()
            For Each obj As DbVwLotAssayData In atRecords
                Dim drRow As DataRow = dtRecords.NewRow()
                obj.SetRowMerge(drRow)
                dtRecords.Rows.Add(drRow)
            Next

            ' The transaction is handed to SqlBulkCopy so the copy joins the caller's transaction,
            ' like every other command in the sequence.
            Using bcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                bcCopy.DestinationTableName = "#Source"

                For Each dcColumn As DataColumn In dtRecords.Columns
                    bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                bcCopy.WriteToServer(dtRecords)
            End Using
        End Using
    End Sub

    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Using scCreate As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([Sample Ref] VARCHAR(MAX), [StockLotNumber] VARCHAR(MAX), " &
                            "[Tonnes] DECIMAL(29,9), [BWIP StockCode] VARCHAR(MAX), [LIMSDeterminedFGStockCode] VARCHAR(MAX), " &
                            "[Transaction Date] DATE, [LotNumberStatus] VARCHAR(MAX), [Date Sample Received From LIMS] DATE, " &
                            "[ProductionDate] DATE, [ProductionTime] TIME(7), [FC] DECIMAL(29,9), [Sales Order] VARCHAR(MAX), " &
                            "[Pline-8 Date Entered] DATE, [BFGStockCode] VARCHAR(MAX), [BaggingLine] VARCHAR(MAX), " &
                            "[__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)

            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Using scCreate As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ()", scConnection, stTransaction)
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Called from Finally blocks. An exception here, such as the table not existing, surfaces to
    ''' the caller in place of any exception already in flight.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Using scDrop As SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)
            scDrop.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names must match #Source exactly, because the bulk copy maps columns by name. Column
    ''' order must match the indexes 0 to 14 that SetRowMerge writes. The .NET types Decimal, Date
    ''' and TimeSpan are converted by the bulk copy into the DECIMAL, DATE and TIME columns.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim dtRecords = New DataTable("vw_Lot_Assay_Data")
        With dtRecords
            .Columns.Add("Sample Ref", GetType(String))
            .Columns.Add("StockLotNumber", GetType(String))
            .Columns.Add("Tonnes", GetType(Decimal))
            .Columns.Add("BWIP StockCode", GetType(String))
            .Columns.Add("LIMSDeterminedFGStockCode", GetType(String))
            .Columns.Add("Transaction Date", GetType(Date))
            .Columns.Add("LotNumberStatus", GetType(String))
            .Columns.Add("Date Sample Received From LIMS", GetType(Date))
            .Columns.Add("ProductionDate", GetType(Date))
            .Columns.Add("ProductionTime", GetType(TimeSpan))
            .Columns.Add("FC", GetType(Decimal))
            .Columns.Add("Sales Order", GetType(String))
            .Columns.Add("Pline-8 Date Entered", GetType(Date))
            .Columns.Add("BFGStockCode", GetType(String))
            .Columns.Add("BaggingLine", GetType(String))
        End With
        Return dtRecords
    End Function

    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtRecords = New DataTable("vw_Lot_Assay_Data")
        Return dtRecords
    End Function
    #End Region

    #Region "Protected Static Methods"
    ''' <summary>
    ''' Loads an instance of this class with a data from the current position of a SqlDataReader
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbVwLotAssayData
        ' Reads at most the first row. It returns Nothing when the command yields no rows and
        ' ignores any rows after the first.
        Dim vwLotAssayData As DbVwLotAssayData = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                If drReader.Read Then
                    vwLotAssayData = New DbVwLotAssayData(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return vwLotAssayData
    End Function

    ''' <summary>
    ''' Loads a List of instances of this class with a data from a SqlDataReader
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbVwLotAssayData)
        ' Builds one object per row in reader order. It returns an empty list, never Nothing, when
        ' there are no rows.
        Dim lstVwLotAssayData As New List(Of DbVwLotAssayData)

        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    lstVwLotAssayData.Add(New DbVwLotAssayData(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstVwLotAssayData
    End Function

    ''' <summary>
    ''' Sets the SqlDbType explicitly, so the parameter type is not inferred from objValue.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strText As String = "SELECT [Sample Ref], [StockLotNumber], [Tonnes], [BWIP StockCode], [LIMSDeterminedFGStockCode], [Transaction Date], " &
                            "[LotNumberStatus], [Date Sample Received From LIMS], [ProductionDate], [ProductionTime], [FC], [Sales Order], " &
                            "[Pline-8 Date Entered], [BFGStockCode], [BaggingLine]" &
                            vbCrLf & "FROM [vw_Lot_Assay_Data]"
        ' Each fragment is wrapped in parentheses and the fragments are joined with AND, one per
        ' line. An OR inside a fragment therefore cannot bind across fragments. For example, {"A =
        ' 1 OR B = 2", "C = 3"} becomes WHERE (A = 1 OR B = 2) AND (C = 3).
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strText += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            ' Sort fragments are joined with commas in array order, so {"[ProductionDate] DESC",
            ' "[BaggingLine]"} sorts by date first.
            strText += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As SqlCommand = SqlCommandFactory.Create(strText, scConnection, stTransaction)
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function

    ''' <summary>
    ''' The parameters are added in the same order as Ordinals, 0 to 14. SetParamsInsert addresses
    ''' them by index, so this order and the VALUES placeholder names must stay in step.
    ''' </summary>
    Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim scInsert As SqlCommand = SqlCommandFactory.Create("INSERT INTO [vw_Lot_Assay_Data] ([Sample Ref], [StockLotNumber], [Tonnes], [BWIP StockCode], " &
                                    "[LIMSDeterminedFGStockCode], [Transaction Date], [LotNumberStatus], [Date Sample Received From LIMS], [ProductionDate], " &
                                    "[ProductionTime], [FC], [Sales Order], [Pline-8 Date Entered], [BFGStockCode], [BaggingLine])" & vbCrLf &
                                    "VALUES (@Sample_Ref, @StockLotNumber, @Tonnes, @BWIP_StockCode, @LIMSDeterminedFGStockCode, @Transaction_Date, @LotNumberStatus, @Date_Sample_Received_From_LIMS, " &
                                    "@ProductionDate, @ProductionTime, @FC, @Sales_Order, @Pline_8_Date_Entered, @BFGStockCode, @BaggingLine)", scConnection, stTransaction)

        scInsert.Parameters.Add("@Sample_Ref", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@StockLotNumber", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@Tonnes", SqlDbType.Decimal)
        scInsert.Parameters.Add("@BWIP_StockCode", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@LIMSDeterminedFGStockCode", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@Transaction_Date", SqlDbType.Date)
        scInsert.Parameters.Add("@LotNumberStatus", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@Date_Sample_Received_From_LIMS", SqlDbType.Date)
        scInsert.Parameters.Add("@ProductionDate", SqlDbType.Date)
        scInsert.Parameters.Add("@ProductionTime", SqlDbType.Time)
        scInsert.Parameters.Add("@FC", SqlDbType.Decimal)
        scInsert.Parameters.Add("@Sales_Order", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@Pline_8_Date_Entered", SqlDbType.Date)
        scInsert.Parameters.Add("@BFGStockCode", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@BaggingLine", SqlDbType.NVarChar)

        Return scInsert
    End Function

    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim scUpdate As SqlCommand = SqlCommandFactory.Create("UPDATE [vw_Lot_Assay_Data]" & vbCrLf &
                                        "SET [Sample Ref] = @Sample Ref, [StockLotNumber] = @StockLotNumber, [Tonnes] = @Tonnes, " &
                                        "[BWIP StockCode] = @BWIP StockCode, [LIMSDeterminedFGStockCode] = @LIMSDeterminedFGStockCode, " &
                                        "[Transaction Date] = @Transaction Date, [LotNumberStatus] = @LotNumberStatus, " &
                                        "[Date Sample Received From LIMS] = @Date Sample Received From LIMS, [ProductionDate] = @ProductionDate, " &
                                        "[ProductionTime] = @ProductionTime, [FC] = @FC, [Sales Order] = @Sales Order, " &
                                        "[Pline-8 Date Entered] = @Pline-8 Date Entered, [BFGStockCode] = @BFGStockCode, [BaggingLine] = @BaggingLine" & vbCrLf &
                                        "WHERE ()", scConnection, stTransaction)

        ' Added in Ordinals order because SetParamsUpdate sets the values by index. Moving a line
        ' here would send values to the wrong columns.
        scUpdate.Parameters.Add("@Sample Ref", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@StockLotNumber", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@Tonnes", SqlDbType.Decimal)
        scUpdate.Parameters.Add("@BWIP StockCode", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@LIMSDeterminedFGStockCode", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@Transaction Date", SqlDbType.Date)
        scUpdate.Parameters.Add("@LotNumberStatus", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@Date Sample Received From LIMS", SqlDbType.Date)
        scUpdate.Parameters.Add("@ProductionDate", SqlDbType.Date)
        scUpdate.Parameters.Add("@ProductionTime", SqlDbType.Time)
        scUpdate.Parameters.Add("@FC", SqlDbType.Decimal)
        scUpdate.Parameters.Add("@Sales Order", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@Pline-8 Date Entered", SqlDbType.Date)
        scUpdate.Parameters.Add("@BFGStockCode", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@BaggingLine", SqlDbType.NVarChar)

        Return scUpdate
    End Function

    Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim scDelete As SqlCommand = SqlCommandFactory.Create("DELETE FROM [vw_Lot_Assay_Data]" & vbCrLf &
                                    "WHERE ", scConnection, stTransaction)
        Return scDelete
    End Function

    ''' <summary>
    ''' This command temporary table must be made prior to calling this function
    ''' </summary>
    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Builds one batch. It declares the @Output table variable, merges from #Source into the
        ' view with clauses chosen by the flags, and routes OUTPUT into @Output. A final SELECT
        ' returns @Output, giving ProcessMerge one row per changed target row. The returned
        ' command carries no parameters.
        Dim strSql As String

        strSql = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
                 "MERGE INTO [vw_Lot_Assay_Data] AS d" & vbCrLf &
                 "USING [#Source] AS s" & vbCrLf &
                 "ON ()" & vbCrLf

        ' Extra match conditions pair each named column in target and source. For example,
        ' {"BaggingLine"} appends AND (d.[BaggingLine] = s.[BaggingLine]). Both shown callers pass
        ' Nothing, so this branch is skipped for them.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d.[" & strField & "] = s.[" & strField & "]").ToArray) & ")" & vbCrLf
        End If

        ' Source rows with no target match are inserted with all fifteen columns copied from
        ' #Source.
        If blnInsert Then
            strSql &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSql &= "    THEN INSERT ([Sample Ref], [StockLotNumber], [Tonnes], [BWIP StockCode], [LIMSDeterminedFGStockCode], [Transaction Date], " &
                      "[LotNumberStatus], [Date Sample Received From LIMS], [ProductionDate], [ProductionTime], [FC], [Sales Order], " &
                      "[Pline-8 Date Entered], [BFGStockCode], [BaggingLine])" & vbCrLf
            strSql &= "    VALUES (s.[Sample Ref], s.[StockLotNumber], s.[Tonnes], s.[BWIP StockCode], s.[LIMSDeterminedFGStockCode], s.[Transaction Date], " &
                      "s.[LotNumberStatus], s.[Date Sample Received From LIMS], s.[ProductionDate], s.[ProductionTime], s.[FC], s.[Sales Order], " &
                      "s.[Pline-8 Date Entered], s.[BFGStockCode], s.[BaggingLine])" & vbCrLf
        End If

        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' With partition fields, only unmatched target rows whose partition column equals
                ' the @-parameter of the same name are deleted. That parameter must be on the
                ' command when it executes.
                strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d.[" & strField & "] = @" & strField).ToArray) & ")" & vbCrLf
            Else
                strSql &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strSql &= "    THEN DELETE" & vbCrLf
        End If

        ' A matched row is updated only when at least one column differs. Each test treats two
        ' NULLs as equal and NULL against a value as a difference, because a plain = with a NULL
        ' is never true. For example, d.[Tonnes] NULL with s.[Tonnes] 5 fails both branches, so
        ' NOT makes it true and the row is updated.
        If blnUpdate Then
            ' String columns are compared under COLLATE DATABASE_DEFAULT on both sides. The
            ' #Source columns take the temp database's default collation, and comparing two
            ' different collations directly raises a conflict error.
            strSql &= "WHEN MATCHED AND ((NOT ((d.[Sample Ref] IS NOT NULL AND s.[Sample Ref] IS NOT NULL AND d.[Sample Ref] COLLATE DATABASE_DEFAULT = s.[Sample Ref] COLLATE DATABASE_DEFAULT) OR (d.[Sample Ref] IS NULL AND s.[Sample Ref] IS NULL))) OR (NOT ((d.[StockLotNumber] IS NOT NULL AND s.[StockLotNumber] IS NOT NULL AND d.[StockLotNumber] COLLATE DATABASE_DEFAULT = s.[StockLotNumber] COLLATE DATABASE_DEFAULT) OR (d.[StockLotNumber] IS NULL AND s.[StockLotNumber] IS NULL))) OR (NOT ((d.[Tonnes] IS NOT NULL AND s.[Tonnes] IS NOT NULL AND d.[Tonnes] = s.[Tonnes]) OR (d.[Tonnes] IS NULL AND s.[Tonnes] IS NULL))) OR (NOT ((d.[BWIP StockCode] IS NOT NULL AND s.[BWIP StockCode] IS NOT NULL AND d.[BWIP StockCode] COLLATE DATABASE_DEFAULT = s.[BWIP StockCode] COLLATE DATABASE_DEFAULT) OR (d.[BWIP StockCode] IS NULL AND s.[BWIP StockCode] IS NULL))) OR (NOT ((d.[LIMSDeterminedFGStockCode] IS NOT NULL AND s.[LIMSDeterminedFGStockCode] IS NOT NULL AND d.[LIMSDeterminedFGStockCode] COLLATE DATABASE_DEFAULT = s.[LIMSDeterminedFGStockCode] COLLATE DATABASE_DEFAULT) OR (d.[LIMSDeterminedFGStockCode] IS NULL AND s.[LIMSDeterminedFGStockCode] IS NULL))) OR (NOT ((d.[Transaction Date] IS NOT NULL AND s.[Transaction Date] IS NOT NULL AND d.[Transaction Date] = s.[Transaction Date]) OR (d.[Transaction Date] IS NULL AND s.[Transaction Date] IS NULL))) OR (NOT ((d.[LotNumberStatus] IS NOT NULL AND s.[LotNumberStatus] IS NOT NULL AND d.[LotNumberStatus] COLLATE DATABASE_DEFAULT = s.[LotNumberStatus] COLLATE DATABASE_DEFAULT) OR (d.[LotNumberStatus] IS NULL AND s.[LotNumberStatus] IS NULL))) OR (NOT ((d.[Date Sample Received From LIMS] IS NOT NULL AND s.[Date Sample Received From LIMS] IS NOT NULL AND d.[Date Sample Received From LIMS] = s.[Date Sample Received From LIMS]) OR (d.[Date Sample Received From LIMS] IS NULL AND s.[Date Sample Received From LIMS] IS NULL))) OR (NOT ((d.[ProductionDate] IS NOT NULL AND s.[ProductionDate] IS NOT NULL AND d.[ProductionDate] = s.[ProductionDate]) OR (d.[ProductionDate] IS NULL AND s.[ProductionDate] IS NULL))) OR (NOT ((d.[ProductionTime] IS NOT NULL AND s.[ProductionTime] IS NOT NULL AND d.[ProductionTime] = s.[ProductionTime]) OR (d.[ProductionTime] IS NULL AND s.[ProductionTime] IS NULL))) OR (NOT ((d.[FC] IS NOT NULL AND s.[FC] IS NOT NULL AND d.[FC] = s.[FC]) OR (d.[FC] IS NULL AND s.[FC] IS NULL))) OR (NOT ((d.[Sales Order] IS NOT NULL AND s.[Sales Order] IS NOT NULL AND d.[Sales Order] COLLATE DATABASE_DEFAULT = s.[Sales Order] COLLATE DATABASE_DEFAULT) OR (d.[Sales Order] IS NULL AND s.[Sales Order] IS NULL))) OR (NOT ((d.[Pline-8 Date Entered] IS NOT NULL AND s.[Pline-8 Date Entered] IS NOT NULL AND d.[Pline-8 Date Entered] = s.[Pline-8 Date Entered]) OR (d.[Pline-8 Date Entered] IS NULL AND s.[Pline-8 Date Entered] IS NULL))) OR (NOT ((d.[BFGStockCode] IS NOT NULL AND s.[BFGStockCode] IS NOT NULL AND d.[BFGStockCode] COLLATE DATABASE_DEFAULT = s.[BFGStockCode] COLLATE DATABASE_DEFAULT) OR (d.[BFGStockCode] IS NULL AND s.[BFGStockCode] IS NULL))) OR (NOT ((d.[BaggingLine] IS NOT NULL AND s.[BaggingLine] IS NOT NULL AND d.[BaggingLine] COLLATE DATABASE_DEFAULT = s.[BaggingLine] COLLATE DATABASE_DEFAULT) OR (d.[BaggingLine] IS NULL AND s.[BaggingLine] IS NULL))))" & vbCrLf
            strSql &= "    THEN UPDATE SET d.[Sample Ref] = s.[Sample Ref], d.[StockLotNumber] = s.[StockLotNumber], d.[Tonnes] = s.[Tonnes], d.[BWIP StockCode] = s.[BWIP StockCode], d.[LIMSDeterminedFGStockCode] = s.[LIMSDeterminedFGStockCode], d.[Transaction Date] = s.[Transaction Date], d.[LotNumberStatus] = s.[LotNumberStatus], d.[Date Sample Received From LIMS] = s.[Date Sample Received From LIMS], d.[ProductionDate] = s.[ProductionDate], d.[ProductionTime] = s.[ProductionTime], d.[FC] = s.[FC], d.[Sales Order] = s.[Sales Order], d.[Pline-8 Date Entered] = s.[Pline-8 Date Entered], d.[BFGStockCode] = s.[BFGStockCode], d.[BaggingLine] = s.[BaggingLine]" & vbCrLf
        End If

        ' For a deleted row there is no source row, so its __RecordIndex__ in @Output is NULL.
        strSql &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf &
                  "SELECT * FROM @Output"

        Dim scMerge As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

        Return scMerge
    End Function

    ''' <summary>
    ''' This command temporary table must be made prior to calling this function
    ''' </summary>
    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim scMerge As SqlCommand = SqlCommandFactory.Create("DELETE d" & vbCrLf &
                            "FROM [vw_Lot_Assay_Data] d" & vbCrLf &
                            "INNER JOIN [#Source] s ON ", scConnection, stTransaction)

        Return scMerge
    End Function

    ''' <summary>
    ''' Passes one WHERE fragment listing four literal statuses. Rows whose LotNumberStatus is NULL
    ''' are never returned, because IN is not true for NULL. Matching follows the column's
    ''' collation, not Option Compare Text.
    ''' </summary>
    Public Shared Function LoadAllCorrectStatus(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbVwLotAssayData)
        Dim vwLotAssayDataList As List(Of DbVwLotAssayData)
        Dim astrWhere As String()

        ReDim astrWhere(0)
        astrWhere(0) = "[LotNumberStatus] IN ('Lot Zeroed', 'In Stock BWIP', 'In Stock BFG', 'Sold')"

        Using scCommand As SqlCommand = CreateSelect(astrWhere, Nothing, Nothing, scConnection, stTransaction)
            vwLotAssayDataList = LoadFromCommandList(scCommand)
        End Using

        Return vwLotAssayDataList
    End Function

    ''' <summary>
    ''' The same query shape as LoadAllCorrectStatus, narrowed to the single status 'Sold'.
    ''' </summary>
    Public Shared Function LoadAllSoldStatus(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbVwLotAssayData)
        Dim vwLotAssayDataList As List(Of DbVwLotAssayData)
        Dim astrWhere As String()

        ReDim astrWhere(0)
        astrWhere(0) = "[LotNumberStatus] IN ('Sold')"

        Using scCommand As SqlCommand = CreateSelect(astrWhere, Nothing, Nothing, scConnection, stTransaction)
            vwLotAssayDataList = LoadFromCommandList(scCommand)
        End Using

        Return vwLotAssayDataList
    End Function

    #End Region

    #Region "Ordinals"
    ' Ordinal list, for convenience when performing tasks
    Protected NotInheritable Class Ordinals
        ''' <summary>
        ''' These indexes serve as reader column ordinals in the constructor and as parameter
        ''' positions in SetParamsInsert and SetParamsUpdate. SetRowMerge uses the same numbers as
        ''' literals. Reordering the columns means changing all of these and the column lists in
        ''' CreateSelect, CreateInsert and CreateUpdate.
        ''' </summary>
        Public Const Sample_Ref = 0
        Public Const StockLotNumber = 1
        Public Const Tonnes = 2
        Public Const BWIP_StockCode = 3
        Public Const LIMSDeterminedFGStockCode = 4
        Public Const Transaction_Date = 5
        Public Const LotNumberStatus = 6
        Public Const Date_Sample_Received_From_LIMS = 7
        Public Const ProductionDate = 8
        Public Const ProductionTime = 9
        Public Const FC = 10
        Public Const Sales_Order = 11
        Public Const Pline_8_Date_Entered = 12
        Public Const BFGStockCode = 13
        Public Const BaggingLine = 14

        ''' <summary>
        ''' The private constructor stops the class from being instanced, so it serves only as a
        ''' holder for the constants.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
    #End Region

    #Region "Changes Structure"
    ''' <summary>
    ''' Counts what a bulk merge did. A default Changes, made without the constructor, holds zeros
    ''' throughout.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            ' Total is computed once, here. Assigning Inserted, Updated or Deleted later leaves
            ' Total unchanged. For example, New Changes(2, 1, 0) has Total 3.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure
    #End Region

    #Region "Asynchronous Methods"
    ''' <summary>
    ''' Asynchronously loads an instance of this class with a data from the current position of a SqlDataReader
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbVwLotAssayData)
        ' Same single-row rule as LoadFromCommand: the first row or Nothing, with the read
        ' awaited.
        Dim vwLotAssayData As DbVwLotAssayData = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then
                    vwLotAssayData = New DbVwLotAssayData(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return vwLotAssayData
    End Function

    ''' <summary>
    ''' Asynchronously loads a List of instances of this class with a data from a SqlDataReader
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbVwLotAssayData))
        ' Same as LoadFromCommandList, but both the execute and each row read are awaited.
        Dim lstVwLotAssayData As New List(Of DbVwLotAssayData)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    lstVwLotAssayData.Add(New DbVwLotAssayData(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstVwLotAssayData
    End Function

    ''' <summary>
    ''' The Await sits inside the Using, so the command is disposed only after every row has been
    ''' read.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbVwLotAssayData))
        Dim res As List(Of DbVwLotAssayData)

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            res = Await LoadFromCommandListAsync(scCommand)
        End Using

        Return res
    End Function

    ''' <summary>
    ''' Same choice and flag handling as Save. The flags are cleared only after the awaited command
    ''' completes without an exception.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using scCommand As SqlCommand = DbVwLotAssayData.CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = DbVwLotAssayData.CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Like Delete, issues nothing for a new object and leaves the flags unchanged.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = DbVwLotAssayData.CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync
            End Using
        End If
    End Function

    ''' <summary>
    ''' The Where filter keeps the same records, in the same order, as the loop in the synchronous
    ''' shared Save.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbVwLotAssayData), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbVwLotAssayData.Changes)
        Return Await DbVwLotAssayData.BulkMergeAsync(lstRecords.Where(Function(r) r.m_blnIsNew OrElse r.m_blnIsDirty).ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Uploads every record with the delete clause enabled, like Sync.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbVwLotAssayData), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbVwLotAssayData.Changes)
        Return Await DbVwLotAssayData.BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbVwLotAssayData), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await DbVwLotAssayData.BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Mirrors BulkMerge. Only the temp-table creation and the merge are awaited;
    ''' UploadMergeRecordsToTemp and the Finally drop are the synchronous methods, so the bulk copy
    ''' and the DROP block the calling thread.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(ByVal atRecords As DbVwLotAssayData(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of DbVwLotAssayData.Changes)

        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Dim fcResult As DbVwLotAssayData.Changes

        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = DbVwLotAssayData.CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                fcResult = Await DbVwLotAssayData.ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using

        Finally
            ' The synchronous drop runs here whether the upload or merge failed or not, keeping
            ' #Source from lingering on the connection.
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' As in BulkMerge, reached only after a successful merge, and every passed record is
        ' marked clean.
        For Each obj As DbVwLotAssayData In atRecords
            obj.m_blnIsNew = False
            obj.m_blnIsDirty = False
        Next

        Return fcResult
    End Function

    ''' <summary>
    ''' Mirrors BulkDelete. The create and the final delete are awaited, while the bulk copy and the
    ''' drop run synchronously.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(ByVal atRecords As DbVwLotAssayData(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try
            Dim drRow As DataRow

            Using dtRecords As DataTable = CreateBulkDeleteTable()
                For Each obj As DbVwLotAssayData In atRecords
                    drRow = dtRecords.NewRow()
                    obj.SetRowDelete(drRow)
                    dtRecords.Rows.Add(drRow)
                Next

                Using bcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bcCopy.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtRecords.Columns
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    bcCopy.WriteToServer(dtRecords)
                End Using
            End Using

            Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                Return Await scMerge.ExecuteNonQueryAsync
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    Private Shared Async Function ProcessMergeAsync(ByVal atRecords As DbVwLotAssayData(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of DbVwLotAssayData.Changes)
        Dim strAction As String
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try
                While Await drReader.ReadAsync
                    strAction = CStr(drReader(0)).ToLower

                    If strAction = "insert" Then
                        intInserted += 1
                    ElseIf strAction = "update" Then
                        intUpdated += 1
                    ElseIf strAction = "delete" Then
                        intDeleted += 1
                    End If
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return New DbVwLotAssayData.Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Defines #Source exactly as CreateMergeSourceTempTable does. Both definitions must change
    ''' together and stay in step with CreateBulkMergeTable, or the name-based bulk copy mapping
    ''' fails.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Using scCreate As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([Sample Ref] VARCHAR(MAX), [StockLotNumber] VARCHAR(MAX), " &
                            "[Tonnes] DECIMAL(29,9), [BWIP StockCode] VARCHAR(MAX), [LIMSDeterminedFGStockCode] VARCHAR(MAX), " &
                            "[Transaction Date] DATE, [LotNumberStatus] VARCHAR(MAX), [Date Sample Received From LIMS] DATE, " &
                            "[ProductionDate] DATE, [ProductionTime] TIME(7), [FC] DECIMAL(29,9), [Sales Order] VARCHAR(MAX), " &
                            "[Pline-8 Date Entered] DATE, [BFGStockCode] VARCHAR(MAX), [BaggingLine] VARCHAR(MAX), " &
                            "[__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)

            Await scCreate.ExecuteNonQueryAsync
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Using scCreate As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ()", scConnection, stTransaction)
            Await scCreate.ExecuteNonQueryAsync
        End Using
    End Function

    ''' <summary>
    ''' Awaited counterpart of DropSourceTempTable that issues the same DROP on the same session
    ''' temp table.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Using scDrop As SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)
            Await scDrop.ExecuteNonQueryAsync
        End Using
    End Function

    #End Region

End Class
