Imports System.Data.SqlClient
Imports TELVILIOConnect
Namespace DataAccess
    ''' <summary>Training programmes and their subjects (PLAN_ChuongTrinhDaoTaoChiTiet).</summary>
    Public Class ChuongTrinhDaoTao_DataAccess
        Private Const SQL_MON As String = "SELECT c.ID_mon, c.ID_dt, c.STT_mon, m.Ky_hieu, m.Ten_mon, m.Ten_tieng_anh, c.He_so_diem, c.So_hoc_trinh, c.Kien_thuc, c.Mon_chuan_dau_ra, c.Mon_tot_nghiep, " &
            "c.Ky_thu, c.Nhom_tu_chon, c.Khong_tinh_TBCHT, c.Tu_chon, c.Id_mon_td, c.So_mon_td FROM PLAN_ChuongTrinhDaoTaoChiTiet c JOIN dmMonHoc m ON m.ID_mon = c.ID_mon WHERE (@ID_bm_chinh = 0 OR m.ID_bm = @ID_bm_chinh)"

        ''' <summary>
        ''' The subjects of the programmes dsID_dt (all when empty) that have grade records of the
        ''' given classes, student, unit and term (each filter when given).
        ''' </summary>
        Private Function MonHocTrongDiem(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_sv As String, ByVal dsID_dt As String) As DataTable
            ' @ID_bm_chinh is bound before anything else because SQL_MON always refers to it, even
            ' when no other filter is given.
            Dim Params As New List(Of SqlParameter) From {P("@ID_bm_chinh", ID_bm_chinh)}
            Dim sql As String = SQL_MON
            ' DanhSach receives the list and the parameter collection. Its returned text goes
            ' inside IN ( ), and an empty return leaves the programmes unfiltered.
            Dim ds As String = DanhSach("dt", dsID_dt, Params)
            If ds <> "" Then sql &= " AND c.ID_dt IN (" & ds & ")"
            ' The EXISTS subquery is left open here. Each filter below appends to it, and the
            ' closing parenthesis is added only in the final SelectTable call. A subject is
            ' therefore kept when at least one grade record exists that matches every filter
            ' given.
            sql &= " AND EXISTS (SELECT 1 FROM MARK_Diem d JOIN STU_HoSoSinhVien s ON s.ID_sv = d.ID_sv WHERE d.ID_mon = c.ID_mon AND d.ID_dt = c.ID_dt"
            If ID_dv <> "" Then sql &= " AND d.ID_dv = @ID_dv" : Params.Add(P("@ID_dv", ID_dv))
            ds = DanhSach("lop", dsID_lop, Params)
            If ds <> "" Then sql &= " AND s.ID_lop IN (" & ds & ")"
            ' Both an empty string and "0" mean no student filter, so a zero ID sent as text still
            ' returns all students.
            If ID_sv <> "" AndAlso ID_sv <> "0" Then sql &= " AND d.ID_sv = @ID_sv" : Params.Add(P("@ID_sv", ID_sv))
            ' Term and year filter independently. Hoc_ky 0 or less, or an empty Nam_hoc, drops
            ' only its own clause, so a whole year can be asked for without a term.
            If Hoc_ky > 0 Then sql &= " AND d.Hoc_ky = @Hoc_ky" : Params.Add(P("@Hoc_ky", Hoc_ky))
            If Nam_hoc <> "" Then sql &= " AND d.Nam_hoc = @Nam_hoc" : Params.Add(P("@Nam_hoc", Nam_hoc))
            ' Closes the EXISTS and orders by programme, planned term, position in the plan and
            ' subject.
            Return Connect.SelectTable(sql & ") ORDER BY c.ID_dt, c.Ky_thu, c.STT_mon, c.ID_mon", Params.ToArray)
        End Function
        Public Function HienThi_TELVILIOMonHocTrongDiem(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
            ' An ID_dt of 0 or less is passed as an empty list, so no programme filter is asked
            ' for. A value of 12 is passed as "12".
            Return MonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, ID_sv, If(ID_dt > 0, ID_dt.ToString, ""))
        End Function
        Public Function HienThi_TELVILIOMonHocTrongDiem_ID_Dts(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_sv As String, ByVal ID_dt As String) As DataTable
            ' Same query, with the programmes already given as a list. The list is passed through
            ' unchanged.
            Return MonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, ID_sv, ID_dt)
        End Function
        Public Function HienThi_TELVILIOMonHocTrongDiem_NganhHoc2(ByVal ID_dv As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_dt As Integer) As DataTable
            ' Has no class or student filter. ID_dt is always converted to text, even when it is
            ' 0, unlike HienThi_TELVILIOMonHocTrongDiem, which maps 0 or less to an empty list.
            Return MonHocTrongDiem(ID_dv, "", ID_bm_chinh, Hoc_ky, Nam_hoc, "", ID_dt.ToString)
        End Function
        ''' <summary>The subjects of a programme planned for the terms Ky_thu (a comma list; all when empty).</summary>
        Public Function HienThi_TELVILIOMonHocTrongDiem_TheoTienDo(ByVal ID_bm_chinh As Integer, ByVal Ky_thu As String, ByVal ID_dt As Integer) As DataTable
            ' Programme and department are both bound and compared exactly here. No grade records
            ' are involved, so this returns the plan itself.
            Dim Params As New List(Of SqlParameter) From {P("@ID_bm_chinh", ID_bm_chinh), P("@ID_dt", ID_dt)}
            ' The term list gets its own DanhSach prefix. An empty return keeps every planned
            ' term.
            Dim ds As String = DanhSach("ky", Ky_thu, Params)
            Return Connect.SelectTable(SQL_MON & " AND c.ID_dt = @ID_dt" & If(ds = "", "", " AND c.Ky_thu IN (" & ds & ")") & " ORDER BY c.Ky_thu, c.STT_mon, c.ID_mon", Params.ToArray)
        End Function
        Public Function HienThi_TELVILIOMonHocTrongCTDT(ByVal dsID_dt As String, ByVal ID_bm_chinh As Integer) As DataTable
            ' Only the department is fixed. An empty programme list from DanhSach lists the
            ' subjects of all programmes.
            Dim Params As New List(Of SqlParameter) From {P("@ID_bm_chinh", ID_bm_chinh)}
            Dim ds As String = DanhSach("dt", dsID_dt, Params)
            Return Connect.SelectTable(SQL_MON & If(ds = "", "", " AND c.ID_dt IN (" & ds & ")") & " ORDER BY c.ID_dt, c.Ky_thu, c.STT_mon, c.ID_mon", Params.ToArray)
        End Function
        ''' <summary>
        ''' A programme with its total credits (So_hoc_trinh); the credits and number of its
        ''' compulsory subjects counted in TBCHT (a course replacing the thesis, Kien_thuc 6, is an
        ''' alternative, not a requirement); and the elective credits its groups ask for.
        ''' </summary>
        Public Function HienThi_TELVILIOChuongTrinhDaoTao(ByVal ID_dt As Integer) As DataTable
            ' One test for a compulsory subject counted in TBCHT, reused in two CASE sums so the
            ' credit total and the subject count always agree. Example: subjects of 3, 2 and 4
            ' credits, where only the 4-credit one is elective, give So_hoc_trinh 9,
            ' So_tin_chi_bat_buoc 5 and So_mon_bat_buoc 2.
            Const BAT_BUOC As String = "c.Tu_chon = 0 AND c.Nhom_tu_chon = 0 AND c.Khong_tinh_TBCHT = 0 AND c.Kien_thuc <> 6"
            ' Elective credits come from a correlated subquery over PLAN_NhomTuChon, not from the
            ' detail rows, and COALESCE reports 0 for a programme without groups. A programme with
            ' no detail rows yields no row at all, because of the GROUP BY.
            Return Connect.SelectTable("SELECT c.ID_dt, SUM(c.So_hoc_trinh) AS So_hoc_trinh, SUM(CASE WHEN " & BAT_BUOC & " THEN c.So_hoc_trinh ELSE 0 END) AS So_tin_chi_bat_buoc, " &
                "SUM(CASE WHEN " & BAT_BUOC & " THEN 1 ELSE 0 END) AS So_mon_bat_buoc, COALESCE((SELECT SUM(n.So_tin_chi_tu_chon) FROM PLAN_NhomTuChon n WHERE n.ID_dt = c.ID_dt), 0) AS So_tin_chi_tu_chon " &
                "FROM PLAN_ChuongTrinhDaoTaoChiTiet c WHERE c.ID_dt = @ID_dt GROUP BY c.ID_dt", {P("@ID_dt", ID_dt)})
        End Function
    End Class
End Namespace
