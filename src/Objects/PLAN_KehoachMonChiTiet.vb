Namespace Objects
    ''' <summary>Periods of a subject plan in one week (PLAN_KehoachMonChiTiet).</summary>
    Public Class PLAN_KehoachMonChiTiet
        Public Property ID As Integer
        Public Property ID_kh_mon As Integer
        Public Property ID_kh_tuan As Integer
        Public Property So_tiet_ly_thuyet As Integer
        Public Property So_tiet_thuc_hanh As Integer
    End Class
End Namespace
