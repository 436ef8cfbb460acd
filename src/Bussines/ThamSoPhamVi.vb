' Holds one parameter set: IDs, a flag, a date range, a note and a list of CapThuTiet entries.
' Each CapThuTiet stores Thu, Tiet and Ca integers, a start and end TimeSpan and a Ty_le integer.
' Both classes only store values and run no logic.
Namespace Bussines
Public Class ThamSoPhamVi
    ''' <summary>
    ''' The integer literal converts to the string "0", so an unset ID_cb reads "0" and not an empty
    ''' string.
    ''' </summary>
    Public Property ID_cb As String = 0
    Public Property ID_phong As Integer = 0
    Public Property ID_mon As Integer = 0
    Public Property isGiai_doan As Boolean = False
    ''' <summary>
    ''' Tu_ngay and Den_ngay have no initializer and start at Date.MinValue. Nothing here checks
    ''' that Tu_ngay comes before Den_ngay.
    ''' </summary>
    Public Property Tu_ngay As Date
    Public Property Den_ngay As Date
    ''' <summary>
    ''' Starts as Nothing, so callers must assign a new list before adding entries.
    ''' </summary>
    Public Property liPham_vi As List(Of CapThuTiet)
    Public Property Ghi_chu As String = ""

End Class

Public Class CapThuTiet
    Private mThu As Integer = 0
    Private mTiet As Integer = 0
    Private mCa As Integer = 0
    ''' <summary>
    ''' Both times start at TimeSpan.Zero, and the setters accept any pair, even an end before the
    ''' start.
    ''' </summary>
    Private mTimeStart As TimeSpan
    Private mTimeEnd As TimeSpan
    Private mTy_le As Integer = 0

    Public Property Ty_le() As Integer
        Get
            Return mTy_le
        End Get
        Set(ByVal value As Integer)
            mTy_le = value
        End Set
    End Property

    Public Property TimeEnd() As TimeSpan
        Get
            Return mTimeEnd
        End Get
        Set(ByVal value As TimeSpan)
            mTimeEnd = value
        End Set
    End Property

    Public Property TimeStart() As TimeSpan
        Get
            Return mTimeStart
        End Get
        Set(ByVal value As TimeSpan)
            mTimeStart = value
        End Set
    End Property

    Public Property Ca() As Integer
        Get
            Return mCa
        End Get
        Set(ByVal value As Integer)
            mCa = value
        End Set
    End Property

    Public Property Thu() As Integer
        Get
            Return mThu
        End Get
        Set(ByVal value As Integer)
            mThu = value
        End Set
    End Property

    Public Property Tiet() As Integer
        Get
            Return mTiet
        End Get
        Set(ByVal value As Integer)
            mTiet = value
        End Set
    End Property


End Class
End Namespace
