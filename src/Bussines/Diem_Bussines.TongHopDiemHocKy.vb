' Builds per-student semester grade summaries and a per-subject grade-category breakdown from
' shared class state: the student list mdtDanhSachSinhVien, the subject list dsMonHoc, and marks
' in arrDiem located through Tim_idx. TongHopDiemHocKy_NEW11 copies the student list and adds
' credit-weighted averages, counters and one set of M/MI/MC/MS columns per subject. It saves each
' student's result through CheckExist_Mark_DiemKy, ThemMoi_TongHopDiemKy or CapNhat_TongHopDiemKy,
' then filters rows by a score range. PhanLoaiHocTap_Mon reads the M<ID_mon> columns of such a
' table. TongHopDiemHocKy_New computes a lighter summary without saving anything.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Namespace Bussines
Partial Public Class Diem_Bussines


    ''' <summary>
    ''' Builds one row per subject counted in the average, with a count (SL) and a percentage (PT)
    ''' per rated grade category, read from the "M" + ID_mon columns of dt_kqht, as produced by the
    ''' summary methods (a subject without one has no results). dsMonHoc and dsDiemQuyDoi must be
    ''' set before the call.
    ''' </summary>
    Public Function PhanLoaiHocTap_Mon(ByVal dt_kqht As DataTable) As DataTable
        Dim objDiem_DataAccess = New Diem_DataAccess
        Dim dt As New DataTable
        dt.Columns.Add("ID_mon", GetType(String))
        dt.Columns.Add("Ten_mon", GetType(String))
        dt.Columns.Add("Tong_so", GetType(String))
        ' Only categories with a nonblank Xep_loai get SL/PT columns, and the counting loop below
        ' applies the same test, so the two loops must keep the same filter or a write would
        ' target a missing column.
        Dim dt_diem As DataTable = objDiem_DataAccess.HienThi_TELVILIODiemQuyDoi()
        Dim dr_item As DataRow
        For i = 0 To dt_diem.Rows.Count - 1
            If dt_diem.Rows(i).Item("Xep_loai").ToString <> "" Then
                dt.Columns.Add("SL" & dt_diem.Rows(i).Item("ID_xep_loai").ToString, GetType(String))
                dt.Columns.Add("PT" & dt_diem.Rows(i).Item("ID_xep_loai").ToString, GetType(String))
            End If
        Next
        ' Rows follow dsMonHoc order. Subjects flagged Khong_tinh_TBCHT get no row and are never
        ' counted.
        For j = 0 To Me.dsMonHoc.Count - 1
            If Me.dsMonHoc(j).Khong_tinh_TBCHT = False Then
                dr_item = dt.NewRow()
                dr_item("ID_mon") = CType(Me.dsMonHoc(j), TELVILIOMonHoc).ID_mon.ToString()
                dr_item("Ten_mon") = CType(Me.dsMonHoc(j), TELVILIOMonHoc).Ten_mon.ToString()
                dt.Rows.Add(dr_item)
            End If
        Next
        Dim Tong_so As Integer
        Dim dem As Integer
        ' For each subject and rated category, Tong_so counts students with a nonblank result for
        ' that subject, and dem counts those whose converted category matches. For example, 28
        ' results of which 7 match gives SL 7 and PT 25.
        For k = 0 To dt.Rows.Count - 1
            For l = 0 To dt_diem.Rows.Count - 1
                If dt_diem.Rows(l).Item("Xep_loai").ToString <> "" Then
                    Tong_so = 0
                    dem = 0
                    For sv = 0 To dt_kqht.Rows.Count - 1
                        ' A subject with no M column in dt_kqht matches no student, so its counts
                        ' stay 0.
                        If dt_kqht.Columns.Contains("M" & dt.Rows(k).Item("ID_mon")) AndAlso dt_kqht.Rows(sv).Item("M" & dt.Rows(k).Item("ID_mon")).ToString <> "" Then
                            Tong_so = Tong_so + 1
                            If dsDiemQuyDoi.IDXepLoaiDiemQuyDoiDiemSo(dt_kqht.Rows(sv).Item("M" & dt.Rows(k).Item("ID_mon"))) = dt_diem.Rows(l).Item("ID_xep_loai") Then
                                dem = dem + 1
                            End If
                        End If
                    Next
                    ' Raising an empty total to 1 avoids dividing by zero. In that case dem is
                    ' also 0, so PT is blank anyway.
                    If Tong_so = 0 Then
                        Tong_so = 1
                    End If
                    ' Zero counts are written as blanks, not as 0.
                    dt.Rows(k)("SL" & dt_diem.Rows(l).Item("ID_xep_loai").ToString) = IIf(dem > 0, dem, "")
                    ' The "##0" format rounds the percentage to a whole number. For example, 1 of
                    ' 3 gives 33.33…, shown as "33".
                    dt.Rows(k)("PT" & dt_diem.Rows(l).Item("ID_xep_loai").ToString) = IIf(dem > 0, Format((dem * 100) / Tong_so, "##0"), "")
                End If
            Next
            ' Tong_so does not depend on the category, so the value left by the last rated
            ' category is the subject's total.
            dt.Rows(k)("Tong_so") = Tong_so
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Lan_thi = 1 reads the first attempt of the given term, including Ky_phu. Any other value
    ''' reads the best attempt. Hien_thi_diem picks what the M column shows. Tu_diem and Den_diem of
    ''' -1 mean no bound.
    ''' </summary>
    Public Function TongHopDiemHocKy_NEW11(ByVal Ky_phu As Boolean, ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, _
                                      ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, _
                                      Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "") As DataTable
        ' This runs before any setting such as Lam_tron_TBCMH, LamTron_Diem_TongHop or
        ' So_lan_thi_lai is read below.
        Doc_thamso_hethong()
        Dim dt As New DataTable
        ' The result is a copy, so the columns and deletions below leave mdtDanhSachSinhVien
        ' unchanged.
        dt = mdtDanhSachSinhVien.Copy
        dt.Columns.Add("TBCTL", GetType(Double))
        dt.Columns.Add("TBCHT", GetType(Double))
        dt.Columns.Add("TBCHT10", GetType(Double))
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        dt.Columns.Add("Xep_loai", GetType(String))
        dt.Columns.Add("So_mon_no", GetType(Integer))
        dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))

        dt.Columns.Add("Xep_loai_rl", GetType(String))


        dt.Columns.Add("So_tin_chi_dang_ky_ky", GetType(Double))
        dt.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
        dt.Columns.Add("So_hoc_trinh", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tl", GetType(Double))

        Dim GC_So As String
        Dim GC_Chu As String
        Dim idx, ID_mon As Integer
        Dim TBCTL, So_hoc_trinh, tong_diem_ht, tong_diem_tl, So_hoc_trinh_diem, TBCHT, TBCHT10 As Double
        Dim so_mon_no, so_mon_thi_lai, so_mon_hoc_lai, So_mon_dat_diem_D As Integer
        Dim So_hoc_trinh_TL As Double
        Dim TELVILIODiem_dsDiem As New TELVILIO.DataAccess.Diem_DataAccess
        ' Rows are walked from last to first because a row may be deleted at the end of its pass.
        ' Delete removes an Added row at once, and iterating backwards keeps the remaining lower
        ' indices valid.
        For i = dt.Rows.Count - 1 To 0 Step -1
            so_mon_no = 0
            tong_diem_ht = 0
            So_hoc_trinh = 0
            So_hoc_trinh_diem = 0
            so_mon_hoc_lai = 0
            so_mon_thi_lai = 0
            So_mon_dat_diem_D = 0
            GC_So = ""
            TBCTL = 0
            tong_diem_tl = 0
            So_hoc_trinh_TL = 0

            For j = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(j), TELVILIOMonHoc).ID_mon

                ' A negative index means the student has no mark for this subject. That subject
                ' then adds nothing and creates no columns for this student.
                idx = Tim_idx(dt.Rows(i)("ID_sv"), ID_mon)
                If idx >= 0 Then
                    Dim obj_diem As TELVILIODiem = arrDiem(idx)
                    ' Marks not counted toward accumulation in elective groups above 100 are
                    ' skipped before any counter or column is touched.
                    If obj_diem.Tinh_tich_luy = False And dsMonHoc(j).Nhom_tu_chon > 100 Then
                        Continue For
                    End If
                    If obj_diem.Hoc_lai(So_lan_thi_lai) Then
                        so_mon_hoc_lai = so_mon_hoc_lai + 1
                    End If
                    ' The certificate-subject retake test applies only to subjects excluded from
                    ' the average. Either condition counts the subject once.
                    If obj_diem.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu) Or (dsMonHoc(j).Khong_tinh_TBCHT AndAlso obj_diem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)) Then
                        so_mon_thi_lai = so_mon_thi_lai + 1
                    End If
                    If Lan_thi = 1 Then
                        ' The small nudge before Math.Round, whose default rounds midpoints to
                        ' even, makes halves round up. For example, 2.25 becomes 2.25001 and
                        ' rounds to 2.3 at one decimal instead of 2.2.
                        TBCTL = Math.Round(obj_diem.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                        GC_Chu = obj_diem.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                        TBCHT = Math.Round(obj_diem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_phu) + 0.00001, Lam_tron_TBCMH)
                        GC_So = obj_diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                    Else
                        ' Other Lan_thi values take each subject's best attempt. The note is still
                        ' taken from the first attempt of the regular term.
                        TBCTL = Math.Round(obj_diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                        GC_Chu = obj_diem.dsDiemThi.Diem_chu_max_TongHop(Hoc_ky, Nam_hoc, 0)
                        TBCHT = Math.Round(obj_diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                        GC_So = obj_diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, False)
                    End If
                    ' A negative score is treated as absent and left out of the sums. Display
                    ' columns are still created and filled below.
                    If TBCTL >= 0 Then
                        If dsMonHoc(j).Khong_tinh_TBCHT = False Then
                            ' TBCTL values weighted by credits feed the row's TBCHT, and TBCHT
                            ' values weighted by credits are summed into So_hoc_trinh, which feeds
                            ' TBCHT10. Both averages divide by the same credit total,
                            ' So_hoc_trinh_diem.
                            tong_diem_ht = tong_diem_ht + TBCTL * dsMonHoc(j).So_hoc_trinh
                            So_hoc_trinh_diem += dsMonHoc(j).So_hoc_trinh
                            So_hoc_trinh = So_hoc_trinh + TBCHT * dsMonHoc(j).So_hoc_trinh
                            ' Scores of 1 or more count toward the accumulated average and
                            ' credits. Scores below 1 count as owed subjects instead.
                            If TBCTL >= 1 Then
                                tong_diem_tl = tong_diem_tl + TBCTL * dsMonHoc(j).So_hoc_trinh
                                So_hoc_trinh_TL = So_hoc_trinh_TL + dsMonHoc(j).So_hoc_trinh
                            End If
                            If TBCTL < 1 Then
                                so_mon_no = so_mon_no + 1
                            End If
                            ' Counts subjects scoring below the given letter's threshold. For
                            ' example, "C+" counts scores under 2.5, so 2.3, 3.0 and 0.5 give 2,
                            ' while "A+" also counts a score of exactly 4.
                            If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then
                                Select Case Diem_chu_tu
                                    Case "D"
                                        If TBCTL < 1 Then
                                            So_mon_dat_diem_D = So_mon_dat_diem_D + 1
                                        End If
                                    Case "D+"
                                        If TBCTL < 1.5 Then
                                            So_mon_dat_diem_D = So_mon_dat_diem_D + 1
                                        End If
                                    Case "C"
                                        If TBCTL < 2 Then
                                            So_mon_dat_diem_D = So_mon_dat_diem_D + 1
                                        End If
                                    Case "C+"
                                        If TBCTL < 2.5 Then
                                            So_mon_dat_diem_D = So_mon_dat_diem_D + 1
                                        End If
                                    Case "B"
                                        If TBCTL < 3 Then
                                            So_mon_dat_diem_D = So_mon_dat_diem_D + 1
                                        End If
                                    Case "B+"
                                        If TBCTL < 3.5 Then
                                            So_mon_dat_diem_D = So_mon_dat_diem_D + 1
                                        End If
                                    Case "A"
                                        If TBCTL < 4 Then
                                            So_mon_dat_diem_D = So_mon_dat_diem_D + 1
                                        End If
                                    Case "A+"
                                        If TBCTL <= 4 Then
                                            So_mon_dat_diem_D = So_mon_dat_diem_D + 1
                                        End If
                                End Select
                            Else
                                ' An empty or unlisted letter leaves the count at 0.
                                So_mon_dat_diem_D = 0
                            End If
                        End If
                    End If
                    ' Component columns T<ID_mon><ID_thanh_phan> and T<ID_mon>Thi are added when
                    ' the first student needs them. Rows handled earlier in this loop, which have
                    ' higher indices, keep blanks in those columns.
                    If Hien_thi_diem_TP = True Then
                        Dim mCol As DataColumn = New System.Data.DataColumn()
                        For k = 0 To obj_diem.dsDiemThanhPhan.Count - 1
                            mCol = New System.Data.DataColumn("T" & ID_mon.ToString() & obj_diem.dsDiemThanhPhan(k).ID_thanh_phan.ToString)
                            If Not dt.Columns.Contains(mCol.ColumnName) Then
                                dt.Columns.Add(mCol)
                            End If
                            If obj_diem.dsDiemThanhPhan(k).Diem.ToString() <> "" Then
                                dt.Rows(i)("T" & ID_mon.ToString() & obj_diem.dsDiemThanhPhan(k).ID_thanh_phan.ToString) = Math.Round(obj_diem.dsDiemThanhPhan(k).Diem, Lam_tron_TBCMH)
                            End If
                        Next
                        mCol = New System.Data.DataColumn("T" & ID_mon.ToString() & "Thi")
                        If Not dt.Columns.Contains(mCol.ColumnName) Then
                            dt.Columns.Add(mCol)
                        End If
                        If Lan_thi = 1 Then
                            If obj_diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, False).ToString() <> "" Then
                                dt.Rows(i)("T" & ID_mon.ToString() & "Thi") = Math.Round(obj_diem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, False) + 0.00001, Lam_tron_TBCMH)
                            End If
                        Else
                            If obj_diem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc).ToString() <> "" Then
                                dt.Rows(i)("T" & ID_mon.ToString() & "Thi") = Math.Round(obj_diem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                            End If
                        End If

                    End If
                    ' Each subject's columns are added once across all students. Students without
                    ' a mark in the subject stay blank there.
                    If dt.Columns.IndexOf("M" & ID_mon.ToString()) = -1 Then
                        dt.Columns.Add("M" & ID_mon.ToString())
                    End If
                    If dt.Columns.IndexOf("MI" & ID_mon.ToString()) = -1 Then
                        dt.Columns.Add("MI" & ID_mon.ToString())
                    End If
                    If dt.Columns.IndexOf("MI" & ID_mon.ToString()) = -1 Then
                        dt.Columns.Add("MI" & ID_mon.ToString())
                    End If
                    If dt.Columns.IndexOf("MC" & ID_mon.ToString()) = -1 Then
                        dt.Columns.Add("MC" & ID_mon.ToString())
                    End If

                    If dt.Columns.IndexOf("MS" & ID_mon.ToString()) = -1 Then
                        dt.Columns.Add("MS" & ID_mon.ToString())
                    End If

                    ' 0 shows the letter grade, 1 shows TBCTL and any other value shows TBCHT. A
                    ' negative number leaves the cell blank.
                    If Hien_thi_diem = 0 Then
                        dt.Rows(i)("M" & ID_mon.ToString()) = GC_Chu
                    ElseIf Hien_thi_diem = 1 Then
                        If TBCTL >= 0 Then
                            dt.Rows(i)("M" & ID_mon.ToString()) = TBCTL
                        End If
                    Else
                        If TBCHT >= 0 Then
                            dt.Rows(i)("M" & ID_mon.ToString()) = TBCHT
                        End If
                    End If


                    If TBCHT >= 0 Then


                        dt.Rows(i)("MI" & ID_mon.ToString()) = TBCHT
                    End If

                    dt.Rows(i)("MC" & ID_mon.ToString()) = GC_Chu
                    If TBCTL >= 0 Then

                        dt.Rows(i)("MS" & ID_mon.ToString()) = TBCTL
                    End If

                    ' A note on a blank cell stands alone. A note on a filled cell is wrapped in
                    ' parentheses, so "3.5" with note "V" becomes "3.5(V)".
                    If Hien_thi_ghi_chu = True Then
                        If dt.Rows(i)("M" & ID_mon.ToString()).ToString = "" Then
                            If GC_So.Trim <> "" Then
                                dt.Rows(i)("M" & ID_mon.ToString()) += GC_So
                            End If
                        Else
                            If GC_So.Trim <> "" Then
                                dt.Rows(i)("M" & ID_mon.ToString()) += "(" & GC_So & ")"
                            End If
                        End If

                    End If
                End If
            Next
            ' With no counted credits, all three averages become -1. Classification then runs
            ' on -1, the averages stay blank and nothing is saved.
            If So_hoc_trinh_diem > 0 Then
                ' Same half-up nudge for the semester averages. With no accumulated credits (every
                ' counted subject below 1) TBCTL is 0.
                TBCTL = IIf(So_hoc_trinh_TL > 0, Math.Round(tong_diem_tl / So_hoc_trinh_TL + 0.000001, Me.LamTron_Diem_TongHop), 0)
                TBCHT = Math.Round(tong_diem_ht / So_hoc_trinh_diem + 0.000001, Me.LamTron_Diem_TongHop)
                TBCHT10 = Math.Round(So_hoc_trinh / So_hoc_trinh_diem + 0.000001, Me.LamTron_Diem_TongHop)

                ' Credits are also written below, whichever branch runs, so a student without
                ' counted credits shows 0.
                dt.Rows(i)("So_hoc_trinh_tl") = So_hoc_trinh_TL
                dt.Rows(i)("So_hoc_trinh") = So_hoc_trinh_diem
                dt.Rows(i)("So_tin_chi_dang_ky_ky") = So_hoc_trinh_diem
            Else
                TBCHT = -1
                TBCHT10 = -1
                TBCTL = -1
            End If

            ' The category comes from the row's TBCHT, which is the credit-weighted TBCTL average.
            dt.Rows(i)("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT)
            dt.Rows(i)("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT)


            ' Saving happens only for students with counted credits. It runs before the range
            ' filter, so a row dropped from the result is still saved.
            If TBCTL >= 0 Then
                dt.Rows(i)("TBCTL") = TBCTL
                dt.Rows(i)("TBCHT") = TBCHT
                dt.Rows(i)("TBCHT10") = TBCHT10

                ' A result of 0 means no saved summary exists for this student and term, so a new
                ' one is inserted. Otherwise the existing one is updated.
                If CheckExist_Mark_DiemKy(Ky_phu, dt.Rows(i)("ID_sv"), Hoc_ky, Nam_hoc) = 0 Then 'chua tong hop
                    If Lan_thi = 1 Then
                        ' For Lan_thi other than 1, the first of the two score arguments is 0, and
                        ' the same rule applies in the update call.
                        ThemMoi_TongHopDiemKy(Ky_phu, dt.Rows(i)("ID_sv"), Hoc_ky, Nam_hoc, dt.Rows(i)("ID_xep_loai"), TBCHT, TBCHT)
                    Else
                        ThemMoi_TongHopDiemKy(Ky_phu, dt.Rows(i)("ID_sv"), Hoc_ky, Nam_hoc, dt.Rows(i)("ID_xep_loai"), 0, TBCHT)
                    End If
                Else
                    CapNhat_TongHopDiemKy(Ky_phu, dt.Rows(i)("ID_sv"), Hoc_ky, Nam_hoc, dt.Rows(i)("ID_xep_loai"), IIf(Lan_thi = 1, TBCHT, 0), TBCHT)
                End If
            End If

            dt.Rows(i)("So_hoc_trinh") = So_hoc_trinh_diem
            dt.Rows(i)("So_hoc_trinh_tl") = So_hoc_trinh_TL
            ' Zero counts are left blank.
            If so_mon_no > 0 Then
                dt.Rows(i)("So_mon_no") = so_mon_no
            End If
            If so_mon_thi_lai > 0 Then
                dt.Rows(i)("So_mon_thi_lai") = so_mon_thi_lai
            End If
            If so_mon_hoc_lai > 0 Then
                dt.Rows(i)("So_mon_hoc_lai") = so_mon_hoc_lai
            End If
            ' The count is never negative, so it is always written, 0 included.
            If So_mon_dat_diem_D >= 0 Then
                dt.Rows(i)("So_mon_dat_diem_D_xuong") = So_mon_dat_diem_D
            End If

            ' The filter uses TBCHT10 on the 10-point scale when isThangDiem10 is set, and TBCHT
            ' otherwise. The kept range includes Tu_diem and excludes Den_diem.
            If isThangDiem10 Then
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    ' For example, with Tu_diem 2.0 and Den_diem 2.5, a student at 2.0 is kept and
                    ' one at 2.5 is removed. A student without credits has -1 and is removed
                    ' whenever a lower bound is set.
                    If TBCHT10 < Tu_diem Or TBCHT10 >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT10 < Tu_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT10 >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                End If
            Else
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT < Tu_diem Or TBCHT >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT < Tu_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                End If
            End If

        Next
        ' Finalizes the deletions, so the returned table holds only kept rows.
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>
    ''' Reads the regular term only (Ky_phu is always False) and saves nothing. TBCHT comes from
    ''' TBCTL-style scores and TBCHT10 from TBCMH values, both weighted by credits.
    ''' </summary>
    Public Function TongHopDiemHocKy_New(ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, _
                                      ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, _
                                      Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1) As DataTable

        Doc_thamso_hethong()
        Dim dt As New DataTable
        dt = mdtDanhSachSinhVien.Copy
        dt.Columns.Add("TBCHT", GetType(String))
        dt.Columns.Add("TBCHT10", GetType(String))
        dt.Columns.Add("ID_xep_loai", GetType(Integer))
        dt.Columns.Add("Xep_loai", GetType(String))
        dt.Columns.Add("So_mon_no", GetType(Integer))
        dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))

        Dim GC_So As String
        Dim GC_Chu As String
        Dim idx, ID_mon As Integer
        Dim TBCHT, tong_diem_ht, tong_diem_ht10, TBCHT10 As Double
        Dim So_hoc_trinh As Integer
        Dim so_mon_no, so_mon_thi_lai, so_mon_hoc_lai As Integer

        ' Backwards for the same reason as above: a row may be deleted at the end of its pass.
        For i = dt.Rows.Count - 1 To 0 Step -1
            With dt.Rows(i)
                so_mon_no = 0
                So_hoc_trinh = 0
                tong_diem_ht = 0
                tong_diem_ht10 = 0
                so_mon_thi_lai = 0
                so_mon_hoc_lai = 0
                GC_So = ""
                For j = 0 To dsMonHoc.Count - 1
                    ID_mon = CType(dsMonHoc(j), TELVILIOMonHoc).ID_mon
                    idx = Tim_idx(.Item("ID_sv"), ID_mon)
                    If idx >= 0 Then
                        Dim obj_diem As TELVILIODiem = arrDiem(idx)
                        If obj_diem.Hoc_lai(So_lan_thi_lai) Then
                            so_mon_hoc_lai = so_mon_hoc_lai + 1
                        End If
                        If obj_diem.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, False) Or (dsMonHoc(j).Khong_tinh_TBCHT AndAlso obj_diem.Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, False)) Then
                            so_mon_thi_lai = so_mon_thi_lai + 1
                        End If
                        ' Lan_thi = 1 reads the first attempt; any other value reads the best
                        ' attempt.
                        If Lan_thi = 1 Then
                            TBCHT = Math.Round(obj_diem.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                            GC_Chu = obj_diem.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, False)
                            TBCHT10 = Math.Round(obj_diem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                            GC_So = obj_diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, False)
                        Else
                            TBCHT = Math.Round(obj_diem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                            GC_Chu = obj_diem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                            TBCHT10 = Math.Round(obj_diem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                            GC_So = obj_diem.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, False)
                        End If

                        ' Only subjects counted in the average add to the sums, but the
                        ' owed-subject count includes every subject with a score below 1, excluded
                        ' ones as well.
                        If TBCHT >= 0 Then
                            If dsMonHoc(j).Khong_tinh_TBCHT = False Then
                                tong_diem_ht = tong_diem_ht + TBCHT * dsMonHoc(j).So_hoc_trinh
                                So_hoc_trinh = So_hoc_trinh + dsMonHoc(j).So_hoc_trinh
                                tong_diem_ht10 = tong_diem_ht10 + TBCHT10 * dsMonHoc(j).So_hoc_trinh
                            End If
                            If TBCHT < 1 Then
                                so_mon_no = so_mon_no + 1
                            End If
                        End If
                    End If
                Next
                ' With no counted credits, both averages become -1, the cells stay blank and
                ' classification runs on -1.
                If So_hoc_trinh > 0 Then
                    TBCHT = Math.Round(tong_diem_ht / So_hoc_trinh + 0.000001, Me.LamTron_Diem_TongHop)
                    TBCHT10 = Math.Round(tong_diem_ht10 / So_hoc_trinh + 0.000001, Me.LamTron_Diem_TongHop)
                Else
                    TBCHT = -1
                    TBCHT10 = -1
                End If
                If TBCHT >= 0 Then
                    .Item("TBCHT") = TBCHT
                End If
                If TBCHT >= 0 Then
                    .Item("TBCHT10") = TBCHT10
                End If


                ' The category comes from TBCHT, not from the 10-point average.
                .Item("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(TBCHT)
                .Item("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCHT)

                If so_mon_no > 0 Then
                    .Item("So_mon_no") = so_mon_no
                End If
                If so_mon_thi_lai > 0 Then
                    .Item("So_mon_thi_lai") = so_mon_thi_lai
                End If
                If so_mon_hoc_lai > 0 Then
                    .Item("So_mon_hoc_lai") = so_mon_hoc_lai
                End If

                ' This filter always uses TBCHT10, with the same half-open range and -1 meaning no
                ' bound.
                If Tu_diem >= 0 And Den_diem >= 0 Then
                    If TBCHT10 < Tu_diem Or TBCHT10 >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                    If TBCHT10 < Tu_diem Then
                        dt.Rows(i).Delete()
                    End If
                ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                    If TBCHT10 >= Den_diem Then
                        dt.Rows(i).Delete()
                    End If
                End If


            End With
        Next
        ' Finalizes the deletions before returning.
        dt.AcceptChanges()
        Return dt
    End Function

End Class
End Namespace
