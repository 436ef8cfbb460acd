''' <summary>
''' Per-major subject plans of a school year and their weekly rows. A Hoc_ky of 0 takes every term.
''' </summary>
Public Class PLAN_KeHoachMonChuyenNganh_DAL
    ''' <summary>
    ''' Both selects share this list, so with the same arguments the plans and their weekly rows
    ''' cover the same set of plans and can be matched by plan ID.
    ''' </summary>
    Private Function NamHocParams(Nam_hoc As String, Hoc_ky As Integer) As SqlParameter()
        Return {New SqlParameter("@Nam_hoc", Nam_hoc), New SqlParameter("@Hoc_ky", Hoc_ky)}
    End Function

    Public Function SelectKeHoach(Nam_hoc As String, Hoc_ky As Integer) As List(Of PLAN_KeHoachMonChuyenNganh_Model)
        ' The LEFT JOIN keeps a plan whose major is not in dmChuyenNganh, with Chuyen_nganh ""
        ' from ISNULL. The inner JOIN drops a plan whose subject is not in dmMonHoc. Rows sort by
        ' intake, then major name, then subject name.
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT kh.ID, kh.ID_dt, kh.ID_chuyen_nganh, ISNULL(cn.Chuyen_nganh, '') AS Chuyen_nganh, kh.Khoa_hoc, " &
            "kh.ID_mon, mh.Ten_mon, kh.So_hoc_trinh, kh.Hoc_ky, kh.Tong_tiet, kh.Ly_thuyet, kh.Thuc_hanh FROM PLAN_KeHoachMonChuyenNganh kh " &
            "JOIN dmMonHoc mh ON mh.ID_mon = kh.ID_mon LEFT JOIN dmChuyenNganh cn ON cn.ID_chuyen_nganh = kh.ID_chuyen_nganh " &
            "WHERE kh.Nam_hoc = @Nam_hoc AND (@Hoc_ky = 0 OR kh.Hoc_ky = @Hoc_ky) ORDER BY kh.Khoa_hoc, cn.Chuyen_nganh, mh.Ten_mon", NamHocParams(Nam_hoc, Hoc_ky))
        Dim list As New List(Of PLAN_KeHoachMonChuyenNganh_Model)
        For Each dr As DataRow In dt.Rows
            Dim obj As New PLAN_KeHoachMonChuyenNganh_Model With {.ID = dr("ID"), .ID_dt = dr("ID_dt"), .ID_chuyen_nganh = dr("ID_chuyen_nganh"),
                .Chuyen_nganh = dr("Chuyen_nganh"), .Khoa_hoc = dr("Khoa_hoc"), .ID_mon = dr("ID_mon"), .Ten_mon = dr("Ten_mon"), .So_hoc_trinh = dr("So_hoc_trinh"),
                .Hoc_ky = dr("Hoc_ky"), .Tong_tiet = dr("Tong_tiet"), .Ly_thuyet = dr("Ly_thuyet"), .Thuc_hanh = dr("Thuc_hanh")}
            ' Fills only Noi_dung from Ly_thuyet and Thuc_hanh, e.g. 30 and 0 give "30/0". The
            ' weekly-row list and the Con_lai counts keep their defaults here.
            obj.SetNoiDung()
            list.Add(obj)
        Next
        Return list
    End Function

    Public Function SelectKeHoach_ChiTiet(Nam_hoc As String, Hoc_ky As Integer) As List(Of PLAN_KeHoachMonChuyenNganh_ChiTiet_Model)
        ' Tong_tiet and Noi_dung are not read from the table; SetNoiDung below derives them. Each
        ' row links to its plan through PLAN_KeHoachMonChuyenNganh_ID, and rows come in ID order.
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ct.ID, ct.PLAN_KeHoachMonChuyenNganh_ID, ct.ID_kh_tuan, ct.So_tiet_ly_thuyet, ct.So_tiet_thuc_hanh " &
            "FROM PLAN_KeHoachMonChuyenNganh_ChiTiet ct JOIN PLAN_KeHoachMonChuyenNganh kh ON kh.ID = ct.PLAN_KeHoachMonChuyenNganh_ID " &
            "WHERE kh.Nam_hoc = @Nam_hoc AND (@Hoc_ky = 0 OR kh.Hoc_ky = @Hoc_ky) ORDER BY ct.ID", NamHocParams(Nam_hoc, Hoc_ky))
        Dim list As New List(Of PLAN_KeHoachMonChuyenNganh_ChiTiet_Model)
        For Each dr As DataRow In dt.Rows
            Dim obj As New PLAN_KeHoachMonChuyenNganh_ChiTiet_Model With {.ID = dr("ID"), .PLAN_KeHoachMonChuyenNganh_ID = dr("PLAN_KeHoachMonChuyenNganh_ID"),
                .ID_kh_tuan = dr("ID_kh_tuan"), .So_tiet_ly_thuyet = dr("So_tiet_ly_thuyet"), .So_tiet_thuc_hanh = dr("So_tiet_thuc_hanh")}
            obj.SetNoiDung()
            ' SetNoiDung also marks the row as changed, so the flag is reset here: a row that was
            ' just loaded has nothing to save. Example: 3 theory and 0 practice give Tong_tiet 3
            ' and Noi_dung "3/0".
            obj.isChanged = False
            list.Add(obj)
        Next
        Return list
    End Function

    Private Function ChiTietParams(obj As PLAN_KeHoachMonChuyenNganh_ChiTiet_Model) As SqlParameter()
        ' Insert and Update share this list. Insert's SQL ignores @ID and Update's ignores
        ' @PLAN_KeHoachMonChuyenNganh_ID, so Update cannot move a row to another plan.
        Return {New SqlParameter("@ID", obj.ID), New SqlParameter("@PLAN_KeHoachMonChuyenNganh_ID", obj.PLAN_KeHoachMonChuyenNganh_ID), New SqlParameter("@ID_kh_tuan", obj.ID_kh_tuan),
                New SqlParameter("@So_tiet_ly_thuyet", obj.So_tiet_ly_thuyet), New SqlParameter("@So_tiet_thuc_hanh", obj.So_tiet_thuc_hanh)}
    End Function

    ''' <summary>Writes a new weekly row; the row takes its new ID and counts as saved.</summary>
    Public Function Insert(obj As PLAN_KeHoachMonChuyenNganh_ChiTiet_Model) As Integer
        ' SCOPE_IDENTITY runs in the same batch, so it returns this insert's identity as a
        ' decimal, which CInt turns into the row's ID. ExecuteScalar also empties the query cache.
        obj.ID = CInt(TELVILIOConnect.Connect.ExecuteScalar("INSERT INTO PLAN_KeHoachMonChuyenNganh_ChiTiet(PLAN_KeHoachMonChuyenNganh_ID, ID_kh_tuan, So_tiet_ly_thuyet, So_tiet_thuc_hanh) " &
            "VALUES (@PLAN_KeHoachMonChuyenNganh_ID, @ID_kh_tuan, @So_tiet_ly_thuyet, @So_tiet_thuc_hanh); SELECT SCOPE_IDENTITY()", ChiTietParams(obj)))
        obj.isChanged = False
        Return obj.ID
    End Function

    Public Function Update(obj As PLAN_KeHoachMonChuyenNganh_ChiTiet_Model) As Boolean
        ' The flag is cleared before the statement runs, so it stays False even when the UPDATE
        ' matches no row or throws.
        obj.isChanged = False
        ' True when a row with obj.ID was found and rewritten.
        Return TELVILIOConnect.Connect.Execute("UPDATE PLAN_KeHoachMonChuyenNganh_ChiTiet SET ID_kh_tuan = @ID_kh_tuan, So_tiet_ly_thuyet = @So_tiet_ly_thuyet, " &
            "So_tiet_thuc_hanh = @So_tiet_thuc_hanh WHERE ID = @ID", ChiTietParams(obj)) > 0
    End Function
End Class
