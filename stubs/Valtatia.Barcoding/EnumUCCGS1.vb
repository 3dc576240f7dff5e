' Stand-in for the maker's Valtatia.Barcoding library: the GS1 symbologies, each valued by its number of
' digits with the check digit.
Public Enum EnumUCCGS1
    EAN_8BAR = 8
    UPC_E_BAR_CODE_SYMBOL = 8
    EAN_12_UPC_A_BAR = 12
    EAN_14_ITF_14_BAR = 14
    SSCC_18_BAR = 18
End Enum
