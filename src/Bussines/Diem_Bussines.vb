' Fills a grade-processing object's table fields by calling its HienThi_ loader methods in a fixed
' order. Lookup tables such as score conversion and rankings come first, then subject or component
' data, then scores. The constructor overloads differ in scope: one subject over a class list, a
' department and program, a single student, or a credit class with its subject. Most fields are
' threshold or rounding settings with defaults, many paired with an _Active flag that starts
' False. The student DataTable passed in is kept for later use.
Imports TELVILIO.Objects
Imports TELVILIO.DBManager
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.DirectoryServices
Imports System.Data.OleDb
Imports C1.Win.C1Report

Namespace Bussines
    Partial Public Class Diem_Bussines
        Dim arrDiem As New ArrayList
        ''' <summary>
        ''' Set by every constructor that takes a student DataTable. The parameterless and
        ''' single-student constructors leave it Nothing.
        ''' </summary>
        Private mdtDanhSachSinhVien As DataTable
        Private mdtNhom As DataTable

        ''' <summary>
        ''' These table objects are created with the instance, so each one is non-Nothing even when
        ''' the chosen constructor never loads it.
        ''' </summary>
        Dim dsMonHoc As New TELVILIOChuongTrinhDaoTaoChiTiet
        Dim dsThanhPhanDiem As New TELVILIOThanhPhanDiem
        Dim dsThanhPhanThi As New TELVILIOThanhPhanThi
        Dim So_thanh_phan_chon As Integer = 0
        Dim _So_thanh_phan_chon As Integer = 0
        Dim _So_thanh_phan_thi_chon As Integer = 0
        Dim dsDiemQuyDoi As New TELVILIODiemQuyDoi
        Dim dsXepLoaiHocTap As New TELVILIOXepLoaiHocTap
        Dim dsXepLoaiHocTap_thangdiem10 As New TELVILIOXeploaihoctap_thangdiem10
        Dim dsXepLoaiChungChi As New TELVILIOXepLoaiChungChi
        Dim dsXepHangHocLuc As New TELVILIOXepHangHocLuc
        Dim dsXepHangNamDaoTao As New TELVILIOXepHangNamDaoTao
        Dim dsXepHangTotNghiep As New TELVILIOXepHangTotNghiep
        Dim dsXepHangTotNghiep10 As New TELVILIOXepHangTotNghiep
        Private mID_dv As String = ""
        ''' <summary>
        ''' Each setting is paired with an _Active flag. Nothing in these constructors sets a flag
        ''' to True, so all pairs start inactive with the default shown.
        ''' </summary>
        Dim MucXuLy_KyLuat_HaLoaiTotNghiep As Integer = 0
        Dim MucXuLy_KyLuat_HaLoaiTotNghiep_Active As Boolean = False
        Dim PtramTCithilai_hatotnghiep As Integer = 5
        Dim PtramTCithilai_hatotnghiep_Active As Boolean = False

        ''' <summary>
        ''' The per-term and per-year thresholds rise with study time: 0.8 for the first term, 1.0
        ''' for any term, 1.1 for two consecutive terms, then 1.2, 1.4, 1.6 and 1.8 from year one to
        ''' year four onward.
        ''' </summary>
        Dim NamXet_TBCHT As Double = 1.1
        Dim NamXet_TBCHT_Active As Boolean = False

        Dim KyDau_TBCTL As Double = 0.8
        Dim KyDau_TBCTL_Active As Boolean = False

        Dim KyBatKy_TBCTL As Double = 1.0
        Dim KyBatKy_TBCTL_Active As Boolean = False

        Dim HaiKyLienTiep_TBCTL As Double = 1.1
        Dim HaiKyLienTiep_TBCTL_Active As Boolean = False

        Dim NamDau_TBCTL As Double = 1.2
        Dim NamDau_TBCTL_Active As Boolean = False

        Dim NamThu2_TBCTL As Double = 1.4
        Dim NamThu2_TBCTL_Active As Boolean = False

        Dim NamThu3_TBCTL As Double = 1.6
        Dim NamThu3_TBCTL_Active As Boolean = False

        Dim TuNamThu4_TBCTL As Double = 1.8
        Dim TuNamThu4_TBCTL_Active As Boolean = False

        ''' <summary>
        ''' The rounding settings default to 0, apart from LamTron_Diem_TongHop and the graduation
        ''' value, which are set further down.
        ''' </summary>
        Dim Lam_tron_TBCMH As Integer = 0
        Dim Lam_tron_TBCMH_Chung_chi As Integer = 0
        Dim So_tin_chi_DiemF As Integer = 24
        Dim So_tin_chi_DiemF_Active As Boolean = False
        ''' <summary>
        ''' Loads only the conversion table. mID_dv stays "" and no student list is attached.
        ''' </summary>
        Public Sub New()
            HienThi_TELVILIODiemQuyDoi()
        End Sub
        ''' <summary>
        ''' These initializers run at the start of every constructor, like those above, even though
        ''' they are declared after Sub New.
        ''' </summary>
        Dim Ky_xet_chua_dang_ky As Integer = 0
        Dim Ky_xet_chua_dang_ky_Active As Boolean = False
        Dim LamTron_Diem_TongHop As Integer = 2
        Dim Lam_tron_TBCMH_TotNghiep As Double = 2.0
        Dim So_lan_thi_lai As Double = 2.0
        Dim Diem_chuyen_can_dat As Double = 5
        Dim Diem_chuyen_can_dat_Active As Boolean = False
        Dim Diem_kiem_tra_bo_phan_dat As Double = 3
        Dim Diem_kiem_tra_bo_phan_dat_Active As Boolean = False
        Dim QuyCheTinChi_CHUNG As Integer = 43

        ''' <summary>
        ''' Passing NangDiem = True skips component loading. Passing PhongThi = True loads scores by
        ''' student ID in blocks instead of by class list. The remaining optional flags are only
        ''' forwarded to the component loader.
        ''' </summary>
        Public Sub New(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal dsID_lop As String, ByVal dtDanhSachSinhVien As DataTable, Optional ByVal PhongThi As Boolean = False, Optional ByVal Chon_mac_dinh_tp As Boolean = False, Optional ByVal lop_tc As Boolean = False, Optional ByVal dsID_lop_tc As String = "", Optional ByVal ID_mon_tc As Integer = 0, Optional ByVal NangDiem As Boolean = False, Optional ByVal Ky_phu As Boolean = False)
            mID_dv = ID_dv
            mdtDanhSachSinhVien = dtDanhSachSinhVien
            HienThi_TELVILIODiemQuyDoi()
            If NangDiem = False Then
                HienThi_TELVILIOThanhPhanMon(ID_dv, Hoc_ky, Nam_hoc, ID_mon, dsID_lop, Chon_mac_dinh_tp, lop_tc, dsID_lop_tc, ID_mon_tc, Ky_phu)
            End If
            HienThi_TELVILIOXepHangNamDaoTao()
            If PhongThi = True Then 'Chia ra từng khối 500 sinh viên một

                Dim dsID_sv As String = ""
                Dim dsID_sv_1 As String = ""
                Dim dsID_sv_2 As String = ""
                Dim dsID_sv_3 As String = ""
                Dim dsID_sv_4 As String = ""
                Dim dsID_sv_5 As String = ""
                ' Buckets rows by index. Rows 0 to 499 go to dsID_sv, 500 to 999 go to dsID_sv_1,
                ' and so on. Every row from 2500 onward goes into dsID_sv_5 with no upper limit.
                ' For example, 1200 rows give 500, 500 and 200 IDs in the first three lists.
                For i As Integer = 0 To dtDanhSachSinhVien.Rows.Count - 1
                    If mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString = 14037 Then
                        mdtDanhSachSinhVien.Rows(i)("ID_sv") = 14037
                    End If
                    If i < 500 Then
                        dsID_sv = dsID_sv & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                    ElseIf i < 1000 Then
                        dsID_sv_1 = dsID_sv_1 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                    ElseIf i < 1500 Then
                        dsID_sv_2 = dsID_sv_2 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                    ElseIf i < 2000 Then
                        dsID_sv_3 = dsID_sv_3 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                    ElseIf i < 2500 Then
                        dsID_sv_4 = dsID_sv_4 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                    Else
                        dsID_sv_5 = dsID_sv_5 & mdtDanhSachSinhVien.Rows(i)("ID_sv").ToString & ","
                    End If
                Next
                ' Lists fill in order, so the first is empty only when the table has no rows. In
                ' that case no score loader runs at all on this path.
                If dsID_sv <> "" Then
                    ' Drops the trailing comma, turning "12,15," into "12,15".
                    dsID_sv = Left(dsID_sv, Len(dsID_sv) - 1)
                    HienThi_TELVILIODiem_ToChucThi(ID_dv, Hoc_ky, Nam_hoc, dsID_sv, ID_mon)
                    If dsID_sv_1 <> "" Then
                        dsID_sv_1 = Left(dsID_sv_1, Len(dsID_sv_1) - 1)
                        HienThi_TELVILIODiem_ToChucThi(ID_dv, Hoc_ky, Nam_hoc, dsID_sv_1, ID_mon)
                    End If
                    If dsID_sv_2 <> "" Then
                        dsID_sv_2 = Left(dsID_sv_2, Len(dsID_sv_2) - 1)
                        HienThi_TELVILIODiem_ToChucThi(ID_dv, Hoc_ky, Nam_hoc, dsID_sv_2, ID_mon)
                    End If
                    If dsID_sv_3 <> "" Then
                        dsID_sv_3 = Left(dsID_sv_3, Len(dsID_sv_3) - 1)
                        HienThi_TELVILIODiem_ToChucThi(ID_dv, Hoc_ky, Nam_hoc, dsID_sv_3, ID_mon)
                    End If
                    If dsID_sv_4 <> "" Then
                        dsID_sv_4 = Left(dsID_sv_4, Len(dsID_sv_4) - 1)
                        HienThi_TELVILIODiem_ToChucThi(ID_dv, Hoc_ky, Nam_hoc, dsID_sv_4, ID_mon)
                    End If
                    If dsID_sv_5 <> "" Then
                        dsID_sv_5 = Left(dsID_sv_5, Len(dsID_sv_5) - 1)
                        HienThi_TELVILIODiem_ToChucThi(ID_dv, Hoc_ky, Nam_hoc, dsID_sv_5, ID_mon)
                    End If

                End If
            Else
                ' Without exam-room mode, scores are loaded once for the whole class list. The
                ' student string is empty and the program is 0.
                HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, "", ID_mon, 0)
            End If
        End Sub

        ''' <summary>
        ''' Loads every lookup table before the subject list and the scores, both filtered by the
        ''' integer ID_dt. The component loader gets subject 0 and no credit-class options.
        ''' </summary>
        Public Sub New(ByVal ID_dv As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_dt As Integer, ByVal dtDanhSachSinhVien As DataTable)
            mID_dv = ID_dv
            mdtDanhSachSinhVien = dtDanhSachSinhVien
            HienThi_TELVILIOThanhPhanMon(ID_dv, Hoc_ky, Nam_hoc, 0, dsID_lop, False, False, "", 0, False)
            HienThi_TELVILIODiemQuyDoi()
            HienThi_TELVILIOXepLoaiHocTap()
            HienThi_TELVILIOXepLoaiChungChi()
            HienThi_TELVILIOXepHangHocLuc()
            HienThi_TELVILIOXepLoaiHocTap_Thangdiem10()
            HienThi_TELVILIOXepHangNamDaoTao()
            HienThi_TELVILIOXepHangTotNghiep()
            HienThi_TELVILIOMonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, 0, ID_dt)
            HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, "", 0,ID_dt)
        End Sub

        Public Sub New(ByVal ID_dv As String, ByVal ID_bm_chinh As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_dt As String, ByVal dtDanhSachSinhVien As DataTable)
            Me.mID_dv = ID_dv
            Me.mdtDanhSachSinhVien = dtDanhSachSinhVien
            ' Unlike the overload above, components are loaded with term 0 and an empty year, and
            ' subjects come from HienThi_TELVILIOMonHocTrongDiem_ID_Dts using the string ID_dt.
            HienThi_TELVILIOThanhPhanMon(ID_dv, 0, "", 0, dsID_lop, False, False, "", 0, False)
            HienThi_TELVILIODiemQuyDoi()
            HienThi_TELVILIOXepLoaiHocTap()
            HienThi_TELVILIOXepLoaiChungChi()
            HienThi_TELVILIOXepHangHocLuc()
            HienThi_TELVILIOXepLoaiHocTap_Thangdiem10()
            HienThi_TELVILIOXepHangNamDaoTao()
            HienThi_TELVILIOXepHangTotNghiep()
            HienThi_TELVILIOMonHocTrongDiem_ID_Dts(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, 0, ID_dt)
            ' Scores are loaded with program 0 here, so the string ID_dt affects only the subject
            ' list.
            HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, "", 0, 0)
        End Sub
        ''' <summary>
        ''' Loads data for one student. Term 0, empty year and empty class list are passed, so the
        ''' filtering rests on ID_sv and ID_dt. The certificate classification table is not loaded
        ''' by this overload.
        ''' </summary>
        Public Sub New(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer)
            mID_dv = ID_dv
            HienThi_TELVILIOXepHangNamDaoTao()
            HienThi_TELVILIODiemQuyDoi()
            HienThi_TELVILIOXepLoaiHocTap()
            HienThi_TELVILIOXepLoaiHocTap_Thangdiem10()
            HienThi_TELVILIOXepHangHocLuc()
            HienThi_TELVILIOXepHangTotNghiep()

            HienThi_TELVILIOMonHocTrongDiem(ID_dv, "", 0, 0, "", ID_sv, ID_dt)

            HienThi_TELVILIODiem(ID_dv, "", 0, "", ID_sv.ToString, 0, ID_dt)

            ' Runs after the main score load, using only the student ID with term 0 and an empty
            ' year.
            HienThi_TELVILIODiem_TuongDuong("", 0, "", ID_sv)
        End Sub

        ''' <summary>
        ''' Loads no conversion or ranking tables. It loads only the credit-class components and
        ''' then the component scores for the subject and credit class given.
        ''' </summary>
        Public Sub New(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer, ByVal dtDanhSachSinhVien As DataTable)
            mID_dv = ID_dv
            mdtDanhSachSinhVien = dtDanhSachSinhVien

            HienThi_TELVILIOThanhPhanMonTinChi(ID_dv, Hoc_ky, Nam_hoc, ID_mon_tc, ID_lop_tc)
            HienThi_TELVILIODiem_ThanhPhan(ID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_mon_tc, ID_lop_tc)
        End Sub

    End Class
End Namespace
