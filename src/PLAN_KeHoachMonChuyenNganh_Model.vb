''' <summary>
''' A subject's plan for a major and intake in a school year (PLAN_KeHoachMonChuyenNganh), with its
''' weekly rows and the periods still to place.
''' </summary>
Public Class PLAN_KeHoachMonChuyenNganh_Model
    Public Property ID As Integer
    Public Property ID_dt As Integer
    Public Property ID_chuyen_nganh As Integer
    Public Property Chuyen_nganh As String = ""
    Public Property Khoa_hoc As Integer
    Public Property ID_mon As Integer
    Public Property Ten_mon As String = ""
    Public Property So_hoc_trinh As Integer
    Public Property Hoc_ky As Integer
    Public Property Tong_tiet As Integer
    Public Property Ly_thuyet As Integer
    Public Property Thuc_hanh As Integer
    Public Property Con_lai As Integer
    Public Property Ly_thuyet_con_lai As Integer
    Public Property Thuc_hanh_con_lai As Integer
    Public Property Noi_dung As String = ""
    Public Property PLAN_KeHoachMonChuyenNganh_ChiTiet_Models As New List(Of PLAN_KeHoachMonChuyenNganh_ChiTiet_Model)

    ''' <summary>Shows the plan's periods as theory/practice, e.g. "30/15".</summary>
    Public Sub SetNoiDung()
        Noi_dung = Ly_thuyet & "/" & Thuc_hanh
    End Sub
End Class
