Namespace Objects
    ''' <summary>
    ''' No members are declared, so instances carry no data.
    ''' </summary>
    Public Class Sukien_phong
    End Class
End Namespace
