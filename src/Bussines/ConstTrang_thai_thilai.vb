Namespace Bussines
    ''' <summary>Which students a re-exam list takes (TongHopDiemThiLai, TongHopDiemThiLai_ThieuDiem_SinhVien).</summary>
    Public Class ConstTrang_thai_thilai
        ''' <summary>
        ''' The codes run from 0 to 6 with no gaps. Because they are Const, callers compile their
        ''' values in, so changing one means rebuilding those callers.
        ''' </summary>
        Public Const Tong_hop_diem_thi As Integer = 0
        Public Const Du_thi_lan_ke_tiep As Integer = 1
        Public Const Cam_Thi As Integer = 2
        Public Const Hoan_thi As Integer = 3
        Public Const Threshold As Integer = 4
        Public Const Care_Threshold As Integer = 5
        Public Const Thi_nang_diem As Integer = 6
    End Class
End Namespace
