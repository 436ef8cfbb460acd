' Builds grade-based tables from the shared state of this partial class: an ineligible and an
' eligible list for sitting the exam in one subject, a one-row cumulative summary for a student,
' and a per-subject transcript. All of them draw on class fields rather than on their arguments
' alone. mdtDanhSachSinhVien supplies the students. arrDiem supplies score records, located
' through Tim_idx or Tim_idx_Diem_Max. dsThanhPhanDiem gives the checked components, dsMonHoc
' gives the programme subjects, and threshold fields come with Active flags. Each method calls a
' parameter-reading routine before it reads those thresholds. The two exam lists apply similar
' component rules but keep rows on opposite outcomes, and each marks its result with a DefaultView
' RowFilter on Ly_do.
Imports TELVILIO.Objects

Namespace Bussines
Partial Public Class Diem_Bussines

#Region "Function du xac dinh danh sach still thi, nho thi, thi lai"
    ''' <summary>
    ''' Builds the ineligible list for ID_mon. Ly_do holds "Chưa có điểm TP" for missing component
    ''' scores or "MTC" for an attendance score of 0 or below Diem_chuyen_can_dat, or a test
    ''' average below Diem_kiem_tra_bo_phan_dat (each threshold while it is Active). Ky_phu is
    ''' passed to every component lookup.
    ''' </summary>
    Public Function DanhSachKhongDuDieuKienDuThi_TheoHocTap(ByVal ID_mon As Integer, ByVal Ky_phu As Boolean) As DataTable
        Dim dt, dtNew As DataTable
        Dim dr, drNew As DataRow
        Dim TBKT_CC As Double
        Dim SL_Diem_KT As Integer

        Dim Hoc_ky, Row_Tim As Integer
        Dim Nam_hoc As String
        Dim TP As Integer, ID_sv As String
        Dim ID_thanh_phan As Integer
        Dim I As Integer
        Dim Diem_CC_Dat, Mon_chua_du_Diem_CC As Boolean
        Dim Kiem_Tra_So_Diem_kiem_tra As Boolean
        Dim So_Diem_Kiem_Tra As Integer
        Dim SoDiemTP As Integer
        Dim TBTP As Double
        Dim ChiTietDiemTP As String
        Dim SoDiemThanhPhan As Integer
        Dim DanhSachDiemTP As String

        ' Runs before the loop, so every threshold and Active flag read below is read after it.
        Call Doc_tham_so_he_thong()

        ' Works on a copy of the student table. Output rows are new rows in dtNew, at most one per
        ' student, with the same columns as the eligible list.
        dt = mdtDanhSachSinhVien.Copy
        dtNew = New DataTable
        dtNew.Columns.Add("Chon", GetType(Boolean))
        dtNew.Columns.Add("ID_sv", GetType(String))
        dtNew.Columns.Add("Ma_sv", GetType(String))
        dtNew.Columns.Add("Ho_ten", GetType(String))
        dtNew.Columns.Add("Ngay_sinh", GetType(Date))
        dtNew.Columns.Add("Ten_lop", GetType(String))
        dtNew.Columns.Add("ID_mon", GetType(Integer))
        dtNew.Columns.Add("Hoc_ky", GetType(Integer))
        dtNew.Columns.Add("Nam_hoc", GetType(String))
        dtNew.Columns.Add("Ly_do", GetType(String))

        For I = 0 To dt.Rows.Count - 1
            drNew = dtNew.NewRow
            TBKT_CC = 0
            SL_Diem_KT = 0
            TBTP = 0
            ' Hoc_ky and Nam_hoc stay 0 and "" for every student. They are passed into each
            ' component lookup and written into the output row.
            Hoc_ky = 0 : Nam_hoc = ""
            ' Looks up the student's score record for ID_mon. A negative index means there is no
            ' record, and such a student is listed at once with the missing-component reason.
            Row_Tim = Tim_idx(dt.Rows(I).Item("ID_sv"), ID_mon)
            If Row_Tim < 0 Then
                drNew("Chon") = False
                drNew("ID_SV") = dt.Rows(I).Item("ID_SV")
                drNew("Ma_sv") = dt.Rows(I).Item("Ma_sv")
                drNew("Ho_ten") = dt.Rows(I).Item("Ho_ten")
                drNew("Ngay_sinh") = dt.Rows(I).Item("Ngay_sinh")
                drNew("Ten_lop") = dt.Rows(I).Item("Ten_lop")
                drNew("ID_mon") = ID_mon
                drNew("Hoc_ky") = Hoc_ky
                drNew("Nam_hoc") = Nam_hoc
                drNew("Ly_do") = "Chưa có điểm TP"
                dtNew.Rows.Add(drNew)
            Else
                Dim DiemSV As TELVILIODiem
                DiemSV = arrDiem(Row_Tim)
                If SL_Diem_KT = 0 Then SL_Diem_KT = 1
                TBTP = Math.Round(TBTP / SL_Diem_KT, 2)
                ' Per-student flags and accumulators are reset here so that one student's scores
                ' never carry into the next student.
                Diem_CC_Dat = False : Kiem_Tra_So_Diem_kiem_tra = False : Mon_chua_du_Diem_CC = False
                So_Diem_Kiem_Tra = 0
                SoDiemThanhPhan = 0
                TBKT_CC = 0
                SL_Diem_KT = 0
                SoDiemTP = 0
                ChiTietDiemTP = ""
                Dim K As Integer
                Dim DuDiemTP As Boolean = False
                For K = 0 To dsThanhPhanDiem.Count - 1
                    If dsThanhPhanDiem.TELVILIOThanhPhanDiem(K).Checked Then
                        ID_thanh_phan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(K).ID_thanh_phan
                        ' TP is the index of this component's score in the student's record. A
                        ' negative value means there is no score, and the component is skipped.
                        TP = DiemSV.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
                        If TP >= 0 Then
                            DuDiemTP = True
                            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(K).Chuyen_can = False Then
                                ' Non-attendance components add score times weight Ty_le to
                                ' TBKT_CC and the weight to SL_Diem_KT, forming a weighted average
                                ' after the loop.
                                TBKT_CC += DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem * DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Ty_le
                                SL_Diem_KT += DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Ty_le
                                ' A single test score below the threshold only sets a flag here.
                                ' The reason text is decided by the average checked after the
                                ' loop.
                                If Diem_kiem_tra_bo_phan_dat_Active AndAlso DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem < Diem_kiem_tra_bo_phan_dat Then
                                    Kiem_Tra_So_Diem_kiem_tra = True
                                    If ChiTietDiemTP = "" Then
                                        ChiTietDiemTP = DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem & "*" & DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Ty_le
                                    Else
                                        ChiTietDiemTP &= "+" & DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem & "*" & DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Ty_le
                                    End If
                                Else
                                    So_Diem_Kiem_Tra += 1
                                End If

                            Else
                                ' An attendance component fails at 0, and, as in the eligible list,
                                ' below Diem_chuyen_can_dat while that threshold is Active.
                                If DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem = 0 OrElse (Diem_chuyen_can_dat_Active AndAlso DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem < Diem_chuyen_can_dat) Then
                                    Diem_CC_Dat = True
                                End If

                            End If
                            ' This counter and Mon_chua_du_Diem_CC, like DuDiemTP, all mark that
                            ' at least one checked component had a score.
                            SoDiemThanhPhan += 1
                            Mon_chua_du_Diem_CC = True
                        End If
                    End If
                Next

                ' The weighted test average, held to Diem_kiem_tra_bo_phan_dat as in the eligible list.
                If SL_Diem_KT > 0 Then
                    ' Example: a score of 6 with weight 1 and a score of 4 with weight 2 give 14 /
                    ' 3 = 4.67, rounded to 4.7. With no scored test component, SL_Diem_KT stays 0
                    ' and TBTP stays 0, so an Active threshold above 0 fails it.
                    TBTP = Math.Round(TBKT_CC / SL_Diem_KT, 1)
                End If
                DanhSachDiemTP = ""
                If Diem_kiem_tra_bo_phan_dat_Active AndAlso TBTP < Diem_kiem_tra_bo_phan_dat Then
                    DanhSachDiemTP = "Điểm X không đạt: " & TBTP
                End If
                ' When both checks fail, the text reads "1.Điểm CC không đạt - 2.Điểm X không đạt:
                ' 4.7". Below, only whether this text is empty matters, because Ly_do is set to
                ' "MTC".
                If Diem_CC_Dat Then
                    If DanhSachDiemTP = "" Then
                        DanhSachDiemTP = "Điểm CC không đạt"
                    Else
                        DanhSachDiemTP = "1.Điểm CC không đạt - 2." & DanhSachDiemTP
                    End If
                End If

                ' A student gets "MTC" when some checked component has a score and the
                ' attendance or the test average fails above.
                If DuDiemTP And DanhSachDiemTP <> "" Then
                    drNew("Chon") = False
                    drNew("ID_SV") = dt.Rows(I).Item("ID_SV")
                    drNew("Ma_sv") = dt.Rows(I).Item("Ma_sv")
                    drNew("Ho_ten") = dt.Rows(I).Item("Ho_ten")
                    drNew("Ngay_sinh") = dt.Rows(I).Item("Ngay_sinh")
                    drNew("Ten_lop") = dt.Rows(I).Item("Ten_lop")
                    drNew("ID_mon") = ID_mon
                    drNew("Hoc_ky") = Hoc_ky
                    drNew("Nam_hoc") = Nam_hoc
                    drNew("Ly_do") = "MTC"
                    dtNew.Rows.Add(drNew)
                ElseIf Not Mon_chua_du_Diem_CC Then
                    drNew("Chon") = False
                    drNew("ID_SV") = dt.Rows(I).Item("ID_SV")
                    drNew("Ma_sv") = dt.Rows(I).Item("Ma_sv")
                    drNew("Ho_ten") = dt.Rows(I).Item("Ho_ten")
                    drNew("Ngay_sinh") = dt.Rows(I).Item("Ngay_sinh")
                    drNew("Ten_lop") = dt.Rows(I).Item("Ten_lop")
                    drNew("ID_mon") = ID_mon
                    drNew("Hoc_ky") = Hoc_ky
                    drNew("Nam_hoc") = Nam_hoc
                    drNew("Ly_do") = "Chưa có điểm TP"
                    dtNew.Rows.Add(drNew)
                End If
            End If
        Next

        ' The filter applies only to DefaultView. Every row added here already has a non-empty
        ' Ly_do, so the view and the table hold the same rows.
        dtNew.DefaultView.RowFilter = "Ly_do<>''"
        Return dtNew
    End Function

    ''' <summary>
    ''' Returns students who have a record for ID_mon, at least one scored checked component, and no
    ''' failed attendance or test-average check. It mirrors the ineligible list, but its component
    ''' lookups always pass False and it adds no row for a student without a record.
    ''' </summary>
    Public Function DanhSachDuDieuKienDuThi_TheoHocTap(ByVal ID_mon As Integer) As DataTable
        Dim dt, dtNew As DataTable
        Dim dr, drNew As DataRow
        Dim TBKT_CC As Double
        Dim SL_Diem_KT As Integer
        Dim Hoc_ky, Row_Tim As Integer
        Dim Nam_hoc As String
        Dim TP As Integer, ID_sv As String
        Dim ID_thanh_phan As Integer

        Dim I As Integer
        Dim Diem_CC_Dat, Mon_chua_du_Diem_CC As Boolean
        Dim Kiem_Tra_So_Diem_kiem_tra As Boolean
        Dim So_Diem_Kiem_Tra As Integer
        Dim SoDiemTP As Integer
        Dim TBTP As Double
        Dim ChiTietDiemTP As String
        Dim SoDiemThanhPhan As Integer
        Dim DanhSachDiemTP As String


        Call Doc_tham_so_he_thong()

        dt = mdtDanhSachSinhVien.Copy
        dtNew = New DataTable
        dtNew.Columns.Add("Chon", GetType(Boolean))
        dtNew.Columns.Add("ID_sv", GetType(String))
        dtNew.Columns.Add("Ma_sv", GetType(String))
        dtNew.Columns.Add("Ho_ten", GetType(String))
        dtNew.Columns.Add("Ngay_sinh", GetType(Date))
        dtNew.Columns.Add("Ten_lop", GetType(String))
        dtNew.Columns.Add("ID_mon", GetType(Integer))
        dtNew.Columns.Add("Hoc_ky", GetType(Integer))
        dtNew.Columns.Add("Nam_hoc", GetType(String))
        dtNew.Columns.Add("Ly_do", GetType(String))

        For I = 0 To dt.Rows.Count - 1
            drNew = dtNew.NewRow
            TBKT_CC = 0
            SL_Diem_KT = 0
            TBTP = 0
            Hoc_ky = 0 : Nam_hoc = ""
            Row_Tim = Tim_idx(dt.Rows(I).Item("ID_sv"), ID_mon)
            ' A student with no record for ID_mon is skipped here instead of being listed.
            If Row_Tim < 0 Then
            Else
                Dim DiemSV As TELVILIODiem
                DiemSV = arrDiem(Row_Tim)
                If SL_Diem_KT = 0 Then SL_Diem_KT = 1
                TBTP = Math.Round(TBTP / SL_Diem_KT, 2)
                Diem_CC_Dat = False : Kiem_Tra_So_Diem_kiem_tra = False : Mon_chua_du_Diem_CC = False
                So_Diem_Kiem_Tra = 0
                SoDiemThanhPhan = 0
                TBKT_CC = 0
                SL_Diem_KT = 0
                ChiTietDiemTP = ""

                For K As Integer = 0 To dsThanhPhanDiem.Count - 1
                    If dsThanhPhanDiem.TELVILIOThanhPhanDiem(K).Checked Then
                        ID_thanh_phan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(K).ID_thanh_phan
                        ' Passes False where the ineligible list passes its Ky_phu argument.
                        TP = DiemSV.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, False)
                        If TP >= 0 Then
                            ' Set as soon as any checked component has a score. A row needs this
                            ' flag together with an empty failure text.
                            Mon_chua_du_Diem_CC = True
                            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(K).Chuyen_can = False Then
                                TBKT_CC += DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem * DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Ty_le
                                SL_Diem_KT += DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Ty_le
                                If Diem_kiem_tra_bo_phan_dat_Active AndAlso DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem < Diem_kiem_tra_bo_phan_dat Then
                                    Kiem_Tra_So_Diem_kiem_tra = True
                                End If
                                ' ChiTietDiemTP records each test score and its weight as
                                ' "score*weight", joined by "+", for example 6*1+4*2.
                                If ChiTietDiemTP = "" Then
                                    ChiTietDiemTP = DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem & "*" & DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Ty_le
                                Else
                                    ChiTietDiemTP &= "+" & DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem & "*" & DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Ty_le
                                End If


                            Else
                                ' Attendance fails only through the Active threshold here. Unlike
                                ' the ineligible list, a score of 0 on its own does not set
                                ' Diem_CC_Dat.
                                If Diem_chuyen_can_dat_Active AndAlso DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(TP).Diem < Diem_chuyen_can_dat Then
                                    Diem_CC_Dat = True
                                End If
                            End If
                        End If
                    End If
                Next

                If SL_Diem_KT > 0 Then
                    ' Uses the same weighted average as the ineligible list, rounded to one
                    ' decimal. With no scored test component, TBTP stays 0.
                    TBTP = Math.Round(TBKT_CC / SL_Diem_KT, 1)
                End If

                DanhSachDiemTP = ""
                If Diem_kiem_tra_bo_phan_dat_Active AndAlso TBTP < Diem_kiem_tra_bo_phan_dat Then
                    ' Example: an average of 4.7 from scores 6*1 and 4*2 gives "Điểm X không đạt:
                    ' 4.7 chi tiết: 6*1+4*2".
                    DanhSachDiemTP = "Điểm X không đạt: " & TBTP & " chi tiết: " & ChiTietDiemTP
                End If

                If Diem_CC_Dat Then
                    If DanhSachDiemTP = "" Then
                        DanhSachDiemTP = "Điểm CC không đạt"
                    Else
                        DanhSachDiemTP = "1.Điểm CC không đạt - 2." & DanhSachDiemTP
                    End If
                End If

                ' Rows are added only when the failure text is empty. Ly_do is therefore always ""
                ' here, and the RowFilter below keeps every added row.
                If Mon_chua_du_Diem_CC And DanhSachDiemTP = "" Then
                    drNew("Chon") = False
                    drNew("ID_SV") = dt.Rows(I).Item("ID_SV")
                    drNew("Ma_sv") = dt.Rows(I).Item("Ma_sv")
                    drNew("Ho_ten") = dt.Rows(I).Item("Ho_ten")
                    drNew("Ngay_sinh") = dt.Rows(I).Item("Ngay_sinh")
                    drNew("Ten_lop") = dt.Rows(I).Item("Ten_lop")
                    drNew("ID_mon") = ID_mon
                    drNew("Hoc_ky") = Hoc_ky
                    drNew("Nam_hoc") = Nam_hoc
                    drNew("Ly_do") = DanhSachDiemTP
                    dtNew.Rows.Add(drNew)
                End If
            End If
        Next
        dtNew.DefaultView.RowFilter = "Ly_do=''"
        Return dtNew
    End Function

#End Region


#Region "Bang tong ket diem"

    ''' <summary>
    ''' Returns a one-row table for student ID_sv. It holds a credit-weighted cumulative average
    ''' over the subjects whose best letter grade passes TichLuy, its ranking from dsXepHangHocLuc,
    ''' the year of study from the accumulated credits, and counts from Hoc_lai, Thi_lai_SauLan1 and
    ''' the grade-pending test. Hoc_ky and Nam_hoc feed only the last two counts; the average uses
    ''' every term.
    ''' </summary>
    Public Function BangTongKetDiemSinhVien(ByVal ID_sv As String, ByVal Ky_thu As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim dt As DataTable
        Dim dr As DataRow
        Dim TBCHT As Double
        Dim Xep_hang_hoc_luc As Integer
        Dim Xep_hang_hoc_luc_text As String

        Dim I, ID_mon, Idx_sv As Integer

        Dim Diem_chu As String
        Dim TPBC_Tich_luy As Double, So_hoc_trinh_tich_luy As Integer
        Dim So_mon_hoc_Lai, So_mon_thi_lai, So_mon_cho_diem As Integer

        Call Doc_thamso_hethong()

        dt = New DataTable
        dt.Columns.Add("ID_xep_hang_hoc_luc", GetType(Integer))
        dt.Columns.Add("Xep_hang_hoc_luc", GetType(String))
        dt.Columns.Add("TBC_tich_luy", GetType(Double))
        dt.Columns.Add("So_hoc_trinh_tich_luy", GetType(Integer))
        dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
        dt.Columns.Add("So_mon_cho_diem", GetType(Integer))
        dt.Columns.Add("Nam_thu", GetType(Integer))


        TPBC_Tich_luy = 0 : So_hoc_trinh_tich_luy = 0
        So_mon_hoc_Lai = 0 : So_mon_thi_lai = 0 : So_mon_cho_diem = 0
        TBCHT = 0 : Xep_hang_hoc_luc = 0 : Xep_hang_hoc_luc_text = "" : So_hoc_trinh_tich_luy = 0
        Dim dr_So_Tin_chi As DataRow
        dr_So_Tin_chi = dt.NewRow
        For I = 0 To dsMonHoc.Count - 1
            ' Only subjects counted in the average and planned up to term Ky_thu of the programme.
            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I).Khong_tinh_TBCHT = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I).Ky_thu <= Ky_thu Then
                ' ID_mon comes from casting the programme entry to TELVILIOMonHoc. Tim_idx then
                ' finds the student's record, and a subject without one adds nothing.
                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).ID_mon
                Idx_sv = Tim_idx(ID_sv, ID_mon)
                If Idx_sv >= 0 Then
                    Dim DiemSV As TELVILIODiem = arrDiem(Idx_sv)

                    Diem_chu = DiemSV.dsDiemThi.Diem_chu_max(0, "")
                    ' Adds score times So_hoc_trinh, and the credits, only for accumulated
                    ' letters. Example: 7 on 3 credits and 5.5 on 2 credits give 21 + 11 = 32 over
                    ' 5 credits, an average of 6.4.
                    If dsDiemQuyDoi.TichLuy(Diem_chu) Then
                        TPBC_Tich_luy += DiemSV.dsDiemThi.Diem_so_max(0, "") * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I).So_hoc_trinh
                        So_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I).So_hoc_trinh
                    End If
                    ' These counters cover every subject that passed the filter, whether or not it
                    ' was accumulated.
                    If DiemSV.Hoc_lai(So_lan_thi_lai) Then So_mon_hoc_Lai += 1
                    If DiemSV.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, False) Then So_mon_thi_lai += 1
                    ' Uses Or, so all three checks are evaluated. A subject counts when its best
                    ' TBCMH is -1, or when its best letter for Hoc_ky and Nam_hoc is "X" or "I".
                    If DiemSV.dsDiemThi.TBCMH_max(0, "") = -1 Or DiemSV.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc) = "X" Or DiemSV.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc) = "I" Then So_mon_cho_diem += 1
                End If
            End If
        Next
        If So_hoc_trinh_tich_luy > 0 Then
            ' The tiny addend lifts exact midpoints, because Math.Round rounds halves to even by
            ' default. For example, 6.25 to one decimal gives 6.2, but 6.250001 gives 6.3. Ranking
            ' uses the rounded average, and the year of study uses the credit total.
            TBCHT = Math.Round(TPBC_Tich_luy / So_hoc_trinh_tich_luy + 0.000001, LamTron_Diem_TongHop)
            dr_So_Tin_chi("TBC_tich_luy") = TBCHT
            dr_So_Tin_chi("ID_xep_hang_hoc_luc") = dsXepHangHocLuc.IDXepHangHocLuc(TBCHT)
            dr_So_Tin_chi("Xep_hang_hoc_luc") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCHT)
            dr_So_Tin_chi("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_tich_luy)
            dr_So_Tin_chi("So_hoc_trinh_tich_luy") = So_hoc_trinh_tich_luy
        Else
            ' With no accumulated credits, fixed defaults are written instead of dividing by zero.
            ' The -1 becomes text in the String column Xep_hang_hoc_luc.
            dr_So_Tin_chi("TBC_tich_luy") = 0
            dr_So_Tin_chi("ID_xep_hang_hoc_luc") = 0
            dr_So_Tin_chi("Xep_hang_hoc_luc") = -1
            dr_So_Tin_chi("Nam_thu") = 1
            dr_So_Tin_chi("So_hoc_trinh_tich_luy") = 0
        End If

        dr_So_Tin_chi("So_mon_hoc_lai") = So_mon_hoc_Lai
        dr_So_Tin_chi("So_mon_thi_lai") = So_mon_thi_lai
        dr_So_Tin_chi("So_mon_cho_diem") = So_mon_cho_diem
        ' dr_So_Tin_chi is the only row added, so callers always receive exactly one row.
        dt.Rows.Add(dr_So_Tin_chi)
        Return dt
    End Function

    ''' <summary>
    ''' Builds the transcript for ID_sv, with one row per programme subject that has a record. With
    ''' Hoc_ky 0 and Nam_hoc "", every such subject is listed with combined minimum and maximum
    ''' values. Hoc_ky 0 with a year keeps the records of that year. Both set keeps records whose
    ''' considered term and year match. A nonzero term with Nam_hoc "" matches no branch, so the
    ''' table stays empty.
    ''' </summary>
    Public Function BangDiemSinhVien(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable

        ' Any exception inside is caught without handling, and the function then returns Nothing,
        ' so callers must allow for that result.
        Try
            Call Doc_thamso_hethong()
            Dim dtBangDiem As New DataTable
            Dim I, ID_mon, Idx As Integer
            Dim dr As DataRow
            Dim Diem_chu As String

            dtBangDiem.Columns.Add("ID_mon", GetType(Integer))
            dtBangDiem.Columns.Add("Ky_hieu", GetType(String))
            dtBangDiem.Columns.Add("Ten_mon", GetType(String))
            dtBangDiem.Columns.Add("So_hoc_trinh", GetType(Double))
            dtBangDiem.Columns.Add("TBCMH1", GetType(Double))
            dtBangDiem.Columns.Add("TBCMH_2Lan", GetType(String))
            dtBangDiem.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
            dtBangDiem.Columns.Add("TBCMH", GetType(Double))
            dtBangDiem.Columns.Add("Diem_chu", GetType(String))
            dtBangDiem.Columns.Add("Hoc_lai", GetType(Boolean))
            dtBangDiem.Columns.Add("Tich_luy", GetType(Boolean))


            ' Together with the call above, this runs before the loop reads Lam_tron_TBCMH and
            ' So_lan_thi_lai.
            Call Doc_tham_so_he_thong()


            For I = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).ID_mon
                ' Tim_idx_Diem_Max picks the student's record for ID_mon. A negative index skips
                ' the subject.
                Idx = Tim_idx_Diem_Max(ID_sv, ID_mon)
                ' Sorting on ID_mon lets DefaultView.Find detect an existing row, so a subject
                ' that appears twice in dsMonHoc yields only one row.
                dtBangDiem.DefaultView.Sort = "ID_mon"
                If Idx >= 0 AndAlso dtBangDiem.DefaultView.Find(ID_mon) < 0 Then
                    If Hoc_ky = 0 And Nam_hoc = "" Then
                        If ID_mon = 28 Then
                            ID_mon = 28
                        End If
                        Dim DiemSV As TELVILIODiem = arrDiem(Idx)
                        Diem_chu = DiemSV.dsDiemThi.Diem_chu_max_TongHop(0, "", 0)
                        dr = dtBangDiem.NewRow
                        dr("ID_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).ID_mon
                        dr("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).Ky_hieu
                        dr("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).Ten_mon
                        dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I).So_hoc_trinh
                        ' IIf evaluates both branches. When the combined minimum and maximum
                        ' differ, the text is "min-max", for example 4.5 and 6 give "4.5-6" in the
                        ' current culture's number format; otherwise only the minimum is shown.
                        ' The 0.00001 addend lifts midpoints before rounding to Lam_tron_TBCMH.
                        dr("TBCMH_2Lan") = IIf(DiemSV.dsDiemThi.TBCMH_max_TongHop(0, "", 0) <> DiemSV.dsDiemThi.TBCMH_min_TongHop(), Math.Round(DiemSV.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH) & "-" & Math.Round(DiemSV.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH), Math.Round(DiemSV.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH))
                        dr("TBCMH_2Lan_DiemChu") = IIf(DiemSV.dsDiemThi.TBCMH_max_TongHop(0, "", 0) <> DiemSV.dsDiemThi.TBCMH_min_TongHop(), DiemSV.dsDiemThi.Diem_chu_min_TongHop() & "-" & DiemSV.dsDiemThi.Diem_chu_max_TongHop(0, "", 0), DiemSV.dsDiemThi.Diem_chu_min_TongHop())
                        dr("TBCMH1") = Math.Round(DiemSV.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH)
                        dr("TBCMH") = Math.Round(DiemSV.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH)
                        ' Diem_chu is recomputed from the rounded TBCMH, replacing the value read
                        ' above, and Tich_luy follows from that letter.
                        Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(dr("TBCMH"))
                        dr("Diem_chu") = Diem_chu
                        dr("Hoc_lai") = DiemSV.Hoc_lai(So_lan_thi_lai)
                        dr("Tich_luy") = dsDiemQuyDoi.TichLuy(Diem_chu)
                        dtBangDiem.Rows.Add(dr)
                    End If
                    If Hoc_ky = 0 And Nam_hoc <> "" Then
                        Dim DiemSV As TELVILIODiem = arrDiem(Idx)
                        ' This mode compares the record's own Nam_hoc, not the years of its exam
                        ' entries.
                        If DiemSV.Nam_hoc = Nam_hoc Then
                            Diem_chu = DiemSV.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                            dr = dtBangDiem.NewRow
                            dr("ID_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).ID_mon
                            dr("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).Ky_hieu
                            dr("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).Ten_mon
                            dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I).So_hoc_trinh
                            ' TBCMH1 uses the term and year of exam entry 0. The text uses Hoc_ky
                            ' and Nam_hoc, and when there is no second attempt above 0 it uses the
                            ' record's own term and year.
                            dr("TBCMH1") = Math.Round(DiemSV.dsDiemThi.TBCMH_lan(1, DiemSV.dsDiemThi.TELVILIODiemThi(0).Hoc_ky_thi, DiemSV.dsDiemThi.TELVILIODiemThi(0).Nam_hoc_thi, False), Lam_tron_TBCMH)
                            dr("TBCMH_2Lan") = IIf(DiemSV.dsDiemThi.TBCMH_lan(2, Hoc_ky, Nam_hoc, False) > 0, Math.Round(DiemSV.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH) & "-" & Math.Round(DiemSV.dsDiemThi.TBCMH_lan(2, Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH), Math.Round(DiemSV.dsDiemThi.TBCMH_lan(1, DiemSV.Hoc_ky, DiemSV.Nam_hoc, False) + 0.00001, Lam_tron_TBCMH))
                            dr("TBCMH_2Lan_DiemChu") = IIf(DiemSV.dsDiemThi.TBCMH_lan(2, Hoc_ky, Nam_hoc, False) > 0, DiemSV.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, False) & "-" & DiemSV.dsDiemThi.Diem_chu_lan(2, Hoc_ky, Nam_hoc, False), DiemSV.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, False))
                            ' TBCMH is the best average over all terms, (0, ""), not limited to
                            ' the chosen year.
                            dr("TBCMH") = Math.Round(DiemSV.dsDiemThi.TBCMH_max(0, "") + 0.00001, Lam_tron_TBCMH)
                            Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(dr("TBCMH"))
                            dr("Diem_chu") = Diem_chu
                            dr("Hoc_lai") = DiemSV.Hoc_lai(So_lan_thi_lai)
                            dr("Tich_luy") = dsDiemQuyDoi.TichLuy(Diem_chu)
                            dtBangDiem.Rows.Add(dr)
                        End If
                    End If
                    If Hoc_ky <> 0 And Nam_hoc <> "" Then
                        Dim DiemSV As TELVILIODiem = arrDiem(Idx)
                        ' This mode keeps a subject only when Nam_hoc_xet and Hoc_ky_xet for the
                        ' requested term return that same year and term.
                        If DiemSV.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_hoc) = Nam_hoc AndAlso DiemSV.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_hoc) = Hoc_ky Then
                            Diem_chu = DiemSV.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                            dr = dtBangDiem.NewRow
                            dr("ID_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).ID_mon
                            dr("Ky_hieu") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).Ky_hieu
                            dr("Ten_mon") = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I), TELVILIOMonHoc).Ten_mon
                            dr("So_hoc_trinh") = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(I).So_hoc_trinh
                            dr("TBCMH1") = Math.Round(DiemSV.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                            ' A second-attempt average above 0 gives "first-second". Otherwise
                            ' only the first-attempt average is shown.
                            dr("TBCMH_2Lan") = IIf(DiemSV.dsDiemThi.TBCMH_lan(2, Hoc_ky, Nam_hoc, False) > 0, Math.Round(DiemSV.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH) & "-" & Math.Round(DiemSV.dsDiemThi.TBCMH_lan(2, Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH), Math.Round(DiemSV.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, False) + 0.00001, Lam_tron_TBCMH))
                            dr("TBCMH_2Lan_DiemChu") = IIf(DiemSV.dsDiemThi.TBCMH_lan(2, Hoc_ky, Nam_hoc, False) > 0, DiemSV.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, False) & "-" & DiemSV.dsDiemThi.Diem_chu_lan(2, Hoc_ky, Nam_hoc, False), DiemSV.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, False))
                            dr("TBCMH") = Math.Round(DiemSV.dsDiemThi.TBCMH_max(0, "") + 0.00001, Lam_tron_TBCMH)
                            Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(dr("TBCMH"))
                            dr("Diem_chu") = Diem_chu
                            dr("Hoc_lai") = DiemSV.Hoc_lai(So_lan_thi_lai)
                            dr("Tich_luy") = dsDiemQuyDoi.TichLuy(Diem_chu)
                            dtBangDiem.Rows.Add(dr)
                        End If
                    End If
                End If

            Next
            ' The returned view disallows delete, edit and new rows, while the table itself
            ' remains writable.
            dtBangDiem.DefaultView.AllowDelete = False
            dtBangDiem.DefaultView.AllowEdit = False
            dtBangDiem.DefaultView.AllowNew = False
            Return dtBangDiem
        Catch ex As Exception

        End Try
    End Function
#End Region

End Class
End Namespace
