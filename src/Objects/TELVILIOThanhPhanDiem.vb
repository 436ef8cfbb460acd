Namespace Objects
    ''' <summary>A score component of a subject (weight, group), and the list of components.</summary>
    Public Class TELVILIOThanhPhanDiem
        Private mList As New List(Of TELVILIOThanhPhanDiem)
        Public Property ID_thanh_phan As Integer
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
        Public Sub Add(ByVal item As TELVILIOThanhPhanDiem)
            mList.Add(item)
        End Sub
        Default Public Property TELVILIOThanhPhanDiem(ByVal idx As Integer) As TELVILIOThanhPhanDiem
            Get
                Return mList(idx)
            End Get
            Set(ByVal value As TELVILIOThanhPhanDiem)
                mList(idx) = value
            End Set
        End Property
        ''' <summary>Position of a component in the list, -1 when absent.</summary>
        Public Function Tim_idx(ByVal ID_thanh_phan As Integer) As Integer
            Return mList.FindIndex(Function(x) x.ID_thanh_phan = ID_thanh_phan)
        End Function
    End Class
End Namespace
