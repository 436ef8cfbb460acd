''' <summary>Catalog and plan jobs: classes, plan grids, plan look-ups, credit classes, study periods, report notes, hashing, rights lists.</summary>
Public Class PlanTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Every plan row and week plan in these tests uses this one year.
    ''' </summary>
    Private Const NAM_HOC As String = "2024-2025"

    ''' <summary>A year's week plan: weeks 1 and 2 in term 1, week 3 in term 2.</summary>
    Private Shared Sub SeedTuan()
        ' The year plan row is inserted first so that the week rows can refer to it as ID_kh 1.
        ' The week rows get ids 1, 2 and 3, while their Tuan_thu values are 36, 37 and 2.
        Exec("INSERT INTO PLAN_KeHoachNam(Nam_hoc) VALUES ('" & NAM_HOC & "')")
        Exec("INSERT INTO PLAN_KeHoachTuan(ID_kh, Hoc_ky, Tuan_thu, Nam, Tu_ngay, Den_ngay) VALUES " &
             "(1, 1, 36, 2024, '2024-09-02', '2024-09-08'), (1, 1, 37, 2024, '2024-09-09', '2024-09-15'), (1, 2, 2, 2025, '2025-01-06', '2025-01-12')")
    End Sub

    ''' <summary>One term-1 plan of 45 periods (30 theory, 15 practice) with 4/2 placed in week 1.</summary>
    Private Shared Sub SeedKeHoachChuyenNganh()
        ' The detail row below refers to week row 1, so the week plan must exist first.
        SeedTuan()
        Exec("INSERT INTO dmMonHoc(Ky_hieu, Ten_mon) VALUES ('LT01', N'Lập trình')")
        Exec("INSERT INTO dmChuyenNganh(Chuyen_nganh) VALUES (N'CNTT')")
        Exec("INSERT INTO PLAN_KeHoachMonChuyenNganh(ID_dt, ID_chuyen_nganh, Khoa_hoc, ID_mon, Hoc_ky, Nam_hoc, So_hoc_trinh, Tong_tiet, Ly_thuyet, Thuc_hanh) " &
             "VALUES (1, 1, 2024, 1, 1, '" & NAM_HOC & "', 3, 45, 30, 15)")
        ' Week 1 takes 4 theory and 2 practice periods, which leaves 45 - 6 = 39 periods of the
        ' plan.
        Exec("INSERT INTO PLAN_KeHoachMonChuyenNganh_ChiTiet(PLAN_KeHoachMonChuyenNganh_ID, ID_kh_tuan, So_tiet_ly_thuyet, So_tiet_thuc_hanh) VALUES (1, 1, 4, 2)")
    End Sub

    ''' <summary>Two subjects of term 1; credit classes 1 (theory, classes 5 and 7), 2 (practice of 1), 3 (class 7) and 4 (class 57).</summary>
    Private Shared Sub SeedLopTinChi()
        Exec("INSERT INTO dmMonHoc(Ky_hieu, Ten_mon) VALUES ('LT01', N'Lập trình'), ('MM01', N'Mạng')")
        Exec("INSERT INTO PLAN_MonTinChi_TC(Ky_dang_ky, ID_mon, So_tin_chi, Ly_thuyet, Thuc_hanh) VALUES (1, 1, 3, 30, 15), (1, 2, 2, 20, 10)")
        ' A class with ID_lop_lt 0 is a theory class, and credit class 2 (ID_lop_lt 1) is the
        ' practice class of credit class 1. ID_lops holds a comma list, so '57' must not match
        ' class 5 or class 7.
        Exec("INSERT INTO PLAN_LopTinChi_TC(ID_mon_tc, ID_lop_lt, STT_lop, Tu_tuan, Den_tuan, ID_lops) VALUES " &
             "(1, 0, 1, 1, 15, '5,7'), (1, 1, 2, 1, 15, '7'), (2, 0, 1, 1, 15, '7'), (2, 0, 2, 1, 15, '57')")
    End Sub

    <Fact>
    Public Sub SelectAllDangHoc_GivesClassesNotGraduated()
        ' K60A has Ra_truong 1, so it is the only class left out.
        Exec("INSERT INTO STU_Lop(Ten_lop, Ra_truong) VALUES (N'K65A', 0), (N'K60A', 1), (N'K66B', 0)")
        Dim dt As DataTable = New STU_Lop_BLL().SelectAllDangHoc()
        Assert.Equal({"K65A", "K66B"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Ten_lop"))).ToArray())
    End Sub

    <Fact>
    Public Sub KeHoachMonChuyenNganh_GridShowsTermWeeksAndRemaining()
        SeedKeHoachChuyenNganh()
        ' With term 1 the grid gets one column per week row of that term: T_1 and T_2 are named by
        ' week row id, not by Tuan_thu. T_3 belongs to term 2.
        Dim dt As DataTable = New PLAN_KeHoachMonChuyenNganh_BLL(NAM_HOC, 1).DataKeHoach()
        Assert.True(dt.Columns.Contains("T_1") And dt.Columns.Contains("T_2"))
        Assert.False(dt.Columns.Contains("T_3"))
        Dim r As DataRow = dt.Rows(0)
        Assert.Equal("CNTT", CStr(r("Chuyen_nganh")))
        Assert.Equal("Lập trình", CStr(r("Ten_mon")))
        ' Hoc_ky_1 shows theory/practice of a term-1 plan. Hoc_ky_2 stays empty because the plan
        ' has no term-2 part.
        Assert.Equal("30/15", CStr(r("Hoc_ky_1")))
        Assert.Equal("", CStr(r("Hoc_ky_2")))
        Assert.Equal("39", CStr(r("Con_lai")))
        Assert.Equal("4/2", CStr(r("T_1")))
        ' Week 2 has no detail row, so its cell is DBNull rather than an empty string.
        Assert.True(IsDBNull(r("T_2")))
        ' Term 0 keeps the weeks of every term.
        Assert.True(New PLAN_KeHoachMonChuyenNganh_BLL(NAM_HOC).DataKeHoach().Columns.Contains("T_3"))
    End Sub

    <Fact>
    Public Sub KeHoachMonChuyenNganh_SetClearSave_WritesChangedWeeks()
        SeedKeHoachChuyenNganh()
        Dim bll As New PLAN_KeHoachMonChuyenNganh_BLL(NAM_HOC)
        Dim kh = bll.SelectKeHoach(1)
        ' An unknown plan id gives Nothing.
        Assert.Null(bll.SelectKeHoach(99))
        ' Puts 3 theory and 1 practice period into week row 2.
        Assert.True(bll.SetValue(kh, 2, 3, 1))
        ' Clearing week 1 gives back its 4 + 2 = 6 periods. Week 3 holds nothing, so clearing it
        ' gives 0.
        Assert.Equal(6, bll.ClearValue(kh, 1))
        Assert.Equal(0, bll.ClearValue(kh, 3))
        ' Theory 30 - 3 = 27, practice 15 - 1 = 14, total 45 - 3 - 1 = 41, now that week 1 is
        ' cleared.
        Assert.Equal(27, kh.Ly_thuyet_con_lai)
        Assert.Equal(14, kh.Thuc_hanh_con_lai)
        Assert.Equal(41, kh.Con_lai)
        ' Setting a week again gives its old periods back first.
        bll.SetValue(kh, 2, 3, 1)
        ' If the old 3/1 were not returned first, the remaining total would drop to 37.
        Assert.Equal(41, kh.Con_lai)
        Assert.True(bll.Save())
        ' Saved rows are not written again.
        bll.Save()
        Dim dt As DataTable = Query("SELECT ID_kh_tuan, So_tiet_ly_thuyet, So_tiet_thuc_hanh FROM PLAN_KeHoachMonChuyenNganh_ChiTiet ORDER BY ID_kh_tuan")
        Assert.Equal(2, dt.Rows.Count)
        ' The cleared week 1 is kept as a 0/0 row rather than deleted.
        Assert.Equal({1, 0, 0}, dt.Rows(0).ItemArray.Select(Function(x) CInt(x)).ToArray())
        Assert.Equal({2, 3, 1}, dt.Rows(1).ItemArray.Select(Function(x) CInt(x)).ToArray())
        Dim r As DataRow = New PLAN_KeHoachMonChuyenNganh_BLL(NAM_HOC, 1).DataKeHoach().Rows(0)
        Assert.Equal("41", CStr(r("Con_lai")))
        ' A stored 0/0 row shows as an empty string, where a missing row showed DBNull.
        Assert.Equal("", CStr(r("T_1")))
        Assert.Equal("3/1", CStr(r("T_2")))
    End Sub

    <Fact>
    Public Sub KeHoachMon_LookUpsAndWeeklyRowWrites()
        SeedTuan()
        Exec("INSERT INTO PLAN_KeHoachMon(ID_lop, ID_mon, Hoc_ky, Nam_hoc, Ly_thuyet, Thuc_hanh) VALUES (7, 1, 1, '" & NAM_HOC & "', 30, 15), (7, 2, 2, '" & NAM_HOC & "', 20, 10)")
        ' Only the term-1 subject of the year is returned.
        Dim mons = New PLAN_KeHoachMon_BLL().SelectByHocKyNamHoc(1, NAM_HOC)
        Assert.Equal(1, mons.Single().ID_mon)
        ' The weeks come back in seeded order, so week 2 of 2025 follows 36 and 37.
        Assert.Equal({36, 37, 2}, New PLAN_KeHoachTuan_BLL().SelectByKeHoach(1).Select(Function(x) x.Tuan_thu).ToArray())
        Dim bll As New PLAN_KehoachMonChiTiet_BLL
        Assert.True(bll.Insert(New Objects.PLAN_KehoachMonChiTiet With {.ID_kh_mon = 1, .ID_kh_tuan = 1, .So_tiet_ly_thuyet = 4, .So_tiet_thuc_hanh = 2}))
        Assert.True(bll.Insert(New Objects.PLAN_KehoachMonChiTiet With {.ID_kh_mon = 2, .ID_kh_tuan = 3, .So_tiet_ly_thuyet = 2}))
        ' The week-3 detail belongs to the term-2 subject, so only one term-1 detail is found.
        Dim ct = bll.SelectByHocKyNamHoc(1, NAM_HOC).Single()
        ct.So_tiet_ly_thuyet = 6
        Assert.True(bll.Update(ct))
        Assert.Equal(6, bll.SelectByHocKyNamHoc(1, NAM_HOC).Single().So_tiet_ly_thuyet)
    End Sub

    <Fact>
    Public Sub SelectByLopHanhChinh_ZeroesPracticeOnlyOnTheoryClassWithPracticeClass()
        SeedLopTinChi()
        ' Class 7 in term 1 matches credit classes 1 ('5,7'), 2 and 3. Class 4 ('57') does not
        ' match.
        Dim dt As DataTable = New PLAN_LopTinChi_TC_BLL().SelectByLopHanhChinh(7, 1)
        Assert.Equal({1, 2, 3}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID_lop_tc"))).ToArray())
        ' The name is the subject name, a dash, then STT_lop.
        Assert.Equal("Lập trình-1", CStr(dt.Rows(0)("Ten_lop_tc")))
        ' Credit class 1 has a practice class, so its own practice is 0 and its text reads 0/0.
        Assert.Equal(0, CInt(dt.Rows(0)("Thuc_hanh")))
        Assert.Equal("0/0", CStr(dt.Rows(0)("Thuc_hanh_text")))
        Assert.Equal(15, CInt(dt.Rows(1)("Thuc_hanh")))
        ' The text is practice over the subject's total: 15 of 30 + 15 = 45, and for the second
        ' subject 10 of 20 + 10 = 30.
        Assert.Equal("15/45", CStr(dt.Rows(1)("Thuc_hanh_text")))
        Assert.Equal("10/30", CStr(dt.Rows(2)("Thuc_hanh_text")))
    End Sub

    <Fact>
    Public Sub CreditSubjectsClassesAndExamDates_AreListedByTerm()
        Exec("INSERT INTO dmMonHoc(Ky_hieu, Ten_mon) VALUES ('LT01', N'Lập trình')")
        ' Insert returns the id of the new row, which the class insert below uses.
        Dim ID_mon_tc As Integer = New PLAN_MonTinChi_TC_BLL().Insert(New Objects.PLAN_MonTinChi_TC With {.Ky_dang_ky = 2, .ID_mon = 1, .So_tin_chi = 3, .Ly_thuyet = 30, .Thuc_hanh = 15})
        Dim mtc = New PLAN_MonTinChi_TC_BLL().SelectAllByKyDangKy(2).Single()
        Assert.Equal(ID_mon_tc, mtc.ID_mon_tc)
        Assert.Equal(15, mtc.Thuc_hanh)
        ' The subject was registered for term 2, so term 1 lists nothing.
        Assert.Empty(New PLAN_MonTinChi_TC_BLL().SelectAllByKyDangKy(1))
        Dim bll As New PLAN_LopTinChi_TC_BLL
        Dim ID_lop_tc As Integer = bll.Insert(New Objects.PLAN_LopTinChi_TC With {.ID_mon_tc = ID_mon_tc, .Tu_tuan = 1, .Den_tuan = 15, .ID_lops = "7"})
        Dim ltc = bll.SelectAllByKyDangKy(2).Single()
        Assert.Equal(ID_lop_tc, ltc.ID_lop_tc)
        Assert.Equal("7", ltc.ID_lops)
        ' Two exam plans, ID_kh 1 and 2, are set for the same credit class.
        Exec("INSERT INTO PLAN_LopTinChi_KeHoachThi(ID_kh, ID_lop_tc, Ngay_thi) VALUES (1, " & ID_lop_tc & ", '2025-01-10'), (2, " & ID_lop_tc & ", '2025-06-10')")
        Assert.Equal(New Date(2025, 1, 10), bll.SelectKeHoachThi(1).Single().Ngay_thi)
        ' Class 7 gets both exam rows. Class 5 gets none, since ID_lops is only '7'.
        Dim dt As DataTable = bll.SelectKeHoachThiByLopHanhChinh(7, 2)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(0, bll.SelectKeHoachThiByLopHanhChinh(5, 2).Rows.Count)
    End Sub

    <Fact>
    Public Sub CheckNhipHoc_InsertsDefaultPeriodOnce()
        ' Class 8 already has its own period, which must stay untouched.
        Exec("INSERT INTO PLAN_NhipHoc(ID_lop, Ky_dang_ky, Tu_tuan, Den_tuan) VALUES (8, 1, 3, 20)")
        Dim bll As New PLAN_NhipHoc_BLL
        ' Only the first call for class 7 inserts the default weeks 1 to 52. The second call finds
        ' that row and adds nothing.
        bll.CheckNhipHoc(7, 1)
        bll.CheckNhipHoc(7, 1)
        bll.CheckNhipHoc(8, 1)
        Dim dt As DataTable = Query("SELECT ID_lop, Tu_tuan, Den_tuan FROM PLAN_NhipHoc WHERE Ky_dang_ky = 1 ORDER BY ID_lop")
        Assert.Equal({7, 1, 52}, dt.Rows(0).ItemArray.Select(Function(x) CInt(x)).ToArray())
        Assert.Equal({8, 3, 20}, dt.Rows(1).ItemArray.Select(Function(x) CInt(x)).ToArray())
        Assert.Equal(2, dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub ReportView_GivesTheNoteOrEmpty()
        Exec("INSERT INTO SYS_ReportView(ReportName, ReportNote) VALUES ('rptDiem', N'Bảng điểm')")
        Dim bll As New Bussines.ReportView_BLL
        Assert.Equal("Bảng điểm", bll.LoadReportNote("rptDiem"))
        ' An unknown report gives an empty note rather than Nothing.
        Assert.Equal("", bll.LoadReportNote("rptKhac"))
        Assert.Equal(1, bll.GetReport("rptDiem").Rows.Count)
    End Sub

    <Fact>
    Public Sub XCrypto_GivesBase64OfTheAsciiHash()
        ' Each hash is taken over the ASCII bytes and returned as base64, checked against fixed
        ' strings.
        Assert.Equal("qZk+NkcGgWq6PiVxeFDCbJzQ2J0=", Bussines.XCrypto.SHA("abc"))
        Assert.Equal("kAFQmDzST7DWlj99KOF/cg==", Bussines.XCrypto.MD5("abc"))
        Assert.Equal("ungWv48Bz+pBQUDeXa4iI7ADYaOWF3qctBD/YfIAFa0=", Bussines.XCrypto.SHA256("abc"))
        ' SHA-384 gives 48 bytes, which is 64 base64 characters. SHA-512 gives 64 bytes, which is
        ' 88 characters.
        Assert.Equal(64, Bussines.XCrypto.SHA384("abc").Length)
        Assert.Equal(88, Bussines.XCrypto.SHA512("abc").Length)
        ' Non-ASCII characters hash as '?'.
        Assert.Equal(Bussines.XCrypto.SHA("?"), Bussines.XCrypto.SHA("ă"))
    End Sub

    <Fact>
    Public Sub RightsLists_AddRemoveByPosition()
        Dim lops As New UsersLopAcess_BLL
        ' After Remove(0) drops 5 by position, index 1 holds 9 and is then set to 11.
        lops.Add(5) : lops.Add(7) : lops.Add(9)
        lops.Remove(0)
        lops(1) = 11
        Assert.Equal(2, lops.Count)
        Assert.Equal({7, 11}, {lops(0), lops(1)})
        Dim quyens As New TELVILIOUsersQuyens
        Dim q As New Objects.TELVILIOUsersQuyen
        ' Removing position 0 shifts q to index 0, and Assert.Same checks that it is the same
        ' instance.
        quyens.Add(New Objects.TELVILIOUsersQuyen) : quyens.Add(q)
        quyens.Remove(0)
        Assert.Same(q, quyens(0))
        Assert.Equal(1, quyens.Count)
    End Sub
End Class
