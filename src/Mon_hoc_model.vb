''' <summary>A subject, one row of dmMonHoc.</summary>
Public Class Mon_hoc_model
    Public Property ID_mon As Integer
    Public Property Ky_hieu As String = ""
    Public Property Ten_mon As String = ""
    Public Property Ten_viet_tat As String = ""
    Public Property ID_bm As Integer
End Class
