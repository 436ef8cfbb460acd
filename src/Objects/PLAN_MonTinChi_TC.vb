Namespace Objects
    ''' <summary>A credit subject offered in a registration term (PLAN_MonTinChi_TC).</summary>
    Public Class PLAN_MonTinChi_TC
        Public Property ID_mon_tc As Integer
        ''' <summary>
        ''' The credit-class and session queries filter on this value through mtc.Ky_dang_ky.
        ''' </summary>
        Public Property Ky_dang_ky As Integer
        Public Property Ky_hieu_lop_tc As String = ""
        ''' <summary>
        ''' Joins to dmMonHoc for the subject's name and code.
        ''' </summary>
        Public Property ID_mon As Integer
        ''' <summary>
        ''' Stored as Double, so fractional credit counts fit.
        ''' </summary>
        Public Property So_tin_chi As Double
        Public Property He_so As Double
        Public Property So_tien As Double
        Public Property Ly_thuyet As Integer
        Public Property Thuc_hanh As Integer
        Public Property Bai_tap As Integer
        Public Property Bai_tap_lon As Integer
        Public Property Locked As Boolean
        Public Property Elearning As Boolean
        Public Property Ngay_dang_ky As Date
        Public Property Ghi_chu As String = ""
        ''' <summary>
        ''' Both the credit-class and session selects return this column from the credit subject.
        ''' </summary>
        Public Property ID_co_so_dao_tao As Integer
    End Class
End Namespace
