Namespace Objects
    ''' <summary>A score or exam component of a subject (weight, group), and the list of components of type T.</summary>
    Public MustInherit Class TELVILIOThanhPhan(Of T)
        Protected mList As New List(Of T)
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
        Public Sub Add(ByVal item As T)
            mList.Add(item)
        End Sub
    End Class
End Namespace
