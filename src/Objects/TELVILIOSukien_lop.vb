Namespace Objects
    ''' <summary>
    ''' No members here; the class body is empty.
    ''' </summary>
    Public Class TELVILIOSukien_lop
    End Class
End Namespace
