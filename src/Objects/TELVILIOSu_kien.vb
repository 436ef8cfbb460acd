Namespace Objects
    ''' <summary>
    ''' Thu and Tiet start at -1, as in Su_kien. ID_cb is an Integer here, but TELVILIOGiaoVien
    ''' keeps ID_cb as text, so matching the two needs a conversion.
    ''' </summary>
    Public Class TELVILIOSu_kien
        Public Property Identity As Integer
        Public Property ID As Integer
        Public Property ID_mon As Integer
        Public Property ID_mon_tc As Integer
        Public Property ID_lop_tc As Integer
        Public Property Ten_lop_hp As String = ""
        Public Property So_tiet As Integer
        Public Property Thu As Integer = -1
        Public Property Tiet As Integer = -1
        Public Property Ca_hoc As Integer
        Public Property Hoten As String = ""
        Public Property Ten_phong As String = ""
        Public Property Nhom_nganh As String = ""
        Public Property ID_cb As Integer
    End Class
End Namespace
