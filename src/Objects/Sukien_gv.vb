Namespace Objects
    ''' <summary>
    ''' Declares no members of its own; it inherits only from Object.
    ''' </summary>
    Public Class Sukien_gv
    End Class
End Namespace
