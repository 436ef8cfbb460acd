Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace DataAccess
    ''' <summary>
    ''' Reads the teaching sessions of a registration term's credit classes, the term's exams and its
    ''' room loans.
    ''' </summary>
    Public Class Scheduling_TC_DLL
        ''' <summary>
        ''' Every session row is joined to its credit class, credit subject and subject. Teacher and
        ''' room use LEFT JOINs, so a session with no teacher or room still appears, with null
        ''' Ma_cb, Ho_ten and So_phong. Ten_lop_tc joins the subject name and the class number, for
        ''' example "Physics-2". The string ends in a WHERE on the term plus a trailing space, so
        ''' callers append "AND ..." conditions and then SQL_ORDER.
        ''' </summary>
        Private Const SQL_SUKIEN As String = "SELECT sk.ID, sk.ID_lop_tc, ltc.ID_lop_lt, sk.Thu, sk.Tiet, sk.ID_phong, p.So_phong, sk.So_tiet, mtc.ID_mon, " &
            "sk.ID_cb, gv.Ma_cb, gv.Ho_ten, mh.Ten_mon + N'-' + CONVERT(NVARCHAR(10), ltc.STT_lop) AS Ten_lop_tc, sk.Tu_tuan, sk.Den_tuan, " &
            "ltc.IsMonChung AS isMonChung, sk.Da_xep_lich, ltc.ID_lops, ltc.ID_dts, mtc.ID_co_so_dao_tao, sk.Locked, sk.Tu_ngay, sk.Den_ngay, " &
            "ISNULL(sk.Tu_nam, ltc.Tu_nam) AS Tu_nam, ISNULL(sk.Den_nam, ltc.Den_nam) AS Den_nam, sk.Ghi_chu, sk.Loai_tiet, sk.ID_loai_doi_tuong " &
            "FROM PLAN_SuKienTinChi_TC sk JOIN PLAN_LopTinChi_TC ltc ON ltc.ID_lop_tc = sk.ID_lop_tc " &
            "JOIN PLAN_MonTinChi_TC mtc ON mtc.ID_mon_tc = ltc.ID_mon_tc JOIN dmMonHoc mh ON mh.ID_mon = mtc.ID_mon " &
            "LEFT JOIN dmGiaoVien gv ON gv.ID_cb = sk.ID_cb LEFT JOIN dmPhong p ON p.ID_phong = sk.ID_phong " &
            "WHERE mtc.Ky_dang_ky = @Ky_dang_ky "
        ''' <summary>
        ''' The leading space keeps this apart from whatever condition is appended before it. Rows
        ''' come grouped by class, then by start week, then by ID.
        ''' </summary>
        Private Const SQL_ORDER As String = " ORDER BY sk.ID_lop_tc, sk.Tu_tuan, sk.ID"

        ''' <summary>
        ''' Every session of the term, with no week filter.
        ''' </summary>
        Public Function SuKiensTinChi_Read_from_sukien(Ky_dang_ky As Integer) As DataTable
            Dim Params(0) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Return Connect.SelectTable(SQL_SUKIEN & SQL_ORDER, Params)
        End Function

        ''' <summary>Sessions held in some week of Tu_tuan..Den_tuan.</summary>
        Public Function SuKiensTinChi_Read_from_sukien(Ky_dang_ky As Integer, Tu_tuan As Integer, Den_tuan As Integer) As DataTable
            Dim Params(2) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Params(1) = New SqlParameter("@Tu_tuan", Tu_tuan)
            Params(2) = New SqlParameter("@Den_tuan", Den_tuan)
            ' Week ranges overlap when the session starts no later than the window's end and ends
            ' no earlier than its start. With window 5..8, a session 7..12 is kept (7 <= 8 and 12
            ' >= 5), and a session 9..12 is dropped. Years are not compared here.
            Return Connect.SelectTable(SQL_SUKIEN & "AND sk.Tu_tuan <= @Den_tuan AND sk.Den_tuan >= @Tu_tuan" & SQL_ORDER, Params)
        End Function

        ''' <summary>Sessions held in some week from week Tu_tuan of Tu_nam to week Den_tuan of Den_nam; a session without its own years takes its credit class's.</summary>
        Public Function SuKiensTinChi_Read_from_sukien(Ky_dang_ky As Integer, Tu_nam As Integer, Den_nam As Integer, Tu_tuan As Integer, Den_tuan As Integer) As DataTable
            Dim Params(2) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            ' Year*100+week gives one comparable key while weeks stay below 100. Year 7 week 45
            ' gives 745, which is below 802 (year 8 week 2), so a window that crosses a year
            ' boundary compares in the right order.
            Params(1) = New SqlParameter("@Tu", Tu_nam * 100 + Tu_tuan)
            Params(2) = New SqlParameter("@Den", Den_nam * 100 + Den_tuan)
            ' The ISNULL fallback matches the select list, so a session without its own years is
            ' filtered by its class's years.
            Return Connect.SelectTable(SQL_SUKIEN & "AND ISNULL(sk.Tu_nam, ltc.Tu_nam) * 100 + sk.Tu_tuan <= @Den AND ISNULL(sk.Den_nam, ltc.Den_nam) * 100 + sk.Den_tuan >= @Tu" & SQL_ORDER, Params)
        End Function

        Public Function SuKienThi(Ky_dang_ky As Integer) As DataTable
            Dim Params(0) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            ' Exams are filtered by the exam table's own Ky_dang_ky with no joins, so only ids
            ' come back and no names or room numbers.
            Return Connect.SelectTable("SELECT ID, ID_lop_tc, ID_phong, Thu, Ngay_thi, Tu_tiet, Den_tiet, ID_cb_coi_thi1, ID_cb_coi_thi2 FROM PLAN_LichThi_TC WHERE Ky_dang_ky = @Ky_dang_ky", Params)
        End Function

        Public Function LichMuonPhong(Ky_dang_ky As Integer) As DataTable
            Dim Params(0) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            ' Room loans are filtered the same way, by their own Ky_dang_ky.
            Return Connect.SelectTable("SELECT ID, ID_phong, Thu, Ngay_muon, Ngay_tra, Tiet_bat_dau, Tiet_ket_thuc, Noi_dung FROM PLAN_MuonPhong WHERE Ky_dang_ky = @Ky_dang_ky", Params)
        End Function
    End Class
End Namespace
