Namespace Objects
    ''' <summary>
    ''' A credit class (PLAN_LopTinChi_TC). ID_lops lists its administrative classes, comma separated;
    ''' a practice class names its theory class in ID_lop_lt, other classes hold 0 there.
    ''' </summary>
    Public Class PLAN_LopTinChi_TC
        Public Property ID_lop_tc As Integer
        Public Property ID_mon_tc As Integer
        Public Property ID_lop_lt As Integer
        Public Property STT_lop As Integer = 1
        Public Property ID_cb As Integer
        Public Property So_sv_min As Integer
        Public Property So_sv_max As Integer
        Public Property Tu_tuan As Integer
        Public Property Den_tuan As Integer
        Public Property So_tiet_tuan As Integer
        Public Property ID_dts As String = ""
        Public Property ID_lops As String = ""
        Public Property IsMonChung As Boolean
        Public Property isThuc_hanh As Boolean
        Public Property Ghi_chu As String = ""
    End Class
End Namespace
