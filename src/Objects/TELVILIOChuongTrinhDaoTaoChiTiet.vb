Namespace Objects
    ''' <summary>A subject of a training programme, and the list of such subjects.</summary>
    Public Class TELVILIOChuongTrinhDaoTaoChiTiet
        Inherits TELVILIOMonHoc
        ''' <summary>
        ''' Each instance owns a separate list, so one instance can serve as the collection while
        ''' the items it holds serve as rows. The list's own items normally have empty lists.
        ''' </summary>
        Private mList As New List(Of TELVILIOChuongTrinhDaoTaoChiTiet)
        Public Property ID_dt As Integer
        Public Property STT_mon As Integer
        Public Property Ten_tieng_anh As String = ""
        ''' <summary>
        ''' Starts at 1 rather than 0, so a row whose coefficient was never set still weighs one.
        ''' </summary>
        Public Property He_so_diem As Double = 1
        Public Property So_hoc_trinh As Double
        Public Property Kien_thuc As Integer
        Public Property Mon_chuan_dau_ra As Boolean
        Public Property Mon_tot_nghiep As Boolean
        Public Property Ky_thu As Integer
        Public Property Nhom_tu_chon As Integer
        Public Property Khong_tinh_TBCHT As Boolean
        Public Property Tu_chon As Boolean
        Public Property Id_mon_td As Integer
        Public Property So_mon_td As Integer

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        ''' <summary>
        ''' Items are appended in call order, and that is the order idx reaches them in; no
        ''' duplicate check is made.
        ''' </summary>
        Public Sub Add(ByVal item As TELVILIOChuongTrinhDaoTaoChiTiet)
            mList.Add(item)
        End Sub
        Default Public ReadOnly Property Item(ByVal idx As Integer) As TELVILIOChuongTrinhDaoTaoChiTiet
            Get
                ' List indexing throws ArgumentOutOfRangeException when idx is negative or not
                ' below Count.
                Return mList(idx)
            End Get
        End Property
        ''' <summary>
        ''' Same lookup as the default Item property, reachable by name.
        ''' </summary>
        Public ReadOnly Property TELVILIOChuongTrinhDaoTaoChiTiet(ByVal idx As Integer) As TELVILIOChuongTrinhDaoTaoChiTiet
            Get
                Return mList(idx)
            End Get
        End Property
    End Class
End Namespace
