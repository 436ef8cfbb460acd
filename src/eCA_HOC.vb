''' <summary>
''' Codes run from SANG at 0 to CANGAY at 3, with KHONG_XAC_DINH at -1.
''' </summary>
Public Enum eCA_HOC
    KHONG_XAC_DINH = -1
    SANG = 0
    CHIEU = 1
    TOI = 2
    CANGAY = 3
End Enum
