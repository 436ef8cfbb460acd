' Builds DataTable views of students' exam-attempt scores for one subject, term and school year.
' It starts from the shared student list mdtDanhSachSinhVien and looks up each student's score
' record in arrDiem. DanhSachDiemThiLan adds a column for each checked component in
' dsThanhPhanDiem and combines components that share a Nhom into weighted group averages. It then
' removes students who do not qualify for the requested attempt, fills totals and row numbers, and
' stores the group table in dtNhom. DanhSachDiemThiLan1_Sai copies every student into a new table
' that holds attempt-1 data only. Both call Doc_tham_so_he_thong before rounding with
' Lam_tron_TBCMH.
Imports TELVILIO.DBManager
Imports TELVILIO.Objects
Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Bussines
Partial Public Class Diem_Bussines

#Region "Bien"
#End Region

#Region "Code điểm mới"
    ''' <summary>
    ''' Get Danh sách sinh viên thi lại
    ''' </summary>
    ''' <param name="ID_mon">ID môn học</param>
    ''' <param name="Lan_thi">Lần thi (1, 2, 3, 4)</param>
    ''' <param name="Fill_KyHieuDiem">Loại sinh viên mã điểm</param>
    ''' <param name="Hoc_ky">Học kỳ</param>
    ''' <param name="Nam_hoc">Năm học</param>
    ''' <remarks>
    ''' ' Nội dung:
    ''' <para> - Lấy toàn bộ dữ liệu của bảng DiemDiem theo ID_mon = ID_mon</para>
    ''' </remarks>
    Public Function DanhSachDiemThiLan(ByVal Lan_thi As Integer, ByVal ID_mon As Integer, ByVal Fill_KyHieuDiem As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, Optional ByVal Hoi_phach As Boolean = False, Optional ByVal Ky_phu As Boolean = False) As DataTable
        ' Works on a copy, so the shared mdtDanhSachSinhVien keeps its rows and columns and the
        ' deletions below affect only this table.
        Dim mdtHienThi As DataTable = mdtDanhSachSinhVien.Copy

        Dim idx As Integer = -1
        Dim idx_Thanh_Phan As Integer = -1
        Dim ID_thanh_phan As Integer
        Dim Diem_TP As Double
        ' idx_mon only decides whether component scores are filled below; a negative value skips
        ' them for every student.
        Dim idx_mon As Integer = Tim_idx(ID_mon)
        Dim Diem_thi_lan As Double = -1


        ''Lay danh sach thanh phan diem to dataview********************
        Dim tblNhom As New DataTable
        ' One row per component group with Nhom > 0. Tong_ty_le_nhom sums the Ty_le of the group's
        ' checked components, and Ty_le_nhom keeps the last Ty_le_nhom seen for that group.
        tblNhom.Columns.Add("Nhom", GetType(Integer))
        tblNhom.Columns.Add("Ten_nhom", GetType(String))
        tblNhom.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
        tblNhom.Columns.Add("Ty_le_nhom", GetType(Integer))

        Dim dvNhom As DataView = tblNhom.DefaultView
        Dim dmBussiness As New DanhMuc_Bussines


        ' Only checked components get a column and a group weight. A component with Nhom 0 or less
        ' gets a column but no group row, because the ElseIf requires Nhom > 0.
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked = True Then
                mdtHienThi.Columns.Add(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu)
                mdtHienThi.Columns(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu).DefaultValue = ""

                ' The RowFilter serves as a lookup: Count is 1 when the group already has a row.
                ' Example: two checked components in Nhom 2 with Ty_le 30 and 70 give a single row
                ' with Tong_ty_le_nhom 100.
                dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom.ToString
                If dvNhom.Count = 1 Then
                    dvNhom(0)("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                    dvNhom(0)("Tong_ty_le_nhom") += dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                ElseIf dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom > 0 Then
                    Dim r As DataRow = tblNhom.NewRow
                    r("Nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Nhom
                    r("Ten_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ten_nhom
                    r("Tong_ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le
                    r("Ty_le_nhom") = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ty_le_nhom
                    tblNhom.Rows.Add(r)
                    tblNhom.AcceptChanges()
                End If
            End If
        Next
        ' dtNhom belongs to the class, so callers see the groups built by the most recent call.
        dtNhom = tblNhom
        For i As Integer = 0 To dtNhom.Rows.Count - 1
            ' Three Double columns per group: Nhom<n> receives the rounded average, ZNhom<n> the
            ' weighted sum and ZTy_le_nhom<n> the sum of weights.
            mdtHienThi.Columns.Add("Nhom" & dtNhom.Rows(i)("Nhom").ToString, GetType(Double))
            mdtHienThi.Columns("Nhom" & dtNhom.Rows(i)("Nhom").ToString).DefaultValue = 0

            mdtHienThi.Columns.Add("ZNhom" & dtNhom.Rows(i)("Nhom").ToString, GetType(Double))
            mdtHienThi.Columns("ZNhom" & dtNhom.Rows(i)("Nhom").ToString).DefaultValue = 0
            mdtHienThi.Columns.Add("ZTy_le_nhom" & dtNhom.Rows(i)("Nhom").ToString, GetType(Double))
            mdtHienThi.Columns("ZTy_le_nhom" & dtNhom.Rows(i)("Nhom").ToString).DefaultValue = 0


        Next


        mdtHienThi.Columns.Add("STT")
        mdtHienThi.Columns.Add("idx_diem")
        mdtHienThi.Columns.Add("idx_diem_thi")
        mdtHienThi.Columns.Add("ID_diem")

        mdtHienThi.Columns.Add("Diem_thi", GetType(Double))
        mdtHienThi.Columns.Add("Diem_chu")
        mdtHienThi.Columns.Add("Diem_so", GetType(Double))
        mdtHienThi.Columns.Add("TBCBP", GetType(Double))
        mdtHienThi.Columns.Add("DiemCC", GetType(Double))
        mdtHienThi.Columns.Add("TBCMH", GetType(Double))

        mdtHienThi.Columns.Add("imgLock")
        mdtHienThi.Columns.Add("Locked")
        mdtHienThi.Columns.Add("Ghi_chu")
        mdtHienThi.Columns.Add("Hoc_ky")
        mdtHienThi.Columns.Add("Nam_hoc")
        mdtHienThi.Columns.Add("So_phach1", GetType(String))
        mdtHienThi.Columns.Add("So_bao_danh1", GetType(String))
        mdtHienThi.Columns.Add("Tong_SV_Du_DKDT")
        mdtHienThi.Columns.Add("Tong_SV_KoDu_DKDT")
        mdtHienThi.Columns.Add("Tong_SV_VangThi_CoPhep")
        mdtHienThi.Columns.Add("Tong_SV_VangThi_KoPhep")
        mdtHienThi.Columns.Add("Tong_SV")
        mdtHienThi.Columns.Add("Tong_SV_Dat")
        mdtHienThi.Columns.Add("Tong_SV_KhongDat")
        mdtHienThi.Columns.Add("Tong_SV_X")

        ' Runs before the row loop, which rounds values with Lam_tron_TBCMH.
        Doc_tham_so_he_thong()

        ' Walks backwards because rows can be deleted inside the loop, so a deletion never shifts
        ' the index of a row still to be visited.
        For i_ As Integer = mdtHienThi.Rows.Count - 1 To 0 Step -1

            idx = Tim_idx_Diem_Max(mdtHienThi.Rows(i_)("ID_sv"), ID_mon)

            mdtHienThi.Rows(i_)("Locked") = 0
            mdtHienThi.Rows(i_)("idx_diem") = -1
            mdtHienThi.Rows(i_)("idx_diem_thi") = -1
            ' These stay empty when Hoi_phach is True, so So_bao_danh1 and So_phach1 come out
            ' blank.
            Dim So_bao_danh As String = ""
            Dim So_phach As String = ""

            If idx >= 0 Then


                Dim DiemSV As TELVILIODiem = arrDiem(idx)
                If Hoi_phach = False Then
                    HienThi_SoBaoDanh_SoPhach(DiemSV.ID_sv, DiemSV.ID_mon, Lan_thi, Hoc_ky, Nam_hoc, So_bao_danh, So_phach)
                End If
                mdtHienThi.Rows(i_)("idx_diem") = idx


                Dim gan_lai As Boolean = False
                ' Fill_KyHieuDiem selects which DiemSV check sets gan_lai. Any value outside -1 to
                ' 3 leaves it False, so only the remaining branches of the test below can keep the
                ' row.
                If Fill_KyHieuDiem = -1 Then
                    gan_lai = DiemSV.get_Thi_lai_SauLan1_F(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
                ElseIf Fill_KyHieuDiem = 0 Then
                    gan_lai = DiemSV.get_Thi_lai_SauLan1_F_D_C_B(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
                ElseIf Fill_KyHieuDiem = 1 Then
                    gan_lai = DiemSV.get_Thi_lai_SauLan1_F_D_C(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
                ElseIf Fill_KyHieuDiem = 2 Then
                    gan_lai = DiemSV.get_Thi_lai_SauLan1_F_D(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
                ElseIf Fill_KyHieuDiem = 3 Then
                    gan_lai = DiemSV.get_Thi_lai_duoi_5_SauLan1(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
                End If

                ' In VB, And binds tighter than Or, and neither short-circuits, so every lookup
                ' here runs. The row is kept when any of these holds. For a later attempt, the
                ' previous attempt has a score and gan_lai holds, or the previous attempt has no
                ' Ghi_chu and this attempt has a score. The record's term and year match and
                ' either gan_lai holds or Lan_thi is 1. Diem_chu_Min for the term is "F".
                ' Otherwise the row is deleted in the Else.
                If (Lan_thi > 1 AndAlso (DiemSV.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi - 1, Ky_phu) >= 0 And gan_lai Or (DiemSV.dsDiemThi.Ghi_chu_lan(Lan_thi - 1, Hoc_ky, Nam_hoc, Ky_phu) = "" And DiemSV.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu) >= 0))) Or (DiemSV.Hoc_ky = Hoc_ky And DiemSV.Nam_hoc = Nam_hoc And gan_lai) Or (DiemSV.Hoc_ky = Hoc_ky And DiemSV.Nam_hoc = Nam_hoc And Lan_thi = 1) Or DiemSV.dsDiemThi.Diem_chu_Min(Hoc_ky, Nam_hoc) = "F" Then

                    If idx_mon >= 0 Then
                        For i_Thanh_Phan As Integer = 0 To dsThanhPhanDiem.Count - 1
                            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_Thanh_Phan).Checked = True Then
                                ' Nhom_ stays 0 for a component without a group row, so no group
                                ' columns are touched for it.
                                dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_Thanh_Phan).Nhom.ToString
                                Dim Nhom_ As Integer = 0
                                If dvNhom.Count > 0 Then
                                    Nhom_ = dvNhom(0)("Nhom")
                                End If
                                ID_thanh_phan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_Thanh_Phan).ID_thanh_phan
                                idx_Thanh_Phan = DiemSV.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
                                If idx_Thanh_Phan >= 0 Then
                                    Diem_TP = DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_Thanh_Phan).Diem
                                    ' Each component cell holds Diem rounded to Lam_tron_TBCMH
                                    ' places, while the group sums use the unrounded value.
                                    mdtHienThi.Rows(i_)(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_Thanh_Phan).Ky_hieu) = Math.Round(Diem_TP, Lam_tron_TBCMH)
                                    If Nhom_ > 0 Then
                                        ' Group cells can still be DBNull, whose ToString is
                                        ' empty, and IIf maps that to 0 before adding. ZNhom gains
                                        ' Diem*Ty_le and ZTy_le_nhom gains Ty_le.
                                        mdtHienThi.Rows(i_)("ZNhom" & Nhom_.ToString) = IIf(mdtHienThi.Rows(i_)("ZNhom" & Nhom_.ToString).ToString = "", 0, mdtHienThi.Rows(i_)("ZNhom" & Nhom_.ToString)) + Diem_TP * dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_Thanh_Phan).Ty_le
                                        mdtHienThi.Rows(i_)("ZTy_le_nhom" & Nhom_.ToString) = IIf(mdtHienThi.Rows(i_)("ZTy_le_nhom" & Nhom_.ToString).ToString = "", 0, mdtHienThi.Rows(i_)("ZTy_le_nhom" & Nhom_.ToString)) + dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_Thanh_Phan).Ty_le


                                    End If
                                ElseIf Nhom_ > 0 Then
                                    ' An unscored component adds no weight, so the group average
                                    ' covers scored components only. Example: with Ty_le 30 and 70
                                    ' and only the first scored at 6, ZNhom is 180, the weight sum
                                    ' is 30 and the average is 6.0.
                                    mdtHienThi.Rows(i_)("ZNhom" & Nhom_.ToString) = IIf(mdtHienThi.Rows(i_)("ZNhom" & Nhom_.ToString).ToString = "", 0, mdtHienThi.Rows(i_)("ZNhom" & Nhom_.ToString))
                                    mdtHienThi.Rows(i_)("ZTy_le_nhom" & Nhom_.ToString) = IIf(mdtHienThi.Rows(i_)("ZTy_le_nhom" & Nhom_.ToString).ToString = "", 0, mdtHienThi.Rows(i_)("ZTy_le_nhom" & Nhom_.ToString))
                                End If
                                ' Recomputed after every component, so after the last one Nhom<n>
                                ' holds the full weighted mean. The > 0 guard prevents division by
                                ' zero weight, and AndAlso keeps the nonexistent group-0 columns
                                ' from being read. Adding 0.000001 rounds exact halves up instead
                                ' of to even, so 7.25 becomes 7.3, not 7.2. Example: scores 6 and
                                ' 8 with Ty_le 40 and 60 give 720/100 = 7.2.
                                If dvNhom.Count > 0 AndAlso IIf(mdtHienThi.Rows(i_)("ZTy_le_nhom" & Nhom_.ToString).ToString = "", 0, mdtHienThi.Rows(i_)("ZTy_le_nhom" & Nhom_.ToString)) > 0 Then mdtHienThi.Rows(i_)("Nhom" & dvNhom(0)("Nhom").ToString) = Math.Round(mdtHienThi.Rows(i_)("ZNhom" & dvNhom(0)("Nhom").ToString) / IIf(mdtHienThi.Rows(i_)("ZTy_le_nhom" & Nhom_.ToString).ToString = "", 0, mdtHienThi.Rows(i_)("ZTy_le_nhom" & Nhom_.ToString)) + 0.000001, 1)
                            End If
                        Next

                        ' Clears the filter so the view passed to Tinh_TBCBP lists every group.
                        dvNhom.RowFilter = "1=1"

                    End If
                    Diem_thi_lan = DiemSV.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
                    ' Uses the same half-up rounding to one decimal. A negative value stays
                    ' negative and is treated as no score below.
                    Diem_thi_lan = Math.Round(Diem_thi_lan + 0.000001, 1)

                    mdtHienThi.Rows(i_)("Hoc_ky") = DiemSV.Hoc_ky
                    mdtHienThi.Rows(i_)("Nam_hoc") = DiemSV.Nam_hoc
                    If Diem_thi_lan >= 0 Then
                        mdtHienThi.Rows(i_)("Diem_thi") = Diem_thi_lan
                    Else
                        mdtHienThi.Rows(i_)("Diem_thi") = DBNull.Value
                    End If
                    If DiemSV.dsDiemThi.Diem_thi_lan_Locked(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) = True Then
                        mdtHienThi.Rows(i_)("Locked") = 1
                    End If
                    ' Diem_so starts as the raw value and is replaced by its rounded form only
                    ' when TBCMH_lan is non-negative.
                    mdtHienThi.Rows(i_)("Diem_so") = DiemSV.dsDiemThi.Diem_so_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu)
                    If DiemSV.dsDiemThi.TBCMH_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu) >= 0 Then
                        mdtHienThi.Rows(i_)("TBCMH") = Math.Round(DiemSV.dsDiemThi.TBCMH_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu), Lam_tron_TBCMH)
                        mdtHienThi.Rows(i_)("Diem_so") = Math.Round(DiemSV.dsDiemThi.Diem_so_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu), Lam_tron_TBCMH)

                    End If

                    ' A negative dbl_TBCBP leaves TBCBP as DBNull.
                    Dim dbl_TBCBP As Double = Tinh_TBCBP(Hoc_ky, Nam_hoc, dsThanhPhanDiem, DiemSV.dsDiemThanhPhan, dvNhom, Ky_phu)

                    If dbl_TBCBP >= 0 Then mdtHienThi.Rows(i_)("TBCBP") = dbl_TBCBP

                    ' idx_diem and idx_diem_thi let callers find the underlying record in arrDiem
                    ' and its dsDiemThi entry for this attempt.
                    mdtHienThi.Rows(i_)("idx_diem_thi") = DiemSV.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
                    mdtHienThi.Rows(i_)("ID_diem") = DiemSV.ID_diem
                    mdtHienThi.Rows(i_)("Diem_chu") = DiemSV.dsDiemThi.Diem_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu)

                    mdtHienThi.Rows(i_)("Ghi_chu") = DiemSV.dsDiemThi.Ghi_chu_lan(Lan_thi, Hoc_ky, Nam_hoc, Ky_phu)

                    mdtHienThi.Rows(i_)("So_bao_danh1") = So_bao_danh
                    mdtHienThi.Rows(i_)("So_phach1") = So_phach
                Else
                    mdtHienThi.Rows(i_).Delete()
                End If
            Else
                ' A student with no score record stays in the list only for attempt 1, with a
                ' blank letter grade and blank numbers.
                If Lan_thi > 1 Then
                    mdtHienThi.Rows(i_).Delete()
                Else
                    mdtHienThi.Rows(i_)("Diem_chu") = ""
                    mdtHienThi.Rows(i_)("So_bao_danh1") = ""
                    mdtHienThi.Rows(i_)("So_phach1") = ""
                End If

            End If

        Next
        ' Rows marked Deleted are dropped first: the totals and STT below write to the rows left.
        mdtHienThi.AcceptChanges()
        ' Only the last row carries the summary: the count fields are blanked and Tong_SV_X gets
        ' the number of remaining rows. For example, with 3 students kept, the last row's
        ' Tong_SV_X is 3.
        If mdtHienThi.Rows.Count > 0 Then
            mdtHienThi.Rows(mdtHienThi.Rows.Count - 1)("Tong_SV_Du_DKDT") = ""
            mdtHienThi.Rows(mdtHienThi.Rows.Count - 1)("Tong_SV_KoDu_DKDT") = ""
            mdtHienThi.Rows(mdtHienThi.Rows.Count - 1)("Tong_SV_VangThi_CoPhep") = ""
            mdtHienThi.Rows(mdtHienThi.Rows.Count - 1)("Tong_SV_VangThi_KoPhep") = ""
            mdtHienThi.Rows(mdtHienThi.Rows.Count - 1)("Tong_SV") = ""
            mdtHienThi.Rows(mdtHienThi.Rows.Count - 1)("Tong_SV_Dat") = ""
            mdtHienThi.Rows(mdtHienThi.Rows.Count - 1)("Tong_SV_KhongDat") = ""
            mdtHienThi.Rows(mdtHienThi.Rows.Count - 1)("Tong_SV_X") = mdtHienThi.Rows.Count
        End If
        ' STT numbers the remaining rows from 1 in table order, leaving no gaps where rows were
        ' deleted.
        For i As Integer = 0 To mdtHienThi.Rows.Count - 1
            mdtHienThi.Rows(i)("STT") = i + 1
        Next

        ' Marks every row Unchanged, so later edits to the returned table show up in RowState.
        mdtHienThi.AcceptChanges()
        Return mdtHienThi
    End Function

    ''' <summary>
    ''' Get Danh sách điểm thi lần 1
    ''' </summary>
    ''' <param name="ID_mon">ID môn học</param>
    ''' <param name="TELVILIODiemThi">True: Lấy dữ liệu điểm thi, false: Lấy dữ liệu điểm bài tập</param>
    ''' <param name="Hoc_ky">Học kỳ</param>
    ''' <param name="Nam_hoc">Năm học</param>
    ''' <remarks>
    ''' ' Nội dung:
    ''' <para> - Lấy toàn bộ dữ liệu của bảng DiemDiem theo ID_mon = ID_mon</para>
    ''' </remarks>
    Public Function DanhSachDiemThiLan1_Sai(ByVal ID_mon As Integer, ByVal TELVILIODiemThi As Boolean, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean) As DataTable
        ' Builds a new table with only the needed columns instead of extending a copy of the
        ' student list, and always reads attempt 1.
        Dim dt As New DataTable
        Dim mdtHienThi As DataTable = mdtDanhSachSinhVien.Copy
        Dim idx As Integer = -1
        Dim idx_Thanh_Phan As Integer = -1
        Dim ID_thanh_phan As Integer
        Dim Diem_TP As Double
        Dim idx_mon As Integer = Tim_idx(ID_mon)
        Dim Diem_thi_lan1 As Double = -1

        ' Only checked components get a column, named by Ky_hieu, and no group columns are added.
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked = True Then
                dt.Columns.Add(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Ky_hieu)
            End If
        Next


        dt.Columns.Add("idx_diem")
        dt.Columns.Add("idx_diem_thi")
        dt.Columns.Add("ID_sv")
        dt.Columns.Add("Ho_ten")
        dt.Columns.Add("Ma_sv")
        dt.Columns.Add("ID_diem")

        dt.Columns.Add("Diem_thi", GetType(Double))

        dt.Columns.Add("Diem_chu")

        dt.Columns.Add("TBCMH", GetType(Double))
        dt.Columns.Add("imgLock")
        dt.Columns.Add("Locked")
        dt.Columns.Add("Ghi_chu")
        Doc_tham_so_he_thong()
        ' Every student gets a row, in the list's order, and none are dropped.
        For i As Integer = 0 To mdtHienThi.Rows.Count - 1
            Dim r As DataRow = dt.NewRow
            ' Uses the Tim_idx overload that takes student and subject, not Tim_idx_Diem_Max as in
            ' DanhSachDiemThiLan.
            idx = Tim_idx(mdtHienThi.Rows(i)("ID_sv"), ID_mon)
            r("ID_sv") = mdtHienThi.Rows(i)("ID_sv")
            r("Ho_ten") = mdtHienThi.Rows(i)("Ho_ten")
            r("Ma_sv") = mdtHienThi.Rows(i)("Ma_sv")
            ' Defaults for students without a score record. Locked is overwritten further down
            ' when a record exists.
            r("Locked") = 0
            r("idx_diem") = -1
            r("idx_diem_thi") = -1
            If idx >= 0 Then
                Dim dDiemSV As TELVILIODiem = arrDiem(idx)

                r("idx_diem") = idx
                r("ID_diem") = dDiemSV.ID_diem
                If idx_mon >= 0 Then
                    For i_Thanh_Phan As Integer = 0 To dsThanhPhanDiem.Count - 1
                        If dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_Thanh_Phan).Checked = True Then
                            ID_thanh_phan = dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_Thanh_Phan).ID_thanh_phan
                            idx_Thanh_Phan = dDiemSV.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
                            If idx_Thanh_Phan >= 0 Then
                                Diem_TP = dDiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_Thanh_Phan).Diem
                                r(dsThanhPhanDiem.TELVILIOThanhPhanDiem(i_Thanh_Phan).Ky_hieu) = Math.Round(Diem_TP, Lam_tron_TBCMH)
                            End If
                        End If
                    Next

                End If

                ' The attempt-1 score is stored without one-decimal rounding, and a negative value
                ' becomes DBNull.
                Diem_thi_lan1 = dDiemSV.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 1, Ky_phu)
                r("idx_diem_thi") = dDiemSV.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, 1, Ky_phu)

                If Diem_thi_lan1 >= 0 Then
                    r("Diem_thi") = Diem_thi_lan1

                Else
                    r("Diem_thi") = DBNull.Value

                End If

                r("ID_diem") = dDiemSV.ID_diem

                r("Diem_chu") = dDiemSV.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)

                If dDiemSV.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_phu) >= 0 Then
                    r("TBCMH") = Math.Round(dDiemSV.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_phu), Lam_tron_TBCMH)

                End If

                r("Ghi_chu") = dDiemSV.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                ' Locked holds the lookup's result directly rather than 1 or 0.
                r("Locked") = dDiemSV.dsDiemThi.Diem_thi_lan_Locked(1, Hoc_ky, Nam_hoc, Ky_phu)
            Else

                ' With no record, only the letter grade is blanked; the score columns stay DBNull
                ' and the idx columns stay -1.
                r("Diem_chu") = ""
            End If
            dt.Rows.Add(r)
        Next
        Return dt
    End Function

#End Region
End Class
End Namespace
