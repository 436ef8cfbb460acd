''' <summary>A subject a teacher teaches (dmGiaoVienMonDay), with the subject's code and name.</summary>
Public Class Giao_vien_mon_day_model
    Public Property ID As Integer
    Public Property ID_cb As Integer
    Public Property ID_mon As Integer
    Public Property Ky_hieu As String = ""
    Public Property Ten_mon As String = ""
End Class
