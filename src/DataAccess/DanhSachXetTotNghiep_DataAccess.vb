Imports TELVILIOConnect
Namespace DataAccess
    ''' <summary>Look-ups of the graduation review.</summary>
    Public Class DanhSachXetTotNghiep_DataAccess
        ' Whether the student has passed programme subject c: a sitting whose letter accumulates or that is noted
        ' exempt (M), or an exemption without a grade record.
        Private Const SQL_DAT As String = "(EXISTS (SELECT 1 FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem LEFT JOIN MARK_DiemQuyDoi q ON q.Diem_chu = t.Diem_chu " &
            "WHERE d.ID_sv = @ID_sv AND d.ID_mon = c.ID_mon AND (@ID_dv = '' OR d.ID_dv = @ID_dv) AND (@Nam_xet = '' OR t.Nam_hoc <= @Nam_xet) AND (q.Tich_luy = 1 OR t.Ghi_chu = 'M')) " &
            "OR EXISTS (SELECT 1 FROM MARK_MienHoc e WHERE e.ID_sv = @ID_sv AND e.ID_mon = c.ID_mon))"
        Private Const SQL_MON As String = "SELECT m.Ky_hieu, m.Ten_mon FROM PLAN_ChuongTrinhDaoTaoChiTiet c JOIN dmMonHoc m ON m.ID_mon = c.ID_mon WHERE c.ID_dt = @ID_dt AND c.Tu_chon = 0 AND c.Nhom_tu_chon = 0 AND "

        ''' <summary>The compulsory subjects of the programme, other than graduation subjects, the student has not passed.</summary>
        Public Function Check_MonBatBuoc_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_he As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTable(SQL_MON & "c.Mon_tot_nghiep = 0 AND NOT " & SQL_DAT & " ORDER BY c.Ky_thu, c.STT_mon, c.ID_mon",
                                       {P("@ID_sv", ID_sv), P("@ID_dv", ID_dv), P("@ID_dt", ID_dt), P("@Nam_xet", "")})
        End Function
        ''' <summary>
        ''' The compulsory graduation subjects the student has not passed by the year Nam_xet; the
        ''' thesis (Kien_thuc 7) and the courses that replace it (6) are judged by the review itself.
        ''' </summary>
        Public Function Check_MonTotNghiep_SV(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_he As Integer, ByVal ID_dt As Integer, ByVal Nam_xet As String) As DataTable
            Return Connect.SelectTable(SQL_MON & "c.Mon_tot_nghiep = 1 AND c.Kien_thuc NOT IN (6, 7) AND NOT " & SQL_DAT & " ORDER BY c.Ky_thu, c.STT_mon, c.ID_mon",
                                       {P("@ID_sv", ID_sv), P("@ID_dv", ID_dv), P("@ID_dt", ID_dt), P("@Nam_xet", Nam_xet)})
        End Function
        ''' <summary>The credits and number of the programme's subjects the student is exempted from without a grade record.</summary>
        Public Function Get_SoMon_TinChi_MienHoc(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_he As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTable("SELECT COALESCE(SUM(c.So_hoc_trinh), 0) AS So_hoc_trinh_mien_hoc, COUNT(c.ID_mon) AS So_mon_mien_hoc FROM MARK_MienHoc e " &
                "JOIN PLAN_ChuongTrinhDaoTaoChiTiet c ON c.ID_mon = e.ID_mon AND c.ID_dt = @ID_dt WHERE e.ID_sv = @ID_sv AND (@ID_dv = '' OR e.ID_dv = @ID_dv)",
                {P("@ID_sv", ID_sv), P("@ID_dv", ID_dv), P("@ID_dt", ID_dt)})
        End Function
        ''' <summary>
        ''' When the subject is replaced (Id_mon_td) and the student accumulated the replacement: its
        ''' best sitting, with the credits of all the programme subjects it replaces.
        ''' </summary>
        Public Function Check_MonThayThe_LayDiemTichLuy(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTable("SELECT TOP 1 t.TBCMH, t.Diem_chu, t.Diem_so, (SELECT SUM(g.So_hoc_trinh) FROM PLAN_ChuongTrinhDaoTaoChiTiet g WHERE g.ID_dt = c.ID_dt AND g.Id_mon_td = c.Id_mon_td) AS So_hoc_trinh " &
                "FROM PLAN_ChuongTrinhDaoTaoChiTiet c JOIN MARK_Diem d ON d.ID_mon = c.Id_mon_td JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem JOIN MARK_DiemQuyDoi q ON q.Diem_chu = t.Diem_chu " &
                "WHERE c.ID_dt = @ID_dt AND c.ID_mon = @ID_mon AND c.Id_mon_td > 0 AND d.ID_sv = @ID_sv AND (@ID_dv = '' OR d.ID_dv = @ID_dv) AND q.Tich_luy = 1 ORDER BY t.TBCMH DESC",
                {P("@ID_sv", ID_sv), P("@ID_dv", ID_dv), P("@ID_mon", ID_mon), P("@ID_dt", ID_dt)})
        End Function
        ''' <summary>The programme subjects replaced by the same subject as ID_mon.</summary>
        Public Function Check_MonThayThe_LayDanhSachMon(ByVal ID_sv As String, ByVal ID_dv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            Return Connect.SelectTable("SELECT g.ID_mon FROM PLAN_ChuongTrinhDaoTaoChiTiet c JOIN PLAN_ChuongTrinhDaoTaoChiTiet g ON g.ID_dt = c.ID_dt AND g.Id_mon_td = c.Id_mon_td " &
                "WHERE c.ID_dt = @ID_dt AND c.ID_mon = @ID_mon AND c.Id_mon_td > 0 ORDER BY g.ID_mon", {P("@ID_mon", ID_mon), P("@ID_dt", ID_dt)})
        End Function
        ''' <summary>
        ''' The subjects of an elective group with the student's best average in each (or in its
        ''' equivalent; -1 without one), best first, and the group's quota: So_mon_dang_ky subjects,
        ''' or So_tin_chi_tu_chon credits when that is 0.
        ''' </summary>
        Public Function Check_MonTuChon_TuongDuong_LayDiemTichLuy(ByVal ID_sv As String, ByVal ID_dv As String, ByVal Nhom_tu_chon As Integer, ByVal ID_dt As Integer, ByVal ID_he As Integer) As DataTable
            Return Connect.SelectTable("SELECT c.ID_mon, COALESCE((SELECT MAX(t.TBCMH) FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv AND d.ID_mon IN (c.ID_mon, c.Id_mon_td) " &
                "AND (@ID_dv = '' OR d.ID_dv = @ID_dv)), -1.0) AS TBCMH, COALESCE(n.So_mon_dang_ky, 0) AS So_mon_dang_ky, COALESCE(n.So_tin_chi_tu_chon, 0.0) AS So_tin_chi_tu_chon " &
                "FROM PLAN_ChuongTrinhDaoTaoChiTiet c LEFT JOIN PLAN_NhomTuChon n ON n.ID_dt = c.ID_dt AND n.Nhom_tu_chon = c.Nhom_tu_chon WHERE c.ID_dt = @ID_dt AND c.Nhom_tu_chon = @Nhom_tu_chon ORDER BY TBCMH DESC, c.ID_mon",
                {P("@ID_sv", ID_sv), P("@ID_dv", ID_dv), P("@Nhom_tu_chon", Nhom_tu_chon), P("@ID_dt", ID_dt)})
        End Function
    End Class
End Namespace
