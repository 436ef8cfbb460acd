Imports TELVILIO.Bussines

''' <summary>Grades: class summaries, distributions of results, a student's standing and transcripts.</summary>
Public Class GradesSummaryTests
    Inherits DatabaseTest

    Private Const NAM As String = "2020-2021"

    ''' <summary>
    ''' Class 1 (system 1, faculty 1) of programme 1: TOAN 3 credits and LY 2 in term 1, HOA 2 in
    ''' term 2. Letters A 8.5 (4), B 7 (3), C 5.5 (2), D 4 (1), F (0, not accumulated); categories
    ''' on 4 points 1 Xuất sắc 3.6, 2 Giỏi 3.2, 3 Khá 2.5, 4 Trung bình 2, 5 Yếu.
    ''' An: TOAN 8.6 A, LY 7.0 B, HOA 6.0 C. Bình: TOAN 3.0 F then 5.0 D at sitting 2, LY 7.5 B,
    ''' HOA 9.0 A. Cường: TOAN 2.0 F and 3.0 F, LY 4.5 D, TOAN retaken in term 2 with 7.2 B.
    ''' </summary>
    Private Shared Sub Seed()
        Exec("INSERT INTO dmKhoa (Ten_khoa) VALUES (N'CNTT')")
        Exec("INSERT INTO STU_Lop (Ten_lop, ID_he, ID_khoa, Ra_truong) VALUES ('K1', 1, 1, 0)")
        Exec("INSERT INTO dmMonHoc (Ky_hieu, Ten_mon, ID_bm) VALUES ('TOAN', N'Toán', 0), ('LY', N'Lý', 0), ('HOA', N'Hoá', 0)")
        Exec("INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, So_hoc_trinh, Ky_thu) VALUES (1, 1, 3, 1), (1, 2, 2, 1), (1, 3, 2, 2)")
        Exec("INSERT INTO STU_HoSoSinhVien (Ma_sv, Ho_ten, ID_lop, ID_dt) VALUES ('SV1', N'An', 1, 1), ('SV2', N'Bình', 1, 1), ('SV3', N'Cường', 1, 1)")
        Exec("INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so) VALUES " &
             "(1, N'Giỏi', 'A', 8.5, 10, 1, 4), (2, N'Khá', 'B', 7, 10, 1, 3), (3, N'TB', 'C', 5.5, 10, 1, 2), (4, N'TB yếu', 'D', 4, 10, 1, 1), (5, N'Kém', 'F', 0, 10, 0, 0)")
        For Each Loai As String In {"XepLoaiHocTap", "XepHangHocLuc", "XepHangTotNghiep"}
            Exec("INSERT INTO MARK_XepLoai (Loai, ID_xep_loai, Xep_loai, Tu_diem, Den_diem) VALUES ('" & Loai & "', 1, N'Xuất sắc', 3.6, 4), ('" & Loai & "', 2, N'Giỏi', 3.2, 4), " &
                 "('" & Loai & "', 3, N'Khá', 2.5, 4), ('" & Loai & "', 4, N'Trung bình', 2, 4), ('" & Loai & "', 5, N'Yếu', 0, 4)")
        Next
        Exec("INSERT INTO MARK_XepLoai (Loai, ID_xep_loai, Xep_loai, Tu_diem, Den_diem) VALUES ('XepLoaiHocTap_ThangDiem10', 1, N'Giỏi', 8, 10), ('XepLoaiHocTap_ThangDiem10', 2, N'Khá', 6.5, 10), ('XepLoaiHocTap_ThangDiem10', 3, N'Yếu', 0, 10)")
        Exec("INSERT INTO MARK_XepHangNamDaoTao (ID_xep_hang, Tu_tin_chi, Den_tin_chi, Nam_thu) VALUES (1, 0, 30, 1), (2, 31, 60, 2)")
        Exec("INSERT INTO SYS_ThamSoHeThong (Ten_tham_so, Gia_tri, Active) VALUES ('Lam_tron_TBCMH', 1, 1), ('LamTron_Diem_TongHop', 2, 1), ('So_lan_thi_lai', 2, 1)")
        ' Records: student, subject, term of the record; then its sittings (record, sitting, term, TBCMH, letter, 4-point score).
        Exec("INSERT INTO MARK_Diem (ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES ('P1', 1, 1, 1, 1, '" & NAM & "'), ('P1', 1, 2, 1, 1, '" & NAM & "'), " &
             "('P1', 2, 1, 1, 1, '" & NAM & "'), ('P1', 2, 2, 1, 1, '" & NAM & "'), ('P1', 3, 1, 1, 1, '" & NAM & "'), ('P1', 3, 2, 1, 1, '" & NAM & "'), " &
             "('P1', 1, 3, 1, 2, '" & NAM & "'), ('P1', 2, 3, 1, 2, '" & NAM & "'), ('P1', 3, 1, 1, 2, '" & NAM & "')")
        For Each t As String In {"1, 1, 1, 8.6, 'A', 4", "2, 1, 1, 7.0, 'B', 3", "3, 1, 1, 3.0, 'F', 0", "3, 2, 1, 5.0, 'D', 1", "4, 1, 1, 7.5, 'B', 3",
                                 "5, 1, 1, 2.0, 'F', 0", "5, 2, 1, 3.0, 'F', 0", "6, 1, 1, 4.5, 'D', 1", "7, 1, 2, 6.0, 'C', 2", "8, 1, 2, 9.0, 'A', 4", "9, 1, 2, 7.2, 'B', 3"}
            Dim v() As String = t.Split(","c)
            Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so) VALUES (" & v(0) & "," & v(1) & "," & v(2) & ", '" & NAM & "'," & v(3) & "," & v(3) & "," & v(4) & "," & v(5) & ")")
        Next
    End Sub

    Private Shared Function DanhSachSinhVien() As DataTable
        Return Query("SELECT ID_sv, Ma_sv, Ho_ten, ID_lop FROM STU_HoSoSinhVien ORDER BY ID_sv")
    End Function
    ''' <summary>The grade context of class 1 in a term (0 and "": every term).</summary>
    Private Shared Function Lop(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Diem_Bussines
        Return New Diem_Bussines("P1", 0, Hoc_ky, Nam_hoc, "1", 1, DanhSachSinhVien())
    End Function
    ''' <summary>The values of the columns of a row, as invariant text joined by spaces (DBNull as "").</summary>
    Private Shared Function Cac(ByVal dong As DataRow, ByVal ParamArray Cot() As String) As String
        Return String.Join(" ", Cot.Select(Function(c) Convert.ToString(dong(c), Globalization.CultureInfo.InvariantCulture)))
    End Function
    Private Shared Function Hang(ByVal dt As DataTable, ByVal ID_sv As Integer) As DataRow
        Return dt.Select("ID_sv = " & ID_sv)(0)
    End Function

    <Fact>
    Public Sub TermSummary_CreditWeightedAveragesCategoryOwedSubjectsAndSavedRow()
        Seed()
        Dim dt As DataTable = Lop(1, NAM).TongHopDiemHocKy_NEW11(False, 1, 2, False, False, 1, NAM)
        Assert.Equal(3, dt.Rows.Count)
        ' An: (4 x 3 + 3 x 2) / 5 = 3.6; on 10 points (8.6 x 3 + 7 x 2) / 5 = 7.96.
        Dim An As DataRow = Hang(dt, 1)
        Assert.Equal("3.6 3.6 7.96", Cac(An, "TBCTL", "TBCHT", "TBCHT10"))
        Assert.Equal("Xuất sắc", Cac(An, "Xep_loai"))
        Assert.Equal("8.6", Cac(An, "M1"))
        ' Bình owes TOAN (F): only LY's 2 credits accumulate (TBCTL 6 / 2), TBCHT takes all 5.
        Dim Binh As DataRow = Hang(dt, 2)
        Assert.Equal("3 1.2 4.8", Cac(Binh, "TBCTL", "TBCHT", "TBCHT10"))
        Assert.Equal("1 5", Cac(Binh, "So_mon_no", "ID_xep_loai"))
        Assert.Equal("2 5", Cac(Binh, "So_hoc_trinh_tl", "So_hoc_trinh"))
        ' Cường failed TOAN at both sittings: a retake.
        Assert.Equal(1, Hang(dt, 3)("So_mon_hoc_lai"))
        ' The saved term row keeps the first-sitting average.
        Dim ky As DataTable = Query("SELECT ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max FROM MARK_TongHopDiemKy WHERE ID_sv = 2 AND Hoc_ky = 1")
        Assert.Equal(1, ky.Rows.Count)
        Assert.Equal("5 1.2 1.2", Cac(ky.Rows(0), "ID_xep_loai", "TBCHT_KY1", "TBCHT_KY_Max"))
        ' After the resit: Bình's best TOAN is D (1), (3 + 6) / 5 = 1.8, one resit; the row is updated.
        dt = Lop(1, NAM).TongHopDiemHocKy_NEW11(False, 2, 2, False, False, 1, NAM)
        Assert.Equal("1.8 1", Cac(Hang(dt, 2), "TBCHT", "So_mon_thi_lai"))
        ky = Query("SELECT TBCHT_KY1, TBCHT_KY_Max FROM MARK_TongHopDiemKy WHERE ID_sv = 2 AND Hoc_ky = 1")
        Assert.Equal(1, ky.Rows.Count)
        Assert.Equal("1.2 1.8", Cac(ky.Rows(0), "TBCHT_KY1", "TBCHT_KY_Max"))
        ' Summed again after LY's first sitting is corrected to A (4): the first-sitting average follows, (0 + 8) / 5.
        Exec("UPDATE MARK_DiemThi SET TBCMH = 9, Diem_chu = 'A', Diem_so = 4 WHERE ID_diem = 4")
        Lop(1, NAM).TongHopDiemHocKy_NEW11(False, 1, 2, False, False, 1, NAM)
        Assert.Equal("1.6 1.6", Cac(Query("SELECT TBCHT_KY1, TBCHT_KY_Max FROM MARK_TongHopDiemKy WHERE ID_sv = 2 AND Hoc_ky = 1").Rows(0), "TBCHT_KY1", "TBCHT_KY_Max"))
    End Sub

    <Fact>
    Public Sub YearAndOtherTermSummaries()
        Seed()
        ' The year: An (4 x 3 + 3 x 2 + 2 x 2) / 7 = 3.14, Khá; the saved year row.
        Dim TongNam As DataTable = Lop(0, NAM).TongHopDiemNamHoc_NEW(0, NAM, 1, 2, False, False)
        Assert.Equal("3.14 7.4", Cac(Hang(TongNam, 1), "TBCHT", "TBCHT10"))
        Assert.Equal(7.0, Hang(TongNam, 1)("So_hoc_trinh"))
        Dim row As DataRow = Query("SELECT ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max FROM MARK_TongHopDiemNam WHERE ID_sv = 1").Rows(0)
        Assert.Equal("3 3.14 3.14", Cac(row, "ID_xep_loai", "TBCHT_KY1", "TBCHT_KY_Max"))
        ' Summed again after An's HOA is corrected to A (4): (12 + 6 + 8) / 7 = 3.71 for both.
        Exec("UPDATE MARK_DiemThi SET TBCMH = 9, Diem_chu = 'A', Diem_so = 4 WHERE ID_diem = 7")
        Lop(0, NAM).TongHopDiemNamHoc_NEW(0, NAM, 1, 2, False, False)
        Assert.Equal("3.71 3.71", Cac(Query("SELECT TBCHT_KY1, TBCHT_KY_Max FROM MARK_TongHopDiemNam WHERE ID_sv = 1").Rows(0), "TBCHT_KY1", "TBCHT_KY_Max"))
        ' The variants that save nothing.
        Dim tk As DataTable = Lop(1, NAM).TongHopDiemHocKy_New(1, 2, False, False, 1, NAM)
        Assert.Equal("3.6 7.96", Cac(Hang(tk, 1), "TBCHT", "TBCHT10"))
        Dim tl As DataTable = Lop(1, NAM).TongHopDiemHocKy_TichLuy(1, 2, False, False, 1, NAM)
        Assert.Equal("1.2 3 4.8", Cac(Hang(tl, 2), "TBCHT", "TBCTL", "TBCHK_10"))
        Assert.Equal("2 1", Cac(Hang(tl, 2), "So_tc_tichluy", "Nam_dao_tao"))
        Assert.Equal("Giỏi: 0%; Khá: 33.33%; Yếu: 66.67%", Cac(Hang(tl, 1), "Ket_qua_PL"))
        Dim kq As New Diem_Bussines()
        Assert.Equal(1, kq.Mark_TongHopDiemKy_TinhDiem("2", 1, NAM, 1, False).Rows.Count)
        Assert.Equal(1.8, CDbl(kq.Mark_TongHopDiemKy_TinhDiem("2", 1, NAM, 2, False).Rows(0)("TBCHT")), 6)
        Assert.Equal(1, kq.ThemMoi_TongHopDiemToanKhoa("1", 3, 3.14))
        Assert.Equal(3.14, Query("SELECT TBCHT_TL FROM MARK_TongHopDiemToanKhoa WHERE ID_sv = 1 AND ID_xep_loai = 3").Rows(0)(0))
        ' Cường's LY corrected to F, so every counted subject is below 1: the averages are still
        ' taken over his 5 credits (TBCTL 0, none accumulated), ranked Yếu and saved.
        Exec("UPDATE MARK_DiemThi SET TBCMH = 3, Diem_chu = 'F', Diem_so = 0 WHERE ID_diem = 6")
        Assert.Equal("0 0 2.4 5", Cac(Hang(Lop(1, NAM).TongHopDiemHocKy_NEW11(False, 1, 2, False, False, 1, NAM), 3), "TBCTL", "TBCHT", "TBCHT10", "ID_xep_loai"))
        Assert.Equal("0 0 2.4 5", Cac(Hang(Lop(0, NAM).TongHopDiemNamHoc_NEW(0, NAM, 1, 2, False, False), 3), "TBCTL", "TBCHT", "TBCHT10", "ID_xep_loai"))
        Assert.Equal("5 0", Cac(Query("SELECT ID_xep_loai, TBCHT_KY1 FROM MARK_TongHopDiemKy WHERE ID_sv = 3").Rows(0), "ID_xep_loai", "TBCHT_KY1"))
        Assert.Equal("5 0", Cac(Query("SELECT ID_xep_loai, TBCHT_KY_Max FROM MARK_TongHopDiemNam WHERE ID_sv = 3").Rows(0), "ID_xep_loai", "TBCHT_KY_Max"))
    End Sub

    <Fact>
    Public Sub CreditSummary_RetakenSubjectCountsOnceByItsBestSitting()
        Seed()
        Dim dt As DataTable = Lop(0, "").TongHopDiemTinChiTichLuy(2, False)
        ' Cường's TOAN counts once, by the retake (B, 3): (3 x 3 + 1 x 2) / 5 = 2.2 over 5 credits.
        Dim Cuong As DataRow = Hang(dt, 3)
        Assert.Equal("2.2 2.2 6.12", Cac(Cuong, "TBCTL", "TBCHT", "TBCHT10"))
        Assert.Equal("5 5", Cac(Cuong, "So_hoc_trinh_tl", "So_hoc_trinh"))
        Assert.Equal("Trung bình 7.2", Cac(Cuong, "Xep_loai", "M1"))
        Assert.Equal(2.43, Hang(dt, 2)("TBCTL"))
        Assert.Equal(1, Hang(dt, 1)("Nam_thu"))
        ' The category id and its name come from the same table, whatever the ability ranks are called.
        Exec("UPDATE MARK_XepLoai SET Xep_loai = N'Hạng' WHERE Loai = 'XepHangHocLuc'")
        Dim moi As DataTable = Lop(0, "").TongHopDiemTinChiTichLuy_New(2, False)
        Assert.Equal("3.14 7.40 3 Khá", Cac(Hang(moi, 1), "TBCHT", "TBCHT10", "ID_xep_loai", "Xep_loai"))
    End Sub

    <Fact>
    Public Sub ScoreRangeFilterIsHalfOpen()
        Seed()
        ' TBCHT: An 3.14, Bình 2.43, Cường 2.2. [2.2, 3.0) keeps Bình and Cường; [2.2, 2.43) only Cường.
        Dim bll As Diem_Bussines = Lop(0, "")
        Assert.Equal({2, 3}, bll.TongHopDiemTinChiTichLuy(2, False, 2.2, 3.0).AsEnumerable.Select(Function(r) CInt(r("ID_sv"))).OrderBy(Function(x) x).ToArray)
        Assert.Equal(3, bll.TongHopDiemTinChiTichLuy(2, False, 2.2, 2.43).Rows(0)("ID_sv"))
        Assert.Equal(1, bll.TongHopDiemTinChiTichLuy(2, False, -1, 2.43).Rows.Count)
        ' On the 10-point averages (An 7.4) and in the term summary (An 3.6, others below 2).
        Assert.Equal(1, bll.TongHopDiemTinChiTichLuy(2, False, 7, -1, True).Rows(0)("ID_sv"))
        Assert.Equal(1, Lop(1, NAM).TongHopDiemHocKy_NEW11(False, 1, 2, False, False, 1, NAM, 2).Rows.Count)
    End Sub

    <Fact>
    Public Sub TermVariantReadsTheTermNotOtherTerms()
        Seed()
        ' A later improvement sitting of Bình's TOAN in term 2 (exam 9.5, A, 4) is not part of term 1.
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so) VALUES (3, 3, 2, '" & NAM & "', 9.5, 9, 'A', 4)")
        Assert.Equal("1.8 6", Cac(Hang(Lop(1, NAM).TongHopDiemHocKy_New(2, 2, False, False, 1, NAM), 2), "TBCHT", "TBCHT10"))
        Assert.Equal("1.8 5", Cac(Hang(Lop(1, NAM).TongHopDiemHocKy_NEW11(False, 2, 2, False, True, 1, NAM), 2), "TBCHT", "T1Thi"))
        ' Nor is a sitting of the next year part of the year: its exam column keeps the year's best, 9.5.
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so) VALUES (3, 4, 1, '2021-2022', 9.8, 9.8, 'A', 4)")
        Assert.Equal("9.5", Cac(Hang(Lop(0, NAM).TongHopDiemNamHoc_NEW(0, NAM, 2, 2, False, True), 2), "T1Thi"))
    End Sub

    <Fact>
    Public Sub DistributionsCountsAndPercentages()
        Seed()
        ' An's elective SINH (group 101), kept out of accumulation, gets no column in the summary.
        Exec("INSERT INTO dmMonHoc (Ky_hieu, Ten_mon, ID_bm) VALUES ('SINH', N'Sinh', 0)")
        Exec("INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, So_hoc_trinh, Ky_thu, Nhom_tu_chon) VALUES (1, 4, 2, 1, 101)")
        Exec("INSERT INTO MARK_Diem (ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc, Tinh_tich_luy) VALUES ('P1', 1, 4, 1, 1, '" & NAM & "', 0)")
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so) VALUES (10, 1, 1, '" & NAM & "', 9, 9, 'A', 4)")
        Dim bll As Diem_Bussines = Lop(1, NAM)
        ' Per subject, over the summary's 10-point M cells: TOAN has one A and two F.
        Dim mon As DataTable = bll.PhanLoaiHocTap_Mon(bll.TongHopDiemHocKy_NEW11(False, 1, 2, False, False, 1, NAM))
        Dim Toan As DataRow = mon.Select("ID_mon = '1'")(0)
        Assert.Equal("3 1 33 2 67 ", Cac(Toan, "Tong_so", "SL1", "PT1", "SL5", "PT5", "SL2"))
        ' SINH has no column: its counts stay empty.
        Assert.Equal("  ", Cac(mon.Select("ID_mon = '4'")(0), "SL1", "SL4", "SL5"))
        ' Per class: An Xuất sắc (1), Bình and Cường Yếu (5) out of 3.
        Dim DongLop As DataRow = bll.PhanLoaiHocTap_Lop(bll.TongHopDiemHocKy_New(1, 2, False, False, 1, NAM), "1").Rows(0)
        Assert.Equal("K1 1 33 2 67", Cac(DongLop, "Ten_lop", "SL1", "PT1", "SL5", "PT5"))
        ' Saved term rows of system 1: a second class in faculty 2, a term 2 and a supplementary term.
        Exec("INSERT INTO dmKhoa (Ten_khoa) VALUES (N'Kinh tế')")
        Exec("INSERT INTO STU_Lop (Ten_lop, ID_he, ID_khoa, Ra_truong) VALUES ('K2', 1, 2, 0)")
        Exec("INSERT INTO STU_HoSoSinhVien (Ma_sv, Ho_ten, ID_lop, ID_dt) VALUES ('SV4', N'Dũng', 2, 1)")
        Exec("INSERT INTO MARK_TongHopDiemKy (ID_sv, Hoc_ky, Nam_hoc, Ky_phu, ID_xep_loai) VALUES (4, 1, '" & NAM & "', 0, 3), (1, 2, '" & NAM & "', 0, 4), (2, 2, '" & NAM & "', 1, 4)")
        Dim ky As DataTable = bll.HienThi_TELVILIOPhanLoaiKetQuaHocTap(1, NAM)
        Assert.Equal(2, ky.Rows.Count)
        Assert.Equal("1 4 1 0.25 2 0.5 ", Cac(ky.Rows(0), "Hoc_ky", "So_SV", "SL1", "PT1", "SL5", "PT5", "SL2"))
        Assert.Equal("2 1", Cac(ky.Rows(1), "Hoc_ky", "PT4"))
        Dim khoa As DataTable = bll.HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKy(1, 1, NAM)
        Assert.Equal("1 CNTT 3 0.6667", Cac(khoa.Rows(0), "ID_khoa", "Ten_khoa", "So_sv_khoa", "PT5"))
        Assert.Equal("2 1 1", Cac(khoa.Rows(1), "ID_khoa", "So_sv_khoa", "PT3"))
        ' Teaching volume per term: the credit classes the system's students registered in.
        Exec("INSERT INTO PLAN_MonTinChi_TC (Ky_dang_ky, ID_mon, Ly_thuyet, Thuc_hanh) VALUES (1, 1, 30, 15), (1, 2, 45, NULL)")
        Exec("INSERT INTO PLAN_LopTinChi_TC (ID_mon_tc, Tu_tuan, Den_tuan) VALUES (1, 1, 15), (2, 1, 15), (2, 1, 15)")
        Exec("INSERT INTO PLAN_SinhVienDangKy_TC (ID_sv, ID_lop_tc, ID_mon, Hoc_ky, Nam_hoc, Ky_phu) VALUES (1, 1, 1, 1, '" & NAM & "', 0), (2, 1, 1, 1, '" & NAM & "', 0), " &
             "(1, 2, 2, 1, '" & NAM & "', 0), (2, 3, 2, 2, '" & NAM & "', 1)")
        Dim kl As DataTable = bll.HienThi_TELVILIOPhanLoaiKetQuaHocTap_KhoiLuongGiangDay(1, NAM)
        Assert.Equal(3, kl.Rows.Count)
        Assert.Equal("1 2 2 90", Cac(kl.Rows(0), "Hoc_ky_nam", "TongSo_LopTinChi", "TongSo_HocPhan", "TongSo_Tiet"))
        Assert.Equal("2 0", Cac(kl.Rows(1), "Hoc_ky_nam", "TongSo_LopTinChi"))
        Assert.Equal("Kỳ phụ 1 45 1 1", Cac(kl.Rows(2), "Hoc_ky_nam", "TongSo_LopTinChi", "TongSo_Tiet", "SL4", "PT4"))
    End Sub

    <Fact>
    Public Sub StandingAndTranscriptsOfOneStudent()
        Seed()
        ' Cường: TOAN counts by its retake (B, 3) and LY (D, 1): (9 + 2) / 5 = 2.2 over 5 credits.
        ' The ability rank's name comes from the table of its id.
        Exec("UPDATE MARK_XepLoai SET Xep_loai = N'Hạng' WHERE Loai = 'XepHangHocLuc'")
        Dim Cuong As New Diem_Bussines("P1", "3", 1)
        Dim tk As DataRow = Cuong.BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi("3", 0, "").Rows(0)
        Assert.Equal("2.2 5 6.12", Cac(tk, "TBC_tich_luy", "So_hoc_trinh_tich_luy", "TBCHT10"))
        Assert.Equal("4 1 0", Cac(tk, "ID_xep_hang_hoc_luc", "Nam_thu", "So_mon_hoc_lai"))
        Assert.Equal("Hạng Trung bình", Cac(tk, "Xep_hang_hoc_luc", "Xep_hang_hoc_tap"))
        Dim bd As DataTable = Cuong.BangDiemSinhVienToanKhoa("3", 0, "")
        Assert.Equal(2, bd.Rows.Count)
        Assert.Equal("7.2 B 7.2", Cac(bd.Rows(0), "TBCMH", "Diem_chu", "TBCMH1"))
        ' An: the standing up to term 1 (Ky_thu of the programme) leaves HOA out: (12 + 6) / 5 = 3.6.
        Dim An As New Diem_Bussines("P1", "1", 1)
        Dim st As DataRow = An.BangTongKetDiemSinhVien("1", 1, 0, "").Rows(0)
        Assert.Equal("3.6 5 1 Hạng", Cac(st, "TBC_tich_luy", "So_hoc_trinh_tich_luy", "ID_xep_hang_hoc_luc", "Xep_hang_hoc_luc"))
        Assert.Equal(7, An.BangTongKetDiemSinhVien("1", 2, 0, "").Rows(0)("So_hoc_trinh_tich_luy"))
        Dim tn As DataRow = An.BangTongKetDiemSinhVien_TotNghiep("1").Rows(0)
        Assert.Equal("3.14 7 Khá", Cac(tn, "TBC_tich_luy", "So_hoc_trinh_tich_luy", "Xep_hang_hoc_luc"))
        ' Transcripts: every subject, a year, a term.
        Assert.Equal(3, An.BangDiemSinhVien("1", 0, "").Rows.Count)
        Assert.Equal("A True", Cac(An.BangDiemSinhVienFull("1").Rows(0), "Diem_chu", "Tich_luy"))
        Dim totnghiep As DataTable = An.BangDiemSinhVienToanKhoa_TotNghiep("1", 0, "")
        Assert.Equal("7 7.4 1", Cac(totnghiep.Rows(0), "Tong_so_TC", "TBCHT_10", "STT"))
        Assert.Equal(3, An.BangDiemSinhVienToanKhoa_HocKy("1", 0, NAM).Rows.Count)
        ' In a term the 4-point column holds the 4-point score.
        Dim ky As DataTable = An.BangDiemSinhVienToanKhoa("1", 1, NAM)
        Assert.Equal(2, ky.Rows.Count)
        Assert.Equal("TOAN 8.6 4", Cac(ky.Rows(0), "Ky_hieu", "TBCMH", "TBCMH4_2Lan"))
        Assert.Equal("4", Cac(An.BangDiemSinhVienToanKhoa_HocKy("1", 1, NAM).Rows(0), "TBCMH4_2Lan"))
        Assert.Equal(1, An.BangDiemSinhVien("1", 2, NAM).Rows.Count)
        ' A best score on a midpoint, 8.45, rounds up to 8.5 (A) like TBCMH_2Lan, in every mode of both transcripts.
        Exec("UPDATE MARK_DiemThi SET TBCMH = 8.45 WHERE ID_diem = 1")
        An = New Diem_Bussines("P1", "1", 1)
        For Each k In {(0, ""), (0, NAM), (1, NAM)}
            Assert.Equal("TOAN 8.5 A 8.5", Cac(An.BangDiemSinhVienToanKhoa("1", k.Item1, k.Item2).Rows(0), "Ky_hieu", "TBCMH", "Diem_chu", "TBCMH_2Lan"))
            Assert.Equal("TOAN 8.5 A 8.5", Cac(An.BangDiemSinhVienToanKhoa_HocKy("1", k.Item1, k.Item2).Rows(0), "Ky_hieu", "TBCMH", "Diem_chu", "TBCMH_2Lan"))
        Next
    End Sub

    <Fact>
    Public Sub DetailedTranscriptsAndTermTotals()
        Seed()
        Dim bll As New Diem_Bussines()
        ' Bình: every sitting, term by term.
        Dim ct As DataTable = bll.HienThi_ChiTietBangDiemSinhVien("P1", "2", 1)
        Assert.Equal({"LY", "TOAN", "TOAN", "HOA"}, ct.AsEnumerable.Select(Function(r) CStr(r("Ky_hieu"))).ToArray)
        Assert.Equal(5.0, ct.Rows(2)("TBCMH"))
        Assert.Equal(4, bll.HienThi_ChiTietBangDiemSinhVien_TheoKy("2").Rows.Count)
        ' Term 1 by best sittings: (5 x 3 + 7.5 x 2) / 5 = 6; on 4 points (1 x 3 + 3 x 2) / 5 = 1.8.
        Dim ky As DataTable = bll.HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy("2")
        Assert.Equal("1 5 6", Cac(ky.Rows(0), "Hoc_ky", "So_tin_chi", "TBCHT"))
        Assert.Equal(9.0, ky.Rows(1)("TBCHT"))
        Assert.Equal(1.8, bll.HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy_He4("2").Rows(0)("TBCHT"))
    End Sub
End Class
