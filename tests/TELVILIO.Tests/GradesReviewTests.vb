Imports TELVILIO.Bussines

''' <summary>
''' Grades: exam eligibility, re-exams, graduation review, certificates,
''' second majors, spreadsheet checks, improvement and postponed exams.
''' </summary>
Public Class GradesReviewTests
    Inherits DatabaseTest

    Private Const NAM As String = "2020-2021"

    ''' <summary>
    ''' Class K60A (ID_lop 1, cohort 2020) of programme 1: TOAN1 (3 credits), LY1 (2), the thesis DA
    ''' (4, graduation subject, Kien_thuc 7). TOAN1 has attendance CC (10 %) and test KT (20 %).
    ''' SV01: CC 8, KT 6; TOAN1 A; LY1 F then B at sitting 2; DA A.
    ''' SV02: CC 3, KT 7; TOAN1 F; LY1 D.   SV03: CC 0, KT 2; TOAN1 F; LY1 noted X.   SV04: nothing.
    ''' Letters A..F (F does not accumulate); attendance must reach 5 and tests 4.
    ''' </summary>
    Private Shared Sub Seed()
        Exec("INSERT INTO STU_Lop (Ten_lop, ID_dt, ID_he, Khoa_hoc, Ra_truong) VALUES ('K60A', 1, 1, 2020, 0)")
        Exec("INSERT INTO dmMonHoc (Ky_hieu, Ten_mon, ID_bm) VALUES ('TOAN1', N'Toán 1', 0), ('LY1', N'Vật lý 1', 0), ('DA', N'Đồ án', 0)")
        Exec("INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, So_hoc_trinh, Ky_thu, Mon_tot_nghiep, Kien_thuc) VALUES (1, 1, 3, 1, 0, 0), (1, 2, 2, 1, 0, 0), (1, 3, 4, 8, 1, 7)")
        For Each sv As String In {"'SV01', N'An'", "'SV02', N'Bình'", "'SV03', N'Chi'", "'SV04', N'Dũng'"}
            Exec("INSERT INTO STU_HoSoSinhVien (Ma_sv, Ho_ten, ID_lop, ID_dt) VALUES (" & sv & ", 1, 1)")
        Next
        Exec("INSERT INTO MARK_ThanhPhanMon (STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chuyen_can) VALUES (1, 'CC', N'Chuyên cần', 10, 1), (2, 'KT', N'Kiểm tra', 20, 0)")
        Exec("INSERT INTO MARK_ThanhPhanMon_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, ID_thanh_phan, Ty_le) VALUES ('P1', 1, '" & NAM & "', 1, 1, 1, 10), ('P1', 1, '" & NAM & "', 1, 1, 2, 20)")
        For Each qd As String In {"1, 'A', 8.5, 10, 1, 4", "2, 'B', 7.0, 8.4, 1, 3", "3, 'C', 5.5, 6.9, 1, 2", "4, 'D', 4.0, 5.4, 1, 1", "5, 'F', 0, 3.9, 0, 0"}
            Exec("INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so) VALUES (" & qd & ")")
        Next
        For Each ts As String In {"'Diem_chuyen_can_dat', 5", "'Diem_kiem_tra_bo_phan_dat', 4", "'Lam_tron_TBCMH', 1", "'LamTron_Diem_TongHop', 2", "'So_lan_thi_lai', 1", "'PtramTCithilai_hatotnghiep', 30", "'MucXuLy_KyLuat_HaLoaiTotNghiep', 2"}
            Exec("INSERT INTO SYS_ThamSoHeThong (Ten_tham_so, Gia_tri, Active) VALUES (" & ts & ", 1)")
        Next
        Diem(1, 1, "1 9 A 4") : TP(1, 8) : TP(2, 6)
        Diem(1, 2, "1 3 F 0", "2 7.5 B 3")
        Diem(1, 3, "1 8.6 A 4")
        Diem(2, 1, "1 3 F 0") : TP(1, 3) : TP(2, 7)
        Diem(2, 2, "1 4.5 D 1")
        Diem(3, 1, "1 2 F 0") : TP(1, 0) : TP(2, 2)
        Diem(3, 2, "1 -1 - -1 X")
    End Sub
    ''' <summary>A grade record of programme 1 in term 1 with its sittings, each "Lan_thi TBCMH letter Diem_so [note]" (the exam score = TBCMH).</summary>
    Private Shared Sub Diem(ByVal ID_sv As Integer, ByVal ID_mon As Integer, ByVal ParamArray Thi() As String)
        Exec("INSERT INTO MARK_Diem (ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES ('P1', " & ID_sv & ", " & ID_mon & ", 1, 1, '" & NAM & "')")
        For Each t As String In Thi
            Dim a() As String = t.Split(" "c)
            Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so, Ghi_chu) SELECT MAX(ID_diem), " & a(0) & ", 1, '" & NAM & "', " &
                 a(1) & ", " & a(1) & ", '" & a(2).Trim("-"c) & "', " & a(3) & ", '" & If(a.Length > 4, a(4), "") & "' FROM MARK_Diem")
        Next
    End Sub
    ''' <summary>A component mark of the last grade record.</summary>
    Private Shared Sub TP(ByVal ID_thanh_phan As Integer, ByVal Diem As Double)
        Exec("INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Ty_le, Diem, Hoc_ky, Nam_hoc) SELECT MAX(ID_diem), " & ID_thanh_phan & ", " & (ID_thanh_phan * 10) & ", " &
             Diem.ToString(Globalization.CultureInfo.InvariantCulture) & ", 1, '" & NAM & "' FROM MARK_Diem")
    End Sub
    Private Shared Function DanhSachSinhVien() As DataTable
        Return Query("SELECT s.ID_sv, s.Ma_sv, s.Ho_ten, s.Ngay_sinh, l.Ten_lop, s.ID_dt, l.Khoa_hoc FROM STU_HoSoSinhVien s JOIN STU_Lop l ON l.ID_lop = s.ID_lop ORDER BY s.ID_sv")
    End Function
    ''' <summary>The class, all terms, with its subjects, components, ranking tables and records.</summary>
    Private Shared Function Lop() As Diem_Bussines
        Return New Diem_Bussines("P1", 0, 1, NAM, "1", 1, DanhSachSinhVien())
    End Function
    ''' <summary>The Ma_sv of the rows of a view, joined with "," (and their reasons when asked).</summary>
    Private Shared Function Ma(ByVal dv As DataView, Optional ByVal Cot As String = "") As String
        Dim kq As New List(Of String)
        For Each r As DataRowView In dv
            kq.Add(r("Ma_sv").ToString & If(Cot = "", "", ":" & r(Cot).ToString))
        Next
        Return String.Join(",", kq)
    End Function
    Private Shared Function Txt(ByVal r As DataRow, ByVal ParamArray Cot() As String) As String
        Return String.Join("|", Cot.Select(Function(c) r(c).ToString))
    End Function

    <Fact>
    Public Sub EligibilityLists_WhoIsAndIsNotEligibleAndWhy()
        Seed()
        Dim bll As New Diem_Bussines("P1", 1, NAM, 1, "1", DanhSachSinhVien())
        Dim DaNo As New DataTable
        DaNo.Columns.Add("ID_sv", GetType(Integer))
        ' Against the system thresholds: SV02's attendance 3 < 5; SV03 fails both (KT 2 < 4).
        Assert.Equal("SV02:Điểm chuyên cần không đạt,SV03:1.Điểm chuyên cần không đạt - 2.Điểm X không đạt: 2 chi tiết: 2*20",
                     Ma(bll.DanhSachKhongDuDieuKienDuThi(1, 0, DaNo).DefaultView, "Ly_do"))
        ' A student already owing the subject is left out.
        DaNo.Rows.Add(3)
        Assert.Equal("SV02", Ma(bll.DanhSachKhongDuDieuKienDuThi(1, 0, DaNo).DefaultView))
        ' By study: an attendance below 5 (MTC) or no component mark at all.
        Assert.Equal("SV02:MTC,SV03:MTC,SV04:Chưa có điểm TP", Ma(bll.DanhSachKhongDuDieuKienDuThi_TheoHocTap(1, False).DefaultView, "Ly_do"))
        Assert.Equal("SV01", Ma(bll.DanhSachDuDieuKienDuThi_TheoHocTap(1).DefaultView))
        ' The exam bar only stops a zero attendance or a weighted test average below 4.
        Assert.Equal("SV01,SV02", Ma(bll.DanhSachDuDieuKienDuThi(1).DefaultView))
        ' By fees owed for the sitting; a credit class the student is not in lists nobody.
        Exec("INSERT INTO MARK_NoHocPhi (ID_sv, ID_mon, Hoc_ky, Nam_hoc, Lan_thi) VALUES (2, 1, 1, '" & NAM & "', 1)")
        Assert.Equal("SV02:NLP", Ma(bll.DanhSachKhongDuDieuKienDuThi_TheoHocPhi(1, 1, NAM, 1, 0, 0).DefaultView, "Ly_do"))
        Assert.Equal(0, bll.DanhSachKhongDuDieuKienDuThi_TheoHocPhi(1, 1, NAM, 1, 0, 5).Rows.Count)
        ' The credit-class context pools the flat component marks: SV03 (0 x 10 + 2 x 20) / 30.
        Dim tc As New Diem_Bussines("P1", 1, NAM, 1, 0, 0, DanhSachSinhVien())
        Assert.Equal("SV03:Do điểm kiểm tra 1.33", Ma(tc.DanhSachKhongDuDieuKienDuThi(1, 5).DefaultView, "Ly_do"))
        ' SV02's test at 3 (of weight 20) averages 3, below 4: the exam bar stops SV02 too.
        Exec("UPDATE MARK_DiemThanhPhan SET Diem = 3 WHERE ID_diem = 4 AND ID_thanh_phan = 2")
        Assert.Equal("SV01", Ma(New Diem_Bussines("P1", 1, NAM, 1, "1", DanhSachSinhVien()).DanhSachDuDieuKienDuThi(1).DefaultView))
    End Sub

    <Fact>
    Public Sub AttendanceBelowItsThresholdBarsOnlyWhileActive()
        Seed()
        ' SV02's attendance 3 is below 5; at exactly 5 it passes; with the threshold off, 3 passes.
        Assert.Equal("SV01", Ma(New Diem_Bussines("P1", 1, NAM, 1, "1", DanhSachSinhVien()).DanhSachDuDieuKienDuThi_TheoHocTap(1).DefaultView))
        Exec("UPDATE MARK_DiemThanhPhan SET Diem = 5 WHERE ID_diem = 4 AND ID_thanh_phan = 1")
        Assert.Equal("SV01,SV02", Ma(New Diem_Bussines("P1", 1, NAM, 1, "1", DanhSachSinhVien()).DanhSachDuDieuKienDuThi_TheoHocTap(1).DefaultView))
        Exec("UPDATE MARK_DiemThanhPhan SET Diem = 3 WHERE ID_diem = 4 AND ID_thanh_phan = 1")
        Exec("UPDATE SYS_ThamSoHeThong SET Active = 0 WHERE Ten_tham_so = 'Diem_chuyen_can_dat'")
        Dim bll As New Diem_Bussines("P1", 1, NAM, 1, "1", DanhSachSinhVien())
        Assert.Equal("SV01,SV02", Ma(bll.DanhSachDuDieuKienDuThi_TheoHocTap(1).DefaultView))
        ' The test threshold still holds SV03 (average 2) back, now for that reason alone.
        Dim DaNo As New DataTable
        DaNo.Columns.Add("ID_sv", GetType(Integer))
        Assert.Equal("SV03:Điểm X không đạt: 2 chi tiết: 2*20", Ma(bll.DanhSachKhongDuDieuKienDuThi(1, 0, DaNo).DefaultView, "Ly_do"))
        ' By study, SV01 with its test lowered to 3 falls from the eligible list into the ineligible one; SV02 passes.
        Exec("UPDATE MARK_DiemThanhPhan SET Diem = 3 WHERE ID_diem = 1 AND ID_thanh_phan = 2")
        bll = New Diem_Bussines("P1", 1, NAM, 1, "1", DanhSachSinhVien())
        Assert.Equal("SV02", Ma(bll.DanhSachDuDieuKienDuThi_TheoHocTap(1).DefaultView))
        Assert.Equal("SV01:MTC,SV03:MTC,SV04:Chưa có điểm TP", Ma(bll.DanhSachKhongDuDieuKienDuThi_TheoHocTap(1, False).DefaultView, "Ly_do"))
    End Sub

    <Fact>
    Public Sub ReExamSubjectsWithTheirStudentCounts()
        Seed()
        Dim bll As Diem_Bussines = Lop()
        Dim SoSv = Function(t As DataTable) String.Join(",", t.Rows.Cast(Of DataRow).Select(Function(r) r("Ky_hieu").ToString & "=" & r("So_sv").ToString))
        ' Resit after sitting 1: LY1 for SV01, TOAN1 for SV02 (SV03 is barred by a zero attendance).
        Assert.Equal("LY1=1,TOAN1=1", SoSv(bll.TongHopDiemThiLai(ConstTrang_thai_thilai.Tong_hop_diem_thi)))
        ' A certificate subject ignores the bar.
        Assert.Equal("SV02,SV03", Ma(bll.TongHopDiemThiLai_ThieuDiem_SinhVien(1, True, ConstTrang_thai_thilai.Tong_hop_diem_thi).DefaultView))
        ' Retake after So_lan_thi_lai = 1 failed sitting; LY1 noted X (barred) for SV03.
        Assert.Equal("TOAN1=2", SoSv(bll.TongHopDiemThiLai(ConstTrang_thai_thilai.Du_thi_lan_ke_tiep)))
        Assert.Equal("LY1=1", SoSv(bll.TongHopDiemThiLai(ConstTrang_thai_thilai.Cam_Thi)))
        ' The re-exam list is what the caller's view shows, every row chosen.
        Dim dt As DataTable = bll.TongHopDiemThiLai_ThieuDiem_SinhVien(1, True, 0)
        dt.DefaultView.RowFilter = "Ma_sv = 'SV03'"
        Dim ds As DataTable = bll.DanhSach_ToChucThiLai(dt)
        Assert.Equal(1, ds.Rows.Count)
        Assert.True(CBool(ds.Rows(0)("Chon")))
        ' The stored summary counts every failed first sitting of the term in the classes.
        Assert.Equal("LY1=1,TOAN1=2", SoSv(bll.TongHop_ThiLai("P1", "1", 1, NAM)))
    End Sub

    ''' <summary>The graduation review of the class with the system parameters read (the full constructor).</summary>
    Private Shared Function XetTotNghiep(Optional ByVal dvRL As DataView = Nothing, Optional ByVal ID_dv As String = "P1") As DataTable
        Dim bll As New Diem_Bussines(ID_dv, 0, 0, "", "1", 1, DanhSachSinhVien(), "", False)
        Dim dt As DataTable = bll.TongHopDiemTinChiTichLuy_XetTotNghiep_New(NAM, dvRL)
        dt.DefaultView.Sort = "Ma_sv"
        Return dt
    End Function
    Private Shared Sub SeedTotNghiep()
        Seed()
        For Each xh As String In {"1, N'Xuất sắc', 3.6, 4", "2, N'Giỏi', 3.2, 3.6", "3, N'Khá', 2.5, 3.2", "4, N'Trung bình', 2, 2.5"}
            Exec("INSERT INTO MARK_XepLoai (Loai, ID_xep_loai, Xep_loai, Tu_diem, Den_diem) VALUES ('XepHangTotNghiep', " & xh & ")")
        Next
    End Sub

    <Fact>
    Public Sub GraduationReview_GraduatingAndNotWithTheReason()
        SeedTotNghiep()
        Dim dt As DataTable = XetTotNghiep()
        ' SV01 passed all 9 credits: (4 x 3 + 3 x 2 + 4 x 4) / 9; LY1's resit is 2 of 9 credits (22 %, under 30).
        Dim a As DataRow = dt.Rows(0)
        Assert.Equal(3.78, CDbl(a("TBCHT")))
        Assert.Equal(8.49, CDbl(a("TBCHT10")))
        Assert.Equal(9.0, CDbl(a("So_hoc_trinh_tl")))
        Assert.Equal(22.22, CDbl(a("PhanTram_ThiLai")))
        Assert.Equal("Xuất sắc", a("Xep_loai").ToString)
        Assert.Equal("", a("Ly_do").ToString)
        Assert.True(IsDBNull(a("No_Chuan_Dau_Ra")))
        ' The programme asks for its 3 compulsory subjects, 9 credits.
        Assert.Equal("9(3)/9(3)|9|True", Txt(a, "Thong_tin_tin_chi_hoc_phan", "Tin_chi_bat_buoc", "Dat_tin_chi_hoc_phan_bat_buoc"))
        ' The thesis average is on the 4-point scale: DA's A is worth 4.
        Assert.Equal(4.0, CDbl(a("TBCDA")))
        ' SV02 owes TOAN1, has no thesis mark and 2 credits: an average of 1 and no rank.
        Dim b As DataRow = dt.Rows(1)
        Assert.Equal(1.0, CDbl(b("TBCHT")))
        Assert.Equal("2(1)/9(3)", b("Thong_tin_tin_chi_hoc_phan").ToString)
        Assert.Equal("Tín chỉ bắt buộc; Tín chỉ HP bắt buộc; TBCHT tích luỹ < 2.0", b("Ly_do").ToString)
        Assert.Equal("TOAN1 - Toán 1: (TBCMH=3)", b("LyDo_no_mon").ToString)
        Assert.StartsWith("TOAN1 - Toán 1", b("LyDo_mon_batbuoc").ToString)
        Assert.Equal("Chưa có điểm môn Tốt nghiệp.", b("No_Chuan_Dau_Ra").ToString)
        Assert.Equal("Phải tích luỹ >=9 tín chỉ, mới được 2 TC", b("So_tinchi_tichluy").ToString)
        Assert.Equal("", b("Xep_loai").ToString)
        ' Thesis eligibility ranks the first sittings: SV01 owes LY1 (F), (4 x 3 + 4 x 4) / 7 = 4.
        Dim ds As DataTable = DanhSachSinhVien()
        ds.Columns.Add("Chon1", GetType(Boolean)) : ds.Columns.Add("So_mon_no", GetType(Integer)) : ds.Columns.Add("So_hoc_trinh", GetType(Integer))
        Dim lv As DataView = New Diem_Bussines("P1", 0, 1, NAM, "1", 1, ds).ChuyenThi_LuanVan("1").DefaultView
        Assert.Equal(1, lv.Count)
        Assert.Equal(4.0, CDbl(lv(0)("TBCHT")))
        Assert.Equal("Xuất sắc", lv(0)("Xep_hang").ToString)
        Assert.Equal(1, CInt(lv(0)("So_mon_no")))
        Assert.Equal(7, CInt(lv(0)("So_hoc_trinh")))
        Assert.Equal("0", lv(0)("M2").ToString)
        ' A thesis coefficient of 2 weighs its credits alike: (12 + 6 + 4 x 4 x 2) / (3 + 2 + 4 x 2).
        Exec("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET He_so_diem = 2 WHERE ID_mon = 3")
        Assert.Equal(3.85, CDbl(XetTotNghiep().Rows(0)("TBCHT")))
    End Sub

    <Fact>
    Public Sub ResitShareOrDisciplineLowersTheRank_BonusCappedAt4()
        SeedTotNghiep()
        ' A resit share (22 %) above the allowed 20 % lowers SV01 one rank.
        Exec("UPDATE SYS_ThamSoHeThong SET Gia_tri = 20 WHERE Ten_tham_so = 'PtramTCithilai_hatotnghiep'")
        Dim a As DataRow = XetTotNghiep().Rows(0)
        Assert.Equal("Giỏi", a("Xep_loai").ToString)
        Assert.Equal(2, CInt(a("ID_xep_loai")))
        Assert.Equal("Hạ bậc TN do % số TC thi lại vượt quá số cho phép", a("HaBac_TotNghiep").ToString)
        ' Within the share, a discipline decision at the set level or above lowers it too; below, not.
        Exec("UPDATE SYS_ThamSoHeThong SET Gia_tri = 30 WHERE Ten_tham_so = 'PtramTCithilai_hatotnghiep'")
        Exec("INSERT INTO STU_KyLuat (ID_sv, Muc_xu_ly) VALUES (1, 1)")
        Assert.Equal("Xuất sắc", XetTotNghiep().Rows(0)("Xep_loai").ToString)
        Exec("UPDATE STU_KyLuat SET Muc_xu_ly = 2")
        a = XetTotNghiep().Rows(0)
        Assert.Equal("Giỏi", a("Xep_loai").ToString)
        Assert.Equal("Vi phạm kỷ luật từ cảnh cáo trở lên", a("HaBac_TotNghiep").ToString)
        ' A behaviour bonus lifting 3.78 above 4 is capped at 4.
        Exec("DELETE FROM STU_KyLuat")
        Dim rl As New DataTable
        rl.Columns.Add("ID_sv", GetType(Integer)) : rl.Columns.Add("Diem_thuong", GetType(Double))
        rl.Rows.Add(1, 0.5)
        a = XetTotNghiep(rl.DefaultView).Rows(0)
        Assert.Equal(4.0, CDbl(a("TBCHT")))
        Assert.Equal("Xuất sắc", a("Xep_loai").ToString)
        Assert.Equal("", a("Ly_do").ToString)
    End Sub

    <Fact>
    Public Sub ElectiveGroupQuotaAndReplacementSubject()
        SeedTotNghiep()
        ' Elective group 1 (TC1, TC2) asks for one subject; LY1 may be replaced by LY1B.
        Exec("INSERT INTO dmMonHoc (Ky_hieu, Ten_mon, ID_bm) VALUES ('TC1', N'Tự chọn 1', 0), ('TC2', N'Tự chọn 2', 0), ('LY1B', N'Vật lý 1B', 0)")
        Exec("INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, So_hoc_trinh, Ky_thu, Nhom_tu_chon) VALUES (1, 4, 2, 2, 1), (1, 5, 2, 2, 1)")
        Exec("INSERT INTO PLAN_NhomTuChon (ID_dt, Nhom_tu_chon, So_mon_dang_ky, So_tin_chi_tu_chon) VALUES (1, 1, 1, 2)")
        Exec("UPDATE PLAN_ChuongTrinhDaoTaoChiTiet SET Id_mon_td = 6 WHERE ID_mon = 2")
        Diem(1, 4, "1 9 A 4") : Diem(1, 5, "1 7.5 B 3") : Diem(2, 6, "1 7 B 3")
        Dim dt As DataTable = XetTotNghiep()
        ' SV01: only the best elective counts, (34 + 4 x 2) / 11; SV01 has no LY1B, so LY1 stands.
        Assert.Equal(11.0, CDbl(dt.Rows(0)("So_hoc_trinh_tl")))
        Assert.Equal(3.82, CDbl(dt.Rows(0)("TBCHT")))
        ' SV02's accumulated LY1B (B, 3) stands in for LY1 (D, 1): 3 x 2 / 2.
        Assert.Equal(3.0, CDbl(dt.Rows(1)("TBCHT")))
        ' The group asks for 2 elective credits: SV01 has them, SV02 none.
        Assert.Equal("True|", Txt(dt.Rows(0), "Dat_tin_chi_tu_chon_bat_buoc", "Tin_chi_tu_chon_thieu"))
        Assert.Equal("False|2", Txt(dt.Rows(1), "Dat_tin_chi_tu_chon_bat_buoc", "Tin_chi_tu_chon_thieu"))
        ' The review of another unit looks its electives and replacements up in that unit.
        Exec("UPDATE MARK_Diem SET ID_dv = 'P2'")
        dt = XetTotNghiep(Nothing, "P2")
        Assert.Equal({3.82, 3.0}, {CDbl(dt.Rows(0)("TBCHT")), CDbl(dt.Rows(1)("TBCHT"))})
    End Sub

    <Fact>
    Public Sub CertificateAverageAndOwedSubjects()
        Seed()
        Exec("INSERT INTO MARK_LoaiChungChi_MonHoc (ID_chung_chi, ID_dt, ID_mon) VALUES (1, 1, 1), (1, 1, 2)")
        Exec("INSERT INTO MARK_XepLoai (Loai, ID_xep_loai, Xep_loai, Tu_diem, Den_diem) VALUES ('XepLoaiChungChi', 1, N'Đạt', 5, 10), ('XepLoaiChungChi', 2, N'Không đạt', 0, 5)")
        Dim ds As DataTable = DanhSachSinhVien()
        For Each c As String In {"TBCHT", "ID_xep_loai", "Xep_hang", "Chon", "ID_chung_chi"}
            ds.Columns.Add(c)
        Next
        Dim bll As New Diem_Bussines("P1", 0, 1, NAM, "1", 1, ds)
        Assert.Equal(1, bll.Tim_idx_MonChungChi(2, 1, 1))
        Assert.Equal(-1, bll.Tim_idx_MonChungChi(3, 1, 1))
        Dim dt As DataTable = bll.TongHopDiemMonChungChi(1, 1)
        ' SV01: (9 x 3 + 7.5 x 2) / 5; the thesis is not a certificate subject.
        Assert.Equal("8.40|1|Đạt|", Txt(dt.Rows(0), "TBCHT", "ID_xep_loai", "Xep_hang", "Ly_do"))
        ' SV02: (3 x 3 + 4.5 x 2) / 5, both subjects under 5 owed.
        Assert.Equal("3.60|2|Không đạt|Nợ môn:(TOAN1);(LY1)", Txt(dt.Rows(1), "TBCHT", "ID_xep_loai", "Xep_hang", "Ly_do"))
        ' Without marks nothing is computed, but the row is tagged.
        Assert.True(IsDBNull(dt.Rows(3)("TBCHT")))
        Assert.Equal("1", dt.Rows(3)("ID_chung_chi").ToString)
    End Sub

    <Fact>
    Public Sub SecondMajor_MarksInheritedAndRemoved()
        Seed()
        Exec("INSERT INTO MARK_XepLoai (Loai, ID_xep_loai, Xep_loai, Tu_diem, Den_diem) VALUES ('XepHangHocLuc', 1, N'Giỏi', 3.2, 4), ('XepHangHocLuc', 2, N'Yếu', 0, 2)")
        Dim bll As Diem_Bussines = Lop()
        ' The subjects both majors share, with the student's best mark.
        Dim Trung As New DataTable
        For Each c As String In {"ID_mon", "Ky_hieu", "Ten_mon", "So_hoc_trinh", "Hoc_ky", "Nam_hoc"}
            Trung.Columns.Add(c, If(c = "ID_mon", GetType(Integer), GetType(String)))
        Next
        Trung.Rows.Add(2, "LY1")
        Dim dt As DataTable = bll.DiemSinhVienToanKhoa_Nganh1TrungNganh2("1", Trung)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("LY1|7.5|B", Txt(dt.Rows(0), "Ky_hieu", "TBCM", "Diem_chu"))
        ' Who may study a second programme: the average of accumulated marks and the terms accumulated.
        Dim ds As DataTable = Query("SELECT ID_sv, Ma_sv FROM STU_HoSoSinhVien ORDER BY ID_sv")
        ds.Columns.Add("Chon", GetType(Boolean))
        Dim xet As DataTable = bll.XetHoc2ChuongTrinh(ds)
        Assert.Equal("3.78|Giỏi|1", Txt(xet.Rows(0), "TBCHT", "Xep_loai", "Ky_tich_luy"))
        Assert.Equal("1|Yếu|1", Txt(xet.Rows(1), "TBCHT", "Xep_loai", "Ky_tich_luy"))
        Assert.True(IsDBNull(xet.Rows(3)("TBCHT")))
        ' SV01's TOAN1 record of programme 2 inherits the components and sitting (noted R), then loses them.
        Exec("INSERT INTO MARK_Diem (ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES ('P1', 1, 1, 2, 1, '" & NAM & "'), ('P1', 1, 2, 2, 1, '" & NAM & "')")
        bll.KeThuaDiemNganh1ChoNganh2(1, "1", 8)
        Assert.Equal(2, Query("SELECT * FROM MARK_DiemThanhPhan WHERE ID_diem = 8").Rows.Count)
        Assert.Equal("R", Query("SELECT Ghi_chu FROM MARK_DiemThi WHERE ID_diem = 8 AND TBCMH = 9").Rows(0)(0).ToString)
        bll.XoaDiemKeThuaDiemNganh1ChoNganh2(1, "1", 8, 1, NAM)
        Assert.Equal(0, Query("SELECT ID_diem FROM MARK_DiemThanhPhan WHERE ID_diem = 8 UNION ALL SELECT ID_diem FROM MARK_DiemThi WHERE ID_diem = 8").Rows.Count)
        ' An equivalent subject's sittings are noted R2.
        bll.KeThuaDiemNganh1ChoNganh2_MonTuongDuong(2, "1", 9)
        Assert.Equal("R2,R2", String.Join(",", Query("SELECT Ghi_chu FROM MARK_DiemThi WHERE ID_diem = 9").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString)))
    End Sub

    <Fact>
    Public Sub SpreadsheetSortedIntoExistingNewWrongAndValid()
        Seed()
        Exec("INSERT INTO STU_HoSoSinhVien (Ma_sv, Ho_ten, ID_lop, ID_dt) VALUES ('SV05', N'Em', 1, 2)")
        Exec("INSERT INTO MARK_DiemKyHieu (Ky_hieu, Ten_ky_hieu) VALUES ('I', N'Hoãn thi'), ('X', N'Cấm thi')")
        Dim bll As New Diem_Bussines()
        Dim xls As New DataTable
        xls.Columns.Add("Ma") : xls.Columns.Add("Diem")
        For Each r As String() In {({"SV01", "8"}), ({"SV02", "abc"}), ({"SV03", "11"}), ({"SV04", "6"}), ({"SV05", "7"}), ({"XX", "5"})}
            xls.Rows.Add(r)
        Next
        Dim TonTai, MoiTonTai, Sai, MoiChuan As DataTable
        bll.CapNhat_ESSdata(xls, "P1", "1", NAM, 1, 1, "Ma", "Diem", TonTai, MoiTonTai, Sai, MoiChuan)
        ' SV01's first sitting is stored (9); SV04 has none; the unknown code goes nowhere.
        Assert.Equal("SV01:Dữ liệu điểm đã có trong CSDL", Ma(MoiTonTai.DefaultView, "Ghi_chu"))
        Assert.Equal("SV01:9", Ma(TonTai.DefaultView, "Diem"))
        Assert.Equal("SV04:Dữ liệu phù hợp", Ma(MoiChuan.DefaultView, "Ghi_chu"))
        Sai.DefaultView.Sort = "Ma_sv"
        Assert.Equal("SV02:Dữ liệu điểm phải là giá trị số,SV03:Dữ liệu điểm phải >=0 và <=10,SV05:Môn học này chưa có trong Chương trình đào tạo của sinh viên", Ma(Sai.DefaultView, "Ghi_chu"))
        ' A component column: SV01's stored KT (6) against the new one; SV04 is new.
        xls.Rows.Clear()
        xls.Rows.Add("SV01", "7") : xls.Rows.Add("SV04", "5")
        bll.CapNhat_ESSdata(xls, "P1", "1", NAM, 1, 1, "Ma", "Diem", TonTai, MoiTonTai, Sai, MoiChuan, 2, 20)
        Assert.Equal("SV01:6", Ma(TonTai.DefaultView, "Diem"))
        Assert.Equal("SV04", Ma(MoiChuan.DefaultView))
        ' A second sitting needs a first one.
        bll.CapNhat_ESSdata(xls, "P1", "1", NAM, 2, 1, "Ma", "Diem", TonTai, MoiTonTai, Sai, MoiChuan)
        Assert.Equal("SV01", Ma(MoiChuan.DefaultView))
        Assert.Equal("SV04:Phải chuyển về điểm lần thi 1", Ma(Sai.DefaultView, "Ghi_chu"))
        ' A second sitting already stored (4) is reported as existing, not as new.
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi) VALUES (1, 2, 1, '" & NAM & "', 4)")
        bll.CapNhat_ESSdata(xls, "P1", "1", NAM, 2, 1, "Ma", "Diem", TonTai, MoiTonTai, Sai, MoiChuan)
        Assert.Equal("SV01:4|", Ma(TonTai.DefaultView, "Diem") & "|" & Ma(MoiChuan.DefaultView))
        ' By candidate number.
        Dim thi As DataTable = Query("SELECT 101 AS So_bao_danh, s.Ma_sv, s.ID_dt, s.ID_sv, s.Ho_ten, l.Ten_lop FROM STU_HoSoSinhVien s JOIN STU_Lop l ON l.ID_lop = s.ID_lop WHERE s.Ma_sv = 'SV01'")
        Dim sbd As New DataTable
        sbd.Columns.Add("SBD") : sbd.Columns.Add("Diem")
        Dim sbd2 As DataTable = sbd.Clone
        sbd.Rows.Add("101", "8")
        bll.CapNhat_ESSdata_Diem_SBD(thi, sbd, "P1", "1", NAM, 1, 1, "SBD", "Diem", TonTai, MoiTonTai, Sai, MoiChuan)
        Assert.Equal("SV01", Ma(MoiTonTai.DefaultView))
        sbd2.Rows.Add("101", "8")
        bll.CapNhat_ESSdata_Diem_SBD(thi, sbd2, "P1", "1", NAM, 2, 1, "SBD", "Diem", TonTai, MoiTonTai, Sai, MoiChuan)
        Assert.Equal("SV01:4|", Ma(TonTai.DefaultView, "Diem") & "|" & Ma(MoiChuan.DefaultView))
        ' The stored component marks, and the symbols with a blank one to clear a mark.
        Assert.Equal(2, bll.getDiemTP_Sinhvien("P1", 1, 1, 0).Rows.Count)
        Dim kh As DataTable = bll.HienThi_TELVILIODiemKyHieu_DanhSach()
        Assert.Equal({"I", "X", ""}, kh.Rows.Cast(Of DataRow).Select(Function(r) r("Ky_hieu").ToString).ToArray)
    End Sub

    <Fact>
    Public Sub ImprovementRegistrationAddedApprovedRemoved()
        Seed()
        Exec("INSERT INTO MARK_DotThi (Hoc_ky, Nam_hoc) VALUES (2, '" & NAM & "')")
        Dim bll As New ToChucThiDangKyCaiThienDiem_Bussines
        Assert.Equal(1, bll.ThemMoi_TELVILIOToChucThiDangKyCaiThienDiem("2", 2, NAM, 1, 0))
        Assert.Equal(0, bll.ThemMoi_TELVILIOToChucThiDangKyCaiThienDiem("2", 2, NAM, 1, 0))
        Dim dk As DataTable = bll.HienThi_TELVILIODanhSachDangKyCaiThienTheoDotThi(1, 1)
        Assert.Equal("SV02", Ma(dk.DefaultView))
        Assert.False(CBool(dk.Rows(0)("Duyet")))
        ' Only approved registrations sit the round.
        Assert.Equal(0, bll.HienThi_TELVILIODanhSachThiTheoDotThi(1, 1).Rows.Count)
        Assert.Equal(1, bll.CapNhatDuyet_TELVILIOToChucThiDangKyCaiThienDiem("2", 2, NAM, 1, True))
        Assert.Equal("SV02", Ma(bll.HienThi_TELVILIODanhSachThiTheoDotThi(1, 0).DefaultView))
        Assert.Equal(1, bll.Xoa_TELVILIOToChucThiDangKyCaiThienDiem("2", 2, NAM, 1))
        Assert.Equal(0, bll.HienThi_TELVILIODanhSachDangKyCaiThienTheoDotThi(1, 1).Rows.Count)
        ' Postponed sittings: per subject of the system, then the students.
        Exec("INSERT INTO MARK_HoanThi (ID_sv, ID_mon, Hoc_ky, Nam_hoc, Lan_thi, Dot_thi) VALUES (3, 2, 1, '" & NAM & "', 1, 2)")
        Dim ht As DataTable = bll.ToChucThi_HoanThi_HienThi(1, 1, NAM, 1, 2)
        Assert.Equal("LY1|1", Txt(ht.Rows(0), "Ky_hieu", "So_sv"))
        Assert.Equal(0, bll.ToChucThi_HoanThi_HienThi(2, 1, NAM, 1, 2).Rows.Count)
        Assert.Equal("SV03", Ma(bll.ToChucThi_HoanThi_HienThi_ChiTiet(2, 1, NAM, 1, 2).DefaultView))
        ' A student's exam timetable: the exams of the credit classes registered for.
        Exec("INSERT INTO dmPhong (So_phong) VALUES ('P101')")
        Exec("INSERT INTO PLAN_LichThi_TC (Ky_dang_ky, ID_lop_tc, ID_phong, Ngay_thi, Thu, Tu_tiet, Den_tiet) VALUES (1, 5, 1, '2021-01-10', 2, 1, 3)")
        Exec("INSERT INTO PLAN_SinhVienDangKy_TC (ID_sv, ID_lop_tc, ID_mon, Hoc_ky, Nam_hoc) VALUES (1, 5, 1, 1, '" & NAM & "')")
        Dim lt As DataTable = bll.ToChucThi_HienThi_LichThi_SinhVien("SV01", 1, NAM)
        Assert.Equal("TOAN1|P101", Txt(lt.Rows(0), "Ky_hieu", "So_phong"))
        Assert.Equal(0, bll.ToChucThi_HienThi_LichThi_SinhVien("SV02", 1, NAM).Rows.Count)
    End Sub
End Class
