Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace DataAccess
    ''' <summary>
    ''' Reads a registration term's credit classes for the timetable, and copies one class's sessions
    ''' to another.
    ''' </summary>
    Public Class LopTinChi_DataAccess
        Private Const SQL_LOP As String = "SELECT ltc.ID_lop_tc, ltc.ID_lop_lt, ltc.ID_cb, mtc.ID_mon, ltc.ID_mon_tc, ltc.Tu_tuan, ltc.Den_tuan, ltc.So_tiet_tuan, " &
            "ltc.STT_lop, mh.Ten_mon + N'-' + CONVERT(NVARCHAR(10), ltc.STT_lop) AS Ten_lop_tc, mh.Ten_mon, mh.Ten_viet_tat, mh.Ky_hieu, ltc.So_sv_min, ltc.So_sv_max, " &
            "ltc.ID_dts, ltc.ID_lops, gv.Ho_ten, ltc.IsMonChung, ltc.Nhom_tu_chon, ltc.Ca_hoc, mtc.So_tin_chi, mtc.Ly_thuyet, mtc.Thuc_hanh, mtc.Bai_tap, " &
            "mtc.Bai_tap_lon, ltc.isThuc_hanh, mtc.Ky_hieu_lop_tc, ltc.Ghi_chu, ltc.Hoc_ky_vao_diem, ltc.Nam_hoc_vao_diem, ltc.isHien_thi_tren_cong, " &
            "mtc.ID_co_so_dao_tao, ltc.isLockDiemThi " &
            "FROM PLAN_LopTinChi_TC ltc JOIN PLAN_MonTinChi_TC mtc ON mtc.ID_mon_tc = ltc.ID_mon_tc JOIN dmMonHoc mh ON mh.ID_mon = mtc.ID_mon " &
            "LEFT JOIN dmGiaoVien gv ON gv.ID_cb = ltc.ID_cb " &
            "WHERE mtc.Ky_dang_ky = @Ky_dang_ky "
        Private Const SQL_ORDER As String = " ORDER BY mh.Ten_mon, ltc.STT_lop, ltc.ID_lop_tc"
        Private Const SQL_COPY As String = "INSERT INTO PLAN_SuKienTinChi_TC (ID_lop_tc, Thu, Tiet, ID_phong, So_tiet, Da_xep_lich, ID_cb, Loai_tiet, Tu_tuan, Den_tuan, " &
            "Tu_nam, Den_nam, Tu_ngay, Den_ngay, Ghi_chu, ID_loai_doi_tuong) " &
            "SELECT @ID_lop_tc_paste, Thu, {0}, ID_phong, So_tiet, Da_xep_lich, ID_cb, Loai_tiet, Tu_tuan, Den_tuan, " &
            "Tu_nam, Den_nam, Tu_ngay, Den_ngay, Ghi_chu, ID_loai_doi_tuong FROM PLAN_SuKienTinChi_TC WHERE ID_lop_tc = @ID_lop_tc_copy"

        ''' <summary>Classes taught in some week of Tu_tuan..Den_tuan.</summary>
        Public Function HienThi_TELVILIOLopTinChi_DanhSach_TKB_TuanThu(Ky_dang_ky As Integer, Tu_tuan As Integer, Den_tuan As Integer) As DataTable
            Dim Params(2) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Params(1) = New SqlParameter("@Tu_tuan", Tu_tuan)
            Params(2) = New SqlParameter("@Den_tuan", Den_tuan)
            Return Connect.SelectTable(SQL_LOP & "AND ltc.Tu_tuan <= @Den_tuan AND ltc.Den_tuan >= @Tu_tuan" & SQL_ORDER, Params)
        End Function

        ''' <summary>Classes taught in some week from week Tu_tuan of Tu_nam to week Den_tuan of Den_nam.</summary>
        Public Function HienThi_TELVILIOLopTinChi_DanhSach_TKB_TuanThu(Ky_dang_ky As Integer, Tu_nam As Integer, Den_nam As Integer, Tu_tuan As Integer, Den_tuan As Integer) As DataTable
            Dim Params(2) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Params(1) = New SqlParameter("@Tu", Tu_nam * 100 + Tu_tuan)
            Params(2) = New SqlParameter("@Den", Den_nam * 100 + Den_tuan)
            Return Connect.SelectTable(SQL_LOP & "AND ltc.Tu_nam * 100 + ltc.Tu_tuan <= @Den AND ltc.Den_nam * 100 + ltc.Den_tuan >= @Tu" & SQL_ORDER, Params)
        End Function

        ''' <summary>Classes whose subject is open to the given programme, faculty, cohort and major.</summary>
        Public Function HienThi_TELVILIOLopTinChi_DanhSach_TKB_TheoPhamVi(Ky_dang_ky As Integer, ID_he As Integer, ID_khoa As Integer, Khoa_hoc As Integer, ID_chuyen_nganh As Integer) As DataTable
            Dim Params(4) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Params(1) = New SqlParameter("@ID_he", ID_he)
            Params(2) = New SqlParameter("@ID_khoa", ID_khoa)
            Params(3) = New SqlParameter("@Khoa_hoc", Khoa_hoc)
            Params(4) = New SqlParameter("@ID_chuyen_nganh", ID_chuyen_nganh)
            Return Connect.SelectTable(SQL_LOP & "AND EXISTS (SELECT * FROM PLAN_PhamViDangKy_TC pv WHERE pv.ID_mon_tc = ltc.ID_mon_tc AND pv.ID_he = @ID_he " &
                "AND pv.ID_khoa = @ID_khoa AND pv.Khoa_hoc = @Khoa_hoc AND pv.ID_chuyen_nganh = @ID_chuyen_nganh)" & SQL_ORDER, Params)
        End Function

        ''' <summary>Adds to the class ID_lop_tc_paste a copy of every session of the class ID_lop_tc_copy.</summary>
        Public Sub CopySuKien(ID_lop_tc_copy As Integer, ID_lop_tc_paste As Integer)
            Copy(ID_lop_tc_copy, ID_lop_tc_paste, "Tiet")
        End Sub

        ''' <summary>
        ''' As CopySuKien, with each placed session moved to the other half-day: periods 0-4 (morning)
        ''' and 5-9 (afternoon) trade places; evening periods stay.
        ''' </summary>
        Public Sub CopySuKien_DoiBuoi(ID_lop_tc_copy As Integer, ID_lop_tc_paste As Integer)
            Copy(ID_lop_tc_copy, ID_lop_tc_paste, "CASE WHEN Tiet >= 0 AND Tiet < 5 THEN Tiet + 5 WHEN Tiet >= 5 AND Tiet < 10 THEN Tiet - 5 ELSE Tiet END")
        End Sub

        ''' <summary>
        ''' As CopySuKien, with each placed session moved to the other end of its five-period half-day:
        ''' periods 1-2 become 4-5 and 4-5 become 1-2, 1-3 becomes 3-5.
        ''' </summary>
        Public Sub CopySuKien_DoiCapTiet(ID_lop_tc_copy As Integer, ID_lop_tc_paste As Integer)
            Copy(ID_lop_tc_copy, ID_lop_tc_paste, "CASE WHEN Tiet >= 0 AND Tiet < 15 AND Tiet % 5 + So_tiet <= 5 THEN Tiet - Tiet % 5 + 5 - So_tiet - Tiet % 5 ELSE Tiet END")
        End Sub

        Private Sub Copy(ID_lop_tc_copy As Integer, ID_lop_tc_paste As Integer, Tiet As String)
            Dim Params(1) As SqlParameter
            Params(0) = New SqlParameter("@ID_lop_tc_copy", ID_lop_tc_copy)
            Params(1) = New SqlParameter("@ID_lop_tc_paste", ID_lop_tc_paste)
            Connect.Execute(String.Format(SQL_COPY, Tiet), Params)
        End Sub
    End Class
End Namespace
