Namespace Objects
    ''' <summary>One subject's plan for a class in a term (PLAN_KeHoachMon).</summary>
    Public Class PLAN_KeHoachMon_Model
        Public Property ID_kh_mon As Integer
        Public Property ID_lop As Integer
        Public Property ID_mon As Integer
        Public Property Hoc_ky As Integer
        Public Property Nam_hoc As String = ""
        Public Property Ly_thuyet As Integer
        Public Property Thuc_hanh As Integer
    End Class
End Namespace
