''' <summary>Weekly periods of subject plans in PLAN_KehoachMonChiTiet.</summary>
Public Class PLAN_KehoachMonChiTiet_DAL
    ''' <summary>The weekly rows of the subject plans of a term.</summary>
    Public Function SelectByHocKyNamHoc(Hoc_ky As Integer, Nam_hoc As String) As List(Of Objects.PLAN_KehoachMonChiTiet)
        Dim Params(1) As SqlParameter
        Params(0) = New SqlParameter("@Hoc_ky", Hoc_ky)
        Params(1) = New SqlParameter("@Nam_hoc", Nam_hoc)
        ' Rows are chosen through their subject plan's term and year, the same filter as
        ' PLAN_KeHoachMon_DAL.SelectByHocKyNamHoc. With the same arguments, every ID_kh_mon here
        ' points to a plan that method returns.
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ct.ID, ct.ID_kh_mon, ct.ID_kh_tuan, ct.So_tiet_ly_thuyet, ct.So_tiet_thuc_hanh FROM PLAN_KehoachMonChiTiet ct " &
                                                                  "JOIN PLAN_KeHoachMon km ON km.ID_kh_mon = ct.ID_kh_mon WHERE km.Hoc_ky = @Hoc_ky AND km.Nam_hoc = @Nam_hoc ORDER BY ct.ID", Params)
        Dim list As New List(Of Objects.PLAN_KehoachMonChiTiet)
        For Each dr As DataRow In dt.Rows
            list.Add(New Objects.PLAN_KehoachMonChiTiet With {.ID = dr("ID"), .ID_kh_mon = dr("ID_kh_mon"), .ID_kh_tuan = dr("ID_kh_tuan"),
                     .So_tiet_ly_thuyet = dr("So_tiet_ly_thuyet"), .So_tiet_thuc_hanh = dr("So_tiet_thuc_hanh")})
        Next
        Return list
    End Function

    Private Function ToParams(obj As Objects.PLAN_KehoachMonChiTiet) As SqlParameter()
        Return {New SqlParameter("@ID", obj.ID), New SqlParameter("@ID_kh_mon", obj.ID_kh_mon), New SqlParameter("@ID_kh_tuan", obj.ID_kh_tuan),
                New SqlParameter("@So_tiet_ly_thuyet", obj.So_tiet_ly_thuyet), New SqlParameter("@So_tiet_thuc_hanh", obj.So_tiet_thuc_hanh)}
    End Function

    ''' <summary>
    ''' Returns True when a row was written. The new ID is not read back, so obj.ID keeps its old
    ''' value; unlike the per-major Insert, a later Update with this obj does not reach the new row.
    ''' </summary>
    Public Function Insert(obj As Objects.PLAN_KehoachMonChiTiet) As Boolean
        Return TELVILIOConnect.Connect.Execute("INSERT INTO PLAN_KehoachMonChiTiet(ID_kh_mon, ID_kh_tuan, So_tiet_ly_thuyet, So_tiet_thuc_hanh) " &
                                               "VALUES (@ID_kh_mon, @ID_kh_tuan, @So_tiet_ly_thuyet, @So_tiet_thuc_hanh)", ToParams(obj)) > 0
    End Function

    ''' <summary>
    ''' Unlike the per-major Update, this also rewrites ID_kh_mon, so a row can move to another
    ''' subject plan. Returns False when no row has obj.ID. In either case the query cache is
    ''' emptied first.
    ''' </summary>
    Public Function Update(obj As Objects.PLAN_KehoachMonChiTiet) As Boolean
        Return TELVILIOConnect.Connect.Execute("UPDATE PLAN_KehoachMonChiTiet SET ID_kh_mon = @ID_kh_mon, ID_kh_tuan = @ID_kh_tuan, So_tiet_ly_thuyet = @So_tiet_ly_thuyet, " &
                                               "So_tiet_thuc_hanh = @So_tiet_thuc_hanh WHERE ID = @ID", ToParams(obj)) > 0
    End Function
End Class
