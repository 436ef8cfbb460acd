' Forwards a Ky_dang_ky query and an insert to a new data-layer object per call, returning the
' data layer's list or Integer unchanged.
Imports TELVILIO.Objects
Public Class PLAN_MonTinChi_TC_BLL
    Public Function SelectAllByKyDangKy(Ky_dang_ky As Integer) As List(Of PLAN_MonTinChi_TC)
        Dim dal As New PLAN_MonTinChi_TC_DAL
        Return dal.SelectAllByKyDangKy(Ky_dang_ky)
    End Function
    Public Function Insert(obj As PLAN_MonTinChi_TC) As Integer
        Dim dal As New PLAN_MonTinChi_TC_DAL
        Return dal.Insert(obj)
    End Function
End Class
