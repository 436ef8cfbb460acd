''' <summary>Subjects in dmMonHoc.</summary>
Public Class Mon_hoc_DAL

    Public Function SelectAll() As List(Of Mon_hoc_model)
        ' ISNULL gives '' for a missing short name and 0 for a missing department, the same as the
        ' model's defaults. Rows come sorted by subject code.
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ID_mon, Ky_hieu, Ten_mon, ISNULL(Ten_viet_tat, '') AS Ten_viet_tat, ISNULL(ID_bm, 0) AS ID_bm FROM dmMonHoc ORDER BY Ky_hieu")
        Dim list As New List(Of Mon_hoc_model)
        For Each dr As DataRow In dt.Rows
            list.Add(New Mon_hoc_model With {.ID_mon = dr("ID_mon"), .Ky_hieu = dr("Ky_hieu"), .Ten_mon = dr("Ten_mon"), .Ten_viet_tat = dr("Ten_viet_tat"), .ID_bm = dr("ID_bm")})
        Next
        Return list
    End Function

    Private Function ToParams(ByVal obj As Mon_hoc_model) As SqlClient.SqlParameter()
        Return {New SqlClient.SqlParameter("@ID_mon", obj.ID_mon), New SqlClient.SqlParameter("@Ky_hieu", obj.Ky_hieu), New SqlClient.SqlParameter("@Ten_mon", obj.Ten_mon),
                New SqlClient.SqlParameter("@Ten_viet_tat", obj.Ten_viet_tat), New SqlClient.SqlParameter("@ID_bm", obj.ID_bm)}
    End Function

    ''' <summary>Returns the new subject's ID_mon.</summary>
    Public Function Insert(ByVal obj As Mon_hoc_model) As Integer
        ' SCOPE_IDENTITY returns the new ID_mon as numeric, so CInt converts it.
        Return CInt(TELVILIOConnect.Connect.ExecuteScalar("INSERT INTO dmMonHoc(Ky_hieu, Ten_mon, Ten_viet_tat, ID_bm) VALUES (@Ky_hieu, @Ten_mon, @Ten_viet_tat, @ID_bm); SELECT SCOPE_IDENTITY()", ToParams(obj)))
    End Function

    Public Function Update(ByVal obj As Mon_hoc_model) As Boolean
        ' True only when a subject with that ID_mon was changed.
        Return TELVILIOConnect.Connect.Execute("UPDATE dmMonHoc SET Ky_hieu = @Ky_hieu, Ten_mon = @Ten_mon, Ten_viet_tat = @Ten_viet_tat, ID_bm = @ID_bm WHERE ID_mon = @ID_mon", ToParams(obj)) > 0
    End Function

    Public Function Delete(ByVal ID_mon As Integer) As Boolean
        ' True when a row was removed. An unknown ID_mon gives False.
        Return TELVILIOConnect.Connect.Execute("DELETE FROM dmMonHoc WHERE ID_mon = @ID_mon", {New SqlClient.SqlParameter("@ID_mon", ID_mon)}) > 0
    End Function

End Class
