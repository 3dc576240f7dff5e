Namespace SMSWinForm
    ''' <summary>
    ''' Text fields default to "" rather than Nothing, so they can be read before any segment sets
    ''' them.
    ''' </summary>
    Public Class EDIB2BMessage
        Public InterchangeControlRefFrom As String = ""
        Public InterchangeControlRefTo As String = ""
        'X12 NAD Segment
        Public EDIAddressSender As String = ""
        Public EDIAddressReceiver As String = ""
        'X12 BGM Segment
        Public EDIMessageNo As String = ""
        Public EDIMessageType As EDIB2BMessageType
        Public EDIPOStatus As EDIB2BOrderState
        'X12 ALC Segment
        Public EDIControlActionCode As String = ""
        'X12 PER Segment
        Public ShipToDCNumber As String = ""
        Public VendorNo As String = ""
        Public BuyerCode As String = ""
        'X12 BGM segment
        Public OrderNumber As String = ""
        Public OrderVersionNumber As String = ""
        'X12 DTM segment
        Public OrderDate As Date
        Public DeliveryDate As Date
        ''' <summary>
        ''' Each message creates its own list, so lines added here never leak into another message.
        ''' </summary>
        Public OrderDetails As New List(Of EDIB2BOrderDetail)
        ''' <summary>
        ''' Stored as set; nothing here sums OrderDetails into it.
        ''' </summary>
        Public TotalValue As Decimal = 0
    End Class

    Public Class EDIB2BOrderDetail
        'X12 LIN Segment
        Public LineNo As Integer = 0
        Public LineStage As EDIB2BOrderDetailState = EDIB2BOrderDetailState.NoAction
        Public GTIN14 As String = ""
        Public ItemRefNo As String = ""
        Public VendorItemRefNo As String = ""
        'X12 QTY Segment
        Public Quantity As Decimal = 0
        'X12 PRI Segment
        Public UnitPriceGST As Decimal = 0
        Public UnitPriceExGST As Decimal = 0
        'X12 PIA Segment
        Public UOM As String = ""
        Public UnitPerLayer As Integer = 0
        Public LayerPerPallet As Integer = 0
        'X12 FTX Segment
        Public ConsumerUnit As String = ""
    End Class
End Namespace
