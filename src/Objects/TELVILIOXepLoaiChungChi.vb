Namespace Objects
    Public Class TELVILIOXepLoaiChungChi
        Inherits TELVILIOThangDiem
        Public Property ID_xep_loai As Integer
        Public Property Xep_loai As String = ""

        Public Function IDXepLoaiChungChi(ByVal Diem As Double) As Integer
            Dim x As TELVILIOXepLoaiChungChi = Tim(Diem)
            ' Tim, inherited from TELVILIOThangDiem, does the lookup. When it finds no entry for
            ' the mark, the ID comes back as 0, and the name method below returns an empty string
            ' instead.
            Return If(x Is Nothing, 0, x.ID_xep_loai)
        End Function
        Public Function TELVILIOXepLoaiChungChi(ByVal Diem As Double) As String
            Dim x As TELVILIOXepLoaiChungChi = Tim(Diem)
            Return If(x Is Nothing, "", x.Xep_loai)
        End Function
    End Class
End Namespace
