Namespace Objects
    ''' <summary>The exam date of a credit class in an exam plan (PLAN_LopTinChi_KeHoachThi).</summary>
    Public Class LopTinChi_KeHoachThi
        Public Property ID As Integer
        Public Property ID_kh As Integer
        Public Property ID_lop_tc As Integer
        Public Property Ngay_thi As Date
    End Class
End Namespace
