Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Grades: exam mark sheets, the component-entry sheet and its lists, saving exam results.</summary>
Public Class GradesSheetTests
    Inherits DatabaseTest

    Private Const NAM As String = "2020-2021"

    ''' <summary>
    ''' Class 10 studies subject 1 in term 1 with components CC (attendance, 10 %) and KT (20 %) in
    ''' group 1 weighing 30 %, and BT (practice group 2) unused; letters A..F; one decimal kept.
    ''' SV01: CC 8, KT 6, sitting 1 exam 7 (6.9, C), numbers SBD01/P01.
    ''' SV02: CC 0, KT 5, sitting 1 exam 3 (3.9, F).
    ''' SV03: CC 9, KT 7, sitting 1 exam 2 (3.7, F, locked), sitting 2 exam 6 (6.5, C, Diem_so 2.37), numbers SBD32/P32.
    ''' SV04: a record whose sitting 1 is noted V (absent) with no exam; SV05: no record.
    ''' </summary>
    Private Shared Sub Seed()
        Exec("INSERT INTO dmMonHoc (Ky_hieu, Ten_mon, ID_bm) VALUES ('TOAN1', N'Toán 1', 0)")
        Exec("INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, So_hoc_trinh, Ky_thu) VALUES (1, 1, 3, 1)")
        For Each sv As String In {"'SV01', N'An'", "'SV02', N'Bình'", "'SV03', N'Cường'", "'SV04', N'Dung'", "'SV05', N'Giang'"}
            Exec("INSERT INTO STU_HoSoSinhVien (Ma_sv, Ho_ten, ID_lop, ID_dt) VALUES (" & sv & ", 10, 1)")
        Next
        Exec("INSERT INTO MARK_ThanhPhanMon (STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom) VALUES (1, 'CC', N'Chuyên cần', 10, 1, 1, N'Quá trình', 30)")
        Exec("INSERT INTO MARK_ThanhPhanMon (STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom) VALUES (2, 'KT', N'Kiểm tra', 20, 0, 1, N'Quá trình', 30)")
        Exec("INSERT INTO MARK_ThanhPhanMon (STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom) VALUES (3, 'BT', N'Bài tập', 15, 0, 2, N'Thực hành', 20)")
        For Each tp As String In {"1, 10", "2, 20"}
            Exec("INSERT INTO MARK_ThanhPhanMon_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom) VALUES ('P1', 1, '" & NAM & "', 10, 1, " & tp & ", 1, 30)")
        Next
        For Each qd As String In {"1, 'A', 8.5, 10, 4", "2, 'B', 7.0, 8.4, 3", "3, 'C', 5.5, 6.9, 2", "4, 'D', 4.0, 5.4, 1", "5, 'F', 0, 3.9, 0"}
            Exec("INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Diem_chu, Tu_diem, Den_diem, Diem_so) VALUES (" & qd & ")")
        Next
        Exec("INSERT INTO SYS_ThamSoHeThong (Ten_tham_so, Gia_tri, Active) VALUES ('Lam_tron_TBCMH', 1, 1)")
        For sv As Integer = 1 To 4
            Exec("INSERT INTO MARK_Diem (ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES ('P1', " & sv & ", 1, 1, 1, '" & NAM & "')")
        Next
        For Each tp As String In {"1, 1, 10, 8", "1, 2, 20, 6", "2, 1, 10, 0", "2, 2, 20, 5", "3, 1, 10, 9", "3, 2, 20, 7"}
            Exec("INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Ty_le, Diem, Nhom, Ty_le_nhom, Hoc_ky, Nam_hoc) VALUES (" & tp & ", 1, 30, 1, '" & NAM & "')")
        Next
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so, So_bao_danh, So_phach) VALUES (1, 1, 1, '" & NAM & "', 7, 6.9, 'C', 2, 'SBD01', 'P01')")
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so) VALUES (2, 1, 1, '" & NAM & "', 3, 3.9, 'F', 0)")
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so, Locked) VALUES (3, 1, 1, '" & NAM & "', 2, 3.7, 'F', 0, 1)")
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so, So_bao_danh, So_phach) VALUES (3, 2, 1, '" & NAM & "', 6, 6.5, 'C', 2.37, 'SBD32', 'P32')")
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Ghi_chu) VALUES (4, 1, 1, '" & NAM & "', 'V')")
    End Sub

    Private Shared Function DanhSachSinhVien() As DataTable
        Return Query("SELECT ID_sv, Ma_sv, Ho_ten, 6 - ID_sv AS OrderBy, CASE WHEN ID_sv IN (2, 5) THEN 0 ELSE 9 END AS ID_bien_lai FROM STU_HoSoSinhVien ORDER BY ID_sv")
    End Function
    ''' <summary>The sheet context of subject 1 for class 10, as a mark-entry screen opens it.</summary>
    Private Shared Function Mon(Optional ByVal Sua As String = "") As Diem_Bussines
        Seed()
        If Sua <> "" Then Exec(Sua)
        Return New Diem_Bussines("P1", 1, NAM, 1, "10", DanhSachSinhVien())
    End Function
    Private Shared Function Dong(ByVal dt As DataTable, ByVal ID_sv As Integer) As DataRow
        Return dt.Select("ID_sv = " & ID_sv)(0)
    End Function
    Private Shared Function Cac_sv(ByVal dt As DataTable) As String
        Return String.Join(",", dt.AsEnumerable.Select(Function(r) r("ID_sv").ToString))
    End Function
    ''' <summary>The named cells of a row as text, joined by "|".</summary>
    Private Shared Function V(ByVal r As DataRow, ByVal ParamArray Cot() As String) As String
        Return String.Join("|", Cot.Select(Function(c) Convert.ToString(r(c), Globalization.CultureInfo.InvariantCulture)))
    End Function
    Private Shared Function Lan(ByVal ID_diem As Integer, ByVal Lan_thi As Integer) As DataRow
        Return Query("SELECT Diem_thi, TBCMH, Diem_chu, Diem_so, Ghi_chu FROM MARK_DiemThi WHERE ID_diem = " & ID_diem & " AND Lan_thi = " & Lan_thi).Rows(0)
    End Function

    <Fact>
    Public Sub FirstSittingSheet_AveragesLettersNotesAndTotals()
        Dim bll As Diem_Bussines = Mon()
        Dim dt As DataTable = bll.DanhSachDiemThiLan1(1, 1, NAM, False)
        Assert.Equal(1, bll.dtNhom.Rows.Count)
        Dim r As DataRow = Dong(dt, 1)
        Assert.Equal("8|6", V(r, "CC", "KT"))
        ' Group 1: (8 x 10 + 6 x 20) / 30; the component-only average weighs both alike.
        Assert.Equal(6.7, r("Nhom1"))
        Assert.Equal("7.0|7.0|6.9|C", V(r, "TBCBP", "Diem_thi", "TBCMH", "Diem_chu"))
        Assert.Equal("SBD01|P01|1", V(r, "So_bao_danh1", "So_phach1", "STT"))
        ' An attendance mark of 0 notes the student K; SV04 keeps its V; SV05 has nothing.
        Assert.Equal("K", V(Dong(dt, 2), "Ghi_chu"))
        Assert.Equal("V", V(Dong(dt, 4), "Ghi_chu"))
        Assert.True(IsDBNull(Dong(dt, 4)("Diem_thi")))
        Assert.Equal("", V(Dong(dt, 5), "Diem_chu"))
        Assert.Equal("True", V(Dong(dt, 3), "Locked"))
        Dim t As DataRow = dt.Rows(4)
        Assert.Equal("5|3|2|3|0|1|0", V(t, "Tong_SV", "Tong_SV_Dat", "Tong_SV_KhongDat", "Tong_SV_Du_DKDT", "Tong_SV_KoDu_DKDT", "Tong_SV_VangThi_KoPhep", "Tong_SV_X"))
    End Sub

    <Fact>
    Public Sub RetakeSheet_KeepsCandidatesOfSittingN()
        Dim dt As DataTable = Mon().DanhSachDiemThiLan(2, 1, -1, 1, NAM)
        Assert.Equal("2,3", Cac_sv(dt))
        Dim r As DataRow = Dong(dt, 3)
        Assert.Equal("6|6.5|2.4", V(r, "Diem_thi", "TBCMH", "Diem_so"))
        Assert.Equal("C|SBD32|P32|1|2", V(r, "Diem_chu", "So_bao_danh1", "So_phach1", "idx_diem_thi", "STT"))
        Assert.Equal("2", V(dt.Rows(1), "Tong_SV_X"))
        Assert.Equal(DataRowState.Unchanged, dt.Rows(0).RowState)
    End Sub

    <Fact>
    Public Sub RetakeCandidatesFollowFillKyHieuDiem()
        ' SV01 passed sitting 1 with C (6.9); SV02 and SV03 failed it.
        Dim bll As Diem_Bussines = Mon()
        Dim Fill() As Integer = {-1, 0, 1, 2, 3}
        Dim sv() As String = {"2,3", "1,2,3", "1,2,3", "2,3", "2,3"}
        For i As Integer = 0 To Fill.Length - 1
            Assert.Equal(sv(i), Cac_sv(bll.DanhSachDiemThiLan(2, 1, Fill(i), 1, NAM)))
        Next
        ' A rule outside -1..3 still keeps a record whose lowest sitting failed.
        Assert.Equal("2,3", Cac_sv(bll.DanhSachDiemThiLan(2, 1, 9, 1, NAM)))
        ' The sheet of sitting 1 keeps the term's records and the students without one, with that sitting's numbers.
        Dim dt As DataTable = bll.DanhSachDiemThiLan(1, 1, -1, 1, NAM)
        Assert.Equal("1,2,3,4,5", Cac_sv(dt))
        Assert.Equal("SBD01", V(Dong(dt, 1), "So_bao_danh1"))
    End Sub

    <Fact>
    Public Sub RetakeSheetOfTheSupplementaryTermPointsAtItsSitting()
        Dim bll As Diem_Bussines = Mon("UPDATE MARK_DiemThi SET Ky_phu = 1 WHERE ID_diem = 3")
        Dim dt As DataTable = bll.DanhSachDiemThiLan(2, 1, -1, 1, NAM, False, True)
        Dim r As DataRow = Dong(dt, 3)
        Assert.Equal("6|1", V(r, "Diem_thi", "idx_diem_thi"))
        ' The improvement, exam-organisation and older sheets read SV03's marks of that term too.
        Assert.Equal("6|6.5|C|1", V(Dong(bll.DanhSachDiemThiCaiThien(1, True), 3), "Diem_thi", "TBCMH", "Diem_chu", "idx_diem_thi"))
        Assert.Equal("2|3.7|F|True|0", V(Dong(bll.DanhSachDiemThiLan1_ToChucThi(1, 1, NAM, True), 3), "Diem_thi", "TBCMH", "Diem_chu", "Locked", "idx_diem_thi"))
        Assert.Equal("2|3.7|F|True|0", V(Dong(bll.DanhSachDiemThiLan1_Sai(1, True, 1, NAM, True), 3), "Diem_thi", "TBCMH", "Diem_chu", "Locked", "idx_diem_thi"))
    End Sub

    <Fact>
    Public Sub ImprovementExamOrganisationAndOldSheets()
        Dim bll As Diem_Bussines = Mon()
        Dim ct As DataTable = bll.DanhSachDiemThiCaiThien(1, False)
        Assert.Equal("6|6.5|C", V(Dong(ct, 3), "Diem_thi", "TBCMH", "Diem_chu"))
        Assert.True(IsDBNull(Dong(ct, 1)("Diem_thi")))
        Assert.Equal("4|0", V(ct.Rows(4), "Tong_SV_Du_DKDT", "Tong_SV_KoDu_DKDT"))
        ' Exam organisation: rows in OrderBy order, a column for every component, only used ones filled.
        Dim tc As DataTable = bll.DanhSachDiemThiLan1_ToChucThi(1, 1, NAM, False)
        Assert.Equal("5,4,3,2,1", Cac_sv(tc))
        Assert.Equal("8||C|7", V(Dong(tc, 1), "CC", "BT", "Diem_chu", "Diem_thi"))
        ' The older first-sitting sheet lists every student with the marks of sitting 1.
        Dim sai As DataTable = bll.DanhSachDiemThiLan1_Sai(1, True, 1, NAM, False)
        Assert.Equal("1,2,3,4,5", Cac_sv(sai))
        Assert.Equal("SV01|An|8|C|6.9", V(Dong(sai, 1), "Ma_sv", "Ho_ten", "CC", "Diem_chu", "TBCMH"))
    End Sub

    <Fact>
    Public Sub ComponentEntrySheet_GroupAveragesAndOwedFees()
        Dim dt As DataTable = Mon("UPDATE MARK_DiemThanhPhan SET Locked = 1 WHERE ID_diem = 3").DanhSachDiemThanhPhan(1, 1, NAM, False, False)
        Dim r As DataRow = Dong(dt, 1)
        Assert.Equal("8|6|6.7|7||1|0", V(r, "CC", "KT", "Nhom1", "TBCBP", "Ly_do", "ID_diem", "Locked"))
        Assert.Equal("1", V(Dong(dt, 3), "Locked"))
        ' Unpaid fees (receipt 0) and an attendance mark of 0 are the reasons shown.
        Assert.Equal("Nợ học phí, Điểm CC=0", V(Dong(dt, 2), "Ly_do"))
        Assert.Equal("Nợ học phí", V(Dong(dt, 5), "Ly_do"))
        Assert.Equal("", V(Dong(dt, 4), "TBCBP"))
        Assert.Equal("12345", String.Join("", dt.AsEnumerable.Select(Function(x) x("STT"))))
    End Sub

    <Fact>
    Public Sub AttendanceZeroAloneIsNotedCC0()
        Dim dt As DataTable = Mon("UPDATE MARK_DiemThanhPhan SET Diem = 0 WHERE ID_diem = 1 AND ID_thanh_phan = 1").DanhSachDiemThanhPhan(1, 1, NAM, False, False)
        Assert.Equal("CC=0", V(Dong(dt, 1), "Ly_do"))
        Assert.Equal("4", V(Dong(dt, 1), "Nhom1"))
    End Sub

    <Fact>
    Public Sub ComponentSubjectAndLetterLists()
        Dim bll As Diem_Bussines = Mon()
        Dim tp As DataTable = bll.DanhSachThanhPhan(False)
        Assert.Equal("CC,KT,BT", String.Join(",", tp.AsEnumerable.Select(Function(x) x("Ky_hieu"))))
        Assert.Equal({True, True, False}, tp.AsEnumerable.Select(Function(x) CBool(x("Chon"))).ToArray)
        ' Practice subjects list only the practice group, at a group weight of 100.
        Dim th As DataTable = bll.DanhSachThanhPhan(True)
        Assert.Equal(1, th.Rows.Count)
        Assert.Equal("BT|100", V(th.Rows(0), "Ky_hieu", "Ty_le_nhom"))
        Assert.Equal("CC,KT", String.Join(",", bll.DanhSachThanhPhanChon.AsEnumerable.Select(Function(x) x("Ky_hieu"))))
        Assert.Equal(",A,B,C,D,F", String.Join(",", bll.HienThi_TELVILIODiem_chu.AsEnumerable.Select(Function(x) x("Diem_chu"))))
        Dim mh As DataTable = New Diem_Bussines("P1", 0, 1, NAM, "10", 1, DanhSachSinhVien()).DanhSachMonHoc
        Assert.Equal(1, mh.Rows.Count)
        Assert.Equal("1|TOAN1|Toán 1|3", V(mh.Rows(0), "ID_mon", "Ky_hieu", "Ten_mon", "So_hoc_trinh"))
    End Sub

    <Fact>
    Public Sub SaveSitting_WritesMarkLetterAverage_LockedUntouched()
        Dim bll As Diem_Bussines = Mon()
        Dim dt As DataTable = bll.DanhSachDiemThiLan1(1, 1, NAM, False)
        ' The screen writes the entered exam marks onto the records the sheet points at.
        bll(Dong(dt, 1)("idx_diem")).dsDiemThi(Dong(dt, 1)("idx_diem_thi")).Diem_thi = 9
        bll(Dong(dt, 3)("idx_diem")).dsDiemThi(Dong(dt, 3)("idx_diem_thi")).Diem_thi = 10
        bll.LuuDiemThi(1, 1, NAM, dt.DefaultView, False, False)
        ' (8 x 10 + 6 x 20 + 9 x 70) / 100 = 8.3: a B.
        Assert.Equal("9|8.3|B|", V(Lan(1, 1), "Diem_thi", "TBCMH", "Diem_chu", "Ghi_chu"))
        Assert.Equal("2|3.7|F|", V(Lan(3, 1), "Diem_thi", "TBCMH", "Diem_chu", "Ghi_chu"))
        ' A student not on the sheet is not saved.
        bll(Dong(dt, 1)("idx_diem")).dsDiemThi(0).Diem_thi = 4
        dt.Rows.Remove(Dong(dt, 1))
        bll.LuuDiemThi(1, 1, NAM, dt.DefaultView, False, False)
        Assert.Equal("9", V(Lan(1, 1), "Diem_thi"))
        ' A save in the supplementary term, where no sitting is stored yet, leaves the main term's sittings alone.
        Call New Diem_Bussines("P1", 1, NAM, 1, "10", DanhSachSinhVien()).LuuDiemThi(1, 1, NAM, DanhSachSinhVien().DefaultView, True, False)
        Assert.Equal("9|8.3|B|", V(Lan(1, 1), "Diem_thi", "TBCMH", "Diem_chu", "Ghi_chu"))
    End Sub

    <Fact>
    Public Sub SaveSitting_Stores4PointScoreOfTheNewLetter()
        Dim bll As Diem_Bussines = Mon()
        ' SV01's exam raised from 7 to 8: (8 x 10 + 6 x 20 + 8 x 70) / 100 = 7.6, a B, worth 3 (not the C's 2).
        bll(0).dsDiemThi(0).Diem_thi = 8
        bll.LuuDiemThi(1, 1, NAM, DanhSachSinhVien().DefaultView, False, False)
        Assert.Equal("8|7.6|B|3", V(Lan(1, 1), "Diem_thi", "TBCMH", "Diem_chu", "Diem_so"))
        ' A new sitting 2 scored 10: 9, an A, worth 4.
        bll(0).dsDiemThi.Add(New TELVILIODiemThi With {.Lan_thi = 2, .Hoc_ky_thi = 1, .Nam_hoc_thi = NAM, .Diem_thi = 10})
        bll.LuuDiemThi(2, 1, NAM, DanhSachSinhVien().DefaultView, False, False)
        Assert.Equal("10|9|A|4", V(Lan(1, 2), "Diem_thi", "TBCMH", "Diem_chu", "Diem_so"))
    End Sub

    <Fact>
    Public Sub SaveSitting_NewRecordAndTheAbsenceNote()
        Dim bll As Diem_Bussines = Mon()
        ' SV02 misses the exam: the sitting keeps its X, with exam 0 and an F.
        bll(bll.Tim_idx("2", 1)).dsDiemThi(0).Diem_thi = -1
        ' SV05 gets a first record and sitting.
        Dim d As New TELVILIODiem With {.ID_dv = "P1", .ID_sv = "5", .ID_mon = 1, .ID_dt = 1, .Hoc_ky = 1, .Nam_hoc = NAM, .Tinh_tich_luy = True}
        d.dsDiemThi.Add(New TELVILIODiemThi With {.Lan_thi = 1, .Hoc_ky_thi = 1, .Nam_hoc_thi = NAM, .Diem_thi = 6})
        bll.Add(d)
        bll.LuuDiemThi(1, 1, NAM, DanhSachSinhVien().DefaultView, False, False)
        Assert.Equal("0|0|F|X", V(Lan(2, 1), "Diem_thi", "TBCMH", "Diem_chu", "Ghi_chu"))
        Assert.Equal(5, d.ID_diem)
        ' With its components still unmarked, the exam alone gives the average and the sitting is noted I.
        Assert.Equal("6|6||I", V(Lan(5, 1), "Diem_thi", "TBCMH", "Diem_chu", "Ghi_chu"))
    End Sub

    <Fact>
    Public Sub SaveSitting_VCGradedFromTheExam_ForACertificateSubjectToo()
        ' No component chosen for the class: a VC sitting of a certificate subject is graded from its exam alone.
        Dim bll As Diem_Bussines = Mon("DELETE FROM MARK_ThanhPhanMon_Lop")
        bll(0).dsDiemThi(0).Ghi_chu = "VC"
        bll.LuuDiemThi(1, 1, NAM, DanhSachSinhVien().DefaultView, False, True)
        Assert.Equal("7|7|B|VC", V(Lan(1, 1), "Diem_thi", "TBCMH", "Diem_chu", "Ghi_chu"))
    End Sub

    <Fact>
    Public Sub SaveImprovementSittingAndImport()
        Dim bll As Diem_Bussines = Mon()
        ' Improvement (NC) on SV01: sitting 2 scored 3 is below sitting 1 (7), so the two are averaged:
        ' (200 + 5 x 70) / 100 = 5.5, a C.
        bll(0).dsDiemThi.Add(New TELVILIODiemThi With {.Lan_thi = 2, .Hoc_ky_thi = 1, .Nam_hoc_thi = NAM, .Diem_thi = 3, .Ghi_chu = "NC"})
        Dim dt As DataTable = DanhSachSinhVien()
        dt.DefaultView.RowFilter = "ID_sv = 1"
        bll.LuuDiemThi_CaiThien(2, dt.DefaultView.ToTable.DefaultView, False, False)
        Assert.Equal("3|5.5|C|NC", V(Lan(1, 2), "Diem_thi", "TBCMH", "Diem_chu", "Ghi_chu"))
        ' Import: every loaded record; an R letter is kept; a locked sitting stays.
        bll = New Diem_Bussines("P1", 1, NAM, 1, "10", DanhSachSinhVien())
        bll(0).dsDiemThi(0).Diem_thi = 9
        bll(1).dsDiemThi(0).Diem_chu = "R"
        bll(2).dsDiemThi(0).Diem_thi = 10
        bll.LuuDiemThi_ImportExcel(1, 1, NAM, False)
        Assert.Equal("9|8.3|B|", V(Lan(1, 1), "Diem_thi", "TBCMH", "Diem_chu", "Ghi_chu"))
        Assert.Equal("R", V(Lan(2, 1), "Diem_chu"))
        Assert.Equal("2", V(Lan(3, 1), "Diem_thi"))
        ' Import into the supplementary term: SV01 gets a sitting there; the regular one stays as it was.
        bll.LuuDiemThi_ImportExcel(1, 1, NAM, True)
        Assert.Equal("False:9|8.3|B,True:||X", String.Join(",", Query("SELECT Ky_phu, Diem_thi, TBCMH, Diem_chu FROM MARK_DiemThi WHERE ID_diem = 1 AND Lan_thi = 1 ORDER BY Ky_phu").AsEnumerable.Select(Function(r) r(0).ToString & ":" & V(r, "Diem_thi", "TBCMH", "Diem_chu"))))
        ' As in LuuDiemThi, a supplementary-term save leaves the main term's sitting alone.
        Call New Diem_Bussines("P1", 1, NAM, 1, "10", DanhSachSinhVien()).LuuDiemThi_CaiThien(1, DanhSachSinhVien().DefaultView, True, False)
        Assert.Equal("9|8.3|B|", V(Lan(1, 1), "Diem_thi", "TBCMH", "Diem_chu", "Ghi_chu"))
    End Sub
End Class
