Namespace Objects
    ''' <summary>
    ''' One room of the school, as dmPhong holds it.
    ''' </summary>
    Public Class TELVILIOPhongHoc
        Public Property ID_phong As Integer
        Public Property So_phong As String = ""
        Public Property Suc_chua As Integer
        Public Property ID_loai_phong As Integer
    End Class
End Namespace
