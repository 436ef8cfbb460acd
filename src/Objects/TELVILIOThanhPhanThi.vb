Namespace Objects
    ''' <summary>An exam component of a subject, and the list of exam components.</summary>
    Public Class TELVILIOThanhPhanThi
        Inherits TELVILIOThanhPhan(Of TELVILIOThanhPhanThi)
        Public Property ID_thanh_phan_thi As Integer

        ''' <summary>
        ''' Reads the inherited mList, which TELVILIOThanhPhan.Add fills in call order; an
        ''' out-of-range idx throws.
        ''' </summary>
        Default Public ReadOnly Property TELVILIOThanhPhanThi(ByVal idx As Integer) As TELVILIOThanhPhanThi
            Get
                Return mList(idx)
            End Get
        End Property
        Public Function Tim_idx(ByVal ID_thanh_phan_thi As Integer) As Integer
            ' Returns the first component with this ID, or -1 when none has it; later entries with
            ' the same ID are not reached.
            Return mList.FindIndex(Function(x) x.ID_thanh_phan_thi = ID_thanh_phan_thi)
        End Function
    End Class
End Namespace
