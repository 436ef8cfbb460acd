' Passes an ID to the data layer and returns the list it produces unchanged.
Imports TELVILIO.Objects
Public Class PLAN_KeHoachTuan_BLL
    Public Function SelectByKeHoach(ID_kh As Integer) As List(Of PLAN_KeHoachTuan)
        Dim dal As New PLAN_KeHoachTuan_DAL
        Return dal.SelectByKeHoach(ID_kh)
    End Function
End Class
