Namespace Objects
    Public Class TELVILIOXepHangHocLuc
        Inherits TELVILIOThangDiem
        Public Property ID_xep_hang As Integer
        Public Property Xep_hang As String = ""

        ''' <summary>
        ''' Tim picks the band with the highest Tu_diem that holds Diem, so a shared bound goes to
        ''' the upper band. Example: with [5,7] and [7,10], a 7 falls in [7,10]. No band gives 0
        ''' here and "" below.
        ''' </summary>
        Public Function IDXepHangHocLuc(ByVal Diem As Double) As Integer
            Dim x As TELVILIOXepHangHocLuc = Tim(Diem)
            Return If(x Is Nothing, 0, x.ID_xep_hang)
        End Function
        Public Function TELVILIOXepHangHocLuc(ByVal Diem As Double) As String
            Dim x As TELVILIOXepHangHocLuc = Tim(Diem)
            Return If(x Is Nothing, "", x.Xep_hang)
        End Function
    End Class
End Namespace
