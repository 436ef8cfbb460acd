Namespace Objects
    ''' <summary>
    ''' One lecturer, as dmGiaoVien holds it; ID_cb is kept as text, as the sessions carry it.
    ''' </summary>
    Public Class TELVILIOGiaoVien
        Public Property ID_cb As String = ""
        Public Property Ma_cb As String = ""
        Public Property Ho_ten As String = ""
        Public Property ID_bm As Integer
    End Class
End Namespace
