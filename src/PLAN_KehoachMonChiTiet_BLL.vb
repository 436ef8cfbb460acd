Imports TELVILIO.Objects
''' <summary>
''' Thin pass-through to the data layer. Each call builds a fresh PLAN_KehoachMonChiTiet_DAL, so no
''' state carries between calls.
''' </summary>
Public Class PLAN_KehoachMonChiTiet_BLL
    Public Function SelectByHocKyNamHoc(Hoc_ky As Integer, Nam_hoc As String) As List(Of PLAN_KehoachMonChiTiet)
        Return New PLAN_KehoachMonChiTiet_DAL().SelectByHocKyNamHoc(Hoc_ky, Nam_hoc)
    End Function
    Public Function Insert(obj As PLAN_KehoachMonChiTiet) As Boolean
        Return New PLAN_KehoachMonChiTiet_DAL().Insert(obj)
    End Function
    Public Function Update(obj As PLAN_KehoachMonChiTiet) As Boolean
        Return New PLAN_KehoachMonChiTiet_DAL().Update(obj)
    End Function
End Class
