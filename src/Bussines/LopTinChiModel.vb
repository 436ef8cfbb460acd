Namespace Bussines
    ''' <summary>
    ''' A credit class as the timetable reads it. The weeks come from TELVILIOLopTinChi, so a class
    ''' can be passed to LopTinChi_SYVEREL.ConvertToTuanInDB.
    ''' </summary>
    Public Class LopTinChiModel
        Inherits Objects.TELVILIOLopTinChi
        ''' <summary>
        ''' A plain settable number with no link to ID or ID_lop_tc; a new instance holds 0 until a
        ''' caller assigns it.
        ''' </summary>
        Public Property Index As Integer
        ''' <summary>The class's key, which sessions carry as Su_kienModel.ID_lop.</summary>
        Public ReadOnly Property ID As Integer
            Get
                ' ID has no storage of its own and reads ID_lop_tc on each call, so setting
                ' ID_lop_tc to 42 makes ID 42 as well, and the two can never differ.
                Return ID_lop_tc
            End Get
        End Property
        Public Property ID_lop_tc As Integer
        Public Property ID_lop_lt As Integer
        Public Property ID_mon As Integer
        Public Property ID_mon_tc As Integer
        ''' <summary>
        ''' This is a text key, the same type that GiaoVien_Bussines.TimGiaoVien takes to look up
        ''' the lecturer. It starts as an empty string rather than Nothing.
        ''' </summary>
        Public Property ID_cb As String = ""
        Public Property So_tiet_tuan As Integer
        Public Property So_buoi_tuan As Integer
        Public Property STT_lop As Integer
        Public Property STT_lop_lt As Integer
        Public Property Ten_lop_tc As String = ""
        Public Property Ten_mon As String = ""
        Public Property Ten_viet_tat As String = ""
        Public Property Ho_ten As String = ""
        Public Property Ky_hieu As String = ""
        Public Property Ky_hieu_lop_tc As String = ""
        Public Property So_sv As Integer
        Public Property So_sv_max As Integer
        Public Property Si_so As Integer
        ''' <summary>
        ''' Each instance builds its own empty list, so adding to one class's ID_dts or ID_lops
        ''' never changes another class's list. Su_kienModel carries lists with the same names and
        ''' type.
        ''' </summary>
        Public Property ID_dts As New List(Of Integer)
        Public Property ID_lops As New List(Of Integer)
        Public Property IsMonChung As Boolean
        Public Property Nhom_tu_chon As Integer
        ''' <summary>
        ''' Defaults to -1 rather than 0, so a fresh instance can be told apart from one given the
        ''' ID 0.
        ''' </summary>
        Public Property ID_ca As Integer = -1
        Public Property Ca_hoc As String = ""
        ''' <summary>
        ''' Held as a Double, so a value such as 1.5 is kept without rounding.
        ''' </summary>
        Public Property So_tin_chi As Double
        ''' <summary>
        ''' This field and the text fields down to Kiem_tra all start as empty strings, so reading
        ''' them on a new instance gives "" rather than Nothing.
        ''' </summary>
        Public Property Ly_thuyet As String = ""
        Public Property Thuc_hanh As String = ""
        Public Property Bai_tap As String = ""
        Public Property Bai_tap_lon As String = ""
        Public Property Thuc_tap As String = ""
        Public Property Tu_chon As String = ""
        Public Property Tu_hoc As String = ""
        Public Property Thao_luan As String = ""
        Public Property Thi_nghiem As String = ""
        Public Property Tich_hop As String = ""
        Public Property Kiem_tra As String = ""
        Public Property So_tiet_da_xep As Integer
        Public Property isThuc_hanh As Boolean
        Public Property Ghi_chu As String = ""
        Public Property Hoc_ky_vao_diem As Integer
        Public Property Nam_hoc_vao_diem As String = ""
        Public Property isHien_thi_tren_cong As Boolean
        Public Property isLockDiemThi As Boolean
        Public Property ID_co_so_dao_tao As Integer
        Public Property ID_khoa_mon As Integer
    End Class
End Namespace
