Namespace DBManager
    ''' <summary>Merged classes in PLAN_LopGhep, their member classes in PLAN_LopGhepChiTiet.</summary>
    Public Class LopGhep_DAL
        ''' <summary>One row per member class, the group's columns repeated, grouped by ID_lop_ghep.</summary>
        Private Const SelectSQL As String = "SELECT g.ID_lop_ghep, g.Hoc_ky, g.Nam_hoc, g.ID_mon, m.Ky_hieu, m.Ten_mon, g.Ten_lop_ghep, p.So_phong AS Phong_hoc, " &
            "cb.Ho_ten AS Giao_vien, g.So_tiet AS Ly_thuyet, g.ID_phong, g.ID_cb, g.Ca_hoc, g.So_sv, g.So_tiet_tuan, g.Tu_tuan, g.Den_tuan, " &
            "t1.Tuan_thu AS Tu_tuan_thu, t2.Tuan_thu AS Den_tuan_thu, g.So_lop_HocPhan, c.ID_kh_mon, c.ID_lop, l.Ten_lop " &
            "FROM PLAN_LopGhep g JOIN PLAN_LopGhepChiTiet c ON c.ID_lop_ghep = g.ID_lop_ghep JOIN STU_Lop l ON l.ID_lop = c.ID_lop " &
            "LEFT JOIN dmMonHoc m ON m.ID_mon = g.ID_mon LEFT JOIN dmPhong p ON p.ID_phong = g.ID_phong LEFT JOIN dmGiaoVien cb ON cb.ID_cb = g.ID_cb " &
            "LEFT JOIN PLAN_KeHoachTuan t1 ON t1.ID_kh_tuan = g.Tu_tuan LEFT JOIN PLAN_KeHoachTuan t2 ON t2.ID_kh_tuan = g.Den_tuan "

        ''' <summary>
        ''' Wraps the name and value in a SqlParameter without setting a type, so SqlClient infers
        ''' the SQL type from the runtime value, for example an Integer becomes an int parameter.
        ''' </summary>
        Private Shared Function P(ByVal Name As String, ByVal Value As Object) As SqlClient.SqlParameter
            Return New SqlClient.SqlParameter(Name, Value)
        End Function

        ''' <summary>
        ''' SelectSQL ends in a space, so the WHERE clause can be appended directly. Sorting by
        ''' group and then by class name keeps each group's member rows together, so a caller can
        ''' gather one group from consecutive rows.
        ''' </summary>
        Public Function Load_LopGhep_List(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return TELVILIOConnect.Connect.SelectTable(SelectSQL & "WHERE g.Hoc_ky = @Hoc_ky AND g.Nam_hoc = @Nam_hoc ORDER BY g.ID_lop_ghep, l.Ten_lop",
                {P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc)})
        End Function

        ''' <summary>The groups of the term whose weeks take in the week ID_kh_tuan.</summary>
        Public Function Load_LopGhep_List_Tuan(ByVal ID_kh_tuan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            ' The extra join matches the single week row for @ID_kh_tuan and puts its Tuan_thu
            ' beside every row. If that week does not exist, no rows come back. BETWEEN is
            ' inclusive, so a group running from week 3 to week 5 appears for week 5. A group
            ' whose week bounds did not resolve through the LEFT JOINs drops out.
            Return TELVILIOConnect.Connect.SelectTable(SelectSQL & "JOIN PLAN_KeHoachTuan k ON k.ID_kh_tuan = @ID_kh_tuan " &
                "WHERE g.Hoc_ky = @Hoc_ky AND g.Nam_hoc = @Nam_hoc AND k.Tuan_thu BETWEEN t1.Tuan_thu AND t2.Tuan_thu ORDER BY g.ID_lop_ghep, l.Ten_lop",
                {P("@ID_kh_tuan", ID_kh_tuan), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc)})
        End Function

        Private Function ToParams(ByVal obj As Objects.LopGhep, ByVal ID_lop_ghep As Integer) As SqlClient.SqlParameter()
            Return {P("@ID_lop_ghep", ID_lop_ghep), P("@Hoc_ky", obj.Hoc_ky), P("@Nam_hoc", obj.Nam_hoc),
                P("@ID_mon", obj.ID_mon), P("@Ten_lop_ghep", obj.Ten_lop_ghep), P("@So_tiet", obj.So_tiet),
                P("@ID_phong", obj.ID_phong), P("@ID_cb", obj.ID_cb), P("@Ca_hoc", obj.Ca_hoc),
                P("@So_sv", obj.So_sv), P("@So_tiet_tuan", obj.So_tiet_tuan), P("@Tu_tuan", obj.Tu_tuan),
                P("@Den_tuan", obj.Den_tuan), P("@So_lop_HocPhan", obj.So_lop_HocPhan)}
        End Function

        ''' <summary>Returns the new group's ID_lop_ghep.</summary>
        Public Function Insert_LopGhep(ByVal obj As Objects.LopGhep) As Integer
            ' Both statements run in one batch, so SCOPE_IDENTITY() returns the identity created
            ' by this INSERT. It comes back as a decimal, which CInt converts.
            Return CInt(TELVILIOConnect.Connect.ExecuteScalar("INSERT INTO PLAN_LopGhep(Hoc_ky, Nam_hoc, ID_mon, Ten_lop_ghep, So_tiet, ID_phong, ID_cb, Ca_hoc, So_sv, So_tiet_tuan, Tu_tuan, Den_tuan, So_lop_HocPhan) " &
                "VALUES (@Hoc_ky, @Nam_hoc, @ID_mon, @Ten_lop_ghep, @So_tiet, @ID_phong, @ID_cb, @Ca_hoc, @So_sv, @So_tiet_tuan, @Tu_tuan, @Den_tuan, @So_lop_HocPhan); SELECT SCOPE_IDENTITY()", ToParams(obj, 0)))
        End Function

        ''' <summary>
        ''' Every column is overwritten from obj, so any property left at its default replaces the
        ''' stored value.
        ''' </summary>
        Public Function Update_LopGhep(ByVal obj As Objects.LopGhep, ByVal ID_lop_ghep As Integer) As Integer
            Return TELVILIOConnect.Connect.Execute("UPDATE PLAN_LopGhep SET Hoc_ky = @Hoc_ky, Nam_hoc = @Nam_hoc, ID_mon = @ID_mon, Ten_lop_ghep = @Ten_lop_ghep, So_tiet = @So_tiet, " &
                "ID_phong = @ID_phong, ID_cb = @ID_cb, Ca_hoc = @Ca_hoc, So_sv = @So_sv, So_tiet_tuan = @So_tiet_tuan, Tu_tuan = @Tu_tuan, Den_tuan = @Den_tuan, " &
                "So_lop_HocPhan = @So_lop_HocPhan WHERE ID_lop_ghep = @ID_lop_ghep", ToParams(obj, ID_lop_ghep))
        End Function

        ''' <summary>
        ''' The SQL names only PLAN_LopGhep. Member rows and subject-plan links are cleared through
        ''' Delete_LopGhepChiTiet and through Update_LopGhep_KeHoachMon with 0.
        ''' </summary>
        Public Function Delete_LopGhep(ByVal ID_lop_ghep As Integer) As Integer
            Return TELVILIOConnect.Connect.Execute("DELETE FROM PLAN_LopGhep WHERE ID_lop_ghep = @ID_lop_ghep", {P("@ID_lop_ghep", ID_lop_ghep)})
        End Function

        ''' <summary>Points the subject plan ID_kh_mon at the group; 0 unlinks it.</summary>
        Public Function Update_LopGhep_KeHoachMon(ByVal ID_kh_mon As Integer, ByVal ID_lop_ghep As Integer) As Integer
            Return TELVILIOConnect.Connect.Execute("UPDATE PLAN_KeHoachMon SET ID_lop_ghep = @ID_lop_ghep WHERE ID_kh_mon = @ID_kh_mon",
                {P("@ID_kh_mon", ID_kh_mon), P("@ID_lop_ghep", ID_lop_ghep)})
        End Function

        ''' <summary>
        ''' obj.ID_lop_ghep must already identify a group, for example the value Insert_LopGhep
        ''' returned.
        ''' </summary>
        Public Function Insert_LopGhepChiTiet(ByVal obj As Objects.LopGhepChiTiet) As Integer
            Return TELVILIOConnect.Connect.Execute("INSERT INTO PLAN_LopGhepChiTiet(ID_lop_ghep, ID_lop, ID_kh_mon) VALUES (@ID_lop_ghep, @ID_lop, @ID_kh_mon)",
                {P("@ID_lop_ghep", obj.ID_lop_ghep), P("@ID_lop", obj.ID_lop), P("@ID_kh_mon", obj.ID_kh_mon)})
        End Function

        ''' <summary>
        ''' Rows are matched on the group and class pair alone, so every row for that class in the
        ''' group is removed, whatever its ID_kh_mon.
        ''' </summary>
        Public Function Delete_LopGhepChiTiet(ByVal ID_lop_ghep As Integer, ByVal ID_lop As Integer) As Integer
            Return TELVILIOConnect.Connect.Execute("DELETE FROM PLAN_LopGhepChiTiet WHERE ID_lop_ghep = @ID_lop_ghep AND ID_lop = @ID_lop",
                {P("@ID_lop_ghep", ID_lop_ghep), P("@ID_lop", ID_lop)})
        End Function
    End Class
End Namespace
