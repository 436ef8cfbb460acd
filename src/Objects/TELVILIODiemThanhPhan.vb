Namespace Objects
    ''' <summary>A student's mark in one score component, and the list of such marks.</summary>
    Public Class TELVILIODiemThanhPhan
        Private mList As New List(Of TELVILIODiemThanhPhan)
        Public Property ID_thanh_phan As Integer
        Public Property Diem As Double
        Public Property Ty_le As Integer
        Public Property Nhom As Integer
        Public Property Ten_nhom As String = ""
        Public Property Ty_le_nhom As Integer
        Public Property Ly_do As String = ""
        Public Property Locked As Integer
        Public Property Hoc_ky_TP As Integer
        Public Property Nam_hoc_TP As String = ""
        Public Property Ky_phu As Boolean

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Sub Add(ByVal item As TELVILIODiemThanhPhan)
            mList.Add(item)
        End Sub
        Default Public ReadOnly Property TELVILIODiemThanhPhan(ByVal idx As Integer) As TELVILIODiemThanhPhan
            Get
                Return mList(idx)
            End Get
        End Property
        ''' <summary>
        ''' Position of the mark of a component in a term (Hoc_ky 0 / Nam_hoc "" match any term),
        ''' -1 when absent.
        ''' </summary>
        Public Function Tim_idx(ByVal ID_thanh_phan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean) As Integer
            Return mList.FindIndex(Function(x) x.ID_thanh_phan = ID_thanh_phan AndAlso (Hoc_ky = 0 OrElse x.Hoc_ky_TP = Hoc_ky) AndAlso (Nam_hoc = "" OrElse x.Nam_hoc_TP = Nam_hoc) AndAlso x.Ky_phu = Ky_phu)
        End Function
    End Class
End Namespace
