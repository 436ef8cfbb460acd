Namespace Objects
    Public Class TELVILIOXepLoaiHocTap
        Inherits TELVILIOThangDiem
        Public Property ID_xep_loai As Integer
        Public Property Xep_loai As String = ""

        Public Function IDXepLoaiHocTap(ByVal Diem As Double) As Integer
            Dim x As TELVILIOXepLoaiHocTap = Tim(Diem)
            ' Uses the same lookup through the inherited Tim as the name method below. A mark with
            ' no matching entry yields ID 0 here and an empty string there.
            Return If(x Is Nothing, 0, x.ID_xep_loai)
        End Function
        Public Function TELVILIOXepLoaiHocTap(ByVal Diem As Double) As String
            Dim x As TELVILIOXepLoaiHocTap = Tim(Diem)
            Return If(x Is Nothing, "", x.Xep_loai)
        End Function
    End Class
End Namespace
