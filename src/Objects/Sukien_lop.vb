Namespace Objects
    ''' <summary>
    ''' Empty class: it adds no fields, properties or methods.
    ''' </summary>
    Public Class Sukien_lop
    End Class
End Namespace
