' Provides two thin wrappers over an untyped ArrayList: UsersLopAcess_BLL holds Integer values and
' TELVILIOUsersQuyens holds TELVILIOUsersQuyen objects. Each offers Add, Remove by position, Count
' and a default indexer, and items keep the order in which they were added.
Imports TELVILIO.Bussines
Imports TELVILIO.Objects


Public Class UsersLopAcess_BLL
    Private mUsersLopAcess As ArrayList

    Public Sub New()
        mUsersLopAcess = New ArrayList()
    End Sub

    Public Sub Add(quyen As Integer)
        mUsersLopAcess.Add(quyen)
    End Sub

    ''' <summary>
    ''' Takes a position, not a value. Later items shift down one index, and a position outside 0 to
    ''' Count - 1 makes ArrayList throw.
    ''' </summary>
    Public Sub Remove(idx_quyen As Integer)
        mUsersLopAcess.RemoveAt(idx_quyen)
    End Sub

    ''' <summary>
    ''' Có bao nhiêu quyền
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return mUsersLopAcess.Count
        End Get
    End Property

    ''' <summary>
    ''' Lấy quyền truy cập theo lớp tín chỉ
    ''' </summary>
    Default Public Property UsersLopAcess(idx As Integer) As Integer
        Get
            ' The stored Object is converted back to Integer. This conversion holds because Add
            ' and the setter accept only Integer.
            Return mUsersLopAcess(idx)
        End Get
        Set(value As Integer)
            mUsersLopAcess(idx) = value
        End Set
    End Property
End Class

Public Class TELVILIOUsersQuyens
    Private mUsersQuyen As ArrayList

    Public Sub New()
        mUsersQuyen = New ArrayList()
    End Sub

    Public Sub Add(quyen As TELVILIOUsersQuyen)
        mUsersQuyen.Add(quyen)
    End Sub

    ''' <summary>
    ''' Removes by position, as in UsersLopAcess_BLL. Indexes held by callers past this point move
    ''' down by one.
    ''' </summary>
    Public Sub Remove(idx_quyen As Integer)
        mUsersQuyen.RemoveAt(idx_quyen)
    End Sub

    ''' <summary>
    ''' Có bao nhiêu quyền
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return mUsersQuyen.Count
        End Get
    End Property

    ''' <summary>
    ''' Lấy phòng ban theo quyền
    ''' </summary>
    Default Public Property UsersQuyen(idx As Integer) As TELVILIOUsersQuyen
        Get
            Return mUsersQuyen(idx)
        End Get
        Set(value As TELVILIOUsersQuyen)
            mUsersQuyen(idx) = value
        End Set
    End Property
End Class
