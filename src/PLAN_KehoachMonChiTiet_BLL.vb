' Three pass-through methods each create a new data-layer object per call and return its result
' unchanged, with no checks and no state kept between calls.
Imports TELVILIO.Objects
Public Class PLAN_KehoachMonChiTiet_BLL
    Public Function SelectByHocKyNamHoc(Hoc_ky As Integer, Nam_hoc As String) As List(Of PLAN_KehoachMonChiTiet)
        Dim dal As New PLAN_KehoachMonChiTiet_DAL
        Return dal.SelectByHocKyNamHoc(Hoc_ky, Nam_hoc)
    End Function
    ''' <summary>
    ''' The Boolean success flag is whatever the data layer's Insert reports.
    ''' </summary>
    Public Function Insert(obj As PLAN_KehoachMonChiTiet) As Boolean
        Dim dal As New PLAN_KehoachMonChiTiet_DAL
        Return dal.Insert(obj)
    End Function
    Public Function Update(obj As PLAN_KehoachMonChiTiet) As Boolean
        Dim dal As New PLAN_KehoachMonChiTiet_DAL
        Return dal.Update(obj)
    End Function
End Class
