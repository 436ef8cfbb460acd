Imports TELVILIO.Bussines
Imports TELVILIO.Objects

''' <summary>Grades core: loading a grade context, averages and letters, records and locks, small rules.</summary>
Public Class GradesCoreTests
    Inherits DatabaseTest

    ''' <summary>
    ''' The academic year that every seeded row and every context constructor shares. It is
    ''' concatenated into the SQL, so changing it here keeps the seed data and the lookups in step.
    ''' </summary>
    Private Const NAM As String = "2020-2021"

    ''' <summary>
    ''' Class 10 of programme 1 studies subject 1 (3 credits) in term 1 of 2020-2021 with two
    ''' components in group 1 (CC 10 %, KT 20 %, group weight Ty_le_nhom) and an exam; letters A..F.
    ''' Student 1 has CC 8, KT 6 and exam 7; student 2 has no record.
    ''' </summary>
    Private Shared Sub Seed(Optional ByVal Ty_le_nhom As Integer = 30)
        ' The tests count on the rows getting IDs 1, 2, ... in insert order (subject 1, students 1
        ' and 2, components 1 to 3, grade record 1), and they hard-code those IDs.
        Exec("INSERT INTO dmMonHoc (Ky_hieu, Ten_mon, ID_bm) VALUES ('TOAN1', N'Toán 1', 0)")
        Exec("INSERT INTO PLAN_ChuongTrinhDaoTaoChiTiet (ID_dt, ID_mon, So_hoc_trinh, Ky_thu) VALUES (1, 1, 3, 1)")
        Exec("INSERT INTO STU_HoSoSinhVien (Ma_sv, Ho_ten, ID_lop, ID_dt) VALUES ('SV01', N'An', 10, 1)")
        Exec("INSERT INTO STU_HoSoSinhVien (Ma_sv, Ho_ten, ID_lop, ID_dt) VALUES ('SV02', N'Bình', 10, 1)")
        Exec("INSERT INTO MARK_ThanhPhanMon (STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom) VALUES (1, 'CC', N'Chuyên cần', 10, 1, 1, N'Quá trình', 30)")
        Exec("INSERT INTO MARK_ThanhPhanMon (STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom) VALUES (2, 'KT', N'Kiểm tra', 20, 0, 1, N'Quá trình', 30)")
        ' BT is in the catalogue but no MARK_ThanhPhanMon_Lop row links it to class 10, so the
        ' class context reports it unchecked.
        Exec("INSERT INTO MARK_ThanhPhanMon (STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom) VALUES (3, 'BT', N'Bài tập', 15, 0, 0, '', 0)")
        ' Each string fills ID_thanh_phan and Ty_le, giving CC 10 and KT 20. Nhom is fixed at 1,
        ' and the group weight comes from the parameter so the group-weight test can reseed at 40.
        For Each tp As String In {"1, 10", "2, 20"}
            Exec("INSERT INTO MARK_ThanhPhanMon_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop, ID_mon, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom) VALUES ('P1', 1, '" & NAM & "', 10, 1, " & tp & ", 1, " & Ty_le_nhom & ")")
        Next
        ' Each tuple is ID_xep_loai, letter, lower bound, upper bound, Diem_so. The bands leave
        ' gaps such as 8.4 to 8.5, and callers round to one decimal before converting.
        For Each qd As String In {"1, 'A', 8.5, 10, 4", "2, 'B', 7.0, 8.4, 3", "3, 'C', 5.5, 6.9, 2", "4, 'D', 4.0, 5.4, 1", "5, 'F', 0, 3.9, 0"}
            Exec("INSERT INTO MARK_DiemQuyDoi (ID_xep_loai, Diem_chu, Tu_diem, Den_diem, Diem_so) VALUES (" & qd & ")")
        Next
        ' The only grade record (ID_diem 1), for student 1. Student 2 gets none, so a class
        ' context loads exactly one record.
        Exec("INSERT INTO MARK_Diem (ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES ('P1', 1, 1, 1, 1, '" & NAM & "')")
        Exec("INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom, Diem, Hoc_ky, Nam_hoc) VALUES (1, 1, 10, 1, " & Ty_le_nhom & ", 8, 1, '" & NAM & "')")
        Exec("INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom, Diem, Hoc_ky, Nam_hoc) VALUES (1, 2, 20, 1, " & Ty_le_nhom & ", 6, 1, '" & NAM & "')")
        ' The stored TBCMH 6.9 and letter C match what Tinh_TBCHP computes at the default group
        ' weight of 30, so stored and computed values agree.
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so) VALUES (1, 1, 1, '" & NAM & "', 7, 6.9, 'C', 2)")
    End Sub

    ''' <summary>
    ''' Ordered by ID_sv so the list rows follow the IDs that the records use.
    ''' </summary>
    Private Shared Function DanhSachSinhVien() As DataTable
        Return Query("SELECT ID_sv, Ma_sv, Ho_ten FROM STU_HoSoSinhVien ORDER BY ID_sv")
    End Function
    ''' <summary>
    ''' This seeds as well, so a test that calls it must not also call Seed, or every row would be
    ''' inserted twice.
    ''' </summary>
    Private Shared Function Lop(Optional ByVal Ty_le_nhom As Integer = 30) As Diem_Bussines
        Seed(Ty_le_nhom)
        Return New Diem_Bussines("P1", 0, 1, NAM, "10", 1, DanhSachSinhVien())
    End Function

    <Fact>
    Public Sub ClassContext_LoadsSubjectsComponentsAndRecords()
        Dim bll As Diem_Bussines = Lop()
        Assert.Equal(1, bll.Count)
        Assert.Equal("1", bll(0).ID_sv)
        Assert.Equal(2, bll(0).dsDiemThanhPhan.Count)
        Assert.Equal(1, bll(0).dsDiemThi.Count)
        Assert.Equal(7.0, bll(0).dsDiemThi(0).Diem_thi)
        Assert.Equal(1, bll.TELVILIOMonHoc.Count)
        Assert.Equal("TOAN1", CType(bll.TELVILIOMonHoc(0), TELVILIOMonHoc).Ky_hieu)
        Assert.Equal(3.0, bll.TELVILIOMonHoc(0).So_hoc_trinh)
        ' The catalogue has three components; the class uses two of them, with its own weights.
        Assert.Equal(3, bll.TELVILIOThanhPhanDiem.Count)
        Assert.Equal({True, True, False}, {bll.TELVILIOThanhPhanDiem(0).Checked, bll.TELVILIOThanhPhanDiem(1).Checked, bll.TELVILIOThanhPhanDiem(2).Checked})
        ' Tim_idx gives the position of a student's record for a subject, and -1 for student 2,
        ' who has none.
        Assert.Equal(0, bll.Tim_idx("1", 1))
        Assert.Equal(-1, bll.Tim_idx("2", 1))
        bll.Remove(0)
        Assert.Equal(0, bll.Count)
    End Sub

    <Fact>
    Public Sub StudentContext_LoadsOnlyThatStudent()
        Seed()
        Exec("INSERT INTO MARK_Diem (ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc) VALUES ('P1', 2, 1, 1, 1, '" & NAM & "')")
        Dim bll As New Diem_Bussines("P1", "2", 1)
        Assert.Equal(1, bll.Count)
        Assert.Equal("2", bll(0).ID_sv)
        Assert.Equal(0, bll(0).dsDiemThi.Count)
        Assert.Equal(1, bll.TELVILIOMonHoc.Count)
    End Sub

    <Fact>
    Public Sub EveryOtherConstructorLoadsItsContext()
        Seed()
        ' These rows feed tables that only some constructors read: the graduation ranking, the
        ' year ranking, the exam components and the rounding parameter.
        Exec("INSERT INTO MARK_XepLoai (Loai, ID_xep_loai, Xep_loai, Tu_diem, Den_diem) VALUES ('XepHangTotNghiep_He10', 1, N'Giỏi', 8, 10)")
        Exec("INSERT INTO MARK_XepHangNamDaoTao (ID_xep_hang, Tu_tin_chi, Den_tin_chi, Nam_thu) VALUES (1, 0, 30, 1)")
        Exec("INSERT INTO MARK_ThanhPhanThi (STT, Ky_hieu, Ten_thanh_phan, Ty_le) VALUES (1, 'VD', N'Vấn đáp', 100)")
        Exec("INSERT INTO SYS_ThamSoHeThong (Ten_tham_so, Gia_tri, Active) VALUES ('Lam_tron_TBCMH', 1, 1)")
        Exec("INSERT INTO MARK_ThanhPhanMon_Lop (ID_dv, Hoc_ky, Nam_hoc, ID_lop_tc, ID_mon_tc, ID_thanh_phan, Ty_le) VALUES ('P1', 1, '" & NAM & "', 5, 7, 2, 40)")
        Exec("INSERT INTO PLAN_SinhVienDangKy_TC (ID_sv, ID_lop_tc, ID_mon, Hoc_ky, Nam_hoc) VALUES (1, 5, 1, 1, '" & NAM & "')")
        ' One subject by class list, and by student batches for an exam room.
        For Each PhongThi As Boolean In {False, True}
            ' Both values of PhongThi must give the same record, marks and checked components for
            ' this data.
            Dim mon As New Diem_Bussines("P1", 1, NAM, 1, "10", DanhSachSinhVien(), PhongThi, True)
            Assert.Equal(1, mon.Count)
            Assert.Equal(2, mon(0).dsDiemThanhPhan.Count)
            Assert.True(mon.TELVILIOThanhPhanDiem(1).Checked)
        Next
        ' Programmes as a list; the full form with the progress filter (subjects planned for term 1).
        Assert.Equal(1, New Diem_Bussines("P1", 0, 1, NAM, "10", "1", DanhSachSinhVien()).TELVILIOMonHoc.Count)
        ' The trailing "1" filters to the subjects planned for term 1, and TOAN1 has Ky_thu 1.
        Dim full As New Diem_Bussines("P1", 0, 1, NAM, "10", 1, DanhSachSinhVien(), "1")
        Assert.Equal(1, full.Count)
        Assert.Equal(1, full.TELVILIOMonHoc.Count)
        ' A credit class: its own component weight, one flat mark per row.
        Dim tc As New Diem_Bussines("P1", 1, NAM, 1, 7, 5, DanhSachSinhVien())
        ' Ty_le is 40 from the credit-class row, not class 10's 20. The count of 2 matches record
        ' 1's two component marks, with CC's 8 first.
        Assert.Equal(40, tc.TELVILIOThanhPhanDiem(1).Ty_le)
        Assert.Equal(2, tc.Count)
        Assert.Equal(8.0, tc(0).dsDiemThanhPhan.Diem)
        ' The KyPhu form and the programme form keep to their programme: none of the class's records
        ' belong to programme 2.
        Assert.Equal(0, New Diem_Bussines("P1", 0, 1, NAM, "10", 2, DanhSachSinhVien(), False).Count)
        Assert.Equal(0, New Diem_Bussines("P1", 0, 1, NAM, "10", 2, DanhSachSinhVien()).Count)
        ' A subject of a programme (second major).
        Dim nganh2 As New Diem_Bussines(1, NAM, 1, 1, DanhSachSinhVien())
        Assert.Equal(1, nganh2.Count)
        Assert.Equal(1, nganh2.TELVILIOMonHoc.Count)
    End Sub

    <Fact>
    Public Sub CourseAverageAndLetter()
        Dim bll As Diem_Bussines = Lop()
        ' Group 1 holds 8 x 10 + 6 x 20 at weight 30: (200 + 7 x 70) / 100 = 6.9.
        Dim tbc As Double = bll.Tinh_TBCHP(bll(0), 1, 1, NAM, bll.TELVILIOThanhPhanDiem, False)
        ' Traced: 8 x 10 + 6 x 20 = 200, and the exam takes 100 - 30 = 70, so 7 x 70 = 490 and 690
        ' / 100 = 6.9. The result is rounded because it is a floating-point sum.
        Assert.Equal(6.9, Math.Round(tbc, 2))
        Assert.Equal("C", bll.QuyDoiDiemChu(Math.Round(tbc, 1)))
        ' No band covers -1, so the letter is empty.
        Assert.Equal("", bll.QuyDoiDiemChu(-1))
        Dim TBCMH As Double, Diem_chu As String = ""
        bll.TinhTBCMH_DiemChu(1, 7, TBCMH, Diem_chu)
        Assert.Equal(6.9, TBCMH)
        Assert.Equal("C", Diem_chu)
        ' Without a record only the exam counts.
        bll.TinhTBCMH_DiemChu(0, 8.6, TBCMH, Diem_chu)
        ' 8.6 is at least 8.5, the lower bound of A.
        Assert.Equal("A", Diem_chu)
    End Sub

    <Fact>
    Public Sub ComponentGroupsAreWeightedByTyLeNhom()
        ' The same marks in a group weighing 40 %: 200 x 40 / 30 = 266.67, plus 7 x 60, over 100.
        Dim bll As Diem_Bussines = Lop(40)
        Assert.Equal(6.87, Math.Round(bll.Tinh_TBCHP(bll(0), 1, 1, NAM, bll.TELVILIOThanhPhanDiem, False), 2))
        ' The component-only average of group 1: (8 x 40 + 6 x 40) / 30 over a group count of
        ' 80 / 30 rounded (3) gives 6.2.
        Dim dtNhom As New DataTable
        ' The view lists the group numbers to average, and one row selects group 1.
        dtNhom.Columns.Add("Nhom", GetType(Integer))
        dtNhom.Rows.Add(1)
        Assert.Equal(6.2, bll.Tinh_TBCBP(1, NAM, bll.TELVILIOThanhPhanDiem, bll(0).dsDiemThanhPhan, dtNhom.DefaultView, False))
        ' With no component mark the exam score stands alone.
        Exec("DELETE FROM MARK_DiemThanhPhan")
        Dim ds As New Diem_Bussines("P1", 0, 1, NAM, "10", 1, DanhSachSinhVien())
        Assert.Equal(7.0, Math.Round(ds.Tinh_TBCHP(ds(0), 1, 1, NAM, ds.TELVILIOThanhPhanDiem, False), 2))
    End Sub

    <Fact>
    Public Sub LetterAtEachBoundaryOfTheConversionTable()
        Seed()
        ' The letters come from the seeded MARK_DiemQuyDoi bands, so Seed is still needed with the
        ' parameterless constructor.
        Dim bll As New Diem_Bussines()
        ' Each band is tested at both ends: the upper bounds 10, 8.4, 6.9, 5.4, 3.9 and the lower
        ' bounds 8.5, 7.0, 5.5, 4.0, 0.
        Dim diem() As Double = {10, 8.5, 8.4, 7.0, 6.9, 5.5, 5.4, 4.0, 3.9, 0}
        Dim chu() As String = {"A", "A", "B", "B", "C", "C", "D", "D", "F", "F"}
        For i As Integer = 0 To diem.Length - 1
            Assert.Equal(chu(i), bll.QuyDoiDiemChu(diem(i)))
        Next
    End Sub

    <Fact>
    Public Sub BestOfTwoSittingsChosenPerTerm()
        Seed()
        ' A second sitting in term 1 (exam 9, TBCMH 8.6, A) and a first sitting in term 2 (exam 3,
        ' TBCMH 3.5, F). With the seeded sitting there are three.
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so) VALUES (1, 2, 1, '" & NAM & "', 9, 8.6, 'A', 4)")
        Exec("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Diem_thi, TBCMH, Diem_chu, Diem_so) VALUES (1, 1, 2, '" & NAM & "', 3, 3.5, 'F', 0)")
        ' Term 0 and an empty year load the sittings of every term, which is why all three appear.
        Dim bll As New Diem_Bussines("P1", 0, 0, "", "10", 1, DanhSachSinhVien())
        Dim thi As TELVILIODiemThi = bll(0).dsDiemThi
        Assert.Equal(3, thi.Count)
        Assert.Equal(8.6, thi.TBCMH_max(1, NAM))
        Assert.Equal("A", thi.Diem_chu_max(1, NAM))
        Assert.Equal(3.5, thi.TBCMH_max(2, NAM))
        Assert.Equal(8.6, thi.TBCMH_max(0, ""))
        Assert.Equal(3.5, thi.TBCMH_min_TongHop())
        Assert.Equal(7.0, thi.Diem_thi_lan(1, NAM, 1))
        ' A sitting number with no row gives -1.
        Assert.Equal(-1.0, thi.Diem_thi_lan(1, NAM, 3))
        Assert.Equal(9.0, thi.Diem_thi_max(1, NAM))
        ' The term a record counts in is that of its best sitting.
        Assert.Equal(1, thi.Hoc_ky_xet(0, ""))
    End Sub

    <Fact>
    Public Sub RecordsSittingsAndLocks()
        Seed()
        Dim bll As New Diem_Bussines()
        Dim d As New TELVILIODiem With {.ID_dv = "P1", .ID_sv = "2", .ID_mon = 1, .ID_dt = 1, .Hoc_ky = 1, .Nam_hoc = NAM, .Tinh_tich_luy = True}
        Dim ID_diem As Integer = bll.ThemMoi_TELVILIODiem(d)
        ' The second grade record inserted, so it gets ID 2.
        Assert.Equal(2, ID_diem)
        Assert.Equal(1, bll.CheckExist_svDiem("P1", "2", 1, 1))
        Dim thi As New TELVILIODiemThi With {.Lan_thi = 1, .Hoc_ky_thi = 1, .Nam_hoc_thi = NAM, .Diem_thi = 5, .TBCMH = 5.2, .Diem_chu = "D", .Diem_so = 1}
        Assert.True(bll.ThemMoi_TELVILIODiemThi(ID_diem, thi) > 0)
        Assert.Equal(1, bll.CheckExist_svDiemThi(ID_diem, 1, 1, NAM, False))
        Assert.Equal(0, bll.CheckExist_svDiemThi(ID_diem, 2, 1, NAM, False))
        thi.Diem_thi = 6
        Assert.Equal(1, bll.CapNhat_TELVILIODiemThi(thi, ID_diem, 1))
        Assert.Equal(6.0, CDbl(Query("SELECT Diem_thi FROM MARK_DiemThi WHERE ID_diem = 2").Rows(0)(0)))
        Dim tp As New TELVILIODiemThanhPhan With {.ID_thanh_phan = 1, .Ty_le = 10, .Diem = 9, .Hoc_ky_TP = 1, .Nam_hoc_TP = NAM}
        bll.ThemMoi_TELVILIODiemThanhPhan(ID_diem, tp)
        Assert.Equal(1, bll.CheckExist_svDiemThanhPhan(ID_diem, 1, 1, NAM, False))
        ' Deletes go child rows first (component, then sitting, then the record itself), and each
        ' call reports one row removed.
        Assert.Equal(1, bll.Xoa_TELVILIODiemThanhPhan(ID_diem, 1, 1, NAM, False))
        Assert.Equal(1, bll.Xoa_TELVILIODiemThi(ID_diem, 1, NAM, 1, False))
        Assert.Equal(1, bll.Xoa_TELVILIODiem(ID_diem))
        Assert.Equal(0, bll.CheckExist_svDiem("P1", "2", 1, 1))
    End Sub

    <Fact>
    Public Sub LockedMarkIsNotOverwritten()
        Seed()
        Dim bll As New Diem_Bussines()
        Assert.Equal(1, bll.Lock_UnLock_Diem("1", 1, 1, 1))
        Dim thi As New TELVILIODiemThi With {.Lan_thi = 1, .Hoc_ky_thi = 1, .Nam_hoc_thi = NAM, .Diem_thi = 2, .TBCMH = 2, .Diem_chu = "F", .Diem_so = 0}
        Assert.Equal(0, bll.CapNhat_TELVILIODiemThi(thi, 1, 1))
        bll.CapNhat_TELVILIODiemThanhPhanLock(1, 1)
        Assert.Equal(0, bll.CapNhat_TELVILIODiemThanhPhan(New TELVILIODiemThanhPhan With {.Diem = 1, .Ty_le = 10, .Hoc_ky_TP = 1, .Nam_hoc_TP = NAM}, 1, 1))
        Dim dt As DataTable = Query("SELECT t.Diem_thi, t.Diem_chu, t.Locked, tp.Diem FROM MARK_DiemThi t JOIN MARK_DiemThanhPhan tp ON tp.ID_diem = t.ID_diem AND tp.ID_thanh_phan = 1")
        Assert.Equal(7.0, CDbl(dt.Rows(0)("Diem_thi")))
        Assert.Equal("C", CStr(dt.Rows(0)("Diem_chu")))
        Assert.Equal(8.0, CDbl(dt.Rows(0)("Diem")))
        ' Unlocked, the same update goes through.
        bll.CapNhat_TELVILIODiemThiLock(1, 0, 1)
        Assert.Equal(1, bll.CapNhat_TELVILIODiemThi(thi, 1, 1))
        Assert.Equal("F", CStr(Query("SELECT Diem_chu FROM MARK_DiemThi").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RegistrationTermConversionAndLetterCut()
        Seed()
        Exec("INSERT INTO PLAN_SinhVienDangKy_TC (ID_sv, ID_lop_tc, ID_mon, Hoc_ky, Nam_hoc) VALUES (1, 5, 1, 1, '" & NAM & "')")
        Dim bll As New Diem_Bussines()
        ' Student 1's registration in credit class 5 is for term 1 only, so term 2 is False. With
        ' the last flag set to True, the same data also gives False.
        Assert.True(bll.KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(1, NAM, 1, "1", False))
        Assert.False(bll.KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(2, NAM, 1, "1", False))
        Assert.False(bll.KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(1, NAM, 1, "1", True))
        ' Traced: 2022 is two years after 2020, so 2 x 2 terms + 2 = 6. An empty year gives -1.
        Assert.Equal(6, bll.Ky2to10(2, "2022-2023", "2020-2024"))
        Assert.Equal(-1, bll.Ky2to10(1, "", "2020-2024"))
        ' Only the letter-with-suffix form yields a result. A number or a bare letter gives an
        ' empty string.
        Assert.Equal("B", bll.Cut_chuoi("B+"))
        Assert.Equal("", bll.Cut_chuoi("8.5"))
        Assert.Equal("", bll.Cut_chuoi("A"))
    End Sub
End Class
