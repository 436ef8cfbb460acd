Namespace Objects
    ''' <summary>Graduation ranks; Ha_loai lowers the rank by one band.</summary>
    Public Class TELVILIOXepHangTotNghiep
        Inherits TELVILIOThangDiem
        Public Property ID_xep_hang As Integer
        Public Property Xep_hang As String = ""

        ''' <summary>
        ''' Tim first finds the band holding Diem. With Ha_loai set, it then moves to the band with
        ''' the next lower Tu_diem. Example: with [7,8] and [8,10], 8.5 moves from the 8 band to the
        ''' 7 band. The lowest band stays where it is, and a score outside every band gives 0 here
        ''' and "" below.
        ''' </summary>
        Public Function ID_XepHangTotNghiep(ByVal Diem As Double, ByVal Ha_loai As Boolean) As Integer
            Dim x As TELVILIOXepHangTotNghiep = Tim(Diem, Ha_loai)
            Return If(x Is Nothing, 0, x.ID_xep_hang)
        End Function
        Public Function TELVILIOXepHangTotNghiep(ByVal Diem As Double, ByVal Ha_loai As Boolean) As String
            Dim x As TELVILIOXepHangTotNghiep = Tim(Diem, Ha_loai)
            Return If(x Is Nothing, "", x.Xep_hang)
        End Function
        ''' <summary>The rank in English.</summary>
        Public Function XepHangTotNghiep_En(ByVal Diem As Double, ByVal Ha_loai As Boolean) As String
            ' Trims the name and lower-cases it with the current culture before matching. A name
            ' not in this list, or no band at all, gives "".
            Select Case TELVILIOXepHangTotNghiep(Diem, Ha_loai).Trim.ToLower
                Case "xuất sắc" : Return "Excellent"
                Case "giỏi" : Return "Very good"
                Case "khá" : Return "Good"
                Case "trung bình khá" : Return "Fairly good"
                Case "trung bình" : Return "Average"
                Case "yếu" : Return "Weak"
                Case "kém" : Return "Poor"
                Case Else : Return ""
            End Select
        End Function
    End Class
End Namespace
