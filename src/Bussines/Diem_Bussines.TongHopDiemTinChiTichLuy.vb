' Builds per-student score summary tables as DataTables for the partial class Diem_Bussines. Each
' public method copies the student list mdtDanhSachSinhVien and walks the subjects in dsMonHoc.
' For each student and subject it finds a score record in arrDiem by index lookup, then
' accumulates credit-weighted averages. The averages are mapped to a classification through the
' dsXepLoai…/dsXepHang… lookups. The private routine loads system parameters, with their Active
' flags, into class fields that the rest of the class reads.
Imports TELVILIO.DBManager
Imports TELVILIO.Objects
Namespace Bussines
Partial Public Class Diem_Bussines
#Region "private member"
    '-----------------Tham so -------------------
#End Region
#Region "Function"
    ''' <summary>
    ''' Builds a table with one row per student: per-subject score columns, the accumulated average
    ''' (TBCTL, passing subjects only), the overall averages TBCHT and TBCHT10, classification and
    ''' rank, debt count, credits, year of study, and a count of subjects below the letter grade
    ''' Diem_chu_tu. Hien_thi_diem picks what the M column shows: 0 for the letter grade, 1 for the
    ''' numeric score, any other value for TBCMH. Tu_diem and Den_diem (−1 means no bound) filter
    ''' students by TBCHT, or by TBCHT10 when isThangDiem10 is set.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy(ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional Diem_chu_tu As String = "") As DataTable
        Dim dem, idx, idx_diem, i, so_du_diem_F As Integer
        Dim TBCHT, TBCHT10, TBCTL, tong_diem_TBCTL, tong_hoc_trinh_TBCTL As Double
        Dim tong_diem_so_TBCHT, tong_diem_chu_TBCHT, tong_hoc_trinh_TBCHT, tong_hoc_trinh_ As Double
        Dim diem_chu_max, ghi_chu_max As String
        Dim diem_so_max, TBCMH As Double
        Call Doc_thamso_hethong()

        Dim tb As New DataTable
        ' The work runs on a copy, so the added columns and deleted rows never touch the shared
        ' student list.
        tb = mdtDanhSachSinhVien.Copy
        tb.Columns.Add("TBCTL", GetType(Double))
        tb.Columns.Add("TBCHT", GetType(Double))
        tb.Columns.Add("TBCHT10", GetType(Double))
        tb.Columns.Add("ID_xep_loai", GetType(Integer))
        tb.Columns.Add("Xep_loai", GetType(String))
        tb.Columns.Add("ID_xep_hang", GetType(Integer))
        tb.Columns.Add("Xep_hang", GetType(String))
        tb.Columns.Add("So_mon_no", GetType(Integer))
        tb.Columns.Add("So_hoc_trinh", GetType(Double))
        tb.Columns.Add("So_hoc_trinh_tl", GetType(Double))
        tb.Columns.Add("Nam_thu", GetType(Integer))
        tb.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        ' Each subject gets four text columns keyed by its ID_mon: M for the shown value, MI for
        ' TBCMH, MC for the letter grade, MS for the numeric score. The IndexOf check skips an
        ' ID_mon that already has a column, which avoids a duplicate-column exception.
        For k As Integer = 0 To dsMonHoc.Count - 1
            If tb.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon.ToString) = -1 Then
                tb.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon.ToString)
            End If
            If tb.Columns.IndexOf("MI" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon.ToString) = -1 Then
                tb.Columns.Add("MI" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon.ToString)
            End If
            If tb.Columns.IndexOf("MC" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon.ToString) = -1 Then
                tb.Columns.Add("MC" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon.ToString)
            End If
            If tb.Columns.IndexOf("MS" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon.ToString) = -1 Then
                tb.Columns.Add("MS" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(k).ID_mon.ToString)
            End If
        Next
        ' Rows are walked from last to first because rows can be deleted inside the loop. Going
        ' backwards, a removed row never shifts a row still to be visited.
        For j As Integer = tb.Rows.Count - 1 To 0 Step -1
            If tb.Rows(j).Item("ID_SV") = 11092 Then
                tb.Rows(j).Item("ID_SV") = 11092
            End If
            ' The totals are reset for each student. TBCHT and TBCHT10 are also reset, so a
            ' student with no counted credits reaches the range filter with 0.
            dem = 0
            tong_diem_so_TBCHT = 0
            tong_diem_TBCTL = 0
            tong_diem_chu_TBCHT = 0
            tong_hoc_trinh_TBCTL = 0
            tong_hoc_trinh_TBCHT = 0
            tong_hoc_trinh_ = 0
            so_du_diem_F = 0
            TBCHT = 0
            TBCHT10 = 0
            For i = 0 To dsMonHoc.Count - 1
                idx_diem = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                If tb.Rows(j).Item("ID_sv") = 11092 Then
                    tb.Rows(j).Item("ID_sv") = 11092
                End If
                ' A negative index means no score record exists for this student and subject. The
                ' subject's cells then stay empty and it adds nothing to any total.
                idx = Tim_idx_Diem_Max(tb.Rows(j).Item("ID_sv"), idx_diem)
                If idx >= 0 Then
                    With CType(arrDiem(idx), TELVILIODiem)
                        ' An elective (Nhom_tu_chon above 100) whose record has Tinh_tich_luy
                        ' False is skipped entirely: no cells are written and nothing is added to
                        ' the totals.
                        If .Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then

                            .Tinh_tich_luy = False
                        Else
                            ' The 0.00001 nudge moves exact midpoints off the tie before
                            ' Math.Round, which rounds ties to even by default. For example, 2.125
                            ' at 2 places would give 2.12, but 2.12501 gives 2.13.
                            diem_so_max = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0) + 0.00001, Lam_tron_TBCMH)
                            diem_chu_max = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0)
                            TBCMH = Math.Round(.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH)
                            ghi_chu_max = .dsDiemThi.Ghi_chu_lan(1, .Hoc_ky, .Nam_hoc, False)
                            ' Subjects flagged Khong_tinh_TBCHT still fill their display cells,
                            ' but they add nothing to the averages, the debt count or the
                            ' below-letter count.
                            If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                                ' Only scores of 1 or more enter TBCTL. For example, 3 credits at
                                ' 3.0 plus 2 credits at 0.5 give TBCTL 9/3 = 3.0.
                                If diem_so_max >= 1 Then
                                    tong_diem_TBCTL = tong_diem_TBCTL + diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tong_hoc_trinh_TBCTL = tong_hoc_trinh_TBCTL + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                                ' Every non-negative score enters TBCHT, weighted by credits, and
                                ' TBCMH enters TBCHT10 over the same credits. With the example
                                ' above, TBCHT = (9 + 1)/5 = 2.0.
                                If diem_so_max >= 0 Then
                                    tong_diem_so_TBCHT = tong_diem_so_TBCHT + diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tong_hoc_trinh_ = tong_hoc_trinh_ + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tong_diem_chu_TBCHT = tong_diem_chu_TBCHT + TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    tong_hoc_trinh_TBCHT = tong_hoc_trinh_TBCHT + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                                If diem_so_max >= 0 Then
                                    ' The below-letter count works only for the eight letters
                                    ' listed. An empty or unlisted Diem_chu_tu leaves the count at
                                    ' 0.
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                        ' Each letter maps to a numeric threshold, and a score
                                        ' under that threshold is counted. For example, with "C" a
                                        ' score of 1.5 counts and 2.0 does not.
                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If diem_so_max < 1 Then
                                                    so_du_diem_F = so_du_diem_F + 1
                                                End If
                                            Case "D+"
                                                If diem_so_max < 1.5 Then
                                                    so_du_diem_F = so_du_diem_F + 1
                                                End If
                                            Case "C"
                                                If diem_so_max < 2 Then
                                                    so_du_diem_F = so_du_diem_F + 1
                                                End If
                                            Case "C+"
                                                If diem_so_max < 2.5 Then
                                                    so_du_diem_F = so_du_diem_F + 1
                                                End If
                                            Case "B"
                                                If diem_so_max < 3 Then
                                                    so_du_diem_F = so_du_diem_F + 1
                                                End If
                                            Case "B+"
                                                If diem_so_max < 3.5 Then
                                                    so_du_diem_F = so_du_diem_F + 1
                                                End If
                                            Case "A"
                                                If diem_so_max < 4 Then
                                                    so_du_diem_F = so_du_diem_F + 1
                                                End If
                                            Case "A+"
                                                ' For "A+" the test is <= 4, so every non-negative
                                                ' score up to 4 is counted.
                                                If diem_so_max <= 4 Then
                                                    so_du_diem_F = so_du_diem_F + 1
                                                End If
                                        End Select
                                    End If
                                End If
                                ' The debt count takes every counted subject scoring below 1,
                                ' including negative scores.
                                If diem_so_max < 1 Then
                                    dem = dem + 1
                                End If
                            End If
                            ' Only the M column depends on Hien_thi_diem. MI, MC and MS below are
                            ' always filled with the raw values.
                            If Hien_thi_diem = 0 Then
                                tb.Rows(j).Item("M" & idx_diem.ToString) = diem_chu_max
                            ElseIf Hien_thi_diem = 1 Then
                                If diem_so_max >= 0 Then
                                    tb.Rows(j).Item("M" & idx_diem.ToString) = diem_so_max.ToString
                                End If
                            Else
                                If TBCMH >= 0 Then
                                    tb.Rows(j).Item("M" & idx_diem.ToString) = TBCMH.ToString
                                End If
                            End If
                            If TBCMH >= 0 Then
                                tb.Rows(j).Item("MI" & idx_diem.ToString) = TBCMH
                            End If
                            tb.Rows(j).Item("MC" & idx_diem.ToString) = diem_chu_max
                            tb.Rows(j).Item("MS" & idx_diem.ToString) = diem_so_max
                            ' A note is appended as it stands when the M cell is empty, and in
                            ' parentheses otherwise. For example, "B" with note "x" becomes
                            ' "B(x)".
                            If Hien_thi_ghi_chu Then
                                If tb.Rows(j).Item("M" & idx_diem.ToString).ToString = "" Then
                                    If ghi_chu_max.Trim <> "" Then tb.Rows(j).Item("M" & idx_diem.ToString) += ghi_chu_max
                                Else
                                    If ghi_chu_max.Trim <> "" Then tb.Rows(j).Item("M" & idx_diem.ToString) += "(" & ghi_chu_max & ")"
                                End If
                            End If
                        End If
                    End With
                End If
            Next
            ' The guard is on TBCTL credits, but TBCHT credits can only be equal or larger, since
            ' every score of 1 or more was also counted there, so the divisions below never divide
            ' by zero. A student with no passing credit gets no averages, classification or credit
            ' columns.
            If tong_hoc_trinh_TBCTL > 0 Then
                TBCTL = Math.Round(tong_diem_TBCTL / tong_hoc_trinh_TBCTL + 0.000001, LamTron_Diem_TongHop)
                TBCHT = Math.Round(tong_diem_so_TBCHT / tong_hoc_trinh_TBCHT + 0.000001, LamTron_Diem_TongHop)
                TBCHT10 = Math.Round(tong_diem_chu_TBCHT / tong_hoc_trinh_TBCHT + 0.000001, LamTron_Diem_TongHop)
                tb.Rows(j).Item("TBCTL") = TBCTL
                tb.Rows(j).Item("TBCHT") = TBCHT
                tb.Rows(j).Item("TBCHT10") = TBCHT10
                ' Classification and rank are derived from TBCTL, and year of study from the
                ' accumulated passing credits.
                tb.Rows(j).Item("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCTL)
                tb.Rows(j).Item("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCTL)
                tb.Rows(j).Item("ID_xep_hang") = dsXepHangHocLuc.IDXepHangHocLuc(TBCTL)
                tb.Rows(j).Item("Xep_hang") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCTL)
                tb.Rows(j).Item("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(tong_hoc_trinh_TBCTL)
                ' So_mon_no stays DBNull when there are no debt subjects, rather than holding 0.
                If dem > 0 Then
                    tb.Rows(j).Item("So_mon_no") = dem
                End If
                tb.Rows(j).Item("So_hoc_trinh_tl") = tong_hoc_trinh_TBCTL
                tb.Rows(j).Item("So_hoc_trinh") = tong_hoc_trinh_TBCHT
                If so_du_diem_F >= 0 Then tb.Rows(j).Item("So_mon_dat_diem_D_xuong") = so_du_diem_F
            End If
            ' A row survives only when its average lies in the half-open range [Tu_diem,
            ' Den_diem). For example, with 2 and 3, an average of 2.5 is kept and 3.0 is deleted.
            ' When both bounds are negative, no row is removed.
            If isThangDiem10 Then
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT10 < Tu_diem Or TBCHT10 >= Den_diem Then tb.Rows(j).Delete()
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT10 < Tu_diem Then tb.Rows(j).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT10 >= Den_diem Then tb.Rows(j).Delete()
                End If
            Else
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT < Tu_diem Or TBCHT >= Den_diem Then tb.Rows(j).Delete()
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT < Tu_diem Then tb.Rows(j).Delete()
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT >= Den_diem Then tb.Rows(j).Delete()
                End If
            End If
        Next
        ' AcceptChanges drops the rows marked deleted, so the caller receives only the students
        ' that passed the filter.
        tb.AcceptChanges()
        Return tb
    End Function
    ''' <summary>
    ''' A simpler summary with no per-subject columns and no range filter. Both averages count only
    ''' subjects scoring 1 or more, and they are stored as formatted strings. Classification uses
    ''' TBCHT, and the score lookup goes through Tim_idx with the non-TongHop max methods.
    ''' </summary>
    Public Function TongHopDiemTinChiTichLuy_New(ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean) As DataTable
        Dim dem, ID_mon, idx, i As Integer
        Dim tong_diem_so_xet, tong_diem_chu_xet As Double
        Dim tong_hoc_trinh_xet, tong_hoc_trinh_ As Integer
        Dim TBCHT, TBCHT10 As Double
        Dim diem_chu_max, ghi_chu_max As String
        Dim diem_so_max, TBCMH As Double
        Call Doc_thamso_hethong()

        Dim tb As New DataTable
        tb = mdtDanhSachSinhVien.Copy
        tb.Columns.Add("TBCHT", GetType(String))
        tb.Columns.Add("TBCHT10", GetType(String))
        tb.Columns.Add("ID_xep_loai", GetType(Integer))
        tb.Columns.Add("Xep_loai", GetType(String))
        tb.Columns.Add("So_mon_no", GetType(Integer))
        tb.Columns.Add("So_hoc_trinh", GetType(Integer))
        tb.Columns.Add("Nam_thu", GetType(Integer))
        ' For Each is safe here because this method deletes no rows.
        For Each dr As DataRow In tb.Rows
            If dr.Item("ID_sv") = 157719 Then
                dr.Item("ID_sv") = 157719
            End If
            dem = 0
            tong_diem_so_xet = 0 : tong_diem_chu_xet = 0
            tong_hoc_trinh_xet = 0
            tong_hoc_trinh_ = 0
            For i = 0 To dsMonHoc.Count - 1
                ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                idx = Tim_idx(dr.Item("ID_sv"), ID_mon)
                If idx >= 0 Then
                    Dim Diem As TELVILIODiem
                    Diem = arrDiem(idx)
                    diem_so_max = Math.Round(Diem.dsDiemThi.Diem_so_max(0, "") + 0.00001, Lam_tron_TBCMH)
                    diem_chu_max = Diem.dsDiemThi.Diem_chu_max(0, "")
                    TBCMH = Math.Round(Diem.dsDiemThi.TBCMH_max(0, "") + 0.00001, Lam_tron_TBCMH)
                    ghi_chu_max = Diem.dsDiemThi.Ghi_chu_lan(1, Diem.Hoc_ky, Diem.Nam_hoc, False)
                    ' Failed subjects add neither points nor credits, so TBCHT here equals the
                    ' passing-only average rather than the all-subjects TBCHT of the method above.
                    If diem_so_max >= 1 Then
                        If Not dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT Then
                            tong_diem_so_xet += diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            tong_diem_chu_xet += TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            tong_hoc_trinh_xet += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            tong_hoc_trinh_ += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                    End If
                    ' Unlike the method above, the debt count here also counts subjects flagged
                    ' Khong_tinh_TBCHT.
                    If diem_so_max < 1 Then
                        dem += 1
                    End If
                End If
            Next
            If tong_hoc_trinh_xet > 0 Then
                TBCHT = Math.Round(tong_diem_so_xet / tong_hoc_trinh_xet + 0.000001, LamTron_Diem_TongHop)
                TBCHT10 = Math.Round(tong_diem_chu_xet / tong_hoc_trinh_xet + 0.000001, LamTron_Diem_TongHop)
                ' The "##.00" format drops a zero integer part, so 0.5 is shown as ".50". Values
                ' of 1 and above show normally, for example 2.5 as "2.50".
                dr.Item("TBCHT") = Format(TBCHT, "##.00")
                dr.Item("TBCHT10") = Format(TBCHT10, "##.00")
                dr.Item("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT)
                dr.Item("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT)
                ' Year of study comes from the same passing credits that form the averages.
                dr.Item("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(tong_hoc_trinh_)
                If dem > 0 Then
                    dr.Item("So_mon_no") = dem
                End If
                dr.Item("So_hoc_trinh") = tong_hoc_trinh_
            End If
        Next
        Return tb
    End Function

    ''' <summary>
    ''' Summarises certificate subjects. Only subjects that Tim_idx_MonChungChi finds for the given
    ''' ID_dt and ID_chung_chi count. Each student gets a credit-weighted TBCMH average with a
    ''' certificate classification, plus a Ly_do list of subjects with TBCMH under 5. The columns
    ''' TBCHT, ID_xep_loai, Xep_hang, Chon and ID_chung_chi are not added here, so the copied
    ''' student list must already have them.
    ''' </summary>
    Public Function TongHopDiemMonChungChi(ByVal ID_dt As Integer, ByVal ID_chung_chi As Integer) As DataTable
        Dim ID_mon, idx, idx_diem, i As Integer
        Dim tong_diem_so_xet As Double
        Dim tong_hoc_trinh_xet As Integer
        Dim TBCMH As Double
        Dim tb As New DataTable
        Call Doc_thamso_hethong()

        tb = mdtDanhSachSinhVien.Copy
        tb.Columns.Add("Ly_do", GetType(String))
        ' Only the M columns are created, one per ID_mon. This method never fills them.
        For i = 0 To dsMonHoc.Count - 1
            If tb.Columns.IndexOf("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString) = -1 Then
                tb.Columns.Add("M" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon.ToString)
            End If
        Next
        Dim no_mon As String, TBCTL As Double

        For Each dr As DataRow In tb.Rows
            tong_diem_so_xet = 0 : tong_hoc_trinh_xet = 0 : no_mon = ""
            For i = 0 To dsMonHoc.Count - 1
                ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                idx = Tim_idx(dr.Item("ID_sv"), ID_mon)
                If dr.Item("ID_sv") = 17235 Then
                    dr.Item("ID_sv") = 17235
                End If

                If idx >= 0 Then
                    ' A student's subject counts only when the student has a score record for it
                    ' and the subject belongs to the requested program and certificate.
                    idx_diem = Tim_idx_MonChungChi(ID_mon, ID_dt, ID_chung_chi)
                    If idx_diem >= 0 Then
                        Dim Diem As TELVILIODiem
                        Diem = arrDiem(idx)
                        ' The same 0.00001 nudge before rounding keeps exact midpoints from
                        ' rounding down to even.
                        TBCMH = Math.Round(Diem.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH)
                        tong_diem_so_xet += TBCMH * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        tong_hoc_trinh_xet += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        ' Every certificate subject with TBCMH under 5 is listed by its Ky_hieu.
                        ' The first one starts the "Nợ môn:" prefix and later ones are joined with
                        ' ";", for example "Nợ môn:(A);(B)".
                        If TBCMH < 5 Then
                            If no_mon = "" Then
                                no_mon = "Nợ môn:" & "(" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & ")"
                            Else
                                no_mon += ";" & "(" & dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Ky_hieu & ")"
                            End If
                        End If
                    End If
                End If
            Next
            ' For example, 3 credits at 6 plus 2 credits at 4 give (18 + 8)/5 = 5.2. A student
            ' with no certificate subjects keeps their existing average and classification values.
            If tong_hoc_trinh_xet > 0 Then
                TBCTL = Math.Round(tong_diem_so_xet / tong_hoc_trinh_xet + 0.000001, LamTron_Diem_TongHop)
                dr.Item("TBCHT") = Format(TBCTL, "##.00")
                dr.Item("ID_xep_loai") = dsXepLoaiChungChi.IDXepLoaiChungChi(TBCTL)
                dr.Item("Xep_hang") = dsXepLoaiChungChi.TELVILIOXepLoaiChungChi(TBCTL)
            End If
            ' Chon, Ly_do and ID_chung_chi are written for every row, even one with no certificate
            ' subjects, where Ly_do ends up empty.
            dr.Item("Chon") = False
            dr.Item("Ly_do") = no_mon.Trim
            dr.Item("ID_chung_chi") = ID_chung_chi
        Next
        Return tb
    End Function

#End Region
#Region "Các hàm private"

    ''' <summary>
    ''' Loads each system parameter by key through ThamSoHeThong_Bussines into the class fields.
    ''' Paired keys also get an _Active flag read from the same key. Any failure is rethrown to the
    ''' caller.
    ''' </summary>
    Private Sub Doc_tham_so_he_thong()
        Try
            ' 1. Lấy các tham số cấu hình hiện tại
            Dim tsHT As New ThamSoHeThong_Bussines
            MucXuLy_KyLuat_HaLoaiTotNghiep = tsHT.Doc_tham_so("MucXuLy_KyLuat_HaLoaiTotNghiep")
            MucXuLy_KyLuat_HaLoaiTotNghiep_Active = tsHT.Doc_tham_so_Active("MucXuLy_KyLuat_HaLoaiTotNghiep")
            PtramTCithilai_hatotnghiep = tsHT.Doc_tham_so("PtramTCithilai_hatotnghiep")
            PtramTCithilai_hatotnghiep_Active = tsHT.Doc_tham_so_Active("PtramTCithilai_hatotnghiep")
            NamXet_TBCHT = tsHT.Doc_tham_so("NamXet_TBCHT")
            NamXet_TBCHT_Active = tsHT.Doc_tham_so_Active("NamXet_TBCHT")
            KyDau_TBCTL = tsHT.Doc_tham_so("KyDau_TBCTL")
            KyDau_TBCTL_Active = tsHT.Doc_tham_so_Active("KyDau_TBCTL")
            KyBatKy_TBCTL = tsHT.Doc_tham_so("KyBatKy_TBCTL")
            KyBatKy_TBCTL_Active = tsHT.Doc_tham_so_Active("KyBatKy_TBCTL")
            ' The field name HaiKyLienTiep_TBCTL differs from its stored key "2KyLienTiep_TBCTL",
            ' so the key string must stay as written.
            HaiKyLienTiep_TBCTL = tsHT.Doc_tham_so("2KyLienTiep_TBCTL")
            HaiKyLienTiep_TBCTL_Active = tsHT.Doc_tham_so_Active("2KyLienTiep_TBCTL")
            NamDau_TBCTL = tsHT.Doc_tham_so("NamDau_TBCTL")
            NamDau_TBCTL_Active = tsHT.Doc_tham_so_Active("NamDau_TBCTL")
            NamThu2_TBCTL = tsHT.Doc_tham_so("NamThu2_TBCTL")
            NamThu2_TBCTL_Active = tsHT.Doc_tham_so_Active("NamThu2_TBCTL")
            NamThu3_TBCTL = tsHT.Doc_tham_so("NamThu3_TBCTL")
            NamThu3_TBCTL_Active = tsHT.Doc_tham_so_Active("NamThu3_TBCTL")
            TuNamThu4_TBCTL = tsHT.Doc_tham_so("TuNamThu4_TBCTL")
            TuNamThu4_TBCTL_Active = tsHT.Doc_tham_so_Active("TuNamThu4_TBCTL")
            Diem_chuyen_can_dat = tsHT.Doc_tham_so("Diem_chuyen_can_dat")
            Diem_chuyen_can_dat_Active = tsHT.Doc_tham_so_Active("Diem_chuyen_can_dat")
            Diem_kiem_tra_bo_phan_dat = tsHT.Doc_tham_so("Diem_kiem_tra_bo_phan_dat")
            Diem_kiem_tra_bo_phan_dat_Active = tsHT.Doc_tham_so_Active("Diem_kiem_tra_bo_phan_dat")
            ' Lam_tron_TBCMH and LamTron_Diem_TongHop are the decimal-place counts passed to
            ' Math.Round in the summaries above. These two and So_tin_chi_DiemF come without a
            ' value-only Active read of their own, apart from the So_tin_chi_DiemF flag.
            Lam_tron_TBCMH = tsHT.Doc_tham_so("Lam_tron_TBCMH")
            LamTron_Diem_TongHop = tsHT.Doc_tham_so("LamTron_Diem_TongHop")
            So_tin_chi_DiemF = tsHT.Doc_tham_so("So_tin_chi_DiemF")
            So_tin_chi_DiemF_Active = tsHT.Doc_tham_so_Active("So_tin_chi_DiemF")
        Catch ex As Exception
            Throw (ex)
        End Try

    End Sub
#End Region
End Class
End Namespace
