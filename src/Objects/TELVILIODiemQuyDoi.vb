Namespace Objects
    ''' <summary>A band of the score → letter conversion table, and the table.</summary>
    Public Class TELVILIODiemQuyDoi
        Inherits TELVILIOThangDiem
        Public Property ID_xep_loai As Integer
        Public Property Xep_loai As String = ""
        Public Property Diem_chu As String = ""
        Public Property Tich_luy As Boolean
        Public Property Diem_so As Double

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Default Public ReadOnly Property TELVILIODiemQuyDoi(ByVal idx As Integer) As TELVILIODiemQuyDoi
            Get
                Return mList(idx)
            End Get
        End Property
        ''' <summary>The letter of a 10-point average; "" when no band holds it.</summary>
        Public Function QuyDoiDiemChu(ByVal TBCMH As Double) As String
            Dim x As TELVILIODiemQuyDoi = Tim(TBCMH)
            Return If(x Is Nothing, "", x.Diem_chu)
        End Function
        ''' <summary>The category of a score; 0 when it is not a number or no band holds it.</summary>
        Public Function IDXepLoaiDiemQuyDoiDiemSo(ByVal Diem As Object) As Integer
            If Not IsNumeric(Diem) Then Return 0
            Dim x As TELVILIODiemQuyDoi = Tim(CDbl(Diem))
            Return If(x Is Nothing, 0, x.ID_xep_loai)
        End Function
        ''' <summary>Whether a letter counts towards accumulated credits.</summary>
        Public Function TichLuy(ByVal Diem_chu As String) As Boolean
            For Each x As TELVILIODiemQuyDoi In mList
                If x.Diem_chu = Diem_chu.Trim Then Return x.Tich_luy
            Next
            Return False
        End Function
    End Class
End Namespace
