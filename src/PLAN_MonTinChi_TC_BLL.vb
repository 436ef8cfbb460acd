Imports TELVILIO.Objects
Public Class PLAN_MonTinChi_TC_BLL
    Public Function SelectAllByKyDangKy(Ky_dang_ky As Integer) As List(Of PLAN_MonTinChi_TC)
        Return New PLAN_MonTinChi_TC_DAL().SelectAllByKyDangKy(Ky_dang_ky)
    End Function
    ''' <summary>
    ''' Returns the data layer's integer insert result unchanged, with no checks here.
    ''' </summary>
    Public Function Insert(obj As PLAN_MonTinChi_TC) As Integer
        Return New PLAN_MonTinChi_TC_DAL().Insert(obj)
    End Function
End Class
