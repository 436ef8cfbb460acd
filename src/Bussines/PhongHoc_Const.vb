Namespace Bussines
    ''' <summary>
    ''' Room types of dmPhong.ID_loai_phong.
    ''' </summary>
    Public Class PhongHoc_Const
        Public Const LOAI_PHONG_THUC_HANH As Integer = 2
    End Class
End Namespace
