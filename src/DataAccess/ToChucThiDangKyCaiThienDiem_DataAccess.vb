Imports TELVILIOConnect
Namespace DataAccess
    ''' <summary>Registrations for grade-improvement exams, postponed exams and a student's exam timetable.</summary>
    Public Class ToChucThiDangKyCaiThienDiem_DataAccess
        ' The improvement registrations of an exam round's term for a subject (0 = all subjects).
        Private Const SQL_DANG_KY As String = "SELECT r.ID_sv, s.Ma_sv, s.Ho_ten, s.Ngay_sinh, COALESCE(l.Ten_lop, '') AS Ten_lop, r.ID_mon, m.Ky_hieu, m.Ten_mon, r.Hoc_ky, r.Nam_hoc, r.Duyet " &
            "FROM MARK_DotThi o JOIN MARK_DangKyCaiThienDiem r ON r.Hoc_ky = o.Hoc_ky AND r.Nam_hoc = o.Nam_hoc JOIN STU_HoSoSinhVien s ON s.ID_sv = r.ID_sv JOIN dmMonHoc m ON m.ID_mon = r.ID_mon " &
            "LEFT JOIN STU_Lop l ON l.ID_lop = s.ID_lop WHERE o.ID_dot_thi = @ID_dot_thi AND (@ID_mon = 0 OR r.ID_mon = @ID_mon)"
        ' The postponed sittings of a term, sitting and round, of the students of a system (ID_he, 0 = all).
        Private Const SQL_HOAN_THI As String = "FROM MARK_HoanThi h JOIN STU_HoSoSinhVien s ON s.ID_sv = h.ID_sv JOIN dmMonHoc m ON m.ID_mon = h.ID_mon LEFT JOIN STU_Lop l ON l.ID_lop = s.ID_lop " &
            "WHERE h.Hoc_ky = @Hoc_ky AND h.Nam_hoc = @Nam_hoc AND h.Lan_thi = @Lan_thi AND h.Dot_thi = @Dot_thi"

        ''' <summary>The candidates of an improvement exam round: the approved registrations.</summary>
        Public Function HienThi_TELVILIODanhSachThiTheoDotThi(ByVal ID_dot_thi As Integer, ByVal ID_mon As Integer) As DataTable
            Return Connect.SelectTable(SQL_DANG_KY & " AND r.Duyet = 1 ORDER BY m.Ky_hieu, s.Ma_sv", {P("@ID_dot_thi", ID_dot_thi), P("@ID_mon", ID_mon)})
        End Function
        ''' <summary>Every improvement registration of the round, approved or not.</summary>
        Public Function HienThi_TELVILIODanhSachDangKyCaiThienTheoDotThi(ByVal ID_dot_thi As Integer, ByVal ID_mon As Integer) As DataTable
            Return Connect.SelectTable(SQL_DANG_KY & " ORDER BY m.Ky_hieu, s.Ma_sv", {P("@ID_dot_thi", ID_dot_thi), P("@ID_mon", ID_mon)})
        End Function
        ''' <summary>Registers a student for an improvement exam; a second registration of the same key adds nothing (0).</summary>
        Public Function ThemMoi_TELVILIOToChucThiDangKyCaiThienDiem(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal Duyet As Integer) As Integer
            Return Connect.Execute("INSERT INTO MARK_DangKyCaiThienDiem (ID_sv, Hoc_ky, Nam_hoc, ID_mon, Duyet) SELECT @ID_sv, @Hoc_ky, @Nam_hoc, @ID_mon, @Duyet " &
                "WHERE NOT EXISTS (SELECT 1 FROM MARK_DangKyCaiThienDiem WHERE ID_sv = @ID_sv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND ID_mon = @ID_mon)",
                {P("@ID_sv", ID_sv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_mon", ID_mon), P("@Duyet", Duyet <> 0)})
        End Function
        Public Function CapNhatDuyet_TELVILIOToChucThiDangKyCaiThienDiem(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal Duyet As Boolean) As Integer
            Return Connect.Execute("UPDATE MARK_DangKyCaiThienDiem SET Duyet = @Duyet WHERE ID_sv = @ID_sv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND ID_mon = @ID_mon",
                {P("@ID_sv", ID_sv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_mon", ID_mon), P("@Duyet", Duyet)})
        End Function
        Public Function Xoa_TELVILIOToChucThiDangKyCaiThienDiem(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer) As Integer
            Return Connect.Execute("DELETE FROM MARK_DangKyCaiThienDiem WHERE ID_sv = @ID_sv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND ID_mon = @ID_mon",
                {P("@ID_sv", ID_sv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_mon", ID_mon)})
        End Function
        ''' <summary>Per subject, the number of students whose sitting is postponed to the round.</summary>
        Public Function ToChucThi_HoanThi_HienThi_Dal(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Dot_thi As Integer) As DataTable
            Return Connect.SelectTable("SELECT m.ID_mon, m.Ky_hieu, m.Ten_mon, COUNT(DISTINCT h.ID_sv) AS So_sv " & SQL_HOAN_THI & " AND (@ID_he = 0 OR l.ID_he = @ID_he) GROUP BY m.ID_mon, m.Ky_hieu, m.Ten_mon ORDER BY m.Ky_hieu",
                {P("@ID_he", ID_he), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@Lan_thi", Lan_thi), P("@Dot_thi", Dot_thi)})
        End Function
        ''' <summary>The students whose sitting of a subject is postponed to the round.</summary>
        Public Function ToChucThi_HoanThi_HienThi_ChiTiet_Dal(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Dot_thi As Integer) As DataTable
            Return Connect.SelectTable("SELECT s.ID_sv, s.Ma_sv, s.Ho_ten, s.Ngay_sinh, COALESCE(l.Ten_lop, '') AS Ten_lop, h.ID_mon " & SQL_HOAN_THI & " AND h.ID_mon = @ID_mon ORDER BY s.Ma_sv",
                {P("@ID_mon", ID_mon), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@Lan_thi", Lan_thi), P("@Dot_thi", Dot_thi)})
        End Function
        ''' <summary>A student's exam timetable in a term: the exams of the credit classes the student is registered in.</summary>
        Public Function ToChucThi_HienThiLichThi_SinhVien_Dal(ByVal Ma_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTable("SELECT r.ID_mon, m.Ky_hieu, m.Ten_mon, x.Ngay_thi, x.Thu, x.Tu_tiet, x.Den_tiet, p.So_phong FROM STU_HoSoSinhVien s JOIN PLAN_SinhVienDangKy_TC r ON r.ID_sv = s.ID_sv " &
                "JOIN PLAN_LichThi_TC x ON x.ID_lop_tc = r.ID_lop_tc JOIN dmMonHoc m ON m.ID_mon = r.ID_mon LEFT JOIN dmPhong p ON p.ID_phong = x.ID_phong " &
                "WHERE s.Ma_sv = @Ma_sv AND r.Hoc_ky = @Hoc_ky AND r.Nam_hoc = @Nam_hoc ORDER BY x.Ngay_thi, x.Tu_tiet", {P("@Ma_sv", Ma_sv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc)})
        End Function
    End Class
End Namespace
