' Builds grade tables for students following a second curriculum, and copies or removes grades
' between records. Most methods walk the curriculum entries in dsMonHoc and find each student's
' cached grade record in arrDiem through Tim_idx. They then add result columns to a copy of an
' input table or of mdtDanhSachSinhVien. All of these methods read arrDiem, dsMonHoc,
' mdtDanhSachSinhVien and the lookup sets as shared class state. Averages weight each subject's
' score by its So_hoc_trinh, and a subject counts only when dsDiemQuyDoi.TichLuy accepts its
' letter grade. The three wrappers at the top send lock and delete requests straight to
' Diem_DataAccess.
Imports TELVILIO.Objects


Namespace Bussines
Partial Public Class Diem_Bussines

#Region "2. Private Variable"
#End Region

#Region "3. Function Property"
    ''' <summary>
    ''' Each wrapper creates its own Diem_DataAccess and returns that object's integer result
    ''' unchanged; any exception goes on to the caller.
    ''' </summary>
    Public Function CapNhat_TELVILIODiemThanhPhanLock_TP(ByVal ID_diem As Integer, ByVal Hoc_ky_tp As Integer, ByVal Nam_hoc_tp As String, ByVal Locked As Integer) As Integer
        Try
            Dim objDiem_DataAccess As New DataAccess.Diem_DataAccess
            Return objDiem_DataAccess.CapNhat_TELVILIODiemThanhPhanLock_TP(ID_diem, Hoc_ky_tp, Nam_hoc_tp, Locked)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same as the component-grade lock, but it also passes Lan_thi to select the exam attempt
    ''' being locked.
    ''' </summary>
    Public Function CapNhat_TELVILIODiemThiLock_ChuanHoa(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
        Try
            Dim objDiem_DataAccess As New DataAccess.Diem_DataAccess
            Return objDiem_DataAccess.CapNhat_TELVILIODiemThiLock_ChuanHoa(ID_diem, Hoc_ky_thi, Nam_hoc_thi, Locked, Lan_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Used by XoaDiemKeThuaDiemNganh1ChoNganh2 once for each component grade of the source record.
    ''' </summary>
    Public Function Xoa_TELVILIODiemThanhPhan(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky_TP As Integer, ByVal Nam_hoc_TP As String, ByVal Ky_phu As Boolean) As Integer
        Try
            Dim objDiem_DataAccess As New DataAccess.Diem_DataAccess
            Return objDiem_DataAccess.Xoa_TELVILIODiemThanhPhan(ID_diem, ID_thanh_phan, Hoc_ky_TP, Nam_hoc_TP, Ky_phu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "4 Utilities Method"
    ''' <summary>
    ''' Returns one row for each curriculum subject that is also listed in dt_MonTrung and for which
    ''' this student has a cached record. dt_MonTrung must supply the ID_mon, Ky_hieu, Ten_mon,
    ''' So_hoc_trinh, Hoc_ky and Nam_hoc columns, because they are filled here.
    ''' </summary>
    Public Function DiemSinhVienToanKhoa_Nganh1TrungNganh2(ByVal ID_sv As String, ByVal dt_MonTrung As DataTable) As DataTable
        Dim dtDiem As New DataTable
        Dim dt_MonTrungNganh1 As New DataTable
        dt_MonTrungNganh1 = dt_MonTrung.Copy

        ' Clone takes only the schema, so the result starts empty with dt_MonTrung's columns and
        ' gets the four extra columns below.
        dtDiem = dt_MonTrung.Clone
        dtDiem.Columns.Add("Chon", GetType(Boolean))
        dtDiem.Columns.Add("idx_diem", GetType(Integer))
        dtDiem.Columns.Add("TBCM", GetType(String))
        dtDiem.Columns.Add("Diem_chu", GetType(String))
        Dim idxDiem As Integer
        Dim Diem_chu As String

        Doc_tham_so_he_thong()
        For i As Integer = 0 To dsMonHoc.Count - 1
            ' DataView.Find searches on the view's sort key, so the view must be sorted by ID_mon
            ' before each lookup; Find returns -1 when the subject is absent.
            dt_MonTrung.DefaultView.Sort = "ID_mon"
            Dim idx = dt_MonTrung.DefaultView.Find(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon)
            If idx >= 0 Then
                ' The arrDiem position is saved in idx_diem, so a caller can reach the same
                ' TELVILIODiem later without searching again.
                idxDiem = Tim_idx(ID_sv, dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon)
                If idxDiem >= 0 Then
                    Dim objdiem As TELVILIODiem = arrDiem(idxDiem)
                    ' The letter grade is taken for the term and year stored on the record's own
                    ' exam set.
                    Diem_chu = objdiem.dsDiemThi.Diem_chu_max(objdiem.dsDiemThi.Hoc_ky_thi, objdiem.dsDiemThi.Nam_hoc_thi)

                    Dim dr As DataRow = dtDiem.NewRow
                    dr("idx_diem") = idxDiem
                    dr("ID_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                    dr("Ky_hieu") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu
                    dr("Ten_mon") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ten_mon
                    dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                    dr("Hoc_ky") = objdiem.Hoc_ky
                    dr("Nam_hoc") = objdiem.Nam_hoc
                    ' TBCM is written only for a non-negative best average, rounded to
                    ' Lam_tron_TBCMH decimals and stored as text; otherwise the cell stays DBNull.
                    If objdiem.dsDiemThi.TBCMH_max(0, "") >= 0 Then
                        dr("TBCM") = Math.Round(objdiem.dsDiemThi.TBCMH_max(0, ""), Lam_tron_TBCMH)
                    End If
                    dr("Diem_chu") = Diem_chu
                    dr("Chon") = False
                    dtDiem.Rows.Add(dr)
                End If

            End If
        Next
        Return dtDiem
    End Function
    ''' <summary>
    ''' For each student row in dt, computes a credit-weighted average over every curriculum subject
    ''' not flagged Khong_tinh_TBCHT, using the best score and letter grade. dt must already have
    ''' ID_sv and Chon columns. For example, a 3-credit subject at 3.0 and a 2-credit subject at 2.0
    ''' give (9 + 4) / 5 = 2.6.
    ''' </summary>
    Public Function XetHoc2ChuongTrinh(ByVal dt As DataTable) As DataTable
        Dim dtSV As New DataTable

        Dim Diem_chu As String
        Dim idx As Integer
        Dim ID_mon As Integer
        Dim TotalTCTL As Double
        Dim TotalTC As Integer
        Dim MucDiem As Double
        Dim TBC As Double


        dtSV = dt.Copy
        dtSV.Columns.Add("TBCHT", GetType(Double))
        dtSV.Columns.Add("Xep_loai", GetType(String))
        dtSV.Columns.Add("Ky_tich_luy", GetType(Integer))
        ' The totals are reset for each student, so sums never carry over from the previous row.
        For Each dr As DataRow In dtSV.Rows
            TotalTCTL = 0
            TotalTC = 0
            ' chay toan bo mon hoc trong chuong trinh mới

            For i As Integer = 0 To dsMonHoc.Count - 1

                ' tinh toan cac mon trong chuong trinh cu
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                    ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                    idx = Tim_idx(dr("ID_sv"), ID_mon)
                    If idx >= 0 Then

                        Dim objDiem As TELVILIODiem = arrDiem(idx)
                        MucDiem = objDiem.dsDiemThi.Diem_so_max(0, "")
                        Diem_chu = objDiem.dsDiemThi.Diem_chu_max(0, "")
                        If dsDiemQuyDoi.TichLuy(Diem_chu) = True Then
                            ' A subject enters the average only if its letter grade accumulates
                            ' and its score is at least 1. Every counted score is therefore at
                            ' least 1, and so is the average.
                            If MucDiem >= 1 Then
                                TotalTCTL = TotalTCTL + 1 * MucDiem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TotalTC = TotalTC + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                        End If
                    End If
                End If
            Next
            ' When no subject qualifies, TBCHT, Xep_loai and Ky_tich_luy stay DBNull and Chon is
            ' left as it was.
            If TotalTC > 0 Then
                TBC = TotalTCTL / TotalTC
                ' Format yields text such as "2.60", which the Double column converts back to a
                ' number with two decimals.
                dr("TBCHT") = Format(TBC, "##.00")
                dr("Xep_loai") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBC)
                Dim objDiem_DataAccess As New DataAccess.Diem_DataAccess
                ' Ky_tich_luy is the number of rows Get_KyTichLuy returns for the student, so this
                ' makes one data-access call per counted student.
                dr("Ky_tich_luy") = objDiem_DataAccess.Get_KyTichLuy(dr("ID_sv")).Rows.Count
                dr("Chon") = False
            End If
        Next
        Return dtSV
    End Function


    ''' <summary>
    ''' Computes first-attempt results for every student in mdtDanhSachSinhVien, then narrows the
    ''' view to the requested student. The student table must already have Chon1, So_mon_no and
    ''' So_hoc_trinh columns, because they are written here.
    ''' </summary>
    Public Function ChuyenThi_LuanVan(ByVal ID_sv As String) As DataTable
        Dim Diem_chu As String
        Dim idx As Integer
        Dim ID_mon As Integer
        Dim TotalTCTL As Double
        Dim TotalTC As Integer
        Dim MucDiem As Double
        Dim TBC As Double
        Dim So_lan_thi As Integer
        Dim So_mon_no As Integer
        Dim So_hoc_trinh As Integer
        Dim dtSV As New DataTable

        dtSV = mdtDanhSachSinhVien.Copy
        dtSV.Columns.Add("TBCHT", GetType(Double))
        dtSV.Columns.Add("ID_xep_loai", GetType(Integer))
        dtSV.Columns.Add("Xep_hang", GetType(String))
        ' thêm cột học phần đã thi
        For i As Integer = 0 To dsMonHoc.Count - 1
            ' One "M" + ID_mon column is made per subject. A subject listed twice in the
            ' curriculum would otherwise raise a duplicate-column error.
            If dtSV.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then
                dtSV.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
            End If

        Next
        For Each dr As DataRow In dtSV.Rows
            So_mon_no = 0
            TotalTCTL = 0
            TotalTC = 0
            So_hoc_trinh = 0
            dr("Chon1") = False
            ' chay toan bo mon hoc trong chuong trinh mới
            For i As Integer = 0 To dsMonHoc.Count - 1

                ' tinh toan cac mon trong chuong trinh cu
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                    ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                    idx = Tim_idx(dr("ID_sv"), ID_mon)
                    If idx >= 0 Then

                        Dim objDiem As TELVILIODiem = arrDiem(idx)
                        ' Attempt 1 is read for the record's own term and year, with False passed
                        ' as the last argument, so retakes do not raise the score used here.
                        MucDiem = objDiem.dsDiemThi.Diem_so_lan(1, objDiem.Hoc_ky, objDiem.Nam_hoc, False)
                        Diem_chu = objDiem.dsDiemThi.Diem_chu_lan(1, objDiem.Hoc_ky, objDiem.Nam_hoc, False)
                        If dsDiemQuyDoi.TichLuy(Diem_chu) = True Then
                            If MucDiem >= 1 Then
                                TotalTCTL = TotalTCTL + 1 * MucDiem * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                TotalTC = TotalTC + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If

                            ' xet them tong hoc trinh
                            ' muc dich: de giai quyet cac truong hop nhu: giai khu, ket qua 2 ky giong nhau
                            So_hoc_trinh = So_hoc_trinh + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh

                        End If
                        ' Any score under 1 counts as owed, including negative values. Only scores
                        ' of 0 or more are written to the subject column, as text.
                        If MucDiem < 1 Then
                            So_mon_no = So_mon_no + 1
                        End If
                        If MucDiem >= 0 Then
                            dr("M" & ID_mon.ToString) = MucDiem.ToString
                        End If


                    End If

                End If
            Next
            ' So_mon_no and So_hoc_trinh are written only inside this block, so a student with no
            ' counted subject keeps DBNull in all result columns.
            If TotalTC > 0 Then
                TBC = TotalTCTL / TotalTC
                dr("TBCHT") = Format(TBC, "##.00")
                dr("ID_xep_loai") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBC, False)
                dr("Xep_hang") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBC, False)
                dr("So_mon_no") = So_mon_no
                dr("So_hoc_trinh") = So_hoc_trinh

            End If

        Next
        ' Only DefaultView is filtered. The returned table still holds every student's row, so
        ' callers must read through the view to see the single student.
        dtSV.DefaultView.RowFilter = "ID_SV=" & ID_sv
        Return dtSV
    End Function


    ''' <summary>
    ''' Lists the students who have a cached record for ID_mon and whom Check_KhongDuocThi does not
    ''' exclude. Students without a record never appear.
    ''' </summary>
    Public Function DanhSachDuDieuKienDuThi(ByVal ID_mon As Integer, Optional Hoc_ky As Integer = 0, Optional Nam_hoc As String = "") As DataTable
        Doc_thamso_hethong()
        ' Get DanhSach Lop hoc
        Dim dt_DSSV As New DataTable
        Dim dtDuDK As New DataTable
        Dim dr_duDK As DataRow

        ' Reading from a copy keeps mdtDanhSachSinhVien unchanged.
        dt_DSSV = mdtDanhSachSinhVien.Copy


        dtDuDK.Columns.Add("Chon", GetType(Boolean))
        dtDuDK.Columns.Add("ID_sv", GetType(String))
        dtDuDK.Columns.Add("Ma_sv", GetType(String))
        dtDuDK.Columns.Add("Ho_ten", GetType(String))
        dtDuDK.Columns.Add("Ngay_sinh", GetType(Date))
        dtDuDK.Columns.Add("Ten_lop", GetType(String))


        Dim Idx As Integer
        For j As Integer = 0 To dt_DSSV.Rows.Count - 1
            Idx = Tim_idx(dt_DSSV.Rows(j)("ID_sv"), ID_mon)
            If Idx >= 0 Then
                Dim objDiem As TELVILIODiem
                objDiem = arrDiem(Idx)
                ' Bổ sung: kiểm tra mã giảm trừ
                If Not Check_KhongDuocThi(objDiem, 0) Then
                    dr_duDK = dtDuDK.NewRow
                    dr_duDK("Chon") = False
                    dr_duDK("ID_sv") = dt_DSSV.Rows(j)("ID_sv")
                    dr_duDK("Ma_sv") = dt_DSSV.Rows(j)("Ma_sv")
                    dr_duDK("Ho_ten") = dt_DSSV.Rows(j)("Ho_ten")
                    ' A DBNull birth date converts to an empty string. Skipping the assignment in
                    ' that case leaves the Date column as DBNull instead of forcing an empty value
                    ' into it.
                    If dt_DSSV.Rows(j)("Ngay_sinh").ToString <> "" Then
                        dr_duDK("Ngay_sinh") = dt_DSSV.Rows(j)("Ngay_sinh")
                    End If

                    dr_duDK("Ten_lop") = dt_DSSV.Rows(j)("Ten_lop")
                    dtDuDK.Rows.Add(dr_duDK)
                End If
            End If
        Next
        Return dtDuDK
    End Function


    ''' <summary>
    ''' Lists the students whose weighted component score for ID_mon is below MucDiem_Tran. Each
    ''' listed row also carries the subject, term, year and a reason, ready for the exam
    ''' standardisation step.
    ''' </summary>
    Public Function DanhSachKhongDuDieuKienDuThi(ByVal ID_mon As Integer, ByVal MucDiem_Tran As Double) As DataTable
        ' Get DanhSach Lop hoc
        Dim dt_DSSV As DataTable = mdtDanhSachSinhVien.Copy
        Dim dt_dangki As New DataTable
        Dim dr_DangKi As DataRow

        dt_dangki.Columns.Add("Chon", GetType(Boolean))
        dt_dangki.Columns.Add("ID_sv", GetType(String))
        dt_dangki.Columns.Add("Ma_sv", GetType(String))
        dt_dangki.Columns.Add("Ho_ten", GetType(String))
        dt_dangki.Columns.Add("Ngay_sinh", GetType(Date))
        dt_dangki.Columns.Add("Ten_lop", GetType(String))

        ' Chuẩn bị data cho chuẩn hóa thi
        dt_dangki.Columns.Add("ID_mon", GetType(Integer))
        dt_dangki.Columns.Add("Hoc_ky", GetType(Integer))
        dt_dangki.Columns.Add("Nam_hoc", GetType(String))
        dt_dangki.Columns.Add("Ly_do", GetType(String))

        Dim Diem_TP As Double
        Dim Ty_trong As Integer
        For j As Integer = 0 To dt_DSSV.Rows.Count - 1
            ' A new row is made for every student, but only rows for students who are below the
            ' threshold are added. The others are discarded.
            dr_DangKi = dt_dangki.NewRow
            Diem_TP = 0
            Ty_trong = 0
            Dim Hoc_ky = 0
            Dim Nam_hoc = ""
            Dim DaThiMH As Boolean = False
            ' The whole of arrDiem is scanned instead of using Tim_idx, so several records for the
            ' same student and subject are combined into one weighted sum. Hoc_ky and Nam_hoc end
            ' up taken from the last matching record.
            For i As Integer = 0 To arrDiem.Count - 1
                If CType(arrDiem(i), TELVILIODiem).ID_sv = dt_DSSV.Rows(j)("ID_SV") And CType(arrDiem(i), TELVILIODiem).ID_mon = ID_mon Then
                    DaThiMH = True
                    Diem_TP = Diem_TP + CType(arrDiem(i), TELVILIODiem).dsDiemThanhPhan.Diem * CType(arrDiem(i), TELVILIODiem).dsDiemThanhPhan.Ty_le
                    Ty_trong = Ty_trong + CType(arrDiem(i), TELVILIODiem).dsDiemThanhPhan.Ty_le
                    Hoc_ky = CType(arrDiem(i), TELVILIODiem).Hoc_ky
                    Nam_hoc = CType(arrDiem(i), TELVILIODiem).Nam_hoc
                End If
            Next
            ' Setting a zero weight to 1 avoids dividing by zero. With no weight the sum is also
            ' zero, so the score becomes 0.
            If Ty_trong = 0 Then
                Ty_trong = 1
            End If
            ' Worked example: Diem 6 at weight 30 and Diem 4 at weight 70 give (180 + 280) / 100 =
            ' 4.6. With MucDiem_Tran = 5, the student is listed with Ly_do "Do điểm kiểm tra 4.6".
            Diem_TP = Math.Round(Diem_TP / Ty_trong, 2)
            ' Students with no record for the subject are never listed, whatever the threshold.
            If DaThiMH = True Then
                If Diem_TP < MucDiem_Tran Then
                    dr_DangKi("Chon") = False
                    dr_DangKi("ID_SV") = dt_DSSV.Rows(j)("ID_SV")
                    dr_DangKi("Ma_sv") = dt_DSSV.Rows(j)("Ma_sv")
                    dr_DangKi("Ho_ten") = dt_DSSV.Rows(j)("Ho_ten")

                    dr_DangKi("Ngay_sinh") = dt_DSSV.Rows(j)("Ngay_sinh")
                    dr_DangKi("Ten_lop") = dt_DSSV.Rows(j)("Ten_lop")
                    dr_DangKi("ID_mon") = ID_mon
                    dr_DangKi("Hoc_ky") = Hoc_ky
                    dr_DangKi("Nam_hoc") = Nam_hoc
                    dr_DangKi("Ly_do") = "Do điểm kiểm tra " & Diem_TP
                    dt_dangki.Rows.Add(dr_DangKi)
                End If
            End If

        Next
        dt_dangki.DefaultView.RowFilter = "Ly_do<>''"
        Return dt_dangki
    End Function

    ''' <summary>
    ''' Finds the cached record for this student and subject, then passes each of its component
    ''' grades and each exam grade with a score of 0 or more to the insert methods under the target
    ''' ID_diem. If no record is found, nothing happens.
    ''' </summary>
    Public Sub KeThuaDiemNganh1ChoNganh2(ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal ID_diem As Integer)
        ' kế thừa toàn bộ điểm của ngành 1 từ bảng điểm của ngành 2, ghi chú là R
        Dim idx As Integer
        idx = -1
        idx = Tim_idx(ID_sv, ID_mon)
        If idx >= 0 Then

            Dim objDiem As TELVILIODiem = arrDiem(idx)
            ' chuyen toan bo diem thanh phan
            For i As Integer = 0 To objDiem.dsDiemThanhPhan.Count - 1
                Dim objDiemThanhPhan As New TELVILIODiemThanhPhan
                ' The newly created object is replaced at once, so the insert receives the cached
                ' component object itself, with its own note unchanged.
                objDiemThanhPhan = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i)
                ThemMoi_TELVILIODiemThanhPhan(ID_diem, objDiemThanhPhan)
            Next
            ' chuyen toan bo diem thi
            For i As Integer = 0 To objDiem.dsDiemThi.Count - 1
                ' Exam entries with a negative score are not copied. Component grades are copied
                ' without that check.
                If objDiem.dsDiemThi.TELVILIODiemThi(i).Diem_so >= 0 Then
                    Dim objDiemThi As New TELVILIODiemThi
                    ' Ghi_chu is set on the cached exam object in arrDiem while it is saved, so
                    ' the stored copy carries "R"; the in-memory record gets its own note back.
                    Dim Ghi_chu As String = objDiem.dsDiemThi.TELVILIODiemThi(i).Ghi_chu
                    objDiem.dsDiemThi.TELVILIODiemThi(i).Ghi_chu = "R"
                    objDiemThi = objDiem.dsDiemThi.TELVILIODiemThi(i)
                    ThemMoi_TELVILIODiemThi(ID_diem, objDiemThi)
                    objDiem.dsDiemThi.TELVILIODiemThi(i).Ghi_chu = Ghi_chu
                End If

            Next


        End If

    End Sub

    ''' <summary>
    ''' Works the same way as KeThuaDiemNganh1ChoNganh2, except that copied exam grades are marked
    ''' "R2" instead of "R".
    ''' </summary>
    Public Sub KeThuaDiemNganh1ChoNganh2_MonTuongDuong(ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal ID_diem As Integer)
        ' kế thừa toàn bộ điểm của ngành 1 từ bảng điểm của ngành 2, ghi chú là R2
        Dim idx As Integer
        idx = -1
        idx = Tim_idx(ID_sv, ID_mon)
        If idx >= 0 Then

            Dim objDiem As TELVILIODiem = arrDiem(idx)
            ' chuyen toan bo diem thanh phan
            For i As Integer = 0 To objDiem.dsDiemThanhPhan.Count - 1
                Dim objDiemThanhPhan As New TELVILIODiemThanhPhan
                objDiemThanhPhan = objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i)
                ThemMoi_TELVILIODiemThanhPhan(ID_diem, objDiemThanhPhan)
            Next
            ' chuyen toan bo diem thi
            For i As Integer = 0 To objDiem.dsDiemThi.Count - 1
                If objDiem.dsDiemThi.TELVILIODiemThi(i).Diem_so >= 0 Then
                    Dim objDiemThi As New TELVILIODiemThi
                    ' As in the "R" copy, the mark is set on the cached object only while it is
                    ' saved.
                    Dim Ghi_chu As String = objDiem.dsDiemThi.TELVILIODiemThi(i).Ghi_chu
                    objDiem.dsDiemThi.TELVILIODiemThi(i).Ghi_chu = "R2"
                    objDiemThi = objDiem.dsDiemThi.TELVILIODiemThi(i)
                    ThemMoi_TELVILIODiemThi(ID_diem, objDiemThi)
                    objDiem.dsDiemThi.TELVILIODiemThi(i).Ghi_chu = Ghi_chu
                End If

            Next


        End If

    End Sub

    ''' <summary>
    ''' Removes, from the target ID_diem, the grades that a copy from this student's record would
    ''' have created. It matches components by ID_thanh_phan and exams by Lan_thi and Ky_phu from
    ''' the cached record.
    ''' </summary>
    Public Sub XoaDiemKeThuaDiemNganh1ChoNganh2(ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal ID_diem As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String)
        ' Xóa toàn bộ điểm của ngành 1 từ bảng điểm của ngành 2
        Dim idx As Integer
        idx = -1
        idx = Tim_idx(ID_sv, ID_mon)
        If idx >= 0 Then

            Dim objDiem As TELVILIODiem = arrDiem(idx)
            ' xoa toan bo diem thanh phan
            For i As Integer = 0 To objDiem.dsDiemThanhPhan.Count - 1
                ' The term and year come from the caller, not from the cached grades. Component
                ' deletes always pass False for Ky_phu.
                Xoa_TELVILIODiemThanhPhan(ID_diem, objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(i).ID_thanh_phan, Hoc_ky, Nam_hoc, False)
            Next
            ' xoa toan bo diem thi
            For i As Integer = 0 To objDiem.dsDiemThi.Count - 1
                Xoa_TELVILIODiemThi(ID_diem, Hoc_ky, Nam_hoc, objDiem.dsDiemThi.TELVILIODiemThi(i).Lan_thi, objDiem.dsDiemThi.TELVILIODiemThi(i).Ky_phu)
            Next

        End If

    End Sub

#End Region


End Class
End Namespace
