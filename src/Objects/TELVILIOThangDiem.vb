Namespace Objects
    ''' <summary>
    ''' A band [Tu_diem, Den_diem] of a ranking or conversion table, and the table of bands. A
    ''' score falls in the band with the highest Tu_diem that holds it, so bands may share a bound.
    ''' </summary>
    Public MustInherit Class TELVILIOThangDiem
        Protected mList As New List(Of TELVILIOThangDiem)
        Public Property Tu_diem As Double
        Public Property Den_diem As Double

        Public Sub Add(ByVal item As TELVILIOThangDiem)
            mList.Add(item)
        End Sub
        ''' <summary>The band holding Diem; Nothing when none does.</summary>
        Protected Function Tim(ByVal Diem As Double) As TELVILIOThangDiem
            Dim kq As TELVILIOThangDiem = Nothing
            For Each x As TELVILIOThangDiem In mList
                If x.Tu_diem <= Diem AndAlso Diem <= x.Den_diem AndAlso (kq Is Nothing OrElse x.Tu_diem > kq.Tu_diem) Then kq = x
            Next
            Return kq
        End Function
        ''' <summary>The band holding Diem, or the band just below it when Ha_loai (lowered one rank).</summary>
        Protected Function Tim(ByVal Diem As Double, ByVal Ha_loai As Boolean) As TELVILIOThangDiem
            Dim kq As TELVILIOThangDiem = Tim(Diem)
            If kq Is Nothing OrElse Not Ha_loai Then Return kq
            Dim duoi As TELVILIOThangDiem = Nothing
            For Each x As TELVILIOThangDiem In mList
                If x.Tu_diem < kq.Tu_diem AndAlso (duoi Is Nothing OrElse x.Tu_diem > duoi.Tu_diem) Then duoi = x
            Next
            Return If(duoi, kq)
        End Function
    End Class
End Namespace
