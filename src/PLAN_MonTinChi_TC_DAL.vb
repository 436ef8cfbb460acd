''' <summary>Credit subjects of registration terms in PLAN_MonTinChi_TC.</summary>
Public Class PLAN_MonTinChi_TC_DAL
    ''' <summary>
    ''' Returns every subject of the registration term, in ID_mon_tc order.
    ''' </summary>
    Public Function SelectAllByKyDangKy(Ky_dang_ky As Integer) As List(Of Objects.PLAN_MonTinChi_TC)
        Dim Params(0) As SqlParameter
        Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
        ' Optional columns are wrapped in ISNULL, so they load as "" or 0. So_tin_chi, Locked,
        ' Elearning and ID_co_so_dao_tao are read as stored.
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ID_mon_tc, Ky_dang_ky, ISNULL(Ky_hieu_lop_tc, '') AS Ky_hieu_lop_tc, ID_mon, So_tin_chi, ISNULL(He_so, 0) AS He_so, ISNULL(So_tien, 0) AS So_tien, " &
            "ISNULL(Ly_thuyet, 0) AS Ly_thuyet, ISNULL(Thuc_hanh, 0) AS Thuc_hanh, ISNULL(Bai_tap, 0) AS Bai_tap, ISNULL(Bai_tap_lon, 0) AS Bai_tap_lon, Locked, Elearning, " &
            "Ngay_dang_ky, ISNULL(Ghi_chu, '') AS Ghi_chu, ID_co_so_dao_tao FROM PLAN_MonTinChi_TC WHERE Ky_dang_ky = @Ky_dang_ky ORDER BY ID_mon_tc", Params)
        Dim list As New List(Of Objects.PLAN_MonTinChi_TC)
        For Each dr As DataRow In dt.Rows
            Dim obj As New Objects.PLAN_MonTinChi_TC
            obj.ID_mon_tc = dr("ID_mon_tc")
            obj.Ky_dang_ky = dr("Ky_dang_ky")
            obj.Ky_hieu_lop_tc = dr("Ky_hieu_lop_tc")
            obj.ID_mon = dr("ID_mon")
            obj.So_tin_chi = dr("So_tin_chi")
            obj.He_so = dr("He_so")
            obj.So_tien = dr("So_tien")
            obj.Ly_thuyet = dr("Ly_thuyet")
            obj.Thuc_hanh = dr("Thuc_hanh")
            obj.Bai_tap = dr("Bai_tap")
            obj.Bai_tap_lon = dr("Bai_tap_lon")
            obj.Locked = dr("Locked")
            obj.Elearning = dr("Elearning")
            ' Ngay_dang_ky may be NULL. In that case it keeps the Date default, which Insert turns
            ' back into NULL.
            If Not IsDBNull(dr("Ngay_dang_ky")) Then obj.Ngay_dang_ky = dr("Ngay_dang_ky")
            obj.Ghi_chu = dr("Ghi_chu")
            obj.ID_co_so_dao_tao = dr("ID_co_so_dao_tao")
            list.Add(obj)
        Next
        Return list
    End Function

    ''' <summary>Returns the new ID_mon_tc.</summary>
    Public Function Insert(obj As Objects.PLAN_MonTinChi_TC) As Integer
        ' Values are written as held. A NULL Ky_hieu_lop_tc, He_so or Ghi_chu that the select
        ' turned into "" or 0 is stored as "" or 0, not NULL. A Ngay_dang_ky equal to Nothing, the
        ' Date default, is stored as NULL, and CObj gives both If branches the type Object.
        Dim Params() As SqlParameter = {New SqlParameter("@Ky_dang_ky", obj.Ky_dang_ky), New SqlParameter("@Ky_hieu_lop_tc", obj.Ky_hieu_lop_tc),
            New SqlParameter("@ID_mon", obj.ID_mon), New SqlParameter("@So_tin_chi", obj.So_tin_chi), New SqlParameter("@He_so", obj.He_so),
            New SqlParameter("@So_tien", obj.So_tien), New SqlParameter("@Ly_thuyet", obj.Ly_thuyet), New SqlParameter("@Thuc_hanh", obj.Thuc_hanh),
            New SqlParameter("@Bai_tap", obj.Bai_tap), New SqlParameter("@Bai_tap_lon", obj.Bai_tap_lon), New SqlParameter("@Locked", obj.Locked),
            New SqlParameter("@Elearning", obj.Elearning), New SqlParameter("@Ngay_dang_ky", If(obj.Ngay_dang_ky = Nothing, DBNull.Value, CObj(obj.Ngay_dang_ky))),
            New SqlParameter("@Ghi_chu", obj.Ghi_chu), New SqlParameter("@ID_co_so_dao_tao", obj.ID_co_so_dao_tao)}
        ' SCOPE_IDENTITY runs in the same batch and returns this insert's identity as a decimal,
        ' which CInt turns into the new ID_mon_tc.
        Return CInt(TELVILIOConnect.Connect.ExecuteScalar("INSERT INTO PLAN_MonTinChi_TC(Ky_dang_ky, Ky_hieu_lop_tc, ID_mon, So_tin_chi, He_so, So_tien, Ly_thuyet, Thuc_hanh, " &
            "Bai_tap, Bai_tap_lon, Locked, Elearning, Ngay_dang_ky, Ghi_chu, ID_co_so_dao_tao) VALUES (@Ky_dang_ky, @Ky_hieu_lop_tc, @ID_mon, @So_tin_chi, @He_so, " &
            "@So_tien, @Ly_thuyet, @Thuc_hanh, @Bai_tap, @Bai_tap_lon, @Locked, @Elearning, @Ngay_dang_ky, @Ghi_chu, @ID_co_so_dao_tao); SELECT SCOPE_IDENTITY()", Params))
    End Function
End Class
