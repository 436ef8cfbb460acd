Namespace Objects
    ''' <summary>A credit class's stored weeks and its weeks within the teaching period.</summary>
    Public Class TELVILIOLopTinChi
        Public Property Tu_tuan As Integer
        Public Property Den_tuan As Integer
        Public Property Tu_tuan_trong_dot As Integer
        Public Property Den_tuan_trong_dot As Integer
    End Class
End Namespace
