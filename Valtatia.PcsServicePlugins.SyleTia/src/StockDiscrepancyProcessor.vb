' Reconciles the stock transactions loaded for one processor against a caller-supplied list of
' remote stock items, matching the two by barcode. Initialize or InitializeAsync loads a product
' lookup and the processor's transactions into the local list, and AddRemoteStock fills the remote
' list. GetDiscrepancyResults then compares the two lists and sorts each item into a Result.
' ProcessorID must be set before initializing, and initializing must happen before results are
' requested, because the comparison reads the product lookup. Local stock is replaced on every
' initialize, while remote stock accumulates until ClearRemoteStock.
Imports Valtatia
Imports Valtatia.Barcoding
Imports Valtatia.Barcoding.Parsing
Public Class StockDiscrepancyProcessor(Of T)
  Const REASON_MISSING As String = "Missing"
  Const REASON_WEIGHT As String = "Weight"
  ''' <summary>
  ''' One stock item from either side. Remote entries carry only Barcode, NetWeight and SourceObj,
  ''' and local entries leave SourceObj as Nothing.
  ''' </summary>
  Private Class StockEntry
    Public ReadOnly Property Transaction As DbPcsTransaction
    Public ReadOnly Property ProductPLU As String
    Public ReadOnly Property SerialNo As String
    Public ReadOnly Property IsSold As Boolean
    Public ReadOnly Property Barcode As String
    Public ReadOnly Property NetWeight As Decimal
    Public ReadOnly Property SourceObj As T

    Public Sub New(ByVal tTransaction As DbPcsTransaction, ByVal strProductPLU As String,
          ByVal strSerialNo As String, ByVal blnIsSold As Boolean, ByVal strBarcode As String, ByVal decNetWeight As Decimal, ByVal tSourceObj As T)
      _Transaction = tTransaction
      _ProductPLU = strProductPLU
      _SerialNo = strSerialNo
      _IsSold = blnIsSold
      _Barcode = strBarcode
      _NetWeight = decNetWeight
      _SourceObj = tSourceObj
    End Sub
  End Class
  ''' <summary>
  ''' Discrepancies are created only for the Missing and Weight reasons. Sold errors and remote
  ''' items that have no local match are reported only through the Result lists.
  ''' </summary>
  Public Class StockDiscrepancy
    Public ReadOnly Property Transaction As DbPcsTransaction
    Public ReadOnly Property ProductCode As String
    Public ReadOnly Property ProductName As String
    Public ReadOnly Property SerialNo As String
    Public ReadOnly Property Barcode As String
    Public ReadOnly Property Reason As String
    Public ReadOnly Property LorverelNetWeight As Decimal
    ''' <summary>
    ''' Nothing for Missing discrepancies, because there is no remote item to weigh.
    ''' </summary>
    Public ReadOnly Property ProcessorNetWeight As Decimal?

    Public Sub New(ByVal tTransaction As DbPcsTransaction, ByVal strProductCode As String, ByVal strProductName As String,
                   ByVal strSerialNo As String, ByVal strBarcode As String, ByVal strReason As String,
                   ByVal decLorverelNetWeight As Decimal,
                   ByVal decProcessorNetWeight As Decimal?)
      _Transaction = tTransaction
      _ProductCode = strProductCode
      _ProductName = strProductName
      _SerialNo = strSerialNo
      _Barcode = strBarcode
      _Reason = strReason
      _LorverelNetWeight = decLorverelNetWeight
      _ProcessorNetWeight = decProcessorNetWeight
    End Sub
  End Class
  ''' <summary>
  ''' Pairs a remote source object with the local transaction that matched it by barcode.
  ''' </summary>
  Public Class Record
    Public ReadOnly SourceObj As T
    Public ReadOnly Transaction As DbPcsTransaction
    Public Sub New(ByVal tSourceObj As T, ByVal tTransaction As DbPcsTransaction)
      SourceObj = tSourceObj
      Transaction = tTransaction
    End Sub
  End Class
  Public Class Result
    Public ReadOnly InStockRecords As List(Of Record)
    Public ReadOnly MissingRemoteTransactions As List(Of DbPcsTransaction)
    Public ReadOnly MissingLocalRecords As List(Of T)
    Public ReadOnly WeightErrorRecords As List(Of Record)
    Public ReadOnly SoldErrorRecords As List(Of Record)
    Public ReadOnly Discrepancies As List(Of StockDiscrepancy)
    Public Sub New(ByVal lstInStockRecords As List(Of Record), ByVal lstMissingRemoteTransactions As List(Of DbPcsTransaction), ByVal lstMissingLocalRecords As List(Of T), ByVal lstWeightErrorRecords As List(Of Record),
                   ByVal lstSoldErrorRecords As List(Of Record), ByVal lstDiscrepancies As List(Of StockDiscrepancy))
      InStockRecords = lstInStockRecords
      MissingRemoteTransactions = lstMissingRemoteTransactions
      MissingLocalRecords = lstMissingLocalRecords
      WeightErrorRecords = lstWeightErrorRecords
      SoldErrorRecords = lstSoldErrorRecords
      Discrepancies = lstDiscrepancies
    End Sub
  End Class

  Public Property ProcessorID As Int64
  ''' <summary>
  ''' Weights count as matching when their absolute difference is at most this value, because the
  ''' check uses a strict greater-than.
  ''' </summary>
  Public Property WeightEpsilon As Decimal = 0.005D

  ''' <summary>
  ''' Keyed by product code. Local entries whose PLU is not in it are skipped during comparison.
  ''' </summary>
  Private m_lProductLookupByPlu As Lookup(Of String, DbPcsProduct)

  Private ReadOnly m_lstLocalStock As New List(Of StockEntry)
  Private ReadOnly m_lstRemoteStock As New List(Of StockEntry)

  Public Sub Initialize(ByVal scPcsConnection As SqlClient.SqlConnection, Optional ByVal stPcsTransaction As SqlClient.SqlTransaction = Nothing)
    Me.m_lProductLookupByPlu =
        DbPcsProduct.LoadAll(scPcsConnection, stPcsTransaction).ToLookup(Function(x) x.fldProductCode)

    ' Runs after the product lookup is built, and replaces any earlier local stock.
    Me.LoadLocalStock(
          DbPcsTransaction.LoadBySoldProcessorID(Nothing,
          Me.ProcessorID, scPcsConnection,
          stPcsTransaction))
  End Sub
  Public Async Function InitializeAsync(ByVal scPcsConnection As SqlClient.SqlConnection, Optional ByVal stPcsTransaction As SqlClient.SqlTransaction = Nothing) As Task
    Me.m_lProductLookupByPlu =
        (Await DbPcsProduct.LoadAllAsync(scPcsConnection, stPcsTransaction)).ToLookup(Function(x) x.fldProductCode)

    Me.LoadLocalStock(
          Await DbPcsTransaction.LoadBySoldProcessorIDAsync(Nothing,
          Me.ProcessorID, scPcsConnection,
          stPcsTransaction))
  End Function
  Public Sub AddRemoteStock(ByVal strBarcode As String, ByVal decWeight As Decimal, ByVal tSourceObj As T)
    ' Remote items have no transaction or PLU and are never marked sold.
    Me.m_lstRemoteStock.Add(New StockEntry(Nothing, Nothing, Nothing, False, strBarcode, decWeight, tSourceObj))
  End Sub
  Public Sub ClearRemoteStock()
    Me.m_lstRemoteStock.Clear()
  End Sub
  Private Sub LoadLocalStock(ByVal lstTransactions As List(Of DbPcsTransaction))
    Me.m_lstLocalStock.Clear()
    For Each x In lstTransactions
      ' Transactions are dropped when their external serial is empty, fails to parse, or parses to
      ' an empty SerialNo.
      If Not String.IsNullOrEmpty(x.fldExternalSerial) Then
        Try
          Dim e As New EAN128(x.fldExternalSerial, False)
          If Not String.IsNullOrEmpty(e.SerialNo) Then
            ' Barcode keeps the whole external serial string, so remote barcodes must match it
            ' exactly. A null sold flag counts as not sold.
            Me.m_lstLocalStock.Add(New StockEntry(x, x.fldProductCode, e.SerialNo, x.fldTransactionSold.GetValueOrDefault, x.fldExternalSerial, x.fldTransactionNetWeight, Nothing))
          End If
        Catch
        End Try
      End If
    Next
  End Sub

  Public Function GetDiscrepancyResults() As Result
    ' Looking up a missing key returns an empty sequence, so FirstOrDefault yields Nothing. When
    ' barcodes are duplicated, only the first entry is compared.
    Dim lookupLocal As ILookup(Of String, StockEntry) = Me.m_lstLocalStock.ToLookup(Function(x) x.Barcode)
    Dim lookupRemote As ILookup(Of String, StockEntry) = Me.m_lstRemoteStock.ToLookup(Function(x) x.Barcode)
    Dim sEntry As StockEntry
    Dim sParcel As StockEntry
    Dim objProduct As DbPcsProduct

    Dim InStockRecords As New List(Of Record)
    Dim MissingRemoteTransactions As New List(Of DbPcsTransaction)
    Dim MissingLocalRecords As New List(Of T)
    Dim WeightErrorRecords As New List(Of Record)
    Dim SoldErrorRecords As New List(Of Record)
    Dim lstDiscrepancies As New List(Of StockDiscrepancy)

    For Each local In Me.m_lstLocalStock
      ' Products are skipped when their PLU is unknown, but their barcodes stay in lookupLocal, so
      ' a matching remote item is not reported as missing locally.
      objProduct = Me.m_lProductLookupByPlu(local.ProductPLU).FirstOrDefault
      If objProduct IsNot Nothing Then
        sEntry = lookupRemote(local.Barcode).FirstOrDefault
        ' A sold item found remotely is a sold error. A sold item not found remotely is expected
        ' and is not recorded.
        If local.IsSold Then
          If sEntry IsNot Nothing Then
            SoldErrorRecords.Add(New Record(sEntry.SourceObj, local.Transaction))
          End If
        Else
          If sEntry Is Nothing Then
            MissingRemoteTransactions.Add(local.Transaction)
            lstDiscrepancies.Add(New StockDiscrepancy(local.Transaction, local.ProductPLU, objProduct.fldProductDescription, local.SerialNo, local.Barcode, REASON_MISSING, local.NetWeight, Nothing))
          Else
            ' Example with WeightEpsilon 0.005: local 12.340 against remote 12.346 differs by
            ' 0.006, which is a weight error. Against remote 12.345 the difference is 0.005, so
            ' the item counts as in stock.
            If Math.Abs(local.NetWeight - sEntry.NetWeight) > WeightEpsilon Then
              WeightErrorRecords.Add(New Record(sEntry.SourceObj, local.Transaction))
              lstDiscrepancies.Add(New StockDiscrepancy(local.Transaction, local.ProductPLU, objProduct.fldProductDescription, local.SerialNo, local.Barcode, REASON_WEIGHT, local.NetWeight, sEntry.NetWeight))
            Else
              InStockRecords.Add(New Record(sEntry.SourceObj, local.Transaction))
            End If
          End If
        End If
      End If
    Next
    ' Reuses sParcel as the loop variable. A remote item is missing locally only when no local
    ' entry has its barcode, whatever that entry's product or sold state.
    For Each sParcel In Me.m_lstRemoteStock
      sEntry = lookupLocal(sParcel.Barcode).FirstOrDefault
      If sEntry Is Nothing Then
        MissingLocalRecords.Add(sParcel.SourceObj)
      End If
    Next
    Return New Result(InStockRecords, MissingRemoteTransactions, MissingLocalRecords, WeightErrorRecords, SoldErrorRecords, lstDiscrepancies)
  End Function

End Class
