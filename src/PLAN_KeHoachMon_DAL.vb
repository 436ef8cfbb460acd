''' <summary>Subject plans in PLAN_KeHoachMon.</summary>
Public Class PLAN_KeHoachMon_DAL
    ''' <summary>
    ''' Both the term and the year must match exactly; a term of 0 does not mean all terms here.
    ''' Rows come in ID_kh_mon order, and each column is assigned to the model by implicit
    ''' conversion.
    ''' </summary>
    Public Function SelectByHocKyNamHoc(Hoc_ky As Integer, Nam_hoc As String) As List(Of Objects.PLAN_KeHoachMon_Model)
        Dim Params(1) As SqlParameter
        Params(0) = New SqlParameter("@Hoc_ky", Hoc_ky)
        Params(1) = New SqlParameter("@Nam_hoc", Nam_hoc)
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ID_kh_mon, ID_lop, ID_mon, Hoc_ky, Nam_hoc, Ly_thuyet, Thuc_hanh FROM PLAN_KeHoachMon WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc ORDER BY ID_kh_mon", Params)
        Dim list As New List(Of Objects.PLAN_KeHoachMon_Model)
        For Each dr As DataRow In dt.Rows
            list.Add(New Objects.PLAN_KeHoachMon_Model With {.ID_kh_mon = dr("ID_kh_mon"), .ID_lop = dr("ID_lop"), .ID_mon = dr("ID_mon"), .Hoc_ky = dr("Hoc_ky"),
                     .Nam_hoc = dr("Nam_hoc"), .Ly_thuyet = dr("Ly_thuyet"), .Thuc_hanh = dr("Thuc_hanh")})
        Next
        Return list
    End Function
End Class
