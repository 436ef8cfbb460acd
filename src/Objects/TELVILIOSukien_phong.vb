Namespace Objects
    ''' <summary>
    ''' An empty class with only what Object provides.
    ''' </summary>
    Public Class TELVILIOSukien_phong
    End Class
End Namespace
