Namespace Objects
    ''' <summary>A score component of a subject, and the list of components.</summary>
    Public Class TELVILIOThanhPhanDiem
        Inherits TELVILIOThanhPhan(Of TELVILIOThanhPhanDiem)
        Public Property ID_thanh_phan As Integer

        Default Public ReadOnly Property TELVILIOThanhPhanDiem(ByVal idx As Integer) As TELVILIOThanhPhanDiem
            Get
                Return mList(idx)
            End Get
        End Property
        ''' <summary>Position of a component in the list, -1 when absent.</summary>
        Public Function Tim_idx(ByVal ID_thanh_phan As Integer) As Integer
            Return mList.FindIndex(Function(x) x.ID_thanh_phan = ID_thanh_phan)
        End Function
    End Class
End Namespace
