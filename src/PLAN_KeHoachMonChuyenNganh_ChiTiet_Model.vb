''' <summary>
''' The periods of a per-major plan in one week (PLAN_KeHoachMonChuyenNganh_ChiTiet). isChanged marks
''' a row that Save must write.
''' </summary>
Public Class PLAN_KeHoachMonChuyenNganh_ChiTiet_Model
    Public Property ID As Integer
    Public Property PLAN_KeHoachMonChuyenNganh_ID As Integer
    Public Property ID_kh_tuan As Integer
    Public Property So_tiet_ly_thuyet As Integer
    Public Property So_tiet_thuc_hanh As Integer
    Public Property Tong_tiet As Integer
    Public Property Noi_dung As String = ""
    Public Property isChanged As Boolean

    ''' <summary>
    ''' Totals the week, shows it as theory/practice (blank when empty, e.g. "4/2") and marks the row
    ''' as changed.
    ''' </summary>
    Public Sub SetNoiDung()
        Tong_tiet = So_tiet_ly_thuyet + So_tiet_thuc_hanh
        Noi_dung = If(Tong_tiet > 0, So_tiet_ly_thuyet & "/" & So_tiet_thuc_hanh, "")
        isChanged = True
    End Sub
End Class
