' Computes course results for each student record and saves them. LuuDiemThi_ImportExcel walks the
' class-level arrDiem list. For each record it gets a grade string from DiemChu and a weighted
' average from Tinh_TBCHP, then inserts, updates or deletes the exam row through thin wrappers;
' each wrapper creates a Diem_DataAccess and passes the call on. DiemChu builds a per-group table
' of component scores and hands it to Tinh_TBCBP for a group-weighted average before it picks a
' converted score or a fixed code. The calculators read shared class state (dsThanhPhanDiem,
' So_thanh_phan_chon, QuyCheTinChi_CHUNG, the Lam_tron digits and dsDiemQuyDoi), so that state
' must be filled before they are called.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Namespace Bussines
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Saves each TELVILIODiem in arrDiem. Missing parent records are inserted first, then the exam
    ''' row for this sitting is inserted, updated or removed.
    ''' </summary>
    Public Sub LuuDiemThi_ImportExcel(ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean)
        Try
            ' Runs once, before any record in arrDiem is touched.
            Call Doc_tham_so_he_thong()
            ' Each element of arrDiem is cast to TELVILIODiem, so an element of any other type
            ' throws InvalidCastException and ends the whole import at that record.
            For idx As Integer = 0 To arrDiem.Count - 1
                Dim AddDiem, AddDiemThi As Integer
                Dim objDiem As TELVILIODiem = New TELVILIODiem
                Dim objDiemThi As TELVILIODiemThi = New TELVILIODiemThi
                objDiem = CType(arrDiem(idx), TELVILIODiem)
                Dim idx_diem As Integer
                ' idx_diem_thi looks up the exam entry for this term, year, sitting and Ky_phu
                ' flag. A negative index means there is none, so a fresh entry is built with
                ' Diem_thi set to -1, which the code below treats as having no exam score.
                idx_diem = objDiem.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
                If idx_diem >= 0 Then
                    objDiemThi = objDiem.dsDiemThi(idx_diem)
                Else
                    objDiemThi.Lan_thi = Lan_thi
                    objDiemThi.Ky_phu = Ky_phu
                    objDiemThi.Diem_thi = -1
                End If
                ' An ID_diem of zero or less means the parent record is not stored yet. It is
                ' inserted, and the returned value becomes both AddDiem and the object's ID, which
                ' every later call for this record uses.
                If objDiem.ID_diem <= 0 Then
                    AddDiem = ThemMoi_TELVILIODiem(objDiem)
                    objDiem.ID_diem = AddDiem
                Else
                    AddDiem = objDiem.ID_diem
                End If
                ' A record with no component entries and no exam entries is deleted. This also
                ' covers a record that was just inserted above, because its ID was assigned first.
                If objDiem.dsDiemThanhPhan.Count = 0 And objDiem.dsDiemThi.Count = 0 Then
                    Xoa_TELVILIODiem(objDiem.ID_diem)
                Else
                    ' A stored Diem_chu of "R" is kept as it is. Any other value is recomputed by
                    ' DiemChu with Mon_chung_chi False, so the rounding uses Lam_tron_TBCMH.
                    If objDiemThi.Diem_chu <> "R" Then
                        objDiemThi.Diem_chu = DiemChu(objDiem, dsThanhPhanDiem, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu, False)
                    End If
                    Dim TBC_CMH As Double = -1
                    TBC_CMH = Tinh_TBCHP(objDiem, Lan_thi, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_phu)
                    ' Tinh_TBCHP already adds 0.000001, and Math.Round defaults to
                    ' round-half-to-even. An exact 7.25 would round to 7.2 at one digit, but the
                    ' offset makes it 7.250001, which rounds to 7.3.
                    TBC_CMH = Math.Round(TBC_CMH, Lam_tron_TBCMH)
                    objDiemThi.TBCMH = TBC_CMH
                    ' The term and year are written onto the entry so that an entry built fresh
                    ' above carries them when it is inserted.
                    objDiemThi.Hoc_ky_thi = Hoc_ky
                    objDiemThi.Nam_hoc_thi = Nam_hoc
                    ' An entry with an empty Diem_chu and Diem_thi still at -1 has nothing to
                    ' keep, so any stored row for this key is removed instead of saved.
                    If objDiemThi.Diem_chu = "" And objDiemThi.Diem_thi = -1 Then
                        Xoa_TELVILIODiemThi(AddDiem, Hoc_ky, Nam_hoc, Lan_thi, objDiemThi.Ky_phu)
                    Else
                        ' A positive count from the existence check means the row is already
                        ' stored and gets updated; otherwise a new row is inserted under AddDiem.
                        If CheckExist_svDiemThi(AddDiem, Lan_thi, Hoc_ky, Nam_hoc, objDiemThi.Ky_phu) > 0 Then
                            CapNhat_TELVILIODiemThi(objDiemThi, AddDiem, Lan_thi)
                        Else
                            ThemMoi_TELVILIODiemThi(AddDiem, objDiemThi)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Averages component scores group by group. For each dvNhom row, it sums score times
    ''' Ty_le_nhom over the checked components in that group, divides by the group's summed Ty_le
    ''' and adds the result to Tong_BP; demPT grows by the ratio of summed Ty_le_nhom to summed
    ''' Ty_le. Example: scores 8 and 6, each with Ty_le 20 and Ty_le_nhom 20, give 280/40 = 7 and
    ''' demPT 1, so the result is 7.0. It returns -1 when demPT is zero or dvNhom is empty.
    ''' </summary>
    Public Function Tinh_TBCBP(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsThanhPhan As TELVILIOThanhPhanDiem, ByVal objDiemTP As TELVILIODiemThanhPhan, ByVal dvNhom As DataView, ByVal Ky_phu As Boolean) As Double
        Dim demPT As Integer
        Dim TBC_BP As Double = -1
        Dim Tong_BP As Double = -1
        Dim Tong_BP_nhom As Double = -1
        For id_nhom_dang_xet As Integer = 0 To dvNhom.Count - 1
            ' Tong_BP starts at -1, so an empty dvNhom leaves it negative and the function returns
            ' -1; the first group switches it to 0.
            If Tong_BP = -1 Then Tong_BP = 0
            Dim tong_ty_le_BP_dang_xet As Integer = 0
            Dim tong_ty_le_nhom As Integer = 0
            ' Tong_BP_nhom resets to -1 for each group and becomes a real sum only when a scored
            ' component is found. If none of the group's checked components has a score, that -1
            ' is still divided and added below.
            Tong_BP_nhom = -1
            For i As Integer = 0 To dsThanhPhan.Count - 1
                If dsThanhPhan(i).Checked = True Then
                    ' The Nhom column of the dvNhom row is compared with each component's Nhom;
                    ' unchecked components and components of other groups are skipped for this
                    ' row.
                    If dvNhom(id_nhom_dang_xet)("Nhom") = dsThanhPhan(i).Nhom Then
                        Dim idx As Integer = objDiemTP.Tim_idx(dsThanhPhan(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
                        ' Unscored components still add the template's Ty_le and Ty_le_nhom to the
                        ' denominators. A missing score therefore counts as zero: a score of 8 at
                        ' weight 20 plus a missing one at weight 20 gives 160/40 = 4.
                        If idx >= 0 Then
                            If Tong_BP_nhom = -1 Then Tong_BP_nhom = 0
                            Tong_BP_nhom += objDiemTP(idx).Diem * objDiemTP(idx).Ty_le_nhom
                            tong_ty_le_nhom += objDiemTP(idx).Ty_le_nhom
                            tong_ty_le_BP_dang_xet += objDiemTP(idx).Ty_le
                        Else
                            tong_ty_le_nhom += dsThanhPhan(i).Ty_le_nhom
                            tong_ty_le_BP_dang_xet += dsThanhPhan(i).Ty_le
                        End If
                    End If
                End If
            Next
            Tong_BP += Tong_BP_nhom / tong_ty_le_BP_dang_xet
            ' Math.Round rounds the running total half-to-even before it is stored as an Integer,
            ' so 0 plus a ratio of 0.5 gives 0, and 1 plus 0.5 gives 2.
            demPT = Math.Round(demPT + (tong_ty_le_nhom / tong_ty_le_BP_dang_xet))
        Next
        If demPT > 0 And Tong_BP >= 0 Then
            TBC_BP = Tong_BP / demPT
            ' The 0.0000001 offset lifts an exact tie such as 7.25, which half-to-even rounding
            ' would send to 7.2, past the midpoint so it becomes 7.3.
            Tinh_TBCBP = Math.Round(TBC_BP + 0.0000001, 1)
        Else
            Tinh_TBCBP = -1
        End If
    End Function
    ''' <summary>
    ''' Sums the checked components that have a score for this term and Ky_phu, both weighted by
    ''' Ty_le and plain, and counts them; each scored component with a positive Nhom also feeds a
    ''' per-group table. The exam score is then fetched, and QuyCheTinChi_CHUNG picks the formula.
    ''' For every Case other than 43, TBC_CMH_1 is set only when no component has a score; otherwise
    ''' it stays 0, as it also does for an unmatched setting, and 0.000001 is returned.
    ''' </summary>
    Public Function Tinh_TBCHP(ByVal objDiem As TELVILIODiem, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsThanhPhan As TELVILIOThanhPhanDiem, ByVal Ky_phu As Boolean) As Double
        Dim DiemThiTrong As Double = -1
        Dim TBC_CMH_1 As Double
        Dim Tong_ty_le As Integer, Tong_diem_thanh_phan_CMH As Double
        Dim Tong_diem_thanh_phan_CMH_1_1, Diem_ty_le_CMH_1 As Double
        Dim The_so_thanh_phan_co_diem_tren_mang_hinh As Integer = 0
        Dim idx As Integer
        Tong_diem_thanh_phan_CMH = 0
        Tong_ty_le = 0
        Tong_diem_thanh_phan_CMH_1_1 = 0

        ' The table holds one row per group number: summed Ty_le, summed score times Ty_le, and
        ' the group's Ty_le_nhom.
        Dim dt As New DataTable
        dt.Columns.Add("Nhom", GetType(Integer))
        dt.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        dt.Columns.Add("Tong_diem_nhom", GetType(Double))
        dt.Columns.Add("Ty_le_nhom", GetType(Double))
        Dim dv As DataView = dt.DefaultView

        For i As Integer = 0 To dsThanhPhan.Count - 1
            If dsThanhPhan(i).Checked = True Then
                idx = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhan(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
                If idx >= 0 Then
                    Tong_diem_thanh_phan_CMH += objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                    Tong_diem_thanh_phan_CMH_1_1 += objDiem.dsDiemThanhPhan(idx).Diem
                    Tong_ty_le += objDiem.dsDiemThanhPhan(idx).Ty_le
                    The_so_thanh_phan_co_diem_tren_mang_hinh += 1
                    If objDiem.dsDiemThanhPhan(idx).Nhom > 0 Then
                        ' The filter finds this group's row. At most one row exists per Nhom,
                        ' because a new row is added only when the filter finds none. Components
                        ' with Nhom of zero or less skip the table but still count in the totals.
                        dv.RowFilter = "Nhom=" & objDiem.dsDiemThanhPhan(idx).Nhom.ToString
                        If dv.Count = 1 Then
                            dv(0)("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le_nhom
                            dv(0)("Tong_ty_le_nhom") += dsThanhPhanDiem(i).Ty_le
                            dv(0)("Tong_diem_nhom") += objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                        Else
                            Dim nr As DataRow
                            nr = dt.NewRow
                            nr("Nhom") = objDiem.dsDiemThanhPhan(idx).Nhom
                            nr("Tong_ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le
                            nr("Tong_diem_nhom") = objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                            nr("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le_nhom
                            dt.Rows.Add(nr)
                            dt.AcceptChanges()
                        End If
                    End If
                Else
                    ' A checked component without a score still adds its template Ty_le, so
                    ' Tong_ty_le holds the full planned weight; in case 43 this shrinks the share
                    ' left for the exam.
                    Tong_ty_le += dsThanhPhan(i).Ty_le
                End If
            End If
        Next
        ' A Lan_thi of 1 or more reads that sitting's exam score; zero or less takes Diem_thi_max
        ' over the term and year.
        If Lan_thi >= 1 Then
            DiemThiTrong = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
        Else  'Tinh lan thi cuoi cung
            DiemThiTrong = objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc)
        End If
        ' The exam score is rounded to one digit after a 0.000001 nudge. A missing score of -1
        ' stays -1, because -0.999999 rounds to -1.0.
        DiemThiTrong = Math.Round(DiemThiTrong + 0.000001, 1)
        Select Case QuyCheTinChi_CHUNG
            Case 1
                If The_so_thanh_phan_co_diem_tren_mang_hinh <= 0 Then
                    TBC_CMH_1 = DiemThiTrong
                End If
            Case 13
                If The_so_thanh_phan_co_diem_tren_mang_hinh <= 0 Then
                    TBC_CMH_1 = DiemThiTrong
                End If
            Case 14
                If The_so_thanh_phan_co_diem_tren_mang_hinh <= 0 Then
                    TBC_CMH_1 = DiemThiTrong
                End If
            Case 25, 36
                If The_so_thanh_phan_co_diem_tren_mang_hinh <= 0 Then
                    TBC_CMH_1 = DiemThiTrong
                End If
            Case 40
                If The_so_thanh_phan_co_diem_tren_mang_hinh <= 0 Then
                    TBC_CMH_1 = DiemThiTrong
                End If
            Case 43
                ' Each group row adds its score sum times Ty_le_nhom divided by its summed Ty_le,
                ' and the exam fills the remaining 100 minus the summed Ty_le_nhom. Example: one
                ' group with scores 8 and 6 at Ty_le 20 each (summed Ty_le 40) and Ty_le_nhom 40,
                ' plus an exam of 7: 280*40/40 = 280, then (280 + 7*60)/100 = 7.0.
                If The_so_thanh_phan_co_diem_tren_mang_hinh > 0 Then
                    Diem_ty_le_CMH_1 = Tong_diem_thanh_phan_CMH / Tong_ty_le + 0.00001
                    Dim TL_nhom As Integer = 0
                    TBC_CMH_1 = 0
                    For i As Integer = 0 To dt.Rows.Count - 1
                        TBC_CMH_1 += dt.Rows(i)("Tong_diem_nhom") * dt.Rows(i)("Ty_le_nhom") / dt.Rows(i)("Tong_ty_le_nhom")
                        TL_nhom += dt.Rows(i)("Ty_le_nhom")
                    Next
                    ' When no scored component has a positive Nhom, the table is empty and TL_nhom
                    ' stays 0. The plain weighted sum is then used, and the exam takes 100 minus
                    ' Tong_ty_le. Example: one score of 8 at Ty_le 30 with an exam of 6 gives (240
                    ' + 420)/100 = 6.6.
                    If TL_nhom > 0 Then
                        TBC_CMH_1 = (TBC_CMH_1 + DiemThiTrong * (100 - TL_nhom)) / 100 + 0.000001
                    Else
                        TBC_CMH_1 = (Tong_diem_thanh_phan_CMH + DiemThiTrong * (100 - Tong_ty_le)) / 100 + 0.000001
                    End If
                Else
                    ' With no scored component, the exam score alone is the result, including -1
                    ' when there is no exam score.
                    TBC_CMH_1 = DiemThiTrong
                End If
        End Select
        ' A further 0.000001 is added on return, so callers that round see exact ties lifted; an
        ' exam-only -1 comes back as -0.999999.
        Tinh_TBCHP = TBC_CMH_1 + 0.000001
    End Function
    ''' <summary>
    ''' Works from the class-level dsThanhPhanDiem list. It splits the scored, checked components by
    ''' Chuyen_can into two unweighted averages, each rounded to a whole number, then blends them
    ''' 10/30/60 with the exam score. Example: a Chuyen_can average of 9, other components 7 and an
    ''' exam of 6 give (90 + 210 + 360)/100 = 6.6.
    ''' </summary>
    Private Function TinhTBCMH_HVCS(ByVal objDiem As TELVILIODiem, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean) As Double
        Dim TBC_CMH, DiemThiTrong As Double
        Dim TBC_CC, TBC_BP As Double
        Dim Tong_ty_le As Integer, Tong_diem_thanh_phan_CMH As Double
        Dim Tong_ty_le_CC As Integer, Tong_diem_thanh_phan_CC As Double
        Dim So_diem_thanh_phan_CMH, So_diem_thanh_phan_CC As Integer
        Dim idx As Integer
        Tong_diem_thanh_phan_CMH = 0
        Tong_ty_le = 0
        Tong_diem_thanh_phan_CC = 0
        Tong_ty_le_CC = 0
        TBC_CC = 0
        TBC_BP = 0
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem(i).Checked = True Then
                idx = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhanDiem(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
                If idx >= 0 Then
                    If Not dsThanhPhanDiem(i).Chuyen_can Then
                        Tong_diem_thanh_phan_CMH += objDiem.dsDiemThanhPhan(idx).Diem
                        Tong_ty_le += objDiem.dsDiemThanhPhan(idx).Ty_le
                        So_diem_thanh_phan_CMH += 1
                    Else
                        Tong_diem_thanh_phan_CC += objDiem.dsDiemThanhPhan(idx).Diem
                        Tong_ty_le_CC += objDiem.dsDiemThanhPhan(idx).Ty_le
                        So_diem_thanh_phan_CC += 1
                    End If
                End If
            End If
        Next
        If Lan_thi >= 1 Then
            DiemThiTrong = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, False)
        Else  'Tinh lan thi cuoi cung
            DiemThiTrong = objDiem.dsDiemThi.Diem_thi_max(0, "")
        End If
        If So_diem_thanh_phan_CMH > 0 Then
            ' Whole-number rounding goes to even on a tie, so an average of 6.5 becomes 6 and 7.5
            ' becomes 8.
            TBC_BP = Math.Round(Tong_diem_thanh_phan_CMH / So_diem_thanh_phan_CMH, 0)
        End If
        If So_diem_thanh_phan_CC > 0 Then
            TBC_CC = Math.Round(Tong_diem_thanh_phan_CC / So_diem_thanh_phan_CC, 0)
        End If
        ' The result is -1 when there is no exam score or when more components are scored than
        ' So_thanh_phan_chon; with no scored component, the exam score is returned alone.
        If DiemThiTrong >= 0 And (So_diem_thanh_phan_CMH + So_diem_thanh_phan_CC) <= So_thanh_phan_chon Then
            If (So_diem_thanh_phan_CMH + So_diem_thanh_phan_CC) > 0 Then
                TinhTBCMH_HVCS = (TBC_CC * 10 + TBC_BP * 30 + DiemThiTrong * 60) / 100 + 0.00001
            Else
                TinhTBCMH_HVCS = DiemThiTrong
            End If
        Else
            TinhTBCMH_HVCS = -1
        End If

    End Function
    ''' <summary>
    ''' Sums every component row whose Hoc_ky_TP and Nam_hoc_TP match, with no Checked filter, and
    ''' combines the sum with the first and second sitting scores. Example: a component sum of 8*40
    ''' = 320 with exams 5 then 7 gives (320 + 7*60)/100 = 7.4. With exams 7 then 5, the two are
    ''' averaged, giving (320 + 6*60)/100 = 6.8.
    ''' </summary>
    Private Function TinhTBCMH_CaiThien(ByVal objDiem As TELVILIODiem, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Double
        Dim TBC_HK1, DiemThiLan1, DiemThiLan2 As Double
        Dim Tong_ty_le As Integer, Tong_diem_thanh_phan As Double
        Dim So_diem_thanh_phan As Integer
        Tong_diem_thanh_phan = 0
        Tong_ty_le = 0
        DiemThiLan1 = -1
        DiemThiLan2 = -1
        So_diem_thanh_phan = 0
        For i As Integer = 0 To objDiem.dsDiemThanhPhan.Count - 1
            If objDiem.dsDiemThanhPhan(i).Hoc_ky_TP = Hoc_ky And objDiem.dsDiemThanhPhan(i).Nam_hoc_TP = Nam_hoc Then
                Tong_diem_thanh_phan += objDiem.dsDiemThanhPhan(i).Diem * objDiem.dsDiemThanhPhan(i).Ty_le
                Tong_ty_le += objDiem.dsDiemThanhPhan(i).Ty_le
                So_diem_thanh_phan += 1
            End If
        Next
        ' With a Lan_thi of zero or less only DiemThiLan1 is filled and DiemThiLan2 stays -1, so
        ' the check below fails and the result is -1.
        If Lan_thi >= 1 Then
            DiemThiLan1 = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 1, False)
            DiemThiLan2 = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 2, False)
        Else  'Tinh lan thi cuoi cung
            DiemThiLan1 = objDiem.dsDiemThi.Diem_thi_max(0, "")
        End If
        ' This requires at least So_thanh_phan_chon matching components, whereas TinhTBCMH_HVCS
        ' allows at most that many.
        If Tong_ty_le >= 0 And DiemThiLan1 >= 0 And DiemThiLan2 >= 0 And So_diem_thanh_phan >= So_thanh_phan_chon Then
            If DiemThiLan2 >= DiemThiLan1 Then
                TinhTBCMH_CaiThien = (Tong_diem_thanh_phan + DiemThiLan2 * (100 - Tong_ty_le)) / 100 + 0.00001
            Else
                TinhTBCMH_CaiThien = (Tong_diem_thanh_phan + (DiemThiLan1 + DiemThiLan2) / 2 * (100 - Tong_ty_le)) / 100 + 0.00001
            End If
        Else
            TinhTBCMH_CaiThien = -1
        End If

    End Function
    ''' <summary>
    ''' Builds the same per-group table as Tinh_TBCHP but also sums Ty_le_nhom into Tong_ty_le_nhom,
    ''' then gets a group average from Tinh_TBCBP. One of three branches then picks the result. The
    ''' first needs the full 100 group weight with exactly So_thanh_phan_chon scored components. The
    ''' second needs partial group weight and a valid group average. Otherwise the exam row's
    ''' Ghi_chu_lan note decides. Numeric results are rounded with Lam_tron_TBCMH_Chung_chi when
    ''' Mon_chung_chi is True, else with Lam_tron_TBCMH, and then converted by dsDiemQuyDoi.
    ''' </summary>
    Private Function DiemChu(ByVal objDiem As TELVILIODiem, ByVal dsThanhPhan As TELVILIOThanhPhanDiem, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean, ByVal Mon_chung_chi As Boolean) As String
        Dim TBC_CMH As Double
        Dim TBC_CMH_1 As Double
        Dim Tong_ty_le_nhom As Integer, Tong_diem_thanh_phan_CMH As Double
        Dim Tong_diem_thanh_phan_CMH_1_1 As Double
        Dim DiemThiTrong As Double = -1
        Dim The_so_thanh_phan_co_diem_tren_mang_hinh As Integer = 0
        Dim idx As Integer
        Tong_diem_thanh_phan_CMH = 0
        Tong_ty_le_nhom = 0
        Tong_diem_thanh_phan_CMH_1_1 = 0
        Dim dt As New DataTable
        dt.Columns.Add("Nhom", GetType(Integer))
        dt.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        dt.Columns.Add("Tong_diem_nhom", GetType(Double))
        dt.Columns.Add("Ty_le_nhom", GetType(Double))
        Dim dv As DataView = dt.DefaultView
        For i As Integer = 0 To dsThanhPhan.Count - 1
            If dsThanhPhan(i).Checked = True Then
                idx = objDiem.dsDiemThanhPhan.Tim_idx(dsThanhPhan(i).ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
                If idx >= 0 Then
                    Tong_diem_thanh_phan_CMH += objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                    Tong_diem_thanh_phan_CMH_1_1 += objDiem.dsDiemThanhPhan(idx).Diem
                    The_so_thanh_phan_co_diem_tren_mang_hinh += 1
                    If objDiem.dsDiemThanhPhan(idx).Nhom > 0 Then
                        dv.RowFilter = "Nhom=" & objDiem.dsDiemThanhPhan(idx).Nhom.ToString
                        If dv.Count = 1 Then
                            dv(0)("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le_nhom
                            dv(0)("Tong_ty_le_nhom") += dsThanhPhanDiem(i).Ty_le
                            dv(0)("Tong_diem_nhom") += objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                        Else
                            Dim nr As DataRow
                            nr = dt.NewRow
                            nr("Nhom") = objDiem.dsDiemThanhPhan(idx).Nhom
                            nr("Tong_ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le
                            nr("Tong_diem_nhom") = objDiem.dsDiemThanhPhan(idx).Diem * objDiem.dsDiemThanhPhan(idx).Ty_le
                            nr("Ty_le_nhom") = objDiem.dsDiemThanhPhan(idx).Ty_le_nhom
                            ' Ty_le_nhom is counted only when a group's row is first created, so
                            ' each group's weight counts once however many of its components are
                            ' scored.
                            Tong_ty_le_nhom += objDiem.dsDiemThanhPhan(idx).Ty_le_nhom
                            dt.Rows.Add(nr)
                            dt.AcceptChanges()
                        End If
                    End If
                Else
                    ' An unscored checked component adds its template Ty_le_nhom, so the total can
                    ' reach 100 even when scores are missing.
                    Tong_ty_le_nhom += dsThanhPhan(i).Ty_le_nhom
                End If
            End If
        Next
        ' DefaultView is the same DataView object as dv, so the filter must be cleared; otherwise
        ' Tinh_TBCBP would see only the last group filtered.
        dv.RowFilter = ""
        TBC_CMH = Tinh_TBCBP(Hoc_ky, Nam_hoc, dsThanhPhan, objDiem.dsDiemThanhPhan, dt.DefaultView, Ky_phu)
        If Lan_thi >= 1 Then
            DiemThiTrong = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
        Else  'Tinh lan thi cuoi cung
            DiemThiTrong = objDiem.dsDiemThi.Diem_thi_max(Hoc_ky, Nam_hoc)
        End If
        DiemThiTrong = Math.Round(DiemThiTrong + 0.000001, 1)
        ' In the first branch, group weights total exactly 100 and exactly So_thanh_phan_chon
        ' components are scored, so the group average alone becomes the result and the exam is not
        ' used.
        If Tong_ty_le_nhom >= 0 And 100 - Tong_ty_le_nhom = 0 And The_so_thanh_phan_co_diem_tren_mang_hinh = So_thanh_phan_chon Then
            TBC_CMH_1 = TBC_CMH + 0.000001
            ' Inside this branch Tong_ty_le_nhom is 100, so a weighted component sum of zero
            ' yields "K".
            If Tong_diem_thanh_phan_CMH = 0 Then
                If Tong_ty_le_nhom > 0 Then
                    Return "K"
                Else
                    If Mon_chung_chi Then
                        Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBC_CMH_1, Lam_tron_TBCMH_Chung_chi))
                    Else
                        Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBC_CMH_1, Lam_tron_TBCMH))
                    End If
                End If
            Else
                If Mon_chung_chi Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBC_CMH_1, Lam_tron_TBCMH_Chung_chi))
                Else
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBC_CMH_1, Lam_tron_TBCMH))
                End If
            End If
        ElseIf Tong_ty_le_nhom > 0 And Tong_ty_le_nhom < 100 And TBC_CMH >= 0 Then
            If DiemThiTrong >= 0 Then
                TBC_CMH_1 = Tinh_TBCHP(objDiem, Lan_thi, Hoc_ky, Nam_hoc, dsThanhPhanDiem, Ky_phu)
                If Mon_chung_chi Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBC_CMH_1, Lam_tron_TBCMH_Chung_chi))
                Else
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBC_CMH_1, Lam_tron_TBCMH))
                End If
            Else
                Return "X"
            End If
        Else
            ' In the third branch, the Ghi_chu_lan note for this sitting decides: "VC" or "B"
            ' converts the exam score alone, while "K" and "NC" are returned as they are.
            If objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) = "VC" Or objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) = "B" Then
                'Phần thi thiếu điều kiện và bỏ thi
                If Mon_chung_chi Then
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(DiemThiTrong, Lam_tron_TBCMH_Chung_chi))
                Else
                    Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(DiemThiTrong, Lam_tron_TBCMH))
                End If
            ElseIf objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) = "K" Then
                Return "K"
            ElseIf objDiem.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) = "NC" Then
                Return "NC"
            Else
                'Nếu có điểm thi trong
                If DiemThiTrong >= 0 Then
                    ' An exam score with no group weight at all is converted directly; any
                    ' positive Tong_ty_le_nhom at this point returns "I".
                    If Tong_ty_le_nhom = 0 Then
                        TBC_CMH_1 = DiemThiTrong + 0.000001
                        If Mon_chung_chi Then
                            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBC_CMH_1, Lam_tron_TBCMH_Chung_chi))
                        Else
                            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBC_CMH_1, Lam_tron_TBCMH))
                        End If

                    Else
                        Return "I"
                    End If
                Else
                    Return "X" 'Vắng thi không lý do
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Uses every component row that matches Hoc_ky_TP and Nam_hoc_TP, with no Checked filter and
    ''' no groups, and gives the exam 100 minus the summed Ty_le. Example: a component of 7 at Ty_le
    ''' 30 with an exam of 8 gives (210 + 560)/100 = 7.7. Without an exam score it returns "X" when
    ''' Ty_le is present and an empty string otherwise.
    ''' </summary>
    Private Function DiemChu_KeThua(ByVal objDiem As TELVILIODiem, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As String
        Dim TBC_CMH, DiemThiTrong As Double
        Dim Tong_ty_le As Integer, Tong_diem_thanh_phan_CMH As Double
        Dim So_diem_thanh_phan_CMH As Integer
        Dim idx As Integer
        Tong_diem_thanh_phan_CMH = 0
        Tong_ty_le = 0
        So_diem_thanh_phan_CMH = 0
        For i As Integer = 0 To objDiem.dsDiemThanhPhan.Count - 1
            If objDiem.dsDiemThanhPhan(i).Hoc_ky_TP = Hoc_ky And objDiem.dsDiemThanhPhan(i).Nam_hoc_TP = Nam_hoc Then
                Tong_diem_thanh_phan_CMH += objDiem.dsDiemThanhPhan(i).Diem * objDiem.dsDiemThanhPhan(i).Ty_le
                Tong_ty_le += objDiem.dsDiemThanhPhan(i).Ty_le
                So_diem_thanh_phan_CMH += 1
            End If
        Next
        If Lan_thi >= 1 Then
            DiemThiTrong = objDiem.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, False)
        Else  'Tinh lan thi cuoi cung
            DiemThiTrong = objDiem.dsDiemThi.Diem_thi_max(0, "")
        End If
        If Tong_ty_le >= 0 And DiemThiTrong >= 0 Then
            TBC_CMH = (Tong_diem_thanh_phan_CMH + DiemThiTrong * (100 - Tong_ty_le)) / 100 + 0.000001
            Return dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBC_CMH, Lam_tron_TBCMH))
        Else
            If DiemThiTrong >= 0 Then Return "I"
            If Tong_ty_le > 0 Then Return "X"
            Return ""

        End If

    End Function
    ''' <summary>
    ''' Negative averages, such as the -1 the calculators return when there is no result, map to an
    ''' empty string and are never passed to dsDiemQuyDoi.
    ''' </summary>
    Public Function QuyDoiDiemChu(ByVal TBCMH As Double) As String
        If TBCMH >= 0 Then
            Return dsDiemQuyDoi.QuyDoiDiemChu(TBCMH)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' This and each wrapper below create a new Diem_DataAccess for a single call and return its
    ''' result unchanged; the Catch only rethrows.
    ''' </summary>
    Public Function CheckExist_svDiem(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As Integer
        Try
            Dim daDiem As New Diem_DataAccess
            Return daDiem.CheckExist_svDiem(ID_dv, ID_sv, ID_mon, ID_dt)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' LuuDiemThi_ImportExcel stores the returned value as the record's new ID_diem.
    ''' </summary>
    Public Function ThemMoi_TELVILIODiem(ByVal objDiem As TELVILIODiem) As Integer
        Try
            Dim daDiem As New Diem_DataAccess
            Return daDiem.ThemMoi_TELVILIODiem(objDiem)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIODiem(ByVal objDiem As TELVILIODiem, ByVal ID_diem As Integer) As Integer
        Try
            Dim daDiem As New Diem_DataAccess
            Return daDiem.CapNhat_TELVILIODiem(objDiem, ID_diem)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' LuuDiemThi_ImportExcel calls this when a record has neither component nor exam entries.
    ''' </summary>
    Public Function Xoa_TELVILIODiem(ByVal ID_diem As Integer) As Integer
        Try
            Dim daDiem As New Diem_DataAccess
            Return daDiem.Xoa_TELVILIODiem(ID_diem)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_TELVILIODiemThi(ByVal ID_diem As Integer, ByVal objDiemThi As TELVILIODiemThi) As Integer
        Try
            Dim daDiem As New Diem_DataAccess
            Return daDiem.ThemMoi_TELVILIODiemThi(ID_diem, objDiemThi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Lan_thi is passed separately from the object; LuuDiemThi_ImportExcel passes the sitting it
    ''' is saving.
    ''' </summary>
    Public Function CapNhat_TELVILIODiemThi(ByVal objDiemThi As TELVILIODiemThi, ByVal ID_diem As Integer, ByVal Lan_thi As Integer) As Integer
        Try
            Dim daThi As New Diem_DataAccess
            Return daThi.CapNhat_TELVILIODiemThi(objDiemThi, ID_diem, Lan_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIODiemThiLock(ByVal ID_diem As Integer, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
        Try
            Dim daThi As New Diem_DataAccess
            Return daThi.CapNhat_TELVILIODiemThiLock(ID_diem, Locked, Lan_thi)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Keyed by student and subject instead of ID_diem, unlike the other lock wrappers.
    ''' </summary>
    Public Function Lock_UnLock_Diem(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Lan_thi As Integer, ByVal Locked As Integer) As Integer
        Try
            Dim daThi As New Diem_DataAccess
            Return daThi.Lock_UnLock_Diem(ID_sv, ID_mon, Lan_thi, Locked)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Uses the same five-part key as CheckExist_svDiemThi, but the parameter order differs: term
    ''' and year come before Lan_thi here.
    ''' </summary>
    Public Function Xoa_TELVILIODiemThi(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Integer
        Try
            Dim daThi As New Diem_DataAccess
            Return daThi.Xoa_TELVILIODiemThi(ID_diem, Hoc_ky_thi, Nam_hoc_thi, Lan_thi, Ky_phu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' A positive return is read by LuuDiemThi_ImportExcel as meaning the exam row exists.
    ''' </summary>
    Public Function CheckExist_svDiemThi(ByVal ID_diem As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky_Thi As Integer, ByVal Nam_hoc_thi As String, ByVal Ky_phu As Boolean) As Integer
        Try
            Dim daThi As New Diem_DataAccess
            Return daThi.CheckExist_DiemThi(ID_diem, Lan_thi, Hoc_ky_Thi, Nam_hoc_thi, Ky_phu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Keyed like the exam check, but by component ID instead of sitting.
    ''' </summary>
    Public Function CheckExist_svDiemThanhPhan(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean) As Integer
        Try
            Dim daThi As New Diem_DataAccess
            Return daThi.CheckExist_DiemThanhPhan(ID_diem, ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_TELVILIODiemThanhPhan(ByVal ID_diem As Integer, ByVal objDiemThanhPhan As TELVILIODiemThanhPhan) As Integer
        Try
            Dim daThi As New Diem_DataAccess
            Return daThi.ThemMoi_TELVILIODiemThanhPhan(ID_diem, objDiemThanhPhan)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIODiemThanhPhan(ByVal objDiemThanhPhan As TELVILIODiemThanhPhan, ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer) As Integer
        Try
            Dim daThi As New Diem_DataAccess
            Return daThi.CapNhat_TELVILIODiemThanhPhan(objDiemThanhPhan, ID_diem, ID_thanh_phan)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TELVILIODiemThanhPhanLock(ByVal ID_diem As Integer, ByVal Locked As Integer) As Integer
        Try
            Dim daThi As New Diem_DataAccess
            Return daThi.CapNhat_TELVILIODiemThanhPhanLock(ID_diem, Locked)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
End Namespace
