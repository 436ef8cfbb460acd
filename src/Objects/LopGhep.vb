Namespace Objects
    ''' <summary>
    ''' Its detail rows are kept in LopGhepChiTiet, and each of them carries the same ID_lop_ghep.
    ''' </summary>
    Public Class LopGhep
        Public Property ID_lop_ghep As Integer
        Public Property Hoc_ky As Integer
        ''' <summary>
        ''' Nam_hoc is a string while Hoc_ky is an integer. The string properties start as "" so
        ''' they are never Nothing on a new object.
        ''' </summary>
        Public Property Nam_hoc As String = ""
        Public Property ID_mon As Integer
        Public Property Ky_hieu As String = ""
        Public Property Ten_mon As String = ""
        Public Property Ten_lop_ghep As String = ""
        Public Property Phong_hoc As String = ""
        Public Property Giao_vien As String = ""
        Public Property So_tiet As Integer
        Public Property ID_phong As Integer
        Public Property ID_cb As Integer
        Public Property Ca_hoc As Integer
        Public Property So_sv As Integer
        Public Property So_tiet_tuan As Integer
        Public Property Tu_tuan As Integer
        Public Property Den_tuan As Integer
        Public Property Tu_tuan_thu As Integer
        Public Property Den_tuan_thu As Integer
        Public Property So_lop_HocPhan As Integer
        ''' <summary>
        ''' The list is created with the object, so callers can add details straight away without a
        ''' null check.
        ''' </summary>
        Public Property LopGhepChiTiet As New List(Of LopGhepChiTiet)
    End Class
End Namespace
