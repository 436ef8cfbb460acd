Imports TELVILIO.Bussines

''' <summary>Timetable building and checks.</summary>
Public Class TimetableTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Term 1 = semester 1 of 2024-2025, weeks 1-4 of 2025 (Mondays 6, 13, 20, 27 Jan). Periods 0-4
    ''' are the morning (Ca 0), 5-9 the afternoon (Ca 1). Rooms A101 (60 seats) and B202 (30 seats,
    ''' practice). Class 1 (Giai tich, lecturer 1, 50 students, 3 sessions a week): Mon 1-5 and Thu
    ''' 1-5 in A101, one session (weeks 2-4) unplaced; class 2 (Dai so, lecturer 2) Tue 1-5 in B202; class 3 (Vat
    ''' ly, lecturer 1) Mon 6-10 in A101. Classes 1 and 2 share student class K1 (programme 1),
    ''' class 3 has K2 (programme 2).
    ''' </summary>
    Private Shared Sub Seed()
        Exec("INSERT INTO dmCaHoc(Ca) VALUES (0), (1), (2)")
        For t As Integer = 0 To 9
            ' Period t starts at 7 + t o'clock and ends at :50, in shift t \ 5. So period 5 runs
            ' 12:00-12:50 in shift 1, and period 4 ends at 11:50 in shift 0.
            Exec(String.Format("INSERT INTO dmGioHoc(Tiet, Gio_bat_dau, Gio_ket_thuc, Ca) VALUES ({0}, '{1:00}:00', '{1:00}:50', {2})", t, 7 + t, t \ 5))
        Next
        Exec("INSERT INTO PLAN_KeHoachNam(Nam_hoc) VALUES (N'2024-2025')")
        Exec("INSERT INTO PLAN_HocKyDangKy_TC(Hoc_ky, Nam_hoc) VALUES (1, N'2024-2025')")
        ' Period weeks 1-4 are calendar weeks 1-4 of 2025, so the two numberings coincide here.
        Exec("INSERT INTO PLAN_KeHoachTuan(ID_kh, Hoc_ky, Tuan_thu, Nam, Tu_ngay, Den_ngay) VALUES (1, 1, 1, 2025, '2025-01-06', '2025-01-12'), " &
             "(1, 1, 2, 2025, '2025-01-13', '2025-01-19'), (1, 1, 3, 2025, '2025-01-20', '2025-01-26'), (1, 1, 4, 2025, '2025-01-27', '2025-02-02')")
        Exec("INSERT INTO dmKhoa(Ten_khoa) VALUES (N'Khoa hoc')")
        Exec("INSERT INTO dmBomon(Bo_mon, ID_khoa) VALUES (N'Toan', 1)")
        Exec("INSERT INTO dmMonHoc(Ky_hieu, Ten_mon, ID_bm) VALUES (N'GT', N'Giai tich', 1), (N'DS', N'Dai so', 1), (N'VL', N'Vat ly', 1)")
        Exec("INSERT INTO dmGiaoVien(Ma_cb, Ho_ten, ID_bm) VALUES (N'GV01', N'An', 1), (N'GV02', N'Binh', 1)")
        Exec("INSERT INTO dmPhong(So_phong, Suc_chua, ID_loai_phong) VALUES (N'A101', 60, 1), (N'B202', 30, 2)")
        ' K1 is programme 1 on campus 1 and K2 is programme 2 on campus 2. The campus check on
        ' lecturers compares these.
        Exec("INSERT INTO STU_Lop(Ten_lop, ID_dt, ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, ID_co_so_dt, Ra_truong) VALUES " &
             "(N'K1', 1, 1, 1, 2024, 0, 1, 0), (N'K2', 2, 1, 1, 2024, 0, 2, 0)")
        Exec("INSERT INTO PLAN_MonTinChi_TC(Ky_dang_ky, ID_mon, So_tin_chi) VALUES (1, 1, 3), (1, 2, 3), (1, 3, 2)")
        ' Class 1 needs 15 periods a week, which is three five-period sessions. Classes 2 and 3
        ' need 5 each.
        Exec("INSERT INTO PLAN_LopTinChi_TC(ID_mon_tc, STT_lop, ID_cb, So_sv_min, So_sv_max, Tu_tuan, Den_tuan, Tu_nam, Den_nam, So_tiet_tuan, ID_dts, ID_lops) VALUES " &
             "(1, 1, 1, 10, 50, 1, 4, 2025, 2025, 15, '1', '1'), (2, 1, 2, 10, 40, 1, 4, 2025, 2025, 5, '1', '1'), (3, 1, 1, 10, 40, 1, 4, 2025, 2025, 5, '2', '2')")
        ' Session IDs 1-5 are, in order: class 1 Monday 0-4 in A101; class 2 Tuesday 0-4 in B202;
        ' class 3 Monday 5-9 in A101; class 1 unplaced over weeks 2-4; and class 1 Thursday 0-4 in
        ' A101.
        Exec("INSERT INTO PLAN_SuKienTinChi_TC(ID_lop_tc, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan, Tu_nam, Den_nam, Tu_ngay, Den_ngay) VALUES " &
             "(1, 0, 0, 5, 1, 1, 1, 1, 4, 2025, 2025, '2025-01-06', '2025-02-02'), (2, 1, 0, 5, 2, 2, 1, 1, 4, 2025, 2025, '2025-01-06', '2025-02-02'), " &
             "(3, 0, 5, 5, 1, 1, 1, 1, 4, 2025, 2025, '2025-01-06', '2025-02-02'), (1, -1, -1, 5, 0, 1, 0, 2, 4, 2025, 2025, '2025-01-06', '2025-02-02'), " &
             "(1, 3, 0, 5, 1, 1, 1, 1, 4, 2025, 2025, '2025-01-06', '2025-02-02')")
    End Sub

    ''' <summary>The workspace over weeks 1-4 of 2025, with exams, loans and busy ranges.</summary>
    Private Shared Function Workspace() As ThoiKhoaBieu_SYVEREL
        Return New ThoiKhoaBieu_SYVEREL(1, 2025, 2025, 1, 4)
    End Function

    Private Shared Function SuKien(tkb As ThoiKhoaBieu_SYVEREL, ID As Integer) As Su_kienModel
        ' First throws if no session has the ID, so a wrong ID fails the test instead of yielding
        ' Nothing.
        Return tkb.listSuKien.First(Function(x) x.ID = ID)
    End Function

    <Fact>
    Public Sub EachConstructor_LoadsWhatItNames()
        Seed()
        Exec("INSERT INTO dmGioHocRangBuoc(Tiet, ID_he, Hoc_ky, Nam_hoc, Gio_bat_dau) VALUES (0, 2, 1, N'2024-2025', '06:45')")
        Exec("INSERT INTO PLAN_PhamViDangKy_TC(ID_mon_tc, ID_he, ID_khoa, Khoa_hoc) VALUES (3, 1, 1, 2024)")
        ' Without arguments only the period table loads, all ten periods.
        Assert.Equal(10, New ThoiKhoaBieu_SYVEREL().dtGioHoc.Rows.Count)
        Dim tkb As New ThoiKhoaBieu_SYVEREL(1)
        Assert.Equal(10, tkb.dtGioHoc.Rows.Count)
        Assert.Null(tkb.bllLopTinChi)

        tkb = New ThoiKhoaBieu_SYVEREL(1, 2)
        ' The two-argument form loads all three classes and both rooms, along with every session,
        ' placed or not.
        Assert.Equal({3, 2}, {tkb.bllLopTinChi.GetListLopTinChi().Count, tkb.bllPhongHoc.Count})
        Assert.Equal(5, tkb.listSuKien.Count)
        Assert.Equal({"A101", "B202"}, {tkb.bllPhongHoc(0).So_phong, tkb.bllPhongHoc.Item(1).So_phong})
        Assert.Equal({"An", "Binh"}, {tkb.bllGiaoVien(0).Ho_ten, tkb.bllGiaoVien(1).Ho_ten})
        ' Classes are copied into their sessions.
        Assert.Equal({1}, SuKien(tkb, 1).ID_dts)
        Assert.Equal("A101", SuKien(tkb, 3).So_phong)

        Assert.Equal(5, New ThoiKhoaBieu_SYVEREL(1, 1, 4).GetListSuKien().Count)
        tkb = Workspace()
        ' GetKhTuan gives the four weeks of the range.
        Assert.Equal(4, tkb.GetKhTuan().Count)

        ' By scope: only class 3 (course record 3 is registered for he 1, khoa 1, 2024); all sessions
        ' of the term; the period times of he 2 take its override.
        tkb = New ThoiKhoaBieu_SYVEREL(1, 2025, 2025, 1, 4, 2, 1, 2024, 0)
        Assert.Equal("06:45", CStr(tkb.dtGioHoc.Select("Tiet = 0")(0)("Gio_bat_dau")))
        ' No course record is registered for he 2, so the class list is empty.
        Assert.Empty(tkb.bllLopTinChi.GetListLopTinChi())
        tkb = New ThoiKhoaBieu_SYVEREL(1, 2025, 2025, 1, 4, 1, 1, 2024, 0)
        Assert.Equal("07:00", CStr(tkb.dtGioHoc.Select("Tiet = 0")(0)("Gio_bat_dau")))
        ' He 1 has no override, so period 0 keeps 07:00. Only course record 3 is registered for
        ' this scope, which gives class 3.
        Assert.Equal(3, Assert.Single(tkb.bllLopTinChi.GetListLopTinChi()).ID_lop_tc)
        Assert.Equal(5, tkb.listSuKien.Count)
    End Sub

    <Fact>
    Public Sub SlotChecks_RefuseClashes_AcceptAFreeSlot()
        Seed()
        ' This system parameter switches on the check against lecturers' busy ranges, and the
        ' property reads it back.
        Exec("INSERT INTO SYS_ThamSoHeThong(Ten_tham_so, Gia_tri) VALUES ('ChoPhepKiemTraTrungLichTheoPhamViBanGiaoVien', 1)")
        ' Lecturer 1 has two busy rows. The one with isGiai_doan 0 is dated before the checked
        ' range and marks day 4 period 0. The phase over week 1 marks day 6 period 0.
        Exec("INSERT INTO ML_ThamSoGiaoVienBans(ID_cb, isGiai_doan, Tu_ngay, Den_ngay, Json) VALUES (1, 0, '2025-01-01', '2025-01-01', '[{""Thu"":4,""Tiet"":0}]'), " &
             "(1, 1, '2025-01-06', '2025-01-12', '[{""Thu"":6,""Tiet"":0}]')")
        ' Lecturer 1 invigilates an exam on Sunday of week 1, when the phase above also holds.
        Exec("INSERT INTO PLAN_LichThi_TC(Ky_dang_ky, ID_phong, Ngay_thi, Thu, Tu_tiet, Den_tiet, ID_cb_coi_thi1) VALUES (1, 2, '2025-01-12', 6, 0, 2, 1)")
        ' Class 3 also meets Saturday periods 2-4 in A101.
        Exec("INSERT INTO PLAN_SuKienTinChi_TC(ID_lop_tc, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan, Tu_nam, Den_nam, Tu_ngay, Den_ngay) VALUES (3, 5, 1, 3, 1, 1, 1, 1, 4, 2025, 2025, '2025-01-06', '2025-02-02')")
        Dim tkb As ThoiKhoaBieu_SYVEREL = Workspace()
        Assert.True(tkb.ChoPhepKiemTraTrungLichTheoPhamViBanGiaoVien)
        ' Session 4 is class 1's unplaced five-period session. Each check asks whether it could
        ' take the given slot.
        Dim sk As Su_kienModel = SuKien(tkb, 4)
        Dim d1 As Date = #1/6/2025#, d2 As Date = #2/2/2025#
        ' Room 1 on Monday from period 2 overlaps session 1's periods 0-4.
        Assert.Equal("Trùng lịch phòng với lớp khác", tkb.isPhongHocOK_Message(sk, 1, 0, 2, d1, d2))
        ' Period 7 on Monday falls inside class 3's periods 5-9 with lecturer 1.
        Assert.Equal("Trùng lịch giáo viên", tkb.isGiaoVienOK_Message(sk, "1", 0, 7, d1, d2))
        ' Day 4 period 0 is the busy row with isGiai_doan 0, and it blocks even though its date is
        ' before d1.
        Assert.Equal("Giáo viên đã đăng ký phạm vi bận tại thời điểm này", tkb.isGiaoVienOK_Message(sk, "1", 4, 0, d1, d2))
        ' Class 2 shares student class K1 with class 1, so Tuesday period 0 is refused and the
        ' message names both classes.
        Assert.Equal("Lớp tín chỉ Dai so-1 được phân phạm vi cùng với Giai tich-1. Hai lớp này không được trùng lịch.", tkb.isPhamViOK_Message(sk, 1, 0, 1, 4))
        Assert.False(tkb.isChuongTrinhDaoTaoOK(sk, 1, 2))
        Assert.False(tkb.isGiaoVienOK(sk, "1", 0, 6))
        ' Five periods from a start of 2 reach period 6, crossing from morning periods 0-4 into
        ' the afternoon. From 0 they end at 4.
        Assert.False(tkb.isTietOK(sk, 2))
        ' Five periods from Saturday's first meet that session's periods 2-4.
        Assert.Equal({False, False}, {tkb.isPhongHocOK(sk, 1, 5, 0), tkb.isGiaoVienOK(sk, "1", 5, 0)})
        Assert.Equal({"Trùng lịch phòng với lớp khác", "Trùng lịch giáo viên"}, {tkb.isPhongHocOK_Message(sk, 1, 5, 0, d1, d2), tkb.isGiaoVienOK_Message(sk, "1", 5, 0, d1, d2)})
        ' The lecturer teaches class 3 on Monday afternoons: the candidate's period asks, not sk's own.
        Dim coSo As String = "Lớp này học tại cơ sở: " & sk.ID_co_so & " giáo viên đã có lịch ở cơ sở: " & SuKien(tkb, 3).ID_co_so & ", trong thời điểm này! Bạn vẫn muốn xếp không?"
        ' The message combines sk's campus with that of class 3, the session the lecturer already
        ' teaches then. The week-range and date-range overloads give the same result.
        Assert.Equal({coSo, coSo}, {tkb.isGiaoVienCoSoOK_Message(sk, "1", 0, 6, 1, 4), tkb.isGiaoVienCoSoOK_Message(sk, "1", 0, 6, d1, d2)})
        ' Asked for weeks 2-4, not sk's weeks 1-4: the exam and the phase of week 1 do not count.
        Assert.Equal({"", ""}, {tkb.isGiaoVienOK_Message(sk, "1", 6, 0, 2, 4), tkb.isGiaoVienOK_Message(sk, "1", 6, 0, #1/13/2025#, d2)})

        ' Wednesday morning is free for room, lecturer and programme.
        Assert.Equal("", tkb.isPhongHocOK_Message(sk, 1, 2, 0, d1, d2))
        Assert.Equal("", tkb.isGiaoVienOK_Message(sk, "1", 2, 0, d1, d2))
        Assert.Equal("", tkb.isPhamViOK_Message(sk, 2, 0, 1, 4))
        ' Programme 1 has nothing on Wednesday.
        Assert.True(tkb.isChuongTrinhDaoTaoOK(sk, 2, 0))
        Assert.True(tkb.isGiaoVienOK(sk, "1", 2, 0))
        Assert.True(tkb.isTietOK(sk, 0))
    End Sub

    <Fact>
    Public Sub RoomChecks_ReadTheCandidateRoom_AndExamsAndLoans()
        Seed()
        ' B202 holds an exam on Wednesday of week 1, periods 0-2.
        Exec("INSERT INTO PLAN_LichThi_TC(Ky_dang_ky, ID_phong, Ngay_thi, Thu, Tu_tiet, Den_tiet) VALUES (1, 2, '2025-01-08', 2, 0, 2)")
        ' A101 is lent on Friday of week 1, periods 0-4.
        Exec("INSERT INTO PLAN_MuonPhong(Ky_dang_ky, ID_phong, Thu, Ngay_muon, Ngay_tra, Tiet_bat_dau, Tiet_ket_thuc) VALUES (1, 1, 4, '2025-01-10', '2025-01-10', 0, 4)")
        Dim tkb As ThoiKhoaBieu_SYVEREL = Workspace()
        Dim sk As Su_kienModel = SuKien(tkb, 4)
        ' 50 students: A101 (60 seats) holds them, B202 (30) does not, whatever room sk has now.
        Assert.True(tkb.isPhongHocOK(sk, 1, 2, 0, True))
        ' B202's 30 seats are fewer than 50, so day 4 period 0 is refused even though it is free.
        Assert.False(tkb.isPhongHocOK(sk, 2, 4, 0, True))
        Assert.Equal("Sức chứa không đủ số sinh viên dự kiến", tkb.isPhongHocOK_Message(sk, 2, 4, 0, 1, 4))
        Assert.False(tkb.isPhongHocOK(sk, 2, 2, 0))
        ' With False, the exam clash is reported instead of the capacity message that B202 gives
        ' on day 4.
        Assert.Equal("Trùng lịch với lịch thi", tkb.isPhongHocOK_Message(sk, 2, 2, 0, 1, 4, False))
        ' Day 4 period 0 in A101 meets the loan.
        Assert.Equal("Trùng lịch với lịch mượn phòng", tkb.isPhongHocOK_Message(sk, 1, 4, 0, 1, 4))
        ' Weeks 2-4 miss the exam and the loan of week 1.
        Assert.Equal({"", ""}, {tkb.isPhongHocOK_Message(sk, 2, 2, 0, 2, 4, False), tkb.isPhongHocOK_Message(sk, 1, 4, 0, 2, 4)})
        ' A workspace of another constructor takes the loans in through KhoiTaoLich.
        Assert.Equal("Trùng lịch với lịch mượn phòng", New ThoiKhoaBieu_SYVEREL(1, 1, 4).isPhongHocOK_Message(sk, 1, 4, 0, #1/6/2025#, #2/2/2025#))
    End Sub

    <Fact>
    Public Sub TimPhongTrong_ChoosesAFreeRoom()
        Seed()
        Dim tkb As ThoiKhoaBieu_SYVEREL = Workspace()
        ' On Monday periods 0-4, A101 holds session 1, so B202 (ID 2) is returned.
        Assert.Equal(2, tkb.TimPhongTrong(0, 0, 5, 1, 4))
        Assert.Equal(1, tkb.TimPhongTrong(2, 0, 5, 1, 4, "", New List(Of Integer) From {2}))
        ' A name pattern with % keeps A101.
        Assert.Equal(1, tkb.TimPhongTrong(2, 0, 5, 1, 4, "A%1"))
        ' On Tuesday B202 holds class 2 and the filter "B" admits no other room, so 0 means no
        ' room was found.
        Assert.Equal(0, tkb.TimPhongTrong(1, 0, 5, 1, 4, "B"))
        ' Wednesday 2-6, weeks 2-4: A101 is busy at period 6; B202's period-2 class ended in week 1.
        Exec("INSERT INTO PLAN_SuKienTinChi_TC(ID_lop_tc, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan, Tu_nam, Den_nam) VALUES (3, 2, 6, 2, 1, 1, 1, 2, 4, 2025, 2025), (2, 2, 2, 2, 2, 2, 1, 1, 1, 2025, 2025)")
        Assert.Equal(2, Workspace().TimPhongTrong(2, 2, 5, 2, 4))
    End Sub

    <Fact>
    Public Sub Grids_OneRowPerClass_WithWeekdayCells()
        Seed()
        Dim tkb As ThoiKhoaBieu_SYVEREL = Workspace()
        ' One row per class, ordered by subject.
        Dim dt As DataTable = tkb.LoadThoiKhoaBieu_SortByMon()
        Assert.Equal({"Dai so-1", "Giai tich-1", "Vat ly-1"}, dt.Rows.Cast(Of DataRow).Select(Function(x) x("Ten_lop_tc").ToString))
        Dim r1 As DataRow = dt.Rows(1)
        ' Column Thu_n holds day n. Class 1 is blank on Tuesday, and days 0 and 3 show its two
        ' placed sessions.
        Assert.Equal({"Tiết 1-5, P.A101 (Tuần 1-4)", "", "Tiết 1-5, P.A101 (Tuần 1-4)"}, {r1("Thu_0").ToString, r1("Thu_1").ToString, r1("Thu_3").ToString})
        Assert.Equal({"Toan", "Khoa hoc", "1", "K1"}, {r1("Bo_mon").ToString, r1("Ten_khoa").ToString, r1("ID_dts").ToString, r1("Ten_lop").ToString})
        ' Two of class 1's three a week are placed: one left. Class 2 has none left, shown blank.
        Assert.Equal(New Object() {DBNull.Value, 1}, New Object() {dt.Rows(0)("Con_lai"), r1("Con_lai")})
        ' Building the grid records the three classes it added.
        Assert.Equal(3, tkb.mListAddedLopTinChi.Count)
        Assert.Single(tkb.LoadThoiKhoaBieu_SortByMon("2").Rows)

        dt = tkb.LoadThoiKhoaBieu_TheoPhamVi()
        Dim r As DataRow = dt.Select("ID_lop_tc = 1")(0)
        ' This layout drops the 'Tiết' and 'P.' labels and gives the periods, then the room.
        Assert.Equal({"1-5, A101", "1-5, A101", "1"}, {r("Thu_0").ToString, r("Thu_3").ToString, r("Con_lai").ToString})
        ' Tu_ngay is the session's start date, the Monday of week 1.
        Assert.Equal(#1/6/2025#, CDate(r("Tu_ngay")))
        Assert.Equal("6-10, A101", CStr(dt.Select("ID_lop_tc = 3")(0)("Thu_0")))
    End Sub

    <Fact>
    Public Sub Reports_FoldTheRowsOfAClass()
        Seed()
        ' Class 4: practice group 2 of class 1, Friday afternoon in B202.
        Exec("INSERT INTO PLAN_LopTinChi_TC(ID_mon_tc, ID_lop_lt, STT_lop, ID_cb, Tu_tuan, Den_tuan, Tu_nam, Den_nam, So_tiet_tuan, isThuc_hanh) VALUES (1, 1, 2, 2, 1, 4, 2025, 2025, 5, 1)")
        ' Its session meets Friday from period 5 for three periods, in weeks 3-4.
        Exec("INSERT INTO PLAN_SuKienTinChi_TC(ID_lop_tc, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan, Tu_ngay, Den_ngay) VALUES (4, 4, 5, 3, 2, 2, 1, 3, 4, '2025-01-20', '2025-02-02')")
        Dim tkb As New ThoiKhoaBieu_SYVEREL()
        Dim dt As DataTable = tkb.LoadThoiKhoaBieu_ToanTruong(1)
        Assert.Equal(4, dt.Rows.Count)
        Dim r As DataRow = dt.Select("ID_lop_tc = 1")(0)
        ' Class 1's two placed sessions fold into one row. Days 3 and 0 show as 5 and 2 (day + 2),
        ' and periods 0-4 as 1-5. The start dates appear one per line as dd/MM/yyyy, and unplaced
        ' session 4 is left out.
        Assert.Equal(New Object() {"5,2", "1-5,1-5", "A101", "06/01/2025" & vbCrLf & "06/01/2025"}, New Object() {r("Thu"), r("Tiet"), r("So_phong"), r("Tu_ngay")})
        Assert.Equal("Thứ 5, tiết 1-5" & vbCrLf & "Thứ 2, tiết 1-5", CStr(r("Thoi_gian")))
        ' A practice class shows its parent's name, with group number STT_lop 2 on a second line.
        Assert.Equal("Giai tich-1" & vbCrLf & "(Nhóm TH: 2)", CStr(dt.Select("ID_lop_tc = 4")(0)("Ten_lop_tc")))

        Assert.Equal(4, tkb.LoadThoiKhoaBieu_BoMon(1, 1).Rows.Count)
        ' Department 2 does not exist, so no rows come back.
        Assert.Empty(tkb.LoadThoiKhoaBieu_BoMon(2, 1).Rows)
        Assert.Equal(4, tkb.LoadThoiKhoaBieu_Khoa(1, 1).Rows.Count)
        ' Week 2 drops class 4, whose session starts in week 3.
        Assert.Equal(3, tkb.LoadThoiKhoaBieu_Tuan(2, 1).Rows.Count)
        Assert.Equal(4, tkb.LoadThoiKhoaBieu_ToanTruong(1, "2024-2025").Rows.Count)
        Assert.Empty(tkb.LoadThoiKhoaBieu_ToanTruong(2, "2024-2025").Rows)
        ' The detail gives one row per placed session: sessions 1, 2, 3 and 5, plus class 4's
        ' session.
        Assert.Equal(5, tkb.LoadThoiKhoaBieu_ToanTruong_ChiTiet(1).Rows.Count)
        dt = tkb.LoadThoiKhoaBieu(1)
        ' The practice class sorts right after its parent by displayed name.
        Assert.Equal({"Dai so-1", "Giai tich-1", "Giai tich-1" & vbCrLf & "(Nhóm TH: 2)", "Vat ly-1"}, dt.Rows.Cast(Of DataRow).Select(Function(x) x("Ten_lop_tc").ToString))
        Assert.Equal("Thứ 5, tiết 1-5" & vbCrLf & "Thứ 2, tiết 1-5", CStr(dt.Rows(1)("Thoi_gian")))
    End Sub

    <Fact>
    Public Sub BusyGrids_OfALecturerAndARoom()
        Seed()
        Dim tkb As ThoiKhoaBieu_SYVEREL = Workspace()
        Dim dt As DataTable = tkb.LichBanGiaoVien(1, "2")
        ' Rows are per lecturer, and the T.n columns hold day n's sessions as class name and
        ' periods on separate lines.
        Assert.Equal({"2", "1"}, dt.Rows.Cast(Of DataRow).Select(Function(x) x("ID_cb").ToString))
        Assert.Equal("Dai so-1" & vbNewLine & "1-5", CStr(dt.Rows(0)("T.1")))
        ' Two sessions in one cell are separated by a '---' line.
        Assert.Equal("Giai tich-1" & vbNewLine & "1-5" & vbNewLine & "---" & vbNewLine & "Vat ly-1" & vbNewLine & "6-10", CStr(dt.Rows(1)("T.0")))
        ' Week 3 holds the sessions of weeks 1-4, and leaves out the unplaced one.
        Assert.Equal("Giai tich-1" & vbNewLine & "1-5" & vbNewLine & "---" & vbNewLine & "Vat ly-1" & vbNewLine & "6-10", CStr(tkb.LichBanGiaoVien(3, "1").Rows(0)("T.0")))
        ' A room cell starts with the weeks its session spans.
        Assert.Equal("Tuần 1-4" & vbNewLine & "Dai so-1" & vbNewLine & "1-5", CStr(tkb.LichBanPhongHoc(3, 2).Rows(0)("T.1")))

        dt = tkb.LichBanPhongHoc(1, 2)
        ' Room rows carry ID and capacity, and B202 (room type 2) is flagged as a practice room.
        Assert.Equal(New Object() {2, 30}, New Object() {dt.Rows(0)("ID_phong"), dt.Rows(0)("Suc_chua")})
        Assert.True(dt.Rows(0)("isThucHanh"))
        Assert.Equal("Tuần 1-4" & vbNewLine & "Dai so-1" & vbNewLine & "1-5", CStr(dt.Rows(0)("T.1")))
        dt = tkb.LoadLichMoPhong()
        Assert.Equal({"A101", "B202"}, dt.Rows.Cast(Of DataRow).Select(Function(x) x("So_phong").ToString))
        Assert.Equal(vbNewLine & "Vat ly-1", CStr(dt.Rows(0)("T.0.5")))

        dt = tkb.LichBanGiaoVienFullGiaiDoan(#1/6/2025#, #2/2/2025#, "1", -1, tkb.dtGioHoc)
        ' Times come from dtGioHoc. Stored periods 0-4 (shown as 1-5) run from 07:00 to 11:50, and
        ' periods 5-9 run from 12:00 to 16:50.
        Assert.Equal("Giai tich-1: 1-5 (07:00-11:50)" & vbNewLine & "Vat ly-1: 6-10 (12:00-16:50)", CStr(dt.Rows(0)("T_0")))

        ' Weeks 2-3 only: the grid has their two columns, both marked for Monday period 1.
        Dim kh As New KeHoachTuan_BLL(2025, 2025, 2, 3)
        ' The grid has one row per day and period, and one column for each week held by the
        ' KeHoachTuan_BLL.
        dt = tkb.LichBanTheoPhongHocFullGiaiDoan(1, kh)
        ' Both values are display numbers: Thu 2 is day 0, Monday, and Tiet '1' is period 0.
        Dim r As DataRow = dt.Select("Thu = 2 AND Tiet = '1'")(0)
        ' Week columns are named '.' plus ID_kh_tuan, and 'x' marks a busy slot.
        Assert.Equal(New Object() {"x", "x"}, New Object() {r("." & kh.KeHoachTuan(0).ID_kh_tuan), r("." & kh.KeHoachTuan(1).ID_kh_tuan)})
        ' Seven days times ten periods give 70 rows.
        Assert.Equal(7 * 10, dt.Rows.Count)
        r = tkb.LichBanTheoGiaoVienFullGiaiDoan("1", kh).Select("Thu = 2 AND Tiet = '1'")(0)
        Assert.Equal(New Object() {"x", "x"}, New Object() {r("." & kh.KeHoachTuan(0).ID_kh_tuan), r("." & kh.KeHoachTuan(1).ID_kh_tuan)})
    End Sub

    <Fact>
    Public Sub MakeUpTeaching_ListAndApprove()
        Exec("INSERT INTO E_DangKyDayBu(ID_lop_tc, ID_cb, Ngay_day_bu, Tiet, So_tiet, Hoc_ky, Nam_hoc) VALUES (1, 1, '2025-01-11', 0, 5, 1, N'2024-2025'), (2, 2, '2025-01-12', 0, 5, 1, N'2024-2025')")
        Dim tkb As New ThoiKhoaBieu_SYVEREL()
        ' Status 0 lists the two registrations not yet decided.
        Assert.Equal(2, tkb.HienThi_DanhSach_DangKy_DayBu(0, 1, "2024-2025").Rows.Count)
        ' The arguments are registration, approver, refusal reason and new status, where 1
        ' approves and 2 refuses.
        tkb.CapNhat_DangKy_DayBu(1, "admin", "", 1)
        tkb.CapNhat_DangKy_DayBu(2, "admin", "Trùng lịch", 2)
        Assert.Empty(tkb.HienThi_DanhSach_DangKy_DayBu(0, 1, "2024-2025").Rows)
        Dim dt As DataTable = tkb.HienThi_DanhSach_DangKy_DayBu(1, 1, "2024-2025")
        Assert.Equal(New Object() {"Đã duyệt", "admin"}, New Object() {dt.Rows(0)("Trang_thai"), dt.Rows(0)("Nguoi_duyet")})
        dt = tkb.HienThi_DanhSach_DangKy_DayBu(2, 1, "2024-2025")
        Assert.Equal(New Object() {"Không duyệt", "Trùng lịch"}, New Object() {dt.Rows(0)("Trang_thai"), dt.Rows(0)("Ly_do_khong_duyet")})
    End Sub
    <Fact>
    Public Sub Auto_PlacesWhatItCan_WithoutClashes()
        Seed()
        ' Class 1 now meets Monday and Wednesday; class 4 (Vat ly group 2, lecturer 2, programme 2)
        ' has two sessions a week, none placed. Class 2's six-period session fits no band; class
        ' 3's new session has no lecturer. Programme 2 studies mornings and has room B202.
        Exec("UPDATE PLAN_SuKienTinChi_TC SET Thu = 2 WHERE ID = 5")
        Exec("INSERT INTO PLAN_LopTinChi_TC(ID_mon_tc, STT_lop, ID_cb, Tu_tuan, Den_tuan, Tu_nam, Den_nam, So_tiet_tuan, ID_dts, ID_lops) VALUES (3, 2, 2, 1, 4, 2025, 2025, 10, '2', '2')")
        ' The new sessions get IDs 6-9: 6 is class 2's six-period session, 7 is class 3's with a
        ' NULL lecturer, and 8 and 9 belong to class 4. None has a day, a period or a flag.
        Exec("INSERT INTO PLAN_SuKienTinChi_TC(ID_lop_tc, So_tiet, ID_cb, Tu_tuan, Den_tuan, Tu_nam, Den_nam) VALUES " &
             "(2, 6, 2, 1, 4, 2025, 2025), (3, 5, NULL, 1, 4, 2025, 2025), (4, 5, 2, 1, 4, 2025, 2025), (4, 5, 2, 1, 4, 2025, 2025)")
        ' Programme 2 may use only shift 0, periods 0-4.
        Exec("INSERT INTO PLAN_KhoaHoc_CaHoc(ID_dt, Ca_hoc) VALUES (2, 0)")
        Exec("INSERT INTO PLAN_PhongHoc_DaoTao(ID_dt, ID_phong) VALUES (2, 2)")
        Dim tkb As New ThoiKhoaBieu_SYVEREL(1, 1, 4)
        ' Auto returns the count of sessions left unplaced. Only session 6 remains, because six
        ' periods fit neither five-period band.
        Assert.Equal(1, tkb.Auto())
        Dim list As List(Of Su_kienModel) = tkb.listSuKien
        Assert.Equal({6}, list.Where(Function(x) Not x.isXep).Select(Function(x) x.ID))
        For Each a As Su_kienModel In list.Where(Function(x) x.isXep)
            ' One band: morning 0-4 or afternoon 5-9.
            Assert.Equal(a.Tiet <= 4, a.Tiet + a.So_tiet - 1 <= 4)
            ' Each pair of placed sessions on one day with overlapping periods is compared once,
            ' with the later ID as b.
            For Each b As Su_kienModel In list.Where(Function(x) x.isXep AndAlso x.ID > a.ID AndAlso x.Thu = a.Thu AndAlso x.Tiet <= a.Tiet + a.So_tiet - 1 AndAlso a.Tiet <= x.Tiet + x.So_tiet - 1)
                Assert.NotEqual(a.ID_phong, b.ID_phong)
                ' A blank lecturer is never a clash.
                Assert.True(a.ID_cb = "" OrElse a.ID_cb <> b.ID_cb)
                Assert.Empty(a.ID_dts.Intersect(b.ID_dts))
            Next
        Next
        ' Three a week placed on days 0 and 2: the third two days on. Programme 2 in B202, mornings.
        Assert.Equal({4, 0, 1}, {SuKien(tkb, 4).Thu, SuKien(tkb, 4).Tiet, SuKien(tkb, 4).ID_phong})
        ' Class 3's lecturerless session takes the morning of day 4 in B202, its programme's room.
        Assert.Equal({4, 0, 2}, {SuKien(tkb, 7).Thu, SuKien(tkb, 7).Tiet, SuKien(tkb, 7).ID_phong})
        ' Both of class 4's sessions start at period 0 in B202.
        Assert.Equal({0, 2, 0, 2}, {SuKien(tkb, 8).Tiet, SuKien(tkb, 8).ID_phong, SuKien(tkb, 9).Tiet, SuKien(tkb, 9).ID_phong})
        ' They lie four days apart, the gap for two sessions a week.
        Assert.Equal(tkb.AddThu(SuKien(tkb, 8).Thu, 4), SuKien(tkb, 9).Thu)
        ' A workspace that loaded no classes: the error reaches the caller, not 0 ("all placed").
        Assert.ThrowsAny(Of Exception)(Function() New ThoiKhoaBieu_SYVEREL(1).Auto())
    End Sub

    <Fact>
    Public Sub AutoOfOneClass_PlacesItsFirstSession()
        Seed()
        ' Class 4 is a second Dai so class with lecturer 2, and it has no programme or student
        ' class.
        Exec("INSERT INTO PLAN_LopTinChi_TC(ID_mon_tc, STT_lop, ID_cb, Tu_tuan, Den_tuan, Tu_nam, Den_nam, So_tiet_tuan) VALUES (2, 2, 2, 1, 4, 2025, 2025, 5)")
        Exec("INSERT INTO PLAN_SuKienTinChi_TC(ID_lop_tc, So_tiet, ID_cb, Tu_tuan, Den_tuan, Tu_nam, Den_nam) VALUES (4, 5, 2, 1, 4, 2025, 2025), (4, 5, 2, 1, 4, 2025, 2025)")
        Dim tkb As New ThoiKhoaBieu_SYVEREL(1, 1, 4)
        ' With a class ID, Auto works on that class only.
        tkb.Auto(4)
        Assert.Equal(New Object() {0, 0, True, False}, New Object() {SuKien(tkb, 6).Thu, SuKien(tkb, 6).Tiet, SuKien(tkb, 6).isXep, SuKien(tkb, 7).isXep})
    End Sub

    Private Shared Function DaXep(ParamArray Thus() As Integer) As List(Of Su_kienModel)
        Return Thus.Select(Function(t) New Su_kienModel With {.Thu = t, .isXep = True}).ToList()
    End Function

    <Fact>
    Public Sub Spacing_TheNextSessionKeepsTheGapFromItsNeighbours()
        Dim tkb As New ThoiKhoaBieu_SYVEREL()
        ' Gap = 7 days / sessions a week, rounded: 2 sessions -> 4, 3 -> 2.
        Assert.Equal(5, tkb.GetThuDanCach(2, DaXep(1)))
        ' Days 0 and 2 with three a week: the gap of 2 after day 2 gives day 4.
        Assert.Equal(4, tkb.GetThuDanCach(3, DaXep(0, 2)))
        ' Day 2 is two days from both day 0 and day 4.
        Assert.Equal(2, tkb.GetThuDanCach(3, DaXep(4, 0)))
        ' No weekday lies the gap from both neighbours: the first within a day of it.
        Assert.Equal({3, 4}, {tkb.GetThuDanCach(3, DaXep(0, 1)), tkb.GetThuDanCach(4, DaXep(1, 2, 3))})
        ' Past the last weekday: one over stays on it, more wraps to the week's start.
        Assert.Equal({6, 1}, {tkb.AddThu(3, 4), tkb.AddThu(6, 2)})
    End Sub

    <Fact>
    Public Sub TaoSuKien_CreatesTheMissingSessions()
        Seed()
        ' Class 4 (Vat ly group 2, lecturer 2, programme 2) needs 10 periods a week and has no
        ' sessions yet.
        Exec("INSERT INTO PLAN_LopTinChi_TC(ID_mon_tc, STT_lop, ID_cb, Tu_tuan, Den_tuan, Tu_nam, Den_nam, So_tiet_tuan, ID_dts, ID_lops) VALUES (3, 2, 2, 1, 4, 2025, 2025, 10, '2', '2')")
        Dim tkb As New ThoiKhoaBieu_SYVEREL(1, 2)
        tkb.TaoSuKien()
        Dim dt As DataTable = Query("SELECT ID, Thu, Tiet, So_tiet, ID_cb, Tu_tuan, Den_tuan, Da_xep_lich FROM PLAN_SuKienTinChi_TC WHERE ID > 5")
        Assert.Equal(2, dt.Rows.Count)
        For Each r As DataRow In dt.Rows
            ' Two unplaced five-period sessions make up class 4's 10 periods. Each has day and
            ' period -1, flag False, the class's lecturer and weeks 1-4.
            Assert.Equal(New Object() {4, -1, -1, 5, 2, 1, 4, False}, {CInt(tkb.listSuKien.First(Function(x) x.ID = r("ID")).ID_lop_tc), r("Thu"), r("Tiet"), r("So_tiet"), r("ID_cb"), r("Tu_tuan"), r("Den_tuan"), r("Da_xep_lich")})
        Next
        Assert.Equal(7, tkb.listSuKien.Count)
        ' The new sessions take their class's data and years.
        Assert.Equal({"Vat ly-2", "2"}, {tkb.listSuKien(6).Ten_lop_tc, String.Join(",", tkb.listSuKien(6).ID_dts)})
        ' A fresh load finds the new sessions in the table as well.
        Assert.Equal(7, New ThoiKhoaBieu_SYVEREL(1, 2025, 2025, 1, 4).listSuKien.Count)
    End Sub

    <Fact>
    Public Sub SaveChanges_StoresThePlacements()
        Seed()
        Dim tkb As ThoiKhoaBieu_SYVEREL = Workspace()
        ' Buoi_hoc(4, 5, 2) puts session 4 on day 4 from period 5, in room 2.
        tkb.Book(SuKien(tkb, 4), New Buoi_hoc(4, 5, 2))
        Dim skMoi As New Su_kienModel With {.ID_lop_tc = 2, .Thu = 3, .Tiet = 5, .So_tiet = 5, .ID_phong = 1, .ID_cb = "2", .isXep = True, .Tu_tuan = 1, .Den_tuan = 4}
        tkb.bllSuKienTinChi.AddSuKien(skMoi)
        tkb.SaveChanges("2024-2025")
        ' The first save gives the new session ID 6. The second save must not insert it again.
        tkb.SaveChanges("2024-2025")
        Dim r As DataRow = Query("SELECT Thu, Tiet, ID_phong, Da_xep_lich, Nam_hoc FROM PLAN_SuKienTinChi_TC WHERE ID = 4").Rows(0)
        ' Session 4 is now marked placed, and the school year is written.
        Assert.Equal(New Object() {4, 5, 2, True, "2024-2025"}, r.ItemArray)
        Assert.Equal(6, skMoi.ID)
        r = Assert.Single(Query("SELECT ID_lop_tc, Thu, Tiet, ID_phong, ID_cb FROM PLAN_SuKienTinChi_TC WHERE ID > 5").Rows)
        Assert.Equal(New Object() {2, 3, 5, 1, 2}, r.ItemArray)
    End Sub

    <Fact>
    Public Sub ChuanHoaSuKien_JoinsFollowingWeekRanges()
        Seed()
        ' Class 2 gains IDs 6-8 on its Tuesday slot: weeks 5-6 and 7-8 in B202, and weeks 9-10 in
        ' A101.
        Exec("INSERT INTO PLAN_SuKienTinChi_TC(ID_lop_tc, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Tu_tuan, Den_tuan) VALUES " &
             "(2, 1, 0, 5, 2, 2, 1, 5, 6), (2, 1, 0, 5, 2, 2, 1, 7, 8), (2, 1, 0, 5, 1, 2, 1, 9, 10)")
        Dim tkb As New ThoiKhoaBieu_SYVEREL(1, 1, 12)
        tkb.ChuanHoaSuKienAll("2024-2025")
        Dim dt As DataTable = Query("SELECT ID, Tu_tuan, Den_tuan FROM PLAN_SuKienTinChi_TC WHERE ID_lop_tc = 2 ORDER BY Tu_tuan")
        ' Session 2 (weeks 1-4) absorbs sessions 6 and 7, which follow on in the same room, and
        ' spans 1-8. Session 8 stays separate because its room differs.
        Assert.Equal({"2:1-8", "8:9-10"}, dt.Rows.Cast(Of DataRow).Select(Function(x) x("ID") & ":" & x("Tu_tuan") & "-" & x("Den_tuan")))
        ' The other classes keep their four sessions.
        Assert.Equal(4, Query("SELECT ID FROM PLAN_SuKienTinChi_TC WHERE ID_lop_tc <> 2").Rows.Count)
    End Sub

    <Fact>
    Public Sub ChuanHoaMonTinChi_MovesAClassToTheRightCourseRecord()
        Seed()
        ' Programme 1 gives Giai tich 4 credits (the record says 3), programme 2 Vat ly 3 (record: 2).
        Exec("INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet(ID_dt, ID_mon, So_hoc_trinh) VALUES (1, 1, 4), (2, 3, 3)")
        Exec("INSERT INTO PLAN_LopTinChi_TC(ID_mon_tc, STT_lop, Tu_tuan, Den_tuan, ID_dts, ID_lops) VALUES (1, 2, 1, 4, '1', '1')")
        ' Records 1 and 3 get a campus equal to their ID and a note, so the copied fields can be
        ' checked.
        Exec("UPDATE PLAN_MonTinChi_TC SET ID_co_so_dao_tao = ID_mon_tc, Ghi_chu = N'Ghi chu' WHERE ID_mon_tc IN (1, 3)")
        Dim tkb As New ThoiKhoaBieu_SYVEREL(1)
        Dim sql As String = "SELECT mtc.ID_mon_tc, So_tin_chi, ID_co_so_dao_tao, mtc.Ghi_chu FROM PLAN_LopTinChi_TC ltc JOIN PLAN_MonTinChi_TC mtc ON mtc.ID_mon_tc = ltc.ID_mon_tc WHERE ID_lop_tc = "
        ' Both Giai tich classes, one after the other, move to one copy of record 1 with 4 credits.
        tkb.ChuanHoaMonTinChi(1)
        tkb.ChuanHoaMonTinChi(4)
        Assert.Equal(New Object() {4, 4.0, 1, "Ghi chu"}, Query(sql & "1").Rows(0).ItemArray)
        ' Class 4 joins the same new record, 4.
        Assert.Equal(4, CInt(Query(sql & "4").Rows(0)(0)))

        ' The whole term: Vat ly's record is copied whole but for the credits.
        tkb.ChuanHoaMonTinChi()
        ' Class 3 moves to new record 5 with 3 credits and keeps campus 3 and the note.
        Assert.Equal(New Object() {5, 3.0, 3, "Ghi chu"}, Query(sql & "3").Rows(0).ItemArray)
        ' No programme detail row names Dai so, so class 2 keeps record 2.
        Assert.Equal({4, 2, 5, 4}, Query("SELECT ID_mon_tc FROM PLAN_LopTinChi_TC ORDER BY ID_lop_tc").Rows.Cast(Of DataRow).Select(Function(x) CInt(x(0))))

        ' Class 2's student class K1 studies on campus 1; the record of campus 0 is copied for it.
        tkb.ChuanHoaMonTinChi_New(2)
        ' Class 2 moves to new record 6, with its credits still 3 and campus 1.
        Assert.Equal(New Object() {6, 3.0, 1}, Query(sql & "2").Rows(0).ItemArray.Take(3).ToArray())
    End Sub

    <Fact>
    Public Sub CapNhatPhamViDangKy_InsertsThenUpdatesTheScope()
        Seed()
        Dim tkb As New ThoiKhoaBieu_SYVEREL(1)
        ' With no table, the scope comes from class 1's student class K1: he 1, khoa 1, 2024 and
        ' specialisation 0.
        tkb.CapNhatPhamViDangKy(1, Nothing)
        Dim sql As String = "SELECT ID_mon_tc, ID_he, ID_khoa, Khoa_hoc, ID_nganh, ID_chuyen_nganh FROM PLAN_PhamViDangKy_TC"
        Assert.Equal(New Object() {1, 1, 1, 2024, 0, 0}, Assert.Single(Query(sql).Rows).ItemArray)
        Dim dtLop As New DataTable
        For Each c As String In {"ID_he", "ID_khoa", "Khoa_hoc", "ID_chuyen_nganh", "ID_lop"}
            dtLop.Columns.Add(c, GetType(Integer))
        Next
        dtLop.Rows.Add(2, 1, 2023, 5, 1)
        ' The table's values overwrite the single existing scope row instead of adding a second
        ' one, and ID_nganh stays 0.
        tkb.CapNhatPhamViDangKy(1, dtLop)
        Assert.Equal(New Object() {1, 2, 1, 2023, 0, 5}, Assert.Single(Query(sql).Rows).ItemArray)
        ' Three classes with specialisations 5, 6, 6 do not agree: 0. A failed write reaches the caller.
        Exec("UPDATE PLAN_LopTinChi_TC SET ID_lops = '1,2,3' WHERE ID_lop_tc = 1")
        dtLop.Rows.Add(2, 1, 2023, 6, 2)
        dtLop.Rows.Add(2, 1, 2023, 6, 3)
        tkb.CapNhatPhamViDangKy(1, dtLop)
        ' The specialisations disagree, so the value is 0, while he, khoa and year still agree and
        ' are kept.
        Assert.Equal(New Object() {1, 2, 1, 2023, 0, 0}, Assert.Single(Query(sql).Rows).ItemArray)
        Exec("DROP TABLE PLAN_PhamViDangKy_TC")
        Assert.ThrowsAny(Of Exception)(Sub() tkb.CapNhatPhamViDangKy(1, dtLop))
    End Sub
End Class
