' Builds the term summary grid of student scores and provides helpers for the spreadsheet score
' screens. TongHopDiemHocKy_TichLuy walks every student row and, for each course in dsMonHoc,
' reads that student's record from arrDiem. It sums credit-weighted scores into averages and
' counters, writes per-course display cells, then maps the averages to classification labels. The
' remaining members are independent helpers: a term-index converter, a fixed staging-table schema
' with a one-row-per-student adder, thin data-access wrappers, and a check that earlier exam
' attempts have scores.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects.Business
Imports TELVILIO.Objects
Imports System.DirectoryServices
Imports TELVILIO.Utils
Imports TELVILIO.Utils.Cryptography
Namespace Bussines
Partial Public Class Diem_Bussines

    ''' <summary>
    ''' Returns a copy of mdtDanhSachSinhVien with one added "M"+ID_mon cell per course and summary
    ''' columns per student. Lan_thi 1 reads only the first attempt in the given term; any other
    ''' value takes the best attempt. Hien_thi_diem picks the cell content: 0 for the letter grade,
    ''' 1 for the numeric score, any other value for the TBCMH value.
    ''' </summary>
    Public Function TongHopDiemHocKy_TichLuy(ByVal Lan_thi As Byte, ByVal Hien_thi_diem As Integer, ByVal Hien_thi_ghi_chu As Boolean, ByVal Hien_thi_diem_TP As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Doc_thamso_hethong()
        Dim mdt_Return As New DataTable
        ' Copy gives a separate table, so the added columns and values never touch the shared
        ' student list.
        mdt_Return = mdtDanhSachSinhVien.Copy
        mdt_Return.Columns.Add("TBCHT", GetType(String))
        mdt_Return.Columns.Add("TBCHK_10", GetType(String))
        mdt_Return.Columns.Add("TBCTL", GetType(String))
        mdt_Return.Columns.Add("So_tc_tichluy", GetType(Integer))
        mdt_Return.Columns.Add("Nam_dao_tao", GetType(Integer))
        mdt_Return.Columns.Add("ID_Xephang_hocluc", GetType(Integer))
        mdt_Return.Columns.Add("Xep_hang_hocluc", GetType(String))
        mdt_Return.Columns.Add("Ket_qua_PL", GetType(String))
        mdt_Return.Columns.Add("Xep_hang_HT", GetType(String))
        mdt_Return.Columns.Add("ID_xep_loai", GetType(Integer))
        mdt_Return.Columns.Add("Xep_loai", GetType(String))
        mdt_Return.Columns.Add("So_mon_no", GetType(Integer))
        mdt_Return.Columns.Add("So_mon_thi_lai", GetType(Integer))
        mdt_Return.Columns.Add("So_mon_hoc_lai", GetType(Integer))
        Dim Diem_chu, Ghi_chu As String
        Dim idx, ID_mon As Integer
        Dim TBCHT, Diem_he_4, Diem_he_4_him, TBCTL As Double 'Điểm trung bình cộng và trung bình cộng him
        Dim so_tin_chi_tich_luy As Integer = 0
        Dim so_tin_chi_tich_luy_him As Integer = 0
        Dim Diem_so, avgDiem, avgDiem_him, Diem_he_4_tb As Double
        Dim mon_no, SoMonThiLai, SoMonHocLai, SoMonThiLai_phu As Integer
        'Tính TBCHT
        For Each dr As DataRow In mdt_Return.Rows
            ' All accumulators are reset per student, so one student's totals never carry into the
            ' next row.
            mon_no = 0 : TBCHT = 0 : so_tin_chi_tich_luy = 0 : Diem_he_4 = 0 : TBCTL = 0 : so_tin_chi_tich_luy_him = 0
            SoMonThiLai = 0 : SoMonHocLai = 0 : SoMonThiLai_phu = 0
            Ghi_chu = ""
            ''Add diem
            For i As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).ID_mon
                ' A negative index means the student has no record for this course; the course is
                ' skipped and its M cell stays empty.
                idx = Tim_idx(dr("ID_sv"), ID_mon)
                If idx >= 0 Then
                    With CType(arrDiem(idx), Objects.TELVILIODiem)
                        'Số môn học lại
                        If (.Hoc_lai(So_lan_thi_lai) = True Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = True And .Hoc_lai_monchungchi(So_lan_thi_lai))) Then
                            SoMonHocLai += 1
                        End If
                        'Số môn thi lại
                        If (.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, False) = True Or (dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = True And .Thi_lai_monchungchi_SauLan1(Hoc_ky, Nam_hoc, 2, False) = True)) Then
                            SoMonThiLai_phu += 1
                        End If
                        If Lan_thi = 1 Then
                            Diem_so = .dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, False)
                            Diem_chu = .dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, False)
                            Diem_he_4_tb = .dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, False)
                            Ghi_chu = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, False)
                        Else
                            ' The best score and best TBCMH use arguments (0, "") rather than the
                            ' term, while the note is always taken from attempt 1 in the term.
                            Diem_so = .dsDiemThi.Diem_so_max(0, "")
                            Diem_chu = .dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                            Diem_he_4_tb = .dsDiemThi.TBCMH_max(0, "")
                            Ghi_chu = .dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, False)
                        End If


                        ' A negative score means no score; such a course adds nothing to any total
                        ' or counter.
                        If Diem_so >= 0 Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                                ' Running sums are score × credits, and later divided by the
                                ' credit total. Example: 8 on 3 credits plus 5 on 2 credits gives
                                ' 34 / 5 = 6.8.
                                TBCHT = TBCHT + (Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh)
                                so_tin_chi_tich_luy = so_tin_chi_tich_luy + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                Diem_he_4 = Diem_he_4 + Diem_he_4_tb * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                            ' The fail count includes courses excluded from TBCHT, because this
                            ' test sits outside the Khong_tinh_TBCHT check.
                            If Diem_so < 1 Then
                                mon_no += 1
                            End If
                        End If
                        ' Only scores of 1 or more enter the accumulated average and accumulated
                        ' credits. Example: 8 on 3 credits and 0.5 on 2 credits gives TBCHT (24 +
                        ' 1) / 5 = 5.0, TBCTL 24 / 3 = 8.0, and 3 accumulated credits.
                        If Diem_so >= 1 Then
                            If dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).Khong_tinh_TBCHT = False Then
                                TBCTL = TBCTL + Diem_so * dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                                so_tin_chi_tich_luy_him = so_tin_chi_tich_luy_him + dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(i).So_hoc_trinh
                            End If
                        End If
                        ' Component columns are named "T" + course id + component id, plus "T" +
                        ' course id + "Thi" for the exam. Each is added the first time any student
                        ' needs it.
                        If Hien_thi_diem_TP = True Then
                            Dim dc As New DataColumn
                            For i_Tp As Integer = 0 To .dsDiemThanhPhan.Count - 1
                                dc = New DataColumn("T" + ID_mon.ToString + .dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Tp).ID_thanh_phan.ToString)
                                If Not mdt_Return.Columns.Contains(dc.ColumnName) Then mdt_Return.Columns.Add(dc)
                                If .dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Tp).Diem.ToString <> "" Then
                                    ' The 0.00001 nudge makes exact halves round upward, because
                                    ' Math.Round rounds halves to even by default. Example: 6.25
                                    ' at one decimal becomes 6.25001, which rounds to 6.3 instead
                                    ' of 6.2.
                                    dr("T" + ID_mon.ToString + .dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Tp).ID_thanh_phan.ToString) = Math.Round(.dsDiemThanhPhan.TELVILIODiemThanhPhan(i_Tp).Diem + 0.00001, Lam_tron_TBCMH)
                                End If
                            Next
                            dc = New DataColumn("T" + ID_mon.ToString + "Thi")
                            If Not mdt_Return.Columns.Contains(dc.ColumnName) Then mdt_Return.Columns.Add(dc)
                            If Lan_thi = 1 Then
                                If .dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, False).ToString <> "" Then
                                    dr("T" + ID_mon.ToString + "Thi") = Math.Round(.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, False) + 0.00001, Lam_tron_TBCMH)
                                End If
                            Else
                                If .dsDiemThi.Diem_thi_max(0, "").ToString <> "" Then
                                    dr("T" + ID_mon.ToString + "Thi") = Math.Round(.dsDiemThi.Diem_thi_max(0, "") + 0.00001, Lam_tron_TBCMH)
                                End If
                            End If
                        End If

                    End With
                    ' The column is created when first needed, so course column order follows
                    ' dsMonHoc order for the first student who has a record.
                    If mdt_Return.Columns.IndexOf("M" + ID_mon.ToString) = -1 Then mdt_Return.Columns.Add("M" + ID_mon.ToString)
                    If Hien_thi_diem = 0 Then
                        dr("M" + ID_mon.ToString) = Diem_chu
                    ElseIf Hien_thi_diem = 1 Then
                        If Diem_so >= 0 Then
                            dr("M" + ID_mon.ToString) = Math.Round(Diem_so + 0.00001, Lam_tron_TBCMH)
                        End If
                    Else
                        If Diem_he_4_tb >= 0 Then
                            dr("M" + ID_mon.ToString) = Math.Round(Diem_he_4_tb + 0.00001, Lam_tron_TBCMH)
                        End If
                    End If
                    ' A note goes straight into an empty cell, but is put in parentheses after an
                    ' existing value, e.g. "7.5(note)".
                    If Hien_thi_ghi_chu = True Then
                        If dr("M" + ID_mon.ToString).ToString = "" Then
                            If Ghi_chu.Trim <> "" Then dr("M" + ID_mon.ToString) += Ghi_chu
                        Else
                            If Ghi_chu.Trim <> "" Then dr("M" + ID_mon.ToString) += "(" + Ghi_chu + ")"
                        End If
                    End If
                End If
            Next
            ' Each average is -1 when no credits were summed; a -1 value leaves its output cell
            ' DBNull.
            If so_tin_chi_tich_luy > 0 Then
                avgDiem = Math.Round((TBCHT / so_tin_chi_tich_luy) + 0.000001, LamTron_Diem_TongHop)
            Else
                avgDiem = -1
            End If
            If so_tin_chi_tich_luy_him > 0 Then
                avgDiem_him = Math.Round((TBCTL / so_tin_chi_tich_luy_him) + 0.000001, LamTron_Diem_TongHop)
            Else
                avgDiem_him = -1
            End If
            If so_tin_chi_tich_luy > 0 Then
                Diem_he_4_him = Math.Round((Diem_he_4 / so_tin_chi_tich_luy) + 0.000001, LamTron_Diem_TongHop)
            Else
                Diem_he_4_him = -1
            End If
            If avgDiem >= 0 Then
                dr("TBCHT") = avgDiem
            End If
            If Diem_he_4_him >= 0 Then dr("TBCHK_10") = Diem_he_4_him
            If avgDiem_him >= 0 Then dr("TBCTL") = avgDiem_him
            ' The classification lookups are called even when an average is -1, so they receive
            ' the sentinel as input.
            dr("ID_xep_loai") = dsXepLoaiHocTap_thangdiem10.IDXepLoaiHocTap_thangdiem10(Diem_he_4_him)
            dr("Xep_loai") = dsXepLoaiHocTap_thangdiem10.TELVILIOXeploaihoctap_thangdiem10(Diem_he_4_him)
            dr("ID_Xephang_hocluc") = dsXepLoaiHocTap.IDXepLoaiHocTap(avgDiem)
            dr("Xep_hang_hocluc") = dsXepLoaiHocTap.TELVILIOXepLoaiHocTap(avgDiem)
            dr("Xep_hang_HT") = dsXepHangHocLuc.TELVILIOXepHangHocLuc(avgDiem_him)
            If mon_no > 0 Then dr("So_mon_no") = mon_no
            If SoMonThiLai_phu > 0 Then dr("So_mon_thi_lai") = SoMonThiLai_phu
            If SoMonHocLai > 0 Then dr("So_mon_hoc_lai") = SoMonHocLai
            If so_tin_chi_tich_luy_him > 0 Then dr("So_tc_tichluy") = so_tin_chi_tich_luy_him
            ' The training year is looked up from accumulated credits, which count only scores of
            ' 1 or more.
            dr("Nam_dao_tao") = dsXepHangNamDaoTao.TELVILIOXepHangNamDaoTao(so_tin_chi_tich_luy_him)
        Next
        'Tính Phần trăm
        Dim mdtTam As DataTable = mdt_Return.Copy
        For i As Integer = 0 To mdt_Return.Rows.Count - 1
            mdt_Return.Rows(i)("Ket_qua_PL") = dsXepLoaiHocTap_thangdiem10.PhantramXeploaihoctap(mdtTam)
        Next

        Return mdt_Return
    End Function

    ''' <summary>
    ''' Chuyển đổi kỳ 2 về kì thường
    ''' </summary>
    Public Function Ky2to10(ByVal Hoc_ky As Byte, ByVal Nam_hoc As String, ByVal Nien_khoa As String) As Integer
        ' Counts terms from the start of the cohort using the first four characters of each year
        ' string: (year difference) × 2 + Hoc_ky. Example: a difference of 2 with Hoc_ky 2 gives
        ' 6. If either string is empty, it returns -1. A non-numeric prefix throws from CInt, and
        ' the exception is rethrown.
        Try
            If Nien_khoa <> "" And Nam_hoc <> "" Then
                Return (CInt(Left(Nam_hoc, 4)) - CInt(Left(Nien_khoa, 4))) * 2 + Hoc_ky
            Else
                Return -1
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Schema for the staging table filled by AddRowTable; the trailing numbers give each column's
    ''' position. Diem is text, so symbols as well as numbers fit.
    ''' </summary>
    Private Function NewTable() As DataTable
        Dim dt As New DataTable
        Dim ID_sv As DataColumn = New DataColumn("ID_sv", GetType(String)) '1
        Dim Ma_sv As DataColumn = New DataColumn("Ma_sv", GetType(String)) '2
        Dim Hoc_ky As DataColumn = New DataColumn("Hoc_ky", GetType(Long)) '3
        Dim Nam_hoc As DataColumn = New DataColumn("Nam_hoc", GetType(String)) '4
        Dim Lan_thi As DataColumn = New DataColumn("Lan_thi", GetType(Long)) '5
        Dim ID_dv As DataColumn = New DataColumn("ID_dv", GetType(String)) '6
        Dim ID_mon As DataColumn = New DataColumn("ID_mon", GetType(Long)) '7
        Dim ID_thanh_phan As DataColumn = New DataColumn("ID_thanh_phan", GetType(Long)) '8
        Dim Ty_le As DataColumn = New DataColumn("Ty_le", GetType(Long)) '9
        Dim Diem As DataColumn = New DataColumn("Diem", GetType(String)) '10
        Dim Ghi_chu As DataColumn = New DataColumn("Ghi_chu", GetType(String)) '11
        Dim ID_dt As DataColumn = New DataColumn("ID_dt", GetType(String)) '12
        Dim Ho_ten As DataColumn = New DataColumn("Ho_ten", GetType(String)) '13
        Dim Ten_lop As DataColumn = New DataColumn("Ten_lop", GetType(String)) '14
        Dim Hoten_Order As DataColumn = New DataColumn("Hoten_Order", GetType(String)) '15
        Dim Locked As DataColumn = New DataColumn("Locked", GetType(Byte)) '16
        Dim ID_diem As DataColumn = New DataColumn("ID_diem", GetType(Long)) '17
        Dim ID_diem_main As DataColumn = New DataColumn("ID_diem_main", GetType(Long)) '18
        '-----------
        Dim Hoc_ky_TP As DataColumn = New DataColumn("Hoc_ky_TP", GetType(Long))
        Dim Nam_hoc_TP As DataColumn = New DataColumn("Nam_hoc_TP", GetType(String))
        Dim Hoc_ky_thi As DataColumn = New DataColumn("Hoc_ky_thi", GetType(Long))
        Dim Nam_hoc_thi As DataColumn = New DataColumn("Nam_hoc_thi", GetType(String))
        '-------------------
        dt.Columns.Add(ID_sv)
        dt.Columns.Add(Ma_sv)
        dt.Columns.Add(Hoc_ky)
        dt.Columns.Add(Nam_hoc)
        dt.Columns.Add(Lan_thi)
        dt.Columns.Add(ID_dv)
        dt.Columns.Add(ID_mon)
        dt.Columns.Add(ID_thanh_phan)
        dt.Columns.Add(Ty_le)
        dt.Columns.Add(Diem)
        dt.Columns.Add(Ghi_chu)
        dt.Columns.Add(ID_dt)
        dt.Columns.Add(Ho_ten)
        dt.Columns.Add(Ten_lop)
        dt.Columns.Add(Hoten_Order)
        dt.Columns.Add(Locked)
        dt.Columns.Add(ID_diem)
        dt.Columns.Add(ID_diem_main)
        dt.Columns.Add(Hoc_ky_TP)
        dt.Columns.Add(Nam_hoc_TP)
        dt.Columns.Add(Hoc_ky_thi)
        dt.Columns.Add(Nam_hoc_thi)
        Return dt
    End Function
    ''' <summary>
    ''' Fills the ByRef values from the first row returned for the student and course, turning
    ''' DBNull into "". If the query returns Nothing, the method returns at once, so the caller's
    ''' values stay as they were and the "0" check below is skipped.
    ''' </summary>
    Private Sub getThongtin_sinhvien(ByVal Ma_sv As String, ByVal ID_mon As Integer, ByRef ID_sv As String, ByRef Ho_ten As String, ByRef ID_dt As String, ByRef Ten_lop As String)
        Dim mdl_Diem As New TELVILIO.DataAccess.Diem_DataAccess
        Dim mdt_Thongtin As DataTable
        mdt_Thongtin = mdl_Diem.getSinhVienInfor_DiemExcel(ID_mon, Ma_sv)
        If mdt_Thongtin Is Nothing Then Return
        If mdt_Thongtin.Rows.Count > 0 Then
            ID_sv = CType(mdt_Thongtin.Rows(0)("ID_sv"), String)
            Ho_ten = IIf(IsDBNull(mdt_Thongtin.Rows(0)("Ho_ten")) = True, "", mdt_Thongtin.Rows(0)("Ho_ten"))
            ID_dt = IIf(IsDBNull(mdt_Thongtin.Rows(0)("ID_dt")) = True, "", mdt_Thongtin.Rows(0)("ID_dt"))
            Ten_lop = IIf(IsDBNull(mdt_Thongtin.Rows(0)("Ten_lop")) = True, "", mdt_Thongtin.Rows(0)("Ten_lop"))
        Else
            ID_sv = ""
            Ho_ten = ""
            ID_dt = ""
            Ten_lop = ""
        End If
        ' An ID_dt of "0" is treated the same as no value.
        If ID_dt = "0" Then ID_dt = ""
    End Sub

    ''' <summary>
    ''' Adds a row only when no row with this ID_sv exists yet. A second call for the same student,
    ''' even with another course or component, is ignored.
    ''' </summary>
    Private Sub AddRowTable(ByRef dt As DataTable, ByVal ID_sv As String, ByVal Ma_sv As String, ByVal Hoc_ky As Byte, ByVal Nam_hoc As String, ByVal Lan_thi As Byte, ByVal ID_dv As String, ByVal ID_mon As Long, ByVal ID_thanh_phan As Long, ByVal Ty_le As Byte, ByVal TELVILIODiem As String, ByVal Ghi_chu As String, ByVal ID_dt As String, ByVal Ho_ten As String, ByVal Ten_lop As String, Optional ByVal Locked As Byte = 0, Optional ByVal ID_diem As Long = 0, Optional ByVal ID_diem_main As Long = 0)
        ' Find needs the view sorted on the key being searched, so the sort is set before every
        ' lookup.
        dt.DefaultView.Sort = "ID_sv"
        If dt.DefaultView.Find(ID_sv) < 0 Then
            Dim dr As DataRow = dt.NewRow
            dr("ID_sv") = ID_sv
            dr("Ma_sv") = Ma_sv '2
            dr("Hoc_ky") = Hoc_ky '3
            dr("Nam_hoc") = Nam_hoc '4
            dr("Lan_thi") = Lan_thi '5
            dr("ID_dv") = ID_dv '6
            dr("ID_mon") = ID_mon  '7
            dr("ID_thanh_phan") = ID_thanh_phan '8
            dr("Ty_le") = Ty_le '9
            dr("Diem") = TELVILIODiem '10
            dr("Ghi_chu") = Ghi_chu '11
            dr("ID_dt") = ID_dt '12
            dr("Ho_ten") = Ho_ten '13
            dr("Hoten_Order") = "" '15
            dr("Ten_lop") = Ten_lop '14
            dr("Locked") = Locked  '16
            dr("ID_diem") = ID_diem  '17
            dr("ID_diem_main") = ID_diem_main   '18
            '-----previous version----
            dr("Hoc_ky_TP") = Hoc_ky
            dr("Nam_hoc_TP") = Nam_hoc
            dr("Hoc_ky_thi") = Hoc_ky
            dr("Nam_hoc_thi") = Nam_hoc
            '-----------------------
            dt.Rows.Add(dr)
            ' Accepting after each add marks the rows Unchanged, so they do not appear as added
            ' rows in GetChanges.
            dt.AcceptChanges()
        End If
    End Sub
    ''' <summary>
    ''' truy suat so theo ID_dv,ID_sv,ID_mon
    ''' </summary>
    Private Function getDiem_Sinhvien(ByVal ID_dv As String, ByVal ID_sv As Long, ByVal ID_mon As Long) As DataTable
        Dim mdl_Diem As New TELVILIO.DataAccess.Diem_DataAccess
        ' CInt throws OverflowException if ID_mon is outside the Integer range.
        Return mdl_Diem.getDiemSinhVien_DiemExcel(ID_sv, CInt(ID_mon), ID_dv)
    End Function
    ''' <summary>
    ''' truy suat so theo ID_dv,ID_sv,ID_mon
    ''' </summary>
    Public Function getDiemTP_Sinhvien(ByVal ID_dv As String, ByVal ID_sv As Long, ByVal ID_mon As Long, ByVal ID_thanh_phan As Integer) As DataTable
        Dim mdl_Diem As New TELVILIO.DataAccess.Diem_DataAccess
        ' As above, ID_mon is narrowed with CInt before the call.
        Return mdl_Diem.getDiemThanhPhanSinhVien_DiemExcel(ID_sv, CInt(ID_mon), ID_thanh_phan, ID_dv)

    End Function
    ''' <summary>
    ''' Hiển thị danh sách ký hiệu
    ''' Đối với xóa điểm thì chuyển danh sách ký hiệu sang trắng
    ''' </summary>
    Public Function HienThi_TELVILIODiemKyHieu_DanhSach() As DataTable
        Try
            Dim mdl_Diem As New TELVILIO.DataAccess.Diem_DataAccess
            Dim mdt_Return As DataTable = mdl_Diem.HienThi_TELVILIODiemKyHieu_DanhSach()
            Dim dr As DataRow
            ' A row whose Ky_hieu is an empty string is added after the stored symbols, so a list
            ' bound to this table offers an empty choice last; its other columns stay DBNull.
            dr = mdt_Return.NewRow
            dr("Ky_hieu") = ""
            mdt_Return.Rows.Add(dr)
            Return mdt_Return
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the earlier attempts have scores, or a message naming the attempts with a
    ''' blank Diem_thi. Only Lan_thi 2 and 3 are checked; any other value returns "".
    ''' </summary>
    Private Function Check_DiemLanThi(ByVal Lan_thi As Integer, ByVal dt As DataTable) As String
        Dim sReturn As String = ""
        For i As Integer = 0 To dt.Rows.Count - 1
            If Lan_thi = 2 Then
                If dt.Rows(i)("Lan_thi") = 1 AndAlso dt.Rows(i)("Diem_thi").ToString.Trim = "" Then
                    sReturn = "Chưa có điểm thi lần 1"
                End If
            End If
            If Lan_thi = 3 Then
                ' The message is rebuilt row by row, so the final text depends on the order of
                ' rows in dt.
                If dt.Rows(i)("Lan_thi") = 1 AndAlso dt.Rows(i)("Diem_thi").ToString.Trim = "" Then
                    sReturn = "Chưa có điểm thi lần 1"
                End If
                If dt.Rows(i)("Lan_thi") = 2 AndAlso dt.Rows(i)("Diem_thi").ToString.Trim = "" Then
                    If sReturn.Trim = "" Then
                        sReturn = "Chưa có điểm thi lần 2"
                    Else
                        sReturn = "Chưa có điểm thi lần 1 và lần 2"
                    End If
                End If
            End If
        Next
        Return sReturn
    End Function

End Class
End Namespace
