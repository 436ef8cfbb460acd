Namespace Objects
    ''' <summary>An exam component of a subject, and the list of exam components.</summary>
    Public Class TELVILIOThanhPhanThi
        Private mList As New List(Of TELVILIOThanhPhanThi)
        Public Property ID_thanh_phan_thi As Integer
        Public Property STT As Integer
        Public Property Ky_hieu As String = ""
        Public Property Ten_thanh_phan As String = ""
        Public Property Ty_le As Integer
        Public Property Checked As Boolean
        Public Property Chuyen_can As Boolean
        Public Property Nhom As Integer
        Public Property Ten_nhom As String = ""
        Public Property Ty_le_nhom As Integer

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Sub Add(ByVal item As TELVILIOThanhPhanThi)
            mList.Add(item)
        End Sub
        Default Public Property TELVILIOThanhPhanThi(ByVal idx As Integer) As TELVILIOThanhPhanThi
            Get
                Return mList(idx)
            End Get
            Set(ByVal value As TELVILIOThanhPhanThi)
                mList(idx) = value
            End Set
        End Property
        Public Function Tim_idx(ByVal ID_thanh_phan_thi As Integer) As Integer
            Return mList.FindIndex(Function(x) x.ID_thanh_phan_thi = ID_thanh_phan_thi)
        End Function
    End Class
End Namespace
