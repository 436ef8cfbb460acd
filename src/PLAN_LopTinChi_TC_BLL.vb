' Wraps data-layer queries and an insert, creating a new data-layer object per call so no state is
' shared; four methods return results unchanged, while SelectByLopHanhChinh edits the returned
' table in place before passing it on.
Imports TELVILIO.Objects
Public Class PLAN_LopTinChi_TC_BLL
    Public Function SelectByLopHanhChinh(ID_lop As Integer, Ky_dang_ky As Integer) As DataTable
        Dim dal As New PLAN_LopTinChi_TC_DAL
        Dim tb As DataTable = dal.SelectByLopHanhChinh(ID_lop, Ky_dang_ky)
        ' An empty table skips the loop and is returned as is.
        For i = 0 To tb.Rows.Count - 1
            Dim Id_lt As Integer = tb.Rows(i)("ID_lop_tc")
            ' A row is changed when its ID_lop_tc appears as any row's ID_lop_lt; e.g. if row A
            ' has ID_lop_tc 7 and row B has ID_lop_lt 7, row A gets Thuc_hanh 0 and "0/0".
            If tb.Select("ID_lop_lt='" & Id_lt & "'").Length > 0 Then
                tb.Rows(i)("Thuc_hanh") = 0
                tb.Rows(i)("Thuc_hanh_text") = "0/0"
            End If
        Next
        Return tb
    End Function
    Public Function SelectKeHoachThiByLopHanhChinh(ID_lop As Integer, Ky_dang_ky As Integer) As DataTable
        Dim dal As New PLAN_LopTinChi_TC_DAL
        Return dal.SelectKeHoachThiByLopHanhChinh(ID_lop, Ky_dang_ky)
    End Function
    Public Function SelectAllByKyDangKy(Ky_dang_ky As Integer) As List(Of PLAN_LopTinChi_TC)
        Dim dal As New PLAN_LopTinChi_TC_DAL
        Return dal.SelectAllByKyDangKy(Ky_dang_ky)
    End Function
    Public Function Insert(obj As PLAN_LopTinChi_TC) As Integer
        Dim dal As New PLAN_LopTinChi_TC_DAL
        Return dal.Insert(obj)
    End Function
    Public Function SelectKeHoachThi(_ID_kh As Integer) As List(Of LopTinChi_KeHoachThi)
        Dim dal As New PLAN_LopTinChi_TC_DAL
        Return dal.SelectKeHoachThi(_ID_kh)
    End Function
End Class
