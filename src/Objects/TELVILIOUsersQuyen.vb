Namespace Objects
    ''' <summary>One right of a user, kept in TELVILIOUsersQuyens.</summary>
    Public Class TELVILIOUsersQuyen
    End Class
End Namespace
