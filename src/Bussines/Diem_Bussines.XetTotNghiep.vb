Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Namespace Bussines
    Partial Public Class Diem_Bussines

        ''' <summary>
        ''' Builds the graduation review table, one row per listed student. Each row gets attempted,
        ''' passed, exempt and elective-group credits, the 4-point TBCHT, the 10-point TBCHT10, the
        ''' thesis average TBCDA, a resit percentage, a graduation ranking and reason texts. Courses
        ''' come from dsMonHoc and scores from arrDiem through Tim_idx_Diem_Max.
        ''' DanhSachXetTotNghiep_DataAccess supplies missing-course lists, exemptions, replacements
        ''' and elective equivalents. Nam_xet only reaches the graduation-course check, and dvRL
        ''' only supplies the Diem_thuong bonus. Rounding digits and thresholds are read as they
        ''' stand, because this method does not call Doc_thamso_hethong itself.
        ''' </summary>
        Public Function TongHopDiemTinChiTichLuy_XetTotNghiep_New(ByVal Nam_xet As String, ByVal dvRL As DataView) As DataTable
            ' Final 4-point average of the current student. It is reset for each student and stays
            ' 0 when no credit was passed, so then only the bonus can raise it.
            Dim TBCHT As Double
            ' Program ID. It is first read from row 0 to load dtCTDT, then overwritten with each
            ' student's own ID_dt inside the loop.
            Dim ID_dt As Integer
            ' The new table is replaced at once by the Copy below, and only that copy is filled
            ' and returned.
            Dim dt_Sinhvien_DiemHT As DataTable = New DataTable
            ' Letter grade of the course being examined. A replacement lookup can overwrite it. It
            ' is read only by the failed-course tests, where an empty letter sends the course to
            ' the untaken wording.
            Dim Diem_chu As String
            Dim idx, Id_mon_xet As Integer
            ' Per-student accumulators. TBCHT_tong and TBCDA_tong are 4-point grade sums. TBCHT10
            ' first collects the 10-point weighted sum and is later replaced by its average.
            ' So_hoc_trinh_ht counts attempted credits and So_hoc_trinh_tl counts passed credits
            ' without weighting. So_hoc_trinh_tl_ht counts every counted credit, passed or failed.
            ' The _heso and _TBCHT totals are the coefficient-weighted divisors for TBCHT10 and
            ' TBCHT.
            Dim TBCHT_tong, TBCHT10, So_hoc_trinh_tl_ht, Diem_rl, Diem_so, TBCDA_tong, So_hoc_trinh_tl_heso, So_hoc_trinh_tl, So_hoc_trinh_DA, So_hoc_trinh_HP_bb, So_hoc_trinh_tu_chon, So_hoc_trinh_tl_TBCHT As Double
            Dim Dat_ketqua_thongtin_HocTap As Boolean = False
            ' Number of passed compulsory courses. Together with exempt courses it is compared
            ' with the program's So_mon_batbuoc.
            Dim So_mon_HP_bb As Integer = 0

            ' Copy gives a separate table with the same rows, so the added columns and written
            ' values do not touch mdtDanhSachSinhVien.
            dt_Sinhvien_DiemHT = mdtDanhSachSinhVien.Copy
            ' Columns.Add raises DuplicateNameException when a name already exists, so
            ' mdtDanhSachSinhVien must not already hold any of these columns. It must hold ID_sv,
            ' ID_dt and Khoa_hoc, which are read for every student.
            dt_Sinhvien_DiemHT.Columns.Add("TBCDA", GetType(Double))
            dt_Sinhvien_DiemHT.Columns.Add("TBCHT", GetType(Double))
            ' Diem_thuong is created but never written here. The bonus read from dvRL goes into
            ' TBCHT instead, so this column stays DBNull.
            dt_Sinhvien_DiemHT.Columns.Add("Diem_thuong", GetType(Double))
            dt_Sinhvien_DiemHT.Columns.Add("TBCHT10", GetType(Double))
            dt_Sinhvien_DiemHT.Columns.Add("ID_xep_loai", GetType(Integer))
            dt_Sinhvien_DiemHT.Columns.Add("Xep_loai", GetType(String))
            ' So_mon_no is also never written by this method and stays DBNull. Failed courses are
            ' described in the LyDo_no_mon text instead.
            dt_Sinhvien_DiemHT.Columns.Add("So_mon_no", GetType(Double))
            ' Attempted credits: each scored, non-exempt course with a non-negative score, whether
            ' passed or failed.
            dt_Sinhvien_DiemHT.Columns.Add("So_hoc_trinh_ht", GetType(Double))
            ' Passed credits without the He_so_diem weighting. They are compared with the
            ' program's credit total and with the required credits.
            dt_Sinhvien_DiemHT.Columns.Add("So_hoc_trinh_tl", GetType(Double))
            ' Credits of every course counted toward TBCHT, passed or failed, exemptions included.
            ' A zero here sends the student to the placeholder branch at the end.
            dt_Sinhvien_DiemHT.Columns.Add("So_hoc_trinh_tl_ht", GetType(Double))
            dt_Sinhvien_DiemHT.Columns.Add("Nam_thu", GetType(Integer))
            ' Failed or untaken compulsory and elective courses, one per line.
            dt_Sinhvien_DiemHT.Columns.Add("LyDo_no_mon", GetType(String))
            ' Missing compulsory and graduation courses from the data layer, followed by any
            ' elective-group shortfall messages.
            dt_Sinhvien_DiemHT.Columns.Add("LyDo_mon_batbuoc", GetType(String))
            dt_Sinhvien_DiemHT.Columns.Add("LyDo_TBCHT_TL", GetType(String))
            ' Holds a warning sentence, not a number, so it is a String column. It is written only
            ' when passed credits fall short of the program total.
            dt_Sinhvien_DiemHT.Columns.Add("So_tinchi_tichluy", GetType(String))
            ' Reason the graduation ranking was lowered. It is written only in the lowered-ranking
            ' branch.
            dt_Sinhvien_DiemHT.Columns.Add("HaBac_TotNghiep", GetType(String))
            ' Resit credits as a percentage of attempted credits, rounded with
            ' LamTron_Diem_TongHop.
            dt_Sinhvien_DiemHT.Columns.Add("PhanTram_ThiLai", GetType(Double))
            ' Collects the graduation-course message and the reasons for courses excluded from
            ' TBCHT.
            dt_Sinhvien_DiemHT.Columns.Add("No_Chuan_Dau_Ra", GetType(String))
            ' Required credits as shown to the user: compulsory plus elective, minus the student's
            ' exempt credits.
            dt_Sinhvien_DiemHT.Columns.Add("Tin_chi_bat_buoc", GetType(Double))
            dt_Sinhvien_DiemHT.Columns.Add("Tin_chi_tu_chon_thieu", GetType(Double))
            dt_Sinhvien_DiemHT.Columns.Add("Ky_thieu_tin_chi_tu_chon", GetType(String))
            ' Text of the form passed compulsory credits(courses)/required credits(courses).
            dt_Sinhvien_DiemHT.Columns.Add("Thong_tin_tin_chi_hoc_phan", GetType(String))
            dt_Sinhvien_DiemHT.Columns.Add("Ly_do", GetType(String))
            dt_Sinhvien_DiemHT.Columns.Add("Ly_do_chi_tiet", GetType(String))
            ' Outcome flags. The three Dat_tin_chi flags record the requirement tests made after
            ' the course loop.
            dt_Sinhvien_DiemHT.Columns.Add("Dat_tot_nghiep", GetType(Boolean))
            dt_Sinhvien_DiemHT.Columns.Add("Dat_tin_chi_bat_buoc", GetType(Boolean))
            dt_Sinhvien_DiemHT.Columns.Add("Dat_tin_chi_hoc_phan_bat_buoc", GetType(Boolean))
            dt_Sinhvien_DiemHT.Columns.Add("Dat_tin_chi_tu_chon_bat_buoc", GetType(Boolean))

            ' Current student row of the main loop. Results are written straight into the copied
            ' table through it.
            Dim drSV As DataRow
            Dim LyDo_no_mon As String = ""
            Dim LyDo_mon_batbuoc As String = ""
            Dim LyDo_mon_totnghiep As String = ""
            Dim Lydo_mon_dieukien As String = ""
            Dim So_hoc_trinh_ht As Double = 0
            Dim No_chuan_dau_ra As String = ""
            Dim ThongBao_TotNghiep As String = ""
            ' Thesis problems and replacement-course problems are gathered in separate texts so
            ' that the two kinds can be weighed against each other after the course loop.
            Dim LyDo_DoAn As String = ""
            Dim LyDo_HP_ThayThe As String = ""
            ' Becomes True once any thesis course gives a non-negative aggregate for the student.
            ' Together with Co_diem_HP_ThayThe it decides which graduation message is kept.
            Dim Co_diem_DoAn As Boolean = False
            Dim Co_diem_HP_ThayThe As Boolean = False
            Dim Thong_tin_tin_chi_hoc_phan As String = ""
            Dim Ky_thieu_tin_chi_tu_chon As String = ""
            ' Ly_do collects the short names of the requirements the student failed, joined by ";
            ' ".
            Dim Ly_do As String = ""
            Dim Ly_do_chi_tiet As String = ""
            ' Program totals and exemption counters. The first four are loaded once from dtCTDT
            ' and shared by all students, while the exemption counters are seeded per student from
            ' the data layer. With no program row the totals stay 0, so the three requirement
            ' tests at the end pass for any non-negative credits.
            Dim Tong_SoTC_HP_batbuoc, Tong_SoTC, So_mon_batbuoc, Tong_SoTC_tu_chon, So_tin_chi_mien_hoc, So_mon_mien_hoc As Double
            ' ctdt and dtCTDT are created once, before the student loop.
            Dim ctdt As ChuongTrinhDaoTao_Bussines
            Dim dtCTDT As DataTable
            ' HP_tuchon_NhomN records that group N had a scored course, and only flagged groups
            ' are checked for shortfall after the course loop.
            Dim HP_tuchon_Nhom1, HP_tuchon_Nhom2, HP_tuchon_Nhom3, HP_tuchon_Nhom4, HP_tuchon_Nhom5, HP_tuchon_Nhom6, HP_tuchon_Nhom7, HP_tuchon_Nhom8, HP_tuchon_Nhom9, HP_tuchon_Nhom10 As Integer
            ' Per-group quotas and progress. So_mon_tu_chon and So_TC_tu_chon hold the quota by
            ' courses or by credits, and So_mon_dat and So_TC_dat hold what the student has
            ' counted so far. All four sets are cleared for each student.
            Dim So_mon_tu_chon_nhom1, So_mon_tu_chon_nhom2, So_mon_tu_chon_nhom3, So_mon_tu_chon_nhom4, So_mon_tu_chon_nhom5, So_mon_tu_chon_nhom6, So_mon_tu_chon_nhom7, So_mon_tu_chon_nhom8, So_mon_tu_chon_nhom9, So_mon_tu_chon_nhom10 As Double
            Dim So_TC_tu_chon_nhom1, So_TC_tu_chon_nhom2, So_TC_tu_chon_nhom3, So_TC_tu_chon_nhom4, So_TC_tu_chon_nhom5, So_TC_tu_chon_nhom6, So_TC_tu_chon_nhom7, So_TC_tu_chon_nhom8, So_TC_tu_chon_nhom9, So_TC_tu_chon_nhom10 As Double
            Dim So_mon_dat_nhom1, So_mon_dat_nhom2, So_mon_dat_nhom3, So_mon_dat_nhom4, So_mon_dat_nhom5, So_mon_dat_nhom6, So_mon_dat_nhom7, So_mon_dat_nhom8, So_mon_dat_nhom9, So_mon_dat_nhom10 As Double
            Dim So_TC_dat_nhom1, So_TC_dat_nhom2, So_TC_dat_nhom3, So_TC_dat_nhom4, So_TC_dat_nhom5, So_TC_dat_nhom6, So_TC_dat_nhom7, So_TC_dat_nhom8, So_TC_dat_nhom9, So_TC_dat_nhom10 As Double

            ' One untyped column "M" & ID_mon is added per program course, skipping IDs already
            ' added. These columns are not filled in this method.
            For i As Integer = 0 To dsMonHoc.Count - 1
                If dt_Sinhvien_DiemHT.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then
                    dt_Sinhvien_DiemHT.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
                End If
            Next

            Tong_SoTC_HP_batbuoc = 0
            Tong_SoTC = 0
            So_mon_batbuoc = 0
            Tong_SoTC_tu_chon = 0
            So_tin_chi_mien_hoc = 0
            So_mon_mien_hoc = 0

            If dt_Sinhvien_DiemHT.Rows.Count > 0 Then
                ' The program for ID_dt is loaded once, from the first student's row, and dtCTDT
                ' is reused for every student. A student on a different program is still compared
                ' with that program's total credits. With no students ID_dt stays 0 and the loop
                ' body never runs.
                ID_dt = dt_Sinhvien_DiemHT.Rows(0).Item("ID_dt")
            End If
            ' The program is fetched even when the list is empty, in which case ID_dt 0 is passed.
            ctdt = New ChuongTrinhDaoTao_Bussines
            dtCTDT = ctdt.HienThi_TELVILIOChuongTrinhDaoTao(ID_dt)
            ' The requirement totals are that programme's: its compulsory credits and subjects, and
            ' the credits its elective groups ask for.
            If dtCTDT.Rows.Count > 0 Then
                ' Each value is converted implicitly to Double, so a DBNull in
                ' So_tin_chi_bat_buoc, So_mon_bat_buoc or So_tin_chi_tu_chon would make the
                ' conversion throw.
                Tong_SoTC_HP_batbuoc = dtCTDT.Rows(0)("So_tin_chi_bat_buoc")
                ' Tong_SoTC copies only the compulsory credits. It is used just as the required
                ' figure in Thong_tin_tin_chi_hoc_phan.
                Tong_SoTC = Tong_SoTC_HP_batbuoc
                So_mon_batbuoc = dtCTDT.Rows(0)("So_mon_bat_buoc")
                Tong_SoTC_tu_chon = dtCTDT.Rows(0)("So_tin_chi_tu_chon")
            End If

            ' These flags are cleared once for the whole call, not inside the student loop. After
            ' one student sets a flag, every later student in the same call is checked for that
            ' group too.
            HP_tuchon_Nhom1 = 0
            HP_tuchon_Nhom2 = 0
            HP_tuchon_Nhom3 = 0
            HP_tuchon_Nhom4 = 0
            HP_tuchon_Nhom5 = 0
            HP_tuchon_Nhom6 = 0
            HP_tuchon_Nhom7 = 0
            HP_tuchon_Nhom8 = 0
            HP_tuchon_Nhom9 = 0
            HP_tuchon_Nhom10 = 0

            So_mon_tu_chon_nhom1 = 0
            So_mon_tu_chon_nhom2 = 0
            So_mon_tu_chon_nhom3 = 0
            So_mon_tu_chon_nhom4 = 0
            So_mon_tu_chon_nhom5 = 0
            So_mon_tu_chon_nhom6 = 0
            So_mon_tu_chon_nhom7 = 0
            So_mon_tu_chon_nhom8 = 0
            So_mon_tu_chon_nhom9 = 0
            So_mon_tu_chon_nhom10 = 0

            So_TC_tu_chon_nhom1 = 0
            So_TC_tu_chon_nhom2 = 0
            So_TC_tu_chon_nhom3 = 0
            So_TC_tu_chon_nhom4 = 0
            So_TC_tu_chon_nhom5 = 0
            So_TC_tu_chon_nhom6 = 0
            So_TC_tu_chon_nhom7 = 0
            So_TC_tu_chon_nhom8 = 0
            So_TC_tu_chon_nhom9 = 0
            So_TC_tu_chon_nhom10 = 0

            So_mon_dat_nhom1 = 0
            So_mon_dat_nhom2 = 0
            So_mon_dat_nhom3 = 0
            So_mon_dat_nhom4 = 0
            So_mon_dat_nhom5 = 0
            So_mon_dat_nhom6 = 0
            So_mon_dat_nhom7 = 0
            So_mon_dat_nhom8 = 0
            So_mon_dat_nhom9 = 0
            So_mon_dat_nhom10 = 0

            So_TC_dat_nhom1 = 0
            So_TC_dat_nhom2 = 0
            So_TC_dat_nhom3 = 0
            So_TC_dat_nhom4 = 0
            So_TC_dat_nhom5 = 0
            So_TC_dat_nhom6 = 0
            So_TC_dat_nhom7 = 0
            So_TC_dat_nhom8 = 0
            So_TC_dat_nhom9 = 0
            So_TC_dat_nhom10 = 0

            ' Each pass fully evaluates one student and writes the results into drSV. Rows are
            ' never removed, so the returned table has as many rows as mdtDanhSachSinhVien.
            For Each drSV In dt_Sinhvien_DiemHT.Rows
                ' Bonus for this student. It stays 0 when dvRL is Nothing, has no rows, or has no
                ' row for this student.
                Diem_rl = 0
                If Not dvRL Is Nothing Then
                    If dvRL.Count > 0 Then
                        ' The filter text is built by concatenating the ID, so ID_sv must be a
                        ' value the RowFilter expression can compare numerically. Only the first
                        ' matching row is read.
                        dvRL.RowFilter = "ID_sv=" & drSV("ID_sv")
                        ' Count is read after the filter is applied, so it covers only this
                        ' student's rows.
                        If dvRL.Count > 0 Then
                            If dvRL.Item(0)("Diem_thuong").ToString <> "" Then
                                ' Diem_thuong is taken only when it is not blank; DBNull gives ""
                                ' through ToString, so a null bonus stays 0.
                                Diem_rl = dvRL.Item(0)("Diem_thuong")
                            End If
                        End If
                        ' dvRL is shared by every student, so its RowFilter is narrowed per
                        ' student and widened again here. Without this reset the next student's
                        ' outer Count test would see only the previous student's rows. If that
                        ' student had none, the Count would be 0 and the bonus lookup would be
                        ' skipped. The caller gets the view back with the filter "1=1", not with
                        ' whatever filter it had before.
                        dvRL.RowFilter = "1=1"
                    End If
                End If

                ' Per-student resets of credits and sums. Without them the previous student's
                ' credits would carry into this one.
                So_hoc_trinh_ht = 0
                LyDo_no_mon = ""
                LyDo_mon_batbuoc = ""
                LyDo_mon_totnghiep = ""
                TBCDA_tong = 0
                So_hoc_trinh_DA = 0
                TBCHT_tong = 0
                TBCHT = 0
                TBCHT10 = 0
                So_hoc_trinh_tl_ht = 0
                So_hoc_trinh_tl_heso = 0
                So_hoc_trinh_tl = 0
                So_hoc_trinh_tl_TBCHT = 0
                ' From here ID_dt is the student's own program for every data-layer call; dtCTDT
                ' is not reloaded.
                ID_dt = drSV("ID_dt")
                ' Declared inside the loop and set to 0, so each student's resit credits start
                ' fresh.
                Dim re As Double = 0
                No_chuan_dau_ra = ""
                ThongBao_TotNghiep = ""
                LyDo_DoAn = ""
                LyDo_HP_ThayThe = ""
                Co_diem_DoAn = False
                Co_diem_HP_ThayThe = False
                ' Compulsory credits and course count passed by this student. They feed
                ' Thong_tin_tin_chi_hoc_phan and the compulsory requirement test.
                So_mon_HP_bb = 0
                ' The exemption totals are cleared here and reseeded from the data layer below.
                So_tin_chi_mien_hoc = 0
                So_mon_mien_hoc = 0
                So_hoc_trinh_HP_bb = 0
                So_hoc_trinh_tu_chon = 0
                Thong_tin_tin_chi_hoc_phan = ""
                Ky_thieu_tin_chi_tu_chon = ""
                Ly_do = ""
                Ly_do_chi_tiet = ""
                Lydo_mon_dieukien = ""
                Dat_ketqua_thongtin_HocTap = False
                So_mon_tu_chon_nhom1 = 0
                So_mon_tu_chon_nhom2 = 0
                So_mon_tu_chon_nhom3 = 0
                So_mon_tu_chon_nhom4 = 0
                So_mon_tu_chon_nhom5 = 0
                So_mon_tu_chon_nhom6 = 0
                So_mon_tu_chon_nhom7 = 0
                So_mon_tu_chon_nhom8 = 0
                So_mon_tu_chon_nhom9 = 0
                So_mon_tu_chon_nhom10 = 0
                So_TC_tu_chon_nhom1 = 0
                So_TC_tu_chon_nhom2 = 0
                So_TC_tu_chon_nhom3 = 0
                So_TC_tu_chon_nhom4 = 0
                So_TC_tu_chon_nhom5 = 0
                So_TC_tu_chon_nhom6 = 0
                So_TC_tu_chon_nhom7 = 0
                So_TC_tu_chon_nhom8 = 0
                So_TC_tu_chon_nhom9 = 0
                So_TC_tu_chon_nhom10 = 0
                So_mon_dat_nhom1 = 0
                So_mon_dat_nhom2 = 0
                So_mon_dat_nhom3 = 0
                So_mon_dat_nhom4 = 0
                So_mon_dat_nhom5 = 0
                So_mon_dat_nhom6 = 0
                So_mon_dat_nhom7 = 0
                So_mon_dat_nhom8 = 0
                So_mon_dat_nhom9 = 0
                So_mon_dat_nhom10 = 0
                So_TC_dat_nhom1 = 0
                So_TC_dat_nhom2 = 0
                So_TC_dat_nhom3 = 0
                So_TC_dat_nhom4 = 0
                So_TC_dat_nhom5 = 0
                So_TC_dat_nhom6 = 0
                So_TC_dat_nhom7 = 0
                So_TC_dat_nhom8 = 0
                So_TC_dat_nhom9 = 0
                So_TC_dat_nhom10 = 0

                ' A new data-access object is created for each student and is used for every
                ' lookup of that student.
                Dim xetTN As New DanhSachXetTotNghiep_DataAccess
                ' Each row returned here is listed in LyDo_mon_batbuoc as Ky_hieu - Ten_mon. The
                ' call uses the student's own program ID.
                Dim dtMonBatBuoc As DataTable = xetTN.Check_MonBatBuoc_SV(drSV("ID_SV"), mID_dv, 0, ID_dt)
                Dim dtMonTotNghiep As DataTable
                Dim Mon_da_thay_the, Chi_tiet_tich_luy As String
                Dim dtMienHoc As DataTable

                ' The first row is always taken. Later rows are added only when Ten_mon is not
                ' blank, each on its own line after a comma.
                For j As Integer = 0 To dtMonBatBuoc.Rows.Count - 1
                    If LyDo_mon_batbuoc.Trim = "" Then
                        ' Example: a row with Ky_hieu "AB1" and Ten_mon "Name" gives "AB1 - Name".
                        LyDo_mon_batbuoc = dtMonBatBuoc.Rows(j)("Ky_hieu").ToString & " - " & dtMonBatBuoc.Rows(j)("Ten_mon").ToString
                    ElseIf dtMonBatBuoc.Rows(j)("Ten_mon").ToString.Trim <> "" Then
                        LyDo_mon_batbuoc = LyDo_mon_batbuoc & "," & vbCrLf & dtMonBatBuoc.Rows(j)("Ky_hieu").ToString & " - " & dtMonBatBuoc.Rows(j)("Ten_mon").ToString
                    End If
                Next

                ' Nam_xet is used only here, as an argument to the graduation-course check for
                ' this student.
                dtMonTotNghiep = xetTN.Check_MonTotNghiep_SV(drSV("ID_SV"), mID_dv, 0, ID_dt, Nam_xet)
                ' Here later rows are kept only when Ky_hieu is not blank.
                For j As Integer = 0 To dtMonTotNghiep.Rows.Count - 1
                    If LyDo_mon_totnghiep.Trim = "" Then
                        ' Both parts are trimmed on the first row. Later rows keep Ky_hieu
                        ' untrimmed.
                        LyDo_mon_totnghiep = dtMonTotNghiep.Rows(j)("Ky_hieu").ToString.Trim & " - " & dtMonTotNghiep.Rows(j)("Ten_mon").ToString.Trim
                    ElseIf dtMonTotNghiep.Rows(j)("Ky_hieu").ToString.Trim <> "" Then
                        LyDo_mon_totnghiep += "," & vbCrLf & dtMonTotNghiep.Rows(j)("Ky_hieu") & " - " & dtMonTotNghiep.Rows(j)("Ten_mon").ToString.Trim
                    End If
                Next

                ' Missing graduation courses are appended to the missing compulsory list, so both
                ' end up in LyDo_mon_batbuoc.
                If LyDo_mon_batbuoc.Trim = "" Then
                    ' If both lists are empty, the result stays empty.
                    LyDo_mon_batbuoc = LyDo_mon_totnghiep
                ElseIf LyDo_mon_batbuoc <> "" Then
                    ' The two lists are joined with ", " and a line break.
                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & ", " & vbCrLf & LyDo_mon_totnghiep
                End If

                ' Mon_da_thay_the is reset for each student, so replacement skipping applies only
                ' within one student's courses. It is shared by the excluded, elective and
                ' compulsory branches.
                Mon_da_thay_the = "-"
                ' Rebuilt for each student. It gets one line per passed, non-exempt course, giving
                ' the course name and the running So_hoc_trinh_tl_heso.
                Chi_tiet_tich_luy = ""
                ' The exemption totals are seeded from the data layer per student. Courses noted
                ' "M" in this loop are added on top.
                dtMienHoc = xetTN.Get_SoMon_TinChi_MienHoc(drSV("ID_SV"), mID_dv, 0, ID_dt)
                If dtMienHoc.Rows.Count > 0 Then
                    ' Only the first row is read. Each value is converted to Double, so a DBNull
                    ' would make the conversion throw.
                    So_tin_chi_mien_hoc = dtMienHoc.Rows(0)("So_hoc_trinh_mien_hoc")
                    So_mon_mien_hoc = dtMienHoc.Rows(0)("So_mon_mien_hoc")
                Else
                    So_tin_chi_mien_hoc = 0
                    So_mon_mien_hoc = 0
                End If

                ' Courses are visited in dsMonHoc order. Replacement skipping, the count-based
                ' elective quota and the credit-based quota all depend on which courses came
                ' first.
                For sc As Integer = 0 To dsMonHoc.Count - 1
                    Id_mon_xet = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).ID_mon
                    ' A negative index means the student has no score record for this course. The
                    ' course is then skipped in this loop: no credits, no reason text and no
                    ' elective group marking.
                    idx = Tim_idx_Diem_Max(drSV("ID_sv"), Id_mon_xet)
                    If idx >= 0 Then
                        ' DiemSV is the record at idx in arrDiem. Every score below comes from its
                        ' dsDiemThi, or from the data layer when a replacement is found.
                        Dim DiemSV As TELVILIODiem = arrDiem(idx)
                        ' sg and sh are passed to the component aggregation calls and tested
                        ' afterwards. Any non-empty value stops the course from counting as passed
                        ' and is printed in its reason text.
                        Dim sg As String = ""
                        Dim sh As String = ""
                        ' The thesis and replacement aggregates for this course. A negative value
                        ' means there is no usable aggregate.
                        Dim TBCMH_DoAn, TBCMH_ThayTheTN As Double

                        ' Graduation courses are split by Kien_thuc. 7 feeds the thesis reason
                        ' text and 6 the graduation replacement course text, as the messages show.
                        ' Any other Kien_thuc value produces no graduation message here.
                        ' Co_diem_DoAn and Co_diem_HP_ThayThe become True only when the aggregate
                        ' is >= 0. Courses without any score record never reach this block, so
                        ' they cannot produce the "no score" text.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Mon_tot_nghiep Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Kien_thuc = 7 Then
                                TBCMH_DoAn = -1
                                ' Cohorts from Khoa_hoc 2018 onward use the general component
                                ' aggregation; earlier cohorts use the graduation-course variant.
                                ' The same year split is repeated for elective and compulsory
                                ' graduation courses. Non-graduation courses always use the
                                ' general aggregation.
                                If drSV("Khoa_hoc") >= 2018 Then
                                    TBCMH_DoAn = DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sg, sh, 0, "")
                                Else
                                    TBCMH_DoAn = DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi_MonTotNghiep(sg, sh, 0, "")
                                End If
                                If TBCMH_DoAn >= 0 Then
                                    Co_diem_DoAn = True
                                    ' sg and sh start empty for each course and are tested only
                                    ' after the aggregation call. A non-empty value, or a TBCMH in
                                    ' 0 to below 4, puts the course into the reason text. The
                                    ' reason prints TBCMH_max_TongHop, which is a different
                                    ' aggregate from the one used in the test.
                                    If sg <> "" Or sh <> "" Or TBCMH_DoAn >= 0 And TBCMH_DoAn < 4 Then
                                        ' The first thesis problem opens with a heading line, and
                                        ' later ones follow after "; " and a line break. The
                                        ' printed TBCMH is not rounded here.
                                        If LyDo_DoAn.Trim = "" Then
                                            LyDo_DoAn = "- Môn Đồ án/Khóa luận:" & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "(TBCMH=" & DiemSV.dsDiemThi.TBCMH_max_TongHop(0, "", 0) & IIf(sg <> "", ", " & sg, "") & IIf(sh <> "", "," & sh, "") & ")"
                                        Else
                                            LyDo_DoAn = LyDo_DoAn & "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "(TBCMH=" & DiemSV.dsDiemThi.TBCMH_max_TongHop(0, "", 0) & IIf(sg <> "", ", " & sg, "") & IIf(sh <> "", "," & sh, "") & ")"
                                        End If
                                    End If
                                Else
                                    ' Reached when the aggregate is negative. The course is named
                                    ' under a "no score" heading, and each entry ends with "; ".
                                    If LyDo_DoAn.Trim = "" Then
                                        LyDo_DoAn = "- Chưa có điểm Môn Đồ án/Khóa luận:" & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "; "
                                    Else
                                        LyDo_DoAn = LyDo_DoAn & "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "; "
                                    End If
                                End If
                            ElseIf dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Kien_thuc = 6 Then
                                ' Handled like the thesis branch, but it feeds LyDo_HP_ThayThe and
                                ' Co_diem_HP_ThayThe.
                                TBCMH_ThayTheTN = -1
                                If drSV("Khoa_hoc") >= 2018 Then
                                    TBCMH_ThayTheTN = DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sg, sh, 0, "")
                                Else
                                    TBCMH_ThayTheTN = DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi_MonTotNghiep(sg, sh, 0, "")
                                End If
                                If TBCMH_ThayTheTN >= 0 Then
                                    Co_diem_HP_ThayThe = True
                                    If sg <> "" Or sh <> "" Or TBCMH_ThayTheTN >= 0 And TBCMH_ThayTheTN < 4 Then
                                        If LyDo_HP_ThayThe.Trim = "" Then
                                            LyDo_HP_ThayThe = "- Môn HP thay thế TN:" & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "(TBCMH=" & DiemSV.dsDiemThi.TBCMH_max_TongHop(0, "", 0) & IIf(sg <> "", ", " & sg, "") & IIf(sh <> "", "," & sh, "") & ")"
                                        Else
                                            LyDo_HP_ThayThe = LyDo_HP_ThayThe & "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "(TBCMH=" & DiemSV.dsDiemThi.TBCMH_max_TongHop(0, "", 0) & IIf(sg <> "", ", " & sg, "") & IIf(sh <> "", "," & sh, "") & ")"
                                        End If
                                    End If
                                Else
                                    If LyDo_HP_ThayThe.Trim = "" Then
                                        ' A replacement course without a usable aggregate is named
                                        ' under its own "no score" heading.
                                        LyDo_HP_ThayThe = "- Chưa có điểm Môn HP thay thế TN:" & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "; "
                                    Else
                                        LyDo_HP_ThayThe = LyDo_HP_ThayThe & "; " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "; "
                                    End If
                                End If
                            End If
                        End If

                        ' HP_tuchon_NhomN is set to the group number the first time a course of
                        ' that group has a score record. Only groups 1 to 10 are tracked; a higher
                        ' Nhom_tu_chon value still takes the elective branch but is never checked
                        ' for shortfall.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon > 0 Then
                            ' Only the first scored course of a group sets the flag. The flag
                            ' holds the group number itself, so it is N for group N.
                            Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                Case 1
                                    If HP_tuchon_Nhom1 = 0 Then HP_tuchon_Nhom1 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                Case 2
                                    If HP_tuchon_Nhom2 = 0 Then HP_tuchon_Nhom2 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                Case 3
                                    If HP_tuchon_Nhom3 = 0 Then HP_tuchon_Nhom3 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                Case 4
                                    If HP_tuchon_Nhom4 = 0 Then HP_tuchon_Nhom4 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                Case 5
                                    If HP_tuchon_Nhom5 = 0 Then HP_tuchon_Nhom5 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                Case 6
                                    If HP_tuchon_Nhom6 = 0 Then HP_tuchon_Nhom6 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                Case 7
                                    If HP_tuchon_Nhom7 = 0 Then HP_tuchon_Nhom7 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                Case 8
                                    If HP_tuchon_Nhom8 = 0 Then HP_tuchon_Nhom8 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                Case 9
                                    If HP_tuchon_Nhom9 = 0 Then HP_tuchon_Nhom9 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                Case 10
                                    If HP_tuchon_Nhom10 = 0 Then HP_tuchon_Nhom10 = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                            End Select
                        End If

                        ' Values for a course excluded from TBCHT. A replacement lookup may
                        ' overwrite the TBCMH and the credits, but the note always comes from the
                        ' student's own record.
                        Dim TBCMH_KhongTinh As Double
                        Dim Ghi_chu_KhongTinh As String
                        Dim So_hoc_trinh_KhongTinh As Double
                        Dim dtDiem_ThayThe, dtMon_ThayThe As DataTable

                        ' Courses excluded from TBCHT only add attempted credits, resit credits
                        ' and condition reasons. They never add passed credits, averages,
                        ' exemptions or elective group progress. A failure here goes to
                        ' Lydo_mon_dieukien rather than LyDo_no_mon.
                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Khong_tinh_TBCHT Then
                            TBCMH_KhongTinh = -1
                            Ghi_chu_KhongTinh = ""
                            ' AwayFromZero rounds halves up in magnitude, so 2.5 to 0 digits
                            ' becomes 3, not the banker's 2. Every Math.Round in this method uses
                            ' the same mode.
                            Diem_so = Math.Round(DiemSV.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            ' Diem_chu comes from the same record as Diem_so. It is used only to
                            ' tell a graded failure from an untaken course.
                            Diem_chu = DiemSV.dsDiemThi.Diem_chu_max_TongHop(0, "", 0)
                            ' This branch always uses the general component aggregation, with no
                            ' Khoa_hoc split, even for a graduation course.
                            TBCMH_KhongTinh = Math.Round(DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sg, sh, 0, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            ' The note comes from the first exam record's term, year and
                            ' registration period. A note of "M" is handled as an exemption
                            ' throughout this method.
                            Ghi_chu_KhongTinh = DiemSV.dsDiemThi.Ghi_chu_lan(1, DiemSV.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, DiemSV.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, DiemSV.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                            ' Credits default to the program's value and change only when a
                            ' replacement score is found.
                            So_hoc_trinh_KhongTinh = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                            ' Either a single replacement ID or a positive replacement count
                            ' triggers the lookup.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Id_mon_td > 0 Or dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_mon_td > 0 Then
                                ' Mon_da_thay_the starts as "-" and every appended ID is followed
                                ' by "-", so each ID sits between two dashes, for example
                                ' "-12-34-". Searching for "-" & ID & "-" therefore matches whole
                                ' IDs only: "-12-" is not found inside "-112-". A course already
                                ' in the string was covered by an earlier replacement lookup for
                                ' this student. It is skipped with Continue For, so it adds no
                                ' credits, resit credits or reasons a second time.
                                If Mon_da_thay_the.IndexOf("-" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).ID_mon & "-") < 0 Then
                                    ' The first call gives the replacement's accumulated score row
                                    ' and the second the IDs of the courses it covers. Both use
                                    ' the student's own ID_dt.
                                    dtDiem_ThayThe = xetTN.Check_MonThayThe_LayDiemTichLuy(drSV("ID_sv"), mID_dv, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).ID_mon, ID_dt)
                                    dtMon_ThayThe = xetTN.Check_MonThayThe_LayDanhSachMon(drSV("ID_sv"), mID_dv, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).ID_mon, ID_dt)
                                    ' When the replacement lookup returns rows, the replacement's
                                    ' score, letter grade and credits stand in for this course's.
                                    ' All courses of that replacement are recorded so they are
                                    ' skipped later. When it returns nothing, the course's own
                                    ' values are kept and nothing is recorded.
                                    If dtDiem_ThayThe.Rows.Count > 0 Then
                                        ' Only row 0 of the score table is used, even if several
                                        ' rows come back.
                                        TBCMH_KhongTinh = Math.Round(dtDiem_ThayThe.Rows(0)("TBCMH"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                        Diem_chu = dtDiem_ThayThe.Rows(0)("Diem_chu").ToString
                                        Diem_so = Math.Round(dtDiem_ThayThe.Rows(0)("Diem_so"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                        So_hoc_trinh_KhongTinh = dtDiem_ThayThe.Rows(0)("So_hoc_trinh")
                                        For k As Integer = 0 To dtMon_ThayThe.Rows.Count - 1
                                            ' Each covered ID is appended followed by a dash,
                                            ' keeping the delimited form that the IndexOf test
                                            ' relies on.
                                            Mon_da_thay_the = Mon_da_thay_the & dtMon_ThayThe.Rows(k)("ID_mon").ToString & "-"
                                        Next
                                    End If
                                Else
                                    Continue For
                                End If
                            End If
                            ' Exempt courses are left out of both resit and attempted credits. Any
                            ' other course with a score record adds its credits to
                            ' So_hoc_trinh_ht, passed or failed.
                            If Ghi_chu_KhongTinh <> "M" Then
                                ' The resit test runs before the pass test, so a resit course adds
                                ' its credits to re whether or not it was finally passed.
                                If DiemSV.Thi_lai_SauLan1(0, "", 2, False) Then re += So_hoc_trinh_KhongTinh
                                ' Passing needs a usable TBCMH, a 4-point score of at least 1 and
                                ' no component notes. Even then the credits count only as
                                ' attempted, and nothing is added to passed totals or averages.
                                If TBCMH_KhongTinh >= 0 And Diem_so >= 1 And sg = "" And sh = "" Then
                                    So_hoc_trinh_ht += So_hoc_trinh_KhongTinh
                                ElseIf TBCMH_KhongTinh >= 0 And Diem_so >= 0 And Diem_so < 1 And Diem_chu <> "" Or sg <> "" Or sh <> "" Then
                                    So_hoc_trinh_ht += So_hoc_trinh_KhongTinh
                                    If Lydo_mon_dieukien.Trim = "" Then
                                        Lydo_mon_dieukien = "Chưa đạt môn: " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & ": TBCMH=" & TBCMH_KhongTinh & IIf(sg <> "", ", " & sg, "") & IIf(sh <> "", "," & sh, "") & ")"
                                    Else
                                        Lydo_mon_dieukien += ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & ": TBCMH=" & TBCMH_KhongTinh & IIf(sg <> "", ", " & sg, "") & IIf(sh <> "", "," & sh, "") & ")"
                                    End If
                                Else
                                    ' Reached when the course has no usable score, no letter grade
                                    ' and no component notes; the course is then listed as not
                                    ' taken and its credits are not counted.
                                    If Lydo_mon_dieukien.Trim = "" Then
                                        ' Listed under "Chưa học môn" by code and name only, with
                                        ' no score.
                                        Lydo_mon_dieukien = "Chưa học môn: " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon
                                    Else
                                        Lydo_mon_dieukien = Lydo_mon_dieukien & ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon
                                    End If
                                End If
                            End If
                        ElseIf dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon > 0 Then
                            ' The elective lookup is made per elective course per student, with
                            ' the course's group number.
                            Dim dtTuChon As DataTable = xetTN.Check_MonTuChon_TuongDuong_LayDiemTichLuy(drSV("ID_sv"), mID_dv, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon, ID_dt, 0)
                            Dim TBCMH_TuChon As Double = -1
                            Dim Ghi_chu_TuChon As String = ""
                            ' Diem_so and Diem_chu are read from the student's own record first.
                            ' The replacement lookup after selection may still replace them.
                            Diem_so = Math.Round(DiemSV.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu = DiemSV.dsDiemThi.Diem_chu_max_TongHop(0, "", 0)
                            ' Graduation electives use the same Khoa_hoc 2018 split as thesis
                            ' courses. Other electives always use the general aggregation.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Mon_tot_nghiep Then
                                If drSV("Khoa_hoc") >= 2018 Then
                                    TBCMH_TuChon = Math.Round(DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sg, sh, 0, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Else
                                    TBCMH_TuChon = Math.Round(DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi_MonTotNghiep(sg, sh, 0, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                End If
                            Else
                                TBCMH_TuChon = Math.Round(DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sg, sh, 0, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            End If
                            ' The note is taken from exam record 0, as for excluded courses.
                            Ghi_chu_TuChon = DiemSV.dsDiemThi.Ghi_chu_lan(1, DiemSV.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, DiemSV.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, DiemSV.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                            ' Defaults to the program's credits. A replacement found after
                            ' selection can change it.
                            Dim So_hoc_trinh_TuChon As Double = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                            ' Duoc_tinh records whether dtTuChon lists this course as counting for
                            ' its group.
                            Dim Duoc_tinh As Boolean = False
                            Dim Theo_so_mon As Boolean = False
                            ' Theo_so_mon ends up reflecting the last row looked at before the
                            ' loop stops. If rows in one result mix positive and zero
                            ' So_mon_dang_ky, the mode can flip from row to row. When dtTuChon is
                            ' empty, Duoc_tinh stays False and the course contributes nothing.
                            For un As Integer = 0 To dtTuChon.Rows.Count - 1
                                ' A positive So_mon_dang_ky on the row makes the group
                                ' count-based, and zero makes it credit-based.
                                If dtTuChon.Rows(un)("So_mon_dang_ky") > 0 Then
                                    Theo_so_mon = True
                                    ' In count-based groups only the first So_mon_dang_ky rows of
                                    ' dtTuChon, in the order the data layer returns them, can
                                    ' qualify this course. With So_mon_dang_ky = 2 the course must
                                    ' be row 0 or row 1 and have TBCMH >= 0; a match at row 2
                                    ' leaves Duoc_tinh False. The group quota is always read from
                                    ' row 0, not from the matching row.
                                    If un + 1 <= dtTuChon.Rows(un)("So_mon_dang_ky") AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 0 Then
                                        ' The group quota is captured from row 0 only once per
                                        ' student, the first time a course of the group qualifies.
                                        Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                            Case 1
                                                If So_mon_tu_chon_nhom1 = 0 Then So_mon_tu_chon_nhom1 = dtTuChon.Rows(0)("So_mon_dang_ky")
                                            Case 2
                                                If So_mon_tu_chon_nhom2 = 0 Then So_mon_tu_chon_nhom2 = dtTuChon.Rows(0)("So_mon_dang_ky")
                                            Case 3
                                                If So_mon_tu_chon_nhom3 = 0 Then So_mon_tu_chon_nhom3 = dtTuChon.Rows(0)("So_mon_dang_ky")
                                            Case 4
                                                If So_mon_tu_chon_nhom4 = 0 Then So_mon_tu_chon_nhom4 = dtTuChon.Rows(0)("So_mon_dang_ky")
                                            Case 5
                                                If So_mon_tu_chon_nhom5 = 0 Then So_mon_tu_chon_nhom5 = dtTuChon.Rows(0)("So_mon_dang_ky")
                                            Case 6
                                                If So_mon_tu_chon_nhom6 = 0 Then So_mon_tu_chon_nhom6 = dtTuChon.Rows(0)("So_mon_dang_ky")
                                            Case 7
                                                If So_mon_tu_chon_nhom7 = 0 Then So_mon_tu_chon_nhom7 = dtTuChon.Rows(0)("So_mon_dang_ky")
                                            Case 8
                                                If So_mon_tu_chon_nhom8 = 0 Then So_mon_tu_chon_nhom8 = dtTuChon.Rows(0)("So_mon_dang_ky")
                                            Case 9
                                                If So_mon_tu_chon_nhom9 = 0 Then So_mon_tu_chon_nhom9 = dtTuChon.Rows(0)("So_mon_dang_ky")
                                            Case 10
                                                If So_mon_tu_chon_nhom10 = 0 Then So_mon_tu_chon_nhom10 = dtTuChon.Rows(0)("So_mon_dang_ky")
                                        End Select
                                        ' Exit For stops at the first qualifying row.
                                        Duoc_tinh = True
                                        Exit For
                                    End If
                                Else
                                    Theo_so_mon = False
                                    ' In credit-based groups, any row matching this course with
                                    ' TBCMH >= 0 ends the search with Duoc_tinh True. The inner
                                    ' credit test inside the Select only leaves the loop earlier
                                    ' with the same result. The group's credit quota is filled
                                    ' from row 0 the first time.
                                    If Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 0 Then
                                        Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                            Case 1
                                                ' In group 1 the credit quota is reloaded from row 0
                                                ' while nothing has been passed in the group
                                                ' (So_TC_dat_nhom1 = 0). Groups 2 to 10 load it only
                                                ' while their quota is still 0.
                                                If So_TC_dat_nhom1 = 0 Then So_TC_tu_chon_nhom1 = dtTuChon.Rows(0)("So_tin_chi_tu_chon")
                                                If So_TC_dat_nhom1 < So_TC_tu_chon_nhom1 AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 4 Then
                                                    Duoc_tinh = True
                                                    Exit For
                                                End If
                                            Case 2
                                                If So_TC_tu_chon_nhom2 = 0 Then So_TC_tu_chon_nhom2 = dtTuChon.Rows(0)("So_tin_chi_tu_chon")
                                                If So_TC_dat_nhom2 < So_TC_tu_chon_nhom2 AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 4 Then
                                                    Duoc_tinh = True
                                                    Exit For
                                                End If
                                            Case 3
                                                If So_TC_tu_chon_nhom3 = 0 Then So_TC_tu_chon_nhom3 = dtTuChon.Rows(0)("So_tin_chi_tu_chon")
                                                If So_TC_dat_nhom3 < So_TC_tu_chon_nhom3 AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 4 Then
                                                    Duoc_tinh = True
                                                    Exit For
                                                End If
                                            Case 4
                                                If So_TC_tu_chon_nhom4 = 0 Then So_TC_tu_chon_nhom4 = dtTuChon.Rows(0)("So_tin_chi_tu_chon")
                                                If So_TC_dat_nhom4 < So_TC_tu_chon_nhom4 AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 4 Then
                                                    Duoc_tinh = True
                                                    Exit For
                                                End If
                                            Case 5
                                                If So_TC_tu_chon_nhom5 = 0 Then So_TC_tu_chon_nhom5 = dtTuChon.Rows(0)("So_tin_chi_tu_chon")
                                                If So_TC_dat_nhom5 < So_TC_tu_chon_nhom5 AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 4 Then
                                                    Duoc_tinh = True
                                                    Exit For
                                                End If
                                            Case 6
                                                If So_TC_tu_chon_nhom6 = 0 Then So_TC_tu_chon_nhom6 = dtTuChon.Rows(0)("So_tin_chi_tu_chon")
                                                If So_TC_dat_nhom6 < So_TC_tu_chon_nhom6 AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 4 Then
                                                    Duoc_tinh = True
                                                    Exit For
                                                End If
                                            Case 7
                                                If So_TC_tu_chon_nhom7 = 0 Then So_TC_tu_chon_nhom7 = dtTuChon.Rows(0)("So_tin_chi_tu_chon")
                                                If So_TC_dat_nhom7 < So_TC_tu_chon_nhom7 AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 4 Then
                                                    Duoc_tinh = True
                                                    Exit For
                                                End If
                                            Case 8
                                                If So_TC_tu_chon_nhom8 = 0 Then So_TC_tu_chon_nhom8 = dtTuChon.Rows(0)("So_tin_chi_tu_chon")
                                                If So_TC_dat_nhom8 < So_TC_tu_chon_nhom8 AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 4 Then
                                                    Duoc_tinh = True
                                                    Exit For
                                                End If
                                            Case 9
                                                If So_TC_tu_chon_nhom9 = 0 Then So_TC_tu_chon_nhom9 = dtTuChon.Rows(0)("So_tin_chi_tu_chon")
                                                If So_TC_dat_nhom9 < So_TC_tu_chon_nhom9 AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 4 Then
                                                    Duoc_tinh = True
                                                    Exit For
                                                End If
                                            Case 10
                                                If So_TC_tu_chon_nhom10 = 0 Then So_TC_tu_chon_nhom10 = dtTuChon.Rows(0)("So_tin_chi_tu_chon")
                                                If So_TC_dat_nhom10 < So_TC_tu_chon_nhom10 AndAlso Id_mon_xet = dtTuChon.Rows(un)("ID_mon") AndAlso dtTuChon.Rows(un)("TBCMH") >= 4 Then
                                                    Duoc_tinh = True
                                                    Exit For
                                                End If
                                        End Select
                                        ' Reached when the inner credit test fails. The course
                                        ' still counts for its group.
                                        Duoc_tinh = True
                                        Exit For
                                    End If
                                End If
                            Next

                            ' A course that dtTuChon does not list with TBCMH >= 0 is skipped
                            ' entirely: no attempted credits, no resit share and no reason text.
                            If Duoc_tinh Then
                                ' Replacement handling runs only after the course has qualified
                                ' for its group. A replacement can change the credits and scores
                                ' used below, but not the selection.
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Id_mon_td > 0 Or dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_mon_td > 0 Then
                                    If Mon_da_thay_the.IndexOf("-" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).ID_mon & "-") < 0 Then
                                        Dim dtDiem_ThayThe_TC As DataTable = xetTN.Check_MonThayThe_LayDiemTichLuy(drSV("ID_sv"), mID_dv, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).ID_mon, ID_dt)
                                        Dim dtMon_ThayThe_TC As DataTable = xetTN.Check_MonThayThe_LayDanhSachMon(drSV("ID_sv"), mID_dv, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).ID_mon, ID_dt)
                                        ' When a replacement score exists, TBCMH, letter, credits
                                        ' and Diem_so are all taken from its row 0. Ghi_chu_TuChon
                                        ' is not replaced.
                                        If dtDiem_ThayThe_TC.Rows.Count > 0 Then
                                            TBCMH_TuChon = Math.Round(dtDiem_ThayThe_TC.Rows(0)("TBCMH"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                            Diem_chu = dtDiem_ThayThe_TC.Rows(0)("Diem_chu").ToString
                                            So_hoc_trinh_TuChon = dtDiem_ThayThe_TC.Rows(0)("So_hoc_trinh")
                                            Diem_so = Math.Round(dtDiem_ThayThe_TC.Rows(0)("Diem_so"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                            For k As Integer = 0 To dtMon_ThayThe_TC.Rows.Count - 1
                                                Mon_da_thay_the = Mon_da_thay_the & dtMon_ThayThe_TC.Rows(k)("ID_mon").ToString & "-"
                                            Next
                                        End If
                                    Else
                                        ' A course already covered by an earlier replacement is
                                        ' skipped before any counting.
                                        Continue For
                                    End If
                                End If
                                ' Once a count-based group has reached its quota, further courses
                                ' of the group are skipped entirely. They add no credits, no resit
                                ' share and no failure reason.
                                If Theo_so_mon Then
                                    ' Example: with So_mon_dang_ky 2, once two courses of the
                                    ' group have passed, a third qualifying course is skipped
                                    ' here.
                                    Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                        Case 1
                                            If So_mon_dat_nhom1 >= So_mon_tu_chon_nhom1 Then Continue For
                                        Case 2
                                            If So_mon_dat_nhom2 >= So_mon_tu_chon_nhom2 Then Continue For
                                        Case 3
                                            If So_mon_dat_nhom3 >= So_mon_tu_chon_nhom3 Then Continue For
                                        Case 4
                                            If So_mon_dat_nhom4 >= So_mon_tu_chon_nhom4 Then Continue For
                                        Case 5
                                            If So_mon_dat_nhom5 >= So_mon_tu_chon_nhom5 Then Continue For
                                        Case 6
                                            If So_mon_dat_nhom6 >= So_mon_tu_chon_nhom6 Then Continue For
                                        Case 7
                                            If So_mon_dat_nhom7 >= So_mon_tu_chon_nhom7 Then Continue For
                                        Case 8
                                            If So_mon_dat_nhom8 >= So_mon_tu_chon_nhom8 Then Continue For
                                        Case 9
                                            If So_mon_dat_nhom9 >= So_mon_tu_chon_nhom9 Then Continue For
                                        Case 10
                                            If So_mon_dat_nhom10 >= So_mon_tu_chon_nhom10 Then Continue For
                                    End Select
                                End If
                                ' Resit and attempted credits are counted before the pass test, so
                                ' failed courses also raise both. For a graduation course the
                                ' attempted credits are not multiplied by He_so_diem.
                                If Ghi_chu_TuChon <> "M" Then
                                    If DiemSV.Thi_lai_SauLan1(0, "", 2, False) Then re += So_hoc_trinh_TuChon
                                    ' Attempted credits need only a non-negative TBCMH and
                                    ' Diem_so, so a failed course with a score counts too.
                                    If TBCMH_TuChon >= 0 And Diem_so >= 0 Then So_hoc_trinh_ht += So_hoc_trinh_TuChon
                                End If
                                ' The pass rule is a non-negative TBCMH, Diem_so of at least 1 and
                                ' no component notes. The same rule applies to compulsory courses.
                                If TBCMH_TuChon >= 0 And Diem_so >= 1 And sg = "" And sh = "" Then
                                    ' Courses flagged Khong_tinh_TBCHT took the first branch, so
                                    ' this test always holds in the elective branch.
                                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Khong_tinh_TBCHT Then
                                        So_hoc_trinh_tl_ht += So_hoc_trinh_TuChon
                                        ' A passed exempt elective goes into the exemption totals,
                                        ' not into So_hoc_trinh_tu_chon, which is why exemptions
                                        ' do not help the elective test at the end.
                                        If Ghi_chu_TuChon = "M" Then
                                            So_tin_chi_mien_hoc += So_hoc_trinh_TuChon
                                            So_mon_mien_hoc += 1
                                        Else
                                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Mon_tot_nghiep Then
                                                ' Graduation courses are weighted by He_so_diem in
                                                ' the grade sums, So_hoc_trinh_tl_heso and
                                                ' So_hoc_trinh_tl_TBCHT, but not in So_hoc_trinh_tl.
                                                ' For example, 4 credits with coefficient 2 and
                                                ' Diem_so 3 add 24 to TBCHT_tong, 8 to both weighted
                                                ' totals and 4 to So_hoc_trinh_tl.
                                                TBCHT_tong += Diem_so * So_hoc_trinh_TuChon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                                TBCHT10 += TBCMH_TuChon * So_hoc_trinh_TuChon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                                ' The thesis average is built from Diem_so weighted
                                                ' by plain credits, without He_so_diem.
                                                TBCDA_tong += Diem_so * So_hoc_trinh_TuChon
                                                So_hoc_trinh_DA += So_hoc_trinh_TuChon
                                                So_hoc_trinh_tl_heso += So_hoc_trinh_TuChon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                                So_hoc_trinh_tl_TBCHT += So_hoc_trinh_TuChon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                                ' So_hoc_trinh_tl and So_hoc_trinh_tu_chon get the
                                                ' unweighted credits.
                                                So_hoc_trinh_tl += So_hoc_trinh_TuChon
                                                So_hoc_trinh_tu_chon += So_hoc_trinh_TuChon
                                                ' The figure printed is the running weighted total
                                                ' after this course, not the course's own credits.
                                                Chi_tiet_tich_luy = Chi_tiet_tich_luy & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "-" & So_hoc_trinh_tl_heso.ToString & vbCrLf
                                            Else
                                                ' Ordinary electives count with weight 1 in every
                                                ' total.
                                                TBCHT_tong += Diem_so * So_hoc_trinh_TuChon
                                                TBCHT10 += TBCMH_TuChon * So_hoc_trinh_TuChon
                                                So_hoc_trinh_tl_heso += So_hoc_trinh_TuChon
                                                So_hoc_trinh_tl_TBCHT += So_hoc_trinh_TuChon
                                                So_hoc_trinh_tl += So_hoc_trinh_TuChon
                                                So_hoc_trinh_tu_chon += So_hoc_trinh_TuChon
                                                Chi_tiet_tich_luy = Chi_tiet_tich_luy & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "-" & So_hoc_trinh_tl_heso.ToString & vbCrLf
                                            End If
                                        End If
                                        ' Count-based groups advance by one course. Credit-based
                                        ' groups advance by the program's So_hoc_trinh for the
                                        ' course, even when a replacement supplied different
                                        ' credits.
                                        If Theo_so_mon Then
                                            Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                                Case 1
                                                    So_mon_dat_nhom1 += 1
                                                Case 2
                                                    So_mon_dat_nhom2 += 1
                                                Case 3
                                                    So_mon_dat_nhom3 += 1
                                                Case 4
                                                    So_mon_dat_nhom4 += 1
                                                Case 5
                                                    So_mon_dat_nhom5 += 1
                                                Case 6
                                                    So_mon_dat_nhom6 += 1
                                                Case 7
                                                    So_mon_dat_nhom7 += 1
                                                Case 8
                                                    So_mon_dat_nhom8 += 1
                                                Case 9
                                                    So_mon_dat_nhom9 += 1
                                                Case 10
                                                    So_mon_dat_nhom10 += 1
                                            End Select
                                        Else
                                            Select Case dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Nhom_tu_chon
                                                Case 1
                                                    So_TC_dat_nhom1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                                                Case 2
                                                    So_TC_dat_nhom2 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                                                Case 3
                                                    So_TC_dat_nhom3 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                                                Case 4
                                                    So_TC_dat_nhom4 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                                                Case 5
                                                    So_TC_dat_nhom5 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                                                Case 6
                                                    So_TC_dat_nhom6 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                                                Case 7
                                                    So_TC_dat_nhom7 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                                                Case 8
                                                    So_TC_dat_nhom8 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                                                Case 9
                                                    So_TC_dat_nhom9 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                                                Case 10
                                                    So_TC_dat_nhom10 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                                            End Select
                                        End If
                                    End If
                                Else
                                    ' A failed elective still adds its credits to
                                    ' So_hoc_trinh_tl_ht, which decides whether the student is
                                    ' evaluated at all. It also adds to the TBCHT10 sums, but not
                                    ' to TBCHT_tong or So_hoc_trinh_tl.
                                    If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Khong_tinh_TBCHT Then
                                        So_hoc_trinh_tl_ht += So_hoc_trinh_TuChon
                                        If Ghi_chu_TuChon = "M" Then
                                            So_tin_chi_mien_hoc += So_hoc_trinh_TuChon
                                            So_mon_mien_hoc += 1
                                        Else
                                            ' VB's And binds tighter than Or, so this reads (TBCMH
                                            ' >= 0 And 0 <= Diem_so < 1 And Diem_chu <> "") Or sg
                                            ' <> "" Or sh <> "". A non-empty sg or sh alone sends
                                            ' the course here with its TBCMH in the reason. A
                                            ' course with no usable score and no notes falls to
                                            ' the Else and is listed by code and name only. The
                                            ' same grouping applies to the condition-course,
                                            ' compulsory and thesis tests.
                                            If TBCMH_TuChon >= 0 And Diem_so >= 0 And Diem_so < 1 And Diem_chu <> "" Or sg <> "" Or sh <> "" Then
                                                ' A graded failure in a graduation course also
                                                ' enters the thesis average, with its Diem_so below
                                                ' 1.
                                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Mon_tot_nghiep Then
                                                    TBCHT10 += TBCMH_TuChon * So_hoc_trinh_TuChon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                                    So_hoc_trinh_tl_heso += So_hoc_trinh_TuChon * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                                    TBCDA_tong += Diem_so * So_hoc_trinh_TuChon
                                                    So_hoc_trinh_DA += So_hoc_trinh_TuChon
                                                Else
                                                    TBCHT10 += TBCMH_TuChon * So_hoc_trinh_TuChon
                                                    So_hoc_trinh_tl_heso += So_hoc_trinh_TuChon
                                                End If
                                                If LyDo_no_mon.Trim = "" Then
                                                    ' Elective failures are printed as "code - name:
                                                    ' TBCMH=value" followed by any notes.
                                                    LyDo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & ": TBCMH=" & TBCMH_TuChon & IIf(sg <> "", ", " & sg, "") & IIf(sh <> "", "," & sh, "") & ")"
                                                Else
                                                    LyDo_no_mon += ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & ": TBCMH=" & TBCMH_TuChon & IIf(sg <> "", ", " & sg, "") & IIf(sh <> "", "," & sh, "") & ")"
                                                End If
                                            Else
                                                If LyDo_no_mon.Trim = "" Then
                                                    ' With no usable score and no notes, the course is
                                                    ' listed by code and name only.
                                                    LyDo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon
                                                Else
                                                    LyDo_no_mon = LyDo_no_mon & ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' Compulsory branch: every scored course that is neither excluded from
                            ' TBCHT nor elective.
                            Dim TBCMH_BB As Double = -1
                            Dim Ghi_chu_BB As String = ""
                            ' The 0.000001 nudge lifts values held just below a rounding midpoint
                            ' before rounding. For example, with one digit 2.8499999 becomes
                            ' 2.8500009 and rounds to 2.9 instead of 2.8. Only the compulsory
                            ' branch adds it to Diem_so; the elective and non-counted branches
                            ' round the raw value.
                            Diem_so = Math.Round(DiemSV.dsDiemThi.Diem_so_max_TongHop(0) + 0.000001, Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            Diem_chu = DiemSV.dsDiemThi.Diem_chu_max_TongHop(0, "", 0)
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Mon_tot_nghiep Then
                                If drSV("Khoa_hoc") >= 2018 Then
                                    TBCMH_BB = Math.Round(DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sg, sh, 0, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                Else
                                    TBCMH_BB = Math.Round(DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi_MonTotNghiep(sg, sh, 0, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                End If
                            Else
                                TBCMH_BB = Math.Round(DiemSV.dsDiemThi.TBCMH_max_TongHop_ThanhPhanThi(sg, sh, 0, ""), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                            End If
                            Ghi_chu_BB = DiemSV.dsDiemThi.Ghi_chu_lan(1, DiemSV.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, DiemSV.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, DiemSV.dsDiemThi.TELVILIODiemThi(0).Ky_dang_ky)
                            Dim So_hoc_trinh_BB As Double = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_hoc_trinh
                            ' Replacement handling works as in the excluded-course branch. Here it
                            ' runs before the pass test, and IDs recorded now make later covered
                            ' courses skip in any branch.
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Id_mon_td > 0 Or dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).So_mon_td > 0 Then
                                If Mon_da_thay_the.IndexOf("-" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).ID_mon & "-") < 0 Then
                                    Dim dtDiem_ThayThe_BB As DataTable = xetTN.Check_MonThayThe_LayDiemTichLuy(drSV("ID_sv"), mID_dv, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).ID_mon, ID_dt)
                                    Dim dtMon_ThayThe_BB As DataTable = xetTN.Check_MonThayThe_LayDanhSachMon(drSV("ID_sv"), mID_dv, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).ID_mon, ID_dt)
                                    If dtDiem_ThayThe_BB.Rows.Count > 0 Then
                                        TBCMH_BB = Math.Round(dtDiem_ThayThe_BB.Rows(0)("TBCMH"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                        Diem_chu = dtDiem_ThayThe_BB.Rows(0)("Diem_chu").ToString
                                        Diem_so = Math.Round(dtDiem_ThayThe_BB.Rows(0)("Diem_so"), Lam_tron_TBCMH, MidpointRounding.AwayFromZero)
                                        So_hoc_trinh_BB = dtDiem_ThayThe_BB.Rows(0)("So_hoc_trinh")
                                        For k As Integer = 0 To dtMon_ThayThe_BB.Rows.Count - 1
                                            Mon_da_thay_the = Mon_da_thay_the & dtMon_ThayThe_BB.Rows(k)("ID_mon").ToString & "-"
                                        Next
                                    End If
                                Else
                                    Continue For
                                End If
                            End If
                            ' Resit and attempted credits follow the same rule as for electives.
                            If Ghi_chu_BB <> "M" Then
                                If DiemSV.Thi_lai_SauLan1(0, "", 2, False) Then re += So_hoc_trinh_BB
                                If TBCMH_BB >= 0 And Diem_so >= 0 Then So_hoc_trinh_ht += So_hoc_trinh_BB
                            End If
                            ' A passed compulsory course raises both the compulsory credit total
                            ' and the compulsory course count that are checked against
                            ' So_mon_batbuoc.
                            If TBCMH_BB >= 0 And Diem_so >= 1 And sg = "" And sh = "" Then
                                ' As in the elective branch, this test always holds here.
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Khong_tinh_TBCHT Then
                                    So_hoc_trinh_tl_ht += So_hoc_trinh_BB
                                    ' A passed exempt compulsory course counts through
                                    ' So_tin_chi_mien_hoc and So_mon_mien_hoc, not through
                                    ' So_hoc_trinh_HP_bb or So_mon_HP_bb.
                                    If Ghi_chu_BB = "M" Then
                                        So_tin_chi_mien_hoc += So_hoc_trinh_BB
                                        So_mon_mien_hoc += 1
                                    Else
                                        If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Mon_tot_nghiep Then
                                            ' Graduation compulsory courses are weighted by
                                            ' He_so_diem in the TBCHT sums and feed the thesis
                                            ' average, like graduation electives.
                                            TBCHT_tong += Diem_so * So_hoc_trinh_BB * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                            TBCHT10 += TBCMH_BB * So_hoc_trinh_BB * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                            TBCDA_tong += Diem_so * So_hoc_trinh_BB
                                            So_hoc_trinh_tl_heso += So_hoc_trinh_BB * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                            So_hoc_trinh_tl_TBCHT += So_hoc_trinh_BB * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                            So_hoc_trinh_tl += So_hoc_trinh_BB
                                            So_hoc_trinh_DA += So_hoc_trinh_BB
                                            ' Only compulsory courses raise So_hoc_trinh_HP_bb and
                                            ' So_mon_HP_bb, the figures checked against the
                                            ' program's compulsory totals.
                                            So_hoc_trinh_HP_bb += So_hoc_trinh_BB
                                            So_mon_HP_bb += 1
                                        Else
                                            TBCHT_tong += Diem_so * So_hoc_trinh_BB
                                            TBCHT10 += TBCMH_BB * So_hoc_trinh_BB
                                            So_hoc_trinh_tl_heso += So_hoc_trinh_BB
                                            So_hoc_trinh_tl_TBCHT += So_hoc_trinh_BB
                                            So_hoc_trinh_tl += So_hoc_trinh_BB
                                            So_hoc_trinh_HP_bb += So_hoc_trinh_BB
                                            So_mon_HP_bb += 1
                                        End If
                                        ' Unlike in the elective branch, the detail line is
                                        ' written once after either inner branch.
                                        Chi_tiet_tich_luy = Chi_tiet_tich_luy & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & "-" & So_hoc_trinh_tl_heso.ToString & vbCrLf
                                    End If
                                End If
                            Else
                                ' A failed compulsory course is handled like a failed elective: it
                                ' is counted in So_hoc_trinh_tl_ht and the TBCHT10 sums, but not
                                ' in TBCHT_tong or So_hoc_trinh_tl.
                                If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Khong_tinh_TBCHT Then
                                    So_hoc_trinh_tl_ht += So_hoc_trinh_BB
                                    If Ghi_chu_BB = "M" Then
                                        So_tin_chi_mien_hoc += So_hoc_trinh_BB
                                        So_mon_mien_hoc += 1
                                    Else
                                        If TBCMH_BB >= 0 And Diem_so >= 0 And Diem_so < 1 And Diem_chu <> "" Or sg <> "" Or sh <> "" Then
                                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Mon_tot_nghiep Then
                                                TBCHT10 += TBCMH_BB * So_hoc_trinh_BB * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                                So_hoc_trinh_tl_heso += So_hoc_trinh_BB * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).He_so_diem
                                                TBCDA_tong += Diem_so * So_hoc_trinh_BB
                                                So_hoc_trinh_DA += So_hoc_trinh_BB
                                            Else
                                                TBCHT10 += TBCMH_BB * So_hoc_trinh_BB
                                                So_hoc_trinh_tl_heso += So_hoc_trinh_BB
                                            End If
                                            If LyDo_no_mon.Trim = "" Then
                                                ' Compulsory failures put the TBCMH in parentheses,
                                                ' "code - name: (TBCMH=value...)", unlike elective
                                                ' failures.
                                                LyDo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & ": (TBCMH=" & TBCMH_BB & IIf(sg <> "", ", " & sg, "") & IIf(sh <> "", "," & sh, "") & ")"
                                            Else
                                                LyDo_no_mon += ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon & ": (TBCMH=" & TBCMH_BB & IIf(sg <> "", ", " & sg, "") & IIf(sh <> "", "," & sh, "") & ")"
                                            End If
                                        Else
                                            If LyDo_no_mon.Trim = "" Then
                                                ' With no usable score and no notes, the compulsory
                                                ' course is listed by code and name only.
                                                LyDo_no_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon
                                            Else
                                                LyDo_no_mon = LyDo_no_mon & ", " & vbCrLf & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ky_hieu & " - " & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(sc).Ten_mon
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' The whole evaluation runs only when some credit was attempted in a course
                ' counted toward TBCHT. Otherwise the Else branch writes zeros and empty texts.
                ' Nam_thu, HaBac_TotNghiep, PhanTram_ThiLai, TBCDA as DBNull, No_Chuan_Dau_Ra and
                ' So_tinchi_tichluy are not written there and stay DBNull.
                If So_hoc_trinh_tl_ht > 0 Then
                    ' When the student has scores in both kinds, a failure in just one kind is not
                    ' reported, because passing either kind is accepted. Only failures in both are
                    ' joined into the message. When only one kind has a score, only that kind's
                    ' text is used. So an unscored thesis is not reported if a replacement course
                    ' was scored and passed. With no score in either kind, a fixed "no graduation
                    ' course score" message is used.
                    If Co_diem_DoAn And Co_diem_HP_ThayThe Then
                        ' True when exactly one of the two texts is filled. One kind was passed,
                        ' so no graduation message is kept.
                        If LyDo_DoAn <> "" And LyDo_HP_ThayThe = "" Or LyDo_DoAn = "" And LyDo_HP_ThayThe <> "" Then
                            ThongBao_TotNghiep = ""
                        ElseIf LyDo_DoAn <> "" And LyDo_HP_ThayThe <> "" Then
                            ' Both kinds failed, so the two texts are joined with "; ".
                            ThongBao_TotNghiep = LyDo_DoAn & "; " & LyDo_HP_ThayThe
                        Else
                            ' Reached only when both texts are empty. Neither inner test then
                            ' holds, and ThongBao_TotNghiep stays empty.
                            If LyDo_DoAn <> "" Then
                                ThongBao_TotNghiep = LyDo_DoAn
                            ElseIf LyDo_HP_ThayThe <> "" Then
                                ThongBao_TotNghiep = LyDo_HP_ThayThe
                            End If
                        End If
                    ElseIf Co_diem_DoAn Then
                        ' Only thesis scores exist, so the thesis problems, if any, become the
                        ' message.
                        If LyDo_DoAn <> "" Then
                            ThongBao_TotNghiep = LyDo_DoAn
                        Else
                            ThongBao_TotNghiep = ""
                        End If
                    ElseIf Co_diem_HP_ThayThe Then
                        ' Only replacement-course scores exist, so their problems, if any, become
                        ' the message.
                        If LyDo_HP_ThayThe <> "" Then
                            ThongBao_TotNghiep = LyDo_HP_ThayThe
                        Else
                            ThongBao_TotNghiep = ""
                        End If
                    Else
                        ' Neither kind had a usable aggregate. This includes students whose
                        ' dsMonHoc list has no graduation course at all.
                        ThongBao_TotNghiep = "Chưa có điểm môn Tốt nghiệp."
                    End If
                    ' The graduation message opens No_chuan_dau_ra, which is empty at this point
                    ' for every student.
                    If ThongBao_TotNghiep <> "" Then
                        If No_chuan_dau_ra = "" Then
                            No_chuan_dau_ra = ThongBao_TotNghiep
                        Else
                            No_chuan_dau_ra = No_chuan_dau_ra & "; " & ThongBao_TotNghiep
                        End If
                    End If

                    ' Group 1 is checked by course count when a course quota was recorded, and by
                    ' credits otherwise. A group with nothing passed gets the shortfall message
                    ' without figures. A group that met its quota adds no text.
                    If HP_tuchon_Nhom1 > 0 Then
                        If So_mon_tu_chon_nhom1 > 0 Then
                            ' Example: 1 of 2 courses passed gives "Học thiếu TC tự chọn nhóm 1,
                            ' Đạt: 1/2".
                            If So_mon_dat_nhom1 < So_mon_tu_chon_nhom1 And So_mon_dat_nhom1 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 1, Đạt: " & So_mon_dat_nhom1.ToString & "/" & So_mon_tu_chon_nhom1.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 1, Đạt: " & So_mon_dat_nhom1.ToString & "/" & So_mon_tu_chon_nhom1.ToString
                                End If
                            ElseIf So_mon_dat_nhom1 = 0 Then
                                ' Nothing passed in the group, so the message has no figures.
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 1"
                                Else
                                    ' The appended message starts with a space after the line
                                    ' break, unlike the first one.
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 1"
                                End If
                            End If
                        Else
                            ' Credit mode. For example, 3 of 6 credits gives "Đạt: 3/6". A group
                            ' whose credit quota is 0 adds no text once something was passed.
                            If So_TC_dat_nhom1 < So_TC_tu_chon_nhom1 And So_TC_dat_nhom1 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 1, Đạt: " & So_TC_dat_nhom1.ToString & "/" & So_TC_tu_chon_nhom1.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 1, Đạt: " & So_TC_dat_nhom1.ToString & "/" & So_TC_tu_chon_nhom1.ToString
                                End If
                            ElseIf So_TC_dat_nhom1 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 1"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 1"
                                End If
                            End If
                        End If
                    End If
                    ' For this group the course-count branch is taken when at least one course was
                    ' counted; otherwise the credit figures decide. The same holds for groups 3 to
                    ' 10.
                    If HP_tuchon_Nhom2 > 0 Then
                        If So_mon_dat_nhom2 > 0 Then
                            ' Inside this branch So_mon_dat_nhom2 is positive, so only the message
                            ' with figures can be written.
                            If So_mon_dat_nhom2 < So_mon_tu_chon_nhom2 And So_mon_dat_nhom2 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 2, Đạt: " & So_mon_dat_nhom2.ToString & "/" & So_mon_tu_chon_nhom2.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 2, Đạt: " & So_mon_dat_nhom2.ToString & "/" & So_mon_tu_chon_nhom2.ToString
                                End If
                            ElseIf So_mon_dat_nhom2 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 2"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 2"
                                End If
                            End If
                        Else
                            ' Credit figures are used when no course was counted by number. With
                            ' nothing passed by credits either, the plain shortfall message is
                            ' written.
                            If So_TC_dat_nhom2 < So_TC_tu_chon_nhom2 And So_TC_dat_nhom2 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 2, Đạt: " & So_TC_dat_nhom2.ToString & "/" & So_TC_tu_chon_nhom2.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 2, Đạt: " & So_TC_dat_nhom2.ToString & "/" & So_TC_tu_chon_nhom2.ToString
                                End If
                            ElseIf So_TC_dat_nhom2 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 2"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 2"
                                End If
                            End If
                        End If
                    End If
                    ' Group 3 uses its own counters and message text, with the same rules as group
                    ' 2.
                    If HP_tuchon_Nhom3 > 0 Then
                        If So_mon_dat_nhom3 > 0 Then
                            If So_mon_dat_nhom3 < So_mon_tu_chon_nhom3 And So_mon_dat_nhom3 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 3, Đạt: " & So_mon_dat_nhom3.ToString & "/" & So_mon_tu_chon_nhom3.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 3, Đạt: " & So_mon_dat_nhom3.ToString & "/" & So_mon_tu_chon_nhom3.ToString
                                End If
                            ElseIf So_mon_dat_nhom3 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 3"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 3"
                                End If
                            End If
                        Else
                            ' Example: 4 of 6 credits passed in group 3 gives "Học thiếu TC tự
                            ' chọn nhóm 3, Đạt: 4/6".
                            If So_TC_dat_nhom3 < So_TC_tu_chon_nhom3 And So_TC_dat_nhom3 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 3, Đạt: " & So_TC_dat_nhom3.ToString & "/" & So_TC_tu_chon_nhom3.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 3, Đạt: " & So_TC_dat_nhom3.ToString & "/" & So_TC_tu_chon_nhom3.ToString
                                End If
                            ElseIf So_TC_dat_nhom3 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 3"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 3"
                                End If
                            End If
                        End If
                    End If
                    ' Group 4 is examined only when a scored course of group 4 has set
                    ' HP_tuchon_Nhom4 during this call.
                    If HP_tuchon_Nhom4 > 0 Then
                        If So_mon_dat_nhom4 > 0 Then
                            If So_mon_dat_nhom4 < So_mon_tu_chon_nhom4 And So_mon_dat_nhom4 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 4, Đạt: " & So_mon_dat_nhom4.ToString & "/" & So_mon_tu_chon_nhom4.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 4, Đạt: " & So_mon_dat_nhom4.ToString & "/" & So_mon_tu_chon_nhom4.ToString
                                End If
                            ElseIf So_mon_dat_nhom4 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 4"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 4"
                                End If
                            End If
                        Else
                            If So_TC_dat_nhom4 < So_TC_tu_chon_nhom4 And So_TC_dat_nhom4 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 4, Đạt: " & So_TC_dat_nhom4.ToString & "/" & So_TC_tu_chon_nhom4.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 4, Đạt: " & So_TC_dat_nhom4.ToString & "/" & So_TC_tu_chon_nhom4.ToString
                                End If
                            ElseIf So_TC_dat_nhom4 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 4"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 4"
                                End If
                            End If
                        End If
                    End If
                    ' A group that reached its quota in either mode adds nothing to
                    ' LyDo_mon_batbuoc.
                    If HP_tuchon_Nhom5 > 0 Then
                        If So_mon_dat_nhom5 > 0 Then
                            If So_mon_dat_nhom5 < So_mon_tu_chon_nhom5 And So_mon_dat_nhom5 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 5, Đạt: " & So_mon_dat_nhom5.ToString & "/" & So_mon_tu_chon_nhom5.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 5, Đạt: " & So_mon_dat_nhom5.ToString & "/" & So_mon_tu_chon_nhom5.ToString
                                End If
                            ElseIf So_mon_dat_nhom5 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 5"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 5"
                                End If
                            End If
                        Else
                            If So_TC_dat_nhom5 < So_TC_tu_chon_nhom5 And So_TC_dat_nhom5 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 5, Đạt: " & So_TC_dat_nhom5.ToString & "/" & So_TC_tu_chon_nhom5.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 5, Đạt: " & So_TC_dat_nhom5.ToString & "/" & So_TC_tu_chon_nhom5.ToString
                                End If
                            ElseIf So_TC_dat_nhom5 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 5"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 5"
                                End If
                            End If
                        End If
                    End If
                    ' Each shortfall is appended after "; " and a line break, so every group's
                    ' message sits on its own line.
                    If HP_tuchon_Nhom6 > 0 Then
                        If So_mon_dat_nhom6 > 0 Then
                            If So_mon_dat_nhom6 < So_mon_tu_chon_nhom6 And So_mon_dat_nhom6 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 6, Đạt: " & So_mon_dat_nhom6.ToString & "/" & So_mon_tu_chon_nhom6.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 6, Đạt: " & So_mon_dat_nhom6.ToString & "/" & So_mon_tu_chon_nhom6.ToString
                                End If
                            ElseIf So_mon_dat_nhom6 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 6"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 6"
                                End If
                            End If
                        Else
                            If So_TC_dat_nhom6 < So_TC_tu_chon_nhom6 And So_TC_dat_nhom6 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 6, Đạt: " & So_TC_dat_nhom6.ToString & "/" & So_TC_tu_chon_nhom6.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 6, Đạt: " & So_TC_dat_nhom6.ToString & "/" & So_TC_tu_chon_nhom6.ToString
                                End If
                            ElseIf So_TC_dat_nhom6 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 6"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 6"
                                End If
                            End If
                        End If
                    End If
                    ' Group 7 follows the same rules, with its own counters.
                    If HP_tuchon_Nhom7 > 0 Then
                        If So_mon_dat_nhom7 > 0 Then
                            If So_mon_dat_nhom7 < So_mon_tu_chon_nhom7 And So_mon_dat_nhom7 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 7, Đạt: " & So_mon_dat_nhom7.ToString & "/" & So_mon_tu_chon_nhom7.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 7, Đạt: " & So_mon_dat_nhom7.ToString & "/" & So_mon_tu_chon_nhom7.ToString
                                End If
                            ElseIf So_mon_dat_nhom7 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 7"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 7"
                                End If
                            End If
                        Else
                            If So_TC_dat_nhom7 < So_TC_tu_chon_nhom7 And So_TC_dat_nhom7 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 7, Đạt: " & So_TC_dat_nhom7.ToString & "/" & So_TC_tu_chon_nhom7.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 7, Đạt: " & So_TC_dat_nhom7.ToString & "/" & So_TC_tu_chon_nhom7.ToString
                                End If
                            ElseIf So_TC_dat_nhom7 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 7"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 7"
                                End If
                            End If
                        End If
                    End If
                    ' Group 8 follows the same rules, with its own counters.
                    If HP_tuchon_Nhom8 > 0 Then
                        If So_mon_dat_nhom8 > 0 Then
                            If So_mon_dat_nhom8 < So_mon_tu_chon_nhom8 And So_mon_dat_nhom8 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 8, Đạt: " & So_mon_dat_nhom8.ToString & "/" & So_mon_tu_chon_nhom8.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 8, Đạt: " & So_mon_dat_nhom8.ToString & "/" & So_mon_tu_chon_nhom8.ToString
                                End If
                            ElseIf So_mon_dat_nhom8 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 8"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 8"
                                End If
                            End If
                        Else
                            If So_TC_dat_nhom8 < So_TC_tu_chon_nhom8 And So_TC_dat_nhom8 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 8, Đạt: " & So_TC_dat_nhom8.ToString & "/" & So_TC_tu_chon_nhom8.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 8, Đạt: " & So_TC_dat_nhom8.ToString & "/" & So_TC_tu_chon_nhom8.ToString
                                End If
                            ElseIf So_TC_dat_nhom8 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 8"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 8"
                                End If
                            End If
                        End If
                    End If
                    ' Group 9 follows the same rules, with its own counters.
                    If HP_tuchon_Nhom9 > 0 Then
                        If So_mon_dat_nhom9 > 0 Then
                            If So_mon_dat_nhom9 < So_mon_tu_chon_nhom9 And So_mon_dat_nhom9 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 9, Đạt: " & So_mon_dat_nhom9.ToString & "/" & So_mon_tu_chon_nhom9.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 9, Đạt: " & So_mon_dat_nhom9.ToString & "/" & So_mon_tu_chon_nhom9.ToString
                                End If
                            ElseIf So_mon_dat_nhom9 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 9"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 9"
                                End If
                            End If
                        Else
                            If So_TC_dat_nhom9 < So_TC_tu_chon_nhom9 And So_TC_dat_nhom9 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 9, Đạt: " & So_TC_dat_nhom9.ToString & "/" & So_TC_tu_chon_nhom9.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 9, Đạt: " & So_TC_dat_nhom9.ToString & "/" & So_TC_tu_chon_nhom9.ToString
                                End If
                            ElseIf So_TC_dat_nhom9 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 9"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 9"
                                End If
                            End If
                        End If
                    End If
                    ' Group 10 is the last group checked.
                    If HP_tuchon_Nhom10 > 0 Then
                        If So_mon_dat_nhom10 > 0 Then
                            If So_mon_dat_nhom10 < So_mon_tu_chon_nhom10 And So_mon_dat_nhom10 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 10, Đạt: " & So_mon_dat_nhom10.ToString & "/" & So_mon_tu_chon_nhom10.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 10, Đạt: " & So_mon_dat_nhom10.ToString & "/" & So_mon_tu_chon_nhom10.ToString
                                End If
                            ElseIf So_mon_dat_nhom10 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 10"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 10"
                                End If
                            End If
                        Else
                            If So_TC_dat_nhom10 < So_TC_tu_chon_nhom10 And So_TC_dat_nhom10 > 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 10, Đạt: " & So_TC_dat_nhom10.ToString & "/" & So_TC_tu_chon_nhom10.ToString
                                Else
                                    LyDo_mon_batbuoc = LyDo_mon_batbuoc & "; " & vbCrLf & "Học thiếu TC tự chọn nhóm 10, Đạt: " & So_TC_dat_nhom10.ToString & "/" & So_TC_tu_chon_nhom10.ToString
                                End If
                            ElseIf So_TC_dat_nhom10 = 0 Then
                                If LyDo_mon_batbuoc = "" Then
                                    LyDo_mon_batbuoc = "Học thiếu TC tự chọn nhóm 10"
                                Else
                                    LyDo_mon_batbuoc &= "; " & vbCrLf & " Học thiếu TC tự chọn nhóm 10"
                                End If
                            End If
                        End If
                    End If

                    ' Averages are computed only when some non-exempt credit was passed.
                    If So_hoc_trinh_tl > 0 Then
                        ' TBCHT divides the coefficient-weighted grade sum by the passed credits
                        ' weighted alike (So_hoc_trinh_tl_TBCHT), while TBCHT10 divides by
                        ' So_hoc_trinh_tl_heso. For ordinary courses only, 3 credits at 3.0 and 2
                        ' credits at 2.0 give (9 + 4) / 5 = 2.6. When nothing was passed, TBCHT
                        ' stays 0.
                        TBCHT = Math.Round(TBCHT_tong / So_hoc_trinh_tl_TBCHT + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                        ' TBCHT10 divides by So_hoc_trinh_tl_heso, which also holds graded
                        ' failures. Example: 3 passed credits at 8.0 and 2 failed credits with
                        ' TBCMH 3.0 give (24 + 6) / 5 = 6.0, while TBCHT uses only the 3 passed
                        ' credits.
                        TBCHT10 = Math.Round(TBCHT10 / So_hoc_trinh_tl_heso + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    End If
                    ' The bonus from dvRL is added to TBCHT only, after rounding, and capped at 4.
                    ' TBCHT10, the credit totals and the resit percentage are unaffected.
                    If Diem_rl > 0 Then
                        ' Example: TBCHT 3.9 with a bonus of 0.2 becomes 4.1 and is capped at 4. A
                        ' student with no passed credits gets the bonus alone.
                        TBCHT = TBCHT + Diem_rl
                        If TBCHT > 4 Then
                            TBCHT = 4
                        End If
                    End If
                    ' Both texts are written even when empty.
                    drSV("LyDo_no_mon") = LyDo_no_mon
                    drSV("LyDo_mon_batbuoc") = LyDo_mon_batbuoc
                    ' This runs after the bonus, so a bonus can lift TBCHT to 2.0 or more and
                    ' suppress the message. The column is not written otherwise and stays DBNull.
                    If TBCHT < 2 Then drSV("LyDo_TBCHT_TL") = "TBCHT tích luỹ < 2.0"
                    ' Positive once any graduation course was passed, or failed with a grade or
                    ' component notes.
                    If So_hoc_trinh_DA > 0 Then
                        ' The thesis average uses its own rounding setting,
                        ' Lam_tron_TBCMH_TotNghiep. TBCDA is DBNull, not 0, when no
                        ' graduation-course credits were counted.
                        drSV("TBCDA") = Math.Round(TBCDA_tong / So_hoc_trinh_DA + 0.000001, CInt(Lam_tron_TBCMH_TotNghiep), MidpointRounding.AwayFromZero)
                    Else
                        drSV("TBCDA") = DBNull.Value
                    End If
                    ' Written after the bonus and the cap, so the stored TBCHT includes Diem_rl.
                    drSV("TBCHT") = TBCHT
                    drSV("TBCHT10") = TBCHT10
                    ' The training year comes from the coefficient-weighted credits, so a
                    ' graduation course with a coefficient above 1 counts for more than its
                    ' credits.
                    drSV("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_tl_heso)
                    ' The three credit totals are written as accumulated, with no rounding.
                    drSV("So_hoc_trinh_ht") = So_hoc_trinh_ht
                    drSV("So_hoc_trinh_tl") = So_hoc_trinh_tl
                    drSV("So_hoc_trinh_tl_ht") = So_hoc_trinh_tl_ht
                    ' Exempt credits are subtracted from the required total shown to the user.
                    drSV("Tin_chi_bat_buoc") = Tong_SoTC_HP_batbuoc + Tong_SoTC_tu_chon - So_tin_chi_mien_hoc
                    ' Tin_chi_tu_chon_thieu is written only when something is missing; otherwise
                    ' it stays DBNull.
                    If Tong_SoTC_tu_chon - So_hoc_trinh_tu_chon > 0 Then
                        ' Example: 10 required elective credits with 6 passed gives 4.
                        drSV("Tin_chi_tu_chon_thieu") = Tong_SoTC_tu_chon - So_hoc_trinh_tu_chon
                        If Ky_thieu_tin_chi_tu_chon <> "" Then drSV("Ky_thieu_tin_chi_tu_chon") = Ky_thieu_tin_chi_tu_chon
                    Else
                        drSV("Ky_thieu_tin_chi_tu_chon") = ""
                    End If
                    ' The format is passed credits(passed courses)/total credits(total courses),
                    ' for example "90(30)/100(34)".
                    Thong_tin_tin_chi_hoc_phan = So_hoc_trinh_HP_bb.ToString & "(" & So_mon_HP_bb.ToString & ")/" & Tong_SoTC.ToString & "(" & So_mon_batbuoc.ToString & ")"
                    ' The required figures come from the program row loaded once before the loop.
                    drSV("Thong_tin_tin_chi_hoc_phan") = Thong_tin_tin_chi_hoc_phan
                    ' Exempt credits count toward the requirement here, added to the passed
                    ' non-exempt credits.
                    If So_hoc_trinh_tl + So_tin_chi_mien_hoc >= Tong_SoTC_HP_batbuoc + Tong_SoTC_tu_chon Then
                        ' Example: 110 passed plus 6 exempt credits, against 100 compulsory and 16
                        ' elective credits, passes exactly.
                        drSV("Dat_tin_chi_bat_buoc") = True
                    Else
                        If Ly_do = "" Then
                            Ly_do = "Tín chỉ bắt buộc"
                        Else
                            Ly_do &= "; Tín chỉ bắt buộc"
                        End If
                        drSV("Dat_tin_chi_bat_buoc") = False
                    End If
                    ' Both the credit total and the course count must be met; exempt credits and
                    ' exempt courses count toward each.
                    If So_hoc_trinh_HP_bb + So_tin_chi_mien_hoc >= Tong_SoTC_HP_batbuoc And So_mon_HP_bb + So_mon_mien_hoc >= So_mon_batbuoc Then
                        ' Both parts are joined by And, so a student short in either credits or
                        ' course count fails this test.
                        drSV("Dat_tin_chi_hoc_phan_bat_buoc") = True
                    Else
                        drSV("Dat_tin_chi_hoc_phan_bat_buoc") = False
                        If Ly_do = "" Then
                            Ly_do = "Tín chỉ HP bắt buộc"
                        Else
                            Ly_do &= "; Tín chỉ HP bắt buộc"
                        End If
                    End If
                    ' Only passed, non-exempt elective credits count; exemptions do not help this
                    ' test.
                    If So_hoc_trinh_tu_chon >= Tong_SoTC_tu_chon Then
                        ' Failing adds "Thiếu tín chỉ tự chọn." to Ly_do.
                        drSV("Dat_tin_chi_tu_chon_bat_buoc") = True
                    Else
                        drSV("Dat_tin_chi_tu_chon_bat_buoc") = False
                        If Ly_do = "" Then
                            Ly_do = "Thiếu tín chỉ tự chọn."
                        Else
                            Ly_do &= "; Thiếu tín chỉ tự chọn."
                        End If
                    End If
                    ' Failed or untaken courses that are not counted in TBCHT are reported twice:
                    ' in Ly_do and in No_Chuan_Dau_Ra.
                    If Lydo_mon_dieukien <> "" Then
                        If Ly_do = "" Then
                            ' The reasons for excluded courses are added to Ly_do after the three
                            ' credit reasons.
                            Ly_do = Lydo_mon_dieukien
                        Else
                            Ly_do = Ly_do & "; " & Lydo_mon_dieukien
                        End If
                    End If
                    If Lydo_mon_dieukien <> "" Then
                        If No_chuan_dau_ra = "" Then
                            No_chuan_dau_ra = Lydo_mon_dieukien
                        Else
                            No_chuan_dau_ra = No_chuan_dau_ra & "; " & Lydo_mon_dieukien
                        End If
                    End If
                    ' No_Chuan_Dau_Ra stays DBNull when nothing is outstanding, not an empty
                    ' string.
                    If No_chuan_dau_ra.Trim <> "" Then drSV("No_Chuan_Dau_Ra") = No_chuan_dau_ra
                    ' A DBNull column gives "" through ToString, so a student without the TBCHT
                    ' message adds nothing to Ly_do.
                    If drSV("LyDo_TBCHT_TL").ToString <> "" Then
                        ' The TBCHT message is added last to Ly_do.
                        If Ly_do = "" Then
                            Ly_do = drSV("LyDo_TBCHT_TL").ToString
                        Else
                            Ly_do = Ly_do & "; " & drSV("LyDo_TBCHT_TL").ToString
                        End If
                    End If
                    ' The program's credit total, read for each student from the same dtCTDT.
                    Dim So_TC_CTDT As Integer = 0
                    ' DefaultView(0) is the first row in the view's current order. If the program
                    ' row is missing, So_TC_CTDT stays 0 and the credit message is never written.
                    ' A fractional So_hoc_trinh is converted to Integer on assignment.
                    If dtCTDT.Rows.Count > 0 Then So_TC_CTDT = dtCTDT.DefaultView(0)("So_hoc_trinh")
                    ' The comparison uses So_hoc_trinh_tl: passed, non-exempt credits, unweighted.
                    ' Exempt credits are not included, unlike in the compulsory credit test below.
                    If So_hoc_trinh_tl < So_TC_CTDT Then drSV("So_tinchi_tichluy") = "Phải tích luỹ >=" & So_TC_CTDT & " tín chỉ, mới được " & So_hoc_trinh_tl & " TC"
                    ' Guards against division by zero when no credit was attempted.
                    If So_hoc_trinh_ht <> 0 Then
                        ' re holds the credits of courses flagged by Thi_lai_SauLan1 and becomes
                        ' their percentage of attempted credits So_hoc_trinh_ht. For example, 12
                        ' resit credits out of 120 attempted gives 10. Exempt ("M") courses are
                        ' left out of both numerator and denominator. With no attempted credits
                        ' the percentage is 0.
                        re = Math.Round(re * 100 / So_hoc_trinh_ht + 0.000001, LamTron_Diem_TongHop, MidpointRounding.AwayFromZero)
                    Else
                        re = 0
                    End If
                    ' diemDA runs the discipline lookup. It is called once in the condition and
                    ' again when the message is chosen. The _Active flags of the resit and
                    ' discipline parameters are not consulted here, so both thresholds apply as
                    ' loaded.
                    Dim diemDA As New Diem_DataAccess
                    ' Either too high a resit percentage or a discipline record at level
                    ' MucXuLy_KyLuat_HaLoaiTotNghiep makes the ranking lookups receive True. The
                    ' discipline check is a database call and is made again below when choosing
                    ' the message.
                    If re > PtramTCithilai_hatotnghiep Or diemDA.CheckMucKyLuat_HaLoaiTotNghiep(drSV("ID_SV"), MucXuLy_KyLuat_HaLoaiTotNghiep) Then
                        ' The True argument is passed whenever either condition holds, whichever
                        ' message is chosen below.
                        drSV("Xep_loai") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCHT, True)
                        ' The ranking and its ID are both looked up from the bonus-inclusive
                        ' TBCHT.
                        drSV("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBCHT, True)
                        ' The resit message is written only when TBCHT is at least 3.2. With too
                        ' many resits, a lower TBCHT and no discipline record, the ranking is
                        ' still looked up with True but HaBac_TotNghiep stays DBNull. When both
                        ' conditions hold and TBCHT >= 3.2, only the resit message is shown.
                        If re > PtramTCithilai_hatotnghiep And TBCHT >= 3.2 Then
                            drSV("HaBac_TotNghiep") = "Hạ bậc TN do % số TC thi lại vượt quá số cho phép"
                        ElseIf diemDA.CheckMucKyLuat_HaLoaiTotNghiep(drSV("ID_SV"), MucXuLy_KyLuat_HaLoaiTotNghiep) Then
                            ' The discipline message is written only when the resit message was
                            ' not chosen.
                            drSV("HaBac_TotNghiep") = "Vi phạm kỷ luật từ cảnh cáo trở lên"
                        End If
                        ' PhanTram_ThiLai is stored in both outcomes, so it is available even when
                        ' the ranking was not lowered.
                        drSV("PhanTram_ThiLai") = re
                    Else
                        ' Normal ranking: the same lookups, passed False.
                        drSV("Xep_loai") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCHT, False)
                        drSV("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBCHT, False)
                        drSV("PhanTram_ThiLai") = re
                    End If
                    ' Ly_do lists failed requirements in a fixed order: total credits, compulsory
                    ' courses, electives, excluded courses, then the TBCHT message.
                    drSV("Ly_do") = Ly_do
                    drSV("Ly_do_chi_tiet") = ""
                    ' Dat_tot_nghiep is always False when this method returns; nothing here sets
                    ' it True. Ly_do_chi_tiet is always written empty.
                    drSV("Dat_tot_nghiep") = False
                Else
                    ' Student with no counted credit: fixed placeholder values. LyDo_TBCHT_TL
                    ' carries the explanation, and TBCDA is 0 here rather than DBNull.
                    drSV("LyDo_TBCHT_TL") = "Chưa có TBCHT tích luỹ"
                    drSV("TBCDA") = 0
                    drSV("TBCHT") = 0
                    drSV("TBCHT10") = 0
                    drSV("ID_xep_loai") = 0
                    drSV("Xep_loai") = ""
                    drSV("So_hoc_trinh_ht") = 0
                    drSV("So_hoc_trinh_tl") = 0
                    drSV("So_hoc_trinh_tl_ht") = 0
                    ' The requirement figures are written as 0 and every Dat flag as False.
                    drSV("Tin_chi_bat_buoc") = 0
                    drSV("Tin_chi_tu_chon_thieu") = 0
                    drSV("Thong_tin_tin_chi_hoc_phan") = ""
                    drSV("Ky_thieu_tin_chi_tu_chon") = ""
                    drSV("Ly_do") = ""
                    drSV("Ly_do_chi_tiet") = ""
                    drSV("Dat_tot_nghiep") = False
                    drSV("Dat_tin_chi_bat_buoc") = False
                    drSV("Dat_tin_chi_hoc_phan_bat_buoc") = False
                    drSV("Dat_tin_chi_tu_chon_bat_buoc") = False
                End If
            Next
            ' The returned table keeps every input row in its original order, and no row is
            ' deleted.
            Return dt_Sinhvien_DiemHT
        End Function

    End Class
End Namespace
