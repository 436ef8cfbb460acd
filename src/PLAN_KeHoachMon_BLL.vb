' Passes a Hoc_ky number and Nam_hoc string to the data layer and returns its list unchanged.
Imports TELVILIO.Objects
Public Class PLAN_KeHoachMon_BLL
    Public Function SelectByHocKyNamHoc(Hoc_ky As Integer, Nam_hoc As String) As List(Of PLAN_KeHoachMon_Model)
        Dim dal As New PLAN_KeHoachMon_DAL
        Return dal.SelectByHocKyNamHoc(Hoc_ky, Nam_hoc)
    End Function
End Class
