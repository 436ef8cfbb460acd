Namespace Objects
    ''' <summary>One week of a year's week plan (PLAN_KeHoachTuan).</summary>
    Public Class PLAN_KeHoachTuan
        Public Property ID_kh_tuan As Integer
        ''' <summary>
        ''' ID_kh names the plan this week belongs to.
        ''' </summary>
        Public Property ID_kh As Integer
        Public Property Hoc_ky As Integer
        Public Property Tuan_thu As Integer
        Public Property Nam As Integer
        ''' <summary>
        ''' Until they are set, Tu_ngay and Den_ngay keep the Date default, MinValue.
        ''' </summary>
        Public Property Tu_ngay As Date
        Public Property Den_ngay As Date
    End Class
End Namespace
