Imports TELVILIO.Bussines

''' <summary>Teaching sessions and credit classes.</summary>
Public Class SessionTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Term 1 = semester 1 of 2024-2025: weeks 36, 37, 38 of 2024 and week 1 of 2025 (period weeks
    ''' 1-4). Class 1 (weeks 36-38 of 2024, lecturer 1) has three sessions, the third on day 9; class
    ''' 2 (week 1 of 2025) has one unplaced session.
    ''' </summary>
    Private Shared Sub Seed()
        Exec("INSERT INTO dmMonHoc(Ky_hieu, Ten_mon) VALUES (N'GT1', N'Giai tich')")
        Exec("INSERT INTO dmGiaoVien(Ma_cb, Ho_ten) VALUES (N'GV01', N'Nguyen Van A'), (N'GV02', N'Tran Thi B')")
        Exec("INSERT INTO dmPhong(So_phong) VALUES (N'A101')")
        Exec("INSERT INTO PLAN_KeHoachNam(Nam_hoc) VALUES (N'2024-2025')")
        Exec("INSERT INTO PLAN_HocKyDangKy_TC(Hoc_ky, Nam_hoc) VALUES (1, N'2024-2025')")
        ' Week rows go in out of order (37 before 36) and include a term-2 row. Period weeks 1-4
        ' of term 1 must therefore come from the term's own rows in calendar order: 36, 37 and 38
        ' of 2024, then week 1 of 2025.
        Exec("INSERT INTO PLAN_KeHoachTuan(ID_kh, Hoc_ky, Tuan_thu, Nam, Tu_ngay, Den_ngay) VALUES " &
             "(1, 1, 37, 2024, '2024-09-09', '2024-09-15'), (1, 1, 36, 2024, '2024-09-02', '2024-09-08'), " &
             "(1, 1, 38, 2024, '2024-09-16', '2024-09-22'), (1, 1, 1, 2025, '2024-12-30', '2025-01-05'), " &
             "(1, 2, 5, 2025, '2025-01-27', '2025-02-02')")
        Exec("INSERT INTO PLAN_MonTinChi_TC(Ky_dang_ky, ID_mon, So_tin_chi) VALUES (1, 1, 3)")
        ' Class 1 carries programmes '5,7' and student classes '11,12', which the loads split into
        ' integer lists. Class 2's empty ID_lops string loads as well.
        Exec("INSERT INTO PLAN_LopTinChi_TC(ID_mon_tc, STT_lop, ID_cb, So_sv_min, So_sv_max, Tu_tuan, Den_tuan, Tu_nam, Den_nam, So_tiet_tuan, ID_dts, ID_lops) VALUES " &
             "(1, 1, 1, 10, 40, 36, 38, 2024, 2024, 10, '5,7', '11,12'), (1, 2, 2, 10, 30, 1, 1, 2025, 2025, 5, '7', '')")
        ' Sessions get IDs 1-4 in this order. Session 1 is day 0 from period 0 over weeks 37-38,
        ' and session 2 is day 2 from period 5. Session 3 has day 9, no room and a NULL lecturer.
        ' Session 4 is class 2's session, with day and period -1.
        Exec("INSERT INTO PLAN_SuKienTinChi_TC(ID_lop_tc, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan, Tu_nam, Den_nam) VALUES " &
             "(1, 0, 0, 5, 1, 1, 1, 37, 38, 2024, 2024), (1, 2, 5, 2, 1, 1, 1, 36, 38, 2024, 2024), " &
             "(1, 9, 0, 5, 0, NULL, 1, 36, 36, 2024, 2024), (2, -1, -1, 5, 0, 2, 0, 1, 1, 2025, 2025)")
    End Sub

    <Fact>
    Public Sub TermSessions_LoadAndQuery()
        Seed()
        Exec("INSERT INTO PLAN_LichThi_TC(Ky_dang_ky, ID_phong, Ngay_thi, Thu, Tu_tiet, Den_tiet, ID_cb_coi_thi1) VALUES (1, 1, '2024-09-10', 1, 0, 2, 1)")
        Exec("INSERT INTO PLAN_MuonPhong(Ky_dang_ky, ID_phong, Thu, Ngay_muon, Ngay_tra, Tiet_bat_dau, Tiet_ket_thuc) VALUES (1, 1, 3, '2024-09-01', '2024-09-30', 0, 4), (2, 1, 3, '2025-09-01', '2025-09-30', 0, 4)")
        ' Given only the term, the workspace loads every session of term 1, placed or not, with
        ' lecturer, room and class names joined in.
        Dim bll As New SuKien_TinChi_SYVEREL(1)
        Assert.Equal(4, bll.GetListSuKien().Count)
        ' Class 1's sessions come back by starting week: sessions 2 and 3 start in week 36,
        ' session 1 in week 37.
        Assert.Equal({2, 3, 1}, bll.GetListSuKienTheoLopTinChi(1).Select(Function(x) x.ID))
        Dim sk As Su_kienModel = bll.GetListSuKien().First(Function(x) x.ID = 1)
        ' ID_cb is kept as text. The class name is the subject name and STT_lop joined by a dash.
        Assert.Equal({"Nguyen Van A", "GV01", "A101", "Giai tich-1", "1"}, {sk.Ho_ten, sk.Ma_cb, sk.So_phong, sk.Ten_lop_tc, sk.ID_cb})
        Assert.Equal({11, 12}, sk.ID_lops)
        ' With only the term given, the period-week fields keep the calendar weeks 37 and 38, not
        ' period weeks 2 and 3.
        Assert.Equal({37, 38}, {sk.Tu_tuan_trong_dot, sk.Den_tuan_trong_dot})
        ' Stored periods count from 0 but are shown from 1, so Tiet 0 with So_tiet 5 reads as
        ' periods 1-5.
        Assert.Equal("Tiết 1-5, P.A101 (Tuần 37-38)", sk.LichHoc)
        Assert.Equal({4}, bll.GetListSuKienGiaoVien("2").Select(Function(x) x.ID))
        ' An empty lecturer key picks session 3, the one whose ID_cb is NULL.
        Assert.Equal({3}, bll.GetListSuKienGiaoVien("").Select(Function(x) x.ID))
        ' By default all three of class 1's sessions count. True counts the two placed ones and
        ' False the single unplaced one, session 3. Its day 9 makes it load as unplaced even
        ' though its Da_xep_lich is 1.
        Assert.Equal({3, 2, 1}, {bll.SoSuKienDataoCuaLopTinChi(1), bll.SoSuKienDataoCuaLopTinChi(1, True), bll.SoSuKienDataoCuaLopTinChi(1, False)})
        Assert.Equal(2, CInt(Assert.Single(bll.GetLichThi().Rows)("Den_tiet")))
        ' Only the loan under Ky_dang_ky 1 belongs to term 1.
        Assert.Single(bll.GetLichMuonPhong().Rows)

        ' Weeks 37-38 keep sessions 1 (37-38) and 2 (36-38), which overlap the range. They drop
        ' session 3 (week 36 only) and session 4 (2025). The IDs are sorted because their order is
        ' not fixed.
        Assert.Equal({1, 2}, New SuKien_TinChi_SYVEREL(1, 37, 38).GetListSuKien().Select(Function(x) x.ID).OrderBy(Function(x) x))
        Assert.Equal({4}, New SuKien_TinChi_SYVEREL(1, 2025, 2025, 1, 1).GetListSuKien().Select(Function(x) x.ID))
    End Sub

    ''' <summary>A caller's table in the shape the loads return.</summary>
    Private Shared Function SessionTable(ParamArray rows()() As Object) As DataTable
        Dim dt As New DataTable
        ' The columns get no type, so every cell is held as a string and the constructor has to
        ' read flags and numbers from text.
        For Each c As String In {"ID_lop_tc", "ID", "Thu", "Tiet", "ID_phong", "So_tiet", "ID_mon", "ID_cb", "So_phong", "Tu_tuan", "Den_tuan", "Ten_lop_tc", "Ho_ten", "isMonChung", "Da_xep_lich"}
            dt.Columns.Add(c)
        Next
        For Each r As Object() In rows
            dt.Rows.Add(r)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub ASessionOutsideTheDaysAndPeriods_LoadsAsUnplaced()
        ' Days 0-6 and periods 0-15 are in range, so row 1 (day 6, period 15, flag set) loads as
        ' placed. Day 7, period 16 and day -1 load as unplaced. Row 4 is in range, but its flag is
        ' False.
        Dim dt As DataTable = SessionTable(
            New Object() {1, 1, 6, 15, 0, 1, 1, "", "", 1, 1, "", "", False, True},
            New Object() {1, 2, 7, 0, 0, 1, 1, "", "", 1, 1, "", "", False, True},
            New Object() {1, 3, 0, 16, 0, 1, 1, "", "", 1, 1, "", "", False, True},
            New Object() {1, 4, 0, 0, 0, 1, 1, "", "", 1, 1, "", "", False, False},
            New Object() {1, 5, -1, 3, 0, 1, 1, "", "", 1, 1, "", "", False, True})
        Dim bll As New SuKien_TinChi_SYVEREL(dt, 1, 1, 1)
        Assert.Equal({True, False, False, True, False}, bll.GetListSuKien().Select(Function(x) x.isXep))
    End Sub

    <Fact>
    Public Sub ARowWithNullFlags_Loads_ATableLackingAColumn_Throws()
        Dim dt As DataTable = SessionTable(
            New Object() {1, 1, 0, 0, 0, 1, 1, "", "", 1, 1, "", "", False, True},
            New Object() {1, 2, 0, 0, 0, 1, 1, "", "", 1, 1, "", "", DBNull.Value, DBNull.Value},
            New Object() {1, 3, 0, 0, 0, 1, 1, "", "", 1, 1, "", "", False, True})
        ' A row whose isMonChung and Da_xep_lich are DBNull still loads, and the table order is
        ' kept.
        Assert.Equal({1, 2, 3}, New SuKien_TinChi_SYVEREL(dt, 1, 1, 1).GetListSuKien().Select(Function(x) x.ID))
        dt.Columns.Remove("Ho_ten")
        ' Reading a DataRow by a column name the table lacks raises ArgumentException, and the
        ' constructor lets it through.
        Assert.Throws(Of ArgumentException)(Function() New SuKien_TinChi_SYVEREL(dt, 1, 1, 1))
    End Sub

    <Fact>
    Public Sub CalendarWeeks_AndWeeksOfThePeriod_MapBothWays()
        Seed()
        Dim bll As New SuKien_TinChi_SYVEREL(1)
        ' Period week 1 maps to 36, week 2 to 37 and week 4 to week 1 of 2025. Week 5 lies past
        ' the four weeks of term 1 and maps to 0; term 2's week 5 is never counted.
        Assert.Equal({36, 37, 1, 0}, {bll.ConvertToTuanInDB(1), bll.ConvertToTuanInDB(2), bll.ConvertToTuanInDB(4), bll.ConvertToTuanInDB(5)})
        Dim sk As New Su_kienModel With {.Tu_tuan_trong_dot = 3, .Den_tuan_trong_dot = 4, .Tu_nam = 2024, .Den_nam = 2025}
        ' The model overload rewrites Tu_tuan and Den_tuan in place from the period weeks, so 3
        ' and 4 become 38 and 1.
        bll.ConvertToTuanInDB(sk)
        Assert.Equal({38, 1}, {sk.Tu_tuan, sk.Den_tuan})

        Dim pcq As New SuKien_TinChi_SYVEREL()
        pcq.AddSuKien(New Su_kienModel With {.Tu_tuan = 37, .Tu_nam = 2024, .Den_tuan = 1, .Den_nam = 2025})
        ' FillTuanTrongDotPCQ matches each added session's calendar weeks and years against term 1
        ' to fill its period weeks.
        pcq.FillTuanTrongDotPCQ(1)
        Dim loaded As Su_kienModel = pcq.GetListSuKien()(0)
        ' Week 37 of 2024 is the term's second week, and week 1 of 2025 its fourth.
        Assert.Equal({2, 4}, {loaded.Tu_tuan_trong_dot, loaded.Den_tuan_trong_dot})
        sk = New Su_kienModel With {.Tu_tuan_trong_dot = 1, .Den_tuan_trong_dot = 3, .Tu_nam = 2024, .Den_nam = 2024}
        pcq.ConvertToTuanPCQInDB(sk)
        Assert.Equal({36, 38}, {sk.Tu_tuan, sk.Den_tuan})

        Dim ltc As New LopTinChi_SYVEREL(1, 36, 38)
        Dim lop As LopTinChiModel = Assert.Single(ltc.GetListLopTinChi())
        Assert.Equal({36, 38}, {lop.Tu_tuan_trong_dot, lop.Den_tuan_trong_dot})
        lop.Tu_tuan_trong_dot = 2
        lop.Den_tuan_trong_dot = 4
        ' Period weeks 2 and 4 of the class become calendar weeks 37 and 1.
        ltc.ConvertToTuanInDB(lop)
        Assert.Equal({37, 1}, {lop.Tu_tuan, lop.Den_tuan})
    End Sub

    <Fact>
    Public Sub PeriodWeeks_AreMatchedOnTheYearAsWellAsTheWeek()
        Seed()
        Dim pcq As New SuKien_TinChi_SYVEREL()
        pcq.AddSuKien(New Su_kienModel With {.Tu_tuan = 1, .Tu_nam = 2024, .Den_tuan = 1, .Den_nam = 2024})
        pcq.AddSuKien(New Su_kienModel With {.Tu_tuan = 1, .Tu_nam = 2025, .Den_tuan = 1, .Den_nam = 2025})
        pcq.FillTuanTrongDotPCQ(1)
        ' Week 1 of 2024 matches no week of the term and gets 0. Week 1 of 2025 is period week 4.
        Assert.Equal({0, 4}, pcq.GetListSuKien().Select(Function(x) x.Tu_tuan_trong_dot))
        Dim sk As New Su_kienModel With {.Tu_tuan = 9, .Den_tuan = 9, .Tu_tuan_trong_dot = 4, .Den_tuan_trong_dot = 4, .Tu_nam = 2024, .Den_nam = 2025}
        ' Period week 4 lies in 2025, so with Tu_nam 2024 nothing matches and Tu_tuan keeps its 9.
        ' Den_tuan, with Den_nam 2025, becomes 1.
        pcq.ConvertToTuanPCQInDB(sk)
        Assert.Equal({9, 1}, {sk.Tu_tuan, sk.Den_tuan})
    End Sub

    Private Shared Function Session(ID As Integer) As DataRow
        ' SingleOrDefault gives Nothing once the row is gone, which the delete checks rely on.
        Return Query("SELECT * FROM PLAN_SuKienTinChi_TC WHERE ID = " & ID).Rows.Cast(Of DataRow).SingleOrDefault()
    End Function

    <Fact>
    Public Sub Session_InsertUpdateDelete()
        Dim bll As New SuKien_TinChi_SYVEREL()
        Dim sk As New Su_kienModel With {.ID_lop_tc = 1, .Thu = 1, .Tiet = 0, .So_tiet = 3, .ID_phong = 1, .isXep = True, .ID_cb = "1",
            .Tu_tuan = 36, .Den_tuan = 38, .Loai_tiet = eLOAI_TIET.Thuc_hanh}
        ' Insert returns the new row's ID, and the updates and the delete below find the row by
        ' it.
        sk.ID = bll.Insert(sk)
        Assert.True(sk.ID > 0)
        Dim dr As DataRow = Session(sk.ID)
        ' The string ID_cb "1" is stored as the number 1, and isXep is stored as Da_xep_lich True.
        Assert.Equal(New Object() {1, 1, 0, 3, True, 1, 0, 36, 38}, {dr("ID_lop_tc"), dr("Thu"), dr("Tiet"), dr("So_tiet"), dr("Da_xep_lich"), dr("ID_cb"), dr("Loai_tiet"), dr("Tu_tuan"), dr("Den_tuan")})

        sk.Thu = 3
        sk.Den_tuan = 40
        ' Update reports one row changed and writes its second argument into Nam_hoc.
        Assert.Equal(1, bll.Update(sk, "2024-2025"))
        dr = Session(sk.ID)
        Assert.Equal(New Object() {3, 40, 2, "2024-2025"}, {dr("Thu"), dr("Den_tuan"), dr("Loai_tiet"), dr("Nam_hoc")})
        sk.ID_phong = 2
        Assert.Equal(1, bll.Update_PhongHoc(sk))
        sk.ID_cb = "2"
        Assert.Equal(1, bll.Update_GiaoVien(sk))
        sk.ID_cb = "3"
        ' UpdateKhauBai writes the model's lecturer into ID_cb_khau_bai only. ID_cb keeps the 2
        ' written before it, while ID_cb_khau_bai gets 3.
        bll.UpdateKhauBai(sk)
        dr = Session(sk.ID)
        Assert.Equal(New Object() {2, 2, 3}, {dr("ID_phong"), dr("ID_cb"), dr("ID_cb_khau_bai")})

        Assert.Equal(1, bll.Delete(sk))
        Assert.Null(Session(sk.ID))
    End Sub

    <Fact>
    Public Sub Session_OtherInsertsAndUpdates_DeleteADayOfAClass()
        Dim bll As New SuKien_TinChi_SYVEREL()
        Dim sk As New Su_kienModel With {.ID_lop_tc = 1, .Thu = 2, .Tiet = 5, .So_tiet = 2, .ID_cb = "", .Tu_tuan = 36, .Den_tuan = 38,
            .Tu_nam = 2024, .Den_nam = 2024, .Loai_tiet = eLOAI_TIET.Ly_thuyet, .ID_loai_doi_tuong = 4}
        ' An empty ID_cb is saved as NULL, and a model without dates leaves Tu_ngay NULL.
        Dim ID As Integer = bll.InsertPCQ_XepTheoTuan(sk)
        Dim dr As DataRow = Session(ID)
        Assert.Equal(New Object() {2024, 0, 4, DBNull.Value, DBNull.Value}, {dr("Tu_nam"), dr("Loai_tiet"), dr("ID_loai_doi_tuong"), dr("Tu_ngay"), dr("ID_cb")})
        ' The other inserts and the update also save a session without dates, with NULL dates.
        Assert.Equal({DBNull.Value, DBNull.Value, DBNull.Value}, {Session(bll.InsertPCQ(sk))("Tu_ngay"), Session(bll.InsertV2(sk))("Den_ngay"), Session(bll.InsertImportTkb(sk))("Tu_ngay")})
        sk.ID = ID
        ' UpdatePCQ finds the first inserted session by sk.ID and changes one row.
        Assert.Equal(1, bll.UpdatePCQ(sk, "2024-2025"))

        sk.Tu_ngay = #9/2/2024#
        sk.Den_ngay = #9/22/2024#
        dr = Session(bll.InsertPCQ(sk))
        Assert.Equal(New Object() {1, #9/2/2024#}, {dr("Loai_tiet"), dr("Tu_ngay")})
        Assert.Equal(#9/22/2024#, Session(bll.InsertV2(sk))("Den_ngay"))
        Assert.Equal(#9/2/2024#, Session(bll.InsertImportTkb(sk))("Tu_ngay"))
        ' The 2021 import also writes its second argument into ID_kh.
        Assert.Equal(7, Session(bll.InsertImportTkb_2021(sk, 7))("ID_kh"))

        sk.ID = ID
        sk.Tu_nam = 2025
        ' With the dates now set, the update writes Tu_nam 2025 and Tu_ngay and leaves Ghi_chu
        ' NULL.
        Assert.Equal(1, bll.UpdatePCQ(sk, "2024-2025"))
        dr = Session(ID)
        Assert.Equal(New Object() {2025, #9/2/2024#, DBNull.Value}, {dr("Tu_nam"), dr("Tu_ngay"), dr("Ghi_chu")})

        Exec("INSERT INTO PLAN_SuKienTinChi_TC(ID_lop_tc, Thu) VALUES (1, 4), (2, 2)")
        ' Eight class-1 sessions on day 2 were inserted above. Deleting by class and day removes
        ' all eight and keeps the two added rows: class 1 on day 4 and class 2 on day 2.
        Assert.Equal(8, bll.Delete_XepTheoTuan(sk))
        Assert.Equal(2, Query("SELECT ID FROM PLAN_SuKienTinChi_TC").Rows.Count)
    End Sub

    <Fact>
    Public Sub TermClasses_Load()
        Seed()
        Exec("INSERT INTO PLAN_PhamViDangKy_TC(ID_mon_tc, ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh) VALUES (1, 1, 2, 3, 4)")
        Dim bll As New LopTinChi_SYVEREL(1, 36, 38)
        Dim lop As LopTinChiModel = Assert.Single(bll.GetListLopTinChi())
        ' So_sv comes from So_sv_max (40), and So_tin_chi from the course record (3).
        Assert.Equal(New Object() {1, 1, "1", "Giai tich-1", "Nguyen Van A", 2, 40, 3.0}, {lop.ID, lop.ID_lop_tc, lop.ID_cb, lop.Ten_lop_tc, lop.Ho_ten, lop.So_buoi_tuan, lop.So_sv, lop.So_tin_chi})
        Assert.Equal({5, 7}, lop.ID_dts)
        ' GetSetListLopTinChi hands back the same list instance that GetListLopTinChi returns.
        Assert.Same(bll.GetListLopTinChi(), bll.GetSetListLopTinChi)
        Assert.Equal({2}, New LopTinChi_SYVEREL(1, 2025, 2025, 1, 1).GetListLopTinChi().Select(Function(x) x.ID_lop_tc))

        ' Both classes use course record 1, which is registered for he 1, khoa 2, Khoa_hoc 3 and
        ' specialisation 4, so this scope loads both.
        Dim pv As New LopTinChi_SYVEREL(1, 1, 2, 3, 4, Now, Now)
        Assert.Equal({1, 2}, pv.GetListLopTinChi().Select(Function(x) x.ID_lop_tc))
        ' Programme 5 keeps class 1 ('5,7') only. Programme 7 appears in both classes.
        Assert.Equal({1}, pv.GetListLopTinChi(5).Select(Function(x) x.ID_lop_tc))
        Assert.Equal(2, pv.GetListLopTinChi(7).Count)
        ' Specialisation 5 matches no scope row, so nothing loads.
        Assert.Empty(New LopTinChi_SYVEREL(1, 1, 2, 3, 5, Now, Now).GetListLopTinChi())
        ' Empty, non-numeric and zero entries are dropped, leaving 3 and 7.
        Assert.Equal({3, 7}, pv.GetListID_lopFromString("3,,x,0,7"))
    End Sub

    <Fact>
    Public Sub ClassLecturer_Changes_OnlyForANumber()
        Seed()
        Dim bll As New LopTinChi_SYVEREL(1, 36, 38)
        Dim lop As LopTinChiModel = bll.GetListLopTinChi()(0)
        ' A numeric key changes one row. "GV01" is not a number, so nothing is written and 0 is
        ' returned.
        Assert.Equal(1, bll.UpdateGiaoVien(lop, "2"))
        Assert.Equal(0, bll.UpdateGiaoVien(lop, "GV01"))
        ' Class 2 already had lecturer 2, so both rows now hold 2.
        Assert.Equal({2, 2}, Query("SELECT ID_cb FROM PLAN_LopTinChi_TC ORDER BY ID_lop_tc").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID_cb"))))
    End Sub

    <Fact>
    Public Sub ClassSessions_CopyToAnotherClass()
        Seed()
        Dim bll As New LopTinChi_SYVEREL(1, 36, 38)
        bll.CopySuKien(1, 5)
        bll.CopySuKien_DoiBuoi(1, 6)
        bll.CopySuKien_DoiCapTiet(1, 7)
        Dim Copied = Function(ID_lop_tc As Integer) Query("SELECT Thu, Tiet, ID_cb, Tu_tuan FROM PLAN_SuKienTinChi_TC WHERE ID_lop_tc = " & ID_lop_tc & " ORDER BY Thu").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray))
        ' A plain copy keeps day, period, lecturer and first week. Session 3's NULL lecturer joins
        ' as an empty field.
        Assert.Equal({"0 0 1 37", "2 5 1 36", "9 0  36"}, Copied(5))
        ' Swapping the half day moves period 0 to 5 and period 5 to 0.
        Assert.Equal({"0 5 1 37", "2 0 1 36", "9 5  36"}, Copied(6))
        ' Changing the period pair moves period 5 to 8 and leaves period 0 as it is.
        Assert.Equal({"0 0 1 37", "2 8 1 36", "9 0  36"}, Copied(7))
        ' The source class still has its three sessions after the copies.
        Assert.Equal(3, New SuKien_TinChi_SYVEREL(1).SoSuKienDataoCuaLopTinChi(1))
    End Sub
End Class
