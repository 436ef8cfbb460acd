''' <summary>
''' Day codes run from THU_HAI at 0 to CHU_NHAT at 6, with KHONG_XAC_DINH at -1.
''' </summary>
Public Enum eTHU
    KHONG_XAC_DINH = -1
    THU_HAI = 0
    THU_BA = 1
    THU_TU = 2
    THU_NAM = 3
    THU_SAU = 4
    THU_BAY = 5
    CHU_NHAT = 6
End Enum
