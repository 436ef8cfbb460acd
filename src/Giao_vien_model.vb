''' <summary>A teacher, one row of dmGiaoVien.</summary>
Public Class Giao_vien_model
    Public Property ID_cb As Integer
    Public Property Ma_cb As String = ""
    Public Property Ho_ten As String = ""
    Public Property ID_bm As Integer
End Class
