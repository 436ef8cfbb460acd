Namespace Objects
    ''' <summary>
    ''' Holds only a user name, which starts as empty text.
    ''' </summary>
    Public Class TELVILIOUsers
        Public Property UserName As String = ""
    End Class
End Namespace
