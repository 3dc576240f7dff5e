' Enumerations for the EDI B2B messaging: message control kinds, order and order-line change
' states, and message types, each numbered explicitly from zero.
Namespace SMSWinForm
    Public Enum MessageControlType
        PO = 0
        FA = 1
        POA = 2
        ASN = 3
        Invoice = 4
        Response = 5
    End Enum

    Public Enum EDIB2BOrderState
        StandardPO = 0
        ChangePO = 1
        RushPO = 2
    End Enum

    Public Enum EDIB2BOrderDetailState
        NoAction = 0
        Added = 1
        Deleted = 2
        Changed = 3
    End Enum

    Public Enum EDIB2BMessageType
        ORDERS = 0
        REMADV = 1
        CONTRL = 2
    End Enum

End Namespace
