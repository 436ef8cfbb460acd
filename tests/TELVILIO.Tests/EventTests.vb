Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Event sets, other-event lists, merged classes and class timetables.</summary>
Public Class EventTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Every event gets department 1, and Thu and Tiet default to -1, which the tests use for an
    ''' event not yet placed.
    ''' </summary>
    Private Shared Function Sk(ID_mon As Integer, ID_lop As Integer, So_tiet As Integer, Optional Thu As Integer = -1, Optional Tiet As Integer = -1) As Su_kien
        Return New Su_kien With {.ID_bm = 1, .ID_mon = ID_mon, .ID_lop = ID_lop, .So_tiet = So_tiet, .Thu = Thu, .Tiet = Tiet}
    End Function

    <Fact>
    Public Sub Sukiens_OrdersSubjectsByPeriodsThenClasses_AndListsAClassBySubject()
        Dim sks As New Sukiens
        ' Subject 10: 4 periods, 1 class; 20: 4 periods, 2 classes; 30: 2 periods, 3 classes.
        For Each e In {Sk(10, 1, 4, 0, 1), Sk(30, 1, 2), Sk(30, 2, 2), Sk(30, 3, 2), Sk(20, 1, 4), Sk(20, 2, 4), Sk(10, 1, 4)}
            sks.Add(e)
        Next
        ' Distinct classes per subject are 10:1, 20:2 and 30:3, so sorting by periods and then by
        ' class count gives 20 (4 periods, 2 classes), 10 (4, 1) and 30 (2, 3).
        Assert.Equal({20, 10, 30}, sks.GetDistinctID_mon(1))
        Assert.Equal({1}, sks.GetDistinctID_bm())
        Dim lop1 = sks.SuKienLop_Mon(1, 10)
        ' Index is the position in add order, so class 1's two subject-10 events are the first and
        ' the seventh.
        Assert.Equal({0, 6}, lop1.Select(Function(x) x.Index))
        ' Class 1 has the events at positions 0, 1, 4 and 6.
        Assert.Equal(4, sks.SuKienLop(1).Count)
        Assert.Equal(3, sks.SuKienMon(30).Count)
        ' Of class 1's four events only the first is placed (Thu 0), so three remain at -1.
        Assert.Equal(3, sks.SoCaHocTrongNgay(-1, 1))
    End Sub

    <Fact>
    Public Sub SuKienGhep_ListsEachUnplacedCombinedEventOfTheClassAndSubject()
        Dim sks As New Sukiens
        Dim ghep = EnumNConst_TC.eLOAI_TIET.TIET_GHEP
        sks.Add(New Su_kien With {.ID_mon = 5, .ID_lop = 1, .Thu = 2, .Tiet = 1, .Loai_tiet = ghep})
        sks.Add(New Su_kien With {.ID_mon = 5, .ID_lop = 1, .Loai_tiet = ghep})
        sks.Add(New Su_kien With {.ID_mon = 5, .ID_lop = 2, .Loai_tiet = ghep})
        sks.Add(New Su_kien With {.ID_mon = 5, .ID_lop = 1})
        sks.Add(New Su_kien With {.ID_mon = 5, .ID_lop = 1, .Loai_tiet = ghep})
        ' Event 0 is the placed combined event of class 1 and subject 5; only events 1 and 4 share
        ' its class, subject and combined type without a place, while event 2 has another class
        ' and event 3 is not combined.
        Assert.Equal({1, 4}, sks.SuKienGhep(0).Select(Function(x) x.Index))
        ' Event 3 is not a combined event, so nothing is listed for it.
        Assert.Empty(sks.SuKienGhep(3))
    End Sub

    <Fact>
    Public Sub DaXepLich_CountsOnlyScheduledEvents()
        Dim sks As New Sukiens
        sks.Add(New Su_kien With {.ID_mon = 5, .ID_lop = 1, .Thu = 2, .Tiet = 1, .Da_xep_lich = True})
        sks.Add(New Su_kien With {.ID_mon = 6, .ID_lop = 2, .Thu = 3, .Tiet = 1, .Thu_dau_tien = 3})
        ' Only the first event sets Da_xep_lich, so it counts at Thu 2, Tiet 1 by class and by
        ' subject.
        Assert.True(sks.Da_xep_lich_lop(2, 1, 1))
        Assert.True(sks.Da_xep_lich_mon(2, 1, 5))
        ' The second event sits at Thu 3, Tiet 1 but does not set the flag, so neither check
        ' counts it.
        Assert.False(sks.Da_xep_lich_lop(3, 1, 2))
        Assert.False(sks.Da_xep_lich_mon(3, 1, 6))
        Assert.Equal(3, sks.SuKienLop_Mon_DauTien(2, 6))
        ' The first event sets no Thu_dau_tien, and the lookup gives -1.
        Assert.Equal(-1, sks.SuKienLop_Mon_DauTien(1, 5))
    End Sub

    <Fact>
    Public Sub OtherEventLists_GiveEachItemBackAsItsOwnType()
        Dim gv As New Sukien_gv, phong As New Sukien_phong, lop As New Sukien_lop
        Dim khac As New SukienKhacs
        khac.Add(gv) : khac.Add(phong) : khac.Add(lop)
        Assert.Same(gv, khac.sk_gv(0))
        Assert.Same(phong, khac.sk_phong(1))
        Assert.Same(lop, khac.sk_lop(2))
        ' The accessors cast the item at the index rather than search for one of their type, so a
        ' room item read as a teacher item throws.
        Assert.Throws(Of InvalidCastException)(Function() khac.sk_gv(1))
        Dim khacTC As New SukienKhacs_TC
        Dim gvTC As New TELVILIOSukien_gv, lopTC As New TELVILIOSukien_lop
        khacTC.Add(lopTC) : khacTC.Add(gvTC) : khacTC.Add(New TELVILIOSukien_phong)
        Assert.Same(gvTC, khacTC.sk_gv(1))
        Assert.Same(lopTC, khacTC.sk_lop(0))
        Assert.IsType(Of TELVILIOSukien_phong)(khacTC.sk_phong(2))
        Assert.Equal(3, khacTC.Count)
        Assert.Throws(Of InvalidCastException)(Function() khacTC.sk_phong(0))
    End Sub

    Private Shared Function SkTC(ID As Integer, ID_mon As Integer, Nhom As String, Thu As Integer, Tiet As Integer, Optional So_tiet As Integer = 3) As TELVILIOSu_kien
        ' ID_lop_tc is 100 plus the subject, so all subject-5 events share credit class 105, and
        ' every event has teacher 7.
        Return New TELVILIOSu_kien With {.ID = ID, .ID_mon = ID_mon, .ID_mon_tc = ID_mon, .ID_lop_tc = 100 + ID_mon, .Nhom_nganh = Nhom, .Thu = Thu, .Tiet = Tiet,
            .So_tiet = So_tiet, .Ten_lop_hp = "HP" & ID, .Hoten = "GV" & ID, .Ten_phong = "P" & ID, .ID_cb = 7}
    End Function

    <Fact>
    Public Sub SukiensTC_MapsTheGrid_AndFiltersPlacedAndUnplaced()
        Dim sks As New Sukiens_TC
        sks.Add(SkTC(1, 5, "A", -1, -1))
        sks.Add(SkTC(2, 5, "A", 2, 1))
        sks.Add(SkTC(3, 5, "B", -1, -1))
        sks.Add(SkTC(4, 6, "A", 1, 4))
        ' Only the second and fourth events go into the grid, giving two rows.
        Dim dt = sks.Mapping({sks(1), sks(3)}.ToList)
        Assert.Equal(2, dt.Rows.Count)
        ' Identity holds 1, the event's position in sks, and not its ID, 2.
        Assert.Equal({"HP2", "GV2", "P2", "1", "2", "7"}, {dt.Rows(0)("Ten_lop_hp"), dt.Rows(0)("Ho_ten"), dt.Rows(0)("Ten_phong"), dt.Rows(0)("Identity"), dt.Rows(0)("Thu"), dt.Rows(0)("ID_CB")}.Select(Function(x) x.ToString))
        ' The column caption joins the heading text and a number with a semicolon.
        Assert.Equal("Giáo viên;300", dt.Columns("Ho_ten").Caption)
        ' The pairs are (5, A), (5, B) and (6, A).
        Assert.Equal(3, sks.Distinct_Mon_Nhom().Rows.Count)
        ' Without a third argument only the unplaced event 1 matches, with 1 only the placed event
        ' 2, and with -1 both.
        Assert.Equal({1}, sks.GetBy_Mon_Nhom(5, "A").Select(Function(x) x.ID))
        Assert.Equal({2}, sks.GetBy_Mon_Nhom(5, "A", 1).Select(Function(x) x.ID))
        Assert.Equal({1, 2}, sks.GetBy_Mon_Nhom(5, "A", -1).Select(Function(x) x.ID))
        Assert.Equal({1, 2, 3}, sks.GetBy_Lop_TC(105).Select(Function(x) x.ID))
        ' Of the three class-105 events, 1 and 3 are unplaced and event 2 alone is placed.
        Assert.Equal({1, 3}, sks.LoadBy_Mon_Lop(5, 105).Select(Function(x) x.ID))
        Assert.Equal({2}, sks.LoadBy_Mon_Lop_Da_Xep(5, 105).Select(Function(x) x.ID))
        ' Only event 4 has subject 6 at Thu 1, Tiet 4.
        Assert.Equal({4}, sks.GetBy_Thu_Tiet(6, 1, 4).Select(Function(x) x.ID))
    End Sub

    <Fact>
    Public Sub CheckNhomThuTiet_BlocksTheEventsRangeInclusive()
        Dim sks As New Sukiens_TC
        sks.Add(SkTC(1, 5, "A", 2, 2))
        sks.Add(SkTC(2, 5, "A", -1, -1))
        ' The group-A event starts at period 2 and runs 3 periods, covering 2 to 4 inclusive, so 2
        ' and 4 are blocked while 1 and 5 are free.
        Assert.False(sks.CheckNhom_Thu_Tiet("A", 2, 2))
        Assert.False(sks.CheckNhom_Thu_Tiet("A", 2, 4))
        Assert.True(sks.CheckNhom_Thu_Tiet("A", 2, 5))
        Assert.True(sks.CheckNhom_Thu_Tiet("A", 2, 1))
        ' Another group, or the same group on another day, is never blocked; the unplaced event at
        ' -1 blocks nothing.
        Assert.True(sks.CheckNhom_Thu_Tiet("B", 2, 3))
        Assert.True(sks.CheckNhom_Thu_Tiet("A", 3, 3))
    End Sub

    Private Shared Sub Catalog()
        ' Two classes, two subjects, one teacher, one room, a plan year and its first four weeks,
        ' shared by the timetable tests.
        Exec("INSERT INTO STU_Lop(Ten_lop, Ra_truong) VALUES (N'K1A', 0), (N'K1B', 0)")
        Exec("INSERT INTO dmMonHoc(Ky_hieu, Ten_mon) VALUES (N'GT1', N'Giai tich'), (N'VL1', N'Vat ly')")
        Exec("INSERT INTO dmGiaoVien(Ma_cb, Ho_ten) VALUES (N'GV01', N'Nguyen Van A')")
        Exec("INSERT INTO dmPhong(So_phong) VALUES (N'A101')")
        Exec("INSERT INTO PLAN_KeHoachNam(Nam_hoc) VALUES (N'2024-2025')")
        Exec("INSERT INTO PLAN_KeHoachTuan(ID_kh, Hoc_ky, Tuan_thu, Nam, Tu_ngay, Den_ngay) VALUES (1, 1, 1, 2024, '2024-09-02', '2024-09-08'), " &
             "(1, 1, 2, 2024, '2024-09-09', '2024-09-15'), (1, 1, 3, 2024, '2024-09-16', '2024-09-22'), (1, 1, 4, 2024, '2024-09-23', '2024-09-29')")
    End Sub

    <Fact>
    Public Sub LopGhep_LoadsListsSavesAndDeletesMergedClasses()
        Catalog()
        Exec("INSERT INTO PLAN_KeHoachMon(ID_lop, ID_mon, Hoc_ky, Nam_hoc, Ly_thuyet, Thuc_hanh) VALUES (1, 1, 1, N'2024-2025', 30, 0), (2, 1, 1, N'2024-2025', 30, 0)")
        Exec("INSERT INTO PLAN_LopGhep(Hoc_ky, Nam_hoc, ID_mon, Ten_lop_ghep, So_tiet, ID_phong, ID_cb, Ca_hoc, So_sv, So_tiet_tuan, Tu_tuan, Den_tuan, So_lop_HocPhan) " &
             "VALUES (1, N'2024-2025', 2, N'VL-K1', 30, 1, 1, 1, 80, 3, 2, 3, 1)")
        ' The details name class 2 before class 1, yet the list below shows 'K1A,K1B'.
        Exec("INSERT INTO PLAN_LopGhepChiTiet(ID_lop_ghep, ID_lop) VALUES (1, 2), (1, 1)")
        Dim bll As New LopGhep_BLL(1, "2024-2025")
        Assert.Equal(1, bll.Count)
        Dim r = bll.DanhSachLopGhep().Rows(0)
        ' Ca_hoc 1 is shown as 'Ca Chiều', and the room, teacher and subject names come from the
        ' catalog rows by their IDs.
        Assert.Equal({"VL-K1", "Vat ly", "A101", "Nguyen Van A", "Ca Chiều", "K1A,K1B", "2", "3", "80"},
                     {r("Ten_lop_ghep"), r("Ten_mon"), r("Phong_hoc"), r("Giao_vien"), r("Ca_hoc"), r("dsLop_ghep"), r("Tu_tuan_thu"), r("Den_tuan_thu"), r("So_sv")}.Select(Function(x) x.ToString))
        ' With a leading 1 nothing is found and with 3 the merged class is, and that class runs
        ' weeks 2 to 3.
        Assert.Equal(0, New LopGhep_BLL(1, 1, "2024-2025").Count)
        Assert.Equal(1, New LopGhep_BLL(3, 1, "2024-2025").Count)

        Dim moi As New LopGhep With {.Hoc_ky = 1, .Nam_hoc = "2024-2025", .ID_mon = 1, .Ten_lop_ghep = "GT-K1", .Tu_tuan = 1, .Den_tuan = 4}
        moi.LopGhepChiTiet.Add(New LopGhepChiTiet With {.ID_lop = 1, .ID_kh_mon = 1})
        moi.LopGhepChiTiet.Add(New LopGhepChiTiet With {.ID_lop = 2, .ID_kh_mon = 2})
        ' Saving the new merged class (ID 2) writes its ID into the plan rows named by ID_kh_mon 1
        ' and 2.
        bll.Luu_LopGhep(True, moi)
        Assert.Equal("2,2", String.Join(",", Query("SELECT ID_lop_ghep FROM PLAN_KeHoachMon ORDER BY ID_kh_mon").AsEnumerable.Select(Function(x) x(0))))
        bll = New LopGhep_BLL(1, "2024-2025")
        ' A fresh load is needed to see the saved class, found by Tim_idx with both detail rows.
        Assert.Equal(2, bll(bll.Tim_idx(2)).LopGhepChiTiet.Count)
        bll.Xoa_LopGhep(2)
        Assert.Equal(0, Query("SELECT * FROM PLAN_LopGhepChiTiet WHERE ID_lop_ghep = 2").Rows.Count)
        Assert.Equal(1, Query("SELECT * FROM PLAN_LopGhep").Rows.Count)
        ' Deleting removes the detail rows and the merged class and puts the plan rows' link back
        ' to 0.
        Assert.Equal("0,0", String.Join(",", Query("SELECT ID_lop_ghep FROM PLAN_KeHoachMon ORDER BY ID_kh_mon").AsEnumerable.Select(Function(x) x(0))))
    End Sub

    ''' <summary>
    ''' Class 1 studies Giai tich (whole class) and Vat ly (group 1 with class 2, group 2 alone); the
    ''' study periods are weeks 1-4.
    ''' </summary>
    Private Shared Sub Timetable()
        ' The holiday takes periods 1-8 on week 1's first day; credit class 1 is Giai tich for the
        ' whole class with teacher 1 and room 1, credit class 2 is Vat ly group 1 for classes 1
        ' and 2 in weeks 2-3, and credit class 3 is Vat ly group 2 for class 1 in weeks 1-2.
        Catalog()
        Exec("INSERT INTO PLAN_SuKienKhac(Nam_hoc, Noi_dung, Tu_ngay, Den_ngay, Tu_tiet, Den_tiet) VALUES (N'2024-2025', N'Nghỉ lễ', '2024-09-02', '2024-09-02', 1, 8)")
        Exec("INSERT INTO PLAN_NhipHoc(ID_lop, Ky_dang_ky, Tu_tuan, Den_tuan) VALUES (1, 1, 1, 4), (2, 1, 1, 4)")
        Exec("INSERT INTO PLAN_MonTinChi_TC(Ky_dang_ky, ID_mon) VALUES (1, 1), (1, 2)")
        Exec("INSERT INTO PLAN_LopTinChi_TC(ID_mon_tc, STT_lop, ID_cb, Tu_tuan, Den_tuan, ID_lops, Nhom_chuyen_nganh) VALUES (1, 1, 1, 1, 4, N'1', N''), (2, 1, NULL, 1, 4, N'1,2', N'1'), (2, 2, NULL, 1, 4, N'1', N'2')")
        Exec("INSERT INTO PLAN_SuKienTinChi_TC(ID_lop_tc, Thu, Tiet, So_tiet, ID_phong, Tu_tuan, Den_tuan) VALUES (1, 1, 1, 3, 1, 1, 4), (2, 1, 3, 2, 0, 2, 3), (3, 1, 4, 2, 0, 1, 2)")
    End Sub

    <Fact>
    Public Sub ThoiKhoaBieuLop_ShowsTheClassWeekForScreenAndPrint()
        Timetable()
        Dim bll As New PLAN_SukiensTinChi_TC_BLL("2024-2025", 1)
        ' The name gives the weeks, the day span they cover and, after four dashes, each holiday
        ' in that span.
        Assert.Equal("Tuần 01-04, Ngày 02/09/2024-29/09/2024----Nghỉ lễ( Ngày 02/09/2024 )", bll.GetTenNhip(1, 4))
        Dim cell As String = bll.ThoiKhoaBieuLop("1", 1).Rows(0)("T1_1")
        ' Periods 1-3 share the T1_1 cell, so Giai tich (from period 1) and Vat ly group 1 (from
        ' period 3) are joined by a dash line; only Giai tich has a room and a teacher line.
        Assert.Equal("<color=#007bff>Giai tich" & vbCrLf & "<b>(Tuần 1-4)</b>" & vbCrLf & "Lý thuyết" & vbCrLf & "<b>PA101</b>" & vbCrLf & "<b>GV: Nguyen Van A</b><i><b></b></i></color>" &
                     vbCrLf & "-----" & vbCrLf & "<color=#6610f2>Vat ly" & vbCrLf & "<b>(Tuần 2-3)</b>" & vbCrLf & "Lý thuyết<i><b></b></i></color>", cell)
        Dim pr = bll.ThoiKhoaBieuLop_Print("1", 1)
        ' For print, group 1's two lessons take two rows, the first with So_dong 2 and the second
        ' blank, and group 2 takes one row.
        Assert.Equal({"1/0/2", "1/1/", "2/0/1"}, pr.AsEnumerable.Select(Function(x) x("Nhom_chuyen_nganh") & "/" & x("Idx") & "/" & x("So_dong").ToString))
        ' The print text drops the markup and the teacher line.
        Assert.Equal("Giai tich" & vbCrLf & "(Tuần 1-4)" & vbCrLf & "Lý thuyết" & vbCrLf & "PA101", pr.Rows(0)("T1_1").ToString)
        Assert.Equal("Vat ly" & vbCrLf & "(Tuần 2-3)" & vbCrLf & "Lý thuyết", pr.Rows(1)("T1_1").ToString)
        Assert.Equal(bll.GetTenNhip(1, 4), pr.Rows(2)("PLAN_NhipHoc_Ten_nhip").ToString)
        ' No numeric class ID gives empty tables.
        Assert.Equal({0, 0, 0}, {bll.ThoiKhoaBieuLop("", 1).Rows.Count, bll.ThoiKhoaBieuLop_Print("x", 1).Rows.Count, bll.Ten_mon("", 1).Rows.Count})
        ' A class with a study period and no sessions gets its single row with no group.
        Exec("INSERT INTO STU_Lop(Ten_lop, Ra_truong) VALUES (N'K1C', 0)")
        Exec("INSERT INTO PLAN_NhipHoc(ID_lop, Ky_dang_ky, Tu_tuan, Den_tuan) VALUES (3, 1, 1, 4)")
        For Each t In {bll.ThoiKhoaBieuLop("3", 1), bll.ThoiKhoaBieuLop_Print("3", 1)}
            ' Class 3 has a study period but no sessions, and shows one row with an empty group on
            ' screen and in print.
            Assert.Equal({"K1C/"}, t.AsEnumerable.Select(Function(x) x("Ten_lop") & "/" & x("Nhom_chuyen_nganh")))
        Next
    End Sub

    <Fact>
    Public Sub ThoiKhoaBieuLop_PutsPeriodsUpTo3InTheMorningCell_AndGroupSessionsInTheirGroupRow()
        Timetable()
        ' Exams on a Tuesday (Thu 1) for Giai tich and on a Wednesday for Vat ly-2.
        Exec("INSERT INTO PLAN_LopTinChi_KeHoachThi(ID_kh, ID_lop_tc, Ngay_thi) VALUES (1, 1, '2024-09-10'), (1, 3, '2024-09-11')")
        Dim bll As New PLAN_SukiensTinChi_TC_BLL("2024-2025", 1)
        Dim dt = bll.ThoiKhoaBieuLop("1", 1)
        Assert.Equal({"1", "2"}, dt.AsEnumerable.Select(Function(x) x("Nhom_chuyen_nganh").ToString))
        Assert.Contains("Vat ly", dt.Rows(0)("T1_1").ToString)
        Assert.Equal("", dt.Rows(0)("T1_2").ToString)
        ' The group-1 lesson stays in group 1's row, while the whole-class Giai tich lesson
        ' appears in group 2's row too.
        Assert.DoesNotContain("Vat ly", dt.Rows(1)("T1_1").ToString)
        Assert.Contains("Giai tich", dt.Rows(1)("T1_1").ToString)
        ' Vat ly group 2 starts at period 4, past the morning cell, so it goes to T1_2 with its
        ' own weeks 1-2.
        Assert.Contains("(Tuần 1-2)", dt.Rows(1)("T1_2").ToString)
        Assert.Contains("Thi 10/09/2024", dt.Rows(1)("T1_1").ToString)
        ' Only Giai tich's exam falls on a Thu-1 day, so the mark is in T1_1 and not in T1_2.
        Assert.DoesNotContain("Thi ", dt.Rows(1)("T1_2").ToString)
        ' Class 2 has group 1's lessons only: its one row is group 1's, on screen and in print.
        For Each r As DataRow In {bll.ThoiKhoaBieuLop("2", 1).Rows(0), bll.ThoiKhoaBieuLop_Print("2", 1).Rows(0)}
            Assert.Equal("1", r("Nhom_chuyen_nganh").ToString)
            Assert.Contains("Vat ly", r("T1_1").ToString)
        Next
    End Sub

    <Fact>
    Public Sub SuKienLopAndNhomLop_MergeTheRowsOfEachClass()
        Timetable()
        Dim bll As New PLAN_SukiensTinChi_TC_BLL("2024-2025", 1)
        Dim sk = bll.SuKienLop("1,2", 1)
        ' Class 1 takes all three credit classes, and class 2 only Vat ly group 1, whose class
        ' list is '1,2'; each name joins the subject with its STT_lop.
        Assert.Equal({"1:Giai tich-1", "1:Vat ly-1", "1:Vat ly-2", "2:Vat ly-1"}, sk.AsEnumerable.Select(Function(x) x("ID_lop") & ":" & x("Ten_lop_hp")).OrderBy(Function(x) x))
        Dim nhom = bll.NhomLop("1,2", 1)
        ' Class 1 has the whole-class lesson with no group plus groups 1 and 2, and class 2 has
        ' group 1 alone.
        Assert.Equal({"1:", "1:1", "1:2", "2:1"}, nhom.AsEnumerable.Select(Function(x) x("ID_lop") & ":" & x("Nhom_chuyen_nganh")))
        Assert.Equal({"Giai tich", "Vat ly"}, bll.Ten_mon("1,2", 1).AsEnumerable.Select(Function(x) x("Ten_mon").ToString))
    End Sub
End Class
