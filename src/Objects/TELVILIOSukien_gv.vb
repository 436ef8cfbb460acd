Namespace Objects
    ''' <summary>
    ''' Declares nothing; instances hold no data of their own.
    ''' </summary>
    Public Class TELVILIOSukien_gv
    End Class
End Namespace
