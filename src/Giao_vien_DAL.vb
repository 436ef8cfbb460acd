''' <summary>Teachers in dmGiaoVien and the subjects each teaches in dmGiaoVienMonDay.</summary>
Public Class Giao_vien_DAL

    Public Function SelectAll() As List(Of Giao_vien_model)
        ' ISNULL turns a missing department into 0 so it fits the Integer ID_bm. Rows come sorted
        ' by teacher name.
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ID_cb, Ma_cb, Ho_ten, ISNULL(ID_bm, 0) AS ID_bm FROM dmGiaoVien ORDER BY Ho_ten")
        Dim list As New List(Of Giao_vien_model)
        For Each dr As DataRow In dt.Rows
            list.Add(New Giao_vien_model With {.ID_cb = dr("ID_cb"), .Ma_cb = dr("Ma_cb"), .Ho_ten = dr("Ho_ten"), .ID_bm = dr("ID_bm")})
        Next
        Return list
    End Function

    Private Function ToParams(ByVal obj As Giao_vien_model) As SqlClient.SqlParameter()
        Return {New SqlClient.SqlParameter("@ID_cb", obj.ID_cb), New SqlClient.SqlParameter("@Ma_cb", obj.Ma_cb), New SqlClient.SqlParameter("@Ho_ten", obj.Ho_ten), New SqlClient.SqlParameter("@ID_bm", obj.ID_bm)}
    End Function

    ''' <summary>Returns the new teacher's ID_cb.</summary>
    Public Function Insert(ByVal obj As Giao_vien_model) As Integer
        ' SCOPE_IDENTITY returns the identity made by this batch's INSERT as a numeric value,
        ' hence the CInt.
        Return CInt(TELVILIOConnect.Connect.ExecuteScalar("INSERT INTO dmGiaoVien(Ma_cb, Ho_ten, ID_bm) VALUES (@Ma_cb, @Ho_ten, @ID_bm); SELECT SCOPE_IDENTITY()", ToParams(obj)))
    End Function

    Public Function Update(ByVal obj As Giao_vien_model) As Boolean
        ' True only when a row with that ID_cb was changed. An unknown ID_cb gives False.
        Return TELVILIOConnect.Connect.Execute("UPDATE dmGiaoVien SET Ma_cb = @Ma_cb, Ho_ten = @Ho_ten, ID_bm = @ID_bm WHERE ID_cb = @ID_cb", ToParams(obj)) > 0
    End Function

    Public Function Delete(ByVal ID_cb As Integer) As Boolean
        ' True when a row was removed, False when no teacher has that ID_cb.
        Return TELVILIOConnect.Connect.Execute("DELETE FROM dmGiaoVien WHERE ID_cb = @ID_cb", {New SqlClient.SqlParameter("@ID_cb", ID_cb)}) > 0
    End Function

    ''' <summary>
    ''' Both subject lists go through here. Each query must return ID, ID_mon, Ky_hieu and Ten_mon.
    ''' ID_cb is taken from the argument, not from the row.
    ''' </summary>
    Private Function MonDay(ByVal sql As String, ByVal ID_cb As Integer) As List(Of Giao_vien_mon_day_model)
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable(sql, {New SqlClient.SqlParameter("@ID_cb", ID_cb)})
        Dim list As New List(Of Giao_vien_mon_day_model)
        For Each dr As DataRow In dt.Rows
            list.Add(New Giao_vien_mon_day_model With {.ID = dr("ID"), .ID_cb = ID_cb, .ID_mon = dr("ID_mon"), .Ky_hieu = dr("Ky_hieu"), .Ten_mon = dr("Ten_mon")})
        Next
        Return list
    End Function

    ''' <summary>The subjects the teacher teaches.</summary>
    Public Function Select_MonDay(ByVal ID_cb As Integer) As List(Of Giao_vien_mon_day_model)
        Return MonDay("SELECT gm.ID, gm.ID_mon, m.Ky_hieu, m.Ten_mon FROM dmGiaoVienMonDay gm JOIN dmMonHoc m ON m.ID_mon = gm.ID_mon WHERE gm.ID_cb = @ID_cb ORDER BY m.Ky_hieu", ID_cb)
    End Function

    ''' <summary>The subjects the teacher does not teach yet; their ID is 0.</summary>
    Public Function Select_MonChuaDay(ByVal ID_cb As Integer) As List(Of Giao_vien_mon_day_model)
        ' NOT EXISTS keeps only subjects with no link to this teacher. ID is returned as 0 because
        ' no link row exists for them yet.
        Return MonDay("SELECT 0 AS ID, m.ID_mon, m.Ky_hieu, m.Ten_mon FROM dmMonHoc m WHERE NOT EXISTS (SELECT 1 FROM dmGiaoVienMonDay gm WHERE gm.ID_mon = m.ID_mon AND gm.ID_cb = @ID_cb) ORDER BY m.Ky_hieu", ID_cb)
    End Function

    ''' <summary>Returns the new link's ID.</summary>
    Public Function Insert_MonDay(ByVal obj As Giao_vien_mon_day_model) As Integer
        ' The returned value is the new dmGiaoVienMonDay row's identity.
        Return CInt(TELVILIOConnect.Connect.ExecuteScalar("INSERT INTO dmGiaoVienMonDay(ID_cb, ID_mon) VALUES (@ID_cb, @ID_mon); SELECT SCOPE_IDENTITY()",
                                                         {New SqlClient.SqlParameter("@ID_cb", obj.ID_cb), New SqlClient.SqlParameter("@ID_mon", obj.ID_mon)}))
    End Function

    Public Function Delete_MonDay(ByVal obj As Giao_vien_mon_day_model) As Boolean
        ' Rows are matched on the teacher and subject pair, not on obj.ID, so every link of that
        ' pair is removed. The result is True when at least one row went.
        Return TELVILIOConnect.Connect.Execute("DELETE FROM dmGiaoVienMonDay WHERE ID_cb = @ID_cb AND ID_mon = @ID_mon",
                                               {New SqlClient.SqlParameter("@ID_cb", obj.ID_cb), New SqlClient.SqlParameter("@ID_mon", obj.ID_mon)}) > 0
    End Function

End Class
