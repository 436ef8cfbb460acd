''' <summary>A department, one row of dmBomon.</summary>
Public Class Bo_mon_model
    Public Property ID_bm As Integer
    Public Property Bo_mon As String = ""
    Public Property ID_khoa As Integer
End Class
