Namespace Objects
    ''' <summary>
    ''' Plain data holder with no behaviour; the three text properties start as empty strings rather
    ''' than Nothing.
    ''' </summary>
    Public Class SuKienNguoiDung
        Public Property ID_phan_he As Integer
        Public Property Chuc_nang As Integer
        Public Property Su_kien As Integer
        Public Property UserName As String = ""
        ''' <summary>
        ''' Left unset, this holds the default Date value, not the current time.
        ''' </summary>
        Public Property Thoi_diem As Date
        Public Property May_tram As String = ""
        Public Property Noi_dung As String = ""
    End Class
End Namespace
