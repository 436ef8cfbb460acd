' Builds a per-student report of one school year's grades and saves each student's year averages.
' TongHopDiemNamHoc_NEW copies the student list, then for each student walks the course list
' dsMonHoc. For each course it finds the student's grade record in arrDiem through Tim_idx and
' fills per-course columns, created on first use, plus credit-weighted averages, counts and a
' ranking. Students with counted credits are inserted or updated in the year summary before the
' optional score-range filter removes rows, so students who are filtered out are still saved.
' dsMonHoc, arrDiem, mdtDanhSachSinhVien and dsXepLoaiHocTap are read here, not set.
Imports TELVILIO.DBManager
Imports TELVILIO.Objects

Namespace Bussines
    Partial Public Class Diem_Bussines

#Region "Báo cáo"
        Public Function TongHopDiemNamHoc_NEW(ByVal Ky_phu As Byte, ByVal Nam_hoc As String, _
            ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, _
            ByVal Hien_thi_diem_TP As Boolean, Optional ByVal Tu_diem As Double = -1, Optional ByVal Den_diem As Double = -1, _
            Optional ByVal isThangDiem10 As Boolean = False, Optional ByVal Diem_chu_tu As String = "") As DataTable
            ' Runs before the loop, which reads Lam_tron_TBCMH, LamTron_Diem_TongHop and
            ' So_lan_thi_lai from class state.
            Doc_thamso_hethong()
            Dim mdt As New DataTable
            ' Working on a copy means the added columns and deleted rows never reach
            ' mdtDanhSachSinhVien, so the next call starts from the same list.
            mdt = mdtDanhSachSinhVien.Copy
            ' TBCTL is the average over courses scored at least 1, and TBCHT is the average over
            ' all counted courses. TBCHT10 averages the dtb_4 values. The count columns, except
            ' So_mon_dat_diem_D_xuong, stay DBNull when their count is zero.
            mdt.Columns.Add("TBCTL", GetType(Double))
            mdt.Columns.Add("TBCHT", GetType(Double))
            mdt.Columns.Add("TBCHT10", GetType(Double))
            mdt.Columns.Add("ID_xep_loai", GetType(Integer))
            mdt.Columns.Add("Xep_loai", GetType(String))
            mdt.Columns.Add("So_mon_no", GetType(Integer))
            mdt.Columns.Add("So_mon_thi_lai", GetType(Integer))
            mdt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
            mdt.Columns.Add("So_mon_dat_diem_D_xuong", GetType(Integer))
            mdt.Columns.Add("So_hoc_trinh", GetType(Double))
            mdt.Columns.Add("So_hoc_trinh_tl", GetType(Double))

            Dim diem_chu As String, ghi_chu As String, idx_sv As Integer, ID_mon As Integer, _
                dtb_1 As Double, dtb_2 As Double, sum_1 As Double, sum_2 As Double, dtb_4 As Double, _
                dtb_10 As Double, tichluy As Double, So_mon_no As Integer
            Dim num As Integer, num_1 As Integer, num_2 As Integer, so_mon_thi_lai As Integer, so_mon_hoc_lai As Integer

            ' Rows may be deleted inside the loop, so it runs backwards; the rows still to visit
            ' keep their indices whether a delete removes the row or only marks it.
            For i As Integer = mdt.Rows.Count - 1 To 0 Step -1
                ' Every total is per student, so all of them are reset before each student's
                ' course loop.
                So_mon_no = 0 : dtb_1 = 0 : dtb_2 = 0 : sum_1 = 0 : sum_2 = 0 : tichluy = 0 : num = 0 : num_1 = 0
                num_2 = 0
                so_mon_hoc_lai = 0 : so_mon_thi_lai = 0 : ghi_chu = "" : dtb_4 = 0 : dtb_10 = 0
                For j As Integer = 0 To dsMonHoc.Count - 1
                    ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon
                    ' Tim_idx gives an index into arrDiem for this student and course. A negative
                    ' result means there is no grade record, and the course then adds no columns,
                    ' counts or credits for this student.
                    idx_sv = Tim_idx(mdt.Rows(i)("ID_sv"), ID_mon)
                    If idx_sv >= 0 Then
                        Dim objDiem As TELVILIODiem = arrDiem(idx_sv)

                        ' A record not marked Tinh_tich_luy on a course whose Nhom_tu_chon is
                        ' above 100 is skipped completely, so it does not count as a retake and is
                        ' not averaged.
                        If objDiem.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Nhom_tu_chon > 100 Then

                        Else

                            If objDiem.Hoc_lai(So_lan_thi_lai) Then
                                so_mon_hoc_lai += 1
                            End If

                            ' The retake count rises if the record needs another exam after the
                            ' first attempt. For a course excluded from TBCHT, the
                            ' certificate-course check can also raise it. Ky_phu <> 0 is passed as
                            ' a flag to both checks.
                            If objDiem.Thi_lai_SauLan1(objDiem.Hoc_ky, _
                                objDiem.Nam_hoc, Lan_thi, Ky_phu <> 0) Or _
                                (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT _
                                AndAlso objDiem.Thi_lai_monchungchi_SauLan1(objDiem.Hoc_ky, _
                                    objDiem.Nam_hoc, Lan_thi, Ky_phu <> 0) = True) Then
                                so_mon_thi_lai += 1
                            End If

                            ' When Lan_thi is 1, the first-attempt values are used; otherwise the
                            ' best values within Nam_hoc are used. The +0.00001 nudge matters
                            ' because Math.Round rounds halves to even by default. With one
                            ' decimal place, 6.25 becomes 6.2, but 6.25001 becomes 6.3.
                            If Lan_thi = 1 Then
                                dtb_1 = Math.Round(objDiem.dsDiemThi.Diem_so_lan(1, 0, Nam_hoc, Ky_phu <> 0) + 0.00001, Lam_tron_TBCMH)
                                diem_chu = objDiem.dsDiemThi.Diem_chu_lan(1, 0, Nam_hoc, Ky_phu <> 0)
                                dtb_4 = Math.Round(objDiem.dsDiemThi.TBCMH_lan(1, 0, Nam_hoc, Ky_phu <> 0) + 0.00001, Lam_tron_TBCMH)
                                ghi_chu = objDiem.dsDiemThi.Ghi_chu_lan(1, 0, Nam_hoc, Ky_phu <> 0)
                            Else
                                dtb_1 = Math.Round(objDiem.dsDiemThi.Diem_so_max(0, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                diem_chu = objDiem.dsDiemThi.Diem_chu_max_TongHop(0, Nam_hoc, 0)
                                dtb_4 = Math.Round(objDiem.dsDiemThi.TBCMH_max(0, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                ghi_chu = objDiem.dsDiemThi.Ghi_chu_lan(1, 0, Nam_hoc)
                            End If
                            ' A negative dtb_1 means the record has no usable score. Such a course
                            ' still gets its display columns below but adds nothing to the
                            ' averages or counts.
                            If dtb_1 >= 0 Then
                                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).Khong_tinh_TBCHT = False Then
                                    ' Only courses scored at least 1 count toward TBCTL and
                                    ' accumulated credits, while every counted course enters
                                    ' TBCHT. Example: a 3-credit course at 3.0 and a 2-credit
                                    ' course at 0.5 give sum_2 = 10 and num = 5, so TBCHT = 2.0.
                                    ' They give sum_1 = 9 and tichluy = 3, so TBCTL = 3.0, and
                                    ' So_mon_no = 1.
                                    If dtb_1 >= 1 Then
                                        sum_1 += dtb_1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                        tichluy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    End If
                                    num += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    sum_2 += dtb_1 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    dtb_10 += dtb_4 * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                    'xu ly cong hoc phan no
                                    If dtb_1 < 1 Then
                                        So_mon_no += 1
                                    End If
                                    ' Diem_chu_tu sets a cutoff, and num_1 counts the counted
                                    ' courses scoring below it: D is below 1, D+ below 1.5, C
                                    ' below 2, C+ below 2.5, B below 3, B+ below 3.5 and A below
                                    ' 4. A+ is inclusive at 4. Any other value, including an empty
                                    ' string, leaves num_1 at 0.
                                    If Diem_chu_tu <> "" And (Diem_chu_tu = "D" Or Diem_chu_tu = "D+" Or Diem_chu_tu = "C" Or Diem_chu_tu = "C+" Or Diem_chu_tu = "B" Or Diem_chu_tu = "B+" Or Diem_chu_tu = "A" Or Diem_chu_tu = "A+") Then

                                        Select Case Diem_chu_tu
                                            Case "D"
                                                If dtb_1 < 1 Then
                                                    num_1 += 1
                                                End If
                                            Case "D+"
                                                If dtb_1 < 1.5 Then
                                                    num_1 += 1
                                                End If
                                            Case "C"
                                                If dtb_1 < 2 Then
                                                    num_1 += 1
                                                End If
                                            Case "C+"
                                                If dtb_1 < 2.5 Then
                                                    num_1 += 1
                                                End If
                                            Case "B"
                                                If dtb_1 < 3 Then
                                                    num_1 += 1
                                                End If
                                            Case "B+"
                                                If dtb_1 < 3.5 Then
                                                    num_1 += 1
                                                End If
                                            Case "A"
                                                If dtb_1 < 4 Then
                                                    num_1 += 1
                                                End If
                                            Case "A+"
                                                If dtb_1 <= 4 Then
                                                    num_1 += 1
                                                End If
                                        End Select

                                    End If
                                    num_2 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).So_hoc_trinh
                                End If
                            End If
                            ' Component columns are named "T" + course ID + component ID and are
                            ' created the first time any student needs them. A column added only
                            ' by name holds strings, so the rounded scores are stored as text.
                            If Hien_thi_diem_TP Then
                                Dim col As DataColumn = New DataColumn
                                For k As Integer = 0 To objDiem.dsDiemThanhPhan.Count - 1
                                    col = New DataColumn("T" & ID_mon.ToString & _
                                                    objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).ID_thanh_phan.ToString)
                                    If Not mdt.Columns.Contains(col.ColumnName) Then
                                        mdt.Columns.Add(col)
                                    End If
                                    If objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Diem.ToString <> "" Then
                                        mdt.Rows(i)("T" & ID_mon.ToString & _
                                            objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).ID_thanh_phan.ToString) = _
                                            Math.Round(objDiem.dsDiemThanhPhan.TELVILIODiemThanhPhan(k).Diem, Lam_tron_TBCMH)
                                    End If
                                Next
                                col = New DataColumn("T" & ID_mon.ToString & "Thi")
                                If Not mdt.Columns.Contains(col.ColumnName) Then
                                    mdt.Columns.Add(col)
                                End If
                                ' The exam column shows the exam score for the record's own term
                                ' and year when Lan_thi is 1, otherwise the best exam score within
                                ' Nam_hoc. It is written only when the score's text is non-empty.
                                If Lan_thi = 1 Then
                                    If objDiem.dsDiemThi.Diem_thi_lan(objDiem.Hoc_ky, objDiem.Nam_hoc, Lan_thi).ToString <> "" Then
                                        mdt.Rows(i)("T" & ID_mon.ToString & "Thi") = Math.Round(objDiem.dsDiemThi.Diem_thi_lan(objDiem.Hoc_ky, objDiem.Nam_hoc, Lan_thi) + 0.00001, Lam_tron_TBCMH)
                                    End If
                                Else
                                    If objDiem.dsDiemThi.Diem_thi_max(0, Nam_hoc).ToString <> "" Then
                                        mdt.Rows(i)("T" & ID_mon.ToString & "Thi") = Math.Round(objDiem.dsDiemThi.Diem_thi_max(0, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                    End If
                                End If
                            End If
                            ' Each course met gets four string columns: M is the display value, MI
                            ' the dtb_4 score, MC the letter grade and MS the dtb_1 score. Courses
                            ' that no student has a record for get no columns.
                            If mdt.Columns.IndexOf("M" & ID_mon.ToString) = -1 Then
                                mdt.Columns.Add("M" & ID_mon.ToString)
                            End If
                            If mdt.Columns.IndexOf("MI" & ID_mon.ToString) = -1 Then
                                mdt.Columns.Add("MI" & ID_mon.ToString)
                            End If
                            If mdt.Columns.IndexOf("MC" & ID_mon.ToString) = -1 Then
                                mdt.Columns.Add("MC" & ID_mon.ToString)
                            End If
                            If mdt.Columns.IndexOf("MS" & ID_mon.ToString) = -1 Then
                                mdt.Columns.Add("MS" & ID_mon.ToString)
                            End If
                            ' Hien_thi_diem 0 shows the letter, 1 shows dtb_1, and any other value
                            ' shows dtb_4. A negative score leaves the cell DBNull.
                            If Hien_thi_diem = 0 Then
                                mdt.Rows(i)("M" & ID_mon.ToString) = diem_chu
                            ElseIf Hien_thi_diem = 1 Then
                                If dtb_1 >= 0 Then
                                    mdt.Rows(i)("M" & ID_mon.ToString) = dtb_1
                                End If
                            Else
                                If dtb_4 >= 0 Then
                                    mdt.Rows(i)("M" & ID_mon.ToString) = dtb_4
                                End If
                            End If
                            If dtb_4 >= 0 Then
                                mdt.Rows(i)("MI" & ID_mon.ToString) = dtb_4
                            End If
                            mdt.Rows(i)("MC" & ID_mon.ToString) = diem_chu
                            If dtb_1 >= 0 Then
                                mdt.Rows(i)("MS" & ID_mon.ToString) = dtb_1
                            End If
                            If dtb_4 >= 0 Then
                                mdt.Rows(i)("MI" & ID_mon.ToString) = dtb_4
                            End If
                            mdt.Rows(i)("MC" & ID_mon.ToString) = diem_chu
                            If dtb_1 >= 0 Then
                                mdt.Rows(i)("MS" & ID_mon.ToString) = dtb_1
                            End If
                            ' A note is appended to the display cell: on its own if the cell is
                            ' empty, or in parentheses after an existing value, giving for example
                            ' "2.5(note)".
                            If Hien_thi_ghi_chu Then
                                If mdt.Rows(i)("M" & ID_mon.ToString).ToString = "" Then
                                    If ghi_chu.Trim <> "" Then
                                        mdt.Rows(i)("M" & ID_mon.ToString) += ghi_chu
                                    End If
                                Else
                                    If ghi_chu.Trim <> "" Then
                                        mdt.Rows(i)("M" & ID_mon.ToString) += "(" & ghi_chu & ")"
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' Guards the division: with no counted credits all three averages are -1. A student
                ' whose counted courses are all below 1 has no accumulated credits and TBCTL 0.
                If num > 0 Then
                    ' The final averages round to LamTron_Diem_TongHop places, with a smaller
                    ' nudge than the per-course scores for the same half-to-even reason.
                    dtb_2 = IIf(tichluy > 0, Math.Round(sum_1 / tichluy + 0.000001, LamTron_Diem_TongHop), 0)
                    dtb_1 = Math.Round(sum_2 / num + 0.000001, LamTron_Diem_TongHop)
                    dtb_4 = Math.Round(dtb_10 / num + 0.000001, LamTron_Diem_TongHop)
                Else
                    dtb_1 = -1
                    dtb_4 = -1
                    dtb_2 = -1
                End If

                ' The ranking is taken from dtb_1 for every student, including the -1 given to
                ' students with no counted credits.
                mdt.Rows(i)("ID_xep_loai") = dsXepLoaiHocTap.IDXepLoaiHocTap(dtb_1)
                mdt.Rows(i)("Xep_loai") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(dtb_1)
                Dim inr As Integer = 0
                ' Averages are written and saved only for students who have counted credits.
                ' The save inserts when no record exists for this student and year, otherwise it
                ' updates.
                If dtb_2 >= 0 Then
                    mdt.Rows(i)("TBCTL") = dtb_2
                    mdt.Rows(i)("TBCHT") = dtb_1
                    mdt.Rows(i)("TBCHT10") = dtb_4
                    ' A new record is inserted only when none exists for this student and year. In
                    ' both insert and update, the fourth argument is dtb_1 only when Lan_thi is 1,
                    ' and 0 otherwise.
                    If CheckExist_Mark_DiemNam(mdt.Rows(i)("ID_sv"), Nam_hoc).Rows.Count = 0 Then
                        If Lan_thi = 1 Then
                            inr = ThemMoi_TongHopDiemNam(mdt.Rows(i)("ID_sv"), Nam_hoc,
                            mdt.Rows(i)("ID_xep_loai"), dtb_1, dtb_1)
                        Else
                            inr = ThemMoi_TongHopDiemNam(mdt.Rows(i)("ID_sv"), Nam_hoc,
                                mdt.Rows(i)("ID_xep_loai"), 0, dtb_1)
                        End If

                    Else
                        inr = CapNhat_TongHopDiemNam(mdt.Rows(i)("ID_sv"), Nam_hoc,
                                             mdt.Rows(i)("ID_xep_loai"), IIf(Lan_thi = 1, dtb_1, 0), dtb_1)
                    End If
                End If
                ' Credit totals are written for every student, even zero; num is an Integer, so
                ' credits are added as whole numbers.
                mdt.Rows(i)("So_hoc_trinh_tl") = tichluy
                mdt.Rows(i)("So_hoc_trinh") = num
                If So_mon_no > 0 Then
                    mdt.Rows(i)("So_mon_no") = So_mon_no
                End If
                If so_mon_thi_lai > 0 Then
                    mdt.Rows(i)("So_mon_thi_lai") = so_mon_thi_lai
                End If
                If so_mon_hoc_lai > 0 Then
                    mdt.Rows(i)("So_mon_hoc_lai") = so_mon_hoc_lai
                End If
                If num_1 >= 0 Then
                    mdt.Rows(i)("So_mon_dat_diem_D_xuong") = num_1
                End If
                ' Tu_diem is an inclusive lower bound and Den_diem an exclusive upper bound, and a
                ' negative value means that bound is unused. They test dtb_4 when isThangDiem10 is
                ' set and dtb_1 otherwise. Example: with Tu_diem 2 and Den_diem 3, a student at
                ' 2.0 stays and one at 3.0 is removed. Students left at -1 are removed whenever a
                ' lower bound is given.
                If isThangDiem10 Then
                    If Tu_diem >= 0 And Den_diem >= 0 Then
                        If (dtb_4 < Tu_diem Or (dtb_4 >= Den_diem)) Then
                            mdt.Rows(i).Delete()
                        End If
                    ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                        If (dtb_4 < Tu_diem) Then
                            mdt.Rows(i).Delete()
                        End If
                    ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                        If (dtb_4 >= Den_diem) Then
                            mdt.Rows(i).Delete()
                        End If
                    End If
                Else
                    If Tu_diem >= 0 And Den_diem >= 0 Then
                        If (dtb_1 < Tu_diem Or (dtb_1 >= Den_diem)) Then
                            mdt.Rows(i).Delete()
                        End If
                    ElseIf Tu_diem >= 0 And Den_diem < 0 Then
                        If (dtb_1 < Tu_diem) Then
                            mdt.Rows(i).Delete()
                        End If
                    ElseIf Tu_diem < 0 And Den_diem >= 0 Then
                        If (dtb_1 >= Den_diem) Then
                            mdt.Rows(i).Delete()
                        End If
                    End If
                End If

            Next
            ' Commits the deletes, so the returned table holds only the kept rows, and all of them
            ' are in the Unchanged state.
            mdt.AcceptChanges()

            Return mdt
        End Function

#End Region

    End Class
End Namespace
