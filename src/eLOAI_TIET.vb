''' <summary>
''' Values run from Ly_thuyet at 1 to Thuc_te at 12. Here KHONG_XAC_DINH is 0, not -1 as in eTHU and
''' eCA_HOC.
''' </summary>
Public Enum eLOAI_TIET
    KHONG_XAC_DINH = 0
    Ly_thuyet = 1
    Thuc_hanh = 2
    Bai_tap = 3
    Bai_tap_lon = 4
    Thuc_tap = 5
    Tu_chon = 6
    Tu_hoc = 7
    Thao_luan = 8
    Thi_nghiem = 9
    Tich_hop = 10
    Kiem_tra = 11
    Thuc_te = 12
End Enum
