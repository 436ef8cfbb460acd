''' <summary>
''' Teaching sessions of the credit classes that an administrative class attends in a term (its ID in
''' the credit class's ID_lops), for the class timetable.
''' </summary>
Public Class PLAN_SukiensTinChi_TC_DAL
    Private Const SQL_LOP As String = "FROM PLAN_LopTinChi_TC ltc JOIN PLAN_MonTinChi_TC mtc ON mtc.ID_mon_tc = ltc.ID_mon_tc JOIN dmMonHoc mh ON mh.ID_mon = mtc.ID_mon " &
        "JOIN STU_Lop l ON l.ID_lop = @ID_lop "
    Private Const SQL_WHERE As String = "WHERE mtc.Ky_dang_ky = @Ky_dang_ky AND ',' + ltc.ID_lops + ',' LIKE @ID_lops"

    Private Function Params(ID_lop As Integer, Ky_dang_ky As Integer) As SqlParameter()
        Return {New SqlParameter("@ID_lop", ID_lop), New SqlParameter("@Ky_dang_ky", Ky_dang_ky), New SqlParameter("@ID_lops", "%," & ID_lop & ",%")}
    End Function

    ''' <summary>One row per session, with its subject, room, lecturer and the credit class's exam date.</summary>
    Public Function SelectByLopHanhChinh(ID_lop As Integer, Ky_dang_ky As Integer) As DataTable
        Return TELVILIOConnect.Connect.SelectTable("SELECT l.ID_lop, s.ID, s.ID_lop_tc, ltc.ID_lop_lt, mh.Ten_mon + N'-' + CONVERT(NVARCHAR(10), ltc.STT_lop) AS Ten_lop_hp, " &
            "ltc.Nhom_chuyen_nganh, mtc.ID_mon, mh.Ten_mon, s.Thu, s.Tiet, s.So_tiet, s.Tu_tuan, s.Den_tuan, " &
            "CASE WHEN ltc.isThuc_hanh = 1 THEN N'Thực hành' ELSE N'Lý thuyết' END AS Ten_loai_tiet, p.So_phong, cb.Ho_ten, " &
            "(SELECT MAX(kht.Ngay_thi) FROM PLAN_LopTinChi_KeHoachThi kht WHERE kht.ID_lop_tc = ltc.ID_lop_tc) AS Ngay_thi " &
            SQL_LOP & "JOIN PLAN_SuKienTinChi_TC s ON s.ID_lop_tc = ltc.ID_lop_tc LEFT JOIN dmPhong p ON p.ID_phong = s.ID_phong " &
            "LEFT JOIN dmGiaoVien cb ON cb.ID_cb = ISNULL(s.ID_cb, ltc.ID_cb) " & SQL_WHERE & " ORDER BY s.Thu, s.Tiet", Params(ID_lop, Ky_dang_ky))
    End Function

    ''' <summary>The specialisation groups the class's credit classes are for ("" = the whole class).</summary>
    Public Function SelectSoNhom(ID_lop As Integer, Ky_dang_ky As Integer) As DataTable
        Return TELVILIOConnect.Connect.SelectTable("SELECT DISTINCT l.ID_lop, ltc.Nhom_chuyen_nganh " & SQL_LOP & SQL_WHERE & " ORDER BY ltc.Nhom_chuyen_nganh", Params(ID_lop, Ky_dang_ky))
    End Function
End Class
