Namespace Objects
    ''' <summary>
    ''' Base of TELVILIOChuongTrinhDaoTaoChiTiet, which adds programme fields.
    ''' </summary>
    Public Class TELVILIOMonHoc
        Public Property ID_mon As Integer
        Public Property Ky_hieu As String = ""
        Public Property Ten_mon As String = ""
    End Class
End Namespace
