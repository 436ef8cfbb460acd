' Builds per-student score summaries and a list of students given a reason in Ly_do. It works over
' state held by the Diem_Bussines partial class: the course list dsMonHoc, the TELVILIODiem
' objects in arrDiem (found through Tim_idx or Tim_idx_Diem_Max), lookup tables such as
' dsXepHangTotNghiep and dsXepHangHocLuc, and settings read after Doc_thamso_hethong or
' Doc_tham_so_he_thong runs. The two summary functions walk every course, weight each score by the
' course's So_hoc_trinh, and return a one-row DataTable of rounded averages, ranks and counts.
' HienThi_TELVILIODiem_ThanhPhan appends component scores to arrDiem, which
' DanhSachKhongDuDieuKienDuThi then tests against configured thresholds. The summary and list
' functions only read arrDiem, so a course counts only if its entry is already there.
Imports TELVILIO.Objects
Imports TELVILIO.Utilities.Functions
Imports TELVILIO.Utilities.Conversions
Imports TELVILIO.DataAccess
Imports TELVILIO.DataAccess.SQLConnection
Imports TELVILIO.Utilities.Excel
Imports Newtonsoft
Imports Newtonsoft.Json

Namespace Bussines
    Partial Public Class Diem_Bussines

        'Tham số hệ thống

        'Chuyên cần, giữa kỳ

        Public Function BangTongKetDiemSinhVien_TotNghiep(ByVal ID_sv As String) As DataTable
            ' Summarises one student's results over every course in dsMonHoc into a single-row
            ' table. Doc_thamso_hethong runs first, so class-level settings read below, such as
            ' So_lan_thi_lai and LamTron_Diem_TongHop, are read only after it has run.
            Doc_thamso_hethong()
            Dim dt As New DataTable
            dt.Columns.Add("ID_xep_hang_hoc_luc", GetType(Integer))
            dt.Columns.Add("Xep_hang_hoc_luc", GetType(String))

            dt.Columns.Add("TBC_tich_luy", GetType(Double))
            dt.Columns.Add("So_hoc_trinh_tich_luy", GetType(Integer))

            dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
            dt.Columns.Add("So_mon_thi_lai", GetType(Integer))
            dt.Columns.Add("So_mon_cho_diem", GetType(Integer))

            dt.Columns.Add("Nam_thu", GetType(Integer))
            Dim idx_v As Integer, ID As Integer
            Dim Diem_chu_max As String
            Dim TongDiem As Double
            Dim TBCTL As Double

            Dim So_mon_hoc_lai As Integer
            Dim So_mon_thi_lai As Integer
            Dim So_mon_cho_diem As Integer
            Dim So_hoc_trinh_tich_luy As Integer
            'xep loai hoc tap:

            Dim dr As DataRow
            dr = dt.NewRow
            ' Courses flagged Khong_tinh_TBCHT are passed over. A course with no arrDiem entry
            ' (Tim_idx below 0) adds nothing to any sum or count.
            For i As Integer = 0 To dsMonHoc.Count - 1
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                    ' CType throws if an entry of dsMonHoc cannot be cast to TELVILIOMonHoc, so
                    ' every entry must be of that type.
                    ID = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), Objects.TELVILIOMonHoc).ID_mon
                    idx_v = Tim_idx(ID_sv, ID)
                    If idx_v >= 0 Then
                        Dim dsv As TELVILIODiem = CType(arrDiem(idx_v), TELVILIODiem)
                        'chỉ tính trung bình nếu điểm chữ theo bảng TELVILIODiemQuyDoi được tích lũy
                        Diem_chu_max = dsv.dsDiemThi.Diem_chu_max(dsv.dsDiemThi.Hoc_ky_thi, dsv.dsDiemThi.Nam_hoc_thi)
                        ' The letter grade from the exam term (Hoc_ky_thi, Nam_hoc_thi), checked
                        ' with dsDiemQuyDoi.TichLuy, decides whether the course counts. The number
                        ' added is the overall Diem_so_max(0, "") weighted by So_hoc_trinh.
                        ' Example: 3.0 on 3 credits and 2.0 on 2 credits give TongDiem 13 over 5
                        ' credits.
                        If dsDiemQuyDoi.TichLuy(Diem_chu_max) = True Then
                            TongDiem += dsv.dsDiemThi.Diem_so_max(0, "") * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            So_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                        End If
                        ' The three counters below are updated for every course with a score
                        ' entry, whether or not it passed the TichLuy check above.
                        If dsv.Hoc_lai(So_lan_thi_lai) = True Then So_mon_hoc_lai += 1
                        If dsv.Thi_lai_SauLan1(dsv.dsDiemThi.Hoc_ky_thi, dsv.dsDiemThi.Nam_hoc_thi, 2, False) = True Then So_mon_thi_lai += 1
                        ' Or does not short-circuit, so all three lookups run. A course counts
                        ' here when its TBCMH_max is -1.0 or its letter grade is "X" or "I".
                        If dsv.dsDiemThi.TBCMH_max(0, "") = -1.0R Or dsv.dsDiemThi.Diem_chu_max(0, "") = "X" Or dsv.dsDiemThi.Diem_chu_max(0, "") = "I" Then So_mon_cho_diem += 1
                    End If
                Else
                    ID = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), Objects.TELVILIOMonHoc).ID_mon
                End If
            Next
            ' With no counted credits the division is skipped and fixed defaults are written, so
            ' TBC_tich_luy is 0 and Nam_thu is 1.
            If So_hoc_trinh_tich_luy > 0 Then
                ' Math.Round uses banker's rounding by default, and the tiny addend pushes exact
                ' midpoints upward. With 2 digits, 13/5 = 2.6 stays 2.6, while a quotient of 2.125
                ' becomes 2.125001 and rounds to 2.13 rather than 2.12.
                TBCTL = Math.Round(TongDiem / So_hoc_trinh_tich_luy + 0.000001, LamTron_Diem_TongHop)
                dr("TBC_tich_luy") = TBCTL
                ' Both the rank ID and its text come from dsXepHangTotNghiep with the same
                ' average. Nam_thu is derived from the credit total, not from the average.
                dr("ID_xep_hang_hoc_luc") = dsXepHangTotNghiep.ID_XepHangTotNghiep(TBCTL, False)
                dr("Xep_hang_hoc_luc") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCTL, False)
                dr("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_tich_luy)
                dr("So_hoc_trinh_tich_luy") = So_hoc_trinh_tich_luy
            Else
                dr("TBC_tich_luy") = 0
                dr("ID_xep_hang_hoc_luc") = 0
                dr("Xep_hang_hoc_luc") = -1
                dr("Nam_thu") = 1
                dr("So_hoc_trinh_tich_luy") = 0
            End If
            dr("So_mon_hoc_lai") = So_mon_hoc_lai
            dr("So_mon_thi_lai") = So_mon_thi_lai
            dr("So_mon_cho_diem") = So_mon_cho_diem
            ' The returned table always holds exactly one row, whatever the course data.
            dt.Rows.Add(dr)
            Return dt
        End Function

        ''' <summary>
        ''' Same shape as BangTongKetDiemSinhVien_TotNghiep, but the scope comes from Hoc_ky and
        ''' Nam_Hoc. (0, "") covers the whole program. (0, year) covers courses whose Nam_hoc equals
        ''' the year. (term &gt; 0, year) covers courses whose Hoc_ky_xet and Nam_hoc_xet match
        ''' both. A positive term with an empty year matches none of the three blocks, so every sum
        ''' stays zero and the default values are returned.
        ''' </summary>
        Public Function BangTongKetDiemSinhVien_TheoKyNamToanKhoaTamThoi(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_Hoc As String) As DataTable
            Doc_thamso_hethong()
            Dim da As New TELVILIO.DataAccess.Diem_DataAccess
            Dim dt As New DataTable
            dt.Columns.Add("ID_xep_hang_hoc_luc", GetType(Integer))
            dt.Columns.Add("Xep_hang_hoc_luc", GetType(String))
            dt.Columns.Add("Xep_hang_hoc_tap", GetType(String))
            dt.Columns.Add("TBC_tich_luy", GetType(Double))
            dt.Columns.Add("So_hoc_trinh_tich_luy", GetType(Double))
            dt.Columns.Add("So_mon_hoc_lai", GetType(Integer))
            dt.Columns.Add("So_mon_thi_lai", GetType(Integer))

            dt.Columns.Add("So_mon_cho_diem", GetType(Integer))
            dt.Columns.Add("Nam_thu", GetType(Integer))
            'sử dung them 2 truong nay, do yeu cau so diem tong ket
            dt.Columns.Add("TBCHT10", GetType(Double))
            dt.Columns.Add("TBCHT4", GetType(Double))

            dt.Columns.Add("Xep_loai_TN", GetType(String))
            dt.Columns.Add("Xep_loai_TN_En", GetType(String))

            Dim idx_v As Integer, ID As Integer
            Dim Diem_chu_max As String
            Dim TongDiem As Double, TongDiemLan1 As Double, TongDiemTL As Double
            Dim TBCTL As Double, TBCTLLan1 As Double

            Dim So_mon_hoc_lai As Integer
            Dim So_mon_thi_lai As Integer
            Dim So_mon_cho_diem As Integer
            ' Credit totals are Double here, unlike the Integer totals in
            ' BangTongKetDiemSinhVien_TotNghiep.
            Dim So_hoc_trinh_tich_luy As Double
            Dim So_hoc_trinh_tich_luyLan1 As Double
            Dim TBCHT4 As Double
            Dim TBCHT10 As Double
            Dim ds_mon_hoc_diem_max_Tinh_Diem As Double = 0 'hoc phan thuc te trong ky, de tinh TBCHT4, TBCHT10. Tong hop trong truong hop khong xet dieu kien.
            'XEP LOAI TOT NGHIEP
            Dim Xep_loai_TN As String

            Dim dr As DataRow
            dr = dt.NewRow
            For i As Integer = 0 To dsMonHoc.Count - 1
                If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then

                    ID = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), Objects.TELVILIOMonHoc).ID_mon
                    ' Scores are located with Tim_idx_Diem_Max rather than Tim_idx.
                    idx_v = Tim_idx_Diem_Max(ID_sv, ID)
                    If idx_v >= 0 Then
                        If Hoc_ky = 0 And Nam_Hoc = "" Then 'toan khoa, gioi han hoc ky
                            ' Counts every course matched in whole-program mode, including those
                            ' left out by the Nhom_tu_chon check just below.
                            ds_mon_hoc_diem_max_Tinh_Diem += 1
                            Dim dsv As TELVILIODiem = CType(arrDiem(idx_v), TELVILIODiem)
                            ' A course is left out of all sums and counters when its score object
                            ' has Tinh_tich_luy False and its Nhom_tu_chon is above 100. The same
                            ' rule repeats in the other two scope blocks.
                            If dsv.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then
                                'ViDuCSDLDaoTao diem tu chon se co them mot mon tu chon queo tinh tich luy. vi du Chu nghia duy vat bien chung, nhung diem lai khong tinh trung binh
                            Else
                                ' Both values get a small addend and are rounded to Lam_tron_TBCMH
                                ' digits before use. For example, a stored 0.99999999 becomes 1.0
                                ' when Lam_tron_TBCMH is 2, and then passes the 1.0 test below.
                                Dim Diem_so_max_Tinh_TBCHT As Double = Math.Round(dsv.dsDiemThi.Diem_so_max_TongHop(0) + 0.00001, Lam_tron_TBCMH)
                                Dim TBCMH_max_Tinh_TBCHT As Double = Math.Round(dsv.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH)
                                'Kiểm tra Mon này di thi hay chưa, nếu chưa ->giữ nguyên
                                If Diem_so_max_Tinh_TBCHT >= 0.0R Then
                                    ' Any score of 0 or more feeds the Lan1 totals used for TBCHT4
                                    ' and TBCHT10. Only scores of at least 1.0 feed TongDiemTL and
                                    ' So_hoc_trinh_tich_luy, and a negative score is left out of
                                    ' both. Example: 0.5 on 3 credits adds 1.5 to TongDiem and 3
                                    ' to So_hoc_trinh_tich_luyLan1, but nothing to
                                    ' So_hoc_trinh_tich_luy.
                                    TongDiem += Diem_so_max_Tinh_TBCHT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    So_hoc_trinh_tich_luyLan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    ' TongDiemLan1 weights the TBCMH value rather than the score,
                                    ' so TBCHT10 and TBCHT4 share one denominator but average
                                    ' different numbers.
                                    TongDiemLan1 += TBCMH_max_Tinh_TBCHT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                                If Diem_so_max_Tinh_TBCHT >= 1.0R Then
                                    TongDiemTL += Diem_so_max_Tinh_TBCHT * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    So_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                End If
                                If dsv.Hoc_lai(So_lan_thi_lai) = True Then So_mon_hoc_lai += 1
                                If dsv.Thi_lai_SauLan1(Hoc_ky, Nam_Hoc, 2, False) = True Then So_mon_thi_lai += 1
                                If dsv.dsDiemThi.TBCMH_max(0, "") = -1.0R Or dsv.dsDiemThi.Diem_chu_max(0, "") = "X" Or dsv.dsDiemThi.Diem_chu_max(0, "") = "I" Then So_mon_cho_diem += 1

                            End If
                        End If
                        If Hoc_ky = 0 And Nam_Hoc <> "" Then 'theo nam hoc, lay tat ca ky
                            ' Repeats the whole-program logic, but reads Diem_so_max and TBCMH_max
                            ' for the given year only. It also requires the score object's own
                            ' Nam_hoc to equal that year.
                            Dim ds_sv As TELVILIODiem = CType(arrDiem(idx_v), TELVILIODiem)
                            If ds_sv.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then

                            Else
                                If ds_sv.Nam_hoc = Nam_Hoc Then
                                    Dim Diem_so_max As Double = ds_sv.dsDiemThi.Diem_so_max(0, Nam_Hoc)
                                    Dim TBCMH_max As Double = ds_sv.dsDiemThi.TBCMH_max(0, Nam_Hoc)
                                    'Kiểm tra Mon này di thi hay chưa, nếu chưa ->giữ nguyên
                                    If Diem_so_max >= 0.0R Then
                                        TongDiem += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        So_hoc_trinh_tich_luyLan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        TongDiemLan1 += TBCMH_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If
                                    If Diem_so_max >= 1.0R Then
                                        TongDiemTL += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        So_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If
                                    If ds_sv.Hoc_lai(So_lan_thi_lai) = True Then So_mon_hoc_lai += 1
                                    If ds_sv.Thi_lai_SauLan1(Hoc_ky, Nam_Hoc, 2, False) = True Then So_mon_thi_lai += 1
                                    ' The -1.0 test still reads TBCMH_max(0, ""), while the letter
                                    ' tests use the requested term and year.
                                    If ds_sv.dsDiemThi.TBCMH_max(0, "") = -1.0R Or ds_sv.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "X" Or ds_sv.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "I" Then So_mon_cho_diem += 1
                                End If
                            End If

                        End If
                        If Hoc_ky > 0 And Nam_Hoc <> "" Then 'theo nam hoc, tung ky
                            Dim ds_sv As TELVILIODiem = CType(arrDiem(idx_v), TELVILIODiem)
                            If ds_sv.Tinh_tich_luy = False And dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Nhom_tu_chon > 100 Then
                            Else
                                ' A course belongs to the requested term only when Hoc_ky_xet and
                                ' Nam_hoc_xet, both asked with that term and year, return exactly
                                ' those values.
                                If ds_sv.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_Hoc) = Hoc_ky AndAlso ds_sv.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_Hoc) = Nam_Hoc Then
                                    Dim Diem_so_max As Double = ds_sv.dsDiemThi.Diem_so_max(Hoc_ky, Nam_Hoc)
                                    Dim TBCMH_max As Double = ds_sv.dsDiemThi.TBCMH_max(Hoc_ky, Nam_Hoc)
                                    'Kiểm tra Mon này di thi hay chưa, nếu chưa ->giữ nguyên
                                    If Diem_so_max >= 0.0R Then
                                        TongDiem += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        So_hoc_trinh_tich_luyLan1 += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        TongDiemLan1 += TBCMH_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If

                                    If Diem_so_max >= 1.0R Then
                                        TongDiemTL += Diem_so_max * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                        So_hoc_trinh_tich_luy += dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                    End If
                                    If ds_sv.Hoc_lai(So_lan_thi_lai) = True Then So_mon_hoc_lai += 1
                                    If ds_sv.Thi_lai_SauLan1(Hoc_ky, Nam_Hoc, 2, False) = True Then So_mon_thi_lai += 1
                                    If ds_sv.dsDiemThi.TBCMH_max(0, "") = -1.0R Or ds_sv.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "X" Or ds_sv.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_Hoc) = "I" Then So_mon_cho_diem += 1
                                End If
                            End If
                        End If
                    End If
                Else
                    ID = CType(dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i), Objects.TELVILIOMonHoc).ID_mon

                End If
            Next
            ' TBCHT4 divides the weighted scores and TBCHT10 the weighted TBCMH values, both by
            ' So_hoc_trinh_tich_luyLan1. With zero there, both variables are 0 and the TBCHT10 and
            ' TBCHT4 columns stay DBNull.
            If So_hoc_trinh_tich_luyLan1 > 0 Then
                'trường hợp chưa thi lại lần 1: TBC = TBC LAN1
                TBCHT4 = Math.Round(TongDiem / So_hoc_trinh_tich_luyLan1 + 0.000001, LamTron_Diem_TongHop)
                TBCHT10 = Math.Round(TongDiemLan1 / So_hoc_trinh_tich_luyLan1 + 0.000001, LamTron_Diem_TongHop)
                dr("TBCHT10") = TBCHT10
                dr("TBCHT4") = TBCHT4
            Else
                TBCHT4 = 0
                TBCHT10 = 0
            End If
            ' TBC_tich_luy uses only courses scored 1.0 or more, so it can differ from TBCHT4.
            ' Scores 0.5 on 2 credits and 3.0 on 3 credits give TBCHT4 (1 + 9) / 5 = 2.0 but
            ' TBC_tich_luy 9 / 3 = 3.0.
            If So_hoc_trinh_tich_luy > 0 Then
                TBCTL = Math.Round(TongDiemTL / So_hoc_trinh_tich_luy + 0.000001, LamTron_Diem_TongHop)
                dr("TBC_tich_luy") = TBCTL
                ' Rank ID and text come from dsXepHangHocLuc. Xep_hang_hoc_tap and Xep_loai_TN are
                ' looked up in dsXepLoaiHocTap and dsXepHangTotNghiep from the same TBCTL.
                dr("ID_xep_hang_hoc_luc") = dsXepHangHocLuc.IDXepHangHocLuc(TBCTL)
                dr("Xep_hang_hoc_luc") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(TBCTL)
                dr("Xep_hang_hoc_tap") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(TBCTL)
                dr("Xep_loai_TN") = dsXepHangTotNghiep.TELVILIOXepHangTotNghiep(TBCTL, False)
                dr("Xep_loai_TN_En") = dsXepHangTotNghiep.XepHangTotNghiep_En(TBCTL, False)
                dr("Nam_thu") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(So_hoc_trinh_tich_luy)
                dr("So_hoc_trinh_tich_luy") = So_hoc_trinh_tich_luy
            Else
                ' In this branch Xep_loai_TN_En is not assigned and stays DBNull.
                dr("TBC_tich_luy") = 0
                dr("ID_xep_hang_hoc_luc") = 0
                dr("Xep_hang_hoc_luc") = -1
                dr("Xep_hang_hoc_tap") = ""
                dr("Xep_loai_TN") = -1
                dr("Nam_thu") = 1
                dr("So_hoc_trinh_tich_luy") = 0

            End If


            ' The three counters are written in every case, even when no credits were counted.
            dr("So_mon_hoc_lai") = So_mon_hoc_lai
            dr("So_mon_thi_lai") = So_mon_thi_lai
            dr("So_mon_cho_diem") = So_mon_cho_diem

            dt.Rows.Add(dr)
            Return dt
        End Function

        ''' <summary>
        ''' Appends one TELVILIODiem per returned row to arrDiem without clearing it, so calling it
        ''' twice with the same arguments adds the rows twice. Rows for the same student and course
        ''' are not merged.
        ''' </summary>
        Private Sub HienThi_TELVILIODiem_ThanhPhan(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String,
          ByVal ID_mon As Integer, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer)
            Dim da As New TELVILIO.DataAccess.Diem_DataAccess
            Dim dt As DataTable
            Dim SiSo = 0
            ' When both IDs are 0 the rows come from HienThi_TELVILIOKhongDuDKDuThiDiemTP_DanhSach.
            ' Otherwise they come from the TongHopTinChi query, which also takes the class and
            ' course IDs.
            If ID_mon_tc = 0 And ID_lop_tc = 0 Then
                dt = da.HienThi_TELVILIOKhongDuDKDuThiDiemTP_DanhSach(ID_dv, Hoc_ky, Nam_hoc, ID_mon)
            Else
                dt = da.HienThi_TELVILIODiem_TongHopTinChi_DanhSach(ID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_lop_tc, ID_mon_tc)
            End If
            Dim ID_sv As String
            For i As Integer = 0 To dt.Rows.Count - 1

                ' Each row yields a new TELVILIODiem whose dsDiemThanhPhan receives that row's
                ' score, weight and group fields.
                Dim dsv As New TELVILIODiem
                dsv.ID_mon = dt.Rows(i)("ID_mon")
                dsv.ID_sv = dt.Rows(i)("ID_sv")
                dsv.dsDiemThanhPhan.Diem = dt.Rows(i)("Diem")
                dsv.dsDiemThanhPhan.Ty_le = dt.Rows(i)("Ty_le")
                dsv.dsDiemThanhPhan.Nhom = dt.Rows(i)("Nhom")
                dsv.dsDiemThanhPhan.Ten_nhom = dt.Rows(i)("Ten_nhom")
                dsv.dsDiemThanhPhan.Ty_le_nhom = dt.Rows(i)("Ty_le_nhom")
                ' Term and year are copied from each row, not from the Hoc_ky and Nam_hoc
                ' arguments.
                dsv.Hoc_ky = dt.Rows(i)("Hoc_ky")
                dsv.Nam_hoc = dt.Rows(i)("Nam_hoc")

                arrDiem.Add(dsv)
            Next
        End Sub

        ''' <summary>
        ''' For each student in a copy of mdtDanhSachSinhVien, tests the checked components of
        ''' dsThanhPhanDiem against the configured thresholds. Students who end up with a reason are
        ''' returned, except anyone found in dt_DaNo by ID_sv. dt_DaNo's DefaultView is re-sorted in
        ''' place, so the caller's view order changes.
        ''' </summary>
        Public Function DanhSachKhongDuDieuKienDuThi(ByVal ID_mon As Integer, ByVal MucDiem_Tran As Double, ByVal dt_DaNo As DataTable) As DataTable
            Doc_tham_so_he_thong()
            Dim dtsv As DataTable
            dtsv = mdtDanhSachSinhVien.Copy()

            'KHai báo bảng kết quaar
            Dim ketqua As New DataTable
            ketqua.Columns.Add("Chon", GetType(Boolean))
            ketqua.Columns.Add("ID_sv", GetType(String))
            ketqua.Columns.Add("Ma_sv", GetType(String))
            ketqua.Columns.Add("Ho_ten", GetType(String))
            ketqua.Columns.Add("Ngay_sinh", GetType(Date))
            ketqua.Columns.Add("Ten_lop", GetType(String))
            ketqua.Columns.Add("ID_mon", GetType(Integer))
            ketqua.Columns.Add("Hoc_ky", GetType(Integer))
            ketqua.Columns.Add("Nam_hoc", GetType(String))
            ketqua.Columns.Add("Ly_do", GetType(String))
            Dim Diem_TBC As Double, Ty_le_Khong_Tinh_Diem_Sua_Loi As Integer

            Dim dr As DataRow
            'TELVILIOSinhVien --> Diem --> TELVILIOThanh_phan_diem

            For i As Integer = 0 To dtsv.Rows.Count - 1
                dr = ketqua.NewRow
                Diem_TBC = 0
                Ty_le_Khong_Tinh_Diem_Sua_Loi = 0
                Dim Hoc_ky As Integer
                Dim Nam_hoc As String
                ' Term and year are fixed at 0 and "" for every student. Component lookups and the
                ' Hoc_ky and Nam_hoc result columns therefore carry those values.
                Hoc_ky = 0 : Nam_hoc = ""
                Dim idx_v As Integer = Tim_idx(CType(dtsv.Rows(i)("ID_sv"), String), ID_mon)

                ' Students with no arrDiem entry for ID_mon are skipped and never appear in the
                ' result.
                If idx_v < 0 Then Continue For
                Dim dsv As TELVILIODiem = CType(arrDiem(idx_v), TELVILIODiem)
                ' The divisor is raised to 1 when zero, so the division below cannot divide by
                ' zero.
                If Ty_le_Khong_Tinh_Diem_Sua_Loi = 0 Then
                    Ty_le_Khong_Tinh_Diem_Sua_Loi = 1
                End If
                Diem_TBC = Math.Round(Diem_TBC / Ty_le_Khong_Tinh_Diem_Sua_Loi, 2)

                ' DataView.Find needs a sort key, so the sort is set before the lookup further
                ' down.
                dt_DaNo.DefaultView.Sort = "ID_sv"

                Dim Diem_Chuyen_Can_Active As Boolean = False
                Dim Diem_Cau_Phan_Not_Pass As Boolean = False

                Dim ID_ThanhPhan As Integer = 0
                Dim idx_ThanhPhanDiem As Integer = 0

                Dim Diem_QuyCheNhap As Double = 0.0R
                Dim Ty_le_QuyCheNhap As Integer = 0
                Dim Chi_tiet_Diem_QuyCheNhap As String = ""
                Dim Diem_Max_Tinh_Diem As Boolean = False
                ' Only components with Checked set are considered. Diem_Max_Tinh_Diem turns True
                ' once the student has a score for any of them, and a student with none is never
                ' listed.
                For it_thanh_phan As Integer = 0 To dsThanhPhanDiem.Count - 1
                    If dsThanhPhanDiem.TELVILIOThanhPhanDiem(it_thanh_phan).Checked = True Then
                        'Tìm điểm thực nếu có 1 cái là đã tính điểm thì sang True
                        ID_ThanhPhan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(it_thanh_phan).ID_thanh_phan
                        idx_ThanhPhanDiem = dsv.dsDiemThanhPhan.Tim_idx(ID_ThanhPhan, Hoc_ky, Nam_hoc, False)

                        If idx_ThanhPhanDiem >= 0 Then
                            Diem_Max_Tinh_Diem = True
                            'trường hợp không có 1 cái check tính điểm --> giữ nguyên danh sách, không đưa ra DS vì sẽ là nợ hết
                            'Đưa ra DS gồm điểm thực có đi thi thêm Lý do nợ điểm, tức là Bổ sung và sửa điểm vắng thi
                            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(it_thanh_phan).Chuyen_can = False Then
                                'điểm quy chế theo thành phần, nhân qua theo trọng số:
                                Diem_QuyCheNhap += dsv.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_ThanhPhanDiem).Diem * dsv.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_ThanhPhanDiem).Ty_le

                                ' Components with Chuyen_can False add score times weight and
                                ' total weight. For example, 8 with weight 30 and 4 with weight 70
                                ' give 520 over 100, averaged below to 5.2, with the detail string
                                ' "8*30+4*70".
                                Ty_le_QuyCheNhap += dsv.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_ThanhPhanDiem).Ty_le
                                ' KIỂM TRA ĐIỂM ĐẠT cho từng thành phần điểm
                                'Nếu điểm thành phần <MUC ĐIẾM> Đặt lý do nợ điểm! 
                                If Diem_kiem_tra_bo_phan_dat_Active = True Then
                                    ' Each component is tested on its own against
                                    ' Diem_kiem_tra_bo_phan_dat, and one low component is enough
                                    ' to set Diem_Cau_Phan_Not_Pass.
                                    If dsv.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_ThanhPhanDiem).Diem < Diem_kiem_tra_bo_phan_dat Then
                                        Diem_Cau_Phan_Not_Pass = True
                                    End If
                                End If
                                ' The detail string joins each component as score*weight with "+",
                                ' in the order of dsThanhPhanDiem.
                                If Chi_tiet_Diem_QuyCheNhap = "" Then
                                    Chi_tiet_Diem_QuyCheNhap = dsv.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_ThanhPhanDiem).Diem & "*" & dsv.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_ThanhPhanDiem).Ty_le
                                Else
                                    Chi_tiet_Diem_QuyCheNhap &= "+" & dsv.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_ThanhPhanDiem).Diem & "*" & dsv.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_ThanhPhanDiem).Ty_le
                                End If
                            Else
                                'chuyen can, diem thi --> kiem tra dat:
                                If Diem_chuyen_can_dat_Active = True AndAlso dsv.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_ThanhPhanDiem).Diem < Diem_chuyen_can_dat Then
                                    ' Components with Chuyen_can True are only tested against
                                    ' Diem_chuyen_can_dat and never enter the weighted average.
                                    Diem_Chuyen_Can_Active = True
                                End If
                            End If
                        End If
                    End If
                Next
                ' With no weighted component the average stays 0 and no division happens.
                ' Otherwise it is rounded to one decimal.
                If Ty_le_QuyCheNhap > 0 Then
                    Diem_QuyCheNhap = Math.Round(Diem_QuyCheNhap / Ty_le_QuyCheNhap, 1)
                End If

                '27/03/2021: đoạn bình thường phải làm dữ liệu đầu vào --> Gán cứng để code là tạm thời
                ''Tạm thời code cứng tại các nơi xửa dụng
                'QuyCheTinChi_CHUNG=0 --> theo kiểm tra điểm từng thành phần
                'QuyCheTinChi_CHUNG=1 --> theo kiểm tra điểm chung, một điểm thành phần quy chế<X --> TBC <X
                Dim wL_NoDiem As String = ""
                ' Mode 1 flags a student when any single component is below
                ' Diem_kiem_tra_bo_phan_dat, and any other value flags on the weighted average.
                ' With threshold 5 and "8*30+4*70", mode 1 flags the student because 4 < 5, while
                ' the average 5.2 passes the other mode.
                If QuyCheTinChi_CHUNG = 1 Then
                    'Chi la 2 dau ra: hoặc có lý do nợ hoặc không nợ!
                    If Diem_kiem_tra_bo_phan_dat_Active = True AndAlso Diem_Cau_Phan_Not_Pass = True Then
                        wL_NoDiem = "Điểm X không đạt: " & Diem_QuyCheNhap & " chi tiết: " & Chi_tiet_Diem_QuyCheNhap
                    End If
                Else
                    If Diem_kiem_tra_bo_phan_dat_Active = True AndAlso Diem_QuyCheNhap < Diem_kiem_tra_bo_phan_dat Then
                        wL_NoDiem = "Điểm X không đạt: " & Diem_QuyCheNhap & " chi tiết: " & Chi_tiet_Diem_QuyCheNhap
                    End If
                End If

                ' A Chuyen_can failure alone gives the short reason. Combined with a score
                ' failure, the two reasons are numbered and joined.
                If Diem_Chuyen_Can_Active = True Then
                    If wL_NoDiem = "" Then
                        wL_NoDiem = "Điểm chuyên cần không đạt"
                    Else
                        wL_NoDiem = "1.Điểm chuyên cần không đạt" & " - 2." & wL_NoDiem
                    End If
                End If

                '2/ kiem tra xem co trong danh sach dang no khong

                dt_DaNo.DefaultView.Sort = "ID_SV"
                ' Find returns the row's index in the sorted view, or -1 when the student is
                ' absent from dt_DaNo.
                Dim idx As Integer = dt_DaNo.DefaultView.Find(dtsv.Rows(i)("ID_SV"))

                'Điều kiện lưu vào Không đủ đk dự thi: có tham số tự xác định, và có nợ giữa kỳ
                If idx < 0 And Diem_Max_Tinh_Diem = True And wL_NoDiem <> "" Then
                    dr("Chon") = False
                    dr("ID_SV") = dtsv.Rows(i)("ID_SV")
                    dr("Ma_sv") = dtsv.Rows(i)("Ma_sv")
                    dr("Ho_ten") = dtsv.Rows(i)("Ho_ten")
                    dr("Ngay_sinh") = dtsv.Rows(i)("Ngay_sinh")
                    dr("Ten_lop") = dtsv.Rows(i)("Ten_lop")
                    dr("ID_mon") = ID_mon
                    dr("Hoc_ky") = Hoc_ky
                    dr("Nam_hoc") = Nam_hoc
                    dr("Ly_do") = wL_NoDiem

                    ketqua.Rows.Add(dr)
                End If
            Next
            ' The filter only sets the returned table's DefaultView. Every added row already has a
            ' non-empty Ly_do, and ketqua.Rows still holds them all.
            ketqua.DefaultView.RowFilter = "Ly_do<>''"
            Return ketqua
        End Function

        ''' <summary>
        ''' Builds the same result columns as DanhSachKhongDuDieuKienDuThi, but takes the student
        ''' list from the data access query for the given term, year, attempt and class IDs, and
        ''' applies no thresholds of its own.
        ''' </summary>
        Public Function DanhSachKhongDuDieuKienDuThi_TheoHocPhi(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer,
                                                                ByVal Nam_hoc As String, ByVal Lan_thi As Integer,
                                                                ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer) As DataTable
            Dim ketqua As New DataTable
            ketqua.Columns.Add("Chon", GetType(Boolean))
            ketqua.Columns.Add("ID_sv", GetType(String))
            ketqua.Columns.Add("Ma_sv", GetType(String))
            ketqua.Columns.Add("Ho_ten", GetType(String))
            ketqua.Columns.Add("Ngay_sinh", GetType(Date))
            ketqua.Columns.Add("Ten_lop", GetType(String))
            ketqua.Columns.Add("ID_mon", GetType(Integer))
            ketqua.Columns.Add("Hoc_ky", GetType(Integer))
            ketqua.Columns.Add("Nam_hoc", GetType(String))
            ketqua.Columns.Add("Ly_do", GetType(String))

            Dim dtsv As DataTable
            Dim da As New TELVILIO.DataAccess.Diem_DataAccess
            ' Every returned row is listed with the fixed reason "NLP" and the passed term and
            ' year. ID_mon is not assigned, so that column stays DBNull.
            dtsv = da.DanhSachKhongDuDieuKienDuThi_TheoHocPhi(ID_mon, Hoc_ky, Nam_hoc, Lan_thi, ID_mon_tc, ID_lop_tc)
            For i As Integer = 0 To dtsv.Rows.Count - 1
                Dim dr As DataRow
                dr = ketqua.NewRow
                dr("Chon") = False
                dr("ID_sv") = dtsv.Rows(i)("ID_sv")
                dr("Ma_sv") = dtsv.Rows(i)("Ma_sv")
                dr("Ho_ten") = dtsv.Rows(i)("Ho_ten")
                dr("Ngay_sinh") = dtsv.Rows(i)("Ngay_sinh")
                dr("Ten_lop") = dtsv.Rows(i)("Ten_lop")
                dr("Hoc_ky") = Hoc_ky
                dr("Nam_hoc") = Nam_hoc
                dr("Ly_do") = "NLP"

                ketqua.Rows.Add(dr)
            Next
            Return ketqua
        End Function

    End Class
End Namespace
