''' <summary>
''' Enumerations for fat value and product lookup options; both Flags enums use powers of two so
''' values combine with Or, e.g. All = 1+2+4+8+16 = 31.
''' </summary>
Public Enum FatValueMethodEnum
    FatScore
'INSTANT DEPTH
    FatDepth
End Enum

<Flags>
Public Enum ProductSearchMethodEnum
    Code = 1
    CustCode = 2
'GS1 Barcode
    Barcode = 4
'EDI Master
    AdditionalBarcodes = 8
'Dimtag ID
    ExternalSyncID = 16

    AllCodes = Code Or CustCode
    AllBarcodes = Barcode Or AdditionalBarcodes
    All = AllCodes Or AllBarcodes Or ExternalSyncID
End Enum

<Flags>
    Public Enum ProductSyncMatchMethodEnum
    GTIN = 1
    ExternalID = 2
End Enum
