Namespace Objects
    ''' <summary>Study year by accumulated credits: [Tu_tin_chi, Den_tin_chi] → Nam_thu.</summary>
    Public Class TELVILIOXepHangNamDaoTao
        Inherits TELVILIOThangDiem
        Public Property ID_xep_hang As Integer
        Public Property Nam_thu As Integer
        ''' <summary>
        ''' Tu_tin_chi and Den_tin_chi store into Tu_diem and Den_diem, so the base Tim searches
        ''' credit counts.
        ''' </summary>
        Public Property Tu_tin_chi As Double
            Get
                Return Tu_diem
            End Get
            Set(ByVal value As Double)
                Tu_diem = value
            End Set
        End Property
        Public Property Den_tin_chi As Double
            Get
                Return Den_diem
            End Get
            Set(ByVal value As Double)
                Den_diem = value
            End Set
        End Property

        ''' <summary>
        ''' Example: with bands [0,30] and [30,60], 30 credits fall in the band starting at 30,
        ''' because the higher Tu_diem wins. Credits outside every band give 0.
        ''' </summary>
        Public Function TELVILIOXepHangNamDaoTao(ByVal So_tin_chi As Double) As Integer
            Dim x As TELVILIOXepHangNamDaoTao = Tim(So_tin_chi)
            Return If(x Is Nothing, 0, x.Nam_thu)
        End Function
    End Class
End Namespace
